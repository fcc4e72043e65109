' Builds one text extract in an in-memory buffer and saves it to the folder and file name given to
' the constructor, taking a payroll or general ledger path by the usage passed in. The constructor
' keeps the caller's settings dictionary, date range and region, and loads the school lookup that
' both paths read. ProcessExtract is the entry point. The payroll path checks the company code,
' the time cards and the employee keys, then writes either an error report or a comma-separated
' file. The ledger path writes tab-separated account totals and then deposit lines, saves them,
' and passes the day after the end date to UpdateLedgerPostingLimit.
#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

#Region " Imports Statements "

Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports CorporateV10.BusinessLayer.Administration
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports CorporateV10.Support.AppSettingsHelper

#End Region

Namespace BusinessLayer.Center

    ''' <summary>
    ''' Holds one extract run's settings in read-only fields set by the parameterized constructor;
    ''' the output buffer and the payroll error lookup are rebuilt on each ProcessExtract call.
    ''' </summary>
    Friend NotInheritable Class Center4450700034

#Region " Fields "

        '-----------------------------------------------------------------------------------------------------------------------------
        ' Class Level Variables
        '-----------------------------------------------------------------------------------------------------------------------
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Built once as folder and file joined with a backslash; both the saved extract and the
        ''' payroll error report go to this path.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' Date = Nothing is DateTime.MinValue, which is also what an omitted optional date
        ''' argument gives.
        ''' </summary>
        Private ReadOnly _startDate As Date = Nothing
        Private ReadOnly _endDate As Date = Nothing
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' Outer keys are section names written with their brackets, such as "[GLAcctCrossRef]";
        ''' the inner keys read here are looked up in lower case.
        ''' </summary>
        Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Created only on the payroll path, so it stays Nothing for a ledger run.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Keyed by school ID; both paths use it to turn EtlSharedClass.LoginSchool into a school
        ''' code.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)
        Private _outputDataSB As StringBuilder
#End Region

#Region " Constructors "

        ''' <summary>
        ''' Leaves every field at its default, including no school lookup, so ProcessExtract needs
        ''' the other constructor.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' The settings dictionary is stored by reference, so this class and the caller share one
        ''' instance.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent,
                       ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                       Optional startDate As Date = Nothing, Optional endDate As Date = Nothing,
                       Optional regionid As Integer = 0)
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                ' For example, folder " C:\out " and filename "gl.txt " give "C:\out\gl.txt".
                _extractFilePath = $"{_folderName}\{_filename}"
                _folderName = folder.Trim
                _filename = filename.Trim
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                ' Failures here, as everywhere in this class, are rethrown to the caller
                ' unchanged.
                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
            Catch ex As Exception
                Throw
            End Try

        End Sub

#End Region

