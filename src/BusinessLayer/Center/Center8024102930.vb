' Builds one region's extract file for a date range, either a tab-separated payroll hours file or
' a comma-separated general ledger summary, and saves it to the folder and file name given to the
' constructor. ProcessExtract is the only entry point: it creates the shared output StringBuilder
' and then calls the payroll or ledger routine that fills it. The payroll path resolves each
' person's output key from the region's INI settings and checks it against an optional verify
' file. Any problems are collected in a shared error dictionary, and if any is fatal, the error
' report is written to the extract path in place of the output. The ledger path nets debit and
' credit totals per account, applies INI account cross-references, and then moves the region's
' posting limit forward.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports System.Text

Namespace BusinessLayer.Center
    Friend NotInheritable Class Center8024102930

#Region "Private Global Variables"

        Private ReadOnly _regionId As Integer
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Combined as folder\filename in the constructor; the payroll output, the payroll error
        ''' report and the ledger output are all written to this one path.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' 1 Jan 1900 is the default when no range is supplied; it is passed unchanged to the time
        ''' card and journal loaders.
        ''' </summary>
        Private ReadOnly _startDate As DateTime = New DateTime(1900, 1, 1)
        Private ReadOnly _endDate As DateTime = New DateTime(1900, 1, 1)
        ''' <summary>
        ''' Created anew on every ProcessExtract call, so it stays Nothing until that method runs
        ''' and each run starts with an empty buffer.
        ''' </summary>
        Private _outputDataSb As StringBuilder
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Only created on the payroll branch; the payroll validators and error output all add to
        ''' this same instance.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Keyed by school ID; the validators receive it, and BuildPayrollOutputFile reads each
        ''' person's school Code from it.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Leaves every path empty, the dates at their defaults and _schoolsDict unloaded, so it
        ''' cannot support a working extract run.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' iniDictionary is kept by reference, so the INI sections it holds are the ones read later
        ''' by the payroll key lookups and the ledger cross-reference.
        ''' </summary>
        Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As DateTime = #1/1/1900#, Optional ByVal endDate As DateTime = #1/1/1900#, Optional ByVal regionid As Integer = 0)
            Try
                _folderName = folder.Trim()
                _filename = filename.Trim()
                _extractFilePath = $"{_folderName}\{_filename}"

                _folderName = folder.Trim()
                _filename = filename.Trim()
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                ' All schools are loaded here, at construction, whichever usage is later
                ' processed.
                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

