' Builds a region's export files for a date range from time-card and ledger data, steered by
' sections of a parsed configuration dictionary. ProcessExtract is the entry point and branches on
' the target usage. For payroll, time-card summaries are filtered and checked (employee key, an
' optional verify file, paycode mappings). Any error sends every collected error to the extract
' path and stops; otherwise one fixed-width record per employee is written. For general ledger, a
' netted "GL" file and a comma-separated "DR" deposit file are written into the same folder, and
' then the ledger posting limit is moved. Results and aborts are reported through message boxes.
Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Public Class Center9874600000

        ''' <summary>
        ''' Passed to every data loader and to the posting-limit update; defaults to 0 when the
        ''' caller omits it.
        ''' </summary>
        Private ReadOnly _regionId As Integer
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Target for the payroll error report and the path shown in the payroll success message;
        ''' it names the same file the payroll records are saved to.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' Both dates bound every data load; the end date is also stamped into each payroll record
        ''' and each GL line, and one day after it becomes the new posting limit.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private _endDate As Date = #1/1/1900#
        ''' <summary>
        ''' The outer key is a bracketed section name such as "[STPayCode]"; every inner lookup in
        ''' this class uses a lower-cased key. The dictionary the caller passes is stored as is, not
        ''' copied.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Shared by all payroll validation helpers, which append to it; when any of them reports a
        ''' problem, its contents are written out in place of the payroll file.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Loaded once per instance and handed to each payroll validator.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)
        ''' <summary>
        ''' Set only when the school-code section is missing; ProcessExtract reads it to suppress
        ''' the success message and the posting-limit update.
        ''' </summary>
        Private _glExportFailed As Boolean

        Public Sub New(ByVal folder As String,
                       ByVal filename As String,
                       ByVal targetUsage As UsageContent,
                       ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                       Optional ByVal startDate As Date = #1/1/1900#,
                       Optional ByVal endDate As Date = #1/1/1900#,
                       Optional regionid As Integer = 0)
            Try
                ' The extract path uses a folder with exactly one trailing backslash, e.g. "
                ' C:\out\\ " becomes "C:\out\" and, with "pay.txt", gives "C:\out\pay.txt".
                _folderName = folder.Trim.TrimEnd("\") & "\"
                _filename = filename.Trim()
                _extractFilePath = IO.Path.Combine(_folderName, _filename)

                ' From here on the folder holds the trimmed value with no forced separator,
                ' because the payroll, GL and DR paths each add their own "\" when joined.
                _folderName = folder.Trim
                _filename = filename.Trim()
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary

                ' A fresh school dictionary is loaded on each construction, even for
                ' general-ledger runs that never read it.
                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Usage values other than Payroll and General_Ledger fall through both branches and do
        ''' nothing.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                If _targetUsage = UsageContent.Payroll Then
                    ' A new error dictionary per run keeps errors from an earlier run on this
                    ' instance out of the report.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ' Reset so a failure from an earlier GL run on the same instance cannot block
                    ' this one.
                    _glExportFailed = False
                    ProcessGeneralLedger()
                    ' The two writers run in this order; an exception from either propagates and
                    ' skips the message and the limit update.
                    ProcessDepositReports()

                    If _glExportFailed Then
                        Exit Sub
                    End If

                    MessageBox.Show("Results successfully saved",
                                    "General Ledger Process Completed",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)

                    ' This runs only after both files were written without an exception, and it
                    ' moves the limit to the day after the end date. When [GLSchoolCodes] is
                    ' missing, the deposit file is still attempted, but the message and this
                    ' update are skipped.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Checks run in a fixed order. The empty time-card list, a missing employeekey and a
        ''' missing verify file each abort at once with a message and write nothing. Every other
        ''' check only sets hasPayrollError and carries on, so one run gathers every problem into
        ''' the error dictionary before deciding whether to write the payroll file or the error
        ''' report.
        ''' </summary>
        Protected Overridable Sub ProcessPayroll()
            Try
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) =
                       Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)

                ' Filtering happens before the count check, so a range whose rows are all skipped
                ' by configuration gets the "No time cards" message.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range",
                                    "No Time Cards",
                               MessageBoxButtons.OK,
                               MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' The section name comes from the payroll region code; for a code of 3 the key is
                ' read from "[PayrollRegion3]".
                Dim employeeKeyValue As String = _
                    INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)

                Dim hasPayrollError As Boolean

                ' A value that trims to empty aborts before any validation or file output.
                If employeeKeyValue.Trim().Length = 0 Then
                    MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine),
                                    "Payroll Run Aborted",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Error)
                    Exit Sub
                End If

                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary()
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)

                ' ZalnevelSSN (in any case) keys employees by SSN and skips the verify file.
                ' ZalnevelIDNum keys them by person id. Any other value is passed to
                ' LoadPersonIdSsnUdfStructureDict.
                If String.Compare(employeeKeyValue.Trim(), "ZalnevelSSN", True) <> 0 Then

                    If (String.Compare(employeeKeyValue.Trim(), "ZalnevelIDNum", True) = 0) Then
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyValue, timeCardSummary)
                    End If

                    ' Key validation only flags the run; processing continues so later checks can
                    ' add their own errors.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyValue, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        hasPayrollError = True
                    End If

                    ' The verify file is optional for non-SSN keys; a blank path skips the SSN
                    ' checks, the duplicate scan and the UDF cross-check entirely.
                    Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim()

                    If verifyFilePath.Trim().Length > 0 Then

                        ' A configured path that does not exist aborts without writing the error
                        ' report, even if errors were already recorded above.
                        If Not IO.File.Exists(verifyFilePath) Then
                            MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", verifyFilePath, Environment.NewLine),
                                        "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If

                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                            hasPayrollError = True
                        End If

                        ' Filled by the verify-file reader with SSN to key pairs exactly as split
                        ' from each line.
                        Dim importSsnKeyDictionary As New Dictionary(Of String, String)

                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDictionary, verifyFilePath, _payrollErrorDict, employeeKeyValue) Then
                            hasPayrollError = True
                        End If

                        ' Cross-checks the time cards and the person dictionary against the
                        ' verify-file pairs; only the returned flag is used here.
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKeyValue, timeCardSummary, importSsnKeyDictionary, personSsnudfDict, _schoolsDict, _payrollErrorDict, "-") Then
                            hasPayrollError = True
                        End If

                    End If

                Else

                    ' In the SSN branch the person dictionary is built from the key value itself,
                    ' and only SSN errors are checked; no verify file is read.
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyValue, timeCardSummary)

                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                        hasPayrollError = True
                    End If

                End If

                ' Both sections must be present, since indexing a missing section throws. Their
                ' keys are matched against the lower-cased paycode name and their values must be
                ' numeric.
                Dim stPaycodeDictionary As Dictionary(Of String, String) = _iniDictionary("[STPayCode]")
                Dim otPaycodeDictionary As Dictionary(Of String, String) = _iniDictionary("[OTPayCode]")
                Dim paycodeDescription As String
                Dim paycodeKey As String

                'Check that all paycodes have values
                For Each item As TCSummaryHoursByPayCodeItem In timeCardSummary

                    ' Only rows with positive straight-time hours need an [STPayCode] mapping; a
                    ' row with 8 ST hours and 0 OT hours needs no [OTPayCode] entry for its
                    ' paycode.
                    If item.STHours > 0 Then
                        paycodeKey = ""
                        paycodeDescription = paycodesDict(item.Paycode).PayCodeName.ToLower

                        If stPaycodeDictionary.ContainsKey(paycodeDescription) Then
                            paycodeKey = stPaycodeDictionary.Item(paycodeDescription)
                        End If

                        ' An absent or non-numeric mapping is recorded once per offending row, so
                        ' a paycode used on several rows produces several entries.
                        If paycodeKey = "" OrElse Not IsNumeric(paycodeKey) Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                                                     "Missing ST Paycode",
                                                                     paycodeDescription,
                                                                     String.Format("The Paycode {0} is missing from the [STPayCode] section of the CorporateV10.txt file.", paycodeDescription),
                                                                     _payrollErrorDict)
                            hasPayrollError = True

                        End If
                    End If

                    ' Same rule for overtime: only positive OT hours require an [OTPayCode]
                    ' mapping.
                    If item.OTHours > 0 Then
                        paycodeKey = ""
                        paycodeDescription = paycodesDict(item.Paycode).PayCodeName.ToLower

                        If otPaycodeDictionary.ContainsKey(paycodeDescription) Then
                            paycodeKey = otPaycodeDictionary.Item(paycodeDescription)
                        End If

                        If paycodeKey = "" OrElse Not IsNumeric(paycodeKey) Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                                                     "Missing OT Paycode",
                                                                     paycodeDescription,
                                                                     String.Format("The Paycode {0} is missing from the [OTPayCode] section of the CorporateV10.txt file.", paycodeDescription),
                                                                     _payrollErrorDict)
                            hasPayrollError = True
                        End If
                    End If

                Next

                'Report any errors then exit
                If hasPayrollError Then
                    ' The error report is written to the extract path, so a failed run leaves that
                    ' report where the payroll file would otherwise be.
                    Dim comment As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review",
                                                                     Environment.NewLine, _extractFilePath)
                    Call EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, comment)
                    Exit Sub
                End If

                ' Reached only when no check failed, which is what lets the builder index the
                ' paycode sections and parse their values without further checks.
                BuildPayrollOutputFile(timeCardSummary, paycodesDict, personSsnudfDict)

            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Reads the verify file line by line into SSN to key pairs and flags duplicates of either
        ''' field. The first occurrence of an SSN is kept in the dictionary; later ones are recorded
        ''' as errors. Returns True when any duplicate was found. An unreadable file throws out of
        ''' the caller.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), _
                                                                filePath As String,
                                                                ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                                employeeKey As String) As Boolean


            Dim hasError As Boolean

            Dim ssn As String
            Dim key As String
            Dim items() As String
            ' Collapses any run of whitespace, tabs included, into one space before splitting on
            ' commas.
            Dim r As New Regex("\s+")

            Dim verifyKeysCollection As New List(Of String)

            Using sr As New IO.StreamReader(filePath)

                Try
                    Do While sr.Peek <> -1
                        ' "123-45-6789,  A100<tab>" becomes "123-45-6789, A100 " and splits into
                        ' "123-45-6789" and " A100 "; neither field is trimmed here.
                        items = Split(r.Replace(sr.ReadLine(), " "), ",")

                        ' Lines with no comma are skipped; fields beyond the second are ignored.
                        If items.Length > 1 Then
                            ssn = items(0)
                            key = items(1)


                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                hasError = True

                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File,
                                                ssn,
                                                key,
                                                String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn),
                                                errorDict)

                            Else
                                importSsnKeyDictionary.Add(ssn, key)
                            End If

                            ' Keys are compared trimmed, so " A100 " and "A100" count as
                            ' duplicates, while the dictionary above keeps the untrimmed key.
                            If verifyKeysCollection.Contains(key.Trim()) Then
                                hasError = True

                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File,
                                                ssn,
                                                key,
                                                String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, key),
                                                errorDict)
                            Else
                                verifyKeysCollection.Add(key.Trim())
                            End If

                        End If

                    Loop

                Catch ex As Exception
                    Throw
                Finally
                    sr.Close()
                End Try

            End Using

            Return hasError

        End Function


        ''' <summary>
        ''' Merges the validated time-card rows into one record per employee key and writes them in
        ''' sorted key order. It assumes ProcessPayroll found no errors, since it indexes the person
        ''' dictionary and both paycode sections directly and parses their values as integers.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                           ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                           ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key))
            Dim regPaycodeDictionary As Dictionary(Of String, String) = _iniDictionary("[STPayCode]")
            Dim otPaycodeDictionary As Dictionary(Of String, String) = _iniDictionary("[OTPayCode]")

            Dim regHoursPayCode As Integer
            Dim otHoursPayCode As Integer
            Dim paycodeDescription As String
            Dim personKeyList As New List(Of String)
            Dim personKey As String
            Dim efcItemDict As New Dictionary(Of String, EfcPayrollItem)
            Dim efcItem As EfcPayrollItem
            Dim personSsnKey As SSN_Key

            For Each item As TCSummaryHoursByPayCodeItem In timeCardSummary

                ' Every person id in the summary must be in the person dictionary; a missing one
                ' throws.
                personSsnKey = personSsnudfDict.Item(item.PersonID)

                ' Records are grouped by the key, not the person id, so two person ids sharing a
                ' key merge into one record.
                personKey = personSsnKey.Key
                paycodeDescription = paycodesDict(item.Paycode).PayCodeName.ToLower

                ' SetHoursWorked adds rather than replaces, so two rows on paycode slot 1 with 4.5
                ' and 3.5 hours give 8.00 in that slot.
                If efcItemDict.ContainsKey(personKey) Then
                    If item.STHours > 0 Then
                        ' The configured value picks the hour slot in the record, and one slot can
                        ' receive hours from several paycodes.
                        regHoursPayCode = Integer.Parse(regPaycodeDictionary(paycodeDescription))
                        Call efcItemDict(personKey).SetHoursWorked(regHoursPayCode, item.STHours)
                    End If
                    If item.OTHours > 0 Then
                        otHoursPayCode = Integer.Parse(otPaycodeDictionary(paycodeDescription))
                        Call efcItemDict(personKey).SetHoursWorked(otHoursPayCode, item.OTHours)
                    End If
                Else
                    efcItem = New EfcPayrollItem(personKey, _endDate)
                    If item.STHours > 0 Then
                        regHoursPayCode = Integer.Parse(regPaycodeDictionary(paycodeDescription))
                        Call efcItem.SetHoursWorked(regHoursPayCode, item.STHours)
                    End If
                    If item.OTHours > 0 Then
                        otHoursPayCode = Integer.Parse(otPaycodeDictionary(paycodeDescription))
                        Call efcItem.SetHoursWorked(otHoursPayCode, item.OTHours)
                    End If
                    efcItemDict.Add(personKey, efcItem)
                    personKeyList.Add(personKey)
                End If

            Next

            ' Sorting makes the output order independent of the order the time cards were loaded
            ' in.
            personKeyList.Sort()

            ' Each record is 674 characters of fields plus a newline at the minimum widths, so 700
            ' per employee plus one spare avoids regrowth in the usual case.
            Dim sb As New StringBuilder(700 * (personKeyList.Count + 1))

            For Each key As String In personKeyList
                sb.Append(efcItemDict(key).ToString())
            Next

            Dim fileNameAndPath As String = String.Format("{0}\{1}", _folderName, _filename)

            ' The success message appears only when the save reports success; otherwise nothing
            ' further is shown here.
            If FileHelper.SaveDataToFile(sb.ToString(), fileNameAndPath) Then
                MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath),
                                "Payroll Process Completed",
                           MessageBoxButtons.OK,
                           MessageBoxIcon.Information)
            End If

        End Sub

        ''' <summary>
        ''' Walks the journal summary in load order and sums consecutive rows that share a
        ''' school-adjusted account into a run. When the account changes, the finished run is
        ''' netted, mapped through the cross-reference and added into one entry per final account.
        ''' Lines are then formatted, sorted and saved with a "GL" prefix. A missing school-code
        ''' section sets the failure flag and writes nothing.
        ''' </summary>
        Protected Overridable Sub ProcessGeneralLedger()
            Try
                Dim efcItemDict As New Dictionary(Of String, EfcGlItem)

                Dim schoolCodeDictionary As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLSchoolCodes]") Then
                    schoolCodeDictionary = _iniDictionary("[GLSchoolCodes]")
                Else
                    MessageBox.Show("[GLSchoolCodes] section is missing from configuration.  Please  update the configuration",
                                    "Configuration Issue", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    _glExportFailed = True
                    Exit Sub
                End If

                Dim items As List(Of GLJournalSummaryInfo) =
                    Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim sb As New StringBuilder(100000)

                Dim glCrossRefDictionary As Dictionary(Of String, String)

                ' The cross-reference is optional; an empty dictionary makes every lookup miss, so
                ' accounts pass through unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glCrossRefDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    'create empty dictionary
                    glCrossRefDictionary = New Dictionary(Of String, String)
                End If

                Dim description As String = ""
                Dim debitAmount As Decimal = 0.0D
                Dim creditAmount As Decimal = 0.0D
                Dim previousAccount As String = String.Empty
                Dim modifiedAccount As String
                Dim schoolCode As String
                Dim anydata As Boolean = False
                Dim previousGlAccountType As Integer

                For Each item As GLJournalSummaryInfo In items

                    ' School codes are matched lower-cased; an unmapped school gives an empty
                    ' code, which still adds a separator, e.g. "4000" becomes "-4000".
                    If schoolCodeDictionary.ContainsKey(item.SchoolCode.ToLower()) Then
                        schoolCode = schoolCodeDictionary(item.SchoolCode.ToLower())
                    Else
                        schoolCode = ""
                    End If

                    modifiedAccount = GetModifiedNumber(item.GlAccountNumber, schoolCode)

                    ' The first row has no previous run to close, so it only starts one.
                    If Not String.IsNullOrEmpty(previousAccount) Then

                        ' The comparison is case-sensitive and only against the immediately
                        ' preceding row, so the same account appearing in two separate stretches
                        ' forms two runs, which the dictionary below merges.
                        If String.Compare(modifiedAccount, previousAccount, False) <> 0 Then

                            ' Cross-reference mapping is applied when a run is closed, using the
                            ' lower-cased adjusted account as the key.
                            If glCrossRefDictionary.ContainsKey(previousAccount.ToLower()) Then
                                previousAccount = glCrossRefDictionary(previousAccount.ToLower())
                            End If

                            Dim netAmount As Decimal

                            ' A negative total is moved to the other side as a positive: debits
                            ' 100 with credits -30 become debits 130 and credits 0.
                            If creditAmount < 0 Then
                                debitAmount += Math.Abs(creditAmount)
                                creditAmount = 0.0D
                            ElseIf debitAmount < 0 Then
                                creditAmount += Math.Abs(debitAmount)
                                debitAmount = 0.0D
                            End If

                            ' The run's type is that of its last row. For a debit account with
                            ' debits 130, net is -130; for a credit account with credits 50, net
                            ' is 50; a debit account with no debits and credits 20 nets to 20.
                            If previousGlAccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                                If debitAmount > 0 Then
                                    netAmount = debitAmount * -1
                                Else
                                    netAmount = creditAmount
                                End If
                            Else
                                If creditAmount > 0 Then
                                    netAmount = creditAmount
                                Else
                                    netAmount = debitAmount * -1
                                End If
                            End If
                            ' The sign is inverted before posting, so the cases above become 130,
                            ' -50 and -20.
                            netAmount = netAmount * -1

                            ' Runs that net to exactly zero produce no entry.
                            If netAmount <> 0 Then

                                ' Several runs mapping to the same final account accumulate into
                                ' one entry, which keeps the description from the run that created
                                ' it.
                                If efcItemDict.ContainsKey(previousAccount) Then
                                    efcItemDict(previousAccount).Amount = efcItemDict(previousAccount).Amount + netAmount
                                Else
                                    Dim glItem As EfcGlItem = New EfcGlItem(previousAccount, netAmount, description)
                                    efcItemDict.Add(previousAccount, glItem)
                                End If
                            End If

                            debitAmount = 0.0D
                            creditAmount = 0.0D
                        End If
                    End If

                    ' These assignments start or extend the current run; they come after the close
                    ' above so the closed run used its own type and account.
                    previousGlAccountType = item.GlaccountType
                    previousAccount = modifiedAccount
                    If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitAmount += item.Amount
                    Else
                        creditAmount += item.Amount
                    End If

                    ' Because the close happens before this assignment, a run's description is the
                    ' trimmed description of its last row.
                    description = item.GlDescription.Trim
                    anydata = True

                Next

                ' The final run has no following row to close it, so the same netting is repeated
                ' here; any change to the close logic has to be made in both places.
                If anydata Then
                    If glCrossRefDictionary.ContainsKey(previousAccount.ToLower()) Then
                        previousAccount = glCrossRefDictionary(previousAccount.ToLower())
                    End If

                    Dim netAmount As Decimal

                    If creditAmount < 0 Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0.0D
                    ElseIf debitAmount < 0 Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0.0D
                    End If

                    If previousGlAccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        If debitAmount > 0 Then
                            netAmount = debitAmount * -1
                        Else
                            netAmount = creditAmount
                        End If
                    Else
                        If creditAmount > 0 Then
                            netAmount = creditAmount
                        Else
                            netAmount = debitAmount * -1
                        End If
                    End If

                    netAmount = netAmount * -1

                    If netAmount <> 0 Then
                        If efcItemDict.ContainsKey(previousAccount) Then
                            efcItemDict(previousAccount).Amount = efcItemDict(previousAccount).Amount + netAmount
                        Else
                            Dim glItem As EfcGlItem = New EfcGlItem(previousAccount, netAmount, description)
                            efcItemDict.Add(previousAccount, glItem)
                        End If
                    End If
                End If

                Dim glLines As New List(Of String)
                For Each item As KeyValuePair(Of String, EfcGlItem) In efcItemDict
                    ' Each line is the end date (MM/dd/yyyy), the account left-aligned to 10, the
                    ' amount right-aligned to 20 and the description left-aligned to 20, then two
                    ' spaces. With the amount format, 130 becomes "000000000130.00" and -50
                    ' becomes "-000000000050.00".
                    glLines.Add(String.Format("{0,10},{1,-10},{2,20},{3,-20},{4,2}{5}", _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), item.Value.Account.Trim(),
                                              item.Value.Amount.ToString("#000000000000.00"), item.Value.Description.Trim(), " ", Environment.NewLine))
                Next

                ' Every line carries the same date, so sorting the whole strings orders them by
                ' account text.
                glLines.Sort()

                For Each item As String In glLines
                    sb.Append(item)
                Next

                ' The GL file sits in the extract folder with "GL" prefixed to the extract file
                ' name.
                Dim glFilename As String = String.Format("{0}\GL{1}", _folderName, _filename)
                FileHelper.SaveDataToFile(sb.ToString(), glFilename)

            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Adds the school code to an account unless it ends in "-00". Accounts starting "00-" get
        ''' it as a suffix and others as a prefix: with school "12", "00-1234" gives "00-1234-12",
        ''' "5000" gives "12-5000", and "5000-00" and "00-5000-00" are returned unchanged.
        ''' </summary>
        Private Function GetModifiedNumber(ByVal glAccountNumber As String, ByVal schoolCode As String) As String
            If glAccountNumber.StartsWith("00-") Then
                If glAccountNumber.EndsWith("-00") Then
                    Return glAccountNumber
                Else
                    Return String.Concat(glAccountNumber, "-", schoolCode)
                End If
            Else
                If glAccountNumber.EndsWith("-00") Then
                    Return glAccountNumber
                Else
                    Return String.Concat(schoolCode, "-", glAccountNumber)
                End If
            End If
        End Function

        ''' <summary>
        ''' Writes one comma-separated line per deposit summary row, under a header, to a file in
        ''' the extract folder with "DR" prefixed to the extract file name. It uses the same
        ''' cross-reference section as the GL file but no school-code adjustment. It runs whether or
        ''' not the GL step found its school-code section.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim items As List(Of GLDepositReportSummaryInfo) =
                    Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

                Dim sb As New StringBuilder(100000)

                Dim glCrossRefDictionary As Dictionary(Of String, String)

                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glCrossRefDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    'create empty dictionary
                    glCrossRefDictionary = New Dictionary(Of String, String)
                End If

                ' The separator is passed as the ninth format argument so all seven columns share
                ' it; values are written unquoted.
                sb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number",
                                "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, ",")

                Dim modifiedAccount As String

                For Each item As GLDepositReportSummaryInfo In items
                    ' The raw GL account is the cross-reference key (lower-cased); unmapped
                    ' accounts are written as loaded.
                    modifiedAccount = item.GlAccountNumber
                    If glCrossRefDictionary.ContainsKey(modifiedAccount.ToLower()) Then
                        modifiedAccount = glCrossRefDictionary(modifiedAccount.ToLower())
                    End If
                    ' Only the post date uses an invariant format; the amount and the batch flag
                    ' use their default string forms.
                    sb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", item.RegionCode,
                                    item.SchoolCode, modifiedAccount, item.PostDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), item.SchoolDepositNumber, item.Amount, item.IsTEBatch, Environment.NewLine, ",")
                Next

                Dim glFilename As String = String.Format("{0}\DR{1}", _folderName, _filename)
                FileHelper.SaveDataToFile(sb.ToString(), glFilename)

            Catch ex As Exception
                Throw
            End Try
        End Sub

#Region "Inner Classes"
        ''' <summary>
        ''' One output GL line: an account, its accumulated net amount and a description capped at
        ''' 20 characters.
        ''' </summary>
        Private Class EfcGlItem

            Private _Account As String
            Public Property Account() As String
                Get
                    Return _Account
                End Get
                Set(ByVal value As String)
                    _Account = value
                End Set
            End Property

            Private _Amount As Decimal
            Public Property Amount() As Decimal
                Get
                    Return _Amount
                End Get
                Set(ByVal value As Decimal)
                    _Amount = value
                End Set
            End Property

            Private _Description As String
            Public Property Description() As String
                Get
                    Return _Description
                End Get
                Set(ByVal value As String)
                    _Description = value
                End Set
            End Property

            Public Sub New(ByVal acct As String, ByVal amt As Decimal, ByVal desc As String)
                Account = acct
                Amount = amt
                ' The length test uses the trimmed text but the cut uses the original, so a
                ' 25-character description keeps its first 20 characters.
                If desc.Trim.Length > 20 Then
                    Description = desc.Substring(0, 20)
                Else
                    Description = desc
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Accumulates one employee's hours into 24 numbered slots for a single pay-period end date
        ''' and renders them as one fixed-width payroll record.
        ''' </summary>
        Private Class EfcPayrollItem
            Private ReadOnly _employeeId As String
            Private ReadOnly _endDate As Date
            Private _hoursWorked1 As Decimal
            Private _hoursWorked2 As Decimal
            Private _hoursWorked3 As Decimal
            Private _hoursWorked4 As Decimal
            Private _hoursWorked5 As Decimal
            Private _hoursWorked6 As Decimal
            Private _hoursWorked7 As Decimal
            Private _hoursWorked8 As Decimal
            Private _hoursWorked9 As Decimal
            Private _hoursWorked10 As Decimal
            Private _hoursWorked11 As Decimal
            Private _hoursWorked12 As Decimal
            Private _hoursWorked13 As Decimal
            Private _hoursWorked14 As Decimal
            Private _hoursWorked15 As Decimal
            Private _hoursWorked16 As Decimal
            Private _hoursWorked17 As Decimal
            Private _hoursWorked18 As Decimal
            Private _hoursWorked19 As Decimal
            Private _hoursWorked20 As Decimal
            Private _hoursWorked21 As Decimal
            Private _hoursWorked22 As Decimal
            Private _hoursWorked23 As Decimal
            Private _hoursWorked24 As Decimal

            ''' <summary>
            ''' Hours are written with two decimals and at least one integer digit: 0.5 becomes
            ''' "0.50" and 12 becomes "12.00".
            ''' </summary>
            Private Const AMT_FMT_STR As String = "#0.00"

            Public Sub New(ByVal employeeId As String, ByVal endDate As Date)
                _employeeId = employeeId
                _endDate = endDate
            End Sub

            ''' <summary>
            ''' Adds to the slot whose number equals the key; a key outside 1 to 24 matches no case,
            ''' so those hours are not recorded anywhere.
            ''' </summary>
            Public Sub SetHoursWorked(ByVal workKey As Integer, ByVal hours As Decimal)
                Select Case workKey
                    Case 1
                        _hoursWorked1 += hours
                    Case 2
                        _hoursWorked2 += hours
                    Case 3
                        _hoursWorked3 += hours
                    Case 4
                        _hoursWorked4 += hours
                    Case 5
                        _hoursWorked5 += hours
                    Case 6
                        _hoursWorked6 += hours
                    Case 7
                        _hoursWorked7 += hours
                    Case 8
                        _hoursWorked8 += hours
                    Case 9
                        _hoursWorked9 += hours
                    Case 10
                        _hoursWorked10 += hours
                    Case 11
                        _hoursWorked11 += hours
                    Case 12
                        _hoursWorked12 += hours
                    Case 13
                        _hoursWorked13 += hours
                    Case 14
                        _hoursWorked14 += hours
                    Case 15
                        _hoursWorked15 += hours
                    Case 16
                        _hoursWorked16 += hours
                    Case 17
                        _hoursWorked17 += hours
                    Case 18
                        _hoursWorked18 += hours
                    Case 19
                        _hoursWorked19 += hours
                    Case 20
                        _hoursWorked20 += hours
                    Case 21
                        _hoursWorked21 += hours
                    Case 22
                        _hoursWorked22 += hours
                    Case 23
                        _hoursWorked23 += hours
                    Case 24
                        _hoursWorked24 += hours
                End Select
            End Sub

            ''' <summary>
            ''' The record is employee id left-aligned to 9, the end date as MMddyyyy, the flags "1"
            ''' and "N", 26 filler columns of "0.00" at width 11, the 24 hour slots at width 6 and
            ''' 25 more "0.00" fillers at width 9, then a newline. Widths are minimums, so a value
            ''' longer than its width lengthens the record.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return String.Format("{0,-9}{1,8}{2,1}{3,1}" &
                                     "{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}" &
                                     "{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}" &
                                     "{4,11}{4,11}{4,11}{4,11}{4,11}{4,11}" &
                                     "{5,6}{6,6}{7,6}{8,6}{9,6}{10,6}{11,6}{12,6}{13,6}{14,6}" &
                                     "{15,6}{16,6}{17,6}{18,6}{19,6}{20,6}{21,6}{22,6}{23,6}{24,6}" &
                                     "{25,6}{26,6}{27,6}{28,6}" &
                                     "{4,9}{4,9}{4,9}{4,9}{4,9}" &
                                     "{4,9}{4,9}{4,9}{4,9}{4,9}{4,9}{4,9}{4,9}{4,9}{4,9}" &
                                     "{4,9}{4,9}{4,9}{4,9}{4,9}{4,9}{4,9}{4,9}{4,9}{4,9}" &
                                     "{29}",
                                     _employeeId, _endDate.ToString("MMddyyyy"), "1", "N", "0.00",
                                     _hoursWorked1.ToString(AMT_FMT_STR), _hoursWorked2.ToString(AMT_FMT_STR), _hoursWorked3.ToString(AMT_FMT_STR), _hoursWorked4.ToString(AMT_FMT_STR), _hoursWorked5.ToString(AMT_FMT_STR),
                                     _hoursWorked6.ToString(AMT_FMT_STR), _hoursWorked7.ToString(AMT_FMT_STR), _hoursWorked8.ToString(AMT_FMT_STR), _hoursWorked9.ToString(AMT_FMT_STR), _hoursWorked10.ToString(AMT_FMT_STR),
                                     _hoursWorked11.ToString(AMT_FMT_STR), _hoursWorked12.ToString(AMT_FMT_STR), _hoursWorked13.ToString(AMT_FMT_STR), _hoursWorked14.ToString(AMT_FMT_STR), _hoursWorked15.ToString(AMT_FMT_STR),
                                     _hoursWorked16.ToString(AMT_FMT_STR), _hoursWorked17.ToString(AMT_FMT_STR), _hoursWorked18.ToString(AMT_FMT_STR), _hoursWorked19.ToString(AMT_FMT_STR), _hoursWorked20.ToString(AMT_FMT_STR),
                                     _hoursWorked21.ToString(AMT_FMT_STR), _hoursWorked22.ToString(AMT_FMT_STR), _hoursWorked23.ToString(AMT_FMT_STR), _hoursWorked24.ToString(AMT_FMT_STR), Environment.NewLine)
            End Function
        End Class

#End Region

    End Class
End Namespace