#Region " General Routines "

        Public Sub ProcessExtract()
            Try
                ' A fresh buffer with room for a million characters on every call, so a second run
                ' never appends to the first run's output.
                _outputDataSB = New StringBuilder(1000000)
                If _targetUsage = UsageContent.Payroll Then
                    ' The login school must be in the school lookup, or the indexer throws before
                    ' any payroll work starts.
                    Dim loginSchoolCode As String = _schoolsDict(EtlSharedClass.LoginSchool).Code

                    ' This only confirms that a company code exists for the login school;
                    ' BuildPayrollOutputFile reads it again.
                    Dim companyCode As String = _
                        INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]",
                                                               loginSchoolCode.ToLower, _iniDictionary).Trim
                    If companyCode Is Nothing OrElse companyCode.Length = 0 Then _
                        Throw New Exception("[ADPCompanyCode] not found for school code " & loginSchoolCode)

                    ' A new error lookup for each payroll run, which the checks below fill and
                    ' OutputErrorInformation writes out.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' The ledger rows already end in a newline, so this leaves one blank line
                    ' between the ledger section and the deposit section.
                    _outputDataSB.Append(Environment.NewLine)
                    ProcessDepositReports()
                    ' The success message appears only when SaveDataToFile returns True.
                    If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' Runs whether or not the save reported success, passing the day after
                    ' _endDate.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Private Sub ProcessPayroll()
            Try
                'get the time cards to process
                Dim tcSummaryHoursByPayCodeItemBindingList As BindingList(Of TCSummaryHoursByPayCodeItem) =
                    TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)
                ' Skip-flagged cards are removed first, so the school filter and the empty check
                ' below see only the cards that are left.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(tcSummaryHoursByPayCodeItemBindingList, _iniDictionary)

                'remove time cards for schools other than login school
                For index As Integer = tcSummaryHoursByPayCodeItemBindingList.Count - 1 To 0 Step -1
                    ' Walking from the last index down means RemoveAt only shifts items that have
                    ' already been visited.
                    Dim timecardInfo As TCSummaryHoursByPayCodeItem = tcSummaryHoursByPayCodeItemBindingList(index)
                    If timecardInfo.PrimarySchoolID <> EtlSharedClass.LoginSchool Then
                        tcSummaryHoursByPayCodeItemBindingList.RemoveAt(index)
                    End If
                Next

                ' With no cards left the run ends here and no file is written.
                If tcSummaryHoursByPayCodeItemBindingList.Count = 0 Then
                    MessageBox.Show($"No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' A False result ends the run without a message from this method.
                If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then Exit Sub
                ' The setting is read from a section named after the payroll region code, for
                ' example "[PayrollRegion3]" when that code is 3.
                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue(
                                          $"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]",
                                          "employeekey", _iniDictionary)

                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' Pay codes are loaded before the key checks, although only BuildPayrollOutputFile
                ' uses them.
                Dim payCodeDict As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
                ' Starts False; each check below can set it, and none of them stops the others, so
                ' every error is recorded before the run decides what to write.
                Dim foundErrorFlag As Boolean

                ' The employee key picks one of three paths, compared without regard to case.
                ' ZalnevelSSN checks SSNs only and never reads the verify file. ZalnevelIDNum keys
                ' people by their IDs. Any other value is passed through as the name of the field
                ' holding the key.
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(tcSummaryHoursByPayCodeItemBindingList)
                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, tcSummaryHoursByPayCodeItemBindingList)
                    End If
                    ' A True result means key errors were recorded in _payrollErrorDict.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        foundErrorFlag = True
                    End If

                    ' The verify file is optional; when this setting is blank, the SSN check, the
                    ' verify file load and the UDF check are all skipped.
                    Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue(
                        $"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]",
                        "verifyfilepath",
                        _iniDictionary).Trim
                    If verifyFilePath.Trim.Length > 0 Then
                        ' A path that is set but not found ends the run without writing the error
                        ' report, even if key errors are already recorded.
                        If Not File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If

                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict,
                            _schoolsDict, _payrollErrorDict) Then foundErrorFlag = True

                        Dim importSSNToKeyDictionary As New Dictionary(Of String, String)
                        ' Fills importSSNToKeyDictionary from the verify file and returns True
                        ' when that file holds a duplicate SSN or a duplicate key.
                        If LoadEmployeeKeyPayrollImportSSNToKeyDictionary(importSSNToKeyDictionary,
                                                                          verifyFilePath, _payrollErrorDict, employeeKey) Then
                            foundErrorFlag = True
                        End If

                        ' Compares the time cards' people against what the verify file maps, using
                        ' the lookups built above.
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, tcSummaryHoursByPayCodeItemBindingList,
                                importSSNToKeyDictionary, personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                            foundErrorFlag = True
                        End If
                    End If
                Else
                    ' The ZalnevelSSN path builds the same kind of lookup but checks only SSNs and
                    ' never opens the verify file.
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, tcSummaryHoursByPayCodeItemBindingList)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                        foundErrorFlag = True
                    End If
                End If
                ' With errors, the error report is written to the extract path instead of a
                ' payroll file, so the two never appear together.
                If foundErrorFlag Then
                    Dim msg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, msg)
                Else
                    BuildPayrollOutputFile(tcSummaryHoursByPayCodeItemBindingList, payCodeDict, personSsnudfDict, employeeKey)
                    If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Each line is trimmed and its whitespace runs collapsed to single spaces before
        ''' splitting, so "ssnA    key9  extra" gives ssnA as the SSN and key9 as the key, and the
        ''' third token is ignored.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSSNToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String,
                                                              ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
            Dim foundDupeFlag As Boolean
            Dim myRegEx As New System.Text.RegularExpressions.Regex("\s+")
            Dim ssn As String
            Dim newKey As String
            Dim tempArray() As String
            Dim newKeyList As New List(Of String)

            Using ioReader As StreamReader = New StreamReader(filePath)
                Try
                    ' Peek returns -1 at end of stream, so the loop reads every line, including
                    ' the last one without a newline.
                    Do While ioReader.Peek <> -1
                        tempArray = Split(myRegEx.Replace(ioReader.ReadLine.Trim, " "), " ")

                        ' Blank lines and lines with a single token split into fewer than two
                        ' parts and are skipped.
                        If tempArray.Length > 1 Then
                            ssn = tempArray(0)
                            newKey = tempArray(1)

                            ' On a duplicate SSN the first mapping is kept and the repeat is only
                            ' recorded as an error.
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                foundDupeFlag = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File,
                                        ssn, newKey, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, newKey)
                            End If

                            ' Keys are checked on their own and compared with case, so one line
                            ' can record both an SSN error and a key error.
                            If newKeyList.Contains(newKey.Trim) Then
                                foundDupeFlag = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File,
                                                                        ssn, newKey,
                                                                        $"{employeeKey} {newKey} is duplicated in CorporateV10.txt file.",
                                                                        errorDict)
                            Else
                                newKeyList.Add(newKey.Trim)
                            End If
                        End If
                    Loop
                Catch ex As Exception
                    Throw
                Finally
                    ioReader.Close()
                End Try
            End Using

            ' True if any duplicate of either kind was found; the filled dictionary comes back
            ' through the ByRef parameter.
            Return foundDupeFlag
        End Function

        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                   ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                   ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), employeeKey As String)
            ' An empty list writes nothing, not even the header.
            If timeCardSummary.Count = 0 Then Exit Sub
            Dim header As String = $"Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"
            ' The hours3 setting says how many "Hours 3" code and amount column pairs to add; for
            ' example, 2 appends ",Hours 3 Code,Hours 3 Amount" twice.
            Dim keyString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
            ' A blank hours setting counts as 0; any other value must be numeric.
            If keyString.Length > 0 AndAlso Not IsNumeric(keyString) Then Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            Dim hoursStringCount As Integer
            If keyString.Length = 0 Then
                hoursStringCount = 0
            Else
                hoursStringCount = Integer.Parse(keyString)
            End If
            ' hours4 works the same way for the "Hours 4" column pairs, which come after all the
            ' "Hours 3" pairs.
            keyString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
            If keyString.Length > 0 AndAlso Not IsNumeric(keyString) Then Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            Dim dblHoursStringCount As Integer
            If keyString.Length = 0 Then
                dblHoursStringCount = 0
            Else
                dblHoursStringCount = Integer.Parse(keyString)
            End If
            For i As Integer = 1 To hoursStringCount
                header &= $",Hours 3 Code,Hours 3 Amount"
            Next
            For i As Integer = 1 To dblHoursStringCount
                header &= $",Hours 4 Code,Hours 4 Amount"
            Next
            Dim loginSchoolCode As String = _schoolsDict(EtlSharedClass.LoginSchool).Code
            ' The company code check is repeated here, so this method fails on its own when the
            ' setting is missing.
            Dim companyCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", loginSchoolCode.ToLower, _iniDictionary).Trim
            If companyCode Is Nothing OrElse companyCode.Length = 0 Then Throw New Exception("[ADPCompanyCode] not found for school code " & loginSchoolCode)

            ' The header line goes into the buffer before any employee rows.
            _outputDataSB.AppendFormat("{0}{1}", header, Environment.NewLine)
            'create list of employee numbers sorted by employee number

            Dim departmentCodeToEmployeeKeyList As New List(Of String)
            Dim departmentCodeToEmployeeKeyDict As New Dictionary(Of String, String)
            ' BuildAdpGeneralOutput fills the sort key list and the dictionary from those keys to
            ' the finished row text; nothing is appended to the buffer until the sorted pass
            ' below.
            EtlSharedPayrollClass.BuildAdpGeneralOutput(timeCardSummary, _iniDictionary, loginSchoolCode,
                personSsnudfDict, paycodesDict, departmentCodeToEmployeeKeyList, departmentCodeToEmployeeKeyDict, employeeKey, _schoolsDict)
            ' Sorted with the default string comparer, so rows come out in key order whatever
            ' order the time cards had.
            departmentCodeToEmployeeKeyList.Sort()

            For Each key As String In departmentCodeToEmployeeKeyList
                ' Keys that have no entry in the dictionary are skipped.
                If departmentCodeToEmployeeKeyDict.ContainsKey(key) Then _outputDataSB.Append(departmentCodeToEmployeeKeyDict(key))
            Next


        End Sub

        ''' <summary>
        ''' Rows are totalled across consecutive items and written when the region.school.account
        ''' label changes, so the query must return items sharing an account next to each other.
        ''' The break compares that label, without regard to case. A run of items with the same
        ''' label becomes one row that carries its own region and school codes.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                Dim itemList As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim accountNumber As String = ""
                Dim accountNumberIncludingSchool As String

                Dim glAcctXRefDict As Dictionary(Of String, String)
                ' The cross-reference section is optional; an empty dictionary lets the lookups
                ' below simply miss.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAcctXRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glAcctXRefDict = New Dictionary(Of String, String)
                End If

                Dim amountDebit As Decimal = 0
                Dim amountCredit As Decimal = 0
                Dim regionCode As String = String.Empty
                Dim schoolCode As String = String.Empty
                ' Stays empty until the first item is read, so the first item never triggers a
                ' group break.
                Dim previousAcctNumber As String = String.Empty
                Dim recordProcessedFlag As Boolean = False

                ' The header row and every data row use tabs between the five columns.
                _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, vbTab)
                For Each item As GLJournalSummaryInfo In itemList
                    'process each item in the list in order by school
                    accountNumberIncludingSchool = $"{item.RegionCode}.{item.SchoolCode}.{item.GlAccountNumber}"

                    If Not String.IsNullOrEmpty(previousAcctNumber) Then
                        If String.Compare(accountNumberIncludingSchool, accountNumber, True) <> 0 Then
                            'this is a new account number
                            If glAcctXRefDict.ContainsKey(accountNumber.ToLower) Then accountNumber = glAcctXRefDict.Item(accountNumber.ToLower)

                            ' A negative total moves to the other side; for example, debit 100 and
                            ' credit -30 become debit 130 and credit 0.
                            If amountCredit < 0 Then
                                amountDebit += Math.Abs(amountCredit)
                                amountCredit = 0
                            ElseIf amountDebit < 0 Then
                                amountCredit += Math.Abs(amountDebit)
                                amountDebit = 0
                            End If
                            ' Groups that net to zero on both sides are not written; amounts are
                            ' padded to 16 digits before the point, so 130 prints as
                            ' "0000000000000130.00".
                            If amountCredit <> 0 OrElse amountDebit <> 0 Then _
                            _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", regionCode, schoolCode, accountNumber, amountDebit.ToString("#0000000000000000.00"), amountCredit.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                            amountDebit = 0
                            amountCredit = 0
                        End If
                    End If

                    ' Holds the raw label for the next comparison; the cross-reference swap
                    ' happens only when a group is written.
                    accountNumber = accountNumberIncludingSchool
                    previousAcctNumber = item.GlAccountNumber
                    regionCode = item.RegionCode
                    schoolCode = item.SchoolCode
                    ' Any account type other than Debit is added to the credit total.
                    If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        amountDebit += item.Amount
                    Else
                        amountCredit += item.Amount
                    End If
                    recordProcessedFlag = True
                Next

                ' The last group has no following item to trigger its break, so it is written
                ' here; an empty list leaves only the header row.
                If recordProcessedFlag Then
                    'process last record
                    If glAcctXRefDict.ContainsKey(accountNumber.ToLower) Then accountNumber = glAcctXRefDict.Item(accountNumber.ToLower)

                    If amountCredit < 0 Then
                        amountDebit += Math.Abs(amountCredit)
                        amountCredit = 0
                    ElseIf amountDebit < 0 Then
                        amountCredit += Math.Abs(amountDebit)
                        amountDebit = 0
                    End If
                    If amountCredit <> 0 OrElse amountDebit <> 0 Then _
                    _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", regionCode, schoolCode, accountNumber, amountDebit.ToString("#0000000000000000.00"), amountCredit.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Writes one tab-separated row per deposit, with no totals, using the same cross-reference
        ''' swap on the region.school.account label as the ledger.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim itemList As List(Of GLDepositReportSummaryInfo) = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim accountNumber As String
                Dim glAcctXRefDict As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAcctXRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glAcctXRefDict = New Dictionary(Of String, String)
                End If

                _outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, vbTab)
                For Each item As GLDepositReportSummaryInfo In itemList
                    accountNumber = $"{item.RegionCode}.{item.SchoolCode}.{item.GlAccountNumber}"
                    If glAcctXRefDict.ContainsKey(accountNumber.ToLower) Then accountNumber = glAcctXRefDict.Item(accountNumber.ToLower)
                    ' Post dates use the current culture's month abbreviation, amounts use default
                    ' formatting, and the batch flag prints as True or False.
                    _outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", item.RegionCode, item.SchoolCode, accountNumber, item.PostDate.ToString("dd MMM yyyy"), item.SchoolDepositNumber, item.Amount, item.IsTEBatch, Environment.NewLine, vbTab)
                Next

            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

    End Class

End Namespace
