' Builds export files from time card and ledger data for one region and date range, using settings
' held in a dictionary of sections. ProcessExtract is the entry point. For payroll it checks pay
' codes and employee keys, records problems in the payroll error dictionary, and, when nothing is
' wrong, combines hours into fixed-width records. For general ledger it writes a grouped journal
' file and then a deposit report file beside the chosen file. Both paths append to one shared
' StringBuilder, which is saved to disk and must be replaced between outputs. The parameterised
' constructor must run first, because it sets the paths, dates and settings and loads the school
' lookup that every step uses.
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Friend NotInheritable Class Center7583600079

        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' Folder and file name joined with a backslash. The payroll extract is saved here and the
        ''' payroll error report is written here. For general ledger it is the base name for the _GL
        ''' and _DR output files.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' Start and end of the date range passed to every data loader. The end date is also
        ''' stamped as yyyyMMdd on each payroll and ledger record.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private _endDate As Date = #1/1/1900#

        ''' <summary>
        ''' Settings keyed by section name, with the brackets included (for example
        ''' "[CompanyCode]"), then by key. Lookups use lowercased keys such as school codes and pay
        ''' code names.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Created fresh for each payroll run in ProcessExtract, before ProcessPayroll records into
        ''' it.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' School details keyed by school ID, loaded once in the constructor. A time card row whose
        ''' SchoolID is not present raises KeyNotFoundException from the indexer.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)
        ''' <summary>
        ''' Filled only when the "useworkarea" setting is "true". It is read only on that same
        ''' condition.
        ''' </summary>
        Private _workareaDict As Dictionary(Of Integer, WorkArea)

        ''' <summary>
        ''' Output buffer shared by the record builders. ProcessExtract replaces it before each
        ''' file, so content from one output never carries into the next.
        ''' </summary>
        Private _outputDataSb As Text.StringBuilder

        ''' <summary>
        ''' Leaves the paths, dates, settings and school lookup unset. The processing methods read
        ''' all of these, so a usable instance comes from the other constructor.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The settings dictionary is stored by reference rather than copied. The school lookup is
        ''' loaded here, so a failure to load it surfaces when the instance is created, not when
        ''' processing starts.
        ''' </summary>
        Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional ByVal regionid As Integer = 0)

            Try

                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)

                _targetUsage = targetUsage

                _startDate = startDate
                _endDate = endDate

                _regionId = regionid
                _iniDictionary = iniDictionary


                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

            Catch ex As Exception
                Throw
            End Try

        End Sub

#Region " Data Load Procesing "
        ''' <summary>
        ''' Runs the extract chosen by the target usage. Any other usage value does nothing.
        ''' Exceptions from the steps are rethrown unchanged to the caller.
        ''' </summary>
        Public Sub ProcessExtract()

            Try

                ' Initial capacity of one million characters. The buffer still grows if the output
                ' is larger.
                _outputDataSb = New Text.StringBuilder(1000000)
                Dim exportMessage As String = "Results successfully saved to "
                If _targetUsage = UsageContent.Payroll Then

                    ' Must come before ProcessPayroll, which records validation errors into this
                    ' dictionary.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary

                    ProcessPayroll()

                ElseIf _targetUsage = UsageContent.General_Ledger Then

                    ProcessGeneralLedger()

                    ' Strips the file name from the full path to leave the folder with its
                    ' trailing separator. Example: folder "C:\out" and file "gl.txt" give
                    ' "C:\out\".
                    Dim path As String = IO.Path.GetFullPath(_extractFilePath).Replace(_filename, "")

                    ' Inserts "_GL" before every dot, or appends it when there is no dot. "gl.txt"
                    ' becomes "gl_GL.txt" and "export" becomes "export_GL". A name with two dots,
                    ' such as "a.b.txt", becomes "a_GL.b_GL.txt".
                    Dim outputPath As String = path & If(_filename.Contains("."), _filename.Replace(".", "_GL."), _filename & "_GL")

                    ' A failed save stops here, so the deposit report is not built and the posting
                    ' limit is left unchanged.
                    If Not CorporateV10.Support.FileHelper.SaveDataToFile(_outputDataSb.ToString, outputPath) Then
                        MessageBox.Show(String.Format("Attempt to save file to {0} has failed.", outputPath), "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If

                    exportMessage &= String.Format("{0} and ", outputPath)

                    ' A new buffer, so the deposit report file does not repeat the journal lines
                    ' already saved.
                    _outputDataSb = New Text.StringBuilder(1000000)

                    ' If this throws, for example on a missing checkbook cross-reference, the _GL
                    ' file has already been saved but the _DR file and the posting limit update do
                    ' not happen.
                    ProcessDepositReports()

                    outputPath = path & If(_filename.Contains("."), _filename.Replace(".", "_DR."), _filename & "_DR")

                    If Not CorporateV10.Support.FileHelper.SaveDataToFile(_outputDataSb.ToString, outputPath) Then
                        MessageBox.Show(String.Format("Attempt to save file to {0} has failed.", outputPath), "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If

                    exportMessage &= outputPath

                    MessageBox.Show(exportMessage, "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)


                    ' Reached only after both files save. The day after the end date is passed
                    ' along with the region.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1.0, _endDate), _iniDictionary)

                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Loads person summaries by work area and pay code, then runs three validation stages.
        ''' Each stage collects every problem before stopping, so one error report lists all issues
        ''' at once. The stages are pay codes, then the employee key mode, then the optional verify
        ''' file. Only when all pass does it build and save the fixed-width extract to
        ''' _extractFilePath.
        ''' </summary>
        Private Sub ProcessPayroll()

            Try

                Dim timeCardSummary = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)
                ' Rows flagged for skipping in the settings are removed before the empty check. A
                ' range whose rows are all skipped therefore counts as having no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                Dim anyErrorFound As Boolean

                ' The section name is built from the payroll region code, for example
                ' "[PayrollRegion5]" when the code is 5. The "employeekey" value chooses between
                ' SSN output and key output further down.
                Dim employeeKey = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                'Load Paycodes dictionary

                Dim paycodesDictionary = Data.Collections.Paycodes.LoadPayCodeDictionary

                Dim payCodeNameSt As String
                Dim cyxPayCodeSt As String
                Dim cyxPayCodeOt As String
                ' Every row is checked, not just the first failing one. Each pay code name is
                ' lowercased and looked up in the ST and OT sections. A code is needed only for
                ' the kind of hours the row has. It must be one or two characters because the
                ' output record gives the pay code a two-character field.
                For Each tcSummary In timeCardSummary
                    payCodeNameSt = paycodesDictionary(tcSummary.Paycode).PayCodeName.Trim
                    cyxPayCodeSt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeNameSt.ToLower, _iniDictionary).Trim
                    cyxPayCodeOt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeNameSt.ToLower, _iniDictionary).Trim
                    ' A pay code ID missing from paycodesDictionary raises KeyNotFoundException at
                    ' the indexer above, which the Catch rethrows, so the run stops instead of
                    ' recording an error.
                    If tcSummary.STHours <> 0 And cyxPayCodeSt.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(tcSummary.SchoolID).Code, tcSummary.PersonName, String.Format("Pay Code ST {0} is not in the CorporateV10.txt", payCodeNameSt), _payrollErrorDict)
                        anyErrorFound = True
                    ElseIf tcSummary.STHours <> 0 And cyxPayCodeSt.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(tcSummary.SchoolID).Code, tcSummary.PersonName, String.Format("Pay Code ST {0} is greater than two characters in the CorporateV10.txt", payCodeNameSt), _payrollErrorDict)
                        anyErrorFound = True
                    End If
                    If tcSummary.OTHours <> 0 And cyxPayCodeOt.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(tcSummary.SchoolID).Code, tcSummary.PersonName, String.Format("Pay Code OT {0} is not in the CorporateV10.txt", payCodeNameSt), _payrollErrorDict)
                        anyErrorFound = True
                    ElseIf tcSummary.OTHours <> 0 And cyxPayCodeOt.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(tcSummary.SchoolID).Code, tcSummary.PersonName, String.Format("Pay Code OT {0} is greater than two characters in the CorporateV10.txt", payCodeNameSt), _payrollErrorDict)
                        anyErrorFound = True
                    End If
                Next

                ' Set to True in the key branch, so records carry the person's key. In the SSN
                ' branch it stays False, and records carry the SSN.
                Dim usesUdf = False
                Dim employeeKeyDictionary As Dictionary(Of Integer, SSN_Key)
                If anyErrorFound Then
                    Dim errorMessage = String.Format("Errors have been discovered which prevent further processing of Time Card from Zalnevel due to missing Pay Code Information.{0}All error have been written to {1} for your review", Environment.NewLine, _extractFilePath)
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorMessage)
                    Return
                Else
                    ' The modes are compared ignoring case. "ZalnevelSSN" writes the SSN.
                    ' "ZalnevelIDNum" or any other value, which is passed on as the key name,
                    ' writes the Key and sets usesUdf.
                    If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                        If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                            employeeKeyDictionary = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                        Else
                            employeeKeyDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                        End If
                        usesUdf = True
                        ' Errors found here are added to the error dictionary but do not stop the
                        ' run yet. The decision waits for the combined check after all stages.
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, employeeKeyDictionary, _schoolsDict, _payrollErrorDict, 1000) Then
                            anyErrorFound = True
                        End If

                        ' The verify file is optional. With no path set, the key dictionary is
                        ' checked only by the key validation above, and no SSN checks run in key
                        ' mode.
                        Dim importFilePath = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim
                        If importFilePath.Trim.Length > 0 Then
                            ' A missing verify file stops the run at once with a message. The pay
                            ' code errors are not written out on this path.
                            If Not IO.File.Exists(importFilePath) Then
                                MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", importFilePath, Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Return
                            End If
                            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(employeeKeyDictionary, _schoolsDict, _payrollErrorDict) Then
                                anyErrorFound = True
                            End If

                            ' Filled by the loader below, mapping each SSN in the verify file to
                            ' its key. ValidateUdfFileData then compares it with the keys loaded
                            ' for the people in the time cards.
                            Dim importSsnKeyDictionary = New Dictionary(Of String, String)
                            If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDictionary, importFilePath, _payrollErrorDict, employeeKey) Then
                                anyErrorFound = True
                            End If

                            If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, importSsnKeyDictionary, employeeKeyDictionary, _schoolsDict, _payrollErrorDict, "none") Then
                                anyErrorFound = True
                            End If

                        End If
                    Else
                        employeeKeyDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(employeeKeyDictionary, _schoolsDict, _payrollErrorDict) Then
                            anyErrorFound = True
                        End If
                    End If

                End If

                ' Errors from the key, SSN and verify checks land in the same error dictionary and
                ' report path as the pay code errors. The extract is not built when any stage
                ' failed.
                If anyErrorFound Then
                    Dim errorMessage = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, _extractFilePath)
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorMessage)
                    Return

                Else '<-- we have a clean extract sourceData.,  build outputfile

                    BuildPayrollOutputFile(timeCardSummary, paycodesDictionary, employeeKeyDictionary, usesUdf)

                End If

                ' The extract is saved to the same path used for the error report, so a successful
                ' run replaces any earlier report at that path.
                If Support.FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                    MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Reads a whitespace-separated verify file into importSsnKeyDictionary, with SSN as the
        ''' first token and key as the second. It returns True when any SSN or key appears twice.
        ''' Every duplicate is recorded as a verify file error, and reading goes on so all
        ''' duplicates are reported.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), ByVal filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), ByVal employeeKey As String) As Boolean

            Dim anyErrorFound As Boolean

            Dim regex As New Text.RegularExpressions.Regex("\s+")
            Dim employeKeyList As New List(Of String)

            Using readSsnToEmpKeyFile As New System.IO.StreamReader(filePath)

                Try
                    Do While readSsnToEmpKeyFile.Peek <> -1
                        ' Runs of spaces or tabs collapse to one space before the split. "111 \t
                        ' K1  x" gives three tokens, and tokens after the second are ignored. A
                        ' blank line gives one empty token and is skipped by the length check.
                        Dim line = Split(regex.Replace(readSsnToEmpKeyFile.ReadLine(), " ").Trim, " ")
                        If line.Length >= 2 Then
                            Dim ssn = line(0)
                            Dim employeeKeyValue = line(1)
                            ' The first occurrence of an SSN is kept, and later ones are only
                            ' reported.
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                anyErrorFound = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeKeyValue, String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn), errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, employeeKeyValue)
                            End If
                            ' Keys are compared after trimming and with case kept, so "K1" and
                            ' "k1" count as different keys.
                            If employeKeyList.Contains(employeeKeyValue.Trim) Then
                                anyErrorFound = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeKeyValue, String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, employeeKeyValue), errorDict)
                            Else
                                employeKeyList.Add(employeeKeyValue.Trim)
                            End If
                        End If
                    Loop
                Catch ex As Exception
                    Throw
                Finally
                    readSsnToEmpKeyFile.Close()
                End Try

            End Using

            Return anyErrorFound

        End Function

        ''' <summary>
        ''' Works in two passes. The first combines hours from rows that share person, serial and
        ''' pay code into one entry per merged key. The second walks those keys in sorted order and
        ''' writes one fixed-width record each. Rows with both ST and OT hours add one entry for
        ''' each kind.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByVal useUdf As Boolean)

            '   2b.  Loop thru Data and for each person Summary record write Appropriate records to Export File

            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim payCodeName As String
            Dim payCodeNameSt As String
            Dim payCodeNameOt As String

            Dim companyCode As String
            Dim schoolCode As String

            Dim payCodeAccountValue As String

            ' Keyed by "person serial paycode", where person is the key or the SSN. The value is
            ' the first summary row seen for that key. Later rows add their hours onto that same
            ' object, so the items in timeCardSummary have their hour totals changed. A row with
            ' both kinds of hours can be stored under two keys.
            Dim summaryDict As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
            Dim mergedKey As String
            ' Any casing of "true" switches the serial from the school code to the work area name.
            Dim useWorksheet = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "useworkarea", _iniDictionary).Trim

            Dim payCodeSerial As String
            If String.Compare(useWorksheet, "true", True) = 0 Then
                _workareaDict = Data.Collections.WorkAreas.GetWorkAreaDictionary
            End If

            For Each tcSummary In timeCardSummary
                payCodeName = paycodesDict(tcSummary.Paycode).PayCodeName.Trim
                payCodeNameSt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, _iniDictionary).Trim
                payCodeNameOt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, _iniDictionary).Trim
                ' The company code is looked up by the lowercased school code. A missing one
                ' throws, which ends the whole build, instead of recording a payroll error.
                companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", _schoolsDict(tcSummary.SchoolID).Code.ToLower, _iniDictionary).Trim
                If companyCode.Trim.Length = 0 Then
                    Throw New ArgumentException(String.Format("Missing Company Code for school {0} ", _schoolsDict(tcSummary.SchoolID).Code.ToLower))
                End If

                If String.Compare(useWorksheet, "true", True) = 0 Then
                    ' Up to the first three characters of the work area name become
                    ' the serial. _workareaDict is loaded only when useworkarea is "true".
                    payCodeSerial = Strings.Left(_workareaDict(tcSummary.WorkArea).WorkAreaName, 3)
                Else
                    ' Falls back to the school's own code when the settings give no mapping for
                    ' it.
                    schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(tcSummary.SchoolID).Code.ToLower, _iniDictionary).Trim
                    If schoolCode.Trim.Length = 0 Then
                        schoolCode = _schoolsDict(tcSummary.SchoolID).Code
                    End If
                    payCodeSerial = schoolCode
                End If

                If useUdf Then

                    If tcSummary.STHours <> 0 Then
                        ' Example: key "K1", serial "ABC" and ST code "RG" give the merged key "K1
                        ' ABC RG". A second row with the same three parts adds its ST hours to the
                        ' first row's entry.
                        mergedKey = String.Format("{0} {1} {2}", personSsnudfDict(tcSummary.PersonID).Key, payCodeSerial, payCodeNameSt)
                        If summaryDict.ContainsKey(mergedKey) Then
                            summaryDict(mergedKey).STHours += tcSummary.STHours
                        Else
                            summaryDict.Add(mergedKey, tcSummary)
                        End If
                    End If
                    If tcSummary.OTHours <> 0 Then
                        mergedKey = String.Format("{0} {1} {2}", personSsnudfDict(tcSummary.PersonID).Key, payCodeSerial, payCodeNameOt)
                        If summaryDict.ContainsKey(mergedKey) Then
                            summaryDict(mergedKey).OTHours += tcSummary.OTHours
                        Else
                            summaryDict.Add(mergedKey, tcSummary)
                        End If
                    End If

                Else

                    If tcSummary.STHours <> 0 Then
                        mergedKey = String.Format("{0} {1} {2}", personSsnudfDict(tcSummary.PersonID).SSN, payCodeSerial, payCodeNameSt)
                        If summaryDict.ContainsKey(mergedKey) Then
                            summaryDict(mergedKey).STHours += tcSummary.STHours
                        Else
                            summaryDict.Add(mergedKey, tcSummary)
                        End If
                    End If
                    If tcSummary.OTHours <> 0 Then
                        mergedKey = String.Format("{0} {1} {2}", personSsnudfDict(tcSummary.PersonID).SSN, payCodeSerial, payCodeNameOt)
                        If summaryDict.ContainsKey(mergedKey) Then
                            summaryDict(mergedKey).OTHours += tcSummary.OTHours
                        Else
                            summaryDict.Add(mergedKey, tcSummary)
                        End If
                    End If

                End If

            Next

            ' The keys are sorted with the default string comparison, so records come out grouped
            ' by person, then serial, then pay code.
            Dim mergedKeyList As New List(Of String)
            For Each kvp In summaryDict
                mergedKeyList.Add(kvp.Key)
            Next
            mergedKeyList.Sort()
            For Each mergedKeyString In mergedKeyList

                If summaryDict.ContainsKey(mergedKeyString) Then

                    Dim tcItem = summaryDict(mergedKeyString)

                    ' The company code and serial are worked out again from the stored row. For
                    ' merged entries that is the first row seen for the key.
                    payCodeName = paycodesDict(tcItem.Paycode).PayCodeName.Trim
                    payCodeNameSt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, _iniDictionary).Trim
                    payCodeNameOt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, _iniDictionary).Trim
                    companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", _schoolsDict(tcItem.SchoolID).Code.ToLower, _iniDictionary).Trim
                    If companyCode.Trim.Length = 0 Then
                        Throw New ArgumentException(String.Format("Missing Company Code for school {0} ", _schoolsDict(tcItem.SchoolID).Code.ToLower))
                    End If

                    If String.Compare(useWorksheet, "true", True) = 0 Then
                        payCodeSerial = Strings.Left(_workareaDict(tcItem.WorkArea).WorkAreaName, 3)
                    Else
                        schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(tcItem.SchoolID).Code.ToLower, _iniDictionary).Trim
                        If schoolCode.Trim.Length = 0 Then
                            schoolCode = _schoolsDict(tcItem.SchoolID).Code
                        End If
                        payCodeSerial = schoolCode
                    End If

                    ' The pay code is the last space-separated token of the merged key.
                    payCodeAccountValue = mergedKeyString.Substring(mergedKeyString.LastIndexOf(" "c) + 1).Trim
                    ' The last token is compared case-insensitively with the row's ST code. A
                    ' match writes ST hours, and anything else writes OT hours with the OT code.
                    If String.Compare(payCodeAccountValue, payCodeNameSt, True) = 0 Then

                        ' Fixed columns: "01C901" padded to 7, company code padded to 5, the
                        ' yyyyMMdd date, the key or SSN right-aligned in 30, 4 spaces, the pay
                        ' code in 2, hours as 15 digits with two decimals (12.5 gives
                        ' "000000000012.50"), "#", "0" right-aligned in 22, 5 spaces, and the
                        ' serial padded to 28. Widths are minimums, so longer values shift later
                        ' columns.
                        _outputDataSb.AppendFormat("{0,-7}{1,-5}{2,8}{3,30}{8,4}{4,-2}{5}{6,1}{7,22}{8,5}{9,-28}{10}", "01C901", companyCode, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), IIf(useUdf, personSsnudfDict(tcItem.PersonID).Key, personSsnudfDict(tcItem.PersonID).SSN), payCodeNameSt, tcItem.STHours.ToString("000000000000.00"), "#", "0", " ", payCodeSerial, Environment.NewLine)
                    Else '<-- assume it is Overtime

                        _outputDataSb.AppendFormat("{0,-7}{1,-5}{2,8}{3,30}{8,4}{4,-2}{5}{6,1}{7,22}{8,5}{9,-28}{10}", "01C901", companyCode, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), IIf(useUdf, personSsnudfDict(tcItem.PersonID).Key, personSsnudfDict(tcItem.PersonID).SSN), payCodeNameOt, tcItem.OTHours.ToString("000000000000.00"), "#", "0", " ", payCodeSerial, Environment.NewLine)

                    End If

                End If

            Next

        End Sub
