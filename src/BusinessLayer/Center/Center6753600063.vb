' Produces a tab-separated extract file for one region and date range: either a payroll hours file
' or a general ledger file. ProcessExtract is the only public entry point and picks the path from
' the usage value given to the constructor. Payroll loads time-card summaries, resolves each
' person's output identifier, and runs validations that gather every error before any output is
' written. General ledger writes grouped journal totals and then one line per deposit into the
' same buffer. It then saves the file and advances the region's ledger posting limit. All methods
' share the _outputDataSb buffer, which ProcessExtract creates.
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center
''' <summary>
''' An instance covers one run. Build it with the full constructor, then call ProcessExtract; the
''' parameterless constructor leaves the file path, dictionaries and usage at their defaults.
''' </summary>
Friend NotInheritable Class Center6753600063
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' Set once in the constructor as folder\filename. Both the success output and the payroll
    ''' error report are written here.
    ''' </summary>
    Private ReadOnly _extractFilePath As String = ""

    Private ReadOnly _targetUsage As UsageContent
    Private ReadOnly _startDate As Date = #1/1/1900#
    Private ReadOnly _endDate As Date = #1/1/1900#
    Private ReadOnly _regionId As Integer

    Private _outputDataSb As Text.StringBuilder
    ''' <summary>
    ''' Settings from the ini file, keyed by section name in brackets and then by key. The
    ''' constructor keeps a reference to the caller's dictionary rather than a copy.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Created only on the payroll path, just before ProcessPayroll. Every validation adds its
    ''' findings here so they can all be reported together.
    ''' </summary>
    Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
    ''' <summary>
    ''' Loaded once in the constructor. The payroll validations use it, and so does each output
    ''' row's school code lookup, which throws if a row's SchoolID is absent.
    ''' </summary>
    Private _schoolsDict As Dictionary(Of Integer, School)

    Public Sub New()
    End Sub

    Public Sub New(ByVal folder As String,
                   ByVal filename As String,
                   ByVal targetUsage As UsageContent,
                   ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                   Optional ByVal startDate As Date = #1/1/1900#,
                   Optional ByVal endDate As Date = #1/1/1900#,
                   Optional regionid As Integer = 0)
        Try
            _folderName = folder.Trim
            _filename = filename.Trim
            ' The path is built from the trimmed values, so stray spaces in the folder or file
            ' name are not carried into it.
            _extractFilePath = $"{_folderName}\{_filename}"
            _folderName = folder.Trim
            _filename = filename.Trim
            _targetUsage = targetUsage
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary
            _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Runs the path chosen by _targetUsage. Any other usage value writes nothing.
    ''' </summary>
    Public Sub ProcessExtract()
        Try
            ' The buffer is recreated on every call, so running ProcessExtract twice does not mix
            ' output from earlier runs.
            _outputDataSb = New Text.StringBuilder(1000000)
            If _targetUsage = UsageContent.Payroll Then
                _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                ProcessPayroll()
            ElseIf _targetUsage = UsageContent.General_Ledger Then
                ProcessGeneralLedger()
                ' A blank line separates the journal section from the deposit section in the one
                ' saved file.
                _outputDataSb.Append(Environment.NewLine)
                ProcessDepositReports()

                If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If

                ' Moves the posting limit to the day after the end date. This call runs whether or
                ' not SaveDataToFile returned True.
                EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Private Sub ProcessPayroll()
        Try


            ' The summaries are per person, department and pay code for the range. Rows flagged to
            ' be skipped in the ini file are removed next, before the empty check.
            Dim tcSummaryList = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(tcSummaryList, _iniDictionary)

            If tcSummaryList.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim clientCrossRef As String
            Dim errorFlag As Boolean

            ' employeekey picks the output identifier. ZalnevelSSN (any case) keeps the SSN,
            ' ZalnevelIDNum uses the person id, and any other value names the UDF to read.
            clientCrossRef = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)

            ' An empty employeekey stops the run before any dictionaries are loaded or files
            ' written.
            If clientCrossRef.Trim.Length = 0 Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}" &
                                "Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
            Dim udfReplacedSsn As Boolean = False
            Dim paycodesDict = Collections.Paycodes.LoadPayCodeDictionary
            Dim deptsDict = Collections.Departments.LoadDepartmentDictionary

            ' The comparisons ignore case. Any value other than ZalnevelSSN sets udfReplacedSsn,
            ' so the output later uses the Key field instead of the SSN.
            If Not String.Compare(clientCrossRef.Trim, "ZalnevelSSN", True) = 0 Then
                If String.Compare(clientCrossRef.Trim, "ZalnevelIDNum", True) = 0 Then
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(tcSummaryList)
                Else 'Load employee key to ssn dictionary
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(clientCrossRef, tcSummaryList)
                End If

                udfReplacedSsn = True

                ' This key check is made for both the person-id and UDF modes. Setting errorFlag
                ' instead of returning lets the later checks add their errors as well.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(clientCrossRef, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                    errorFlag = True
                End If

                ' The verify file is optional. If the key is blank, the SSN checks and the
                ' cross-check against the file are skipped for the non-SSN modes.
                Dim verifyFilePath = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                If verifyFilePath.Trim.Length > 0 Then
                    ' A configured path that does not exist aborts the run with a message. No
                    ' error file is written in that case.
                    If Not IO.File.Exists(verifyFilePath) Then
                        MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}" &
                                        "Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If

                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                        errorFlag = True
                    End If

                    Dim employeeKeyPayrollImportSsnToKeyDictionary As New Dictionary(Of String, String)
                    ' Fills the SSN-to-key dictionary from the verify file. It returns True when
                    ' duplicates were recorded, and the dictionary is still used for the
                    ' cross-check that follows.
                    If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(employeeKeyPayrollImportSsnToKeyDictionary, verifyFilePath, _payrollErrorDict, clientCrossRef) Then
                        errorFlag = True
                    End If

                    If EtlSharedPayrollClass.ValidateUdfFileData(clientCrossRef, tcSummaryList, employeeKeyPayrollImportSsnToKeyDictionary, personSsnudfDict, _schoolsDict, _payrollErrorDict, "-") Then
                        errorFlag = True
                    End If
                End If

            Else
                ' In SSN mode the same loader is used with the employeekey value. Only the SSN
                ' validation runs, and udfReplacedSsn stays False.
                personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(clientCrossRef, tcSummaryList)

                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                    errorFlag = True
                End If
            End If

            ' Any validation failure sends the whole error dictionary to the extract path in place
            ' of payroll output. So the user gets every problem in one file, not just the first.
            If errorFlag Then
                Dim errMessage = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}" &
                                 $"All error have been written to {_extractFilePath} for your review"

                EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errMessage)
                Exit Sub
            End If

            BuildPayrollOutputFile(tcSummaryList, deptsDict, paycodesDict, personSsnudfDict, udfReplacedSsn)

            If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads a whitespace-separated verify file of SSN then key per line, filling
    ''' importSsnKeyDictionary. It returns True if any SSN or any key appears more than once.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
        LoadEmployeeKeyPayrollImportSsnToKeyDictionary = False

        ' Runs of spaces or tabs collapse to one space, so columns may be aligned with any
        ' whitespace. For example, "123  \t ABC" splits into "123" and "ABC".
        Dim ws As New Text.RegularExpressions.Regex("\s+")
        Dim lineParts As String()

        Dim udfKey As String
        Dim ssn As String

        Dim payrollImportVerifyKey_valueList As New List(Of String)
        Using reader As New IO.StreamReader(filePath)
            Try
                Do While reader.Peek <> -1
                    lineParts = Split(ws.Replace(reader.ReadLine(), " ").Trim, " ")
                    ' Lines with fewer than two tokens, including blank lines, are skipped. Tokens
                    ' after the second are ignored.
                    If lineParts.Length > 1 Then
                        ssn = lineParts(0)
                        udfKey = lineParts(1)

                        ' On a duplicate SSN the first mapping is kept and the later line is only
                        ' recorded as an error.
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            LoadEmployeeKeyPayrollImportSsnToKeyDictionary = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, udfKey, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            importSsnKeyDictionary.Add(ssn, udfKey)
                        End If

                        ' Keys are tracked separately so that two SSNs mapped to the same key are
                        ' caught. The check runs even when the SSN on that line was a duplicate.
                        If payrollImportVerifyKey_valueList.Contains(udfKey.Trim) Then
                            LoadEmployeeKeyPayrollImportSsnToKeyDictionary = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, udfKey, $"{employeeKey} {udfKey} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            payrollImportVerifyKey_valueList.Add(udfKey.Trim)
                        End If

                    End If
                Loop
            Catch ex As Exception
                Throw
            Finally
                reader.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Writes a header and then exactly one tab-separated line per summary row, in list order. Each
    ''' lookup uses the dictionary indexer, so a row whose person, school, pay code or department is
    ''' missing throws KeyNotFoundException.
    ''' </summary>
    Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem),
                                       ByRef deptsDict As Dictionary(Of Integer, Department),
                                       ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                       ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                       useUdf As Boolean)
        ' Placeholder 7 is the tab and 8 the line break, so the seven columns line up with the row
        ' format below.
        _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}",
                                   "Employee Key",
                                   "EmployeeName",
                                   "SchoolCode",
                                   "Pay Code",
                                   "Department",
                                   "ST HRS",
                                   "OT Hrs",
                                   vbTab, Environment.NewLine)

        For Each row In timeCardSummary
            ' True means the person's Key is written, for person-id or UDF mode. False writes the
            ' SSN.
            If useUdf Then
                _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}",
                                       personSsnudfDict(row.PersonID).Key,
                                       row.PersonName,
                                       _schoolsDict(row.SchoolID).Code,
                                       paycodesDict(row.Paycode).PayCodeName,
                                       deptsDict(row.DepartmentID).DepartmentName,
                                       FormatNumber(row.STHours, 4),
                                       FormatNumber(row.OTHours, 4),
                                       vbTab, Environment.NewLine)
            Else
                _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}",
                                       personSsnudfDict(row.PersonID).SSN,
                                       row.PersonName,
                                       _schoolsDict(row.SchoolID).Code,
                                       paycodesDict(row.Paycode).PayCodeName,
                                       deptsDict(row.DepartmentID).DepartmentName,
                                       FormatNumber(row.STHours, 4),
                                       FormatNumber(row.OTHours, 4),
                                       vbTab, Environment.NewLine)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one line per group of adjacent rows with the same region, school and
    ''' GlAccountNumber, compared case-insensitively. Grouping depends on the collection's order,
    ''' because only adjacent rows are merged.
    ''' </summary>
    Private Sub ProcessGeneralLedger()
        Try
            ' Adjacent-row grouping relies on the order in which this collection returns rows.
            Dim glAcctListForPostDate = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

            Dim glAcct As String
            ' Holds the region.school.account text of the group in progress. It is replaced by its
            ' cross-reference value only at the moment the group is written.
            Dim glAcctCrossRef As String = ""
            Dim glAcctCrossRefDict As Dictionary(Of String, String)
            Dim debitSum As Decimal = 0
            Dim creditSum As Decimal = 0

            Dim previousRegionCode As String = String.Empty
            Dim previousSchoolCode As String = String.Empty
            Dim previousGlAcct As String = String.Empty
            Dim rowsProcessed As Boolean = False

            ' A missing or empty [GLAcctCrossRef] section gives an empty map, so account text is
            ' written unchanged.
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                glAcctCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
            Else
                glAcctCrossRefDict = New Dictionary(Of String, String)
            End If

            _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, vbTab)
            For Each row In glAcctListForPostDate
                glAcct = $"{row.RegionCode}.{row.SchoolCode}.{row.GlAccountNumber}"

                ' The group just ended is written when the region.school.account changes. The
                ' first row only starts a group.
                If Not String.IsNullOrEmpty(previousGlAcct) AndAlso String.Compare(glAcct, glAcctCrossRef, True) <> 0 Then
                    ' The lookup key is the lowered region.school.account text. A match replaces
                    ' the whole column with the mapped value.
                    If glAcctCrossRefDict.ContainsKey(glAcctCrossRef.ToLower) Then
                        glAcctCrossRef = glAcctCrossRefDict(glAcctCrossRef.ToLower)
                    End If

                    ' A negative total is moved to the other side as a positive amount. For
                    ' example, debit 100 and credit -30 become debit 130 and credit 0. Only one
                    ' side is adjusted per group.
                    If creditSum < 0 Then
                        debitSum += Math.Abs(creditSum)
                        creditSum = 0
                    ElseIf debitSum < 0 Then
                        creditSum += Math.Abs(debitSum)
                        debitSum = 0
                    End If

                    ' Groups that net to zero on both sides produce no line.
                    If creditSum <> 0 OrElse debitSum <> 0 Then
                        _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                                   previousRegionCode,
                                                   previousSchoolCode,
                                                   glAcctCrossRef,
                                                   debitSum.ToString("#0000000000000000.00"),
                                                   creditSum.ToString("#0000000000000000.00"),
                                                   Environment.NewLine, vbTab)
                    End If

                    debitSum = 0
                    creditSum = 0
                End If

                ' The running key is reset to the raw text here, which undoes any cross-reference
                ' replacement made while writing the previous group.
                glAcctCrossRef = glAcct
                previousGlAcct = row.GlAccountNumber

                previousRegionCode = row.RegionCode
                previousSchoolCode = row.SchoolCode
                ' Every row adds to exactly one side: debit-type accounts to debitSum and all
                ' other types to creditSum.
                If row.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                    debitSum += row.Amount
                Else
                    creditSum += row.Amount
                End If

                rowsProcessed = True
            Next

            ' The loop writes a group only when the next group starts, so the last group is
            ' written here with the same mapping, netting and zero-skip rules. With no rows, only
            ' the header is written.
            If rowsProcessed Then
                If glAcctCrossRefDict.ContainsKey(glAcctCrossRef.ToLower) Then
                    glAcctCrossRef = glAcctCrossRefDict(glAcctCrossRef.ToLower)
                End If

                If creditSum < 0 Then
                    debitSum += Math.Abs(creditSum)
                    creditSum = 0
                ElseIf debitSum < 0 Then
                    creditSum += Math.Abs(debitSum)
                    debitSum = 0
                End If

                If creditSum <> 0 OrElse debitSum <> 0 Then
                    _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                               previousRegionCode,
                                               previousSchoolCode,
                                               glAcctCrossRef,
                                               debitSum.ToString("#0000000000000000.00"),
                                               creditSum.ToString("#0000000000000000.00"),
                                               Environment.NewLine, vbTab)
                End If
            End If


        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes one line per deposit row with no grouping or netting. It uses the same
    ''' [GLAcctCrossRef] mapping as the journal section, applied per row.
    ''' </summary>
    Private Sub ProcessDepositReports()
        Try
            Dim glDepositListForPostDate = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

            Dim glAcct As String
            Dim glAcctCrossRefDict As Dictionary(Of String, String)
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                glAcctCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
            Else
                glAcctCrossRefDict = New Dictionary(Of String, String)
            End If

            ' Placeholder 8 is the tab and 7 the line break. The deposit header has seven columns,
            ' unlike the five of the journal header.
            _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, vbTab)
            For Each row In glDepositListForPostDate
                glAcct = $"{row.RegionCode}.{row.SchoolCode}.{row.GlAccountNumber}"

                ' Only the GL Number column is replaced. The region and school columns still show
                ' the row's raw codes.
                If glAcctCrossRefDict.ContainsKey(glAcct.ToLower) Then
                    glAcct = glAcctCrossRefDict(glAcct.ToLower)
                End If

                _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}",
                                           row.RegionCode,
                                           row.SchoolCode,
                                           glAcct,
                                           row.PostDate.ToString("dd MMM yyyy"),
                                           row.SchoolDepositNumber,
                                           row.Amount,
                                           row.IsTEBatch, Environment.NewLine, vbTab)
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
End Namespace
