' Builds CSV extract files for one region and date range: either a payroll hours file, or a
' general ledger file plus a deposit report file. The constructor stores the folder, file name,
' usage, dates, region and the shared configuration dictionary, and ProcessExtract then runs the
' payroll path or the ledger and deposit steps in that order. The payroll path loads time-card
' summaries and lookup dictionaries and validates configuration and employee keys. It then either
' writes all collected errors to the extract path, or fills _outputDataSB and saves it. The ledger
' steps share _glFileKey, each adding its own flag, so the closing message can tell which files
' were written.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Public Class Center2103293561
        ''' <summary>
        ''' Chooses the path in ProcessExtract; only Payroll and General_Ledger are accepted there.
        ''' </summary>
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' The payroll extract and its error file both use this folder-plus-name path, while the
        ''' ledger steps put GL or DR in front of the file name instead.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' 1/1/1900 stands for no date passed; both dates go unchanged to the data loaders.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private ReadOnly _endDate As Date = #1/1/1900#
        Private ReadOnly _regionId As Integer

        ''' <summary>
        ''' Bit flags for a ledger run: ProcessGeneralLedger adds 1 and ProcessDepositReports adds
        ''' 2, so 3 means both files were saved. Reset to 0 before each ledger run.
        ''' </summary>
        Private _glFileKey As Integer
        ''' <summary>
        ''' Built fresh for each payroll run and written to disk only after every check has passed.
        ''' </summary>
        Private _outputDataSB As StringBuilder

        ''' <summary>
        ''' Configuration sections keyed by bracketed section name, each holding key/value pairs.
        ''' The constructor replaces this empty instance with the caller's dictionary, so both share
        ''' one object.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Filled in ProcessPayroll; BuildPayrollOutputFile reads them as well, so it must run
        ''' after that load.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)
        Private _regionDict As Dictionary(Of Integer, RegionBriefInfo)

        ''' <summary>
        ''' Leaves every setting at its field default and the configuration empty.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Trim runs on folder and filename, so Nothing for either raises NullReferenceException
        ''' before the path fields are set. Example: folder " out " and filename "run.csv" give
        ''' extract path "out\run.csv".
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Try
                _targetUsage = targetUsage
                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = $"{_folderName}\{_filename}"
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary

            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Payroll exceptions, including ArgumentException from BuildPayrollOutputFile, go straight
        ''' to the caller. On the ledger path an ArgumentException is shown in a message box and the
        ''' method returns, while any other exception is rethrown.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                If _targetUsage = UsageContent.Payroll Then
                    ProcessPayroll()

                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ' The ledger step runs before the deposit step; an exception in the ledger
                    ' step skips both the deposit step and the summary message.
                    _glFileKey = 0
                    Try
                        ProcessGeneralLedger()
                        ProcessDepositReports()
                        ' Each step adds its flag whenever it returns without an exception, even
                        ' for empty lists, so a run reaching this point normally has key 3.
                        Dim msg As String = "No files have been created"
                        If _glFileKey = 1 Then
                            msg = "A General Ledger file has been created."
                        ElseIf _glFileKey = 2 Then
                            msg = "A Deposit Report  file has been created."
                        ElseIf _glFileKey = 3 Then
                            msg = "Both General Ledger and Deposit Report files have been created."
                        End If
                        MessageBox.Show(msg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Catch argx As ArgumentException
                        MessageBox.Show(argx.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub

                    Catch exGl As Exception
                        Throw
                    End Try

                Else
                    ' Not caught by the inner handler, so it reaches the caller through the outer
                    ' rethrow.
                    Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Stops at the first configuration problem with a message box. Data-validation problems
        ''' are instead gathered into payrollErrDict through hasErrors, so they all land in one
        ''' error file.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                _outputDataSB = New StringBuilder(1000000)
                Dim payrollErrDict As Dictionary(Of PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
                _regionDict = Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()

                Dim errorFileSavePath As String = $"{_folderName}\{_filename}"

                ' Entries flagged to be skipped in the configuration are removed before the empty
                ' check, so a range holding only skipped cards counts as empty.
                Dim summaryInfo As BindingList(Of TCSummaryHoursByPayCodeItem) = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(summaryInfo, _iniDictionary)
                If summaryInfo.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                Dim hourFieldsOk As Boolean = EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary)
                If hourFieldsOk = False Then
                    Exit Sub
                End If

                ' Region code comes from the primary school of the first summary entry, so all
                ' entries are treated as one region. A school or region id absent from the
                ' dictionaries raises KeyNotFoundException.
                Dim regionCode As String = _regionDict(_schoolsDict(summaryInfo(0).PrimarySchoolID).RegionId).RegionCode
                ' Looked up by the lower-cased region code, e.g. region code "NE" reads key "ne"
                ' in the company code section; an empty value aborts the run.
                Dim adpCompanyCodeString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, _iniDictionary).Trim

                If adpCompanyCodeString.Trim.Length = 0 Then
                    MessageBox.Show($"The Company Code for this region is not in the [ADPCompanyCode] section of the configuration file.{Environment.NewLine}{Environment.NewLine}Please add the ADP Company Code for this region to the Configuration file.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub

                End If

                ' Section name comes from the shared payroll region code, e.g. code 3 reads
                ' [PayrollRegion3]; the same section also holds verifyfilepath.
                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"The Configuration file for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                Dim payCodesDict As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
                Dim hasErrors As Boolean = False

                ' The key decides both how personSsnudfDict is built and which checks run. The
                ' comparison ignores case, so "zalnevelssn" also matches. With this key only SSN
                ' errors are checked and no verify file is read.
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) = 0 Then

                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, summaryInfo)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, payrollErrDict) Then
                        hasErrors = True
                    End If

                Else

                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        'load key dictionary from summary Info listing
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(summaryInfo)
                    Else
                        'load key dictionary from the employee key setting
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, summaryInfo)
                    End If

                    ' Every other key runs the key check; the final 10 is passed through
                    ' unchanged.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnudfDict, _schoolsDict, payrollErrDict, 10) Then
                        hasErrors = True
                    End If

                    'load the verify file
                    Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim

                    ' The verify file is optional: with no path configured, the SSN check,
                    ' verify-file load and data validation are all skipped. A configured path that
                    ' doesn't exist aborts without writing an error file.
                    If verifyFilePath.Trim.Length > 0 Then
                        If File.Exists(verifyFilePath) = False Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If

                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, payrollErrDict) Then
                            hasErrors = True
                        End If

                        Dim payrollImportDictionary As New Dictionary(Of String, String)
                        If EtlSharedPayrollClass.LoadKeyPayrollImportFromCommaBasedVerifyFile(payrollImportDictionary, verifyFilePath, payrollErrDict, employeeKey) Then
                            hasErrors = True
                        End If

                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, summaryInfo, payrollImportDictionary, personSsnudfDict, _schoolsDict, payrollErrDict, "-") Then
                            hasErrors = True
                        End If

                    End If
                End If

                ' Errors are written to errorFileSavePath, the same path the extract would use,
                ' and no extract is built in this run.
                If hasErrors Then
                    Dim msg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {errorFileSavePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(payrollErrDict, errorFileSavePath, msg)
                    Exit Sub
                End If

                BuildPayrollOutputFile(summaryInfo, payCodesDict, personSsnudfDict, employeeKey)

                ' The success message appears only when the save helper reports true.
                If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one header row whose width depends on the hours3 and hours4 settings, then
        ''' appends person rows in sorted key order. Needs _regionDict, _schoolsDict and
        ''' _outputDataSB from ProcessPayroll.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), employeeKey As String)

            If timeCardSummary.Count = 0 Then Exit Sub

            Dim strHeader As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"

            Dim str3Count As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
            ' A non-numeric value throws ArgumentException; an empty value means no extra column
            ' pairs.
            If str3Count.Length > 0 AndAlso Not IsNumeric(str3Count) Then Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            Dim hours3Count As Integer = If(str3Count.Length = 0, 0, Integer.Parse(str3Count))
            Dim str4Count As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
            If str4Count.Length > 0 AndAlso Not IsNumeric(str4Count) Then Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            Dim hours4Count As Integer = If(str4Count.Length = 0, 0, Integer.Parse(str4Count))

            ' Example: hours3 = 2 and hours4 = 1 add two Hours 3 pairs and then one Hours 4 pair
            ' to the six base columns, twelve columns in all. A zero or negative count adds none.
            For idx As Integer = 1 To hours3Count
                strHeader &= ",Hours 3 Code,Hours 3 Amount"
            Next

            For idx As Integer = 1 To hours4Count
                strHeader &= ",Hours 4 Code,Hours 4 Amount"
            Next

            Dim regionCode As String = _regionDict(_schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode
            _outputDataSB.AppendFormat("{0}{1}", strHeader, Environment.NewLine)

            Dim personKeyValueList As New List(Of String)
            Dim personKeyValueDict As New Dictionary(Of String, String)
            ' After this call, the list supplies the row keys and the dictionary supplies the row
            ' text for each key.
            EtlSharedPayrollClass.BuildAdpGeneralOutput(timeCardSummary, _iniDictionary, regionCode, personSsnudfDict, paycodesDict, personKeyValueList, personKeyValueDict, employeeKey, _schoolsDict, "")

            ' Rows come out in sorted key order whatever the summary order was. Keys with no
            ' dictionary entry are skipped, and the text is appended as it is, with no separator
            ' added here.
            personKeyValueList.Sort()
            For Each key As String In personKeyValueList
                If personKeyValueDict.ContainsKey(key) Then
                    _outputDataSB.Append(personKeyValueDict(key))
                End If
            Next

        End Sub


        ''' <summary>
        ''' Sums journal amounts over each run of consecutive rows sharing GL account, school and
        ''' region. Writes one CSV row per group with a nonzero total, to a file whose name gets a
        ''' GL prefix.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                Dim journalSummaryList As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim sb As New System.Text.StringBuilder(100000)

                Dim glNumber As String = ""
                Dim glNumberXRef As Dictionary(Of String, String)
                ' Uses [GLAcctCrossRef] to rename accounts when that section exists and is not
                ' empty; otherwise an empty map leaves every account number unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glNumberXRef = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glNumberXRef = New Dictionary(Of String, String)
                End If

                Dim amtDebit As Decimal = 0D
                Dim amtCredit As Decimal = 0D
                Dim regionCode As String = String.Empty
                Dim schoolCode As String = String.Empty
                Dim prevGL As String = String.Empty
                ' Set on the first row so the last group, which no break closes, is written after
                ' the loop. It stays false for an empty list, leaving a header-only file.
                Dim sFoundDataForGlFlag As Boolean = False
                'Create Extract File records 
                Dim recordCount As Integer = 0

                sb.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)

                For Each jeSummaryInfo As GLJournalSummaryInfo In journalSummaryList

                    ' Control break on GL account number, compared case-insensitively, and on school
                    ' and region codes. Rows for one account must come together in the list, or that
                    ' account gets more than one output row. The first row never triggers a break
                    ' because prevGL is still empty.
                    If Not String.IsNullOrEmpty(prevGL) AndAlso (String.Compare(jeSummaryInfo.GlAccountNumber, prevGL, True) <> 0 OrElse jeSummaryInfo.SchoolCode <> schoolCode OrElse jeSummaryInfo.RegionCode <> regionCode) Then
                        ' Counts closed groups, including ones later skipped for zero totals.
                        recordCount += 1   'testing record count
                        ' The lookup uses the lower-cased account number of the group just closed,
                        ' e.g. account "4000-AB" matches key "4000-ab".
                        If glNumberXRef.ContainsKey(glNumber.ToLower) Then
                            glNumber = glNumberXRef(glNumber.ToLower())
                        End If

                        'Corp expects totals to be 16 digits (without the decimal point), prior to ADO 15 due to the field definition.  We can output a 16 digit number, without a decimal point, and Corp will divide the value by 100.
                        'Write record
                        If amtCredit < 0D Then	 'credit should never be lower than zero, if it is, then it was an adjustment against the credit side of the GL Account
                            ' Example: debit 100 and credit -30 become debit 130 and credit 0,
                            ' while debit -20 and credit 50 become credit 70 and debit 0. Credit
                            ' is checked first.
                            amtDebit += Math.Abs(amtCredit)	'show the offset as a negative debit
                            amtCredit = 0D
                        ElseIf amtDebit < 0D Then	'debit should never be lower than zero, if it is, then its an adjustment against the Debit of the GL Account used for a credit
                            amtCredit += Math.Abs(amtDebit)	'show the offset as a negative debit
                            amtDebit = 0D
                        End If

                        ' In demo mode the loop stops at the fifth break, before that group is
                        ' written. The after-loop block then writes it, so at most five data rows
                        ' appear.
                        If EtlSharedClass.IsDemo AndAlso recordCount >= 5 Then
                            Exit For
                        End If


                        ' A group netting to zero on both sides produces no row. Amounts print
                        ' with at least sixteen integer digits and two decimals, so 1234.5 prints
                        ' as 0000000000001234.50.
                        If amtCredit <> 0 OrElse amtDebit <> 0 Then
                            '2020-09-25 Revised amtDebit & amtCredit to show as two positions past the decimal point
                            sb.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, schoolCode, glNumber, amtDebit.ToString("#0000000000000000.00"), amtCredit.ToString("#0000000000000000.00"), Environment.NewLine)
                        End If

                        ' Reset here so the current row starts a new group.
                        amtDebit = 0D
                        amtCredit = 0D
                    End If

                    ' load current record info
                    glNumber = jeSummaryInfo.GlAccountNumber
                    prevGL = jeSummaryInfo.GlAccountNumber
                    ' Region and school codes are those of each group.
                    regionCode = jeSummaryInfo.RegionCode
                    schoolCode = jeSummaryInfo.SchoolCode

                    ' Every non-debit account type adds to the credit total.
                    If jeSummaryInfo.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        amtDebit += jeSummaryInfo.Amount
                    Else
                        amtCredit += jeSummaryInfo.Amount
                    End If

                    sFoundDataForGlFlag = True
                Next

                ' Applies the same adjustment and format as inside the loop to the final group.
                If sFoundDataForGlFlag Then
                    If glNumberXRef.ContainsKey(glNumber.ToLower) Then
                        glNumber = glNumberXRef(glNumber.ToLower())
                    End If

                    'Corp expects totals to be 16 digits (without the decimal point), prior to ADO 15 due to the field definition.  We can output a 16 digit number, without a decimal point, and Corp will divide the value by 100.
                    'Write record
                    If amtCredit < 0D Then	 'credit should never be lower than zero, if it is, then it was an adjustment against the credit side of the GL Account
                        amtDebit += Math.Abs(amtCredit)	'show the offset as a negative debit
                        amtCredit = 0D
                    ElseIf amtDebit < 0D Then	'debit should never be lower than zero, if it is, then its an adjustment against the Debit of the GL Account used for a credit
                        amtCredit += Math.Abs(amtDebit)	'show the offset as a negative debit
                        amtDebit = 0D
                    End If

                    If amtCredit <> 0 OrElse amtDebit <> 0 Then
                        sb.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, schoolCode, glNumber, amtDebit.ToString("#0000000000000000.00"), amtCredit.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If
                End If

                ' Example: folder "out" and file "jan.csv" give "out\GLjan.csv".
                Dim extractFilePath As String = $"{_folderName}\GL{_filename}"

                FileHelper.SaveDataToFile(sb.ToString, extractFilePath)

                ' Added once the save call returns, whatever the save helper reports.
                _glFileKey += 1

            Catch exception As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Writes one CSV row per deposit summary, with no grouping or totals, to a file with a DR
        ''' prefix. Runs after ProcessGeneralLedger and adds 2 to _glFileKey.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim reportSummaryList As List(Of GLDepositReportSummaryInfo) =
                        GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

                Dim glNumber As String
                Dim sb As New System.Text.StringBuilder(100000)

                Dim glNumberXRef As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glNumberXRef = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glNumberXRef = New Dictionary(Of String, String)
                End If

                sb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)
                For Each rpt As GLDepositReportSummaryInfo In reportSummaryList

                    ' Same lower-cased cross-reference lookup as the ledger file; unmapped
                    ' accounts pass through unchanged.
                    If glNumberXRef.ContainsKey(rpt.GlAccountNumber.ToLower) Then
                        glNumber = glNumberXRef(rpt.GlAccountNumber.ToLower())
                    Else
                        glNumber = rpt.GlAccountNumber
                    End If

                    ' Amount uses default Decimal formatting, unlike the padded ledger totals, and
                    ' IsTEBatch is written as its Boolean text.
                    sb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", rpt.RegionCode, rpt.SchoolCode, glNumber, rpt.PostDate.ToString("dd MMM yyyy"), rpt.SchoolDepositNumber, rpt.Amount, rpt.IsTEBatch, Environment.NewLine)
                Next

                'Save data
                Dim extractFilePath As String = $"{_folderName}\DR{_filename}"
                FileHelper.SaveDataToFile(sb.ToString, extractFilePath)
                ' Added even when the list is empty, because the header-only file is still saved.
                _glFileKey += 2

            Catch exception As Exception
                Throw
            End Try
        End Sub

    End Class
End Namespace