#End Region

#Region " General Ledger Process "

        ''' <summary>
        ''' Writes one tab-separated journal line per run of rows that share a company-number,
        ''' account and school key. When the key changes, the previous group is written before the
        ''' new row is added to fresh totals. The last group is written after the loop. Rows with
        ''' the same key that are not next to each other produce separate lines.
        ''' </summary>
        Private Sub ProcessGeneralLedger()

            Try
                Dim glJournalSummaryInfoList = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim glAccountCrossRefDict As Dictionary(Of String, String)
                ' With no cross-reference section, or an empty one, an empty dictionary is used,
                ' so every account key is written as built.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAccountCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glAccountCrossRefDict = New Dictionary(Of String, String)
                End If

                Dim accountKey As String

                Dim debitValue As Decimal = 0.0
                Dim creditValue As Decimal = 0.0
                Dim creditOrDebitsign As Integer

                Dim targetGl As String = String.Empty
                Dim targetCompanyCode As String = String.Empty
                Dim fauxCreditDebitValue As Decimal
                Dim firstRecordWritten As Boolean

                Dim glAccountDescription As String = String.Empty
                Dim companyCode As String = String.Empty
                Dim companyNumber As String = String.Empty
                Dim schoolCode As String = String.Empty

                For Each gljSummInfo In glJournalSummaryInfoList
                    ' The company number, company code and school code all come from settings
                    ' keyed by the lowercased school code. A missing number or code throws and
                    ' ends the journal before anything is saved.
                    companyNumber = INI_SharedFileHander.RetrieveBaseValue("[CompanyNumber]", gljSummInfo.SchoolCode.ToLower, _iniDictionary).Trim
                    If companyNumber.Trim.Length = 0 Then
                        Throw New ArgumentException(String.Format("Missing Company Number for school {0} ", gljSummInfo.SchoolCode))
                    End If
                    companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", gljSummInfo.SchoolCode.ToLower, _iniDictionary).Trim
                    If companyCode.Trim.Length = 0 Then
                        Throw New ArgumentException(String.Format("Missing Company Code for school {0} ", gljSummInfo.SchoolCode))
                    End If
                    schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", gljSummInfo.SchoolCode.ToLower, _iniDictionary).Trim
                    If schoolCode.Trim.Length = 0 Then
                        schoolCode = gljSummInfo.SchoolCode
                    End If
                    ' Example: company number "10", account "4000" and school code "ABC" give
                    ' "10-4000-ABC".
                    accountKey = String.Format("{0}-{1}-{2}", companyNumber, gljSummInfo.GlAccountNumber, schoolCode)

                    ' The first row, where targetGl is still empty, or a row with the same key,
                    ' only adds to the running totals. Any other key writes out the group held so
                    ' far.
                    If String.IsNullOrEmpty(targetGl) OrElse String.Compare(accountKey, targetGl) = 0 Then


                    Else
                        ' The cross-reference is looked up with the lowercased key. Without a
                        ' match, the built key is written.
                        If glAccountCrossRefDict.ContainsKey(targetGl.ToLower) Then
                            targetGl = glAccountCrossRefDict(targetGl.ToLower)
                        End If

                        ' Moves a negative total to the other side: a credit of -40 becomes a
                        ' debit of 40 with the credit set to 0. Only one side is moved, and the
                        ' credit side is checked first.
                        If creditValue < 0.0 Then
                            debitValue += Math.Abs(creditValue)
                            creditValue = 0.0
                        ElseIf debitValue < 0.0 Then
                            creditValue += Math.Abs(debitValue)
                            debitValue = 0.0
                        End If

                        ' Together with the negation below, the written amount is positive for a
                        ' debit and negative for a credit, whatever the account type. A debit of
                        ' 100 writes 100 and a credit of 100 writes -100.
                        If creditOrDebitsign = -1 Then
                            If debitValue > 0.0 Then
                                fauxCreditDebitValue = debitValue * -1
                            Else
                                fauxCreditDebitValue = creditValue
                            End If
                        Else
                            If creditValue > 0.0 Then
                                fauxCreditDebitValue = creditValue
                            Else
                                fauxCreditDebitValue = debitValue * -1
                            End If
                        End If

                        fauxCreditDebitValue *= -1

                        ' A group whose debits and credits both sum to zero writes no line.
                        If creditValue <> 0.0 OrElse debitValue <> 0.0 Then
                            ' Tab-separated fields: company code, end date as yyyyMMdd, GL account
                            ' after cross-reference, amount as "#0.00" (1234.5 gives "1234.50"),
                            ' description, "Zalnevel".
                            _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{6}", targetCompanyCode, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), targetGl, fauxCreditDebitValue.ToString("#0.00"), glAccountDescription, "Zalnevel", Environment.NewLine, Chr(9))
                        End If

                        debitValue = 0.0
                        creditValue = 0.0


                    End If

                    ' The type, key and description come from the latest row of the group. Only -1
                    ' counts as a debit-type account.
                    creditOrDebitsign = gljSummInfo.GlaccountType
                    ' These are set only after the previous group has been written, because that
                    ' write still needs the old key, company code and description.
                    targetGl = accountKey
                    targetCompanyCode = companyCode
                    glAccountDescription = gljSummInfo.GlDescription

                    If gljSummInfo.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitValue += gljSummInfo.Amount
                    Else
                        creditValue += gljSummInfo.Amount
                    End If

                    ' Marks that at least one row was read. An empty list writes nothing, and the
                    ' journal file is saved empty.
                    firstRecordWritten = True

                Next

                ' Writes the last group with the same steps as the change of key. After the loop,
                ' companyCode holds the last row's value, which is the same as targetCompanyCode.
                If firstRecordWritten Then

                    If glAccountCrossRefDict.ContainsKey(targetGl.ToLower) Then
                        targetGl = glAccountCrossRefDict(targetGl.ToLower)
                    End If

                    If creditValue < 0.0 Then
                        debitValue += Math.Abs(creditValue)
                        creditValue = 0.0
                    ElseIf debitValue < 0.0 Then
                        creditValue += Math.Abs(debitValue)
                        debitValue = 0.0
                    End If

                    If creditOrDebitsign = -1 Then
                        If debitValue > 0.0 Then
                            fauxCreditDebitValue = debitValue * -1
                        Else
                            fauxCreditDebitValue = creditValue
                        End If
                    Else
                        If creditValue > 0.0 Then
                            fauxCreditDebitValue = creditValue
                        Else
                            fauxCreditDebitValue = debitValue * -1
                        End If
                    End If

                    fauxCreditDebitValue *= -1

                    If creditValue <> 0.0 OrElse debitValue <> 0.0 Then
                        _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{6}", companyCode, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), targetGl, fauxCreditDebitValue.ToString("#0.00"), glAccountDescription, "Zalnevel", Environment.NewLine, Chr(9))
                    End If
                End If


            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Writes one tab-separated line for every deposit row, with no grouping. Lines are
        ''' numbered in order, starting at 1. Each deposit needs a checkbook cross-reference,
        ''' otherwise the whole report stops.
        ''' </summary>
        Private Sub ProcessDepositReports()

            Try
                Dim glDepositReportSummaryInfoList = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

                Dim glAccountCrossRefDict As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAccountCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glAccountCrossRefDict = New Dictionary(Of String, String)
                End If

                Dim checkBookCrossRefDict As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[CheckBookCrossRef]") AndAlso _iniDictionary("[CheckBookCrossRef]").Count > 0 Then
                    checkBookCrossRefDict = _iniDictionary("[CheckBookCrossRef]")
                Else
                    checkBookCrossRefDict = New Dictionary(Of String, String)
                End If


                Dim accountKey As String
                Dim startId As Integer = 1

                Dim companyCode As String
                Dim companyNumber As String
                Dim schoolCode As String
                Dim checkBookKey As String
                Dim checkbookValue As String

                For Each glDeposit In glDepositReportSummaryInfoList

                    companyNumber = INI_SharedFileHander.RetrieveBaseValue("[CompanyNumber]", glDeposit.SchoolCode.ToLower, _iniDictionary).Trim
                    If companyNumber.Trim.Length = 0 Then
                        Throw New ArgumentException(String.Format("Missing Company Number for school {0} ", glDeposit.SchoolCode))
                    End If
                    companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", glDeposit.SchoolCode.ToLower, _iniDictionary).Trim
                    If companyCode.Trim.Length = 0 Then
                        Throw New ArgumentException(String.Format("Missing Company Code for school {0} ", glDeposit.SchoolCode))
                    End If
                    schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", glDeposit.SchoolCode.ToLower, _iniDictionary).Trim
                    If schoolCode.Trim.Length = 0 Then
                        schoolCode = glDeposit.SchoolCode
                    End If
                    ' Built the same way as the journal's account key and mapped through the same
                    ' cross-reference. Here the mapping is done per row, before the line is
                    ' written.
                    accountKey = String.Format("{0}-{1}-{2}", companyNumber, glDeposit.GlAccountNumber, schoolCode)
                    If glAccountCrossRefDict.ContainsKey(accountKey.ToLower) Then
                        accountKey = glAccountCrossRefDict(accountKey.ToLower)
                    End If

                    ' The key is the deposit description and company code joined by "|", then
                    ' lowercased for the lookup. For example "Lunch|C1" is looked up as
                    ' "lunch|c1".
                    checkBookKey = String.Format("{0}|{1}", glDeposit.Description, companyCode)
                    If checkBookCrossRefDict.ContainsKey(checkBookKey.ToLower) Then
                        checkbookValue = checkBookCrossRefDict(checkBookKey.ToLower)
                    Else
                        Throw New ArgumentException(String.Format("Missing [CheckBookCrossRef] for {0} in CorporateV10.Txt.  Please correct and try again.", checkBookKey))
                    End If


                    ' Fields in order: company code, sequence number, "Enter Transaction", an
                    ' increase adjustment for amounts of zero or more and a decrease adjustment
                    ' otherwise, checkbook, comment, post date as yyyyMMdd, amount, school code
                    ' and deposit number joined by "-", and the account.
                    _outputDataSb.AppendFormat("{0}{11}{1}{11}{2}{11}{3}{11}{4}{11}{5}{11}{6}{11}{7}{11}{8}{11}{9}{10}", companyCode, startId, "Enter Transaction", IIf(glDeposit.Amount >= 0.0, "Increase Adjustment", "Decrease Adjustment"), checkbookValue, glDeposit.Comment, glDeposit.PostDate.Year.ToString("0000") & glDeposit.PostDate.Month.ToString("00") & glDeposit.PostDate.Day.ToString("00"), glDeposit.Amount, String.Format("{0}-{1}", schoolCode, glDeposit.SchoolDepositNumber), accountKey, Environment.NewLine, Chr(9))
                    startId += 1

                Next
            Catch ex As Exception
                Throw
            End Try

        End Sub

#End Region

    End Class
End Namespace
