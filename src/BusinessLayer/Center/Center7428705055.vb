' Builds one of two extract files for a region and date range, chosen by the usage passed at
' construction: a tab-separated payroll file of summed hours per person, school, paycode and
' department, or a General Ledger Excel workbook of per-account net amounts. The constructor
' stores the paths, dates, region and shared INI dictionary and loads school details.
' ProcessExtract is the public entry point and sends control down the payroll path or the ledger
' path. The payroll path loads time cards, resolves an employee key for each person and validates
' it, then writes either the collected errors or the data rows to the extract path. The ledger
' path sorts journal rows by account, nets each account's debit and credit totals, writes header
' and detail sheets, and then passes the day after the end date to the posting-limit update.
Option Explicit On
Option Strict On

Imports CorporateV10.Data

Namespace BusinessLayer.Center
    Friend NotInheritable Class Center7428705055

#Region " Fields "
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Set to folder\filename in the full constructor. Both the payroll data file and the
        ''' payroll error output are written here, so they can never exist side by side.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As Support.UsageContent
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' The 1900-01-01 defaults match the constructor's optional parameters, so a caller that
        ''' omits the dates gets the same values.
        ''' </summary>
        Private ReadOnly _startDate As Date = New Date(1900, 1, 1)
        Private _endDate As Date = New Date(1900, 1, 1)
        ''' <summary>
        ''' Created anew on each ProcessExtract call, so it stays Nothing until then.
        ''' BuildPayrollOutputFile appends to it and needs that call to have run first.
        ''' </summary>
        Private _outputDataSb As System.Text.StringBuilder
        ''' <summary>
        ''' Maps bracketed section names such as "[GLAcctCrossRef]" or "[PayrollRegionN]" to that
        ''' section's key/value pairs. The constructor stores the caller's reference rather than a
        ''' copy.
        ''' </summary>
        Private _iniDictionary As Generic.Dictionary(Of String, Generic.Dictionary(Of String, String))

        ''' <summary>
        ''' Only created on the payroll path. Every validator and the verify-file reader add their
        ''' findings here, and the whole dictionary is written out if any step reports an error.
        ''' </summary>
        Private _payrollErrorDict As Generic.Dictionary(Of Support.PayrollError, Generic.List(Of String))
        ''' <summary>
        ''' Keyed by school id, and used both by validation and to look up the school code for each
        ''' output row.
        ''' </summary>
        Private _schoolsDict As Generic.Dictionary(Of Integer, Data.School)

        ''' <summary>
        ''' The leading apostrophe makes Excel store the cell as text, which keeps leading zeros
        ''' such as those in JOURNAL_ID. The same values go into the header row and every detail
        ''' row, and that shared value is what links them.
        ''' </summary>
        Private Const BATCH_NBR As String = "'999999"
        Private Const JOURNAL_ID As String = "'00001"

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Leaves every field at its default and the INI and school dictionaries unset, so it is
        ''' not enough on its own to run either extract.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal folder As String,
                       ByVal filename As String,
                       ByVal targetUsage As Support.UsageContent,
                       ByRef iniDictionary As Generic.Dictionary(Of String, Generic.Dictionary(Of String, String)),
                       Optional ByVal startDate As Date = #1/1/1900#,
                       Optional ByVal endDate As Date = #1/1/1900#,
                       Optional ByVal regionid As Integer = 0)

            ' The Catch blocks in this class only rethrow with Throw, which keeps the original
            ' stack trace.
            Try
                _folderName = folder.Trim()
                _filename = filename.Trim()
                ' Built from the trimmed parts. For example, folder "C:\Out " and file "pr.txt"
                ' give "C:\Out\pr.txt".
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)


                _folderName = folder.Trim()
                _filename = filename.Trim()
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                ' Loads every school once for each instance, so both extract paths reuse the same
                ' lookup.
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()

            Catch ex As Exception

                Throw
            End Try
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' The capacity of one million characters is only an initial size. The builder grows as
        ''' needed.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                _outputDataSb = New System.Text.StringBuilder(1000000)

                If _targetUsage = Support.UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ' The error dictionary must exist before ProcessPayroll, because its
                    ' validators write into it.
                    ProcessPayroll()

                ElseIf _targetUsage = Support.UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' This runs only if ProcessGeneralLedger returns without throwing. For
                    ' example, an end date of the 31st of a month passes the 1st of the next
                    ' month.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                End If

            Catch ex As Exception

                Throw
            End Try
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Every early Return shows a message box and writes no data file. Only the errorsFound
        ''' route writes the collected errors to the extract path.
        ''' </summary>
        Private Sub ProcessPayroll()
            Dim errorsFound As Boolean = False
            Try
                Dim timeCardSummary As ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem) = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)


                ' Skip-flagged cards are removed before the empty check, so a range whose cards
                ' are all skipped is reported as having no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' The section name depends on the region code, for example "[PayrollRegion3]" when
                ' PayrollRegionCode is 3. A key that is blank after trimming aborts the run.
                Dim employeeKey As String = Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Return
                End If

                Dim personIdSsnUdfStructureDict As Generic.Dictionary(Of Integer, SSN_Key)

                ' Despite its name, this becomes True for every key other than ZalnevelSSN.
                ' BuildPayrollOutputFile then writes SSN_Key.Key instead of the SSN.
                Dim usingSsn As Boolean = False

                Dim paycodesDict As Generic.Dictionary(Of Integer, PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary
                Dim departmentsDict As Generic.Dictionary(Of Integer, Department) = Data.Collections.Departments.LoadDepartmentDictionary

                ' Both comparisons ignore case. For any key other than ZalnevelSSN the output uses
                ' SSN_Key.Key, and the verify-file checks run only when verifyfilepath is set.
                ' ZalnevelSSN outputs the SSN and skips the verify file.
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        ' With ZalnevelIDNum the key structures are built from the person ids in
                        ' the time cards. Any other key reads them by the employeeKey name.
                        personIdSsnUdfStructureDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personIdSsnUdfStructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    End If

                    usingSsn = True
                    ' The literal 1000 is passed through unchanged. A True return only marks the
                    ' run as failed, and processing continues so that later checks can add their
                    ' own errors.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personIdSsnUdfStructureDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        errorsFound = True
                    End If

                    ' This is read only on the non-SSN branch. An empty value skips the
                    ' verify-file checks entirely.
                    Dim verifyFilePath As String = Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim

                    If verifyFilePath.Trim.Length > 0 Then

                        ' A missing file aborts at once, before any errors are recorded, so no
                        ' error output is written in this case.
                        If Not IO.File.Exists(verifyFilePath) Then
                            MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", verifyFilePath, Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                            Return
                        End If

                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnUdfStructureDict, _schoolsDict, _payrollErrorDict) Then
                            errorsFound = True
                        End If

                        Dim importSsnToEmpIdDict As New Generic.Dictionary(Of String, String)

                        ' The SSN-to-id map has to be filled here before ValidateUdfFileData below
                        ' compares the time-card keys against it.
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnToEmpIdDict, verifyFilePath, _payrollErrorDict, employeeKey) Then
                            errorsFound = True
                        End If

                        ' The "-" argument is passed through unchanged to the shared validator.
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, importSsnToEmpIdDict, personIdSsnUdfStructureDict, _schoolsDict, _payrollErrorDict, "-") Then
                            errorsFound = True
                        End If

                    End If

                Else
                    ' The ZalnevelSSN branch never reads or checks the verify file.
                    personIdSsnUdfStructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnUdfStructureDict, _schoolsDict, _payrollErrorDict) Then
                        errorsFound = True
                    End If
                End If


                ' If any check failed, no data file is written. The user is pointed to the extract
                ' path, where the error listing goes instead.
                If errorsFound Then

                    Dim ErrorMsg As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, _extractFilePath)
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, ErrorMsg)
                    Return
                End If

                BuildPayrollOutputFile(timeCardSummary, departmentsDict, paycodesDict, personIdSsnUdfStructureDict, usingSsn)

                ' The success message appears only when SaveDataToFile returns True.
                If Support.FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                    MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If


            Catch ex As Exception

                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reads the verify file into importSsnKeyDictionary as SSN to id, and returns True if any
        ''' SSN or any id appears more than once. When an SSN repeats, the first id stays in the map
        ''' and each repeat is recorded as an error.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Generic.Dictionary(Of String, String),
                                                                     ByVal filePath As String,
                                                                     ByRef errorDict As Generic.Dictionary(Of Support.PayrollError, Generic.List(Of String)),
                                                                    ByVal employeeKey As String) As Boolean
            Dim errorsFound As Boolean = False
            Dim idSsnPatternMatch As New System.Text.RegularExpressions.Regex("\s+")
            Dim importFileIdsList As New Generic.List(Of String)

            Using IdSsnStreamReader As New IO.StreamReader(filePath)
                Try
                    ' Peek returns -1 at the end of the stream, so every line is read, blank ones
                    ' included.
                    While IdSsnStreamReader.Peek <> -1

                        ' Runs of whitespace collapse to one space, so tabs or repeated spaces
                        ' both separate the columns. Column 1 is the SSN and column 2 is the id,
                        ' and lines with fewer than two fields are ignored. Leading whitespace
                        ' is trimmed first.
                        Dim rowSplit() As String = Split(idSsnPatternMatch.Replace(IdSsnStreamReader.ReadLine, " ").Trim, " ")
                        ' As a trace, "123  AB7\tX" becomes "123 AB7 X", giving SSN "123" and id
                        ' "AB7". The third field is ignored.
                        If rowSplit.Length > 1 Then

                            Dim ssn As String = rowSplit(0)
                            Dim employeeId As String = rowSplit(1)

                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                errorsFound = True

                                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, employeeId, String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn), errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, employeeId)
                            End If

                            ' Ids are compared after trimming, with a linear list search. The SSN
                            ' and id checks are independent, so one line can record two errors.
                            If importFileIdsList.Contains(employeeId.Trim) Then
                                errorsFound = True
                                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, employeeId, String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, employeeId), errorDict)
                            Else
                                importFileIdsList.Add(employeeId.Trim)
                            End If

                        End If
                    End While

                Catch ex As Exception
                    Throw
                Finally
                    ' Close here and the disposal by Using both release the same reader.
                    IdSsnStreamReader.Close()
                End Try
            End Using
            Return errorsFound
        End Function

        ''' <summary>
        ''' Writes one header row, then one row per summary item, each with seven tab-separated
        ''' columns. If any person, school, paycode or department id is missing from its dictionary,
        ''' the lookup throws KeyNotFoundException.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem),
                                           ByRef deptsDict As Generic.Dictionary(Of Integer, Department),
                                           ByRef paycodesDict As Generic.Dictionary(Of Integer, PayCode),
                                           ByRef personSsnudfDict As Generic.Dictionary(Of Integer, SSN_Key),
                                           ByVal useUdf As Boolean)

            Me._outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", "Employee Key", "EmployeeName", "SchoolCode", "Pay Code", "Department", "ST HRS", "OT Hrs", vbTab, Environment.NewLine)


            For Each tcItem As TCSummaryHoursByPayCodeItem In timeCardSummary
                If useUdf Then
                    ' FormatNumber with 4 digits gives, for example, 7.5 as "7.5000", with
                    ' grouping separators taken from the current culture.
                    Me._outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", personSsnudfDict(tcItem.PersonID).Key, tcItem.PersonName, Me._schoolsDict(tcItem.SchoolID).Code, paycodesDict(tcItem.Paycode).PayCodeName, deptsDict(tcItem.DepartmentID).DepartmentName, FormatNumber(tcItem.STHours, 4), FormatNumber(tcItem.OTHours, 4), vbTab, Environment.NewLine)
                Else
                    Me._outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", personSsnudfDict(tcItem.PersonID).SSN, tcItem.PersonName, Me._schoolsDict(tcItem.SchoolID).Code, paycodesDict(tcItem.Paycode).PayCodeName, deptsDict(tcItem.DepartmentID).DepartmentName, FormatNumber(tcItem.STHours, 4), FormatNumber(tcItem.OTHours, 4), vbTab, Environment.NewLine)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Nets each account's rows into a single signed amount and builds the numbered entries for
        ''' the workbook. The loop flushes an account when the next account starts, and the block
        ''' after the loop flushes the last one, so the two must be changed together.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try

                Dim journalData As List(Of Data.GLJournalSummaryInfo) = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim crossRef As Generic.Dictionary(Of String, String) = Nothing
                ' An absent or empty section gives an empty map, which leaves every account number
                ' as it is.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    crossRef = _iniDictionary("[GLAcctCrossRef]")
                Else
                    crossRef = New Dictionary(Of String, String)
                End If

                Dim amt1 As Decimal = 0D
                Dim amt2 As Decimal = 0D
                Dim accountNbr As String = String.Empty
                Dim dataRow As Boolean = False
                Dim outputValue As Decimal
                Dim prevType As Integer

                Dim outputList As New List(Of GlOutputFields)
                Dim counter As Integer = 0
                Dim tracking1 As String

                Dim transactionRef As String = String.Empty

                Dim descriptionText As String

                'Ensure processing in Gl Acct order
                journalData.Sort(AddressOf Data.GLJournalSummaryInfo.CompareByGlAccountNumber)
                For Each rowInfo As Data.GLJournalSummaryInfo In journalData

                    '-------------------------------------------
                    'If Dr/Cr previously  and the acct nbr has changed output data
                    tracking1 = rowInfo.GlAccountNumber
                    ' The first row finds accountNbr empty, so nothing is flushed yet. The
                    ' comparison is case-sensitive, so "A-1" and "a-1" count as separate accounts.
                    If Not String.IsNullOrEmpty(accountNbr) AndAlso String.Compare(tracking1, accountNbr, False) <> 0 Then

                        ' The cross-reference is looked up by the lowercased account, and the
                        ' mapped value replaces it before it becomes the description text.
                        If crossRef.ContainsKey(accountNbr.ToLower) Then
                            accountNbr = crossRef(accountNbr.ToLower)
                        End If

                        'If debtor amt < 0 then it is an expense
                        If amt2 < Decimal.Zero Then
                            amt1 += System.Math.Abs(amt2)
                            amt2 = Decimal.Zero

                            'Expense Out
                        ElseIf amt1 < Decimal.Zero Then
                            amt2 += System.Math.Abs(amt1)
                            amt1 = Decimal.Zero
                        End If

                        'Ledger Expects to see Debit - Asset | Expense as negative numbers
                        'Credit - Liability | Equity | Income as positive Numbers
                        If prevType = -1 Then 'Expense
                            'could be negative to positive
                            If amt1 > Decimal.Zero Then
                                outputValue = amt1 * -1
                            Else
                                outputValue = amt2
                            End If
                        ElseIf amt2 > Decimal.Zero Then
                            outputValue = amt2
                        Else
                            outputValue = amt1 * -1
                        End If

                        outputValue = outputValue * -1

                        ' Accounts that net to zero on both sides produce no entry and do not
                        ' advance the counter.
                        If amt2 <> Decimal.Zero OrElse amt1 <> Decimal.Zero Then

                            ' Hyphens are removed from the (possibly mapped) account, so
                            ' "10-200-300" becomes "10200300".
                            descriptionText = Replace(accountNbr, "-", "").Trim

                            ' Transaction numbers go up in steps of 20, so the first is
                            ' "'0000000020" and the second is "'0000000040".
                            counter += 20

                            Dim gl As New GlOutputFields(BATCH_NBR,
                                                         JOURNAL_ID,
                                                         "'" & counter.ToString("0000000000"),
                                                         transactionRef,
                                                         String.Format("Zalnevel - {0} {1}", _endDate.ToString("MMM"), _endDate.ToString("yyyy")),
                                                         outputValue.ToString("#0.00"),
                                                         "'" & descriptionText)
                            outputList.Add(gl)
                        End If

                        amt1 = Decimal.Zero
                        amt2 = Decimal.Zero
                    End If

                    ' These take the values of the current row, so after a flush the reference and
                    ' type that get emitted are those of the last row of the account in sort
                    ' order.
                    prevType = rowInfo.GlaccountType
                    accountNbr = tracking1
                    transactionRef = rowInfo.GlDescription
                    ' Debit rows add to amt1, and every other type adds to amt2.
                    If rowInfo.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then  'debit
                        amt1 += rowInfo.Amount
                    Else
                        amt2 += rowInfo.Amount
                    End If

                    ' This marks that at least one row was seen. An empty journal skips the final
                    ' flush and leaves the list empty.
                    dataRow = True
                Next


                'output last row
                If dataRow Then

                    If crossRef.ContainsKey(accountNbr.ToLower) Then
                        accountNbr = crossRef(accountNbr.ToLower)
                    End If

                    'If debtor amt < 0 then it is an expense
                    If amt2 < 0 Then
                        amt1 += System.Math.Abs(amt2)
                        amt2 = Decimal.Zero

                        'Expense Out
                    ElseIf amt1 < 0 Then
                        amt2 += System.Math.Abs(amt1)
                        amt1 = Decimal.Zero
                    End If

                    'Ledger Expects to see Debit - Asset | Expense as negative numbers
                    'Credit - Liability | Equity | Income as positive Numbers
                    If prevType = -1 Then 'Expense
                        'could be negative to positive
                        If amt1 > Decimal.Zero Then
                            outputValue = amt1 * -1
                        Else
                            outputValue = amt2

                        End If
                    ElseIf amt2 > Decimal.Zero Then
                        outputValue = amt2
                    Else
                        outputValue = amt1 * -1
                    End If

                    outputValue = outputValue * -1

                    If amt2 <> Decimal.Zero OrElse amt1 <> Decimal.Zero Then
                        descriptionText = Replace(accountNbr, "-", "").Trim
                        counter += 20

                        Dim gl As New GlOutputFields(BATCH_NBR,
                                                     JOURNAL_ID,
                                                     "'" & counter.ToString("0000000000"),
                                                     transactionRef,
                                                     String.Format("Zalnevel - {0} {1}", _endDate.ToString("MMM"), _endDate.ToString("yyy")),
                                                     outputValue.ToString("#0.00"),
                                                     "'" & descriptionText)
                        outputList.Add(gl)
                    End If
                End If

                'build new files
                LoadExcelSheets(outputList)

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Creates or reuses the two sheets, clears and refills them, protects the workbook and
        ''' saves it to folder\filename. The header sheet is filled before the details sheet.
        ''' </summary>
        Private Sub LoadExcelSheets(ByVal glEntries As List(Of GlOutputFields))
            Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing
            Dim xlWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim xlSheetHeader As Microsoft.Office.Interop.Excel.Worksheet
            Dim xlSheetDetails As Microsoft.Office.Interop.Excel.Worksheet = Nothing

            Try
                Dim targetFile As String = String.Format("{0}\{1}", _folderName, _filename)
                ' xlApp and xlWb start as Nothing and are used right after this call, so the
                ' helper has to supply them.
                EtlSharedClass.SetupGenericExcelWorkbook(xlApp, xlWb, targetFile)

                If EtlSharedOpsClass.DoesSheetExist("Journal_Headers", xlWb) Then
                    xlSheetHeader = DirectCast(xlWb.Worksheets("Journal_Headers"), Microsoft.Office.Interop.Excel.Worksheet)
                Else
                    xlSheetHeader = DirectCast(xlWb.Worksheets.Add(), Microsoft.Office.Interop.Excel.Worksheet)
                    xlSheetHeader.Name = "Journal_Headers"
                End If
                xlSheetHeader.Activate()
                ' Clearing a reused sheet stops rows from an earlier, longer run from remaining
                ' below the new data.
                xlSheetHeader.Cells.Clear()
                LoadHeader(xlSheetHeader, xlWb)

                If EtlSharedOpsClass.DoesSheetExist("Journal_Details", xlWb) Then
                    xlSheetDetails = DirectCast(xlWb.Worksheets("Journal_Details"), Microsoft.Office.Interop.Excel.Worksheet)
                Else
                    xlSheetDetails = DirectCast(xlWb.Sheets.Add(), Microsoft.Office.Interop.Excel.Worksheet)
                    xlSheetDetails.Name = "Journal_Details"
                End If

                xlSheetDetails.Activate()
                xlSheetDetails.Cells.Clear()
                LoadDetails(xlSheetDetails, glEntries, xlWb)
                ' Protection is applied only after both sheets are written.
                xlWb.Protect()

                ' xlWorkbookNormal saves in the workbook format selected by that Excel enum value,
                ' whatever the extension of targetFile.
                xlWb.SaveAs(targetFile, Microsoft.Office.Interop.Excel.XlFileFormat.xlWorkbookNormal)

                MessageBox.Show(String.Format("Results successfully saved to {0}", targetFile), "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                Throw
            Finally
                ' This runs on success and on failure alike. The header sheet is not passed to the
                ' cleanup.
                EtlSharedClass.CleanupExcelComObjectAfterError(xlApp, xlWb, xlSheetDetails)
            End Try
        End Sub

        ''' <summary>
        ''' Row 1 holds the column titles and the data starts at row 2. When the loop ends,
        ''' currentExcelRow is one past the last written row.
        ''' </summary>
        Private Sub LoadDetails(ByVal xlSheetDetails As Microsoft.Office.Interop.Excel.Worksheet, ByVal glEntries As List(Of GlOutputFields), ByRef xlWb As Microsoft.Office.Interop.Excel.Workbook)
            Dim currentExcelRow As Integer
            Dim ExcelRng As Microsoft.Office.Interop.Excel.Range

            Try
                xlSheetDetails.Cells(1, 1) = "BATCHNBR"
                xlSheetDetails.Cells(1, 2) = "JOURNALID"
                xlSheetDetails.Cells(1, 3) = "TRANSNBR"
                xlSheetDetails.Cells(1, 4) = "TRANSDESC"
                xlSheetDetails.Cells(1, 5) = "TRANSREF"
                xlSheetDetails.Cells(1, 6) = "TRANSAMT"
                xlSheetDetails.Cells(1, 7) = "ACCTID"

                currentExcelRow = 2
                For Each gl As GlOutputFields In glEntries
                    xlSheetDetails.Cells(currentExcelRow, 1) = gl.BatchNum
                    xlSheetDetails.Cells(currentExcelRow, 2) = gl.JournalId
                    xlSheetDetails.Cells(currentExcelRow, 3) = gl.TransNbr
                    xlSheetDetails.Cells(currentExcelRow, 4) = gl.TransDesc
                    xlSheetDetails.Cells(currentExcelRow, 5) = gl.TransRef
                    xlSheetDetails.Cells(currentExcelRow, 6) = gl.TransAmt
                    xlSheetDetails.Cells(currentExcelRow, 7) = gl.AcctId
                    currentExcelRow += 1
                Next

                'Format the data Excel sheet
                xlSheetDetails.Columns.EntireColumn.AutoFit()

                'Define the excel xlwb as a table
                ExcelRng = xlSheetDetails.Range("A1", String.Format("G{0}", currentExcelRow - 1))
                ' Adds a workbook-level name that matches the sheet name and covers the titles and
                ' the data.
                xlWb.Names.Add("Journal_Details", ExcelRng)

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one title row and one fixed data row. The batch and journal values match those in
        ''' every detail row.
        ''' </summary>
        Private Sub LoadHeader(ByRef xlSheetHeader As Microsoft.Office.Interop.Excel.Worksheet, ByRef xlWb As Microsoft.Office.Interop.Excel.Workbook)
            Dim ExcelRng As Microsoft.Office.Interop.Excel.Range

            Try
                xlSheetHeader.Cells(1, 1) = "BATCHID"
                xlSheetHeader.Cells(1, 2) = "BTCHENTRY"
                xlSheetHeader.Cells(1, 3) = "SRCELEDGER"
                xlSheetHeader.Cells(1, 4) = "SRCETYPE"
                xlSheetHeader.Cells(1, 5) = "SWEDIT"
                xlSheetHeader.Cells(1, 6) = "SWREVERSE"
                xlSheetHeader.Cells(1, 7) = "JRNLDESC"
                xlSheetHeader.Cells(1, 8) = "JRNLQTY"

                xlSheetHeader.Cells(2, 1) = BATCH_NBR
                xlSheetHeader.Cells(2, 2) = JOURNAL_ID
                xlSheetHeader.Cells(2, 3) = "GL"
                xlSheetHeader.Cells(2, 4) = "RB"
                xlSheetHeader.Cells(2, 5) = "0"
                xlSheetHeader.Cells(2, 6) = "0"
                xlSheetHeader.Cells(2, 7) = ""
                xlSheetHeader.Cells(2, 8) = "0"

                'Format the header Excel sheet
                xlSheetHeader.Columns.EntireColumn.AutoFit()

                'Define the range as a table
                ExcelRng = xlSheetHeader.Range("A1", "H2")
                xlWb.Names.Add("Journal_Headers", ExcelRng)

            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

    End Class
End Namespace
