' Builds extract files for one region and date range: a payroll punch-in/punch-out CSV, or a
' general ledger summary CSV plus a deposit report CSV. The constructor stores the folder, file
' name, usage, settings dictionary, dates and region, and ProcessExtract then picks the path by
' usage. The payroll path loads time cards, validates pay codes, employee keys and an optional
' verify file, and collects every problem in one error dictionary. If any problem is found, the
' errors are written to the target file instead of the extract. The ledger path writes the GL file
' and then the deposit file, each adding to _glFileKey to choose the completion message.
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports CorporateV10.BusinessLayer.Center
Imports System.ComponentModel
Imports System.Text

Namespace BusinessLayer.Center
Public Class Center6983194818
    Private ReadOnly _targetUsage As UsageContent
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' Holds the constructor's optional default unless a caller passes a date.
    ''' </summary>
    Private ReadOnly _startDate As Date = #1/1/1900#
    Private ReadOnly _endDate As Date = #1/1/1900#
    Private ReadOnly _regionId As Integer
    ''' <summary>
    ''' Settings keyed by bracketed section name such as "[PayCode]", each mapping keys to values.
    ''' Lookups in this class pass lowercase keys for pay codes, skipped employees and GL accounts.
    ''' </summary>
    Dim _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Sum of 1 for the GL file and 2 for the deposit file, so 3 means both were saved.
    ''' </summary>
    Dim _glFileKey As Integer

    ''' <summary>
    ''' Only the dictionary reference is kept, so later changes by the caller are seen here. A
    ''' Nothing folder or filename fails on Trim, and the exception is rethrown.
    ''' </summary>
    Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
        Try
            _targetUsage = targetUsage
            _folderName = folder.Trim
            _filename = filename.Trim
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Public Sub ProcessExtract()
        Try
            ' An ArgumentException from the ledger steps is shown and swallowed. The Case Else
            ' ArgumentException goes to the outer Catch and reaches the caller.
            Select Case _targetUsage
                Case UsageContent.Payroll
                    ProcessPayroll()

                Case UsageContent.General_Ledger
                    ' Reset so a second call on the same instance does not add to the previous
                    ' total.
                    _glFileKey = 0
                    Try
                        ' The GL file is written first. If it throws, ProcessDepositReports never
                        ' runs.
                        ProcessGeneralLedger()
                        ProcessDepositReports()
                        Dim message As String = "No files have been created"
                        If _glFileKey = 1 Then
                            message = "A General Ledger file has been created."
                        ElseIf _glFileKey = 2 Then
                            message = "A Deposit Report  file has been created."
                        ElseIf _glFileKey = 3 Then
                            message = "Both General Ledger and Deposit Report files have been created."
                        End If
                        MessageBox.Show(message, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Catch ex As ArgumentException
                        MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    Catch ex As Exception
                        Throw
                    End Try
                Case Else
                    Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
            End Select
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Private Sub ProcessPayroll()
        Try
            ' One error dictionary is shared by every validation below and written out in one go
            ' at the end.
            Dim payrollErrors As Dictionary(Of PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
            Dim schoolDictionary As Dictionary(Of Integer, School) = CorporateV10.Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
            ' The same folder and name are used for both the error report and the extract, so the
            ' report takes the extract's place.
            Dim targetFile As String = String.Format("{0}\{1}", _folderName, _filename)
            Dim rawHours As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataByRegionID(_regionId, "0", _startDate, _endDate, 0)
            Call EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(rawHours, _iniDictionary)

            ' The count is checked after skipped cards are removed, so a range whose cards were
            ' all removed also stops here.
            If rawHours.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim employeeKey = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
            If employeeKey.Trim.Length = 0 Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine} Please set 'employeekey' to ZalnevelIDNum or a UDF.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            ElseIf employeeKey.ToLower.Trim = "zalnevelssn" Then
                MessageBox.Show($"CorporateV10.txt  'employeekey' cannot be ZalnevelSSN.{Environment.NewLine}Please set 'employeekey' to ZalnevelIDNum or a UDF .", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Dim payCodeDict As Dictionary(Of Integer, PayCode) = PayCodes.LoadPayCodeDictionary
            'validate paycodes
            Dim payCodeName As String
            Dim crossRefPaycode As String
            Dim reportedPaycodes As New List(Of String)
            ' Set by any failed check below, not only pay code checks. Every check runs, so one
            ' report lists all problems.
            Dim invalidPaycode As Boolean
            ' A PayCodeID missing from payCodeDict throws KeyNotFoundException. Each unmapped name
            ' is reported once, and only for cards with nonzero straight or overtime hours. For
            ' example, three "Sick" cards with hours give one error.
            For Each rawItem In rawHours
                payCodeName = payCodeDict(rawItem.PayCodeID).PayCodeName.Trim
                crossRefPaycode = INI_SharedFileHander.RetrieveBaseValue("[PayCode]", payCodeName.ToLower, _iniDictionary).Trim
                If (rawItem.STHours <> 0 OrElse rawItem.OTHours <> 0) AndAlso crossRefPaycode.Length = 0 AndAlso reportedPaycodes.Contains(payCodeName) = False Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, payCodeName, "Missing Pay Code", $"Pay Code {payCodeName} is not in the configuration file", payrollErrors)
                    reportedPaycodes.Add(payCodeName)
                    invalidPaycode = True
                End If
            Next

            'get employeekeys
            Dim personsSsnKeyDictionary As Dictionary(Of Integer, SSN_Key)
            ' Both branches read employeeKey. "ZalnevelIDNum" is matched case-insensitively.
            If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                'load paylist ssn structure
                If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                    ' ZalnevelIDNum keys employees by their person id. Any other employeekey value
                    ' is treated as a UDF name.
                    personsSsnKeyDictionary = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(rawHours)
                Else
                    personsSsnKeyDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, rawHours)
                End If
                'validate zalnevel persons
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personsSsnKeyDictionary, schoolDictionary, payrollErrors, 1000) Then
                    invalidPaycode = True
                End If

                ' The verify file is optional. A blank path skips the SSN checks and the file
                ' load.
                Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary)
                verifyFilePath = verifyFilePath.Trim
                If verifyFilePath.Trim.Length > 0 Then
                    If IO.File.Exists(verifyFilePath) = False Then
                        ' This abort writes no error file, even if earlier checks recorded errors.
                        MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the configuration file.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If

                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personsSsnKeyDictionary, schoolDictionary, payrollErrors) Then
                        invalidPaycode = True
                    End If
                    'load verify file 
                    Dim importSsnToEmployeeKeyDictionary As New Dictionary(Of String, String)
                    ' Fills importSsnToEmployeeKeyDictionary in place. It returns True when the
                    ' file holds duplicates.
                    If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnToEmployeeKeyDictionary, verifyFilePath, payrollErrors, employeeKey) Then
                        invalidPaycode = True
                    End If
                    'validate import ssn UDF
                    If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, rawHours, importSsnToEmployeeKeyDictionary, personsSsnKeyDictionary, schoolDictionary, payrollErrors, "-") Then
                        invalidPaycode = True
                    End If
                End If
            Else
                MessageBox.Show($"CorporateV10.txt  'employeekey' cannot be ZalnevelSSN.{Environment.NewLine}Please set 'employeekey' to ZalnevelIDNum or a UDF .", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' Errors are written only after all checks have run. Nothing is extracted when any
            ' check failed.
            If invalidPaycode Then
                Dim message As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {targetFile} for your review"
                EtlSharedPayrollClass.OutputErrorInformation(payrollErrors, targetFile, message)
                Return
            End If

            ' The success message shows only when SaveDataToFile returns True.
            If FileHelper.SaveDataToFile(BuildPunchinPunchout(rawHours, _iniDictionary, payCodeDict, personsSsnKeyDictionary).ToString, IO.Path.Combine(_folderName, _filename)) Then
                MessageBox.Show($"Results successfully saved to {IO.Path.Combine(_folderName, _filename)}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Groups cards by the employee key from personSsnudfDict and orders employees by key. It
    ''' writes one line per card: key, "First Last" name, rounded punch in and out, and the mapped
    ''' pay code.
    ''' </summary>
    Private Function BuildPunchinPunchout(ByRef rawHours As BindingList(Of TimeCardRawDataItem), ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key)) As StringBuilder
        Dim sb As New StringBuilder(1000000)
        'write the header
        If INI_SharedFileHander.RetrieveBaseValue("[PayrollHeader]", "include", _iniDictionary).ToLower.Trim = "true" Then sb.AppendFormat("{0}{1}", "ExponentHR ID,Employee Name, Date Time In, Date Time Out, Pay Type", Environment.NewLine)
        Dim paycodeName As String
        Dim iniPaycode As String
        Dim employeeTimeCards As New Dictionary(Of String, List(Of TimeCardRawDataItem))
        Dim employeeTimeCardsSorted As New List(Of String)
        ' An empty dictionary stands in when the [EmployeeSkip] section is absent, so the lookups
        ' below need no null checks.
        Dim skipIni As New Dictionary(Of String, String)
        If iniDictionary.ContainsKey("[EmployeeSkip]") Then
            skipIni = iniDictionary("[EmployeeSkip]")
        End If
        'employeetimecard dictionary
        For Each tc In rawHours
            ' Matches the trimmed, lowercased employee key against [EmployeeSkip]. A value of
            ' "True" in any case skips the card. A PersonID missing from personSsnudfDict throws
            ' KeyNotFoundException.
            If skipIni.ContainsKey(personSsnudfDict(tc.PersonID).Key.Trim.ToLower) AndAlso String.Compare(skipIni(personSsnudfDict(tc.PersonID).Key.Trim.ToLower).Trim, "True", True) = 0 Then
                Continue For
            End If
            ' Grouping uses the untrimmed key, while the skip check uses the trimmed lowercase
            ' form.
            Dim key As String = personSsnudfDict(tc.PersonID).Key
            If employeeTimeCards.ContainsKey(key) Then
                employeeTimeCards(key).Add(tc)
            Else
                Dim timeCards As New List(Of TimeCardRawDataItem)
                timeCards.Add(tc)
                employeeTimeCards.Add(key, timeCards)
                employeeTimeCardsSorted.Add(key)
            End If
        Next

        ' List.Sort uses the culture-aware default string comparer, so numeric keys sort as text:
        ' "1002" comes before "998".
        employeeTimeCardsSorted.Sort()

        For Each ss In employeeTimeCardsSorted
            Dim timeCards As List(Of TimeCardRawDataItem) = employeeTimeCards(ss)
            ' Within one employee, cards keep their order from rawHours.
            For Each tc In timeCards
                'get paycode and ini value
                paycodeName = paycodesDict(tc.PayCodeID).PayCodeName.Trim.ToLower
                ' The mapped value is uppercased. Pay codes on zero-hour cards were not validated,
                ' so their mapped value may be blank.
                iniPaycode = INI_SharedFileHander.RetrieveBaseValue("[PayCode]", paycodeName, iniDictionary).ToUpper.Trim
                Dim empname As String
                ' Expects "Last, First". "Smith, Jane" and "Smith, Jane, Jr" both give "Jane
                ' Smith". A name with no comma gives "UNKNOWN".
                Dim name() As String = tc.EmployeeName.Split(","c)
                If name.Length >= 2 Then
                    empname = $"{name(1).Trim} {name(0).Trim}"
                Else
                    empname = "UNKNOWN"
                End If
                ' Dates use the invariant culture, but the HH:mm time part uses the current
                ' culture. Fields are not quoted. Names contain no commas after the split above.
                sb.AppendFormat("{0},{1},{2},{3},{4}{5}", ss, empname, $"{tc.PunchInDateTimeRound.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)} {tc.PunchInDateTimeRound.ToString("HH:mm")}", $"{tc.PunchOutDateTimeRound.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)} {tc.PunchOutDateTimeRound.ToString("HH:mm")}", iniPaycode, Environment.NewLine)
            Next
        Next
        Return sb
    End Function

    ''' <summary>
    ''' Returns True if any SSN or key value repeats in the verify file. The first occurrence of an
    ''' SSN stays in the dictionary.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
        Dim invalidImportFile As Boolean
        ' Collapses each whitespace run to one space before splitting, so "12  34" becomes "12
        ' 34". Leading and trailing spaces are not removed.
        Dim r As New Text.RegularExpressions.Regex("\s+")
        Dim reportedEmployeeKeys As New List(Of String)
        'read the verify file and load dictionaries
        Using sr As New IO.StreamReader(filePath)
            Try
                Dim lineText() As String
                Dim ssn As String
                Dim employeeKeyValue As String
                While sr.Peek <> -1
                    lineText = Split(r.Replace(sr.ReadLine(), " "), ",")
                    ' Lines with fewer than two comma-separated fields are ignored, and fields
                    ' after the second are dropped.
                    If lineText.Length > 1 Then
                        ssn = lineText(0)
                        employeeKeyValue = lineText(1)
                        ' SSNs are compared as read. Key values are compared after Trim, so "A1"
                        ' and " A1" count as duplicates.
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            invalidImportFile = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeKeyValue, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            importSsnKeyDictionary.Add(ssn, employeeKeyValue)
                        End If

                        If reportedEmployeeKeys.Contains(employeeKeyValue.Trim) Then
                            invalidImportFile = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeKeyValue, $"{employeeKey} {employeeKeyValue} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            reportedEmployeeKeys.Add(employeeKeyValue.Trim)
                        End If

                    End If
                End While
            Catch
                Throw
            Finally
                sr.Close()
            End Try
        End Using

        Return invalidImportFile
    End Function

    Private Sub ProcessGeneralLedger()
        Try
            ' The grouping loop below relies on this list arriving ordered by account, as the
            ' existing loop comment explains.
            Dim glSummary As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
            Dim csvString As New Text.StringBuilder(100000)

            Dim crossRefName As String = ""
            Dim glAcctCrossRef As Dictionary(Of String, String)
            ' An empty [GLAcctCrossRef] section is treated as absent. Keys are lowercase account
            ' numbers, and values replace the account number in the output.
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                glAcctCrossRef = _iniDictionary.Item("[GLAcctCrossRef]")
            Else
                glAcctCrossRef = New Dictionary(Of String, String)
            End If


            Dim totalDebits As Decimal = 0
            Dim totalCredits As Decimal = 0
            Dim regionCode As String = String.Empty
            Dim schoolCode As String = String.Empty
            Dim glNum As String = String.Empty
            Dim glDescription As String = ""
            Dim foundGLAcct As Boolean = False
            Dim count As Integer = 0

            csvString.AppendFormat("{0},{1},{2},{3},{4},{5}{6}", "Region Code", "School Code", "GL Number", "GL Description", "Debits", "Credits", Environment.NewLine)
            For Each item In glSummary
                ' Rows are grouped by consecutive GlAccountNumber (compared case-insensitively),
                ' region and school, so glSummary must arrive ordered by account. An account that
                ' reappears later produces a second row. A group takes the description of its
                ' last item.
                If Not String.IsNullOrEmpty(glNum) AndAlso (String.Compare(item.GlAccountNumber, glNum, True) <> 0 OrElse item.SchoolCode <> schoolCode OrElse item.RegionCode <> regionCode) Then
                    'end of account output the record
                    count += 1

                    ' crossRefName still holds the account number of the group being closed, not
                    ' the current item's.
                    If glAcctCrossRef.ContainsKey(crossRefName.ToLower) Then
                        crossRefName = glAcctCrossRef.Item(crossRefName.ToLower)
                    End If

                    ' Nets a negative side onto the other side. Debits 100 and credits -30 become
                    ' debits 130 and credits 0. Debits -50 and credits 20 become credits 70. When
                    ' both are negative only credits move: -10 and -5 give debits -5.
                    If totalCredits < 0 Then
                        totalDebits += Math.Abs(totalCredits)
                        totalCredits = 0
                    ElseIf totalDebits < 0 Then
                        totalCredits += Math.Abs(totalDebits)
                        totalDebits = 0
                    End If

                    ' count rises as each group closes. On the fifth, the loop exits before
                    ' writing, but the block after the loop still writes that group, so demo
                    ' output holds at most five groups.
                    If EtlSharedClass.IsDemo AndAlso count >= 5 Then
                        Exit For
                    End If
                    ' Groups that net to zero produce no row.
                    If totalCredits <> 0 OrElse totalDebits <> 0 Then
                        ' The format zero-pads to 16 integer digits, so 130 is written as
                        ' "0000000000000130.00". Only the description goes through CsvField.
                        csvString.AppendFormat("{0},{1},{2},{3},{4},{5}{6}", regionCode, schoolCode, crossRefName, FileHelper.CsvField(glDescription), totalDebits.ToString("#0000000000000000.00"), totalCredits.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If

                    totalDebits = 0
                    totalCredits = 0

                End If

                ' After the previous group is flushed, the current item starts or continues the
                ' running group.
                crossRefName = item.GlAccountNumber
                glNum = item.GlAccountNumber
                regionCode = item.RegionCode
                schoolCode = item.SchoolCode
                glDescription = item.GlDescription

                ' Every account type other than Debit adds to credits.
                If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                    totalDebits += item.Amount
                Else
                    totalCredits += item.Amount
                End If
                foundGLAcct = True

            Next
            ' foundGLAcct stays False for an empty summary. A header-only file is still saved.
            If foundGLAcct Then 'add last row
                If glAcctCrossRef.ContainsKey(crossRefName.ToLower) Then
                    crossRefName = glAcctCrossRef.Item(crossRefName.ToLower)
                End If
                If totalCredits < 0 Then
                    totalDebits += Math.Abs(totalCredits)
                    totalCredits = 0
                ElseIf totalDebits < 0 Then
                    totalCredits += Math.Abs(totalDebits)
                    totalDebits = 0
                End If
                If totalCredits <> 0 OrElse totalDebits <> 0 Then
                    csvString.AppendFormat("{0},{1},{2},{3},{4},{5}{6}", regionCode, schoolCode, crossRefName, FileHelper.CsvField(glDescription), totalDebits.ToString("#0000000000000000.00"), totalCredits.ToString("#0000000000000000.00"), Environment.NewLine)
                End If

            End If

            ' Prefixes the name, so "out.csv" becomes "GLout.csv" in the same folder.
            Dim targetFilename As String = $"{_folderName}\GL{_filename}"

            FileHelper.SaveDataToFile(csvString.ToString, targetFilename)
            ' Added after the save call whatever SaveDataToFile returns.
            _glFileKey += 1
        Catch
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Writes one row per deposit summary item with no grouping or netting. GL numbers are mapped
    ''' through the same cross-reference section as the ledger file.
    ''' </summary>
    Private Sub ProcessDepositReports()
        Try
            Dim depositReportSummaryList As List(Of GLDepositReportSummaryInfo) = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
            Dim csvString As New Text.StringBuilder(100000)
            Dim crossRefName As String
            Dim glAcctCrossRef As Dictionary(Of String, String)
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                glAcctCrossRef = _iniDictionary.Item("[GLAcctCrossRef]")
            Else
                glAcctCrossRef = New Dictionary(Of String, String)
            End If

            csvString.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)
            For Each item In depositReportSummaryList

                ' Unlike the ledger file, the lookup uses each item's own account number. An
                ' account with no mapping is written unchanged.
                If glAcctCrossRef.ContainsKey(item.GlAccountNumber.ToLower) Then
                    crossRefName = glAcctCrossRef.Item(item.GlAccountNumber.ToLower)
                Else
                    crossRefName = item.GlAccountNumber
                End If

                ' PostDate uses the current culture's month abbreviation. Amount and IsTEBatch use
                ' their default ToString, so the batch flag prints as True or False. No field is
                ' quoted.
                csvString.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", item.RegionCode, item.SchoolCode, crossRefName, item.PostDate.ToString("dd MMM yyyy"), item.SchoolDepositNumber, item.Amount, item.IsTEBatch, Environment.NewLine)
            Next

            Dim targetFilename As String = $"{_folderName}\DR{_filename}"

            FileHelper.SaveDataToFile(csvString.ToString, targetFilename)
            ' Adds 2 so that, together with the GL file's 1, ProcessExtract can tell which files
            ' were written.
            _glFileKey += 2
        Catch
            Throw
        End Try
    End Sub

End Class
End Namespace
