' Builds an extract file for one region and date range. Depending on the usage chosen at
' construction, the file is either a fixed-width payroll import or a tab-separated general ledger
' report. ProcessExtract is the entry point and creates the shared StringBuilder. On the payroll
' path, time cards are checked against the INI dictionary, the school dictionary and an optional
' verify file, then split, merged and formatted. On the ledger path, account totals are written
' first and deposit rows after them. Both paths save to the same folder\filename path, which also
' receives the error report when payroll validation fails.
Namespace BusinessLayer.Center
Friend NotInheritable Class Center7649530088

    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' Destination for the finished extract and for the payroll error report; it is set once in the
    ''' constructor.
    ''' </summary>
    Private ReadOnly _extractFilePath As String = ""

    Private ReadOnly _targetUsage As Support.UsageContent
    Private ReadOnly _startDate As DateTime = #1/1/1900#
    Private ReadOnly _endDate As DateTime = #1/1/1900#
    Private ReadOnly _regionId As Integer
    ''' <summary>
    ''' Maps a bracketed section name such as "[PayCodeST]" to its key/value pairs. The constructor
    ''' stores the caller's dictionary instance, not a copy, so every lookup here reads the caller's
    ''' data.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Created only on the payroll path in ProcessExtract; the validation steps add messages to it,
    ''' grouped by error kind.
    ''' </summary>
    Private _payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))
    ''' <summary>
    ''' Keyed by school ID and read through the indexer, so a time card whose SchoolID is absent
    ''' raises KeyNotFoundException.
    ''' </summary>
    Private _schoolsDict As Dictionary(Of Integer, Data.School)
    ''' <summary>
    ''' Replaced on each ProcessExtract call, so text from an earlier run is not carried into a new
    ''' file.
    ''' </summary>
    Private _outputDataSb As Text.StringBuilder

