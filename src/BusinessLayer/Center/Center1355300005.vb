' Builds one of two region extracts for a date range, chosen by the usage value given at
' construction. The payroll path loads time-card summaries, checks every pay code, school code and
' employee key against the ini dictionary and an optional verify file, and stops with an error
' report if any check fails. Otherwise it splits and merges the cards and writes a tab-separated
' hours file. The general ledger path writes per-account debit and credit totals, then one line
' per deposit, into one buffer, saves it, and moves the region's ledger posting limit. Both paths
' write to the same extract path, which receives either the output or the payroll error report.
Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    ''' <summary>
    ''' One instance serves one run. The constructor fixes the path, range, region and lookups, and
    ''' ProcessExtract is the only entry point.
    ''' </summary>
    Friend NotInheritable Class Center1355300005
        Private ReadOnly filename As String
        Private ReadOnly folderName As String
        Private ReadOnly extractFilePath As String = ""
        Private ReadOnly targetUsage As UsageContent
        ''' <summary>
        ''' Both dates default to the same value as the constructor's optional parameters, and the
        ''' constructor always assigns them.
        ''' </summary>
        Private ReadOnly startDate As Date = #1/1/1900#
        Private ReadOnly endDate As Date = #1/1/1900#
        Private ReadOnly regionId As Integer
        ''' <summary>
        ''' Maps a bracketed section name such as "[SchoolCode]" to that section's key/value pairs.
        ''' Every lookup in this class passes the section name with its brackets and a lowercased
        ''' key.
        ''' </summary>
        Private iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Created only on the payroll path, in ProcessExtract, before ProcessPayroll runs. It
        ''' collects errors by category so the whole report can be written at once.
        ''' </summary>
        Private payrollErrDictionary As Dictionary(Of PayrollError, List(Of String))
        Private schoolsDictionary As Dictionary(Of Integer, School)
        ''' <summary>
        ''' Used only by the general ledger path. ProcessPayroll builds its output in a local
        ''' StringBuilder of the same name.
        ''' </summary>
        Private outputDataSb As StringBuilder

        ''' <summary>
        ''' The ini dictionary is kept by reference, not copied, so later changes made by the caller
        ''' are seen here. The schools table is loaded once per instance.
        ''' </summary>
        Sub New(folder As String, filename As String, targetUsage As UsageContent,
                ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Try
                Me.folderName = folder.Trim()
                Me.filename = filename.Trim()
                ' Folder and file are joined with a single backslash after trimming. A folder
                ' "out" and a file "gl.txt" give "out\gl.txt", and a folder that already ends in a
                ' backslash gives a doubled separator.
                extractFilePath = $"{Me.folderName}\{Me.filename}"
                Me.targetUsage = targetUsage
                Me.startDate = startDate
                Me.endDate = endDate
                Me.regionId = regionid
                Me.iniDictionary = iniDictionary ' Get data from CorporateV10.txt file
                ' Later code indexes this dictionary by SchoolID. A time card whose school is not
                ' in it throws KeyNotFoundException.
                schoolsDictionary = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Public Sub ProcessExtract()
            Try
                ' Only the Payroll and General_Ledger usage values do anything. Any other value
                ' returns without output.
                If targetUsage = UsageContent.Payroll Then
                    payrollErrDictionary = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()
                ElseIf targetUsage = UsageContent.General_Ledger Then

                    ' The ledger and deposit sections both append to this one buffer, so it must
                    ' exist before either runs.
                    outputDataSb = New StringBuilder(1000000)

                    ProcessGeneralLedger()
                    ' A blank line separates the account-total table from the deposit table in the
                    ' saved file.
                    outputDataSb.Append(Environment.NewLine)
                    ProcessDepositReports()
                    If FileHelper.SaveDataToFile(outputDataSb.ToString, extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {extractFilePath}", "General Ledger Process Completed",
                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' Runs whenever the two report steps finish without throwing, whether or not
                    ' SaveDataToFile returned True. The limit is set to the day after endDate.
                    EtlSharedClass.UpdateLedgerPostingLimit(regionId, DateAdd(DateInterval.Day, 1, endDate), iniDictionary)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Runs in three phases: validate, then preprocess, then write. Validation records errors
        ''' and keeps going, so one run reports every problem, and any error stops the run before
        ''' output is built.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                Dim timeCards = CorporateV10.Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByDepartmentPayCode(regionId, startDate, endDate)

                ' Here we need to strip out all the TC Recs that have the Department or the School code as 'SKIP'.  This will also skip OT Codes.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCards, iniDictionary)

                ' The count is checked after SKIP removal, so a range whose cards are all flagged
                ' SKIP ends here too.
                If timeCards.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return ' No Time Cards
                End If

                ' The section name embeds the payroll region code, for example "[PayrollRegion"
                ' plus the code plus "]". A blank key aborts the run before any validation.
                Dim payrollEmployeeKey As String = INI_SharedFileHander.RetrieveBaseValue _
                                                   ($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", iniDictionary)
                If payrollEmployeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}" &
                                    $"Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                Dim hasErrors As Boolean
                Dim paycodeDict = CorporateV10.Data.Collections.Paycodes.LoadPayCodeDictionary()
                For Each timeCardRec In timeCards
                    ' The indexer throws if a card's Paycode is not in the pay code table. Only a
                    ' blank name is reported as an error.
                    Dim zalnevelPayCodeStr = paycodeDict(timeCardRec.Paycode).PayCodeName.Trim
                    ' A blank pay code name is reported only when the card has ST or OT hours.
                    ' Cards with zero hours in both pass silently.
                    If timeCardRec.STHours <> 0 OrElse timeCardRec.OTHours <> 0 Then

                        If zalnevelPayCodeStr.Length = 0 Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                               schoolsDictionary.Item(timeCardRec.SchoolID).Code,
                                               timeCardRec.PersonName,
                                               $"Zalnevel Pay Code for '{paycodeDict(timeCardRec.Paycode).PayCodeName.Trim}' is not in the Zalnevel Paycode Dictionary", payrollErrDictionary)
                            hasErrors = True
                        End If
                    End If

                    ' ST and OT targets are looked up under the lowercased pay code name. An empty
                    ' result counts as not mapped and is checked against the hours below.
                    Dim st = INI_SharedFileHander.RetrieveBaseValue _
                         ($"[PayCodeST]", zalnevelPayCodeStr.ToLower, iniDictionary).Trim
                    Dim ot = INI_SharedFileHander.RetrieveBaseValue _
                         ($"[PayCodeOT]", zalnevelPayCodeStr.ToLower, iniDictionary).Trim

                    If timeCardRec.STHours <> 0 AndAlso st.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                       schoolsDictionary.Item(timeCardRec.SchoolID).Code,
                                       timeCardRec.PersonName,
                                           $"Pay Code ST {zalnevelPayCodeStr} is not in the CorporateV10.txt", payrollErrDictionary)
                        hasErrors = True
                    End If

                    ' The school check is repeated in the OT block. A card with both ST and OT
                    ' hours and an unmapped school therefore records two error entries.
                    If timeCardRec.STHours <> 0 AndAlso
                       (INI_SharedFileHander.RetrieveBaseValue _
                            ($"[SchoolCode]", schoolsDictionary.Item(timeCardRec.SchoolID).Code.ToLower, iniDictionary).Trim) = "" Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                       schoolsDictionary.Item(timeCardRec.SchoolID).Code,
                                       timeCardRec.PersonName,
                                           $"School Code {schoolsDictionary.Item(timeCardRec.SchoolID).Code.ToLower} is not in the CorporateV10.txt", payrollErrDictionary)
                        hasErrors = True
                    End If

                    If timeCardRec.OTHours <> 0 AndAlso ot.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                       schoolsDictionary.Item(timeCardRec.SchoolID).Code,
                                       timeCardRec.PersonName,
                                           $"Pay Code OT {zalnevelPayCodeStr} is not in the CorporateV10.txt", payrollErrDictionary)
                        hasErrors = True
                    End If

                    If timeCardRec.OTHours <> 0 AndAlso
                           (INI_SharedFileHander.RetrieveBaseValue _
                                ($"[SchoolCode]", schoolsDictionary.Item(timeCardRec.SchoolID).Code.ToLower, iniDictionary).Trim).Trim.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                       schoolsDictionary.Item(timeCardRec.SchoolID).Code,
                                       timeCardRec.PersonName,
                                           $"School Code {schoolsDictionary.Item(timeCardRec.SchoolID).Code.ToLower} is not in the CorporateV10.txt", payrollErrDictionary)
                        hasErrors = True
                    End If
                Next

                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
                ' "ZalnevelSSN" (any case) validates SSNs directly. "ZalnevelIDNum" keys people by
                ' their person ID. Any other value is used as the name of the UDF holding the key.
                If String.Compare(payrollEmployeeKey.Trim, "ZalnevelSSN", True) <> 0 Then

                    ' The two non-SSN modes differ only in how the person-to-key map is built.
                    ' Both then go through the same key validation and the optional verify-file
                    ' checks.
                    If String.Compare(payrollEmployeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCards)
                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(payrollEmployeeKey, timeCards)
                    End If
                    ' Returns True when key errors are found. The 1000 argument is passed through
                    ' as given.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors _
                        (payrollEmployeeKey, personSsnudfDict, schoolsDictionary, payrollErrDictionary, 1000) Then
                        hasErrors = True
                    End If

                    ' The verify file is optional. When no path is configured, the SSN check and
                    ' the verify-file cross-check are both skipped.
                    Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue _
                        ($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", iniDictionary).Trim
                    If verifyFilePath.Trim.Length > 0 Then

                        ' A missing verify file aborts at once with a message. Errors gathered so
                        ' far are not written to the extract path.
                        If Not IO.File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}" &
                                          "Please insure you have the correct file path for your verify file in the CorporateV10.txt File.",
                                          "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        Else

                            ' Validate Data
                            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, schoolsDictionary, payrollErrDictionary) Then
                                hasErrors = True
                            End If

                            Dim employeeKeyPayrollImportSsnToKeyDict As New Dictionary(Of String, String)
                            ' Fills the dictionary passed in with SSN-to-key pairs from the verify
                            ' file, and returns True if it finds duplicate SSNs or keys.
                            If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(employeeKeyPayrollImportSsnToKeyDict,
                                                                              verifyFilePath, payrollErrDictionary, payrollEmployeeKey) Then
                                hasErrors = True
                            End If

                            ' Cross-checks the time cards and person map against the verify-file
                            ' pairs. The "-" argument is passed through unchanged.
                            If EtlSharedPayrollClass.ValidateUdfFileData(payrollEmployeeKey, timeCards, employeeKeyPayrollImportSsnToKeyDict,
                                                   personSsnudfDict, schoolsDictionary, payrollErrDictionary, "-") Then
                                hasErrors = True
                            End If
                        End If

                    End If

                Else
                    ' In SSN mode the map is built with the employee key value itself. Only SSN
                    ' validation follows, and no verify file is read.
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(payrollEmployeeKey, timeCards)

                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, schoolsDictionary, payrollErrDictionary) Then
                        hasErrors = True
                    End If
                End If

                ' On any error the error report, not the extract, is written to extractFilePath.
                If hasErrors Then
                    Dim errorMessage = $"Errors have been discovered which prevent" &
                        $" further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(payrollErrDictionary, extractFilePath, errorMessage)
                    Return
                End If

                ' Must come after validation. Merging indexes personSsnudfDict by every PersonID
                ' and reads the ST/OT mappings already checked.
                timeCards = PreProcessTimeCards(timeCards, paycodeDict, iniDictionary, personSsnudfDict, payrollEmployeeKey.Trim)

                Dim outputList = BuildPayrollOutputFileForTRAX(timeCards, personSsnudfDict, iniDictionary, schoolsDictionary)
                ' A local buffer, separate from the outputDataSb field.
                Dim outputDataSb As New StringBuilder(1000000)

                For Each outputStr In outputList
                    ' Each entry already ends in a newline, so entries are joined with nothing
                    ' between them.
                    outputDataSb.AppendFormat("{0}", outputStr)
                Next

                ' Save Results
                If FileHelper.SaveDataToFile(outputDataSb.ToString, extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {extractFilePath}", "Payroll Process Completed",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reads a comma-separated verify file into SSN-to-key pairs. Returns True if any SSN or
        ''' any key value appears more than once, and records each repeat in errorDict.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                                                                        ByVal filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                                        ByVal employeeKey As String) As Boolean
            Dim hasErrors As Boolean
            Dim ssn As String
            Dim keyValue As String

            ' Runs of whitespace become a single space before splitting. Fields are then trimmed,
            ' so spacing around commas does not matter.
            Dim regLine As New Regex("\s+")
            Dim keyList As New List(Of String)
            Using streamReader As New System.IO.StreamReader(filePath)
                Try
                    While streamReader.Peek() <> -1
                        Dim line = regLine.Replace(streamReader.ReadLine(), " ")
                        ' Lines with fewer than two fields are skipped, and fields after the
                        ' second are ignored.
                        Dim segments() As String = Strings.Split(line, ",")

                        If segments.Length > 1 Then
                            ssn = segments(0).Trim()
                            keyValue = segments(1).Trim()
                            ' On a duplicate SSN the first pair is kept in the dictionary and the
                            ' later one is only reported.
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                hasErrors = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, keyValue,
                                                   $"The SSN {ssn} is duplicated in {filePath}.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, keyValue)
                            End If
                            ' The key check is independent of the SSN check. Lines "111,A" and
                            ' "222,A" add both SSNs and report A as a duplicate key.
                            If keyList.Contains(keyValue.Trim) Then
                                hasErrors = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, keyValue,
                                                   $"{employeeKey} {keyValue} is duplicated in {filePath}.", errorDict)
                            Else
                                keyList.Add(keyValue.Trim)
                            End If
                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    streamReader.Close()
                End Try
            End Using

            Return hasErrors
        End Function
        ''' <summary>
        ''' Returns a new list in which each record carries either ST or OT hours, never both,
        ''' tagged with its mapped target code in SecondaryPayCode. Records with the same key are
        ''' merged and the list is sorted by that key.
        ''' </summary>
        Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem),
                                          paycodesDict As Dictionary(Of Integer, Data.PayCode),
                                          iniDict As Dictionary(Of String, Dictionary(Of String, String)),
                                          personSsnudfDict As Dictionary(Of Integer, SSN_Key), employeekey As String) As BindingList(Of Data.TCSummaryHoursByPayCodeItem)


            Dim newTimeCardSummary As New BindingList(Of Data.TCSummaryHoursByPayCodeItem)
            Dim zalnevelPayCodeStr As String
            Dim st As String
            Dim ot As String
            For Each timeCardRec In timeCardSummary
                zalnevelPayCodeStr = paycodesDict.Item(timeCardRec.Paycode).PayCodeName.Trim
                st = INI_SharedFileHander.RetrieveBaseValue _
                                         ($"[PayCodeST]", zalnevelPayCodeStr.ToLower, iniDict).Trim
                ot = INI_SharedFileHander.RetrieveBaseValue _
                     ($"[PayCodeOT]", zalnevelPayCodeStr.ToLower, iniDict).Trim

                ' A card with 6 ST and 2 OT hours becomes two records: 6 ST hours under the ST
                ' code, and 2 OT hours under the OT code. A card with zero hours in both yields
                ' nothing.
                If timeCardRec.STHours <> 0 Then
                    Dim newRec As New Data.TCSummaryHoursByPayCodeItem
                    newRec.DepartmentID = timeCardRec.DepartmentID
                    newRec.PersonID = timeCardRec.PersonID
                    newRec.Paycode = timeCardRec.Paycode
                    newRec.SecondaryPayCode = st
                    newRec.STHours = timeCardRec.STHours
                    newRec.OTHours = 0
                    newRec.EmployeeSchoolID = timeCardRec.EmployeeSchoolID
                    newRec.PersonName = timeCardRec.PersonName
                    newRec.SchoolID = timeCardRec.SchoolID
                    newRec.PrimarySchoolID = timeCardRec.PrimarySchoolID
                    newRec.WorkArea = timeCardRec.WorkArea
                    newTimeCardSummary.Add(newRec)
                End If

                If timeCardRec.OTHours <> 0 Then
                    Dim newRec As New Data.TCSummaryHoursByPayCodeItem
                    newRec.DepartmentID = timeCardRec.DepartmentID
                    newRec.PersonID = timeCardRec.PersonID
                    newRec.Paycode = timeCardRec.Paycode
                    newRec.SecondaryPayCode = ot
                    newRec.STHours = 0
                    newRec.OTHours = timeCardRec.OTHours
                    newRec.EmployeeSchoolID = timeCardRec.EmployeeSchoolID
                    newRec.PersonName = timeCardRec.PersonName
                    newRec.SchoolID = timeCardRec.SchoolID
                    newRec.PrimarySchoolID = timeCardRec.PrimarySchoolID
                    newRec.WorkArea = timeCardRec.WorkArea
                    newTimeCardSummary.Add(newRec)
                End If
            Next

            ' Next add the secondary paycode together.
            Dim timeCardDict As New Dictionary(Of String, Data.TCSummaryHoursByPayCodeItem)
            Dim keyStr As String
            Dim keyList As New List(Of String)
            For Each timeCardRec In newTimeCardSummary
                If String.Compare(employeekey.Trim, "ZalnevelSSN", True) <> 0 Then
                    ' Merge key is employee key (SSN in ZalnevelSSN mode), PersonID, SchoolID,
                    ' DepartmentID, secondary pay code and Paycode. Records sharing a key fold
                    ' into the first one, whose hours are changed in place. Two ST records of 4.5
                    ' and 3.0 hours become one record of 7.5. A person missing from
                    ' personSsnudfDict throws here.
                    keyStr = $"{personSsnudfDict(timeCardRec.PersonID).Key}_{timeCardRec.PersonID}_{timeCardRec.SchoolID}_{timeCardRec.DepartmentID}_{timeCardRec.SecondaryPayCode}_" &
                                $"{timeCardRec.Paycode.ToString}"
                Else
                    ' In ZalnevelSSN mode the key starts with the person's SSN instead of the
                    ' mapped key. The other parts are the same.
                    keyStr = $"{personSsnudfDict(timeCardRec.PersonID).SSN}_{timeCardRec.PersonID}_{timeCardRec.SchoolID}_{timeCardRec.DepartmentID}_{timeCardRec.SecondaryPayCode}_" &
                                $"{timeCardRec.Paycode.ToString}"
                End If
                ' The kept record is one of the new copies made above, so adding to its hours
                ' never changes the caller's time cards.
                If timeCardDict.ContainsKey(keyStr) Then
                    timeCardDict.Item(keyStr).STHours += timeCardRec.STHours
                    timeCardDict.Item(keyStr).OTHours += timeCardRec.OTHours
                Else
                    timeCardDict.Add(keyStr, timeCardRec)
                    keyList.Add(keyStr)  ' We do this to insure we order the output file sequencially.
                End If

            Next
            ' The sort compares key strings as text, not numbers. With the same leading part,
            ' PersonID 12 sorts before PersonID 9.
            keyList.Sort() 'Sort to insure order ( by employee key/PersonID/SchoolID/DepartmentID)
            Dim finalList As New BindingList(Of Data.TCSummaryHoursByPayCodeItem)
            For Each key In keyList
                ' Every key in keyList was added to timeCardDict with it and appears only once, so
                ' this check always passes.
                If timeCardDict.ContainsKey(key) Then
                    finalList.Add(timeCardDict(key))
                End If
            Next
            Return finalList
        End Function
        ''' <summary>
        ''' Turns the merged records into tab-separated lines under a header row. After
        ''' preprocessing each record has only ST or only OT hours, so each record gives at most one
        ''' line.
        ''' </summary>
        Private Function BuildPayrollOutputFileForTRAX(timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem),
                                                    personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                                    iniDict As Dictionary(Of String, Dictionary(Of String, String)),
                                                    schoolsDict As Dictionary(Of Integer, School)) As List(Of String)

            ' Departments and pay code benefits are loaded on each call. The DepartmentID and
            ' SchoolID indexers throw for a record whose ID is missing.
            Dim deptDict = Data.Collections.Departments.LoadDepartmentDictionary()
            Dim paycodeBenefits = Data.Collections.PayCodeBenefits.LoadPayCodeBenefitsDictionary()
            Dim outputList As New List(Of String)
            outputList.Add($"{"Employee Number"}{vbTab}{"Hour Type"}{vbTab}{"Hours"}{vbTab}{"Job Code"}" &
                                    $"{vbTab}{"Category Code"}{vbTab}{"Sub Category Code"}{Environment.NewLine}")
            For Each timeCardItem In timeCardSummary

                If timeCardItem.STHours <> 0 Then

                    Dim hourType As String = "Regular"
                    Dim isTrainingHours As Boolean = False
                    ' Hour type stays "Regular" unless the pay code is in the benefits table with
                    ' a name not starting with "train". Then the mapped ST code becomes the hour
                    ' type, and both Job Code and Sub Category Code become "Administration".
                    If paycodeBenefits.ContainsKey(timeCardItem.Paycode) AndAlso
                        Not paycodeBenefits.Item(timeCardItem.Paycode).PayCodeName.ToLower.StartsWith("train") Then
                        hourType = timeCardItem.SecondaryPayCode.Trim
                        isTrainingHours = True
                    End If

                    ' Columns are employee key, hour type, hours, job code, the school's mapped
                    ' category code, and sub-category. FormatNumber with two decimals writes 7.5
                    ' as 7.50.
                    outputList.Add($"{personSsnudfDict.Item(timeCardItem.PersonID).Key}{vbTab}" &
                                   $"{hourType}{vbTab}" &
                                   $"{FormatNumber(timeCardItem.STHours, 2)}{vbTab}" &
                                   $"{IIf(isTrainingHours, "Administration", timeCardItem.SecondaryPayCode.Trim).ToString}{vbTab}" &
                                   $"{INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict.Item(timeCardItem.SchoolID).Code.ToLower, iniDict).Trim}{vbTab}" &
                                   $"{IIf(isTrainingHours, "Administration", deptDict.Item(timeCardItem.DepartmentID).DepartmentName).ToString.Trim}{Environment.NewLine}")
                End If

                ' Overtime lines always use the hour type "Overtime", the mapped OT code as job
                ' code, and the department name as sub-category.
                If timeCardItem.OTHours <> 0 Then
                    outputList.Add($"{personSsnudfDict.Item(timeCardItem.PersonID).Key}{vbTab}" &
                                  $"{"Overtime"}{vbTab}" &
                                  $"{FormatNumber(timeCardItem.OTHours, 2)}{vbTab}" &
                                  $"{timeCardItem.SecondaryPayCode.Trim}{vbTab}" &
                                  $"{INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict.Item(timeCardItem.SchoolID).Code.ToLower, iniDict).Trim}{vbTab}" &
                                  $"{deptDict.Item(timeCardItem.DepartmentID).DepartmentName.Trim}{Environment.NewLine}")
                End If

            Next

            Return outputList
        End Function
        ''' <summary>
        ''' Writes one line per region.school.account group with its debit and credit totals.
        ''' Consecutive rows with the same account string are summed, and a group is written when
        ''' the string changes and once more after the loop.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                Dim results As List(Of Data.GLJournalSummaryInfo) = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(regionId, startDate, endDate)

                Dim acctNum As String
                Dim currentAcctNumInfo As String = ""
                Dim glAcctDictionary As Dictionary(Of String, String)
                ' A missing or empty [GLAcctCrossRef] section gives an empty map, so every account
                ' is written as region.school.account with no change.
                If iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAcctDictionary = iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    glAcctDictionary = New Dictionary(Of String, String)
                End If
                Dim debitTotal As Decimal = 0D
                Dim creditTotal As Decimal = 0D
                Dim lastRegionCode As String = String.Empty
                Dim lastSchoolCode As String = String.Empty
                Dim lastGlAcctNum As String = String.Empty
                Dim anyData As Boolean = False
                outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, vbTab)
                For Each glDataSummary In results

                    ' The composite string serves both as the group key and as the cross-reference
                    ' lookup key.
                    acctNum = $"{glDataSummary.RegionCode}.{glDataSummary.SchoolCode}.{glDataSummary.GlAccountNumber}"

                    ' Groups break when the region.school.account string changes, compared
                    ' case-insensitively, so rows must arrive ordered by account number. The region
                    ' and school written for a group are those of its rows.
                    If Not String.IsNullOrEmpty(lastGlAcctNum) AndAlso String.Compare(acctNum, lastGlAcctNum, True) <> 0 Then

                        ' The map is searched with the lowercased composite string. When a match
                        ' is found, the mapped value replaces it in the GL Number column.
                        If glAcctDictionary.ContainsKey(currentAcctNumInfo.ToLower()) Then
                            currentAcctNumInfo = glAcctDictionary(currentAcctNumInfo.ToLower())
                        End If

                        ' A negative credit total is added to the debit total and credit becomes
                        ' zero; otherwise a negative debit moves to credit. Debit 50 with credit
                        ' -20 is written as debit 70, credit 0.
                        If creditTotal < 0D Then
                            debitTotal += Math.Abs(creditTotal)
                            creditTotal = 0D
                        ElseIf debitTotal < 0D Then
                            creditTotal += Math.Abs(debitTotal)
                            debitTotal = 0D
                        End If
                        ' Groups whose totals are both zero after the sign adjustment are left
                        ' out. Amounts are padded to at least 16 integer digits, so 70 prints as
                        ' 0000000000000070.00.
                        If creditTotal <> 0D OrElse debitTotal <> 0D Then
                            outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", lastRegionCode, lastSchoolCode, currentAcctNumInfo,
                                      debitTotal.ToString("#0000000000000000.00"), creditTotal.ToString("#0000000000000000.00"),
                                      Environment.NewLine, vbTab)
                        End If
                        debitTotal = 0D
                        creditTotal = 0D
                    End If

                    ' These values describe the group now being summed. The next account change
                    ' writes them out.
                    currentAcctNumInfo = acctNum
                    lastGlAcctNum = acctNum
                    lastRegionCode = glDataSummary.RegionCode
                    lastSchoolCode = glDataSummary.SchoolCode
                    ' Rows whose account type is anything other than Debit are added to the credit
                    ' total.
                    If glDataSummary.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitTotal = debitTotal + glDataSummary.Amount
                    Else
                        creditTotal = creditTotal + glDataSummary.Amount
                    End If
                    anyData = True
                Next

                ' Writes the last group, which no account change follows. anyData stops a
                ' header-only report from gaining a line of zeros.
                If anyData Then
                    If glAcctDictionary.ContainsKey(currentAcctNumInfo.ToLower()) Then
                        currentAcctNumInfo = glAcctDictionary(currentAcctNumInfo.ToLower())
                    End If

                    ' Same sign rule as inside the loop. Debit -10 with credit -5 becomes debit
                    ' -5, credit 0, because only the credit branch runs.
                    If creditTotal < 0D Then
                        debitTotal += Math.Abs(creditTotal)
                        creditTotal = 0D
                    ElseIf debitTotal < 0D Then
                        creditTotal += Math.Abs(debitTotal)
                        debitTotal = 0D
                    End If
                    If creditTotal <> 0D OrElse debitTotal <> 0D Then
                        outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", lastRegionCode, lastSchoolCode, currentAcctNumInfo,
                                  debitTotal.ToString("#0000000000000000.00"), creditTotal.ToString("#0000000000000000.00"),
                                  Environment.NewLine, vbTab)
                    End If
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Writes one line per deposit row with no grouping or totals, after the ledger section in
        ''' the same buffer.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim results As List(Of Data.GLDepositReportSummaryInfo) = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(regionId, startDate, endDate)

                Dim acctNum As String
                Dim glAcctDictionary As Dictionary(Of String, String)
                If iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAcctDictionary = iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    glAcctDictionary = New Dictionary(Of String, String)
                End If
                outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, vbTab)
                For Each glDataSummary In results
                    acctNum = $"{glDataSummary.RegionCode}.{glDataSummary.SchoolCode}.{glDataSummary.GlAccountNumber}"

                    ' Same lowercased cross-reference lookup as the ledger section. The Region
                    ' Code and School Code columns still come from the row itself.
                    If glAcctDictionary.ContainsKey(acctNum.ToLower()) Then
                        acctNum = glAcctDictionary(acctNum.ToLower())
                    End If
                    ' The post date is written with the "dd MMM yyyy" pattern, so the month
                    ' abbreviation follows the current culture. Amount and the TE batch value use
                    ' their default string forms.
                    outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", glDataSummary.RegionCode, glDataSummary.SchoolCode,
                             acctNum, glDataSummary.PostDate.ToString("dd MMM yyyy"), glDataSummary.SchoolDepositNumber,
                             glDataSummary.Amount, glDataSummary.IsTEBatch, Environment.NewLine, vbTab)
                Next

            Catch ex As Exception
                Throw
            End Try
        End Sub

    End Class
End Namespace
