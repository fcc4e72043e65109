' Produces extract files for one region and date range, either a payroll import file or a pair of
' general ledger and deposit report CSV files. The constructor stores the folder, file name, date
' range, region and INI settings, and loads school and region lookups. ProcessExtract then picks a
' path from the usage value. The payroll path loads time card summaries, drops skipped cards,
' checks the employee key mapping and an optional verify file, and then writes either an error
' report or the payroll file. The ledger path writes the GL file and then the deposit report file,
' and each one records its success in _glFileKey so the final message can say which files were
' created.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Public Class Center1041100049

        ''' <summary>
        ''' Bit flags for the ledger run: ProcessGeneralLedger adds 1 and ProcessDepositReports adds
        ''' 2, so 0 means none, 1 GL only, 2 deposit only and 3 both; ProcessExtract resets it
        ''' before each ledger run.
        ''' </summary>
        Private _glFileKey As Integer
        Private _filename As String
        Private _folderName As String
        Private _extractFilePath As String
        ''' <summary>
        ''' 1900-01-01 marks an unset date; the constructor always overwrites both dates with its
        ''' arguments, whose defaults are the same value.
        ''' </summary>
        Private _startDate As Date = New Date(1900, 01, 01)
        Private _endDate As Date = New Date(1900, 01, 01)
        Private _regionId As Integer
        ''' <summary>
        ''' INI data keyed first by bracketed section name, such as "[GLAcctCrossRef]", then by
        ''' entry key. The constructor replaces this new instance with the caller's dictionary, so
        ''' both share one object.
        ''' </summary>
        Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))

        Private _targetUsage As UsageContent
        ''' <summary>
        ''' Looked up by a time card's primary school ID to reach its region ID, and passed to the
        ''' payroll validations.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)
        Private _regionDict As Dictionary(Of Integer, RegionBriefInfo)

        ''' <summary>
        ''' ByRef on iniDictionary only matters if the caller's variable is reassigned; the
        ''' dictionary object is shared either way. The school and region lookups are loaded here,
        ''' so they reflect the data at construction time.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent,
                       ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                       Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#,
                       Optional regionid As Integer = 0)

            Try

                _folderName = folder.Trim
                _filename = filename.Trim
                ' The GL and deposit files are written to the same folder under this file name
                ' with a "GL" or "DR" prefix.
                _extractFilePath = $"{_folderName}\{_filename}"
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                _targetUsage = targetUsage
                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
                _regionDict = Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey
            Catch ex As Exception
                ' A bare Throw rethrows with the original stack trace, so load failures reach the
                ' caller unchanged.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Runs the payroll path or the ledger path, depending on the usage value given to the
        ''' constructor.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                If _targetUsage = UsageContent.Payroll Then
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    _glFileKey = 0
                    Try
                        ' Order matters: if the GL step throws an ArgumentException, the deposit
                        ' report is skipped, the error is shown, and no completion message
                        ' appears.
                        ProcessGeneralLedger()
                        ProcessDepositReports()
                        Dim message As String = "No files have been created"
                        ' For example, when both steps save, the flags are 1 + 2 = 3, which
                        ' selects the message for both files.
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
                    Catch ex As Exception
                        Throw
                    End Try
                Else
                    ' Any other usage value is rejected. The outer catch rethrows it unchanged.
                    Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Validates the time card data and the employee key mapping, then writes either an error
        ''' file or the payroll output to _extractFilePath.
        ''' </summary>
        Private Sub ProcessPayroll()

            Try

                Dim tcSummary = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)

                'In case we need to remove items based on IniData
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(tcSummary, _iniDictionary)

                ' The count is checked after skip-flagged cards are removed, so a range that holds
                ' only skipped cards also ends here.
                If tcSummary.Count = 0 Then 'Test for Time Cards within Date Range.
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' When validation fails, the run ends with no file written; any message is left to
                ' the validating method.
                If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then
                    Exit Sub
                End If

                'Get EmployeeKey used for Zalnevel Data. This happens to be the key to use for linking to an external verify file.
                Dim employeeKey = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' Errors from every check are collected in errDict, and keyFoundError only ever
                ' turns True. All checks therefore run, and all errors are reported together,
                ' before the run aborts.
                Dim errDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                Dim keyFoundError As Boolean
                Dim personIdPersonIdToSsnKeystructureDict As Dictionary(Of Integer, SSN_Key)
                Dim payCodesDict = Collections.Paycodes.LoadPayCodeDictionary()

                ' The comparison ignores case. "ZalnevelSSN" uses the same key on both sides;
                ' "ZalnevelIDNum" and any other value (treated as a UDF name) need a mapping to the
                ' Zalnevel key.
                If String.Compare(employeeKey.Trim(), "ZalnevelSSN", True) <> 0 Then
                    'Unless the key is "ZalnevelSSN", the Zalnevel and Corporate keys are not the same.
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personIdPersonIdToSsnKeystructureDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(tcSummary)
                    Else
                        personIdPersonIdToSsnKeystructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, tcSummary)
                    End If

                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey,
                       personIdPersonIdToSsnKeystructureDict,
                       _schoolsDict,
                       errDict,
                       1000) Then keyFoundError = True

                    'Check for optional External Verify File
                    Dim verifyFile = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim

                    ' The verify file is optional; the SSN check and the external-file checks run
                    ' in this branch only when a path is set.
                    If verifyFile.Trim.Length > 0 Then
                        If Not IO.File.Exists(verifyFile) Then
                            MessageBox.Show($"The unable to find verify file {verifyFile}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If

                        ' Each check below adds its errors to errDict and sets the shared flag, so
                        ' a missing key does not stop the verify-file comparison.
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdPersonIdToSsnKeystructureDict,
                            _schoolsDict,
                            errDict) Then keyFoundError = True

                        Dim externalPersonsDict As New Dictionary(Of String, String)
                        If EtlSharedPayrollClass.LoadKeyPayrollImportFromCommaBasedVerifyFile(externalPersonsDict,
                        verifyFile,
                        errDict,
                        employeeKey) Then keyFoundError = True

                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, tcSummary,
                                                             externalPersonsDict, personIdPersonIdToSsnKeystructureDict,
                                                             _schoolsDict,
                                                             errDict, "-") Then keyFoundError = True
                    End If
                Else
                    'The key is "ZalnevelSSN": the Zalnevel and Corporate keys are the same.
                    personIdPersonIdToSsnKeystructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, tcSummary)
                    ' Only the SSN check applies here, because the key is the same on both sides.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdPersonIdToSsnKeystructureDict,
                                                                                        _schoolsDict,
                                                                                        errDict) Then keyFoundError = True
                End If

                ' The error report is written to the path the payroll file would use, so an
                ' aborted run leaves errors where the output is expected.
                If keyFoundError Then

                    Dim message As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(errDict, _extractFilePath, message)
                    Exit Sub
                End If

                BuildPayrollOutputFile(tcSummary, payCodesDict, personIdPersonIdToSsnKeystructureDict, employeeKey)

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Builds a header row with optional extra hour column pairs, collects sorted detail lines
        ''' from the shared builder, and saves them to _extractFilePath.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                           ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                           ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                           ByVal employeeKey As String)

            ' An empty list writes no file. This also guards the timeCardSummary(0) lookup further
            ' down.
            If timeCardSummary.Count = 0 Then Exit Sub

            Dim sb As StringBuilder
            Dim output As String
            Dim hours3Override As Integer
            Dim hours4Override As Integer

            output = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"

            'Adding in user requested Hours3 and Hours4 override below
            Dim hoursValue As String
            hoursValue = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
            ' The value is trimmed first, so a missing or blank entry defaults to zero below.
            If hoursValue.Length > 0 AndAlso Not IsNumeric(hoursValue) Then
                Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            End If

            ' Blank means no extra columns; any numeric text is parsed as the number of Hours 3
            ' column pairs.
            If hoursValue.Length = 0 Then
                hours3Override = 0
            Else
                hours3Override = Integer.Parse(hoursValue)
            End If

            hoursValue = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim

            If hoursValue.Length > 0 AndAlso Not IsNumeric(hoursValue) Then
                Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            End If

            If hoursValue.Length = 0 Then
                hours4Override = 0
            Else
                hours4Override = Integer.Parse(hoursValue)
            End If

            ' For example, hours3 = 2 and hours4 = 1 append two "Hours 3 Code,Hours 3 Amount"
            ' pairs and then one Hours 4 pair; zero or a negative count appends none.
            For hIdx As Integer = 1 To hours3Override
                output &= ",Hours 3 Code,Hours 3 Amount"
            Next

            For hIdx As Integer = 1 To hours4Override
                output &= ",Hours 4 Code,Hours 4 Amount"
            Next

            ' The region code comes from the first time card's primary school only. A school or
            ' region ID missing from the lookups throws KeyNotFoundException.
            Dim regionCode = _regionDict(_schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode

            Dim fileList = New List(Of String)
            Dim detailOutDict = New Dictionary(Of String, String) 'Inside of BuildGeneralOutput - sorted by Zalnevel Number - High Index = Late/Added
            ' Fills fileList with line keys and detailOutDict with the output text for each key;
            ' the header built above is written separately.
            EtlSharedPayrollClass.BuildAdpGeneralOutput(timeCardSummary, _iniDictionary, regionCode, personSsnudfDict, paycodesDict,
                                            fileList, detailOutDict, employeeKey, _schoolsDict, "")

            ' Rows are written in the order of the sorted keys, so this sort sets the record order
            ' in the file.
            fileList.Sort()  '<<-- This is CRUCIAL

            ' The capacity estimate allows about 300 characters per line, plus one line for the
            ' header.
            sb = New StringBuilder((fileList.Count + 1) * 300)
            sb.AppendFormat("{0}{1}", output, Environment.NewLine)
            Dim tCount As Integer
            For Each line As String In fileList
                tCount += 1

                ' In demo mode only the first three keys are read, so at most three detail entries
                ' follow the header.
                If EtlSharedClass.IsDemo And tCount > 3 Then Exit For

                ' A key with no text in detailOutDict is skipped and produces no row.
                If detailOutDict.ContainsKey(line) Then
                    sb.Append(detailOutDict(line))
                End If
            Next

            ' The success message appears only when the save reports True; otherwise nothing is
            ' shown here.
            If FileHelper.SaveDataToFile(sb.ToString, _extractFilePath) Then
                MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Sub

        ''' <summary>
        ''' Sums debits and credits for each run of consecutive items with the same GL number,
        ''' region and school, nets negative totals across columns, and writes one CSV row per
        ''' non-zero group.
        ''' </summary>
        Private Sub ProcessGeneralLedger()

            Dim glJournalSummaryInfoList As List(Of GLJournalSummaryInfo)
            Dim sbEntries As StringBuilder
            Dim entry As String
            Dim glNumber As String
            Dim crossRefDictionary As Dictionary(Of String, String)
            Dim debitAmount As Decimal
            Dim creditAmount As Decimal

            Dim currentRegionCode As String
            Dim currentSchoolCode As String
            Dim currentGLNumber As String
            Dim currentGLHasData As Boolean
            Dim extractedRecordCount As Integer

            Try
                glJournalSummaryInfoList = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                sbEntries = New StringBuilder(100000)
                glNumber = ""

                ' The cross-reference lookup uses the lowercased GL number, so it matches only
                ' section keys stored in lower case; an empty or missing section leaves numbers
                ' unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso (_iniDictionary("[GLAcctCrossRef]").Count > 0) Then
                    crossRefDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    crossRefDictionary = New Dictionary(Of String, String)
                End If

                debitAmount = 0
                creditAmount = 0
                currentRegionCode = String.Empty
                currentSchoolCode = String.Empty
                currentGLNumber = String.Empty
                currentGLHasData = False
                extractedRecordCount = 0

                sbEntries.AppendFormat("{0},{1},{2},{3},{4}{5}",
                                        "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)

                For Each Item As GLJournalSummaryInfo In glJournalSummaryInfoList
                    ' Rows are grouped only while consecutive items share a GL number (compared
                    ' ignoring case), region and school code, so the list must arrive ordered by GL
                    ' number or one account is written on several rows. Region and school codes on a
                    ' written row are those of the group.
                    If (Not String.IsNullOrEmpty(currentGLNumber)) AndAlso (String.Compare(Item.GlAccountNumber, currentGLNumber, True) <> 0 OrElse Item.SchoolCode <> currentSchoolCode OrElse Item.RegionCode <> currentRegionCode) Then
                        ' GL Number, school or region changed, so write out previous GL data if any

                        extractedRecordCount += 1

                        If crossRefDictionary.ContainsKey(glNumber.ToLower) Then
                            glNumber = crossRefDictionary(glNumber.ToLower)
                        End If

                        ' Negative totals are moved to the other column. For example, debit 50 and
                        ' credit -20 become debit 70 and credit 0. Credit is checked first, so if
                        ' both are negative only the credit moves.
                        If creditAmount < 0 Then
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = 0
                        ElseIf debitAmount < 0 Then
                            creditAmount += Math.Abs(debitAmount)
                            debitAmount = 0
                        End If

                        ' Demo mode stops when the third group finishes, before writing it. The
                        ' flush after the loop still writes that group, so the demo file holds up
                        ' to three rows.
                        If EtlSharedClass.IsDemo AndAlso extractedRecordCount >= 3 Then
                            Exit For
                        End If

                        ' A group whose totals net to zero is left out of the file.
                        If creditAmount <> 0 OrElse debitAmount <> 0 Then
                            ' The format forces at least 16 integer digits, so 1234.5 is written
                            ' as 0000000000001234.50.
                            sbEntries.AppendFormat("{0},{1},{2},{3},{4}{5}", currentRegionCode, currentSchoolCode, glNumber, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine)
                        End If

                        debitAmount = 0
                        creditAmount = 0
                    End If

                    ' glNumber keeps the raw account number until the group is written; the
                    ' cross-reference replaces it only at write time.
                    glNumber = Item.GlAccountNumber
                    currentGLNumber = Item.GlAccountNumber
                    currentRegionCode = Item.RegionCode
                    currentSchoolCode = Item.SchoolCode

                    ' Any account type other than Debit is added to the credit total.
                    If Item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitAmount += Item.Amount
                    Else
                        creditAmount += Item.Amount
                    End If

                    currentGLHasData = True
                Next

                ' The loop writes a group only when the next item differs, so the last group is
                ' written here. An empty list leaves only the header.
                If currentGLHasData Then
                    If crossRefDictionary.ContainsKey(glNumber.ToLower) Then
                        glNumber = crossRefDictionary(glNumber.ToLower)
                    End If

                    If creditAmount < 0 Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0
                    ElseIf debitAmount < 0 Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0
                    End If

                    If creditAmount <> 0 OrElse debitAmount <> 0 Then
                        sbEntries.AppendFormat("{0},{1},{2},{3},{4}{5}", currentRegionCode, currentSchoolCode, glNumber, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If
                End If

                ' For example, folder "out" and file name "pay.csv" give "out\GLpay.csv".
                entry = String.Format("{0}\GL{1}", _folderName, _filename)

                FileHelper.SaveDataToFile(sbEntries.ToString, entry)
                ' The save result is not checked, so the GL flag is set even if the save returns
                ' False.
                _glFileKey += 1
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one CSV row per deposit summary item, with no grouping, mapping GL numbers
        ''' through the same cross-reference section.
        ''' </summary>
        Private Sub ProcessDepositReports()

            Dim depositReportSummaryInfoList As List(Of GLDepositReportSummaryInfo)
            Dim sbDepositEntries As StringBuilder
            Dim entry As String
            Dim crossRefDictionary As Dictionary(Of String, String)
            Dim glNumber As String

            Try
                depositReportSummaryInfoList = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                sbDepositEntries = New StringBuilder(100000)

                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso (_iniDictionary("[GLAcctCrossRef]").Count > 0) Then
                    crossRefDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    crossRefDictionary = New Dictionary(Of String, String)
                End If

                sbDepositEntries.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code",
                       "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch",
                                              Environment.NewLine)

                Dim extractedRecordCount As Integer
                For Each Item As GLDepositReportSummaryInfo In depositReportSummaryInfoList
                    extractedRecordCount += 1

                    ' The count is checked after it is incremented, so demo mode writes three rows
                    ' before stopping.
                    If EtlSharedClass.IsDemo AndAlso extractedRecordCount >= 4 Then
                        Exit For
                    End If

                    ' As in the GL file, lookup is by the lowercased account number; unmatched
                    ' numbers are written as received.
                    If crossRefDictionary.ContainsKey(Item.GlAccountNumber.ToLower) Then
                        glNumber = crossRefDictionary(Item.GlAccountNumber.ToLower())
                    Else
                        glNumber = Item.GlAccountNumber
                    End If

                    ' The post date is written as a two-digit day, an abbreviated month name and a
                    ' four-digit year; the amount and batch flag use default string conversion.
                    sbDepositEntries.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", Item.RegionCode, Item.SchoolCode,
                       glNumber, Item.PostDate.ToString("dd MMM yyyy"), Item.SchoolDepositNumber,
                                                  Item.Amount, Item.IsTEBatch, Environment.NewLine)
                Next

                ' Same folder and file name as the GL file, with a "DR" prefix.
                entry = String.Format("{0}\DR{1}", _folderName, _filename)

                FileHelper.SaveDataToFile(sbDepositEntries.ToString, entry)
                ' Adding 2 keeps this flag separate from the GL file's 1, so the sum tells which
                ' files were written.
                _glFileKey += 2
            Catch ex As Exception
                Throw
            End Try
        End Sub

    End Class
End Namespace
