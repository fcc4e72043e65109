' Builds either a payroll extract or a general ledger extract for one region over a date range. It
' is driven by configuration held as a dictionary of bracketed section names, each mapped to
' key/value pairs. The constructor captures the paths, usage, dates, region and configuration, and
' loads school details; ProcessExtract then picks the path from the usage. Payroll validates the
' configuration and employee keys, and writes either an error report to the extract path or one
' file per school code. General ledger appends a journal summary and a deposit listing to one
' shared buffer, saves it as a single tab-separated file, then moves the region's posting limit to
' the day after the end date.
Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.Support
Imports CorporateV10.Data

Namespace BusinessLayer.Center
    Friend NotInheritable Class Center7293075217
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _extractFilePath As String
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' Both dates default to 1/1/1900 when not supplied. The parameterless constructor leaves
        ''' paths, usage and configuration unset, so only the full constructor prepares an instance
        ''' for ProcessExtract.
        ''' </summary>
        Private ReadOnly _startDate As DateTime = #1/1/1900#
        Private ReadOnly _endDate As DateTime = #1/1/1900#
        Private ReadOnly _regionId As Integer

        ''' <summary>
        ''' Created fresh in each ProcessExtract call. ProcessGeneralLedger and
        ''' ProcessDepositReports append to it, so they can only run after it exists.
        ''' </summary>
        Private _outputDataSb As StringBuilder
        ''' <summary>
        ''' Keys are section names including brackets, such as "[TypeCode]". Entry lookups below
        ''' lowercase the key, so entries are expected to be stored in lowercase.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Created per payroll run before ProcessPayroll. Every RecordPayrollError call adds to it,
        ''' and it is written out when any check fails.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Maps a school id to its school, mainly to turn time card and key school ids into school
        ''' codes; an unknown id throws on lookup.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Folder and file name are trimmed before joining, so " C:\Out " and " gl.txt " give
        ''' "C:\Out\gl.txt". The configuration dictionary is stored by reference and shared with the
        ''' helper classes.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As DateTime = #1/1/1900#, Optional endDate As DateTime = #1/1/1900#, Optional regionid As Integer = 0)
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
                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Public Sub ProcessExtract()
            Try
                ' One million characters are preallocated for the output. Because a new builder is
                ' made each call, repeated calls do not accumulate earlier output.
                _outputDataSb = New StringBuilder(1000000)

                ' A usage other than Payroll or General_Ledger produces no output and no message.
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' A line break separates the journal summary block from the deposit block;
                    ' each block carries its own header row.
                    _outputDataSb.Append(Environment.NewLine)
                    ProcessDepositReports()
                    ' The success message depends on the save result, but the posting limit update
                    ' below runs whether or not the save succeeded.
                    If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' The limit is set one day past the end date, so an end date of the 31st of a
                    ' month becomes the 1st of the next.
                    Call EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Private Sub ProcessPayroll()
            Try
                ' do the payroll process
                Dim tcSummaries As BindingList(Of TCSummaryHoursByPayCodeItem) = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByTCEntry(_regionId, _startDate, _endDate)

                ' Skip-flagged time cards are removed before the count check, so a range where
                ' every card is skipped reports no time cards.
                Call EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(tcSummaries, _iniDictionary)

                If tcSummaries.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' The section name embeds the payroll region code; a code of 3 reads "employeekey"
                ' from "[PayrollRegion3]".
                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                ' The comparison is case-insensitive, so "zalnevelssn" is also rejected.
                If String.Compare(employeeKey, "ZalnevelSSN", True) = 0 Then
                    MessageBox.Show($"ZalnevelSSN is not a valid 'employeekey' for then PayCor System.{Environment.NewLine}Please change to ZalnevelIDNum or a UDF.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' ValidateSpecialTypeCodes indexes "[TypeCode]" directly, so the section must
                ' exist even when it is empty.
                If Not _iniDictionary.ContainsKey("[TypeCode]") Then
                    MessageBox.Show("Missing required [TypeCde] Section in the Configuration file.  The [TypeCode] section must exist, even if it contains no 'key=value' pairs (is empty).", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' Returns False either when a type code value is invalid or when the user declines
                ' the missing type code warning.
                If Not ValidateSpecialTypeCodes() Then
                    Return
                End If

                ' Both special code sections are indexed directly, so a missing section raises
                ' KeyNotFoundException, which the Catch rethrows.
                Dim specRegularDic As Dictionary(Of String, String) = _iniDictionary("[SpecialCodeHoursReg]")
                Dim specRegularOtDic As Dictionary(Of String, String) = _iniDictionary("[SpecialCodeHoursOT]")

                ' Set by any failed check. The checks that follow keep recording, so every error
                ' is gathered before processing stops.
                Dim firstSeenErrFlg As Boolean = False
                If specRegularDic.Count > 0 Then
                    ' make certain that all the special codes are in both Zalnevel and Paycor as the same categories
                    For Each spRegKeyValue As KeyValuePair(Of String, String) In specRegularDic
                        ' Only codes in the regular section are checked against the overtime
                        ' section; overtime-only codes are not reported.
                        If Not specRegularOtDic.ContainsKey(spRegKeyValue.Key) Then
                            firstSeenErrFlg = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_UDF_Key, "Congifuration", spRegKeyValue.Key, $"Zalnevel earning code '{spRegKeyValue.Key}' is in the [SpecialCodeHoursReg] section but not in the [SpecialCodeHoursOT] of the configuration.  If a Zalnevel earning code is designated a PAYCOR Coded Hour with possible OT, it must be in both section with the appropriate PAYCOR Coded Hours cross reference as setup in PAYCOR. If this is a benefit, like vacation, sick leave, etc. where overtime does not apply, it should on be moved to the [CodedHours] section", _payrollErrorDict)
                        End If
                    Next
                End If


                Dim payCodesDictionary As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary
                Dim departmentsDictionay As Dictionary(Of Integer, Department) = Collections.Departments.LoadDepartmentDictionary
                Dim ssnKeyStructureDict As Dictionary(Of Integer, SSN_Key)
                ' ZalnevelIDNum takes keys from the person ID. Any other value is treated as a UDF
                ' name to read keys from.
                If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                    ssnKeyStructureDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(tcSummaries)
                Else
                    ssnKeyStructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, tcSummaries)
                End If
                ' Passed unchanged to the output builder and is True on both branches of the
                ' employee key choice above.
                Dim isZalnevelIdNumIdentifier As Boolean = True ' this is PayCor and is alway PersonID for the employeeKey
                ' Returns True when it records key errors into the error dictionary; those errors
                ' are merged with the others checked here.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, ssnKeyStructureDict, _schoolsDict, _payrollErrorDict, 6) Then
                    firstSeenErrFlg = True
                End If

                'Check For Known Key Errors
                ' Key IS Number
                For Each ssnKeyStructureKvp As KeyValuePair(Of Integer, SSN_Key) In ssnKeyStructureDict
                    Dim key As SSN_Key = ssnKeyStructureKvp.Value
                    ' Any key IsNumeric rejects, such as "A123", is recorded under its school's
                    ' code and the person's name.
                    If Not IsNumeric(key.Key) Then
                        Call EtlSharedPayrollClass.RecordPayrollError(PayrollError.Employee_Workday_ID_Is_Not_Numeric, _schoolsDict(key.SchoolId).Code, key.Name, $"Zalnevel {employeeKey}({key.Key.Trim}) is not numeric.  Employee Number must be numeric.", _payrollErrorDict)
                        firstSeenErrFlg = True
                    End If
                Next

                ' Report errors and exist
                If firstSeenErrFlg Then
                    Dim msg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, msg)
                    Return
                End If

                ' main processing section
                Dim tcFieldsSummariesDict As Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem)) = New Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem))()
                Dim schoolCodeSortedList As List(Of String) = New List(Of String)()
                ' [EmployeeSkip] is optional. Its keys are trimmed, lowercased employee keys, and
                ' a value of "True" in any case skips that person, so "00123=true" skips and
                ' "00123=False" keeps.
                Dim skipEmployee As Dictionary(Of String, String) = Nothing
                If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                    skipEmployee = _iniDictionary("[EmployeeSkip]")
                End If
                For Each tcHourSummaryItem As TCSummaryHoursByPayCodeItem In tcSummaries
                    If Not skipEmployee Is Nothing Then
                        ' Assumes the key dictionary holds every PersonID in the summaries; a
                        ' missing one throws KeyNotFoundException.
                        If skipEmployee.ContainsKey(ssnKeyStructureDict(tcHourSummaryItem.PersonID).Key.Trim.ToLower) AndAlso String.Compare(skipEmployee(ssnKeyStructureDict(tcHourSummaryItem.PersonID).Key.Trim.ToLower).Trim, "True", True) = 0 Then
                            Continue For
                        End If
                    End If
                    Dim schoolCode As String = _schoolsDict(tcHourSummaryItem.SchoolID).Code
                    ' Groups the summaries by school code. A code is added to the sorted list only
                    ' when first seen, so each code appears once.
                    If tcFieldsSummariesDict.ContainsKey(schoolCode) Then
                        tcFieldsSummariesDict(schoolCode).Add(tcHourSummaryItem)
                    Else
                        Dim sublist As BindingList(Of TCSummaryHoursByPayCodeItem) = New BindingList(Of TCSummaryHoursByPayCodeItem)()
                        sublist.Add(tcHourSummaryItem)
                        tcFieldsSummariesDict.Add(schoolCode, sublist)
                        schoolCodeSortedList.Add(schoolCode)
                    End If
                Next
                ' Sorting fixes the order in which the per-school files are produced.
                schoolCodeSortedList.Sort()
                For Each sortedSchoolCode As String In schoolCodeSortedList
                    Dim tcSchoolHours As BindingList(Of TCSummaryHoursByPayCodeItem) = tcFieldsSummariesDict(sortedSchoolCode)
                    Dim datasb2 As StringBuilder = EtlSharedPayrollPaycorClass.CreatePayCorOutputSpecial(tcSchoolHours, departmentsDictionay, payCodesDictionary, ssnKeyStructureDict, isZalnevelIdNumIdentifier, _iniDictionary, _endDate)

                    ' The school code is prefixed to the file name, so folder "C:\Out", file
                    ' "pr.csv" and code "ABC" give "C:\Out\ABCpr.csv".
                    Dim filePath As String = $"{_folderName}\{sortedSchoolCode}{_filename}"
                    FileHelper.SaveDataToFile(datasb2.ToString, filePath)
                Next
                ' The count shown is the number of school codes grouped above, since the save
                ' results are not checked.
                MessageBox.Show($"Results successfully saved to {schoolCodeSortedList.Count} payroll files", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Runs in two phases. Any invalid type code value aborts with an error box. Special
        ''' regular-hour codes missing from [TypeCode] then trigger a Yes/No warning whose default
        ''' button is No. Returns True only when the run may continue.
        ''' </summary>
        Private Function ValidateSpecialTypeCodes() As Boolean
            Dim typeCodeDic As Dictionary(Of String, String) = _iniDictionary("[TypeCode]")
            Dim msgSb As New StringBuilder(10000)
            Dim errFlag As Boolean = False

            For Each typeCode As KeyValuePair(Of String, String) In typeCodeDic
                ' Keys starting with ";" are treated as comments and skipped.
                If Not typeCode.Key.StartsWith(";") Then
                    ' Only the length is checked, so any single character passes and "" or "AB"
                    ' fails.
                    If typeCode.Value.Length <> 1 Then
                        errFlag = True
                        msgSb.AppendFormat("'{0}' under [TypeCode] has an invalid value of '{1}'. [TypeCode] values must have a single (1) alphanumeric character in the configuration file.{2}",
                                       typeCode.Key, typeCode.Value, Environment.NewLine)
                    End If
                End If
            Next
            If errFlag Then
                MessageBox.Show(msgSb.ToString, "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            ' msgSb is still empty here, because reaching this point means the first phase
            ' appended nothing.
            Dim specRegularDic As Dictionary(Of String, String) = _iniDictionary("[SpecialCodeHoursReg]")
            Dim specialCnt As Integer
            Dim warningFlg As Boolean = False
            For Each specKvp As KeyValuePair(Of String, String) In specRegularDic
                ' The special code is lowercased before lookup, so code "OTX" matches only a
                ' [TypeCode] key stored as "otx". Missing codes are listed as "1. OTX", "2. ...".
                If Not typeCodeDic.ContainsKey(specKvp.Key.ToLower) Then
                    specialCnt += 1
                    msgSb.AppendFormat("{0}. {1}{2}", specialCnt, specKvp.Key, Environment.NewLine)
                    warningFlg = True
                End If
            Next
            If warningFlg Then
                Dim msg As String = $"The following paycodes are listed in the configuration under [SpecialCodeHoursReg] but not included under [TypeCode] section. This means that their field 3 type code will be the default blank space.{Environment.NewLine}{Environment.NewLine}{msgSb.ToString}{Environment.NewLine}"
                msg &= $"While this is valid, it is unusual for this type of file.{Environment.NewLine}{Environment.NewLine}Continue with file creation?"
                If MessageBox.Show(msg, "Possible Missing Type Codes", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Performs a control-break summation. Rows are assumed to arrive grouped by region, school
        ''' and account, and each group is emitted when the key changes. A later group with the same
        ''' key would produce a second line.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Dim journalSummaryInformationList As List(Of GLJournalSummaryInfo)
            Try
                journalSummaryInformationList = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim prevKey As String = ""
                Dim glCrossRefDic As Dictionary(Of String, String)
                ' An absent or empty cross-reference section becomes an empty dictionary, so the
                ' lookups below need no null checks.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glCrossRefDic = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glCrossRefDic = New Dictionary(Of String, String)
                End If
                Dim debitTotal As Decimal = Decimal.Zero
                Dim creditTotal As Decimal = Decimal.Zero
                Dim outputRegionCode As String = String.Empty
                Dim outputSchoolCodeCode As String = String.Empty
                Dim prevGlAcct As String = String.Empty
                Dim payLoadDataWasFound As Boolean = False
                ' The header row uses the same five tab-separated columns as the data rows.
                _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, vbTab)
                For Each inf As GLJournalSummaryInfo In journalSummaryInformationList
                    Dim key As String = $"{inf.RegionCode}.{inf.SchoolCode}.{inf.GLAccountNumber}"

                    ' if changing accounts, output line if acct has amount to report
                    If Not String.IsNullOrEmpty(prevGlAcct) AndAlso String.Compare(key, prevKey, True) <> 0 Then
                        ' Only the GL Number column is replaced by the cross-reference value; the
                        ' region and school columns keep the source codes.
                        If glCrossRefDic.ContainsKey(prevKey.ToLower) Then
                            prevKey = glCrossRefDic(prevKey.ToLower)
                        End If
                        ' A negative side is moved across as a positive amount: debit 100 and
                        ' credit -30 become debit 130 and credit 0. Only one side is adjusted per
                        ' group, credit first.
                        If creditTotal < 0 Then
                            debitTotal += Math.Abs(creditTotal)
                            creditTotal = Decimal.Zero
                        ElseIf debitTotal < 0 Then
                            creditTotal += Math.Abs(debitTotal)
                            debitTotal = Decimal.Zero
                        End If
                        ' Groups netting to zero on both sides are left out of the file.
                        If creditTotal <> Decimal.Zero OrElse debitTotal <> Decimal.Zero Then
                            ' The format pads to 16 integer digits and two decimals, so 130 prints
                            ' as "0000000000000130.00".
                            _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", outputRegionCode, outputSchoolCodeCode, prevKey, debitTotal.ToString("#0000000000000000.00"), creditTotal.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                        End If
                        debitTotal = Decimal.Zero
                        creditTotal = Decimal.Zero
                    End If

                    prevKey = key
                    prevGlAcct = inf.GLAccountNumber
                    outputRegionCode = inf.RegionCode
                    outputSchoolCodeCode = inf.SchoolCode
                    ' Any account type other than Debit is summed as a credit.
                    If inf.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitTotal += inf.Amount
                    Else
                        creditTotal += inf.Amount
                    End If
                    ' Marks that at least one row was read. An empty list therefore yields only
                    ' the header line, with no flush after the loop.
                    payLoadDataWasFound = True
                Next
                ' Flushes the last group with the same cross-reference, netting and zero-skip
                ' rules used inside the loop.
                If payLoadDataWasFound Then
                    If glCrossRefDic.ContainsKey(prevKey.ToLower) Then
                        prevKey = glCrossRefDic(prevKey.ToLower)
                    End If
                    If creditTotal < 0 Then
                        debitTotal += Math.Abs(creditTotal)
                        creditTotal = Decimal.Zero
                    ElseIf debitTotal < 0 Then
                        creditTotal += Math.Abs(debitTotal)
                        debitTotal = Decimal.Zero
                    End If
                    If creditTotal <> Decimal.Zero OrElse debitTotal <> Decimal.Zero Then
                        _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", outputRegionCode, outputSchoolCodeCode, prevKey, debitTotal.ToString("#0000000000000000.00"), creditTotal.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Appends one line per deposit row with no aggregation or zero filtering. It runs after
        ''' the journal block, so its header row appears mid-file.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim depositReportSummaryInformationList As List(Of GLDepositReportSummaryInfo)
                depositReportSummaryInformationList = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim glCrossRefDic As Dictionary(Of String, String)
                ' Same cross-reference fallback as the journal section: an absent or empty section
                ' becomes an empty dictionary.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glCrossRefDic = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glCrossRefDic = New Dictionary(Of String, String)
                End If

                ' Create Field Captions
                _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, vbTab)
                For Each inf As GLDepositReportSummaryInfo In depositReportSummaryInformationList
                    Dim glAcctNumber As String = $"{inf.RegionCode}.{inf.SchoolCode}.{inf.GLAccountNumber}"
                    If glCrossRefDic.ContainsKey(glAcctNumber.ToLower) Then
                        glAcctNumber = glCrossRefDic(glAcctNumber.ToLower)
                    End If
                    ' The post date prints as a two-digit day, abbreviated month and four-digit
                    ' year. Amount and the batch flag use their default string form under the
                    ' current culture.
                    _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", inf.RegionCode, inf.SchoolCode, glAcctNumber, inf.PostDate.ToString("dd MMM yyyy"), inf.SchoolDepositNumber, inf.Amount, inf.IsTEBatch, Environment.NewLine, vbTab)
                Next

            Catch ex As Exception
                Throw
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Holds the seven text fields of one ledger output row. The amount is kept as a string, so it
    ''' must be formatted before the structure is built.
    ''' </summary>
    Friend Structure GlOutputFields
        Public BatchNum As String
        Public JournalId As String
        Public TransNbr As String
        Public TransDesc As String
        Public TransRef As String
        Public TransAmt As String
        Public AcctId As String

        ''' <summary>
        ''' Me is required because each parameter differs from its field only in case, and Visual
        ''' Basic names are case-insensitive, so the parameters hide the fields.
        ''' </summary>
        Public Sub New(ByVal batchNum As String, ByVal journalId As String, ByVal transNbr As String, ByVal transDesc As String, ByVal transRef As String, ByVal transAmt As String, ByVal acctId As String)
            Me.BatchNum = batchNum
            Me.JournalId = journalId
            Me.TransNbr = transNbr
            Me.TransDesc = transDesc
            Me.TransRef = transRef
            Me.TransAmt = transAmt
            Me.AcctId = acctId
        End Sub
    End Structure

End Namespace