#Region "Constructors"

    ''' <summary>
    ''' Sets no fields, so the path, dates, region and dictionaries keep their default values.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Trims the folder and filename and joins them with a backslash; for example " C:\Out " and
    ''' "pay.txt" give "C:\Out\pay.txt". The school dictionary is loaded here once and reused by
    ''' every later lookup. Dates left at their defaults are passed unchanged to the data loads.
    ''' </summary>
    Public Sub New(folder As String, filename As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As DateTime = #1/1/1900#, Optional ByVal endDate As DateTime = #1/1/1900#, Optional regionid As Integer = 0)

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
            _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its stack trace intact; the other
            ' catch blocks do the same.
            Throw
        End Try
    End Sub

#End Region

    Public Sub ProcessExtract()
        Try
            ' One million characters is only the starting capacity; the builder grows if the
            ' output is larger.
            _outputDataSb = New Text.StringBuilder(1000000)
            If _targetUsage = Support.UsageContent.Payroll Then
                '' Payroll Process
                _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                ' The error dictionary has to exist before ProcessPayroll runs, because every
                ' validation step records into it.
                ProcessPayroll()
            ElseIf _targetUsage = Support.UsageContent.General_Ledger Then
                ProcessGeneralLedger()
                ' A blank line separates the block of ledger totals from the block of deposit rows
                ' in the same file.
                _outputDataSb.Append(Environment.NewLine)
                ProcessDepositReports()
                ' The save result only decides whether the success message appears.
                If Support.FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' Runs whether or not the save reported success. The limit passed is one day past
                ' _endDate.
                EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Private Sub ProcessPayroll()
        Try

            ' Loads summed ST and OT hours per person, school and pay code for the region and
            ' range. Cards whose pay codes the INI marks to skip are removed in place before the
            ' empty check.
            Dim timeCards = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCards, _iniDictionary)
            ' With no cards left, the run stops here and no file is written.
            If timeCards.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Indexed by each card's pay code ID; a card whose pay code is missing from this
            ' dictionary raises KeyNotFoundException inside the loop.
            Dim paycodes = Data.Collections.Paycodes.LoadPayCodeDictionary()
            Dim hasErrors As Boolean
            Dim zalnevelPayrollCode, payrollSTCode, payrollOTCode As String

            ' Every card is checked and every problem recorded rather than stopping at the first
            ' one, so the report lists all issues together. hasErrors only decides, afterwards,
            ' whether output is built.
            For Each tc In timeCards
                zalnevelPayrollCode = paycodes(tc.Paycode).PayCodeName.Trim
                ' A blank pay code name counts as an error only when the card carries hours.
                If (tc.STHours <> 0) OrElse (tc.OTHours <> 0) Then
                    If zalnevelPayrollCode.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Zalnevel Pay Code '{paycodes(tc.Paycode).PayCodeName.Trim}' for  is not in the Zalnevel Paycode Dictionary", _payrollErrorDict)
                        hasErrors = True
                    End If
                End If
                ' Ini lookups use the lowercased Zalnevel pay code name as the key.
                payrollSTCode = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", zalnevelPayrollCode.ToLower, _iniDictionary).Trim()
                payrollOTCode = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", zalnevelPayrollCode.ToLower, _iniDictionary).Trim()

                ' A mapped code must be one or two characters because each output line reserves a
                ' two-character pay code column. A card with zero ST hours is not checked for an
                ' ST code.
                If tc.STHours <> 0 AndAlso payrollSTCode.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Pay Code ST {zalnevelPayrollCode} is not in the CorporateV10.txt", _payrollErrorDict)
                    hasErrors = True
                ElseIf tc.STHours <> 0 AndAlso payrollSTCode.Length > 2 Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Pay Code ST {zalnevelPayrollCode} is greater than two characters in the CorporateV10.txt", _payrollErrorDict)
                    hasErrors = True
                End If
                ' A school code is required only for hours worked away from the person's primary
                ' school. This matches the output line, which leaves the school column blank when
                ' the two schools match.
                If tc.STHours <> 0 AndAlso tc.PrimarySchoolID <> tc.SchoolID AndAlso Support.INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(tc.SchoolID).Code.ToLower, _iniDictionary).Trim = "" Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"School Code {_schoolsDict(tc.SchoolID).Code.ToLower} is not in the CorporateV10.txt", _payrollErrorDict)
                    hasErrors = True
                End If

                ' The OT checks mirror the ST checks above, using the OT code and OT hours.
                If tc.OTHours <> 0 AndAlso payrollOTCode.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Pay Code OT {zalnevelPayrollCode} is not in the CorporateV10.txt", _payrollErrorDict)
                    hasErrors = True
                ElseIf tc.OTHours <> 0 AndAlso payrollOTCode.Length > 2 Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Pay Code OT {zalnevelPayrollCode} is greater than two characters in the CorporateV10.txt", _payrollErrorDict)
                    hasErrors = True
                End If
                If tc.OTHours <> 0 AndAlso tc.PrimarySchoolID <> tc.SchoolID AndAlso Support.INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(tc.SchoolID).Code.ToLower, _iniDictionary).Trim.Trim.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"School Code {_schoolsDict(tc.SchoolID).Code.ToLower} is not in the CorporateV10.txt", _payrollErrorDict)
                    hasErrors = True
                End If
            Next

            ' Maps person ID to its key/SSN structure. The key from this map is written in the
            ' first column of every output line and is part of the merge key in
            ' PreProcessTimeCards.
            Dim personudfSsnStructureDict As Dictionary(Of Integer, Data.SSN_Key)
            ' With the literal "ZalnevelIDNum", the first comparison is non-zero and the second is
            ' zero, so the person-ID loader and the verify-file checks run.
            If String.Compare("ZalnevelIDNum".Trim, "ZalnevelSSN", True) <> 0 Then
                If String.Compare("ZalnevelIDNum".Trim, "ZalnevelIDNum", True) = 0 Then
                    personudfSsnStructureDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCards)
                Else
                    personudfSsnStructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict("ZalnevelIDNum", timeCards)
                End If

                ' A True result from the key validation marks the run as failed without stopping
                ' the remaining checks.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors("ZalnevelIDNum", personudfSsnStructureDict, _schoolsDict, _payrollErrorDict, 1000) Then
                    hasErrors = True
                End If
                ' Reads "verifyfilepath" from the region's payroll section; an empty value skips
                ' all of the verify-file checks below.
                Dim verifyFilePath = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                If verifyFilePath.Trim.Length > 0 Then
                    ' A configured file that is missing aborts at once. Unlike validation errors,
                    ' nothing is written to the extract path in this case.
                    If Not IO.File.Exists(verifyFilePath) Then
                        MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If

                    ' In this branch the SSN checks run only when a verify file is configured.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personudfSsnStructureDict, _schoolsDict, _payrollErrorDict) Then
                        hasErrors = True
                    End If

                    ' Filled from the verify file as SSN to key, then passed with the time cards
                    ' so their keys can be compared against it.
                    Dim personIdSsnDict As New Dictionary(Of String, String)
                    If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(personIdSsnDict, verifyFilePath, _payrollErrorDict, "ZalnevelIDNum") Then
                        hasErrors = True
                    End If

                    If EtlSharedPayrollClass.ValidateUdfFileData("ZalnevelIDNum", timeCards, personIdSsnDict, personudfSsnStructureDict, _schoolsDict, _payrollErrorDict, "-") Then
                        hasErrors = True
                    End If
                End If
            Else
                '' This is for the option where the key is the SSN.  no verification against external vendor file required
                personudfSsnStructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict("ZalnevelIDNum", timeCards)
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personudfSsnStructureDict, _schoolsDict, _payrollErrorDict) Then
                    hasErrors = True
                End If
            End If

            ' A failed run writes its error report to the extract path instead of payroll lines,
            ' so no partial import file is produced.
            If hasErrors Then
                '' There are errors which should be reviewed and resolved before the payroll import file is created
                Dim errorMessage = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorMessage)
                Exit Sub
            End If

            ' Cards are first split into ST-only and OT-only rows, merged and sorted, and then
            ' formatted as one line per nonzero hours value.
            timeCards = PreProcessTimeCards(timeCards, paycodes, _iniDictionary, personudfSsnStructureDict, "ZalnevelIDNum".Trim)
            Dim outputList = BuildPayrollOutputFileForPayChex(timeCards, personudfSsnStructureDict, _iniDictionary, _schoolsDict)

            ' Each line already ends in a newline, so appending the lines in order gives the
            ' file's layout.
            For Each line In outputList
                _outputDataSb.AppendFormat("{0}", line)
            Next
            If Support.FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads a comma-separated verify file in which field one is the SSN and field two is the
    ''' employee key; lines with fewer than two fields are ignored. The first occurrence of an SSN
    ''' is kept. A repeated SSN, or a key seen before, is recorded as a verify-file error and makes
    ''' the result True.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of Support.PayrollError, List(Of String)), employeeKey As String) As Boolean
        Dim rtnBool As Boolean
        Dim reg As New Text.RegularExpressions.Regex("\s+")
        Dim keyList As New List(Of String)

        Using tr As New IO.StreamReader(filePath)
            Try
                While tr.Peek <> -1
                    ' Whitespace runs collapse to one space before the split. For example, "111,
                    ' B7" becomes "111, B7", giving SSN "111" and key " B7". The dictionary stores
                    ' the key untrimmed, while the duplicate check compares the trimmed "B7".
                    Dim t() = Split(reg.Replace(tr.ReadLine, " "), ",")
                    If t.Length > 1 Then
                        Dim ssn = t(0)
                        Dim zalnevelIDNum = t(1)

                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            rtnBool = True
                            EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, zalnevelIDNum, $"The SSN {ssn} is duplicated in {filePath}.", errorDict)
                        Else
                            importSsnKeyDictionary.Add(ssn, zalnevelIDNum)
                        End If

                        ' List.Contains scans the whole list, so this check slows as the square of
                        ' the number of lines.
                        If keyList.Contains(zalnevelIDNum.Trim) Then
                            rtnBool = True
                            EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, zalnevelIDNum, $"{employeeKey} {zalnevelIDNum} is duplicated in {filePath}.", errorDict)
                        Else
                            keyList.Add(zalnevelIDNum.Trim)
                        End If
                    End If
                End While

            Catch ex As Exception
                Throw
            Finally
                tr.Close()
            End Try
        End Using

        Return rtnBool
    End Function

    ''' <summary>
    ''' Splits each card into an ST row and an OT row, each holding only its own hours and, in
    ''' SecondaryPayCode, the INI code for that kind. A card with both kinds of hours gives two
    ''' rows, and one with neither gives none. The rows are new objects, so adding hours to them
    ''' later leaves the input cards unchanged.
    ''' </summary>
    Private Function PreProcessTimeCards(timeCardSummary As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, Data.PayCode), iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), personSsnudfDict As Dictionary(Of Integer, Data.SSN_Key), employeekey As String) As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)

        Dim revisedTimeCardSummary As New ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
        For Each tc In timeCardSummary
            Dim zalnevelPayrollCode = paycodesDict(tc.Paycode).PayCodeName.Trim
            Dim payrollSTCode = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", zalnevelPayrollCode.ToLower, iniDictionary).Trim()
            Dim payrollOTCode = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", zalnevelPayrollCode.ToLower, iniDictionary).Trim()
            If tc.STHours <> 0 Then
                Dim tcST As New Data.TCSummaryHoursByPayCodeItem
                tcST.DepartmentID = tc.DepartmentID
                tcST.PersonID = tc.PersonID
                tcST.Paycode = tc.Paycode
                tcST.SecondaryPayCode = payrollSTCode
                tcST.STHours = tc.STHours
                tcST.OTHours = 0D
                tcST.EmployeeSchoolID = tc.EmployeeSchoolID
                tcST.PersonName = tc.PersonName
                tcST.SchoolID = tc.SchoolID
                tcST.PrimarySchoolID = tc.PrimarySchoolID
                tcST.WorkArea = tc.WorkArea
                revisedTimeCardSummary.Add(tcST)
            End If
            If tc.OTHours <> 0 Then
                Dim tcOT As New Data.TCSummaryHoursByPayCodeItem
                tcOT.DepartmentID = tc.DepartmentID
                tcOT.PersonID = tc.PersonID
                tcOT.Paycode = tc.Paycode
                tcOT.SecondaryPayCode = payrollOTCode
                tcOT.STHours = 0D
                tcOT.OTHours = tc.OTHours
                tcOT.EmployeeSchoolID = tc.EmployeeSchoolID
                tcOT.PersonName = tc.PersonName
                tcOT.SchoolID = tc.SchoolID
                tcOT.PrimarySchoolID = tc.PrimarySchoolID
                tcOT.WorkArea = tc.WorkArea
                revisedTimeCardSummary.Add(tcOT)
            End If

        Next
        ' Rows merge when key (or SSN when employeekey is "ZalnevelSSN"), person, employee school,
        ' primary school, work school, mapped code and pay code all match. For example, two rows
        ' differing only in WorkArea, with 4 and 3.5 ST hours, become one row of 7.5 hours that
        ' keeps the first row's WorkArea and DepartmentID.
        Dim consolodatedDictTcSummary As New Dictionary(Of String, Data.TCSummaryHoursByPayCodeItem)
        Dim sortkeyList As New List(Of String)
        For Each line In revisedTimeCardSummary
            Dim ssnKey As String
            If String.Compare(employeekey.Trim(), "ZalnevelSSN", True) <> 0 Then
                ' personSsnudfDict must hold every person ID that appears on the cards, or the
                ' indexer throws.
                ssnKey = $"{personSsnudfDict(line.PersonID).Key}_{line.PersonID}_{line.EmployeeSchoolID}_{line.PrimarySchoolID}_{line.SchoolID}_{line.SecondaryPayCode}_{line.Paycode.ToString}"
            Else
                ssnKey = $"{personSsnudfDict(line.PersonID).SSN}_{line.PersonID}_{line.EmployeeSchoolID}_{line.PrimarySchoolID}_{line.SchoolID}_{line.SecondaryPayCode}_{line.Paycode.ToString}"
            End If

            If consolodatedDictTcSummary.ContainsKey(ssnKey) Then
                consolodatedDictTcSummary(ssnKey).STHours += line.STHours
                consolodatedDictTcSummary(ssnKey).OTHours += line.OTHours
            Else
                ' The first row seen for a key becomes the accumulator for later matches, and its
                ' key is recorded for sorting.
                consolodatedDictTcSummary.Add(ssnKey, line)
                sortkeyList.Add(ssnKey)
            End If
        Next

        ' Default string sort on the composite key, so the order is textual: a key starting "10_"
        ' sorts before one starting "9_".
        sortkeyList.Sort()

        Dim consolodatedAndSortedTimeCardList As New ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
        For Each sortedkey In sortkeyList
            If consolodatedDictTcSummary.ContainsKey(sortedkey) Then
                consolodatedAndSortedTimeCardList.Add(consolodatedDictTcSummary(sortedkey))
            End If
        Next


        Return consolodatedAndSortedTimeCardList
    End Function

    ''' <summary>
    ''' Builds one fixed-width line per nonzero hours value, with these fields in order: key
    ''' right-aligned in 6 characters, 25 spaces, school code in 6 (blank when the work school is
    ''' the primary school), 13 spaces, "E", the two-character code, 9 spaces, hours with two
    ''' decimals right-aligned in 8, then 63 spaces. Alignment pads short values but never cuts long
    ''' ones.
    ''' </summary>
    Private Function BuildPayrollOutputFileForPayChex(ByRef timeCardSummary As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByRef personSsnudfDict As Dictionary(Of Integer, Data.SSN_Key), ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), schoolsDict As Dictionary(Of Integer, Data.School)) As List(Of String)

        Dim outputlist As New List(Of String)
        For Each tc In timeCardSummary
            If tc.STHours <> 0 Then
                ' For example, key "4521" with 7.5 ST hours gives "  4521" and "    7.50" in their
                ' columns. IIf evaluates both branches, so the INI lookup runs even when the two
                ' schools match and its result is then discarded.
                outputlist.Add($"{personSsnudfDict(tc.PersonID).Key,6}{" ",25}{IIf(tc.PrimarySchoolID = tc.SchoolID, "", Support.INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(tc.SchoolID).Code.ToLower, iniDictionary).Trim),6}{" ",13}{"E",1}{tc.SecondaryPayCode,2}{"",9}{FormatNumber(tc.STHours, 2),8}{" ",63}{Environment.NewLine}")
            End If
            If tc.OTHours <> 0 Then
                outputlist.Add($"{personSsnudfDict(tc.PersonID).Key,6}{" ",25}{IIf(tc.PrimarySchoolID = tc.SchoolID, "", Support.INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(tc.SchoolID).Code.ToLower, iniDictionary).Trim),6}{" ",13}{"E",1}{tc.SecondaryPayCode,2}{" ",9}{FormatNumber(tc.OTHours, 2),8}{" ",63}{Environment.NewLine}")
            End If
        Next
        Return outputlist
    End Function

    ''' <summary>
    ''' Writes one total row per run of records that share a region code, school code and GL account
    ''' number, so the records must arrive grouped by account.
    ''' </summary>
    Private Sub ProcessGeneralLedger()
        Try
            Dim journalSummaryInfo As List(Of Data.GLJournalSummaryInfo)

            ' Records are totalled only while consecutive records share an account. The same
            ' account split across non-adjacent records therefore produces separate total rows.
            journalSummaryInfo = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

            ' Holds the composite account of the group being totalled; it stays empty until the
            ' first record.
            Dim previousAccount = ""
            Dim newAccount As String

            '*** Cross Reference GL Accounts if needed
            Dim iniGlAccountXRefDictionary As Dictionary(Of String, String)
            ' The cross-reference section maps a lowercased "region.school.account" string to
            ' replacement account text. When the section is absent or empty, an empty map leaves
            ' every account unchanged.
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                iniGlAccountXRefDictionary = _iniDictionary.Item("[GLAcctCrossRef]")
            Else
                iniGlAccountXRefDictionary = New Dictionary(Of String, String)
            End If

            Dim debitAmount As Decimal = 0
            Dim creditAmount As Decimal = 0

            Dim recordRegionCode = String.Empty
            Dim recordSchoolCode = String.Empty
            Dim recordAccountNumber = String.Empty
            Dim dataFound As Boolean = False

            'output the Header Row
            _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, vbTab)

            For Each record In journalSummaryInfo
                ' The composite account used for the cross-reference lookup; when it is not
                ' mapped, it is printed as is in the GL Number column.
                newAccount = $"{record.RegionCode}.{record.SchoolCode}.{record.GlAccountNumber}"

                ' The empty check skips the first record, so nothing is written before any total
                ' exists. A change of region or school code also starts a new total.
                If Not String.IsNullOrEmpty(recordAccountNumber) AndAlso (String.Compare(record.GlAccountNumber, recordAccountNumber, True) <> 0 OrElse String.Compare(record.RegionCode, recordRegionCode, True) <> 0 OrElse String.Compare(record.SchoolCode, recordSchoolCode, True) <> 0) Then
                    'moved to new account
                    If iniGlAccountXRefDictionary.ContainsKey(previousAccount.ToLower) Then
                        ' The lookup uses the previous group's composite, because the row about to
                        ' be written is for the group just finished.
                        previousAccount = iniGlAccountXRefDictionary(previousAccount.ToLower)
                    End If
                    ' A negative side is moved to the other side as a positive amount; for
                    ' example, debits 100 and credits -30 give debits 130 and credits 0. Only one
                    ' side is adjusted, so when credits are negative, a negative debit total is
                    ' left as it is.
                    If creditAmount < 0 Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0D
                    ElseIf debitAmount < 0 Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0D
                    End If

                    ' Only groups whose two totals are both zero are dropped; a group with 100
                    ' debit and 100 credit is still written.
                    If creditAmount <> 0 OrElse debitAmount <> 0 Then

                        'ouput previous account total 
                        _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", recordRegionCode, recordSchoolCode, previousAccount, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                    End If

                    'reset the credit and debit amounts
                    debitAmount = 0
                    creditAmount = 0

                End If
                ' These remember the current record so the next record can detect a group change,
                ' and so the finished group's row can print its region and school.
                previousAccount = newAccount
                recordAccountNumber = record.GlAccountNumber
                recordRegionCode = record.RegionCode
                recordSchoolCode = record.SchoolCode

                ' Debit amounts go to the debit column; all other types go to the credit column.
                If record.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                    debitAmount += record.Amount
                Else
                    creditAmount += record.Amount
                End If
                ' Guards the final flush, so an empty result writes only the header row.
                dataFound = True
            Next
            ' Flushes the last group, which the loop cannot write because no later record follows
            ' it to change the account.
            If dataFound Then
                If iniGlAccountXRefDictionary.ContainsKey(previousAccount.ToLower) Then
                    previousAccount = iniGlAccountXRefDictionary(previousAccount.ToLower)
                End If
                If creditAmount < 0 Then
                    debitAmount += Math.Abs(creditAmount)
                    creditAmount = 0D
                ElseIf debitAmount < 0 Then
                    creditAmount += Math.Abs(debitAmount)
                    debitAmount = 0D
                End If
                If creditAmount <> 0 OrElse debitAmount <> 0 Then
                    'ouput previous account total 
                    _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", recordRegionCode, recordSchoolCode, previousAccount, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes one tab-separated row per deposit record, with no grouping, and applies the same
    ''' account cross-reference as the ledger totals.
    ''' </summary>
    Private Sub ProcessDepositReports()
        Try
            Dim depositReports As List(Of Data.GLDepositReportSummaryInfo)
            Dim ledgerAccount As String

            depositReports = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

            '*** Cross Reference GL Accounts if needed
            Dim iniGlAccountXRefDictionary As Dictionary(Of String, String)
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                iniGlAccountXRefDictionary = _iniDictionary.Item("[GLAcctCrossRef]")
            Else
                iniGlAccountXRefDictionary = New Dictionary(Of String, String)
            End If

            'output the Header Row
            _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, vbTab)

            For Each record In depositReports
                ledgerAccount = $"{record.RegionCode}.{record.SchoolCode}.{record.GlAccountNumber}"

                If iniGlAccountXRefDictionary.ContainsKey(ledgerAccount.ToLower) Then
                    ledgerAccount = iniGlAccountXRefDictionary(ledgerAccount.ToLower)
                End If

                ' The post date is written as a two-digit day, abbreviated month name and
                ' four-digit year in the current culture. The amount and the batch flag use
                ' default formatting, so the batch column reads True or False.
                _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}",
                        record.RegionCode,
                        record.SchoolCode,
                        ledgerAccount,
                        record.PostDate.ToString("dd MMM yyyy"),
                        record.SchoolDepositNumber,
                        record.Amount,
                        record.IsTEBatch,
                        Environment.NewLine,
                        vbTab)

            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
End Namespace
