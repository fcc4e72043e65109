' Builds one extract file, at folder\filename, for a region and date range: payroll hours from
' time-card summaries or general-ledger totals from journal summaries, chosen by the usage passed
' in. The constructor keeps the path, dates, region and the caller's INI section dictionary, and
' loads the school and work-area lookups that both flows use. ProcessExtract creates the shared
' _outputDataSB buffer and then runs one flow. The payroll flow first checks every card against
' the INI cross references and the employee key. If anything fails, it writes the errors to the
' extract path; otherwise it groups hours into comma-separated lines and saves them. The ledger
' flow merges adjacent journal records into tab-separated lines, saves them, and only then moves
' the region's ledger posting limit past the end date.
Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.Support

Namespace BusinessLayer.Center
Friend NotInheritable Class Center1529600025
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' Folder and file joined by a backslash; this one path receives both a successful extract and
    ''' the payroll error report.
    ''' </summary>
    Private ReadOnly _extractFilePath As String = ""
    ''' <summary>
    ''' Only Payroll and General_Ledger lead to any processing in ProcessExtract; any other value
    ''' only creates the output buffer.
    ''' </summary>
    Private ReadOnly _targetUsage As CorporateV10.Support.UsageContent
    ''' <summary>
    ''' Filters the loaded time cards or journal summaries, and names the region whose ledger
    ''' posting limit is updated.
    ''' </summary>
    Private ReadOnly _regionId As Int32
    Private ReadOnly _workAreaDict As Dictionary(Of Int32, CorporateV10.Data.WorkArea)
    Private ReadOnly _startDate As Date = #1/1/1900#
    ''' <summary>
    ''' Besides bounding the loaded data, the end date is printed as month/day/year without zero
    ''' padding on every output line.
    ''' </summary>
    Private _endDate As Date = #1/1/1900#
    ''' <summary>
    ''' Maps a bracketed section name such as "[PayCodeST]" to its entries; the lookups here always
    ''' pass lowercased names.
    ''' </summary>
    Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Created fresh for each payroll run and filled by the validation steps, so the error report
    ''' lists every problem found, not just the first.
    ''' </summary>
    Private _payrollErrorDict As Dictionary(Of CorporateV10.Support.PayrollError, List(Of String))
    ''' <summary>
    ''' Keyed by school ID; every lookup uses the indexer, so a card or ledger record whose school
    ''' ID is absent raises KeyNotFoundException.
    ''' </summary>
    Private _schoolsDict As Dictionary(Of Int32, CorporateV10.Data.School)

    ''' <summary>
    ''' Shared output buffer; the payroll and ledger builders only append to it, and it is saved in
    ''' one write after building finishes.
    ''' </summary>
    Private _outputDataSB As StringBuilder

    ''' <summary>
    ''' Leaves the path, region, dates and lookup dictionaries unset; the extract methods depend on
    ''' values that only the other constructor assigns.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    '''  Constructor
    ''' </summary>
    ''' <param name="folder"></param>
    ''' <param name="filename"></param>
    ''' <param name="targetUsage"></param>
    ''' <param name="iniDictionary"></param>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As CorporateV10.Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional ByVal regionid As Int32 = 0)
        Try
            _folderName = folder.Trim()
            _filename = filename.Trim()
            ' Built from the trimmed folder and file names, so surrounding spaces never reach the
            ' saved path.
            _extractFilePath = $"{_folderName}\{_filename}"
            _folderName = folder.Trim()
            _filename = filename.Trim()
            _targetUsage = targetUsage
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary
            ' Both lookups are loaded once per instance and reused for every card or ledger
            ' record.
            _schoolsDict = CorporateV10.Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
            _workAreaDict = CorporateV10.Data.Collections.WorkAreas.GetWorkAreaDictionary()
        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace intact.
            Throw
        End Try
    End Sub
    ''' <summary>
    '''  Process selection
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ProcessExtract()

        Try
            ' The initial capacity is 1,000,000 characters; the builder still grows past that if
            ' needed.
            _outputDataSB = New StringBuilder(1000000)

            If _targetUsage = CorporateV10.Support.UsageContent.Payroll Then
                'Validate Cross reference items

                _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                ' The payroll flow saves its own output or error report, so nothing is saved here
                ' for it.
                Call ProcessPayroll()
            ElseIf _targetUsage = CorporateV10.Support.UsageContent.General_Ledger Then

                Call ProcessGeneralLedger()
                ' Only a successful save moves on to the posting-limit update; a failed save exits
                ' first, leaving the limit unchanged.
                If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show($"Attempt to save file to {_extractFilePath} has failed.", "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Exit Sub
                End If
                ' The new limit is the day after the end date, so the next ledger run can start
                ' where this one stopped.
                EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
            End If

        Catch ex As Exception

            Throw
        End Try

    End Sub
#Region " Payroll Processes"
    Private Sub ProcessPayroll()
        'Get needed Dictionaries and Lists 
        '  Time Cards               
        '  Person SSN-UDF Structure
        ' Paycode and WorkArea dictionaries
        Dim rawTimeCardSummaryList As BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem)
        Dim employeeKey As String
        Dim personSsnKeyStDict As Dictionary(Of Int32, CorporateV10.Data.SSN_Key)
        Dim useUdfasSsn As Boolean

        Dim payCodeName As String
        Dim payCodeInStCrossReference As String
        Dim payCodeInOtCrossReference As String
        Dim foundPayrollError As Boolean
        Dim errorPrompt As String

        Try
            ' Loads per-person summary hours by pay code for the region and date range, before any
            ' filtering.
            rawTimeCardSummaryList = CorporateV10.Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByWorkArea(_regionId, _startDate, _endDate)
            'remove time cards from non-processing days 
            Call EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(rawTimeCardSummaryList, _iniDictionary)

            If (rawTimeCardSummaryList.Count = 0) Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK,
                        MessageBoxIcon.Information)

                Exit Sub
            End If

            'Get Key identification from INI file
            employeeKey = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)

            'Test Load
            If employeeKey.Trim.Length = 0 Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' Stays False only for the ZalnevelSSN key; the branch below sets it for every other
            ' key value.
            useUdfasSsn = False

            'create key structure
            Dim paycodesDict = CorporateV10.Data.Collections.Paycodes.LoadPayCodeDictionary()

            ' Checks every card without stopping at the first problem, so all missing cross
            ' references are recorded in one run.
            For Each timeCardSummary In rawTimeCardSummaryList
                ' Throws KeyNotFoundException if a card's pay code ID is not in the pay code
                ' dictionary.
                payCodeName = paycodesDict(timeCardSummary.Paycode).PayCodeName.Trim()

                'Check Paycodes
                payCodeInStCrossReference = CorporateV10.Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, _iniDictionary).Trim()
                payCodeInOtCrossReference = CorporateV10.Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, _iniDictionary).Trim()

                ' A pay code needs an ST or OT cross reference only if the card has hours of that
                ' kind; an empty lookup result counts as missing.
                If timeCardSummary.STHours <> 0 And payCodeInStCrossReference.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummary.SchoolID).Code, timeCardSummary.PersonName, $"Pay Code ST {payCodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                    foundPayrollError = True
                End If
                If timeCardSummary.OTHours <> 0 And payCodeInOtCrossReference.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummary.SchoolID).Code, timeCardSummary.PersonName, $"Pay Code OT {payCodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                    foundPayrollError = True
                End If

                ' The work-area lookup runs for every card, but a missing entry is recorded only
                ' when the card has ST or OT hours.
                Dim workAreaInCrossReference As String = CorporateV10.Support.INI_SharedFileHander.RetrieveBaseValue("[WorkArea]", _workAreaDict(timeCardSummary.WorkArea).WorkAreaName.ToLower, _iniDictionary).Trim()
                If timeCardSummary.STHours <> 0 OrElse timeCardSummary.OTHours <> 0 Then
                    If workAreaInCrossReference.Trim.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummary.SchoolID).Code, timeCardSummary.PersonName, $"WorkArea {_workAreaDict(timeCardSummary.WorkArea).WorkAreaName} is not in the CorporateV10.txt", _payrollErrorDict)
                        foundPayrollError = True
                    End If
                End If
            Next
            'Check for Key ID errors . Check SSN validity
            If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                ' Comparisons ignore case. ZalnevelSSN checks SSNs, ZalnevelIDNum maps person IDs,
                ' and any other value is treated as the UDF name.
                If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                    personSsnKeyStDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(rawTimeCardSummaryList)
                Else
                    ' use udf for SSN
                    personSsnKeyStDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, rawTimeCardSummaryList)
                End If
                ' Set for every key except ZalnevelSSN. It makes the grouping below use the key
                ' value rather than the SSN.
                useUdfasSsn = True
                ' Any key error found sets the flag, and the run then stops before any output is
                ' built.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnKeyStDict, _schoolsDict, _payrollErrorDict, 1000) Then
                    foundPayrollError = True
                End If
            Else
                'is ZalnevelSSN
                personSsnKeyStDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, rawTimeCardSummaryList)
                ' When the key is ZalnevelSSN, the people's SSNs are checked instead of key
                ' values.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnKeyStDict, _schoolsDict, _payrollErrorDict) Then
                    foundPayrollError = True
                End If
            End If

            ' Display information and terminate if error found
            If foundPayrollError Then
                errorPrompt =
                    $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"

                Call EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorPrompt)

                Exit Sub
            End If

            'We should have all the data needed to parse through the data and build the Payroll output file
            Call BuildPayrollOutputFile(rawTimeCardSummaryList, paycodesDict, personSsnKeyStDict, useUdfasSsn)


            If CorporateV10.Support.FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Int32, CorporateV10.Data.PayCode), ByRef personSsnudfDict As Dictionary(Of Int32, CorporateV10.Data.SSN_Key), useUdf As Boolean)

        ' ProcessPayroll already exits on an empty list, so this guard matters only if another
        ' caller passes an empty list.
        If timeCardSummary.Count = 0 Then
            MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)

            Exit Sub
        End If
        Dim payCodeName As String
        Dim stCrossReferenceCode As String
        Dim otCrossReferenceCode As String
        Dim schoolCode As String
        Dim workAreaCode As String
        ' The two dictionaries share keys: summaryDict holds the first card seen for a key and
        ' supplies its pay code, school and work area; hoursDict holds the running hours total.
        Dim summaryDict As New Dictionary(Of String, CorporateV10.Data.TCSummaryHoursByPayCodeItem)
        Dim hoursDict As New Dictionary(Of String, Decimal)
        Dim key As String
        Dim summaryRecord As CorporateV10.Data.TCSummaryHoursByPayCodeItem
        'combine records          

        For Each summaryItem In timeCardSummary
            payCodeName = paycodesDict(summaryItem.Paycode).PayCodeName.Trim()
            stCrossReferenceCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, _iniDictionary).Trim()
            otCrossReferenceCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, _iniDictionary).Trim()
            ' The school code is mapped through [SchoolCode] when an entry exists; otherwise the
            ' school's own code is used unchanged.
            schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(summaryItem.SchoolID).Code.ToLower, _iniDictionary).Trim()
            If schoolCode.Trim.Length = 0 Then
                schoolCode = _schoolsDict(summaryItem.SchoolID).Code
            End If
            workAreaCode = CorporateV10.Support.INI_SharedFileHander.RetrieveBaseValue("[WorkArea]", _workAreaDict(summaryItem.WorkArea).WorkAreaName.ToLower, _iniDictionary).Trim()
            ' Like the validation pass, this check applies only to cards with hours.
            If workAreaCode.Trim.Length = 0 AndAlso (summaryItem.STHours <> 0 OrElse summaryItem.OTHours <> 0) Then
                ' Throwing ends the whole build and nothing is saved; the validation pass records
                ' the same condition earlier, so this is normally not reached.
                Throw New Exception($"CorporateV10.txt is missing the work area cross reference for {_workAreaDict(summaryItem.WorkArea).WorkAreaName}.{Environment.NewLine}Please add the required key.")
            End If
            ' The person part of the key is the key value when useUdf is True and the SSN
            ' otherwise; the two branches differ only in that part.
            If useUdf Then
                If summaryItem.STHours <> 0 Then
                    ' Space-separated key, for example "1234 101 infant REG". The last part is
                    ' read back as the pay cross-reference code when writing. The first card for a
                    ' key is stored, and the hours of every card are totalled per key.
                    key = String.Format("{0} {1} {2} {3}", personSsnudfDict(summaryItem.PersonID).Key, schoolCode, _workAreaDict(summaryItem.WorkArea).WorkAreaName.ToLower, stCrossReferenceCode)
                    If summaryDict.ContainsKey(key) Then
                        hoursDict(key) += summaryItem.STHours
                    Else
                        summaryDict.Add(key, summaryItem)
                        hoursDict.Add(key, summaryItem.STHours)
                    End If
                End If
                ' A card with ST 6 and OT 2 adds to two keys, one ending in its ST code and one in
                ' its OT code; a second matching card with ST 3 brings the ST key's total to 9.
                If summaryItem.OTHours <> 0 Then
                    key = String.Format("{0} {1} {2} {3}", personSsnudfDict(summaryItem.PersonID).Key, schoolCode, _workAreaDict(summaryItem.WorkArea).WorkAreaName.ToLower, otCrossReferenceCode)
                    If summaryDict.ContainsKey(key) Then
                        hoursDict(key) += summaryItem.OTHours
                    Else
                        summaryDict.Add(key, summaryItem)
                        hoursDict.Add(key, summaryItem.OTHours)
                    End If
                End If

            Else
                If summaryItem.STHours <> 0 Then
                    key = String.Format("{0} {1} {2} {3}", personSsnudfDict(summaryItem.PersonID).SSN, schoolCode, _workAreaDict(summaryItem.WorkArea).WorkAreaName.ToLower, stCrossReferenceCode)
                    If summaryDict.ContainsKey(key) Then
                        hoursDict(key) += summaryItem.STHours
                    Else
                        summaryDict.Add(key, summaryItem)
                        hoursDict.Add(key, summaryItem.STHours)
                    End If
                End If
                If summaryItem.OTHours <> 0 Then
                    key = String.Format("{0} {1} {2} {3}", personSsnudfDict(summaryItem.PersonID).SSN, schoolCode, _workAreaDict(summaryItem.WorkArea).WorkAreaName.ToLower, otCrossReferenceCode)
                    If summaryDict.ContainsKey(key) Then
                        hoursDict(key) += summaryItem.OTHours
                    Else
                        summaryDict.Add(key, summaryItem)
                        hoursDict.Add(key, summaryItem.OTHours)
                    End If
                End If

            End If

        Next

        'extract
        Dim Keys As New List(Of String)
        For Each kvp In summaryDict
            Keys.Add(kvp.Key)
        Next
        ' Sorting the keys orders the lines by person value, then school code, work area and pay
        ' cross reference, compared as plain strings.
        Keys.Sort()
        For Each key In Keys
            If summaryDict.ContainsKey(key) Then
                summaryRecord = summaryDict(key)
                ' The codes are looked up again from the stored first card, because hoursDict
                ' keeps only totals.
                payCodeName = paycodesDict(summaryRecord.Paycode).PayCodeName.Trim()
                stCrossReferenceCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, _iniDictionary).Trim()
                otCrossReferenceCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, _iniDictionary).Trim()
                schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(summaryRecord.SchoolID).Code.ToLower, _iniDictionary).Trim()
                If schoolCode.Trim.Length = 0 Then
                    schoolCode = _schoolsDict(summaryRecord.SchoolID).Code
                End If
                workAreaCode = CorporateV10.Support.INI_SharedFileHander.RetrieveBaseValue("[WorkArea]", _workAreaDict(summaryRecord.WorkArea).WorkAreaName.ToLower, _iniDictionary).Trim()
                Dim insideVCode As String
                Dim keyArray = Split(key, " ")

                ' The last space-separated part of the key is always the cross-reference code,
                ' even when the school code or work-area name contains spaces.
                insideVCode = keyArray(keyArray.Length - 1).Trim
                ' A case-insensitive match with the ST code decides whether the ST or the OT code
                ' is written with the key's total hours.
                If String.Compare(insideVCode, stCrossReferenceCode, True) = 0 Then
                    ' Line layout: person value, pay code, hours to two decimals, end date, five
                    ' empty fields, school code, work-area code, then trailing empty fields.
                    _outputDataSB.AppendFormat("{0},{1},{2},{3},,,,,,{4},{5},,,{6}", If(useUdf, personSsnudfDict(summaryRecord.PersonID).Key, personSsnudfDict(summaryRecord.PersonID).SSN), stCrossReferenceCode, FormatNumber(hoursDict(key), 2), $"{_endDate.Month}/{_endDate.Day}/{_endDate.Year}", schoolCode, workAreaCode, Environment.NewLine)
                Else
                    ' If a pay code's ST and OT codes are the same, its ST and OT hours share one
                    ' key, and their total is written under the ST code.
                    _outputDataSB.AppendFormat("{0},{1},{2},{3},,,,,,{4},{5},,,{6}", If(useUdf, personSsnudfDict(summaryRecord.PersonID).Key, personSsnudfDict(summaryRecord.PersonID).SSN), otCrossReferenceCode, FormatNumber(hoursDict(key), 2), $"{_endDate.Month}/{_endDate.Day}/{_endDate.Year}", schoolCode, workAreaCode, Environment.NewLine)
                End If
            End If
        Next

    End Sub


#End Region

    Private Sub ProcessGeneralLedger()

        Try

            'Setup LedgerEntry Start and End dates
            Dim summaryList = CorporateV10.Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

            Dim accountNumber As String = ""
            Dim glAccountNumber As String      'This will be accountlink value in crossreference file
            'Get any Cross Reference entries
            Dim ledgerCrossReference As Dictionary(Of String, String)
            ' An absent or empty [GLAcctCrossRef] section gives an empty map, so account numbers
            ' are written without mapping.
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                ledgerCrossReference = _iniDictionary("[GLAcctCrossRef]")
            Else
                ledgerCrossReference = New Dictionary(Of String, String)
            End If

            ' Totals for the open group; they are flushed and reset whenever the account changes.
            Dim debitTotal, creditTotal As Decimal
            debitTotal = 0
            creditTotal = 0

            Dim SchoolName As String = String.Empty

            ' Both start empty, so the first record never triggers a flush.
            Dim PreviousBuilding As String = String.Empty
            Dim PreviousAccount As String = String.Empty

            Dim hasData As Boolean = False

            For Each ledgerRecord In summaryList
                glAccountNumber = ledgerRecord.GlAccountNumber
                ' Everything from the first dot on is removed, e.g. "5100.1.4567" becomes "5100";
                ' this is the value looked up in the cross reference.
                If glAccountNumber.Contains(".") Then
                    glAccountNumber = glAccountNumber.Substring(0, glAccountNumber.IndexOf(".", StringComparison.Ordinal))
                End If

                'Now add in the Building (Provider Code)
                Dim Building As String = ledgerRecord.SchoolCode.Trim
                ' Building is kept to three characters: "A1234" keeps its last three, "234", and
                ' "7" is left-padded to "007".
                If Building.Length > 3 Then
                    Building = Right(Building, 3)
                ElseIf Building.Length < 3 Then
                    Do While Building.Length < 3
                        Building = $"0{Building}"
                    Loop
                End If

                Dim Account As String = $"{ledgerRecord.GlAccountNumber}"

                ' The part after the last dot is used, e.g. "5100.1.4567" gives "4567", trimmed to
                ' "567"; "5100.20" gives "20", padded to "020".
                If Account.Contains(".") Then
                    Account = Account.Substring(Account.LastIndexOf(".", StringComparison.Ordinal) + 1)

                    If Account.Length > 3 Then
                        Account = Right(Account, 3)
                    ElseIf Account.Length < 3 Then
                        Do While Account.Length < 3
                            Account = $"0{Account}"
                        Loop
                    End If
                Else
                    'Program has NO cost center (zero body)
                    Account = "XXX"
                End If
                ' Building and account parts are joined, e.g. "007" and "020" give "007020"; an
                ' account without a dot gives "007XXX".
                Account = Building & Account
                'end of account processing

                If Not String.IsNullOrEmpty(PreviousAccount) AndAlso String.Compare(ledgerRecord.GlAccountNumber, PreviousAccount, True) <> 0 AndAlso String.Compare(_schoolsDict(ledgerRecord.SchoolID).SchoolName, PreviousAccount, True) <> 0 Then
                    ' The map is searched with the lowercased account number; when it matches, the
                    ' mapped value replaces the account number.
                    If ledgerCrossReference.ContainsKey(accountNumber.ToLower) Then
                        accountNumber = ledgerCrossReference(accountNumber.ToLower)
                    End If

                    ' A negative total moves to the other column as a positive number. For example
                    ' debitTotal=0, creditTotal=-25 becomes debitTotal=25, creditTotal=0. Only creditTotal
                    ' is checked first, so if both are negative only creditTotal moves.
                    If creditTotal < 0 Then
                        debitTotal += Math.Abs(creditTotal)
                        creditTotal = 0
                    ElseIf debitTotal < 0 Then
                        creditTotal += Math.Abs(debitTotal)
                        debitTotal = 0
                    End If

                    ' A group with both totals zero writes nothing, e.g. debits of 40 and -40
                    ' cancel out.
                    If Not creditTotal = 0 OrElse Not debitTotal = 0 Then
                        ' Fields are tab-separated: mapped account, two empty fields,
                        ' building+account, "Import", end date, four empty fields, debit, credit,
                        ' school name.
                        _outputDataSB.AppendFormat("{0}{8}{8}{8}{1}{8}{2}{8}{3}{8}{8}{8}{8}{8}{4}{8}{5}{8}{6}{7}", accountNumber, PreviousBuilding, "Import", $"{_endDate.Month}/{_endDate.Day}/{_endDate.Year}", debitTotal.ToString("#0.00"), creditTotal.ToString("#0.00"), SchoolName, System.Environment.NewLine, vbTab)
                    End If
                    ' The reset happens before the current record's amount is added below, so that
                    ' amount opens the next group.
                    debitTotal = 0
                    creditTotal = 0
                End If

                ' These values describe the group that the current record now belongs to, and are
                ' written when the group is flushed.
                accountNumber = glAccountNumber     'This will be accountlink value in crossreference file
                PreviousAccount = ledgerRecord.GlAccountNumber
                PreviousBuilding = Account
                SchoolName = _schoolsDict(ledgerRecord.SchoolID).SchoolName

                ' Every type other than Debit is added to the credit total.
                If ledgerRecord.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                    debitTotal += ledgerRecord.Amount
                Else
                    creditTotal += ledgerRecord.Amount
                End If
                hasData = True
            Next

            ' The last group is never flushed inside the loop, so it is written here; hasData
            ' skips this when there were no records.
            If hasData Then
                If ledgerCrossReference.ContainsKey(accountNumber.ToLower) Then
                    accountNumber = ledgerCrossReference(accountNumber.ToLower)
                End If

                ' The negative-total handling is the same as inside the loop, applied to the last
                ' group.
                If creditTotal < 0 Then
                    debitTotal += Math.Abs(creditTotal)
                    creditTotal = 0
                ElseIf debitTotal < 0 Then
                    creditTotal += Math.Abs(debitTotal)
                    debitTotal = 0
                End If

                If Not creditTotal = 0 OrElse Not debitTotal = 0 Then
                    _outputDataSB.AppendFormat("{0}{8}{8}{8}{1}{8}{2}{8}{3}{8}{8}{8}{8}{8}{4}{8}{5}{8}{6}{7}", accountNumber, PreviousBuilding, "Import", $"{_endDate.Month}/{_endDate.Day}/{_endDate.Year}", debitTotal.ToString("#0.00"), creditTotal.ToString("#0.00"), SchoolName, System.Environment.NewLine, vbTab)
                End If
            End If

            'End of ledger extract process

        Catch ex As Exception
            Throw
        End Try

    End Sub
End Class
End Namespace
