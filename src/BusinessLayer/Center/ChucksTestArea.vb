' Turns region and date-range data into export output for one of three targets chosen at
' construction: a payroll punch file, a general-ledger CSV followed by a tab-separated deposit
' listing, or an operations Excel workbook that is filled in place. The constructor fixes the
' folder, file name, dates, region and the parsed INI sections, and ProcessExtract dispatches on
' the target. Payroll validates employee keys first and then writes either the punch data or an
' error report to the same extract path. The ledger and deposit sections share one StringBuilder
' that is saved once at the end. The operations path drives progress and enable state on the
' parent form.
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Namespace BusinessLayer.Center
    Public Class ChucksTestArea
        Private _workSheetName As String = ""
        Private _filename As String
        Private _folderName As String
        ''' <summary>
        ''' Full output path, built in the constructor as folder and file name joined by a
        ''' backslash; payroll, ledger and operations all read and write this one path.
        ''' </summary>
        Private _extractFilePath As String = ""
        Private _targetUsage As Support.UsageContent
        ''' <summary>
        ''' Buffer for the ledger run; ProcessExtract creates it before either section appends, so
        ''' the header and rows of both sections land in one file.
        ''' </summary>
        Private _outputDataSB As Text.StringBuilder
        Private _startDate As Date = #1/1/1900#
        Private _endDate As Date = #1/1/1900#
        Private _regionId As Integer
        ''' <summary>
        ''' Parsed INI content keyed by section name with its brackets, such as "[GLAcctCrossRef]",
        ''' each mapping keys to values; the constructor replaces the initial instance with the
        ''' caller's dictionary.
        ''' </summary>
        Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
        Private _parentForm As FrmGenericEtlOperations

        ''' <summary>
        ''' Set only after the operations workbook has been loaded and saved; every early exit in
        ''' ProcessOperations leaves it False.
        ''' </summary>
        Public ReadOnly Property OpsCompleted As Boolean
        ''' <summary>
        ''' Payroll error collector, keyed by error kind; ProcessExtract must create it before
        ''' ProcessPayroll runs, because every validator and RecordPayrollError call writes into it.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))
        ''' <summary>
        ''' Schools loaded once at construction and passed to the payroll validators.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, Data.School)

        Sub New()
        End Sub
        Sub New(ByVal folder As String,
                ByVal filename As String,
                ByVal targetUsage As Support.UsageContent,
                ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                Optional ByVal startDate As Date = #1/1/1900#,
                Optional ByVal endDate As Date = #1/1/1900#,
                Optional ByVal regionid As Integer = 0)
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
                _folderName = folder.Trim
                _filename = filename.Trim
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                ' Loaded eagerly, so the school lookup runs for every target, not just payroll.
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Catch ex As Exception
                Throw
            End Try

        End Sub
        Public Sub ProcessExtract()
            Try
                ' Sized up front at one million characters so large ledger exports grow the buffer
                ' less often.
                _outputDataSB = New Text.StringBuilder(1000000)
                If _targetUsage = Support.UsageContent.Payroll Then
                    ' Created fresh on each run so errors from an earlier call do not carry into
                    ' this report.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ProcessPayroll()
                ElseIf _targetUsage = Support.UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' The blank line separates the ledger CSV from the deposit listing that
                    ' follows in the same file.
                    _outputDataSB.Append(Environment.NewLine)
                    ProcessDepositReports()
                    If Support.FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                        MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath), "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' The posting limit is moved to one day past the end date, and this runs
                    ' whether or not the save reported success.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                ElseIf _targetUsage = Support.UsageContent.Operations Then
                    ProcessOperations()
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Loads time cards, resolves the employee key mode from the INI, validates keys, and then
        ''' writes either the error report or the punch file to _extractFilePath; each validator
        ''' returns True when it found problems, and those results are gathered into
        ''' badKeysDiscovered.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try

                Dim payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                Dim schoolsDictionary As Dictionary(Of Integer, Data.School) = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
                Dim outputFilePath As String = String.Format("{0}\{1}", _folderName, _filename)
                Dim timeCardRawDataItemsBL As BindingList(Of Data.TimeCardRawDataItem) = Data.Collections.TimeCardRawDataItems.LoadTCRawDataByRegionID(_regionId, "0", _startDate, _endDate, 0)
                ' Cards flagged for skipping in the INI are removed before the empty check, so a
                ' range holding only skipped cards counts as having none.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardRawDataItemsBL, _iniDictionary)
                If timeCardRawDataItemsBL.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                ' Reads "employeekey" from the region's payroll section; a blank value falls back
                ' to the SSN mode on the next line.
                Dim employeeKey As String = Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then employeeKey = "ZalnevelSSN"

                Dim personIdSsnUdfStructureDictionary As Dictionary(Of Integer, Data.SSN_Key)
                Dim udfFile As Boolean = False
                Dim badKeysDiscovered As Boolean = False
                Dim paycodeDictionary As Dictionary(Of Integer, Data.PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary
                Dim departments As Dictionary(Of Integer, Data.Department) = Data.Collections.Departments.LoadDepartmentDictionary
                ' The key mode is matched case-insensitively: "ZalnevelSSN" goes to the Else
                ' branch, "ZalnevelIDNum" builds a person-id map, and any other value is treated
                ' as a UDF key name.
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personIdSsnUdfStructureDictionary = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardRawDataItemsBL)
                    Else
                        personIdSsnUdfStructureDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardRawDataItemsBL)
                    End If
                    ' Both non-SSN modes mark the data as key-based, which BuildAdpPunchinPunchout
                    ' receives as udfFile.
                    udfFile = True

                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personIdSsnUdfStructureDictionary, _schoolsDict, _payrollErrorDict, 1000) Then
                        badKeysDiscovered = True
                    End If

                    Dim VerifyFilePath As String = Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim
                    ' Cross-checking against the verify file happens only when a path is
                    ' configured; with a blank path the key mode relies solely on the key-error
                    ' check above.
                    If VerifyFilePath.Trim.Length > 0 Then
                        If Not System.IO.File.Exists(VerifyFilePath) Then
                            MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", VerifyFilePath, Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            ' A configured but missing verify file stops the run before any output
                            ' is written.
                            Exit Sub
                        End If
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnUdfStructureDictionary, _schoolsDict, _payrollErrorDict) Then badKeysDiscovered = True

                        ' Finally add full import ssn which matches keys used by program
                        Dim importSSNKeyDictionary As New Dictionary(Of String, String)
                        ' The verify file supplies the SSN-to-key pairs that ValidateUdfFileData
                        ' compares with the keys loaded from the time cards.
                        If LoadEmployeeKeyPayrollImportSSNToKeyDictionary(importSSNKeyDictionary, VerifyFilePath, _payrollErrorDict, employeeKey) Then
                            badKeysDiscovered = True
                        End If
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardRawDataItemsBL, importSSNKeyDictionary, personIdSsnUdfStructureDictionary, _schoolsDict, _payrollErrorDict, "-") Then badKeysDiscovered = True

                    End If
                Else
                    personIdSsnUdfStructureDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardRawDataItemsBL)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnUdfStructureDictionary, _schoolsDict, _payrollErrorDict) Then badKeysDiscovered = True
                End If

                ' Any flagged problem replaces the extract with an error report at the same path,
                ' so a failed run never leaves punch data there.
                If badKeysDiscovered Then
                    Dim errorIntro As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, _extractFilePath)
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorIntro)
                    Exit Sub
                End If
                Dim punchinPuchoutFileData As Text.StringBuilder = EtlSharedPayrollClass.BuildAdpPunchinPunchout(timeCardRawDataItemsBL, _iniDictionary, paycodeDictionary, personIdSsnUdfStructureDictionary, udfFile)
                If Support.FileHelper.SaveDataToFile(punchinPuchoutFileData.ToString, _extractFilePath) Then
                    MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub
        ''' <summary>
        ''' Reads a whitespace-separated verify file into importSSNKeyDictionary (first token is the
        ''' SSN, second the key) and returns True if a duplicate SSN or key value was seen. For
        ''' example, the line "A1    K7" collapses to "A1 K7" and maps A1 to K7. Lines with fewer
        ''' than two tokens are skipped, and tokens after the second are ignored. Entries already in
        ''' the passed dictionary count as duplicates.
        ''' </summary>
        Public Shared Function LoadEmployeeKeyPayrollImportSSNToKeyDictionary(ByRef importSSNKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of Support.PayrollError, List(Of String)), employeeKey As String) As Boolean
            Dim badkeyFound As Boolean = False

            Dim str As Regex = New Regex("\s+")
            Dim ssn As String
            Dim employeekeyValue As String

            Dim employeeKeyList As New List(Of String)
            Using sr As New IO.StreamReader(filePath)
                Try
                    Do While sr.Peek() <> -1
                        ' Runs of spaces or tabs are collapsed to one space and the result is
                        ' trimmed, so Split yields clean tokens and a blank line yields a single
                        ' empty token.
                        Dim strings() As String = Split(str.Replace(sr.ReadLine, " ").Trim, " ")
                        If strings.Length > 1 Then
                            ssn = strings(0)
                            employeekeyValue = strings(1)

                            ' On a duplicate SSN the first mapping is kept and the later line is
                            ' only reported.
                            If importSSNKeyDictionary.ContainsKey(ssn) Then
                                badkeyFound = True
                                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, employeekeyValue, String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn), errorDict)
                            Else
                                importSSNKeyDictionary.Add(ssn, employeekeyValue)
                            End If
                            ' Key values are tracked separately, so two SSNs pointing to the same
                            ' key are also reported; comparison is case-sensitive.
                            If employeeKeyList.Contains(employeekeyValue.Trim) Then
                                badkeyFound = True
                                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, employeekeyValue, String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, employeekeyValue), errorDict)
                            Else
                                employeeKeyList.Add(employeekeyValue.Trim)
                            End If
                        End If
                    Loop
                Catch ex As Exception
                    Throw
                Finally
                    ' The reader is closed here even when a read fails, and Using disposes it
                    ' again afterwards.
                    sr.Close()
                End Try
            End Using
            Return badkeyFound
        End Function
        ''' <summary>
        ''' Sums ledger amounts over runs of consecutive rows that share GL number, description and
        ''' school code (compared case-insensitively) and writes one CSV row per run when its debit
        ''' or credit is non-zero. Equal keys are merged only when they are adjacent, so the
        ''' grouping depends on the collection's row order. Each run is flushed when the next row's
        ''' key differs, and the last run is flushed after the loop.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                Dim GLJournalSummaryInfoBL As List(Of Data.GLJournalSummaryInfo) = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim mappedglNumber As String
                Dim previousgl As String = ""
                Dim mappingsDictionary As Dictionary(Of String, String)
                ' An absent or empty cross-reference section yields an empty map, so GL numbers
                ' pass through unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                    mappingsDictionary = _iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    mappingsDictionary = New Dictionary(Of String, String)
                End If
                Dim debitAmount As Decimal = 0.0
                Dim creditAmount As Decimal = 0.0
                Dim previousGLDescription As String = String.Empty
                Dim currentGLDescription As String = String.Empty
                Dim currentRegionCode As String = String.Empty
                Dim currentGLNumber As String = String.Empty
                Dim foundRows As Boolean = False
                Dim counter As Integer = 0
                ' The second header field already ends with a comma, and SplitGL output does too,
                ' which is why the format has no comma between fields 1 and 2.
                _outputDataSB.AppendFormat("{0},{1}{2},{3},{4},{5}{6}", "School Code", "gl1,gl2,gl3,gl4,", "GLDescription:Charge Description", "End Date", "Debits", "Credits", Environment.NewLine)
                For Each dataItem In GLJournalSummaryInfoBL
                    ' For example, "10.200.3" becomes "10,200,3,," so every row has four GL
                    ' columns.
                    mappedglNumber = String.Format("{0}", SplitGL(dataItem.GlAccountNumber))
                    If Not String.IsNullOrEmpty(currentGLNumber) Then
                        If String.Compare(dataItem.GlAccountNumber, currentGLNumber, True) <> 0 OrElse
                           String.Compare(dataItem.GlDescription, currentGLDescription, True) <> 0 OrElse
                           String.Compare(dataItem.SchoolCode, currentRegionCode, True) <> 0 Then
                            counter += 1
                            ' Lookup uses the lowercased comma form from SplitGL, so
                            ' cross-reference keys must be written as lowercase comma-joined
                            ' segments.
                            If mappingsDictionary.ContainsKey(previousgl.ToLower) Then
                                previousgl = mappingsDictionary.Item(previousgl.ToLower)
                            End If
                            ' A negative balance moves to the other side: debit 100 and credit -30
                            ' become debit 130 and credit 0. Because of the ElseIf, when both are
                            ' negative only the credit is moved.
                            If creditAmount < 0 Then
                                debitAmount += Math.Abs(creditAmount)
                                creditAmount = 0
                            ElseIf debitAmount < 0 Then
                                creditAmount += Math.Abs(debitAmount)
                                debitAmount = 0
                            End If
                            ' In demo mode the loop stops at the fifth boundary before writing
                            ' that run; the block after the loop then writes it, so up to five
                            ' rows are produced.
                            If EtlSharedClass.IsDemo AndAlso counter >= 5 Then Exit For

                            If creditAmount <> 0 OrElse
                               debitAmount <> 0 Then
                                _outputDataSB.AppendFormat("{0},{1}{2},{3},{4},{5}{6}", currentRegionCode, previousgl, Support.FileHelper.CsvField(currentGLDescription), _endDate.ToString("MMddyyyy"), debitAmount.ToString("0.00"), creditAmount.ToString("0.00"), Environment.NewLine)
                            End If
                            ' Totals are reset only after the finished run is written, and the
                            ' current row's amount is added below under its new key.
                            creditAmount = 0
                            debitAmount = 0
                        End If
                    End If
                    previousgl = mappedglNumber
                    currentGLNumber = dataItem.GlAccountNumber
                    currentRegionCode = dataItem.RegionCode
                    currentRegionCode = dataItem.SchoolCode
                    currentGLDescription = dataItem.GlDescription
                    ' Rows of the Debit account type add to debits; every other type adds to
                    ' credits.
                    If dataItem.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitAmount += dataItem.Amount
                    Else
                        creditAmount += dataItem.Amount
                    End If
                    foundRows = True
                Next
                ' foundRows keeps an empty collection from producing a row with blank keys.
                If foundRows Then
                    If mappingsDictionary.ContainsKey(previousgl.ToLower) Then
                        previousgl = mappingsDictionary.Item(previousgl.ToLower)
                    End If
                    If creditAmount < 0 Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0
                    ElseIf debitAmount < 0 Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0
                    End If
                    If creditAmount <> 0 OrElse
                       debitAmount <> 0 Then
                        _outputDataSB.AppendFormat("{0},{1}{2},{3},{4},{5}{6}", currentRegionCode, previousgl, Support.FileHelper.CsvField(currentGLDescription), _endDate.ToString("MMddyyyy"), debitAmount.ToString("0.00"), creditAmount.ToString("0.00"), Environment.NewLine)
                    End If

                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub
        Private Sub GLTestCode()
            Try
                Dim GLJournalSummaryInfoBL As List(Of Data.GLJournalSummaryInfo) = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim previousgl As String = ""
                Dim mappingsDictionary As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                    mappingsDictionary = _iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    mappingsDictionary = New Dictionary(Of String, String)
                End If
                Dim creditAmount As Decimal = 0.0
                Dim previousGLDescription As String = String.Empty
                Dim currentGLDescription As String = String.Empty
                Dim currentRegionCode As String = String.Empty
                Dim currentGLNumber As String = String.Empty
                _outputDataSB.AppendFormat("{0},{1}{2},{3},{4},{5}{6}", "School Code", "gl1,gl2,gl3,gl4,", "GLDescription:Charge Description", "End Date", "Debits", "Credits", Environment.NewLine)
                For Each dataItem In GLJournalSummaryInfoBL
                    _outputDataSB.AppendFormat("{0},{1}{2},{3},{4},{5}{6}", dataItem.SchoolCode, dataItem.GlAccountNumber, dataItem.ChargeCreditDescription, _endDate.ToString("MMddyyyy"), dataItem.Amount.ToString("0.00"), dataItem.GlCategory, Environment.NewLine)
                Next
            Catch ex As Exception
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Writes one tab-separated line per deposit row after a header. Before that, the GL number
        ''' is replaced from the cross-reference map when the lowercased "region.school.gl" form is
        ''' a key. Post dates use day, abbreviated month and four-digit year.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim gldepositReportSummaryItemsBL As List(Of Data.GLDepositReportSummaryInfo) = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim mappedglNumber As String
                Dim mappingsDictionary As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                    mappingsDictionary = _iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    mappingsDictionary = New Dictionary(Of String, String)
                End If
                Dim counter As Integer = 0
                _outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, vbTab)
                For Each dataItem In gldepositReportSummaryItemsBL
                    counter += 1
                    mappedglNumber = String.Format("{0}.{1}.{2}", dataItem.RegionCode, dataItem.SchoolCode, dataItem.GlAccountNumber)
                    If mappingsDictionary.ContainsKey(mappedglNumber.ToLower) Then
                        mappedglNumber = mappingsDictionary.Item(mappedglNumber.ToLower)
                    End If
                    _outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", dataItem.RegionCode, dataItem.SchoolCode, mappedglNumber, dataItem.PostDate.ToString("dd MMM yyyy"), dataItem.SchoolDepositNumber, dataItem.Amount, dataItem.IsTEBatch, Environment.NewLine, vbTab)
                    ' The check comes after the append, so demo mode writes five rows before
                    ' stopping.
                    If EtlSharedClass.IsDemo AndAlso counter >= 5 Then Exit For

                Next
            Catch ex As Exception
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Turns a dotted GL number into exactly four comma-terminated columns. Segments past the
        ''' fourth are dropped: "1.2.3.4.5" gives "1,2,3,4,". Short numbers are padded with empty
        ''' columns.
        ''' </summary>
        Private Function SplitGL(glNumber As String) As String
            Try
                Dim parameters As String() = Split(glNumber, ".")
                Dim rslt As String = ""
                Dim glCount As Integer = 0
                For Each parm In parameters
                    rslt &= parm & ","
                    glCount += 1
                    If glCount = 4 Then Exit For
                Next
                Do While glCount < 4
                    rslt &= ","
                    glCount += 1
                Loop


                Return rslt
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Fills an existing workbook at the extract path. It locks the form's start, exit and
        ''' selection controls and drives the progress bar while it works. Failures here are shown
        ''' to the user rather than rethrown.
        ''' </summary>
        Private Sub ProcessOperations()
            Dim xlBook As Excel.Workbook = Nothing
            Dim xlSheet As Excel.Worksheet = Nothing
            Dim xlApp As Excel.Application = Nothing
            Try
                If Not System.IO.File.Exists(_extractFilePath) Then
                    ' The throw is caught just below, so a missing workbook only shows a message
                    ' and returns.
                    Throw New ArgumentException(String.Format("Excel Workbook {0} does not exist.", _extractFilePath))
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("{0}", ex.Message), "Excel Workbook Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
            _parentForm.PB_Ops.Visible = True
            _parentForm.PB_Ops.Value = 0
            _parentForm.BtnExit.Enabled = False
            _parentForm.BtnStart.Enabled = False
            _parentForm.Cbx_PeriodEndingDate.Enabled = False
            _parentForm.Cbx_Regions.Enabled = False
            If EtlSharedOpsClass.OpenExcelWorkSheet(xlApp, xlBook, xlSheet, _extractFilePath, _workSheetName) Then
                _parentForm.PB_Ops.Value = 5
                ' A read-only workbook could not be saved back, so the COM objects are released
                ' and the run stops before any data is gathered.
                If xlBook.ReadOnly = True Then
                    _parentForm.Cursor = Cursors.Default
                    MessageBox.Show(String.Format("Unable to continue since this Excel Workbook is currently in a Read Only state.{0}This indicates the file is currently in use or has had the Read Only File Attribute set.{0}", Environment.NewLine), "Read Only Excel Workbook",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    EtlSharedClass.CleanupExcelComObjectAfterError(xlApp, xlBook, xlSheet)
                    Exit Sub
                End If

                Try
                    Dim opsDictionary As New Dictionary(Of String, Dictionary(Of String, String))
                    _parentForm.LblProgress.Text = "Validating "
                    ' Lets the form repaint the progress label before the long data load.
                    Application.DoEvents()
                    GetOperationData(opsDictionary)
                    EtlSharedOpsClass.LoadExcelSheet(xlSheet, opsDictionary, _regionId, _parentForm)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error Loading Operations Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' COM objects are released on failure so Excel is not left running with the
                    ' workbook open.
                    EtlSharedClass.CleanupExcelComObjectAfterError(xlApp, xlBook, xlSheet)
                    Exit Sub
                End Try
                ' Saving happens only after a successful load, and OpsCompleted is set only after
                ' that.
                EtlSharedOpsClass.SaveExcelWorkSheet(xlApp, xlBook, xlSheet, _extractFilePath)
                _OpsCompleted = True
            End If

        End Sub
        ''' <summary>
        ''' Fills opsDictionary with school and region rows and then the generic operations data for
        ''' the region and date range. The shared dictionaries are initialised first, so the later
        ''' loads start from a clean state. Any failure is rethrown with only its message, which
        ''' ProcessOperations shows in its error box.
        ''' </summary>
        Private Sub GetOperationData(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
            Try
                _parentForm.LblProgress.Text = "Validating"
                Application.DoEvents()
                EtlSharedOpsClass.InitializeOperationsSharedDictionaries()
                EtlSharedOpsClass.LoadSchoolsAndRegionsRows(opsDictionary, _startDate, _endDate)
                EtlSharedOpsClass.LoadOperationGenericData(opsDictionary, _iniDictionary, _regionId, _startDate, _endDate, EtlSharedClass.UserId, _parentForm)
            Catch ex As Exception
                Throw New Exception(String.Format("Error gathering Generic Operations Data.{0}Error message: {1}", Environment.NewLine, ex.Message))
            End Try
        End Sub
    End Class
End Namespace