#Region "Publicly Exposed Methods"

        Public Sub ProcessExtract()
            Try
                '... Instantiate an output data StringBuilder object 
                _outputDataSb = New StringBuilder(1000000)
                ' Any usage other than Payroll or General_Ledger leaves the buffer empty and
                ' writes no file.
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' The posting limit update below runs even when SaveDataToFile returns False;
                    ' for example, an end date of 31 March sets the limit to 1 April.
                    If FileHelper.SaveDataToFile(_outputDataSb.ToString(), _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    End If
                    '... Set the ledger posting limit to the day after the overall end date of the extract run
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub
#End Region

#Region "Private Methods"

#Region "Process Payroll Methods"

        ''' <summary>
        ''' Every check runs before any output is built, and each check only raises fatalError, so
        ''' one run reports all detected errors together rather than stopping at the first. The
        ''' message-box exits write no file at all.
        ''' </summary>
        Private Sub ProcessPayroll()
            Dim fatalError As Boolean = False
            Try
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)
                ' Filtering happens before the count check, so a range whose cards are all flagged
                ' to skip is treated as having no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If
                '... Now check that the [PayrollRegion] has an emplolyeekey in the CorporateV10.txt File.  Should be ssn or udf3, udf4, udf5, udf6, udf7, udf8 or udf9
                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                ' A missing or blank employeekey aborts the run before any dictionaries are loaded
                ' or any file is written.
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show("CorporateV10.txt for this region is missing the required 'employeekey'." & Environment.NewLine & "Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
                ' Chooses between the looked-up Key and the SSN when BuildPayrollOutputFile writes
                ' each row.
                Dim useUdf As Boolean = False
                Dim ssnKeyDictionary As Dictionary(Of Integer, SSN_Key)
                Dim paycodeDictionary As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary()
                Dim deptsDictionary As Dictionary(Of Integer, Department) = Departments.LoadDepartmentDictionary()
                ' The comparison ignores case. "ZalnevelSSN" writes the SSN as the output key.
                ' Every other employee key value sets useUdf, so the output uses the looked-up Key
                ' instead.
                If String.Compare(employeeKey.Trim(), "ZalnevelSSN", True) <> 0 Then
                    ' ZalnevelIDNum gets a loader that works from person IDs; any other non-SSN
                    ' value is passed on to the UDF loader as the field to read.
                    If String.Compare(employeeKey.Trim(), "ZalnevelIDNum", True) = 0 Then
                        ssnKeyDictionary = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        ssnKeyDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    End If
                    useUdf = True
                    ' The key validation runs in every non-SSN case, whether or not a verify file
                    ' is configured.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, ssnKeyDictionary, _schoolsDict, _payrollErrorDict, 1000) Then
                        fatalError = True
                    End If
                    '... Now load up data in the verifyfilepath in the CorporateV10.txt File
                    Dim verifyfilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim()
                    ' A blank verifyfilepath skips the SSN check and the cross-check against the
                    ' verify file for non-SSN keys.
                    If verifyfilePath.Trim.Length > 0 Then
                        If Not IO.File.Exists(verifyfilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyfilePath}." & Environment.NewLine & "Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                        ' SSN errors are only checked here when a verify file exists, because the
                        ' SSNs are needed to match its rows.
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(ssnKeyDictionary, _schoolsDict, _payrollErrorDict) Then
                            fatalError = True
                        End If
                        Dim verifyEmployeeKeySsnDictionary As New Dictionary(Of String, String)
                        ' Fills the SSN-to-key map from the verify file and flags duplicates; that
                        ' map is then compared with the keys loaded from the database.
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(verifyEmployeeKeySsnDictionary, verifyfilePath, _payrollErrorDict, employeeKey) Then
                            fatalError = True
                        End If
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, verifyEmployeeKeySsnDictionary, ssnKeyDictionary, _schoolsDict, _payrollErrorDict, "-") Then
                            fatalError = True
                        End If
                    End If
                Else

                    ' In SSN mode the same UDF loader receives the employeekey value, and only SSN
                    ' errors are checked, without a verify file.
                    ssnKeyDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(ssnKeyDictionary, _schoolsDict, _payrollErrorDict) Then
                        fatalError = True
                    End If
                End If
                '... Check if there are any fatal errors 
                If fatalError Then
                    Dim message As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    ' The error report takes the place of the extract, so an existing file at this
                    ' path carries errors rather than payroll data after a failed run.
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, message)
                    Exit Sub
                End If
                BuildPayrollOutputFile(timeCardSummary, deptsDictionary, paycodeDictionary, ssnKeyDictionary, useUdf)
                If FileHelper.SaveDataToFile(_outputDataSb.ToString(), _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when the verify file has any duplicate SSN or duplicate key. The first
        ''' SSN-to-key pair read is kept, and later duplicates are only logged to errorDict. Lines
        ''' with fewer than two values are skipped; this includes blank lines, which split into one
        ''' empty element.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), ByVal filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), ByVal employeeKey As String) As Boolean
            Dim fatalError As Boolean
            Dim regexForWhiteSpace As Regex = New Regex("\s+")
            '... List to hold all of the file employee keys 
            Dim keyList As New List(Of String)
            Using clientStreamReader As System.IO.StreamReader = New System.IO.StreamReader(filePath)
                Try
                    ' Read each record until the end of file is reached (clientStreamReader.Peek() = -1)
                    While clientStreamReader.Peek <> -1
                        '... Remove all multiple whitespace between data values so that data file elements can simply be split by a space 
                        Dim lineElements() As String = Split(regexForWhiteSpace.Replace(clientStreamReader.ReadLine(), " ").Trim, " ")
                        '... Check that there are at least two data elements [ssn, employeekeyid]
                        If lineElements.Length > 1 Then
                            ' After whitespace is collapsed, "123   ABC 9" splits into three
                            ' values: SSN "123", key "ABC", and "9", which is ignored.
                            Dim ssn As String = lineElements(0)
                            Dim employeekeyId As String = lineElements(1)
                            '... Check if SSN is present and not duplicated
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                fatalError = True
                                '... Log this error to the _payrollErrorDict dictionary 
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeekeyId, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                '... Add it to the dictionary
                                importSsnKeyDictionary.Add(ssn, employeekeyId)
                            End If
                            '... Now check that proc ID is not duplicated
                            If keyList.Contains(employeekeyId.Trim()) Then
                                fatalError = True
                                '... Log this error to the _payrollErrorDict dictionary 
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeekeyId, $"{employeeKey} {employeekeyId} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                '... Add the proc id to the key list
                                keyList.Add(employeekeyId.Trim())
                            End If
                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    '... Closes the text file once all data has been retrieved 
                    clientStreamReader.Close()
                End Try
            End Using
            Return fatalError
        End Function

        ''' <summary>
        ''' Writes a header line and then one tab-separated row per summary item, with hours
        ''' formatted to four decimal places. Every dictionary lookup uses the indexer, so a person,
        ''' school, pay code or department missing from its dictionary raises KeyNotFoundException
        ''' and the file is not saved.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef deptsDict As Dictionary(Of Integer, Department), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByVal useUdf As Boolean)
            '... Start the output file creation 
            _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", "Employee Key", "EmployeeName", "SchoolCode", "Pay Code", "Department", "ST HRS", "OT Hrs", vbTab, Environment.NewLine)
            For Each person As TCSummaryHoursByPayCodeItem In timeCardSummary
                If useUdf Then
                    ' Uses the resolved Key from the INI-selected source rather than the SSN.
                    _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", personSsnudfDict(person.PersonID).Key, person.PersonName, _schoolsDict(person.SchoolID).Code, paycodesDict(person.Paycode).PayCodeName, deptsDict(person.DepartmentID).DepartmentName, FormatNumber(person.STHours, 4), FormatNumber(person.OTHours, 4), vbTab, Environment.NewLine)
                Else
                    _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", personSsnudfDict(person.PersonID).SSN, person.PersonName, _schoolsDict(person.SchoolID).Code, paycodesDict(person.Paycode).PayCodeName, deptsDict(person.DepartmentID).DepartmentName, FormatNumber(person.STHours, 4), FormatNumber(person.OTHours, 4), vbTab, Environment.NewLine)
                End If
            Next
        End Sub

#End Region

#Region "Process General Ledger methods"

        ''' <summary>
        ''' One output line of the ledger extract: the account, after any cross-reference, with its
        ''' summed signed amount and the region code of the first record stored under it.
        ''' </summary>
        Public Class GlItem

            Public Property Account As String
            Public Property Amount As Decimal
            Public Property Region As String

            Public Sub New()

            End Sub

            Public Sub New(ByVal acct As String, ByVal amt As Decimal, ByVal reg As String)

                Account = acct
                Amount = amt
                Region = reg

            End Sub

        End Class

        ''' <summary>
        ''' Walks the journal summary records in the order the loader returns them. Each record's
        ''' debit or credit is held until the next record arrives, then turned into a signed amount
        ''' and added to glInfoDict under its account. The amounts held for the last record are
        ''' flushed after the loop. The finished lines are sorted and appended to the shared buffer.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Dim glInfoDict As New Dictionary(Of String, GlItem)
            Dim debitCredit As Integer
            Try
                Dim summaryList As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim crossRefDictionary As Dictionary(Of String, String)
                ' A missing or empty [GLAcctCrossRef] section gives an empty map, so account
                ' numbers pass through unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    crossRefDictionary = _iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    crossRefDictionary = New Dictionary(Of String, String)
                End If
                Dim debit As Decimal = 0
                Dim credit As Decimal = 0
                Dim fromRegionCode As String = String.Empty
                Dim fromGlAcct As String = String.Empty
                Dim lineExists As Boolean = False
                For Each glRecord As GLJournalSummaryInfo In summaryList
                    ' This string puts the current region in front of the previous combined
                    ' account, so it is always longer than fromGlAcct. As a result, every record
                    ' after the first flushes the one before it, and totals per account build up
                    ' in glInfoDict instead.
                    Dim nextGlAcct As String = $"{glRecord.RegionCode.Trim()}-{fromGlAcct.Trim()}"
                    If Not String.IsNullOrEmpty(fromGlAcct) Then
                        If String.Compare(nextGlAcct, fromGlAcct, False) <> 0 Then
                            ' The lookup uses the lower-cased "region-account" string, and a match
                            ' replaces the whole account text that is written out and used as the
                            ' key.
                            If crossRefDictionary.ContainsKey(fromGlAcct.ToLower()) Then
                                fromGlAcct = crossRefDictionary.Item(fromGlAcct.ToLower())
                            End If
                            ' A negative total is moved to the other side as a positive value; for
                            ' example, debit 0 and credit -40 become debit 40 and credit 0.
                            If credit < 0 Then
                                debit += Math.Abs(credit)
                                credit = 0
                            ElseIf debit < 0 Then
                                credit += Math.Abs(debit)
                                debit = 0
                            End If
                            Dim amount As Decimal
                            ' debitCredit holds the type of the record being flushed, because it
                            ' is reassigned only after the flush. Once the final negation is
                            ' applied, both branches give debits as positive and credits as
                            ' negative: debit 40 becomes 40, and credit 25 becomes -25.
                            If debitCredit = -1 Then
                                If debit > 0 Then
                                    amount = debit * -1D
                                Else
                                    amount = credit
                                End If
                            ElseIf credit > 0 Then
                                amount = credit
                            Else
                                amount = debit * -1D
                            End If
                            amount = amount * -1D
                            ' Zero results are dropped, so an account whose held amounts come to
                            ' zero adds no line.
                            If amount <> 0 Then
                                ' Accounts that share a cross-reference target are merged into one
                                ' GlItem, which keeps the region of the first record added.
                                If glInfoDict.ContainsKey(fromGlAcct) Then
                                    glInfoDict(fromGlAcct).Amount += amount
                                Else
                                    Dim glItem As New GlItem(fromGlAcct, amount, fromRegionCode)
                                    glInfoDict.Add(fromGlAcct, glItem)
                                End If
                            End If
                            debit = 0
                            credit = 0
                        End If
                    End If
                    ' Sets the held state to the current record, ready for the next iteration or
                    ' the flush after the loop.
                    debitCredit = glRecord.GlaccountType
                    fromGlAcct = $"{glRecord.RegionCode.Trim()}-{glRecord.GlAccountNumber.Trim()}"
                    fromRegionCode = glRecord.RegionCode.Trim()
                    If glRecord.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debit += glRecord.Amount
                    Else
                        credit += glRecord.Amount
                    End If
                    lineExists = True
                Next
                ' Flushes the last held record with the same netting and sign rules; an empty
                ' summary list skips it, and an empty file is then saved.
                If lineExists Then
                    If crossRefDictionary.ContainsKey(fromGlAcct.ToLower()) Then
                        fromGlAcct = crossRefDictionary.Item(fromGlAcct.ToLower())
                    End If
                    If credit < 0 Then
                        debit += Math.Abs(credit)
                        credit = 0
                    ElseIf debit < 0 Then
                        credit += Math.Abs(debit)
                        debit = 0
                    End If
                    Dim amount As Decimal
                    If debitCredit = -1 Then
                        If debit > 0 Then
                            amount = debit * -1D
                        Else
                            amount = credit
                        End If
                    ElseIf credit > 0 Then
                        amount = credit
                    Else
                        amount = debit * -1D
                    End If
                    amount = amount * -1D
                    If amount <> 0 Then
                        If glInfoDict.ContainsKey(fromGlAcct) Then
                            glInfoDict(fromGlAcct).Amount += amount
                        Else
                            Dim glItem As New GlItem(fromGlAcct, amount, fromRegionCode)
                            glInfoDict.Add(fromGlAcct, glItem)
                        End If
                    End If
                End If
                Dim outputRecords As List(Of String) = New List(Of String)
                For Each kvp As KeyValuePair(Of String, GlItem) In glInfoDict
                    ' Amounts use "#0.00", so -25 becomes "-25.00" and 0.5 becomes "0.50".
                    outputRecords.Add($"{kvp.Key},{kvp.Value.Amount.ToString("#0.00")},{kvp.Value.Region}")
                Next
                ' Each line begins with the account text, so the default string sort orders the
                ' output by account.
                outputRecords.Sort()
                For Each record As String In outputRecords
                    _outputDataSb.AppendFormat(record + Environment.NewLine)
                Next
            Catch ex As Exception
                Throw
            End Try
        End Sub
#End Region

#End Region

    End Class
End Namespace
