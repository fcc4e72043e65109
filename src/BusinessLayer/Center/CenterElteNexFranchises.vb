' Builds tab-separated extract text for one region and date range and writes it to one file:
' either a payroll export of hours per employee, school, pay code and department, or a general
' ledger export of netted account totals followed by deposit report lines. The constructor fixes
' the folder, file, usage, date range and shared ini dictionary, and ProcessExtract is the entry
' point, creating the shared StringBuilder before dispatching. Payroll runs a chain of validations
' that fill the shared payroll error dictionary, and any permanent error sends an error listing to
' the extract path instead of data. Both ledger sections append to the same builder and map
' account references through the ini [GLAcctCrossRef] section by lowercased key.
Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports CorporateV10.BusinessLayer.EtlSharedPayrollClass
Imports CorporateV10.BusinessLayer.EtlSharedClass

Namespace BusinessLayer.Center
    Friend NotInheritable Class CenterElteNexFranchises

#Region "Class Variables "
        ''' <summary>
        ''' Passed to every data load and to the posting limit update, and it is 0 when the caller
        ''' omits it.
        ''' </summary>
        ReadOnly _regionId As Integer
        ReadOnly _filename As String
        ReadOnly _folderName As String
        ''' <summary>
        ''' Folder and file joined with a backslash, and the one destination for ledger data,
        ''' payroll data and the payroll error listing.
        ''' </summary>
        ReadOnly _extractFilePath As String = ""
        ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' Both dates are 1 January 1900 when the caller omits them, and they bound every query.
        ''' The day after the end date becomes the new ledger posting limit.
        ''' </summary>
        ReadOnly _startDate As Date = New Date(1900, 1, 1)
        ReadOnly _endDate As Date = New Date(1900, 1, 1)
        ''' <summary>
        ''' Created in ProcessExtract with room for 1,000,000 characters. Every builder method
        ''' appends to it, so they can only run after ProcessExtract has set it.
        ''' </summary>
        Private _outputDataSb As Text.StringBuilder
        ''' <summary>
        ''' Maps a section name, brackets included, to its key/value pairs. The reference is kept,
        ''' so the caller's dictionary is the one read.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Created only for payroll runs, and filled by the validation helpers and
        ''' RecordPayrollError.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Keyed by school id. It supplies school codes in the output and is handed to each
        ''' validator.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)
        ' This extract's own flag, so that ProcessExtract does not switch the application's demo mode off.
        Private IsDemo As Boolean
#End Region

        ''' <summary>
        ''' Loads school details up front, so a failure there surfaces from the constructor rather
        ''' than mid-run. Inputs are trimmed before joining, so folder " out " and file "gl.txt "
        ''' give "out\gl.txt".
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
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
                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' A usage other than Payroll or General_Ledger only creates the builder. Payroll saves its
        ''' own file inside ProcessPayroll, while the ledger branch saves here.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                IsDemo = False
                _outputDataSb = New Text.StringBuilder(1000000)
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = CreateNewPayrollErrorDictionary
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' The blank line separates the ledger section from the deposit section, each
                    ' of which writes its own header row.
                    _outputDataSb.Append(Environment.NewLine)
                    ProcessDepositReports()
                    'Save Results to data file
                    If FileHelper.SaveDataToFile(_outputDataSb.ToString(), _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' This runs whether or not the save reported success. An end date of 31 March
                    ' moves the limit to 1 April.
                    UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The ini employee key picks how each person is identified: ZalnevelSSN writes SSNs,
        ''' ZalnevelIDNum maps persons by id, and any other value is handed to
        ''' LoadPersonIdSsnUdfStructureDict. Validators add to permanentErrorExists rather than
        ''' stopping, so every problem is collected before deciding. Each message-and-return exit
        ''' writes no file.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                Dim summaryPayrollDataBindingList As BindingList(Of TCSummaryHoursByPayCodeItem) = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)
                'Removes and record from summaryPayrollDataBindingList that contain an entry in [Employee_Skip_Payroll_List] section of the ini file
                RemoveTimeCardsWithSkipFlagsInIni(summaryPayrollDataBindingList, _iniDictionary)
                ' This is checked after skip-list removal, so a range whose only cards are all
                ' skipped also stops here.
                If summaryPayrollDataBindingList.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                ' The section name is built from the region code, so a code of 3 reads section
                ' [PayrollRegion3].
                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{PayrollRegionCode}]", "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                Dim permanentErrorExists As Boolean = False
                'dictionary of personId to SSN_Key structure, that will be used to "lookup" the employee_key 
                Dim personSsnUdfDict As Dictionary(Of Integer, SSN_Key)
                Dim bypassSsn As Boolean = False
                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary()
                Dim deptsDict As Dictionary(Of Integer, Department) = Collections.Departments.LoadDepartmentDictionary()
                'If the ini file states to use ZalnevelSSN, convert personDictionary to have ssn be "ssn", else retrieve UDF data column information
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    'retrieve either idnum or udf1-20 as a way to map to ssn
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnUdfDict = LoadPersonIdPersonIdToSsnKeyStructureDict(summaryPayrollDataBindingList)
                    Else
                        personSsnUdfDict = LoadPersonIdSsnUdfStructureDict(employeeKey, summaryPayrollDataBindingList)
                    End If
                    ' True makes BuildPayrollOutputFile write each person's Key instead of the
                    ' SSN.
                    bypassSsn = True

                    'Validate Dictionary
                    If ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnUdfDict, _schoolsDict, _payrollErrorDict, 1000) Then permanentErrorExists = True

                    'Determine if a payroll import verification file has been provided in the Ini.
                    Dim payrollImportVerifyFilepath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                    ' Verification is optional. A blank value skips the existence check, the SSN
                    ' check and the cross-reference check.
                    If payrollImportVerifyFilepath.Trim.Length > 0 Then
                        'Verify file exists.
                        If Not IO.File.Exists(payrollImportVerifyFilepath) Then
                            MessageBox.Show($"The unable to find verify file {payrollImportVerifyFilepath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If

                        'Employee Key file was provided.
                        If ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfDict, _schoolsDict, _payrollErrorDict) Then
                            permanentErrorExists = True
                        End If

                        ' This is filled from the verify file as SSN to key.
                        Dim keyUdfImportVerifyDict As New Dictionary(Of String, String)
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(keyUdfImportVerifyDict, payrollImportVerifyFilepath, _payrollErrorDict, employeeKey) Then
                            permanentErrorExists = True
                        End If

                        'Validate key/ssn/udf cross references
                        If ValidateUdfFileData(employeeKey, summaryPayrollDataBindingList, keyUdfImportVerifyDict, personSsnUdfDict, _schoolsDict, _payrollErrorDict, "-") Then permanentErrorExists = True
                    End If
                Else
                    'Load personSsnUdfDict with ssn as UDF Structure
                    personSsnUdfDict = LoadPersonIdSsnUdfStructureDict(employeeKey, summaryPayrollDataBindingList)

                    'Validate the SSN information
                    If ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfDict, _schoolsDict, _payrollErrorDict) Then permanentErrorExists = True
                End If

                'Check validation results
                If permanentErrorExists Then
                    Dim heading As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    ' The listing goes to the extract path, so in one run that file gets either
                    ' the error listing or payroll data, not both.
                    OutputErrorInformation(_payrollErrorDict, _extractFilePath, heading)
                    Return
                End If

                'There were no errors so process continue building the data
                'Create Output File Data
                BuildPayrollOutputFile(summaryPayrollDataBindingList, deptsDict, paycodesDict, personSsnUdfDict, bypassSsn)
                'Save Results to data file
                If FileHelper.SaveDataToFile(_outputDataSb.ToString(), _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reads the verify file into SSN to key and returns True if any SSN or key repeats. Lines
        ''' "111 A" then "111 B" report a duplicate SSN and keep A, but still record B as a seen
        ''' key. Lines "111 A" then "222 A" report a duplicate key yet store both SSNs. Matching
        ''' uses the default comparers, so it is case-sensitive.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
            Dim permanentErrorExists As Boolean
            Dim reg As New Text.RegularExpressions.Regex("\s+")
            Dim ssn As String
            Dim key As String
            Dim row As String()
            Dim processedKeyList As New List(Of String)
            Using streamFileReader As New IO.StreamReader(filePath)
                Try
                    Do While streamFileReader.Peek <> -1
                        ' Runs of whitespace collapse to one space before splitting, so the first
                        ' field is the SSN and the second is the key, and later fields are
                        ' ignored. Lines with fewer than two fields are skipped. Leading
                        ' whitespace is trimmed first.
                        row = Split(reg.Replace(streamFileReader.ReadLine(), " ").Trim, " ")
                        ' A line with one field, or none, is skipped without an error.
                        If row.Length > 1 Then
                            ssn = row(0)
                            key = row(1)
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                permanentErrorExists = True
                                RecordPayrollError(PayrollError.Issue_Verify_File, ssn, key, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, key)
                            End If

                            If processedKeyList.Contains(key.Trim) Then
                                permanentErrorExists = True
                                RecordPayrollError(PayrollError.Issue_Verify_File, ssn, key, $"{employeeKey} {key} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                processedKeyList.Add(key.Trim)
                            End If
                        End If
                    Loop
                Catch ex As Exception
                    Throw
                Finally
                    streamFileReader.Close()
                End Try
            End Using
            Return permanentErrorExists
        End Function

        ''' <summary>
        ''' Writes a header then one tab-separated row per summary item, with hours to four
        ''' decimals, so 7.5 becomes "7.5000". Person, school, pay code and department come from
        ''' dictionary indexers, which throw KeyNotFoundException for a missing id.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef deptsDict As Dictionary(Of Integer, Department), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), useUdf As Boolean)
            _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", "Employee Key", "EmployeeName", "SchoolCode", "Pay Code", "Department", "ST HRS", "OT Hrs", ControlChars.Tab, Environment.NewLine)
            For Each data As TCSummaryHoursByPayCodeItem In timeCardSummary
                ' The column is headed "Employee Key" in both cases, and useUdf only chooses
                ' whether Key or SSN fills it.
                If useUdf Then
                    _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", personSsnudfDict(data.PersonID).Key, data.PersonName, _schoolsDict(data.SchoolID).Code, paycodesDict(data.Paycode).PayCodeName, deptsDict(data.DepartmentID).DepartmentName, FormatNumber(data.STHours, 4), FormatNumber(data.OTHours, 4), ControlChars.Tab, Environment.NewLine)
                Else
                    _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", personSsnudfDict(data.PersonID).SSN, data.PersonName, _schoolsDict(data.SchoolID).Code, paycodesDict(data.Paycode).PayCodeName, deptsDict(data.DepartmentID).DepartmentName, FormatNumber(data.STHours, 4), FormatNumber(data.OTHours, 4), ControlChars.Tab, Environment.NewLine)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Emits one net line per run of consecutive rows with the same region, school and account
        ''' number. This relies on the list arriving ordered so that rows for one account are adjacent.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                Dim gLSummaryInfoList As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim gLCrossRefByAcctNumberAsIs As Dictionary(Of String, String)
                Dim currentGLCategoryName As String
                Dim gLAcctNumberReference As String = ""
                currentGLCategoryName = ""
                ' Get crossreference
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    gLCrossRefByAcctNumberAsIs = _iniDictionary("[GLAcctCrossRef]")
                Else
                    gLCrossRefByAcctNumberAsIs = New Dictionary(Of String, String)
                End If

                ' These totals belong to the current group and are zeroed after each flush.
                Dim accountDebitTotal = 0D
                Dim accountCreditTotal = 0D
                Dim currentGLBaseAccount As String = String.Empty
                Dim glRegionCode As String = String.Empty
                Dim glSchoolCode As String = String.Empty
                Dim glCurrentAcct As String = String.Empty
                Dim entriesExist As Boolean = False

                _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, ControlChars.Tab)
                For Each gLJournalSummaryInfo As GLJournalSummaryInfo In gLSummaryInfoList
                    gLAcctNumberReference = $"{gLJournalSummaryInfo.RegionCode}.{gLJournalSummaryInfo.SchoolCode}.{gLJournalSummaryInfo.GlAccountNumber}"
                    ' The group breaks when the region.school.account reference changes, compared
                    ' case-insensitively. Consecutive rows that differ only by region or school
                    ' are written on separate lines.
                    If Not String.IsNullOrEmpty(glCurrentAcct) AndAlso String.Compare(gLAcctNumberReference, currentGLCategoryName, True) <> 0 Then
                        If gLCrossRefByAcctNumberAsIs.ContainsKey(currentGLCategoryName.ToLower()) Then currentGLCategoryName = gLCrossRefByAcctNumberAsIs(currentGLCategoryName.ToLower())
                        ' A negative credit total is added to the debit total. For example, debits
                        ' 50 and credits -20 become debits 70 and credits
                        ' 0.
                        If accountCreditTotal < 0 Then
                            accountDebitTotal += Math.Abs(accountCreditTotal)
                            accountCreditTotal = 0D
                        ElseIf accountDebitTotal < 0 Then
                            accountCreditTotal += Math.Abs(accountDebitTotal)
                            accountDebitTotal = 0D
                        End If
                        ' A group that nets to zero on both sides writes no line.
                        If accountCreditTotal <> 0D OrElse accountDebitTotal <> 0D Then
                            ' The format pads to sixteen integer digits, so 70 becomes
                            ' "0000000000000070.00". The cross-referenced name replaces the
                            ' region.school.account reference here.
                            _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", glRegionCode, glSchoolCode, currentGLCategoryName, accountDebitTotal.ToString("#0000000000000000.00"), accountCreditTotal.ToString("#0000000000000000.00"), Environment.NewLine, ControlChars.Tab)
                        End If
                        accountDebitTotal = 0D
                        accountCreditTotal = 0D
                    End If
                    ' These run for every row, so after the loop they describe the last group,
                    ' which is flushed below.
                    currentGLCategoryName = gLAcctNumberReference
                    glCurrentAcct = gLJournalSummaryInfo.GlAccountNumber
                    glRegionCode = gLJournalSummaryInfo.RegionCode
                    glSchoolCode = gLJournalSummaryInfo.SchoolCode
                    ' Any type other than Debit counts toward the credit total.
                    If gLJournalSummaryInfo.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        accountDebitTotal += gLJournalSummaryInfo.Amount
                    Else
                        accountCreditTotal += gLJournalSummaryInfo.Amount
                    End If
                    entriesExist = True
                Next

                ' This flushes the last group. An empty list leaves entriesExist False, so only
                ' the header row is written.
                If entriesExist Then
                    If gLCrossRefByAcctNumberAsIs.ContainsKey(currentGLCategoryName.ToLower()) Then currentGLCategoryName = gLCrossRefByAcctNumberAsIs(currentGLCategoryName.ToLower())
                    If accountCreditTotal < 0 Then
                        accountDebitTotal += Math.Abs(accountCreditTotal)
                        accountCreditTotal = 0D
                    ElseIf accountDebitTotal < 0 Then
                        accountCreditTotal += Math.Abs(accountDebitTotal)
                        accountDebitTotal = 0D
                    End If
                    If accountCreditTotal <> 0D OrElse accountDebitTotal <> 0D Then
                        _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", glRegionCode, glSchoolCode, currentGLCategoryName, accountDebitTotal.ToString("#0000000000000000.00"), accountCreditTotal.ToString("#0000000000000000.00"), Environment.NewLine, ControlChars.Tab)
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one line per deposit summary row with no netting, mapping the GL number through
        ''' the same lowercased cross-reference lookup as the ledger section.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim depositSummaryList As List(Of GLDepositReportSummaryInfo) = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim workGLNumber As String
                Dim gLCrossRefByAcctNumberAsIs As Dictionary(Of String, String)

                ' Get crossreference
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    gLCrossRefByAcctNumberAsIs = _iniDictionary("[GLAcctCrossRef]")
                Else
                    gLCrossRefByAcctNumberAsIs = New Dictionary(Of String, String)
                End If
                _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, ControlChars.Tab)
                For Each report As GLDepositReportSummaryInfo In depositSummaryList
                    workGLNumber = $"{report.RegionCode}.{report.SchoolCode}.{report.GlAccountNumber}"
                    If gLCrossRefByAcctNumberAsIs.ContainsKey(workGLNumber.ToLower()) Then workGLNumber = gLCrossRefByAcctNumberAsIs(workGLNumber.ToLower())
                    ' The post date is written as day, abbreviated month name and four-digit year.
                    ' Amount and IsTEBatch use default string conversion, so the batch flag
                    ' appears as True or False.
                    _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", report.RegionCode, report.SchoolCode, workGLNumber, report.PostDate.ToString("dd MMM yyyy"), report.SchoolDepositNumber, report.Amount, report.IsTEBatch, Environment.NewLine, ControlChars.Tab)
                Next
            Catch ex As Exception
                Throw
            End Try
        End Sub
    End Class
End Namespace
