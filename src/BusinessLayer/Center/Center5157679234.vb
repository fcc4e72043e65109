' Builds the extract files for one region and date range. The caller picks payroll or general
' ledger through a UsageContent value, and ProcessExtract routes the work. The payroll path loads
' summarized time cards and checks every pay code, school code and employee key against the ini
' sections. If any check fails, it writes an error report in place of the extract. Otherwise it
' splits and merges the cards and saves the payroll file. The general ledger path writes a grouped
' GL CSV and then a deposit report CSV. A shared counter records which of the two files were
' saved, and the closing message box reports it.
#Region "Imports"

Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports CorporateV10.ApplicationAuthentication
Imports CorporateV10.ApplicationSettings
Imports CorporateV10.ControlsUi
Imports CorporateV10.Data
Imports CorporateV10.DataDictionary
Imports CorporateV10.GeneralData

Imports CorporateV10.Support
Imports CorporateV10.Support.FileHelper
Imports CorporateV10.Support.INI_SharedFileHander
Imports CorporateV10.BusinessLayer.EtlSharedPayrollClass
Imports CorporateV10.BusinessLayer.EtlSharedClass

Imports System.Text.RegularExpressions

#End Region

Namespace BusinessLayer.Center
    ''' <summary>
    ''' Holds the settings for one extract run; the constructor fixes them, and ProcessExtract is
    ''' the only public entry point.
    ''' </summary>
    Public Class Center5157679234

        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' This default is always overwritten by the constructor, whose own optional default is the
        ''' same value.
        ''' </summary>
        Private ReadOnly _startDate As DateTime = #1/1/1900#
        Private ReadOnly _endDate As DateTime = #1/1/1900#
        ''' <summary>
        ''' When the constructor is called without a region, the Optional Integer default of Nothing
        ''' makes this 0.
        ''' </summary>
        Private ReadOnly _regionId As Integer
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' Shares one dictionary object with the caller, so ini edits the caller makes later are
        ''' seen here. Keys are section headers with brackets, such as "[PayCodeST]". Each value
        ''' maps lowercased entry names to strings.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Bit-style result of a general ledger run. ProcessGeneralLedger adds 1 and
        ''' ProcessDepositReports adds 2, so when both finish the value is 3.
        ''' </summary>
        Private _glFileKey As Integer

        ''' <summary>
        ''' Both strings are trimmed here, so a Nothing folder or filename throws
        ''' NullReferenceException, and the Catch rethrows it unchanged.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent,
                       ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                       Optional startDate As DateTime = #1/1/1900#,
                       Optional endDate As DateTime = #1/1/1900#,
                       Optional regionid As Integer = Nothing)

            Try
                _folderName = folder.Trim
                _filename = filename.Trim()
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                _targetUsage = targetUsage
            Catch e As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Runs exactly one path based on _targetUsage. Exceptions from either path reach the
        ''' caller unchanged.
        ''' </summary>
        Public Sub ProcessExtract()

            Try
                If _targetUsage = UsageContent.Payroll Then
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ' Reset before the two report methods add their bits. A second run on the same
                    ' instance therefore starts again from 0.
                    _glFileKey = 0
                    ' The ledger file is written first. If it throws, the deposit report is never
                    ' attempted and no completion message appears.
                    ProcessGeneralLedger()
                    ProcessDepositReports()

                    Dim message As String = "No files have been created"
                    ' For example, when both methods finish, 0 + 1 + 2 = 3 and the "Both" message
                    ' is chosen.
                    If _glFileKey = 1 Then
                        message = "A General Ledger file has been created."
                    ElseIf _glFileKey = 2 Then
                        message = "A Deposit Report  file has been created."
                    ElseIf _glFileKey = 3 Then
                        message = "Both General Ledger and Deposit Report files have been created."
                    End If

                    MessageBox.Show(message, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Else
                    Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
                End If
            Catch e As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Checks first, writes later. Every check adds to errorDict and sets errorFound instead of
        ''' returning, so one run reports all problems together. Only config or data gaps that block
        ''' further checks abort early with a message box.
        ''' </summary>
        Private Sub ProcessPayroll()

            Try
                Dim stringBuilder As New StringBuilder(1000000)
                Dim errorDict As Dictionary(Of PayrollError, List(Of String)) = CreateNewPayrollErrorDictionary()
                Dim schoolDict As Dictionary(Of Integer, School) = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
                ' This single path receives either the payroll extract or, when checks fail, the
                ' error report.
                Dim fileName As String = $"{_folderName}\{_filename}"

                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) _
                        = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)
                ' Cards flagged for skipping in the ini are removed before the empty check. A
                ' range where every card is skipped therefore also shows "No time cards".
                RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range",
                                    "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' Looked up in the section named for the current payroll region, for example
                ' "[PayrollRegion3]" when PayrollRegionCode is 3. Its value picks how employees
                ' are identified in the checks below.
                Dim employeeKey As String = RetrieveBaseValue($"[PayrollRegion{PayrollRegionCode}]", "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                Dim payCodeDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary()

                Dim errorFound As Boolean
                For Each tcs In timeCardSummary
                    ' Indexing payCodeDict and schoolDict raises KeyNotFoundException for an id
                    ' missing from them, and the outer Catch rethrows it.
                    Dim paycode As String = payCodeDict(tcs.Paycode).PayCodeName.Trim()
                    ' The ini keys are lowercased pay code names. The ST and OT sections are
                    ' separate, so one pay code can map to different output codes for straight
                    ' time and overtime.
                    Dim newPayCodeST As String = RetrieveBaseValue("[PayCodeST]", paycode.ToLower, _iniDictionary).Trim
                    Dim newPayCodeOT As String = RetrieveBaseValue("[PayCodeOT]", paycode.ToLower, _iniDictionary).Trim

                    ' A mapping is needed only when the card has hours of that kind. The mapped
                    ' code must be one or two characters long; for example "R" or "01" passes and
                    ' "REG" is recorded as an error.
                    If tcs.STHours <> 0 And newPayCodeST.Length = 0 Then
                        RecordPayrollError(PayrollError.Issue_Other, schoolDict(tcs.SchoolID).Code, tcs.PersonName,
                                           $"Pay Code ST {paycode} is not in the CorporateV10.txt", errorDict)
                        errorFound = True
                    ElseIf tcs.STHours <> 0 And newPayCodeST.Length > 2 Then
                        RecordPayrollError(PayrollError.Issue_Other, schoolDict(tcs.SchoolID).Code, tcs.PersonName,
                                           "Pay Code ST " & paycode & " is greater than two characters in the CorporateV10.txt", errorDict)
                        errorFound = True
                    End If

                    If tcs.OTHours <> 0 And newPayCodeOT.Length = 0 Then
                        RecordPayrollError(PayrollError.Issue_Other, schoolDict(tcs.SchoolID).Code, tcs.PersonName,
                                           "Pay Code OT " & paycode & " is not in the CorporateV10.txt", errorDict)
                        errorFound = True
                    ElseIf tcs.OTHours <> 0 And newPayCodeOT.Length > 2 Then
                        RecordPayrollError(PayrollError.Issue_Other, schoolDict(tcs.SchoolID).Code, tcs.PersonName,
                                           "Pay Code OT " & paycode & " is greater than two characters in the CorporateV10.txt", errorDict)
                        errorFound = True
                    End If

                    ' A school code mapping is needed only when the hours were worked away from
                    ' the employee's primary school. It must be one to six characters long.
                    If tcs.SchoolID <> tcs.PrimarySchoolID Then
                        Dim schoolCode As String = RetrieveBaseValue("[SchoolCode]", schoolDict(tcs.SchoolID).Code.ToLower, _iniDictionary).Trim
                        If schoolCode.Trim.Length = 0 Then
                            RecordPayrollError(PayrollError.Issue_Other, schoolDict(tcs.SchoolID).Code, tcs.PersonName,
                                               "School Code " & schoolDict(tcs.SchoolID).Code.ToLower & " is not in the CorporateV10.txt", errorDict)
                            errorFound = True
                        ElseIf schoolCode.Trim.Length > 6 Then
                            RecordPayrollError(PayrollError.Issue_Other, schoolDict(tcs.SchoolID).Code, tcs.PersonName,
                                               "School Code " & schoolDict(tcs.SchoolID).Code.ToLower & " is greater than six characters in the CorporateV10.txt", errorDict)
                            errorFound = True
                        End If
                    End If
                Next

                Dim personSsnudfDictionary As Dictionary(Of Integer, SSN_Key)
                ' The comparisons ignore case. ZalnevelSSN is rejected, ZalnevelIDNum keys by person
                ' ID, and any other value is treated as a UDF name.
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnudfDictionary = LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        Dim udfName As String = employeeKey   '  for all other methods the employeekey value is a UDF name
                        personSsnudfDictionary = LoadPersonIdSsnUdfStructureDict(udfName, timeCardSummary)
                    End If

                    ' Checks the employee identifiers collected for the chosen key type. Any
                    ' problem is only recorded here, so the verify file checks below still run.
                    If ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnudfDictionary, schoolDict, errorDict, 6) Then
                        errorFound = True
                    End If

                    ' The verify file is optional. When the entry is blank, the SSN checks and the
                    ' cross-check against the file are skipped.
                    Dim verifyFilePath As String = RetrieveBaseValue($"[PayrollRegion{PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim

                    If verifyFilePath.Trim().Length > 0 Then
                        If Not File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If

                        If ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDictionary, schoolDict, errorDict) Then
                            errorFound = True
                        End If

                        Dim importDictionary As New Dictionary(Of String, String)  '  key = ssn   value = pr_employee_key.userdefined1
                        ' The SSN-to-key map is filled from the verify file. ValidateUdfFileData
                        ' then compares it with the employee keys built from the time cards.
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importDictionary, verifyFilePath, errorDict, employeeKey) Then
                            errorFound = True
                        End If

                        If ValidateUdfFileData(employeeKey, timeCardSummary, importDictionary, personSsnudfDictionary,
                                               schoolDict, errorDict, "-") Then
                            errorFound = True
                        End If
                    End If
                Else
                    MessageBox.Show("ZalnevelSSN is not an option for the employeekey for PayChex.", "Incorrect Employee Key in Configuration",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' The error report goes to the same fileName the extract would use, and no payroll
                ' file is produced in this run.
                If errorFound Then
                    Dim message As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {fileName} for your review"
                    OutputErrorInformation(errorDict, fileName, message)
                    Return
                End If

                ' Runs only after every check has passed. The mapped pay codes and person keys it
                ' needs have been validated by then.
                timeCardSummary = PreProcessTimeCards(timeCardSummary, payCodeDict, personSsnudfDictionary, _iniDictionary)
                Dim payrollLine As List(Of String) = BuildPayrollOutputFileForPayChex(timeCardSummary, personSsnudfDictionary, True, _iniDictionary,
                                                                                      schoolDict)
                For Each line In payrollLine
                    ' No separator is added here, so any line break comes from the strings that
                    ' BuildPayrollOutputFileForPayChex returns.
                    stringBuilder.AppendFormat("{0}", line)
                Next

                If SaveDataToFile(stringBuilder.ToString, fileName) Then
                    MessageBox.Show($"Results successfully saved to {fileName}", "Payroll Process Completed",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch e As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Turns the summary cards into output rows in two passes. First, each card is split into a
        ''' straight-time item and an overtime item, each tagged with its mapped output code in
        ''' SecondaryPayCode, and employees flagged in [EmployeeSkip] are dropped. Second, items are
        ''' merged when their person, school fields and output code match, with the hours summed.
        ''' New items are created, so the cards passed in are not changed.
        ''' </summary>
        Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                             paycodesDict As Dictionary(Of Integer, PayCode),
                                             personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                             iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) _
            As BindingList(Of TCSummaryHoursByPayCodeItem)

            Dim timeCardsSplit As New BindingList(Of TCSummaryHoursByPayCodeItem)()
            Dim payCode As String
            Dim payCodeSt As String
            Dim payCodeOt As String
            Dim loopCounter As Integer

            Dim employeeSkipFlags As Dictionary(Of String, String) = Nothing
            ' The skip section is read from the field, while pay code lookups use the parameter.
            ' The single call passes the field, so both point to the same dictionary.
            If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                employeeSkipFlags = _iniDictionary("[EmployeeSkip]")
            End If

            For Each tcs In timeCardSummary
                If Not employeeSkipFlags Is Nothing Then        '  may reduce unnecessary processing
                    ' The skip list is keyed by the person's identifier from personSsnudfDict, not
                    ' by PersonID. A person missing from that dictionary raises
                    ' KeyNotFoundException.
                    If employeeSkipFlags.ContainsKey(personSsnudfDict(tcs.PersonID).Key) Then
                        ' Only the value "True", in any case and ignoring surrounding spaces,
                        ' skips the employee. Any other value keeps them.
                        If String.Compare(employeeSkipFlags(personSsnudfDict(tcs.PersonID).Key).Trim, "True", True) = 0 Then
                            Continue For
                        End If
                    End If
                End If

                payCode = paycodesDict(tcs.Paycode).PayCodeName.Trim
                payCodeSt = RetrieveBaseValue("[PayCodeST]", payCode.ToLower, iniDictionary).Trim
                payCodeOt = RetrieveBaseValue("[PayCodeOT]", payCode.ToLower, iniDictionary).Trim

                ' A card with both kinds of hours becomes two items. For example, 8 ST and 2 OT
                ' give one item with 8 ST and 0 OT under the ST code, and one with 0 ST and 2 OT
                ' under the OT code.
                If tcs.STHours <> 0 Then
                    Dim item As New TCSummaryHoursByPayCodeItem With {
                        .DepartmentID = tcs.DepartmentID,
                        .PersonID = tcs.PersonID,
                        .Paycode = tcs.Paycode,
                        .SecondaryPayCode = payCodeSt,
                        .STHours = tcs.STHours,
                        .OTHours = 0,
                        .EmployeeSchoolID = tcs.EmployeeSchoolID,
                        .PersonName = tcs.PersonName,
                        .SchoolID = tcs.SchoolID,
                        .PrimarySchoolID = tcs.PrimarySchoolID,
                        .WorkArea = tcs.WorkArea
                    }
                    timeCardsSplit.Add(item)

                End If

                If tcs.OTHours <> 0 Then
                    Dim item As New TCSummaryHoursByPayCodeItem With {
                        .DepartmentID = tcs.DepartmentID,
                        .PersonID = tcs.PersonID,
                        .Paycode = tcs.Paycode,
                        .SecondaryPayCode = payCodeOt,
                        .STHours = 0,
                        .OTHours = tcs.OTHours,
                        .EmployeeSchoolID = tcs.EmployeeSchoolID,
                        .PersonName = tcs.PersonName,
                        .SchoolID = tcs.SchoolID,
                        .PrimarySchoolID = tcs.PrimarySchoolID,
                        .WorkArea = tcs.WorkArea
                    }
                    timeCardsSplit.Add(item)

                End If

            Next

            Dim tcDict As Dictionary(Of String, TCSummaryHoursByPayCodeItem) =
                    New Dictionary(Of String, TCSummaryHoursByPayCodeItem)

            For Each tcs As TCSummaryHoursByPayCodeItem In timeCardsSplit
                ' Under IsDemo, only the first five split items are merged, so the result has at
                ' most five rows and may have fewer.
                If IsDemo AndAlso loopCounter = 5 Then Exit For             '  only 5 uploads under DEMO
                loopCounter += 1

                ' Pay codes that map to the same output code merge. For example, if person 12 at
                ' school 3, whose primary school is also 3, has 4 hours on one pay code and 8 on
                ' another, and both map to ST code "01", the result is one item with 12 ST hours.
                Dim key As String = $"{tcs.PersonID}_{tcs.EmployeeSchoolID}_{tcs.PrimarySchoolID}_{tcs.SchoolID}_{tcs.SecondaryPayCode}"
                If tcDict.ContainsKey(key) Then
                    ' The first item stored under a key is changed in place, so it carries the
                    ' running totals for that key.
                    tcDict(key).STHours = tcDict(key).STHours + tcs.STHours
                    tcDict(key).OTHours = tcDict(key).OTHours + tcs.OTHours
                Else
                    tcDict.Add(key, tcs)
                End If
            Next

            '  converts the tcDict dictionary into a binding list
            Dim preProcessedTimeCards As New BindingList(Of TCSummaryHoursByPayCodeItem)()
            For Each keyValue As KeyValuePair(Of String, TCSummaryHoursByPayCodeItem) In tcDict
                preProcessedTimeCards.Add(keyValue.Value)
            Next

            Return preProcessedTimeCards

        End Function

        ''' <summary>
        ''' Reads the comma-separated verify file into importSsnKeyDictionary, with the SSN from the
        ''' first column and the employee key from the second. It returns True if either column
        ''' repeats. A duplicate is recorded, and the first occurrence stays in the map.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                                                                  filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                                  employeeKey As String) As Boolean

            Dim errorFound = False
            ' Any run of whitespace, tabs included, becomes one space before the line is split.
            ' For example, "111-22-3333,\tA17" becomes "111-22-3333, A17".
            Dim regex As New Regex("\s+")
            Dim idList As New List(Of String)

            Using textReader As New StreamReader(filePath)
                Try
                    Do While textReader.Peek <> -1
                        Dim cleanLine As String = regex.Replace(textReader.ReadLine, " ")
                        Dim lineAry() As String = Split(cleanLine, ",")
                        ' Lines with fewer than two fields, such as blank lines or headers without
                        ' commas, are skipped silently. Fields after the second are ignored.
                        If lineAry.Length > 1 Then
                            Dim SSN As String = lineAry(0)
                            Dim employeeKeyValue As String = lineAry(1)


                            ' SSNs are compared exactly as read, with no trimming or case folding.
                            If importSsnKeyDictionary.ContainsKey(SSN) Then
                                errorFound = True
                                RecordPayrollError(PayrollError.Issue_Verify_File, SSN, employeeKeyValue,
                                  $"The SSN {SSN} is duplicated in CorporateV10.txt file.", errorDict)

                            Else
                                importSsnKeyDictionary.Add(SSN, employeeKeyValue)
                            End If

                            ' Keys are trimmed before they are compared, so " A17" and "A17" count
                            ' as duplicates.
                            If idList.Contains(employeeKeyValue.Trim) Then
                                errorFound = True
                                RecordPayrollError(PayrollError.Issue_Verify_File, SSN, employeeKeyValue,
                                  $"{employeeKey} {employeeKeyValue} is duplicated in CorporateV10.txt file.", errorDict)

                            Else
                                idList.Add(employeeKeyValue.Trim)
                            End If
                        End If
                    Loop
                Catch e As Exception
                    Throw
                Finally
                    textReader.Close()
                End Try
            End Using

            Return errorFound
        End Function

        ''' <summary>
        ''' Writes the general ledger CSV as a control-break report. Consecutive rows with the same
        ''' account, region and school are summed into one debit/credit line. Each line is flushed
        ''' when the group changes, and the last one after the loop. The input order from
        ''' GetGLJournalSummaryInformation therefore decides the grouping.
        ''' </summary>
        Private Sub ProcessGeneralLedger()

            Try
                Dim glJournalSummaryData As List(Of GLJournalSummaryInfo) = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim stringBuilder As New StringBuilder(100000)

                Dim glMapDictionary As Dictionary(Of String, String)
                ' [GLAcctCrossRef] maps lowercased source account numbers to output numbers. When
                ' it is missing or empty, an empty map leaves every account unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glMapDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glMapDictionary = New Dictionary(Of String, String)
                End If

                '  builds an output string based upon each change on the G/L Account Number via GLAccountNumber, region or school
                '                        each summary row has a CR and DEB record

                Dim accumDebits As Decimal = 0.0
                Dim accumCredits As Decimal = 0.0
                Dim regionCode As String = String.Empty
                Dim schoolCode As String = String.Empty
                Dim accountNumber As String = String.Empty
                Dim accountDesc As String = String.Empty
                ' Set only once a row has been read. With no rows, only the header is written.
                Dim processFinal As Boolean = False
                Dim loopCounter As Integer = 0

                stringBuilder.AppendFormat("{0},{1},{2},{3},{4},{5}{6}", "Region Code", "School Code", "GL Number", "Description", "Debits", "Credits", Environment.NewLine)

                ' Totals are grouped only across consecutive rows with the same account number,
                ' compared ignoring case, and the same region and school. If rows for one account
                ' are not adjacent, that account is written on more than one line.
                For Each data As GLJournalSummaryInfo In glJournalSummaryData
                    ' The empty accountNumber test stops a flush before the first row. Region and
                    ' school compare case-sensitively, and the account number does not.
                    If Not String.IsNullOrEmpty(accountNumber) AndAlso (String.Compare(data.GlAccountNumber, accountNumber, True) <> 0 OrElse data.SchoolCode <> schoolCode OrElse data.RegionCode <> regionCode) Then
                        '  append the results of the last account
                        loopCounter += 1
                        ' The output account number is replaced only at write time. The stored
                        ' value still holds the source number, which keeps it comparable with the
                        ' next row until the reassignment below.
                        If glMapDictionary.ContainsKey(accountNumber.ToLower) Then
                            accountNumber = glMapDictionary(accountNumber.ToLower)
                        End If

                        ' Nets a negative column into the other one. For example, debits 200 and
                        ' credits -50 give debits 250 and credits 0; debits -30 and credits 0 give
                        ' credits 30.
                        If accumCredits < 0 Then
                            accumDebits += Math.Abs(accumCredits)      ' negative credit (debit) store in debit column
                            accumCredits = 0.0
                        ElseIf accumDebits < 0 Then
                            accumCredits += Math.Abs(accumDebits)  ' negative debit (Credit) store in credit column
                            accumDebits = 0.0
                        End If

                        If IsDemo Then             '  only 5 uploads under DEMO
                            ' The counter rises on each flush, so the fifth flushed group exits
                            ' before it is written. The block after the loop then writes the
                            ' values still held.
                            If loopCounter >= 5 Then
                                Exit For
                            End If
                        End If

                        ' Groups that net to zero in both columns produce no line.
                        If accumCredits <> 0 OrElse accumDebits <> 0 Then
                            ' The format pads to 16 integer digits and 2 decimals, so 250 is
                            ' written as "0000000000000250.00". Only the description goes through
                            ' CsvField; codes and numbers are written raw.
                            stringBuilder.AppendFormat("{0},{1},{2},{3},{4},{5}{6}", regionCode, schoolCode, accountNumber, CsvField(accountDesc), accumDebits.ToString("#0000000000000000.00"), accumCredits.ToString("#0000000000000000.00"), Environment.NewLine)
                        End If

                        accumDebits = 0.0
                        accumCredits = 0.0
                    End If

                    accountNumber = data.GlAccountNumber
                    accountDesc = data.GlDescription
                    regionCode = data.RegionCode
                    schoolCode = data.SchoolCode
                    If data.GlaccountType = GLAccount.GLAccountTypeEnum.Debit Then
                        accumDebits += data.Amount
                    Else
                        accumCredits += data.Amount
                    End If
                    processFinal = True
                Next

                ' Flushes the last group, which the loop never closes, using the same mapping and
                ' netting rules.
                If processFinal Then
                    '  clean up last data in the loop
                    If glMapDictionary.ContainsKey(accountNumber.ToLower) Then
                        accountNumber = glMapDictionary(accountNumber.ToLower)
                    End If

                    If accumCredits < 0 Then
                        accumDebits += Math.Abs(accumCredits)      ' negative credit (debit) store in debit column
                        accumCredits = 0.0
                    ElseIf accumDebits < 0 Then
                        accumCredits += Math.Abs(accumDebits)  ' negative debit (Credit) store in credit column
                        accumDebits = 0.0
                    End If

                    If accumCredits <> 0 OrElse accumDebits <> 0 Then
                        stringBuilder.AppendFormat("{0},{1},{2},{3},{4},{5}{6}", regionCode, schoolCode, accountNumber, CsvField(accountDesc), accumDebits.ToString("#0000000000000000.00"), accumCredits.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If
                End If

                Dim filename As String = $"{_folderName}\GL{_filename}"
                ' The "GL" prefix keeps this file apart from the payroll and deposit names. The
                ' bit below is added whatever SaveDataToFile returns.
                SaveDataToFile(stringBuilder.ToString, filename)
                _glFileKey += 1
            Catch e As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes the deposit report CSV with one line per summary row and no grouping. The account
        ''' number goes through the same cross-reference map as the ledger file.
        ''' </summary>
        Private Sub ProcessDepositReports()

            Try
                Dim glDepositReportSummaryData As List(Of GLDepositReportSummaryInfo) = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim stringBuilder As New StringBuilder(100000)

                Dim glMapDictionary As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glMapDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glMapDictionary = New Dictionary(Of String, String)
                End If

                '  builds an output string based upon each change on the G/L Account Expense

                Dim accountNumber As String
                Dim loopCounter As Integer = 0

                ' The header has eight columns, and each row below fills the same eight in the
                ' same order.
                stringBuilder.AppendFormat("{0},{1},{2},{3},{4},{5},{6},{7}{8}", "Region Code", "School Code", "GL Number", "Description", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)
                For Each data As GLDepositReportSummaryInfo In glDepositReportSummaryData
                    loopCounter += 1
                    If glMapDictionary.ContainsKey(data.GlAccountNumber.ToLower) Then
                        accountNumber = glMapDictionary(data.GlAccountNumber.ToLower)
                    Else
                        accountNumber = data.GlAccountNumber
                    End If
                    ' The post date is written as a two-digit day, an abbreviated month name and a
                    ' four-digit year. Amount uses the default Decimal text rather than the
                    ' ledger's padded format. IsTEBatch appears as True or False.
                    stringBuilder.AppendFormat("{0},{1},{2},{3},{4},{5},{6},{7}{8}", data.RegionCode, data.SchoolCode, accountNumber, CsvField(data.Description), data.PostDate.ToString("dd MMM yyyy"), data.SchoolDepositNumber, data.Amount, data.IsTEBatch, Environment.NewLine)

                    If IsDemo Then             '  only 5 uploads under DEMO
                        ' The row is appended before this check, so under IsDemo exactly the first
                        ' five rows are written.
                        If loopCounter >= 5 Then Exit For
                    End If
                Next

                Dim filename As String = $"{_folderName}\DR{_filename}"
                SaveDataToFile(stringBuilder.ToString, filename)
                ' Adds 2 so that ProcessExtract can tell this file apart from the ledger file's 1.
                _glFileKey += 2
            Catch e As Exception
                Throw
            End Try
        End Sub

    End Class
End Namespace
