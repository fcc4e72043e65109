Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center

    Friend NotInheritable Class Center1005500053

        ' ReSharper disable FieldCanBeMadeReadOnly.Local
        ' ReSharper disable PrivateFieldCanBeConvertedToLocalVariable
#Region "Class Variables"
        Private ReadOnly _workSheetName As String
        Private ReadOnly _extractFilePath As String
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _targetUsage As Support.UsageContent
        Private _outputDataSB As StringBuilder
        Private ReadOnly _startDate As DateTime = New Date(1900, 1, 1)
        Private _endDate As DateTime = New Date(1900, 1, 1)
        Private ReadOnly _regionId As Integer
        Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
        Private ReadOnly _parentForm As FrmGenericEtlOperations
        Private _opsCompleted As Boolean
        Private _payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))
        Private _schoolsDict As Dictionary(Of Integer, School)
        Private _workareaDict As Dictionary(Of Integer, WorkArea)
#End Region

#Region "Properties"

        ''' <summary>
        ''' True only after ProcessOperations has saved the workbook; payroll and GL runs never set
        ''' it.
        ''' </summary>
        Public ReadOnly Property OpsCompleted As Boolean
            Get
                Return _opsCompleted
            End Get
        End Property
#End Region

#Region "Constructors"

        ''' <summary>
        ''' Leaves every field at its default and _schoolsDict Nothing. Payroll and GL runs read
        ''' _schoolsDict, so they need one of the other constructors.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' This constructor call is used to produce payroll and General Ledger Files and CorporateV10 queries
        ''' </summary>
        ''' <param name="folder">Either a folder or path name for the output files</param>
        ''' <param name="filename">The name of the output file to be produced</param>
        ''' <param name="targetUsage">What usage your customer is using Payroll or General Ledger</param>
        ''' <param name="startDate">Start date of period identified by period ending date</param>
        ''' <param name="endDate">Period ending date</param>
        ''' <param name="regionid">Zalnevel Region Id</param>
        ''' <param name="iniDictionary"></param>
        Public Sub New(folder As String, filename As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As DateTime = #1900-01-01#, Optional endDate As DateTime = #1900-01-01#, Optional regionid As Integer = 0)
            ' Nothing is validated here; a null folder or filename throws NullReferenceException
            ' on Trim. _workSheetName and _parentForm stay Nothing, so this constructor serves
            ' Payroll and General_Ledger only.
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = $"{_folderName}\{_filename}"
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                ' Only the reference is stored, so later changes the caller makes to this
                ' dictionary are seen here.
                _iniDictionary = iniDictionary
                ' Since we are doing payroll and general ledger almost always for all schools we are going to pre-load this
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' For CSV/Spreadsheet Operations
        ''' </summary>
        ''' <param name="workBookPath">Full path to the Excel Work Book</param>
        ''' <param name="workSheetName">Name of the Work Sheet Tab (Normally we have 2 for Operations Accounts & Sub Accounts</param>
        '''<param name="targetUsage">What usage your customer is using Operations</param>
        ''' <param name="startDate">Start date of period identified by period ending date</param>
        ''' <param name="endDate">Period ending date</param>
        ''' <param name="regionid">Zalnevel Region Id</param>
        ''' <param name="iniDictionary"></param>
        ''' <param name="parentForm"></param>
        Public Sub New(workBookPath As String, workSheetName As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef parentForm As FrmGenericEtlOperations, Optional startDate As DateTime = #1900-01-01#, Optional endDate As DateTime = #1900-01-01#, Optional regionid As Integer = 0)

            If String.IsNullOrEmpty(workBookPath) Then
                Throw New ArgumentException("Work Book Name is required")
            End If

            If String.IsNullOrEmpty(workSheetName) Then
                Throw New ArgumentException("Work Sheet Name is required")
            End If

            Try
                ' _filename and _folderName stay Nothing with this constructor, so a
                ' General_Ledger run, which builds names from _filename, needs the other
                ' constructor.
                _extractFilePath = workBookPath
                _workSheetName = workSheetName
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                _parentForm = parentForm
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

#Region "General Public Methods"

        ''' <summary>
        ''' This routine gathers the information needed to retrieve payroll data
        ''' from the CorporateV10 database.  Or General Ledger detail from CorporateV10.
        ''' </summary>
        Public Sub ProcessExtract()
            Dim finalMessage As String

            Try
                ' Initial capacity of one million characters; the builder grows past it if needed.
                _outputDataSB = New StringBuilder(1000000)

                finalMessage = "Results successfully saved to "
                If _targetUsage = Support.UsageContent.Payroll Then
                    ' A fresh error dictionary for each payroll run, so errors from an earlier run
                    ' on this instance are not written again.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ProcessPayroll()
                ElseIf _targetUsage = Support.UsageContent.General_Ledger Then
                    ProcessGeneralLedger()

                    ' Time to save the GL results and update the Ledger Posting Limit
                    Dim pathName As String = Path.GetFullPath(_extractFilePath).Replace(_filename, "")
                    ' Every dot in _filename gets the suffix, so "Export.txt" becomes
                    ' "Export_GL.txt". A name with no dot gets the suffix appended at the end.
                    Dim fileName As String = pathName & If(_filename.Contains("."), _filename.Replace(".", "_GL."), _filename & "_GL")

                    If Not Support.FileHelper.SaveDataToFile(_outputDataSB.ToString, fileName) Then
                        'A problem has been encountered with saving to the designated file
                        MessageBox.Show($"Attempt to save file to {fileName} has failed.", "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If

                    ' Reset the string builder for the deposit reports
                    finalMessage = $"{finalMessage}{fileName} and "
                    ' ProcessDepositReports appends to _outputDataSB, so the builder must be
                    ' replaced after the GL text is saved or the DR file would repeat the journal
                    ' lines.
                    _outputDataSB = New StringBuilder(1000000)

                    ' With the routine below we copy insert the results into _outputDataSB so the file can be saved
                    ProcessDepositReports()
                    fileName = pathName & If(_filename.Contains("."), _filename.Replace(".", "_DR."), _filename & "_DR")
                    If Not Support.FileHelper.SaveDataToFile(_outputDataSB.ToString, fileName) Then
                        MessageBox.Show($"Attempt to save file to {fileName} has failed.", "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If

                    finalMessage += fileName
                    MessageBox.Show(finalMessage, "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Reached only after both files are saved, because either failed save returns
                    ' first. It runs after the completion message is dismissed. The new limit is
                    ' the day after the period end; for example, an end of 31 March gives 1 April.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                ElseIf _targetUsage = Support.UsageContent.Operations Then
                    ProcessOperations()
                End If
            Catch
                Throw
            End Try
        End Sub

        Private Sub ProcessPayroll()
            Try
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)

                ' It is possible to run time cards for employees by school/program using payCodeRestriction in the ini
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                ' employeekey decides which identifier every output line uses, so the run cannot
                ' continue without it.
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                Dim payrollIssueFound As Boolean

                ' Load the person list with payroll information
                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary
                Dim paycodeName, ptPayCode As String, otPayCode As String

                ' Make sure the paycode exists in the ini file
                For Each timeCardSummaryItem As TCSummaryHoursByPayCodeItem In timeCardSummary
                    ' Throws KeyNotFoundException if a time card carries a pay code ID missing
                    ' from paycodesDict or a school ID missing from _schoolsDict.
                    paycodeName = paycodesDict(timeCardSummaryItem.Paycode).PayCodeName.Trim
                    ptPayCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName.ToLower, _iniDictionary).Trim
                    otPayCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName.ToLower, _iniDictionary).Trim
                    ' A code is only required for an hour type that is nonzero on the card, so a
                    ' pay code with only ST hours needs no OT entry. Every item is checked before
                    ' aborting so the error file lists all missing codes.
                    If timeCardSummaryItem.STHours <> 0D And ptPayCode.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(timeCardSummaryItem.SchoolID).Code, timeCardSummaryItem.PersonName, $"Pay Code ST {paycodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        payrollIssueFound = True
                    ElseIf timeCardSummaryItem.STHours <> 0D And ptPayCode.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(timeCardSummaryItem.SchoolID).Code, timeCardSummaryItem.PersonName, $"Pay Code ST {paycodeName} is greater than two characters in the CorporateV10.txt", _payrollErrorDict)
                        payrollIssueFound = True
                    End If
                    If timeCardSummaryItem.OTHours <> 0D And otPayCode.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(timeCardSummaryItem.SchoolID).Code, timeCardSummaryItem.PersonName, $"Pay Code OT {paycodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        payrollIssueFound = True
                    ElseIf timeCardSummaryItem.OTHours <> 0D And otPayCode.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(timeCardSummaryItem.SchoolID).Code, timeCardSummaryItem.PersonName, $"Pay Code OT {paycodeName} is greater than two characters in the CorporateV10.txt", _payrollErrorDict)
                        payrollIssueFound = True
                    End If
                Next

                If payrollIssueFound Then
                    Dim errMsg As String = $"Errors have been discovered which prevent further processing of Time Card from Zalnevel due to missing Pay Code Information.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    ' The error report is written to _extractFilePath, the path the payroll file
                    ' would have used.
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errMsg)
                    Return
                End If

                ' Try to get Person SSN_Key structures.  We may use a new generic file from an HRIS system as the source
                ' in which case we compare that to what is in the database to determine if employees have been added,
                ' removed or changed, but we still use the system key for the payroll output file.
                '
                ' We may use the PersonId instead of the SSN if you have WF or other software that uses the SSN.
                ' PeopleSoft requires an SSN.  In WF or their equivalent, employees have an alternate key (generally another
                ' code for the person, in WF theirs is called employee key, or people code.
                Dim useUdf As Boolean = False
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)

                ' employeekey is compared case-insensitively. "ZalnevelSSN" writes the SSN,
                ' "ZalnevelIDNum" uses the person ID mapping, and any other value is passed to
                ' LoadPersonIdSsnUdfStructureDict. Only the first case leaves useUdf False.
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    ' I have an integration option created for those sites using WF or Oracle PayFactors which uses the PersonId for it's key
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    End If
                    useUdf = True
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        payrollIssueFound = True
                    End If
                    Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                    ' The verify file is optional and only read when the key is not the SSN. If
                    ' the file is missing, the run stops with a message box and errors recorded so
                    ' far are not written out.
                    If verifyFilePath.Trim.Length > 0 Then
                        ' Make sure it exists
                        If Not File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If
                        ' Make sure Ssn_Key person structure is free of errors
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                            payrollIssueFound = True
                        End If
                        ' Treat the ssn_Key file from your HR System as the source and compare to what we have in the system archive
                        Dim importSsnKeyDictionary As New Dictionary(Of String, String)
                        LoadEmployeeKeyPayrollImportSSNToKeyDictionary(importSsnKeyDictionary, verifyFilePath, _payrollErrorDict, employeeKey)
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, importSsnKeyDictionary, personSsnudfDict, _schoolsDict, _payrollErrorDict, "none") Then
                            payrollIssueFound = True
                        End If
                    End If
                Else
                    ' The SSN path only checks SSN errors; no verify file is read.
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    ' Make sure it is free of errors
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                        payrollIssueFound = True
                    End If
                End If

                ' All validations above run before this check, so one error file reports every key
                ' and SSN problem together.
                If payrollIssueFound Then
                    Dim errMsg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errMsg)
                    Return
                End If

                BuildPayrollOutputFile(timeCardSummary, paycodesDict, personSsnudfDict, useUdf)

                If Support.FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' This method reads a SSN Tab Delimited File and put it in a dictionary
        ''' </summary>
        ''' <param name="importSsnKeyDictionary">Dictionary filled in by this method</param>
        ''' <param name="filePath">This routine requires that the SSN be first followed by KeyID then subsequent columns</param>
        ''' <param name="errorDict"></param>
        ''' <param name="employeeKey"></param>
        Private Sub LoadEmployeeKeyPayrollImportSSNToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of Support.PayrollError, List(Of String)), employeeKey As String)
            Dim ssn, keyid As String
            Dim fileRow() As String
            Dim regEx As New System.Text.RegularExpressions.Regex("\s+")
            Dim keyidList As New List(Of String)
            Using dataReader = New StreamReader(filePath)
                Try
                    ' Read line and split each line out to look for key
                    While dataReader.Peek <> -1
                        ' Runs of whitespace, tabs included, collapse to one space, so columns may
                        ' be separated by tabs or spaces. Leading whitespace is trimmed, and lines
                        ' with fewer than two tokens are skipped.
                        fileRow = Split(regEx.Replace(dataReader.ReadLine(), " ").Trim, " ")
                        If fileRow.Length >= 2 Then
                            ssn = fileRow(0)
                            keyid = fileRow(1)

                            ' The SSN should only be unique always
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                ' SSNs should only be found once
                                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, keyid, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, keyid)
                            End If

                            ' We are running payroll using the employees assigned keyid in Zalnevel 
                            If keyidList.Contains(keyid.Trim) Then
                                ' PersonIds can only be in the file once. Two different social security numbers have the same number
                                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, keyid, $"{employeeKey} {keyid} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                keyidList.Add(keyid.Trim)
                            End If

                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    dataReader.Close()
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' This method builds the output file that can be imported into the Banks payroll interface
        ''' </summary>
        ''' <param name="timeCardSummary">The time cards that we are going to combine to create the results file for the state</param>
        ''' <param name="paycodesDict">ST & OT Paycodes defined by the state</param>
        ''' <param name="personSsnudfDict">PersonId cross-referenced to current SSN</param>
        ''' <param name="useUdf">flags which ssn type is being used</param>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), useUdf As Boolean)

            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim timeCardSummaryItem As TCSummaryHoursByPayCodeItem
            Dim timeCardSummaryDict As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)

            Dim timeCardKey As String
            Dim wagePayCodeName, wageCode, overtimeCode, companyCode, schoolCode As String

            Dim useWorkAreaForSchoolCode As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "useworkarea", _iniDictionary).Trim
            If String.Compare(useWorkAreaForSchoolCode, "true", True) = 0 Then
                _workareaDict = WorkAreas.GetWorkAreaDictionary
            End If

            ' In the payroll export we have to sum the hours for each employee.  Summing the hours cannot be done at the database level  
            ' because it would involve crushing the timeCardHoursId
            For Each timeCardSummaryItem In timeCardSummary
                ' We are just going to assume the customer has created the CorporateV10 name the match what their payroll provider requires.
                wagePayCodeName = paycodesDict(timeCardSummaryItem.Paycode).PayCodeName.Trim
                wageCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", wagePayCodeName.ToLower, _iniDictionary).Trim
                overtimeCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", wagePayCodeName.ToLower, _iniDictionary).Trim
                companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", _schoolsDict(timeCardSummaryItem.SchoolID).Code.ToLower, _iniDictionary).Trim
                If companyCode.Trim.Length = 0 Then
                    ' Throwing here ends the run before ProcessPayroll calls SaveDataToFile, so no
                    ' partial payroll file is written.
                    Throw New ArgumentException($"Missing Company Code for school {_schoolsDict(timeCardSummaryItem.SchoolID).Code.ToLower} ")
                End If

                If String.Compare(useWorkAreaForSchoolCode, "true", True) = 0 Then
                    ' A work area name shorter than three characters is used whole. A work
                    ' area ID missing from _workareaDict throws
                    ' KeyNotFoundException.
                    schoolCode = Strings.Left(_workareaDict(timeCardSummaryItem.WorkArea).WorkAreaName, 3)
                Else
                    schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(timeCardSummaryItem.SchoolID).Code.ToLower, _iniDictionary).Trim
                    If schoolCode.Trim.Length = 0 Then
                        schoolCode = _schoolsDict(timeCardSummaryItem.SchoolID).Code
                    End If
                End If

                ' We are using the employeeKey cross referenced by the SSN if the state wants this information
                If useUdf = True Then

                    If timeCardSummaryItem.STHours <> 0D Then
                        ' Some states like PeopleSoft have a 9 digit employee key derived from SSN.  Other states like Wells Fargo use the
                        ' employeekey designated in PEC by HR or populated from either the Zalnevel PersonId or some other source.
                        ' Ssn_Key object has both the employees SSN and EmployeeKey for each employee                       
                        timeCardKey = $"{personSsnudfDict(timeCardSummaryItem.PersonID).Key} {schoolCode} {wageCode}"
                        If timeCardSummaryDict.ContainsKey(timeCardKey) Then
                            ' The first item stored under a key becomes the running total, so
                            ' items in the caller's timeCardSummary list are changed in place. The
                            ' ST branch only adds STHours and the OT branch only OTHours, so one
                            ' item shared by an ST key and an OT key carries both totals.
                            timeCardSummaryDict(timeCardKey).STHours += timeCardSummaryItem.STHours
                        Else
                            timeCardSummaryDict.Add(timeCardKey, timeCardSummaryItem)
                        End If
                    End If
                    If timeCardSummaryItem.OTHours <> 0D Then
                        ' Some states like PeopleSoft have a 9 digit employee key derived from SSN.  Other states like Wells Fargo use the
                        ' employeekey designated in PEC by HR or populated from either the Zalnevel PersonId or some other source.
                        ' Ssn_Key object has both the employees SSN and EmployeeKey for each employee                       
                        timeCardKey = $"{personSsnudfDict(timeCardSummaryItem.PersonID).Key} {schoolCode} {overtimeCode}"
                        If timeCardSummaryDict.ContainsKey(timeCardKey) Then
                            timeCardSummaryDict(timeCardKey).OTHours += timeCardSummaryItem.OTHours
                        Else
                            timeCardSummaryDict.Add(timeCardKey, timeCardSummaryItem)
                        End If
                    End If
                Else
                    'PeopleSoft uses the SSN which we cross-referenced 
                    If timeCardSummaryItem.STHours <> 0D Then
                        ' PeopleSoft requires a 9 digit employee key that it equates to 
                        ' is equivalent to the SSN.
                        '
                        ' Ssn_Key object has both the employees SSN and EmployeeKey for each employee
                        timeCardKey = $"{personSsnudfDict(timeCardSummaryItem.PersonID).SSN} {schoolCode} {wageCode}"
                        If timeCardSummaryDict.ContainsKey(timeCardKey) Then
                            timeCardSummaryDict(timeCardKey).STHours += timeCardSummaryItem.STHours
                        Else
                            timeCardSummaryDict.Add(timeCardKey, timeCardSummaryItem)
                        End If
                    End If
                    If timeCardSummaryItem.OTHours <> 0D Then
                        ' PeopleSoft requires a 9 digit employee key that it equates to 
                        ' is equivalent to the SSN.
                        '
                        ' Ssn_Key object has both the employees SSN and EmployeeKey for each employee
                        timeCardKey = $"{personSsnudfDict(timeCardSummaryItem.PersonID).SSN} {schoolCode} {overtimeCode}"
                        If timeCardSummaryDict.ContainsKey(timeCardKey) Then
                            timeCardSummaryDict(timeCardKey).OTHours += timeCardSummaryItem.OTHours
                        Else
                            timeCardSummaryDict.Add(timeCardKey, timeCardSummaryItem)
                        End If
                    End If
                End If

            Next


            Dim timeCardList As New List(Of String)
            For Each timeCardItem As KeyValuePair(Of String, TCSummaryHoursByPayCodeItem) In timeCardSummaryDict
                timeCardList.Add(timeCardItem.Key)
            Next

            ' Default culture-aware string sort, so records come out ordered by employee key, then
            ' school code, then pay code text.
            timeCardList.Sort()

            For Each timeCardItem As String In timeCardList
                If timeCardSummaryDict.ContainsKey(timeCardItem) Then
                    timeCardSummaryItem = timeCardSummaryDict(timeCardItem)
                    wagePayCodeName = paycodesDict(timeCardSummaryItem.Paycode).PayCodeName.Trim
                    wageCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", wagePayCodeName.ToLower, _iniDictionary).Trim
                    overtimeCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", wagePayCodeName.ToLower, _iniDictionary).Trim
                    companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", _schoolsDict(timeCardSummaryItem.SchoolID).Code.ToLower, _iniDictionary).Trim
                    If companyCode.Trim.Length = 0 Then
                        Throw New ArgumentException($"Missing Company Code for school {_schoolsDict(timeCardSummaryItem.SchoolID).Code.ToLower} ")
                    End If

                    If String.Compare(useWorkAreaForSchoolCode, "true", True) = 0 Then
                        schoolCode = Strings.Left(_workareaDict(timeCardSummaryItem.WorkArea).WorkAreaName, 3)
                    Else
                        schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(timeCardSummaryItem.SchoolID).Code.ToLower, _iniDictionary).Trim
                        If schoolCode.Trim.Length = 0 Then
                            schoolCode = _schoolsDict(timeCardSummaryItem.SchoolID).Code
                        End If
                    End If

                    ' The dictionary key is "employeeKey schoolCode payCode", so the pay code is
                    ' the text after the last space. A
                    ' key whose code matches the ST code writes STHours; every other key writes
                    ' OTHours.
                    If String.Compare(timeCardItem.Substring(timeCardItem.LastIndexOf(" "c) + 1).Trim, wageCode, True) = 0 Then
                        ' Fixed-width payroll record of 127 characters before the newline when no
                        ' value is too long. The fields are: record id "01C901" in 7, company code
                        ' in 5, period end as yyyyMMdd in 8, employee key right-aligned in 30,
                        ' four blanks (argument 8 reused), pay code in 2, hours in 15, "#", "0"
                        ' right-aligned in 22, five blanks, and school code in 28. Widths are
                        ' minimums, so a longer value shifts every later column. For example, 37.5
                        ' hours prints as 000000000037.50.
                        _outputDataSB.AppendFormat("{0,-7}{1,-5}{2,8}{3,30}{8,4}{4,-2}{5}{6,1}{7,22}{8,5}{9,-28}{10}", "01C901", companyCode, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), IIf(useUdf, personSsnudfDict(timeCardSummaryItem.PersonID).Key, personSsnudfDict(timeCardSummaryItem.PersonID).SSN), wageCode, timeCardSummaryItem.STHours.ToString("000000000000.00"), "#", "0", " ", schoolCode, Environment.NewLine)
                    Else
                        _outputDataSB.AppendFormat("{0,-7}{1,-5}{2,8}{3,30}{8,4}{4,-2}{5}{6,1}{7,22}{8,5}{9,-28}{10}", "01C901", companyCode, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), IIf(useUdf, personSsnudfDict(timeCardSummaryItem.PersonID).Key, personSsnudfDict(timeCardSummaryItem.PersonID).SSN), overtimeCode, timeCardSummaryItem.OTHours.ToString("000000000000.00"), "#", "0", " ", schoolCode, Environment.NewLine)
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' This method processes the General Ledger Information 
        ''' </summary>
        Private Sub ProcessGeneralLedger()

            Try

                ' Retrieve GL Journal Summary Information
                Dim journalSummaryList As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                '' GL Account Cross Reference
                Dim glAcctCrossRefDictionary As Dictionary(Of String, String)
                ' The section is used only when present and non-empty. Otherwise an empty
                ' dictionary makes every lookup fall through to the built code.
                glAcctCrossRefDictionary = If(_iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0, _iniDictionary("[GLAcctCrossRef]"), New Dictionary(Of String, String))

                Dim creditAmount, debitAmount As Decimal
                Dim previousKey, xAcctCode As String
                Dim absBalance As Decimal
                Dim previousFlag As Boolean
                Dim previousAcctFlag As Integer
                Dim glDescr As String = String.Empty
                Dim CoNum As String = String.Empty
                Dim CntrNum As String = String.Empty
                Dim orgNum As String = String.Empty
                ' Control-break loop. Consecutive items with the same account code are summed, and
                ' one line is written when the code changes. The list must therefore arrive
                ' grouped by account code; a code that appears in two separate runs produces two
                ' lines.
                For Each journalItem In journalSummaryList

                    ' Build the account code with the active accounting structure
                    ' Dimensions between Company and Location have to match us set in the INI file
                    ' Not very flexible

                    CoNum = INI_SharedFileHander.RetrieveBaseValue("[CompanyNumber]", journalItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If CoNum.Trim.Length = 0 Then
                        Throw New ArgumentException($"Missing Company Number for school {journalItem.SchoolCode} ")
                    End If
                    CntrNum = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", journalItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If CntrNum.Trim.Length = 0 Then
                        Throw New ArgumentException($"Missing Company Code for school {journalItem.SchoolCode} ")
                    End If
                    orgNum = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", journalItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If orgNum.Trim.Length = 0 Then
                        orgNum = journalItem.SchoolCode
                    End If
                    ' Account code is CompanyNumber-GL account-SchoolCode, using the school's own
                    ' code when [SchoolCode] has no entry; for example 10-4000-ABC.
                    xAcctCode = $"{CoNum}-{journalItem.GlAccountNumber}-{orgNum}"


                    ' The first item has no previous group to close.
                    If Not String.IsNullOrEmpty(previousKey) Then
                        ' Case-sensitive comparison on the built code; the cross-reference lookup
                        ' below uses the lower-cased code.
                        If String.Compare(xAcctCode, previousKey, False) <> 0 Then
                            ' Use cross reference account dictionary if you can
                            If glAcctCrossRefDictionary.ContainsKey(previousKey.ToLower) Then
                                previousKey = glAcctCrossRefDictionary(previousKey.ToLower)
                            End If

                            ' This system records credits as a positive number and
                            ' debits as a negative number.  The absolute value is used
                            ' to account for this difference.

                            If debitAmount < 0 Then
                                creditAmount += Math.Abs(debitAmount)
                                debitAmount = 0
                            Else
                                If creditAmount < 0 Then
                                    debitAmount += Math.Abs(creditAmount)
                                    creditAmount = 0
                                End If
                            End If

                            ' previousAcctFlag holds the type of the last item in the group. Items
                            ' of both types in one group add into both totals.
                            If previousAcctFlag = -1 Then
                                ' This is a liability so credits add to
                                ' this balance and debits subtract
                                If creditAmount > 0 Then
                                    ' a credit increases this balances value
                                    absBalance = creditAmount * -1
                                Else
                                    ' a debit decreases this balances value
                                    absBalance = debitAmount
                                End If
                            Else
                                ' As an asset, expense or retained earnings 
                                ' account the values are reversed from above
                                If debitAmount > 0 Then
                                    ' a debit increases this balances value
                                    absBalance = debitAmount
                                Else
                                    ' a credit decreases this balances value
                                    absBalance = creditAmount * -1
                                End If
                            End If

                            ' Reverse Debit and Credit
                            absBalance = absBalance * -1

                            ' Create output line and reset flags
                            ' If both the debit and credit amounts are zero do not write output.
                            If debitAmount <> 0 OrElse creditAmount <> 0 Then
                                ' Tab-separated line: CntrNum, period end as yyyyMMdd, account
                                ' (cross-referenced when mapped), amount with two decimals in the
                                ' current culture's format, description of the last item in the
                                ' group, and the literal "Zalnevel". A group that nets to zero
                                ' writes nothing.
                                _outputDataSB.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{6}", CntrNum, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), previousKey, absBalance.ToString("#0.00"), glDescr, "Zalnevel", Environment.NewLine, vbTab)
                            End If

                            ' Totals reset only when the account code changes, so every item in a
                            ' group adds to one sum.
                            creditAmount = 0
                            debitAmount = 0
                        End If
                    End If

                    previousAcctFlag = journalItem.GlaccountType
                    previousKey = xAcctCode
                    glDescr = journalItem.GlDescription
                    If (journalItem.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit) Then
                        creditAmount += journalItem.Amount
                    Else
                        debitAmount += journalItem.Amount
                    End If
                    previousFlag = True
                Next

                ' Write the last line if needed before exiting the sub routine
                If previousFlag Then
                    ' Use cross reference account dictionary if you can
                    If glAcctCrossRefDictionary.ContainsKey(previousKey.ToLower) Then
                        previousKey = glAcctCrossRefDictionary(previousKey.ToLower)
                    End If

                    If debitAmount < 0 Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0
                    Else
                        If creditAmount < 0 Then
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = 0
                        End If
                    End If

                    If previousAcctFlag = -1 Then
                        ' This is a liability so credits add to
                        ' this balance and debits subtract
                        If creditAmount > 0 Then
                            ' a credit increases this balances value
                            absBalance = creditAmount * -1
                        Else
                            ' a debit decreases this balances value
                            absBalance = debitAmount
                        End If
                    Else
                        ' As an asset, expense or retained earnings 
                        ' account the values are reversed from above
                        If debitAmount > 0 Then
                            ' a debit increases this balances value
                            absBalance = debitAmount
                        Else
                            ' a credit decreases this balances value
                            absBalance = creditAmount * -1
                        End If
                    End If

                    ' Reverse Debit and Credit
                    absBalance = absBalance * -1

                    ' Create output line and reset flags
                    ' If both the debit and credit amounts are zero do not write output.
                    If debitAmount <> 0 OrElse creditAmount <> 0 Then
                        _outputDataSB.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{6}", CntrNum, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), previousKey, absBalance.ToString("#0.00"), glDescr, "Zalnevel", Environment.NewLine, vbTab)
                    End If
                End If

            Catch
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' This method processes the General Ledger Deposit Information records 
        ''' within a specific period
        ''' </summary>
        '''<remarks>This is currently for bank deposits only and does not account 
        ''' for customer deposits.  This does not process previously un-posted 
        ''' adjustments</remarks>
        Private Sub ProcessDepositReports()
            Try

                ' Retrieve GL Deposit Report Information
                ' Similar logic is used for GL deposit report information
                ' with the GL Account values being read from a collection
                ' instead of utilizing duplicate code.  This is done
                ' because GJ File Format & DR should match.  Also this is 
                ' done so that the information can also be viewable from
                ' a report in WorkForce
                Dim glDepositReportList As List(Of GLDepositReportSummaryInfo) = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

                Dim acctCode As String
                Dim xAcctCode As String

                '' GL Account Cross Reference
                Dim glAcctCrossRefDictionary As Dictionary(Of String, String)
                glAcctCrossRefDictionary = If(_iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0, _iniDictionary("[GLAcctCrossRef]"), New Dictionary(Of String, String))

                '' Check Book Cross Reference
                Dim checkBookCrossRefDictionary As Dictionary(Of String, String)

                Dim CoNum As String
                Dim OrgNum As String
                Dim CntrNum As String
                checkBookCrossRefDictionary = If(_iniDictionary.ContainsKey("[CheckBookCrossRef]") AndAlso _iniDictionary("[CheckBookCrossRef]").Count > 0, _iniDictionary("[CheckBookCrossRef]"), New Dictionary(Of String, String))

                Dim checkBookName As String
                ' Loc is a 1-based running sequence over the whole file and is not reset per
                ' school.
                Dim Loc As Integer = 1
                For Each GLDepositReportItem In glDepositReportList

                    CoNum = INI_SharedFileHander.RetrieveBaseValue("[CompanyNumber]", GLDepositReportItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If CoNum.Trim.Length = 0 Then
                        Throw New ArgumentException($"Missing Company Number for school {GLDepositReportItem.SchoolCode} ")
                    End If
                    CntrNum = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", GLDepositReportItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If CntrNum.Trim.Length = 0 Then
                        Throw New ArgumentException($"Missing Company Code for school {GLDepositReportItem.SchoolCode} ")
                    End If

                    OrgNum = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", GLDepositReportItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If OrgNum.Trim.Length = 0 Then
                        OrgNum = GLDepositReportItem.SchoolCode
                    End If

                    acctCode = $"{CoNum}-{GLDepositReportItem.GlAccountNumber}-{OrgNum}"

                    ' Check to see if an account code has been customized for a school
                    xAcctCode = If(glAcctCrossRefDictionary.ContainsKey(acctCode.ToLower), glAcctCrossRefDictionary(acctCode.ToLower), acctCode)

                    ' Set group description for use in the account cross reference
                    checkBookName = $"{GLDepositReportItem.Description}|{CntrNum}"

                    ' Check to see if the deposit description has been customized
                    ' There should always be a deposit description which applies to all locations
                    If checkBookCrossRefDictionary.ContainsKey(checkBookName.ToLower) Then
                        checkBookName = checkBookCrossRefDictionary(checkBookName.ToLower)
                    Else
                        ' Every deposit needs a [CheckBookCrossRef] entry for "description|company
                        ' code", looked up in lower case. This throw comes after the GL file is
                        ' saved, so that file remains while the DR file and the posting limit
                        ' update are skipped.
                        Throw New ArgumentException($"Missing [CheckBookCrossRef] for {checkBookName} in CorporateV10.Txt.  Please correct and try again.")
                    End If

                    ' One tab-separated line per deposit: CntrNum, Loc, "Enter Transaction",
                    ' Increase or Decrease Adjustment by sign (zero counts as Increase), mapped
                    ' checkbook name, comment, post date as yyyyMMdd, Amount with its sign in
                    ' default format, OrgNum-deposit number, and account code.
                    _outputDataSB.AppendFormat("{0}{11}{1}{11}{2}{11}{3}{11}{4}{11}{5}{11}{6}{11}{7}{11}{8}{11}{9}{10}", CntrNum, Loc, "Enter Transaction", IIf(GLDepositReportItem.Amount >= 0, "Increase Adjustment", "Decrease Adjustment"), checkBookName, GLDepositReportItem.Comment, GLDepositReportItem.PostDate.Year.ToString("0000") & GLDepositReportItem.PostDate.Month.ToString("00") & GLDepositReportItem.PostDate.Day.ToString("00"), GLDepositReportItem.Amount, String.Format("{0}-{1}", OrgNum, GLDepositReportItem.SchoolDepositNumber), xAcctCode, Environment.NewLine, vbTab)
                    Loc += 1
                Next

            Catch
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' This method routes the processing of the Excel workbook.  So the Excel routines need to be
        ''' combined in a separate class in the SharedClass file
        ''' </summary>
        Private Sub ProcessOperations()
            Dim xlsApp As Microsoft.Office.Interop.Excel.Application = Nothing
            Dim xlsWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim xlsWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

            Try
                If Not File.Exists(_extractFilePath) Then
                    Throw New ArgumentException($"Excel Workbook {_extractFilePath} does not exist.")
                End If
            Catch ex As Exception
                MessageBox.Show($"{ex.Message}", "Excel Workbook Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try

            ' Start, exit and selection controls are disabled before the Excel work, because the
            ' DoEvents calls below let queued clicks run. Nothing in this class re-enables them,
            ' on success or failure.
            _parentForm.PB_Ops.Visible = True

            _parentForm.PB_Ops.Value = 0
            _parentForm.BtnExit.Enabled = False
            _parentForm.BtnStart.Enabled = False
            _parentForm.Cbx_PeriodEndingDate.Enabled = False
            _parentForm.Cbx_Regions.Enabled = False

            Dim operOpen As Boolean = EtlSharedOpsClass.OpenExcelWorkSheet(xlsApp, xlsWorkBook, xlsWorkSheet, _extractFilePath, _workSheetName)
            If operOpen Then
                _parentForm.PB_Ops.Value = 5
                ' A workbook opened read-only cannot be saved back, so the run stops before any
                ' data is loaded.
                If xlsWorkBook.ReadOnly Then
                    _parentForm.Cursor = Cursors.Default
                    MessageBox.Show($"Unable to continue since this Excel Workbook is currently in a Read Only state.{Environment.NewLine}This indicates the file is currently in use or has had the Read Only File Attribute set.{Environment.NewLine}", "Read Only Excel Workbook", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    EtlSharedClass.CleanupExcelComObjectAfterError(xlsApp, xlsWorkBook, xlsWorkSheet)
                    Return
                End If

                Try
                    ' Gather List of Possible Operations Rows
                    Dim operationsDictionary As New Dictionary(Of String, Dictionary(Of String, String))

                    _parentForm.LblProgress.Text = "Validating "
                    ' DoEvents lets the label repaint while the work runs on the UI thread.
                    Application.DoEvents()

                    GetOperationData(operationsDictionary)
                    EtlSharedOpsClass.LoadExcelSheet(xlsWorkSheet, operationsDictionary, _regionId, _parentForm)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error Loading Operations Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    '  Return any Excel com objects, force garbage collection
                    EtlSharedClass.CleanupExcelComObjectAfterError(xlsApp, xlsWorkBook, xlsWorkSheet)
                    Return
                End Try

                ' Save The work book 
                EtlSharedOpsClass.SaveExcelWorkSheet(xlsApp, xlsWorkBook, xlsWorkSheet, _extractFilePath)

                ' Set only after the save call returns. When OpenExcelWorkSheet returns False, the
                ' method ends with OpsCompleted still False and shows no message here.
                _opsCompleted = True

            End If
        End Sub


        ''' <summary>
        ''' Gather operations data for the region from the CorporateV10 database
        ''' </summary>
        ''' <param name="opsDictionary"></param>
        Private Sub GetOperationData(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
            Try
                _parentForm.LblProgress.Text = "Validating"
                Application.DoEvents()

                EtlSharedOpsClass.InitializeOperationsSharedDictionaries()
                EtlSharedOpsClass.LoadSchoolsAndRegionsRows(opsDictionary, _startDate, _endDate)

                EtlSharedOpsClass.LoadOperationGenericData(opsDictionary, _iniDictionary, _regionId, _startDate, _endDate, EtlSharedClass.UserId, _parentForm)

            Catch ex As Exception
                ' The original exception is replaced by one carrying only its message, which
                ' ProcessOperations then shows.
                Throw New Exception($"Error gathering Generic Operations Data.{Environment.NewLine}Error message: {ex.Message}")
            End Try
        End Sub

#End Region

    End Class

End Namespace
