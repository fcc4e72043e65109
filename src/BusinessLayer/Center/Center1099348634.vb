' Builds one region's payroll or general ledger extract for a date range. The constructor stores
' the output location, usage, INI settings, dates and region, and loads school and region lookups.
' ProcessExtract is the only public entry point and picks a path by usage. The payroll path loads
' time-card summaries, validates employee keys (and a verify file when one is configured), and
' writes either an error report or a sorted CSV. The general ledger path totals journal amounts
' per run of the same account into output records, writes them to an Excel workbook and a .csv,
' then advances the ledger posting limit; text output collects in _outputDataSB, which
' ProcessExtract creates before either path runs.
Imports Microsoft.Office.Interop
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
Friend NotInheritable Class Center1099348634
#Region "File Scoped Properties"
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' Folder and filename joined with a backslash. Payroll output and the payroll error report go
    ''' to this exact path, and the ledger CSV goes to this path with ".csv" appended.
    ''' </summary>
    Private ReadOnly _extractFilePath As String = ""
    Private ReadOnly _targetUsage As UsageContent
    Private ReadOnly _regionId As Integer
    Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
    Private ReadOnly _startDate As Date = #1/1/1900#
    Private _endDate As Date = #1/1/1900#

    'Center Specific
    Private _outputDataSB As System.Text.StringBuilder
    ''' <summary>
    ''' Keyed by section name including its brackets, such as "[GLAcctCrossRef]", and then by key.
    ''' The caller's dictionary object is stored, not copied, and helpers read it directly.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Created fresh by ProcessExtract on the payroll path only. Validators add entries to it, and
    ''' its contents are written out when any validator reports an error.
    ''' </summary>
    Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
    ''' <summary>
    ''' Keyed by school id. It supplies the region of the first time card's primary school and is
    ''' passed to every payroll validator.
    ''' </summary>
    Private _schoolsDict As Dictionary(Of Integer, School)
    ''' <summary>
    ''' Rebuilt by ProcessGeneralLedger and then read by LoadAndSaveGlToExcel, so the Excel step
    ''' must run after it.
    ''' </summary>
    Private _glOutputList As List(Of BraviviaGlOutputClass)
#End Region

    ''' <summary>
    ''' Loads every school and every region up front so both paths can look them up later. If the
    ''' optional arguments are omitted, both dates default to 1/1/1900 and the region id defaults to
    ''' 0.
    ''' </summary>
    Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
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
            ' Recreated on each call so a second run does not append to the first run's text.
            ' Initial capacity is one million characters. A usage other than Payroll or
            ' General_Ledger only creates this buffer.
            _outputDataSB = New System.Text.StringBuilder(1000000)
            If _targetUsage = UsageContent.Payroll Then
                _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                ProcessPayroll()
            ElseIf _targetUsage = UsageContent.General_Ledger Then
                ProcessGeneralLedger()
                ' Must follow ProcessGeneralLedger because it reads the _glOutputList that call
                ' builds.
                LoadAndSaveGlToExcel()
                ' The success message appears only when the save helper returns True.
                If FileHelper.SaveDataToFile(_outputDataSB.ToString(), _extractFilePath & ".csv") Then
                    MessageBox.Show($"Results successfully a copy of your Excel data to {_extractFilePath & ".csv"}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' Runs whether or not the CSV save succeeded. The limit is set to the day after
                ' the end date, so an end date of 3/31 stores 4/1.
                EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Gates run in order: empty time cards, extra-hours validation, missing employee key, then the
    ''' key and verify-file checks. An early Exit Sub writes no output file; only the combined
    ''' validation failure writes the error report.
    ''' </summary>
    Private Sub ProcessPayroll()
        Try
            Dim timeCardSummary = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)
            ' Skip-flagged cards are removed before the count check, so a range whose cards are
            ' all skipped reports that no time cards exist.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then
                Exit Sub
            End If
            ' The section name is "[PayrollRegion" plus the payroll region code plus "]".
            Dim employeeKey = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
            ' A value made only of spaces counts as missing.
            If employeeKey.Trim.Length = 0 Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            Dim paycodesDict = Collections.Paycodes.LoadPayCodeDictionary()
            ' Starts False. A failing validator sets it but does not stop processing, so every
            ' detected error ends up in one report.
            Dim doNotGoFurther As Boolean
            'Get Person SSN UDF information
            Dim personIdToSsnKeyDict As Dictionary(Of Integer, SSN_Key)
            ' Only when the key is ZalnevelSSN is the verify file skipped and only SSN errors
            ' checked. Every other key is checked for key errors, and also against the verify file
            ' when one is configured.
            If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                ' The comparison ignores case, as do the two comparisons around it.
                If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                    personIdToSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                Else
                    personIdToSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                End If
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personIdToSsnKeyDict, _schoolsDict, _payrollErrorDict, 1000) Then
                    doNotGoFurther = True
                End If
                ' An empty or blank path skips all verify-file checks, leaving only the key-error
                ' check for this branch.
                Dim verifyFilePath = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                If verifyFilePath.Trim.Length > 0 Then
                    ' A missing file aborts at once without writing the error report, even if key
                    ' errors were already recorded.
                    If Not IO.File.Exists(verifyFilePath) Then
                        MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdToSsnKeyDict, _schoolsDict, _payrollErrorDict) Then
                        doNotGoFurther = True
                    End If
                    ' Filled from the verify file by the loader below, then passed to
                    ' ValidateUdfFileData for cross-checking.
                    Dim importSsnKeyDictionary As New Dictionary(Of String, String)
                    If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDictionary, verifyFilePath, _payrollErrorDict, employeeKey) Then
                        doNotGoFurther = True
                    End If
                    If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, importSsnKeyDictionary, personIdToSsnKeyDict, _schoolsDict, _payrollErrorDict, "-") Then
                        doNotGoFurther = True
                    End If
                End If
            Else
                ' Reached only when the key equals "ZalnevelSSN" ignoring case.
                personIdToSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdToSsnKeyDict, _schoolsDict, _payrollErrorDict) Then
                    doNotGoFurther = True
                End If
            End If

            ' The error report is written to _extractFilePath itself, the same path a successful
            ' run writes its payroll output to.
            If doNotGoFurther Then
                Dim message = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, message)
                Exit Sub
            End If

            ' Every branch above assigns personIdToSsnKeyDict before this point.
            BuildPayrollOutputFile(timeCardSummary, paycodesDict, personIdToSsnKeyDict, employeeKey)
            If FileHelper.SaveDataToFile(_outputDataSB.ToString(), _extractFilePath) Then
                MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads the verify file line by line. Each run of whitespace becomes one space, then the line
    ''' is trimmed and split; the first token is the SSN and the second is the key value, and any
    ''' extra tokens are ignored. For example, "A   B  C" gives SSN "A" and key value "B". Returns
    ''' True if any SSN or key value repeats.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
        Dim hasError As Boolean
        Dim regexPattern = New Text.RegularExpressions.Regex("\s+")
        Dim employeeKeyDataList = New List(Of String)()
        Using sr As New IO.StreamReader(filePath)
            Try
                ' Peek returns -1 at the end of the stream.
                While sr.Peek <> -1
                    ' A blank line becomes a single empty token, so the length check below skips
                    ' it.
                    Dim line() = Split(regexPattern.Replace(sr.ReadLine(), " ").Trim, " ")
                    If line.Length > 1 Then
                        Dim ssn = line(0)
                        Dim employeekeydata = line(1)

                        ' For a duplicate SSN the first mapping is kept and each later one is
                        ' recorded as an error.
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            hasError = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeekeydata, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            importSsnKeyDictionary.Add(ssn, employeekeydata)
                        End If
                        ' The key-value check is independent of the SSN check, so one line can
                        ' record both errors. List.Contains scans linearly for each line.
                        If employeeKeyDataList.Contains(employeekeydata.Trim) Then
                            hasError = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeekeydata, $"{employeeKey} {employeekeydata} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            employeeKeyDataList.Add(employeekeydata.Trim)
                        End If
                    End If
                End While
            Catch ex As Exception
                Throw
            Finally
                sr.Close()
            End Try
        End Using

        Return hasError
    End Function

    ''' <summary>
    ''' Writes the header and then the data lines built by the shared helper. The Hours3 and hours4
    ''' settings each add that many code/amount column pairs: Hours3 = 2 and hours4 = 1 give 6 + 4 +
    ''' 2 = 12 header columns. An empty setting counts as 0, a non-numeric one throws
    ''' ArgumentException, and a value below 1 adds no columns.
    ''' </summary>
    Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), employeeKey As String)
        If timeCardSummary.Count = 0 Then Exit Sub

        Dim header As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"
        Dim hoursFieldsCount = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
        If hoursFieldsCount.Length > 0 AndAlso Not IsNumeric(hoursFieldsCount) Then
            Throw New ArgumentException($"Under [ADPFormat], Hours3 must have a numeric value of 0-99")
        End If
        Dim hoursFieldsCount3 As Integer
        If hoursFieldsCount.Length = 0 Then
            hoursFieldsCount3 = 0
        Else
            hoursFieldsCount3 = Integer.Parse(hoursFieldsCount)
        End If
        hoursFieldsCount = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
        If hoursFieldsCount.Length > 0 AndAlso Not IsNumeric(hoursFieldsCount) Then
            Throw New ArgumentException($"Under [ADPFormat], hours4 must have a numeric value of 0-99")
        End If
        Dim hoursFieldsCount4 As Integer
        If hoursFieldsCount.Length = 0 Then
            hoursFieldsCount4 = 0
        Else
            hoursFieldsCount4 = Integer.Parse(hoursFieldsCount)
        End If
        For fieldCount = 1 To hoursFieldsCount3
            header &= $",Hours 3 Code,Hours 3 Amount"
        Next
        For fieldCount = 1 To hoursFieldsCount4
            header &= $",Hours 4 Code,Hours 4 Amount"
        Next
        ' Taken from the first time card only. The dictionary indexers throw KeyNotFoundException
        ' if its school id or that school's region id has no entry.
        Dim regionCode = _regionDict(_schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode

        _outputDataSB.AppendFormat("{0}{1}", header, Environment.NewLine)

        Dim datalines As New List(Of String)
        Dim datalineDict As New Dictionary(Of String, String)
        ' The helper fills datalines with sort keys and datalineDict with the formatted line for
        ' each key.
        EtlSharedPayrollClass.BuildAdpGeneralOutput(timeCardSummary, _iniDictionary, regionCode, personSsnudfDict, paycodesDict, datalines, datalineDict, employeeKey, _schoolsDict, "")
        ' The default string comparer sets the output order. A key with no entry in datalineDict
        ' produces no output.
        datalines.Sort()
        For Each dataline In datalines
            If datalineDict.ContainsKey(dataline) Then
                _outputDataSB.Append(datalineDict(dataline))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Aggregates consecutive journal entries that share an account number, compared ignoring case.
    ''' An account that reappears after a different one produces a separate record. Each run keeps
    ''' debit and credit totals, moves a negative side to the other side, remaps the account through
    ''' the cross-reference, and emits a record unless both totals are zero.
    ''' </summary>
    Private Sub ProcessGeneralLedger()
        Try
            _glOutputList = New List(Of BraviviaGlOutputClass)
            Dim glEntryInfo As List(Of GLJournalSummaryInfo) = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
            Dim glCrossReference As Dictionary(Of String, String)
            ' Lookups below use the lowercased account number as the key.
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                glCrossReference = _iniDictionary("[GLAcctCrossRef]")
            Else
                glCrossReference = New Dictionary(Of String, String)
            End If
            ' The same reference number goes on every record.
            Dim refnumber = INI_SharedFileHander.RetrieveBaseValue("[ReferenceNumber]", "refnumber", _iniDictionary)
            Dim debitAmount As Decimal
            Dim creditAmount As Decimal
            Dim currentAcct As String = String.Empty
            Dim currentDescription = String.Empty
            Dim hasData As Boolean
            For Each entry In glEntryInfo
                ' The empty starting account prevents a flush before the first entry. A flush
                ' happens when the next entry's account differs from the current run.
                If Not String.IsNullOrEmpty(currentAcct) AndAlso String.Compare(entry.GlAccountNumber, currentAcct, True) <> 0 Then
                    If glCrossReference.ContainsKey(currentAcct.ToLower) Then
                        currentAcct = glCrossReference(currentAcct.ToLower)
                    End If
                    'Going To New Account Number write record
                    If creditAmount < 0 Then
                        'Credit Amount shoud not be negative flip sign and add to Debit Amount
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0D
                    ElseIf debitAmount < 0 Then
                        'debit amount shoud not be negative flip sign and add to credit Amount
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0D
                    End If
                    ' Debits and credits are not netted against each other. A run with debit 30
                    ' and credit 30 emits "30.00" and "30.00", while a run with debit 50 and
                    ' credit -20 becomes debit 70, credit 0.
                    If creditAmount <> 0 OrElse debitAmount <> 0 Then
                        ' "#0.00" always gives two decimals and at least one integer digit, so
                        ' 1234.5 becomes "1234.50" and 0.5 becomes "0.50". The invariant culture
                        ' keeps "/" as the date separator.
                        _glOutputList.Add(New BraviviaGlOutputClass(refnumber, "AR", "AR-Zalnevel Import " & _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), currentAcct, currentDescription, debitAmount.ToString("#0.00"), creditAmount.ToString("#0.00")))
                    End If

                    ' Reset after every flush, whether or not a record was written.
                    debitAmount = 0D
                    creditAmount = 0D
                End If
                ' Overwritten on each entry, so a record carries the description of the last entry
                ' in its run.
                currentDescription = entry.GlDescription
                currentAcct = entry.GlAccountNumber
                ' Only a GlaccountType of -1 counts as debit; every other type value adds to the
                ' credit total.
                If entry.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                    debitAmount += entry.Amount
                Else
                    creditAmount += entry.Amount
                End If
                hasData = True
            Next
            ' Flushes the final run, which the loop never reaches because no later account follows
            ' it. With no entries nothing is added, and the CSV and workbook get no rows.
            If hasData Then
                ' Same steps as the flush inside the loop; a change to one must be made to both.
                If glCrossReference.ContainsKey(currentAcct.ToLower) Then
                    currentAcct = glCrossReference(currentAcct.ToLower)
                End If
                'Going To New Account Number write record
                If creditAmount < 0 Then
                    'Credit Amount shoud not be negative flip sign and add to Debit Amount
                    debitAmount += Math.Abs(creditAmount)
                    creditAmount = 0D
                ElseIf debitAmount < 0 Then
                    'debit amount shoud not be negative flip sign and add to credit Amount
                    creditAmount += Math.Abs(debitAmount)
                    debitAmount = 0D
                End If
                If creditAmount <> 0 OrElse debitAmount <> 0 Then
                    _glOutputList.Add(New BraviviaGlOutputClass(refnumber, "AR", "AR-Zalnevel Import " & _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), currentAcct, currentDescription, debitAmount.ToString("#0.00"), creditAmount.ToString("#0.00")))
                End If
            End If

            For Each glOutputRecord In _glOutputList
                ' Nine comma-separated fields per record, with an empty seventh column and no
                ' header row. Index 9 is the separator and index 10 is the line break.
                _outputDataSB.AppendFormat("{0}{9}{1}{9}{2}{9}{3}{9}{4}{9}{5}{9}{6}{9}{7}{9}{8}{10}", FileHelper.CsvField(glOutputRecord.RefNumber), FileHelper.CsvField(glOutputRecord.Source), FileHelper.CsvField(glOutputRecord.Description), FileHelper.CsvField(glOutputRecord.PostDate), FileHelper.CsvField(glOutputRecord.AccountNumber), FileHelper.CsvField(glOutputRecord.AccountName), "", FileHelper.CsvField(glOutputRecord.DebitAmount), FileHelper.CsvField(glOutputRecord.CreditAmount), ",", Environment.NewLine)
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes the ledger records to "Sheet1" of the workbook at the base path without the .csv
    ''' extension. The sheet is created if absent and cleared if present. Cells are set to text
    ''' format before values are written, so strings like "0.50" and "01/31/…" are stored as text.
    ''' The Finally step releases the COM objects on both success and failure.
    ''' </summary>
    Private Sub LoadAndSaveGlToExcel()
        Dim excelApp As Excel.Application = Nothing
        Dim excelWorkBook As Excel.Workbook = Nothing
        Dim excelWorkSheet As Excel.Worksheet = Nothing
        Try
            'START 1st Look
            Dim workFilename = $"{_folderName}\{_filename}"
            ' The helper assigns the application and workbook through its ByRef parameters.
            EtlSharedClass.SetupGenericExcelWorkbook(excelApp, excelWorkBook, workFilename)
            If EtlSharedOpsClass.DoesSheetExist("Sheet1", excelWorkBook) Then
                excelWorkSheet = excelWorkBook.Worksheets("Sheet1")
            Else
                excelWorkSheet = excelWorkBook.Worksheets.Add()
                excelWorkSheet.Name = "Sheet1"
            End If
            excelWorkSheet.Activate()
            excelWorkSheet.Cells.Clear()

            ' One extra row and ten columns are formatted, one COM call per cell, so time grows
            ' with the record count.
            For row = 1 To _glOutputList.Count + 1
                For column = 1 To 10
                    excelWorkSheet.Range(excelWorkSheet.Cells(row, column), excelWorkSheet.Cells(row, column)).NumberFormat = "@"
                Next
            Next
            ' Records start in row 1; the sheet has no header row.
            Dim rowCount = 1
            For Each glOutputRecord In _glOutputList
                excelWorkSheet.Cells(rowCount, 1) = glOutputRecord.RefNumber
                excelWorkSheet.Cells(rowCount, 2) = glOutputRecord.Source
                excelWorkSheet.Cells(rowCount, 3) = glOutputRecord.Description
                excelWorkSheet.Cells(rowCount, 4) = glOutputRecord.PostDate
                excelWorkSheet.Cells(rowCount, 5) = glOutputRecord.AccountNumber
                excelWorkSheet.Cells(rowCount, 6) = glOutputRecord.AccountName
                ' Column 7 is left empty to match the CSV layout.
                excelWorkSheet.Cells(rowCount, 7) = ""
                excelWorkSheet.Cells(rowCount, 8) = glOutputRecord.DebitAmount
                excelWorkSheet.Cells(rowCount, 9) = glOutputRecord.CreditAmount
                rowCount += 1
            Next
            excelWorkSheet.Columns.AutoFit()
            ' Called with no arguments, so no password is set.
            excelWorkBook.Protect()
            ' Saves over the same path in the xlsx format with exclusive access.
            excelWorkBook.SaveAs(workFilename, Excel.XlFileFormat.xlOpenXMLWorkbook, AccessMode:=Excel.XlSaveAsAccessMode.xlExclusive)
            MessageBox.Show($"Results successfully saved to {workFilename}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            Throw
        Finally
            EtlSharedClass.CleanupExcelComObjectAfterError(excelApp, excelWorkBook, excelWorkSheet)
        End Try
    End Sub

    ''' <summary>
    ''' Holds one ledger output row. Every value is a preformatted string: dates use MM/dd/yyyy and
    ''' amounts use "#0.00". The parameterless constructor leaves all properties Nothing.
    ''' </summary>
    Public Class BraviviaGlOutputClass
        Public Property RefNumber As String
        Public Property Source As String
        Public Property Description As String
        Public Property PostDate As String
        Public Property AccountNumber As String
        Public Property AccountName As String
        Public Property DebitAmount As String
        Public Property CreditAmount As String

        Public Sub New(refNumber As String, source As String, description As String, postDate As String, accountNumber As String, accountName As String, debitAmount As String, creditAmount As String)
            Me.RefNumber = refNumber
            Me.Source = source
            Me.Description = description
            Me.PostDate = postDate
            Me.AccountNumber = accountNumber
            Me.AccountName = accountName
            Me.DebitAmount = debitAmount
            Me.CreditAmount = creditAmount
        End Sub
        Public Sub New()
            MyBase.New
        End Sub
    End Class


End Class
End Namespace
