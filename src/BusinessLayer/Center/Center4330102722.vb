' Builds one region's extract for a date range, either a payroll export or a general ledger
' export, and saves it to a folder-plus-file path. The constructor stores the settings and loads
' the school and region lookups, and ProcessExtract then picks a path by the target usage. The
' payroll path loads time card summaries and checks the configured employee key, plus an optional
' verify file, collecting every error before it decides to write errors or a sorted output. The
' ledger path appends journal totals and then deposit rows to one shared StringBuilder, saves it,
' and moves the region's ledger posting limit past the end date.
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports CorporateV10.Support.Constants
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Namespace BusinessLayer.Center
    Friend NotInheritable Class Center4330102722
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Both the finished extract and any payroll error report are written to this path, so
        ''' errors replace the extract rather than sitting beside it.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent
        Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private ReadOnly _endDate As Date = #1/1/1900#
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' ProcessExtract creates this anew on each run, and the payroll builder, ledger totals and
        ''' deposit rows all append to it, so it must exist before any of them is called.
        ''' </summary>
        Private _outputDataSB As StringBuilder
        ''' <summary>
        ''' Maps a bracketed section name such as "[ADPFormat]" or "[GLAcctCrossRef]" to that
        ''' section's key/value pairs; the constructor replaces this empty instance with the
        ''' caller's dictionary.
        ''' </summary>
        Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Only the payroll path creates this; the ledger path never touches it.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))
        Private _schoolsDict As Dictionary(Of Integer, School)

        ''' <summary>
        ''' Leaves the paths, settings and lookups unset, so the processing methods need the other
        ''' constructor.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' School and region lookups are loaded once here and shared by every later step; a failure
        ''' to load them propagates to the caller unchanged.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#,
                       Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = $"{_folderName}\{_filename}"


                _folderName = folder.Trim
                _filename = filename.Trim


                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
                _regionDict = Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()

            Catch ex As Exception
                Throw
            End Try
        End Sub

        Public Sub ProcessExtract()
            Try
                ' Reserves room for about a million characters so large extracts avoid repeated
                ' growth; each run starts from an empty buffer.
                _outputDataSB = New StringBuilder(1000000)

                ' Only Payroll and General_Ledger are handled; any other usage does nothing.
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' A blank line separates the journal block from the deposit block in the same
                    ' file.
                    _outputDataSB.Append(Environment.NewLine)
                    ProcessDepositReports()
                    If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed",
                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' The posting limit becomes the day after the end date, and it is updated even
                    ' when the save returned False.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Private Sub ProcessPayroll()
            Try
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) =
                        Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)

                ' Skip-flagged cards are removed before the emptiness check, so a range where
                ' every card is skipped reports that there are no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range",
                                    "No Time Cards", MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                    Return
                End If

                ' No message is shown at this point; the run simply stops when the extra-hours
                ' settings fail validation.
                If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then
                    Return
                End If

                ' The section name is built from the region code, so a code of 3 reads employeekey
                ' from "[PayrollRegion3]".
                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]",
                                                         "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.",
                                    "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary()
                ' Each check below sets this flag but never stops early, so one run collects every
                ' error before the abort decision.
                Dim hasErrors As Boolean
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)

                ' Key names are matched case-insensitively. ZalnevelSSN only checks for SSN errors
                ' and never reads the verify file; every other key is checked for key errors and
                ' may also be checked against a verify file.
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) = 0 Then
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                        hasErrors = True
                    End If
                Else
                    ' ZalnevelIDNum builds its key map from person IDs alone; every other key name
                    ' builds it from the named user-defined field.
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    End If
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        hasErrors = True
                    End If

                    ' Without a verifyfilepath value, only the key-error check above runs and the
                    ' verify file steps are skipped.
                    Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]",
                               "verifyfilepath", _iniDictionary).Trim
                    If verifyFilePath.Trim.Length > 0 Then
                        ' A missing verify file stops the run at once, and errors collected so far
                        ' are not written anywhere.
                        If Not File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.",
                                            "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                            hasErrors = True
                        End If
                        ' Filled from the verify file below and then compared against the time
                        ' card keys by ValidateUdfFileData.
                        Dim importSsnKeyDictionary As New Dictionary(Of String, String)
                        If LoadEmployeeKeyPayrollImportSSNToKeyDictionary(importSsnKeyDictionary, verifyFilePath, _payrollErrorDict, employeeKey) Then
                            hasErrors = True
                        End If

                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, importSsnKeyDictionary, personSsnudfDict, _schoolsDict, _payrollErrorDict, "-") Then
                            hasErrors = True
                        End If
                    End If
                End If

                ' On any error the output file is never built; the error report is written to the
                ' extract path instead.
                If hasErrors Then
                    Dim msg As String =
                        $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, msg)
                    Return
                End If

                BuildPayrollOutputFile(timeCardSummary, paycodesDict, personSsnudfDict, employeeKey)

                If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when the verify file holds a duplicate SSN or a duplicate key, recording
        ''' each duplicate in errorDict. The first occurrence wins: for lines "111 A" and "111 B",
        ''' the map keeps A and an SSN duplicate is recorded, while B is still tracked as a key.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSSNToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                                                                        filePath As String, ByRef errorDict As Dictionary(Of Support.PayrollError, List(Of String)), employeeKey As String) As Boolean
            'NOTE: This method assumes no data corruption in the text file it is opening.
            Dim retVal As Boolean
            Dim ssn As String, empKey As String, element() As String
            Dim regex = New System.Text.RegularExpressions.Regex("\s+")
            Dim alreadyChecked As New List(Of String)

            Using sr As New StreamReader(filePath)
                Try
                    While sr.Peek <> -1
                        ' Runs of whitespace are collapsed to one space before splitting, so tab-
                        ' or multi-space-separated columns both work. Leading whitespace is
                        ' trimmed, lines with fewer than two
                        ' tokens are skipped, and any tokens after the second are ignored.
                        element = Split(regex.Replace(sr.ReadLine(), " ").Trim, " ")
                        If element.Length > 1 Then
                            ssn = element(0)
                            empKey = element(1)

                            ' The dictionary uses its default comparer, so SSNs that differ only
                            ' in letter case count as distinct.
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                retVal = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empKey,
                                                   $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, empKey)
                            End If

                            ' Key duplicates are tracked in their own list because the dictionary
                            ' is keyed by SSN, not by key; the lookup is a linear scan per line.
                            If alreadyChecked.Contains(empKey.Trim) Then
                                retVal = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empKey,
                                                    $"{employeeKey} {empKey} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                alreadyChecked.Add(empKey.Trim)
                            End If
                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    sr.Close()
                End Try
            End Using

            Return retVal
        End Function

        ''' <summary>
        ''' Writes a header row, then the ADP lines in sorted key order; the column count grows with
        ''' the hours3 and hours4 settings.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                           ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByVal employeeKey As String)
            If timeCardSummary.Count = 0 Then
                'Nothing to do....
                Return
            End If

            Dim headerRow As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"
            Dim hours3Value As Integer
            Dim hours4Value As Integer
            Dim tempNumString As String

            tempNumString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
            ' A blank value means no extra columns; any non-numeric value aborts the build with an
            ' exception.
            If tempNumString.Length > 0 AndAlso Not IsNumeric(tempNumString) Then
                Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            End If

            If tempNumString.Length = 0 Then
                hours3Value = 0
            Else
                hours3Value = Integer.Parse(tempNumString)
            End If

            tempNumString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
            If tempNumString.Length > 0 AndAlso Not IsNumeric(tempNumString) Then
                Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            End If
            If tempNumString.Length = 0 Then
                hours4Value = 0
            Else
                hours4Value = Integer.Parse(tempNumString)
            End If

            ' Each unit adds one code/amount column pair, so hours3 = 2 adds four columns; a zero
            ' or negative value adds none.
            For j As Integer = 1 To hours3Value
                headerRow &= ",Hours 3 Code,Hours 3 Amount"
            Next

            For j As Integer = 1 To hours4Value
                headerRow &= ",Hours 4 Code,Hours 4 Amount"
            Next

            ' The region code comes from the first row's primary school only and is applied to
            ' every line; a school or region missing from the lookups throws here.
            Dim regionCode As String = _regionDict(_schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode
            _outputDataSB.AppendFormat("{0}{1}", headerRow, Environment.NewLine)
            ' BuildAdpGeneralOutput fills a list of sort keys and a key-to-line map; lines are
            ' emitted in sorted key order, and keys without a line are skipped.
            Dim outputNeedsToBeSorted As New List(Of String)
            Dim outputDictionary As New Dictionary(Of String, String)
            'Build the entire output file in memory.
            EtlSharedPayrollClass.BuildAdpGeneralOutput(timeCardSummary, _iniDictionary, regionCode, personSsnudfDict, paycodesDict,
                outputNeedsToBeSorted, outputDictionary, employeeKey, _schoolsDict, "")

            ' The default string sort is culture-aware, so key order follows the current culture's
            ' rules.
            outputNeedsToBeSorted.Sort()
            For Each item As String In outputNeedsToBeSorted
                If outputDictionary.ContainsKey(item) Then
                    _outputDataSB.Append(outputDictionary(item))
                End If
            Next

        End Sub

        ''' <summary>
        ''' Totals only consecutive rows, so it depends on the query returning rows grouped by
        ''' region, school and account.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            'This report is used to export GL journal data.
            Try
                Dim summaryData As List(Of GLJournalSummaryInfo) =
                    Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim previousGlNumber As String = ""
                Dim currentGlNumber As String
                Dim iniGlLookupTable As Dictionary(Of String, String)

                ' Cross-reference lookups use the lowercased "region.school.account" string, so
                ' keys in this section must be lowercase to match.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    iniGlLookupTable = _iniDictionary("[GLAcctCrossRef]")
                Else
                    iniGlLookupTable = New Dictionary(Of String, String)
                End If

                Dim runningDebitTotal As Decimal = 0D
                Dim runningCreditTotal As Decimal = 0D
                Dim previousSchoolCode As String = String.Empty
                Dim previousRegionCode As String = String.Empty
                Dim previousGLAccount As String = String.Empty
                ' Set on the first row so the final group is flushed after the loop.
                Dim dataWasOutput As Boolean = False

                ' Columns are tab-separated; each group row follows this same layout.
                _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, vbTab)

                For Each item As GLJournalSummaryInfo In summaryData
                    ' A row with region R1, school S2 and account 4000 yields "R1.S2.4000", which
                    ' is both the grouping key and the cross-reference lookup key.
                    currentGlNumber = $"{item.RegionCode}.{item.SchoolCode}.{item.GlAccountNumber}"

                    ' Totals are flushed when the region.school.account string (case-insensitive)
                    ' differs from the previous row's, so only consecutive rows with the same account
                    ' number, region and school codes are combined.
                    If Not String.IsNullOrEmpty(previousGLAccount) AndAlso String.Compare(currentGlNumber, previousGlNumber, True) <> 0 Then
                        'the current gl account is different from the previous one.
                        'Output the combined data while the data saved to our previous variables.
                        If iniGlLookupTable.ContainsKey(previousGlNumber.ToLower) Then
                            ' The mapped value replaces the whole region.school.account string in
                            ' the GL Number column; region and school columns still show the raw
                            ' codes.
                            previousGlNumber = iniGlLookupTable(previousGlNumber.ToLower)
                        End If

                        'If credit total is less than zero, add to debit total, and zero-out credit
                        If runningCreditTotal < 0D Then
                            ' Nets a negative side onto the other: debit 100 with credit -30
                            ' becomes debit 130, credit 0; debit -20 with credit 50 becomes debit
                            ' 0, credit 70. When both are negative, only the credit side is moved.
                            runningDebitTotal += Math.Abs(runningCreditTotal)
                            runningCreditTotal = 0
                        ElseIf runningDebitTotal < 0D Then
                            runningCreditTotal += Math.Abs(runningDebitTotal)
                            runningDebitTotal = 0
                        End If
                        ' Groups whose totals are both zero after netting write no row.
                        If runningCreditTotal <> 0D OrElse runningDebitTotal <> 0D Then
                            ' previousRegionCode holds the region code and previousSchoolCode the
                            ' school code of the last row added to the group.
                            ' "#0000000000000000.00" pads to at least 16 integer digits with two
                            ' decimals, so 1234.5 becomes 0000000000001234.50.
                            _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", previousRegionCode, previousSchoolCode, previousGlNumber, runningDebitTotal.ToString("#0000000000000000.00"),
                                runningCreditTotal.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                        End If

                        ' Totals reset only after a flush, so the current row is added to a fresh
                        ' group below.
                        runningDebitTotal = 0D
                        runningCreditTotal = 0D
                    End If

                    ' The previous values are updated after the flush so they describe the group
                    ' this row now starts or continues.
                    previousGlNumber = currentGlNumber
                    previousGLAccount = item.GlAccountNumber
                    previousRegionCode = item.RegionCode
                    previousSchoolCode = item.SchoolCode

                    ' Any account type other than Debit is added to the credit total.
                    If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        'Debit
                        runningDebitTotal += item.Amount
                    Else
                        'Credit
                        runningCreditTotal += item.Amount
                    End If
                    dataWasOutput = True
                Next

                ' The loop only writes a group when the account, school or region changes, so the last
                ' group is written here; dataWasOutput stays False when there are no rows, and then
                ' nothing follows the header.
                If dataWasOutput Then
                    'We've run out of items in the list - time to process the last line.
                    If iniGlLookupTable.ContainsKey(previousGlNumber.ToLower) Then
                        ' Applies the same cross-reference and netting rules as the loop to the
                        ' final group.
                        previousGlNumber = iniGlLookupTable(previousGlNumber.ToLower)
                    End If

                    'If debit total is less than zero, add to credit total, and zero-out debit
                    If runningCreditTotal < 0D Then
                        runningDebitTotal += Math.Abs(runningCreditTotal)
                        runningCreditTotal = 0
                    ElseIf runningDebitTotal < 0D Then
                        runningCreditTotal += Math.Abs(runningDebitTotal)
                        runningDebitTotal = 0
                    End If
                    If runningCreditTotal <> 0D OrElse runningDebitTotal <> 0D Then
                        _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", previousRegionCode, previousSchoolCode, previousGlNumber, runningDebitTotal.ToString("#0000000000000000.00"),
                            runningCreditTotal.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one row per deposit with no grouping or netting, unlike the journal totals.
        ''' </summary>
        Private Sub ProcessDepositReports()
            'This line adds the deposit reports info. on the end of the gl journal info. collected above.
            Try
                Dim summaryData As List(Of GLDepositReportSummaryInfo) =
                    Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim currentGlNumber As String
                Dim iniGlLookupTable As Dictionary(Of String, String)

                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    iniGlLookupTable = _iniDictionary("[GLAcctCrossRef]")
                Else
                    iniGlLookupTable = New Dictionary(Of String, String)
                End If

                ' This header starts the second tab-separated block, after the journal rows and
                ' the blank line.
                _outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date",
                    "Deposit Number", "Amount", "TE Batch", Environment.NewLine, vbTab)
                For Each item As GLDepositReportSummaryInfo In summaryData
                    currentGlNumber = $"{item.RegionCode}.{item.SchoolCode}.{item.GlAccountNumber}"
                    'check if the current gl account is in our crossref table.
                    If iniGlLookupTable.ContainsKey(currentGlNumber.ToLower) Then
                        currentGlNumber = iniGlLookupTable(currentGlNumber.ToLower)
                    End If

                    ' The post date uses the current culture's abbreviated month name, the amount
                    ' uses its default format rather than the padded journal format, and IsTEBatch
                    ' is written as True or False.
                    _outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", item.RegionCode, item.SchoolCode, currentGlNumber,
                        item.PostDate.ToString("dd MMM yyyy"), item.SchoolDepositNumber, item.Amount, item.IsTEBatch, Environment.NewLine, vbTab)
                Next
            Catch ex As Exception
                Throw
            End Try
        End Sub

    End Class

End Namespace
