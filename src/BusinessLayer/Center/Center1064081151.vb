' Builds one fixed-format extract file for a region and date range, in one of two ways chosen by
' the target usage given to the constructor. For payroll, ProcessPayroll loads summarized time
' cards and checks their pay codes, school codes and employee keys against INI-style settings. If
' any check fails it writes an error report; otherwise the cards pass through PreProcessTimeCards
' and BuildPayrollOutputFile to become sorted fixed-width lines. For the general ledger,
' ProcessGeneralLedger writes tab-separated account totals and ProcessDepositReports adds one
' tab-separated line per deposit, both into the shared StringBuilder. ProcessExtract is the entry
' point: it creates the builder and the payroll error dictionary that the other methods write
' into.
Imports System.ComponentModel
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports System.Text

Namespace BusinessLayer.Center


    ''' <summary>
    ''' Each instance is tied to one path, usage, region and date range, all fixed at construction.
    ''' The StringBuilder and payroll error dictionary are created again on each ProcessExtract
    ''' call.
    ''' </summary>
    Friend NotInheritable Class Center1064081151
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Holds the output path for a successful extract and also the path the payroll error
        ''' report is written to when validation fails.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' Created in ProcessExtract, so the Process methods depend on that call having run first.
        ''' Every section of a run collects here and is saved in a single write.
        ''' </summary>
        Private _outputDataSB As StringBuilder
        ''' <summary>
        ''' Both dates are replaced in the constructor; these initial values equal the defaults of
        ''' its optional parameters.
        ''' </summary>
        Private _startDate As DateTime = New DateTime(1900, 1, 1)
        Private _endDate As DateTime = New DateTime(1900, 1, 1)

        ''' <summary>
        ''' Settings grouped by bracketed section name such as "[PayCodeST]" or "[GLAcctCrossRef]".
        ''' The code here lowercases its lookup keys before searching a section.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Collects validation messages by error kind during a payroll run. It is passed to the
        ''' shared helpers that record errors and write the error report.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Keyed by school ID. Each time card's SchoolID is looked up here for error messages and
        ''' for the school-code setting, so every card's school must be present or the indexer
        ''' throws.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Center1064081151"/> class.
        ''' </summary>
        ''' <param name="folder">The folder of the extract file.</param>
        ''' <param name="filename">The filename.</param>
        ''' <param name="targetUsage">The target usage.</param>
        ''' <param name="iniDictionary">The ini dictionary.</param>
        ''' <param name="startDate">The start date.</param>
        ''' <param name="endDate">The end date.</param>
        ''' <param name="regionid">The regionid.</param>
        Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#,
                Optional ByVal regionid As Integer = Nothing)
            ' Only stores settings and loads schools; no data is read or written until
            ' ProcessExtract runs.
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                ' Both parts are trimmed and joined with a backslash, so "C:\out" and " pay.txt "
                ' become "C:\out\pay.txt".
                _extractFilePath = $"{_folderName}\{_filename}"

                _folderName = folder.Trim
                _filename = filename.Trim
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                ' A region ID left at its default arrives as 0, because Nothing converts to the
                ' Integer default.
                _regionId = regionid
                ' Only the reference is kept, and the same dictionary object is read and passed to
                ' the shared helpers for the whole run.
                _iniDictionary = iniDictionary

                ' Loaded once per instance for all schools, so every card's school and primary
                ' school can be resolved without further loads.
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Processes the extract.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                ' A new builder on each call keeps a second run from appending to the first. The
                ' capacity only reserves space, and the builder grows past it if needed.
                _outputDataSB = New StringBuilder(1000000)

                ' A usage other than Payroll or General_Ledger does nothing and saves no file.
                If _targetUsage = UsageContent.Payroll Then
                    ' Must exist before ProcessPayroll because its validation steps record into
                    ' it.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ' The payroll path saves its own file or error report, so nothing is saved
                    ' here for it.
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ' The ledger totals are written first; the order of the calls below sets the
                    ' order of the sections in the file.
                    ProcessGeneralLedger()
                    ' Leaves an empty line between the account-total section and the deposit
                    ' section. Each section writes its own header row.
                    _outputDataSB.Append(Environment.NewLine)
                    ProcessDepositReports()
                    ' Saves even when both sections hold only their headers. The message box
                    ' appears only when the helper reports success.
                    If Support.FileHelper.SaveDataToFile(_outputDataSB.ToString(), _extractFilePath) =
                       True Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}",
                                        "General Ledger Process Completed",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    End If

                    ' Runs after the save attempt whatever its result. It passes the day after the
                    ' end date as the region's new posting limit, so an end date on the last day
                    ' of a month passes the first of the next month.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Processes the payroll.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                ' Each returned item carries both STHours and OTHours for one person, school and
                ' pay code in the region and range.
                Dim timeCardSummary = Data.Collections.TimeCardsPersonsSummaries _
                    .Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)

                ' Filtering happens before the empty check, so a range whose cards are all skipped
                ' is reported as having no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                ' An empty range stops here without writing any file.
                If timeCardSummary.Count = 0 Then
                    Windows.Forms.MessageBox.Show(
                        "No time cards to process in the selected date range",
                        "No Time Cards",
                        Windows.Forms.MessageBoxButtons.OK,
                        Windows.Forms.MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' The section name embeds the region's payroll code, so each payroll region needs
                ' its own employeekey. Its value decides how people are identified in the output.
                Dim employeeKey As String =
                        INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)

                ' A blank key aborts before any validation, so no error file is written in this
                ' case.
                If employeeKey.Trim().Length = 0 Then
                    Windows.Forms.MessageBox.Show(
                        $"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.",
                        "Payroll Run Aborted",
                        Windows.Forms.MessageBoxButtons.OK,
                        Windows.Forms.MessageBoxIcon.Stop)
                    Exit Sub
                End If

                ' Set to True for every employeekey except ZalnevelSSN. It decides whether
                ' BuildPayrollOutputFile writes SSN_Key.Key or SSN_Key.SSN.
                Dim isUdf As Boolean = False

                Dim paycodesDict = Data.Collections.Paycodes.LoadPayCodeDictionary()
                ' Starts False. The checks below only ever set it, so all problems across all
                ' cards are recorded before processing stops.
                Dim atLeastOneError As Boolean
                ' Validation loop: it reports problems but builds nothing. PreProcessTimeCards
                ' repeats the same lookups later and relies on these checks having passed.
                For Each tc In timeCardSummary
                    ' The card's pay code must exist in the pay code dictionary. The trimmed name,
                    ' lowercased, is the key into both pay code sections.
                    Dim payCodeName As String =
                            paycodesDict(tc.Paycode).PayCodeName.Trim

                    ' Straight-time and overtime map through separate sections, so one pay code
                    ' can produce two different output codes.
                    Dim secondaryPayCodeST As String =
                            INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower(), _iniDictionary).Trim

                    Dim secondaryPayCodeOT As String =
                            INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower(), _iniDictionary).Trim

                    ' Check for issues with Second Paycode - missing, too long
                    If tc.STHours <> 0 And secondaryPayCodeST.Length = 0 Then
                        ' Empty second Paycode
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                                                 _schoolsDict(tc.SchoolID).Code,
                                                                 tc.PersonName,
                                                                 $"Pay Code ST {payCodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        atLeastOneError = True
                    ElseIf tc.STHours <> 0 And secondaryPayCodeST.Length > 14 Then
                        ' paycode too long
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                                                 _schoolsDict(tc.SchoolID).Code,
                                                                 tc.PersonName,
                                                                 $"Pay Code ST {payCodeName} is greater than 14 characters in the CorporateV10.txt", _payrollErrorDict)
                        atLeastOneError = True
                    End If
                    ' Overtime is checked independently of straight time, so one card can record
                    ' two errors. A missing OT mapping is accepted when OTHours is 0, and likewise
                    ' for ST.
                    If tc.OTHours <> 0 And secondaryPayCodeOT.Length = 0 Then
                        ' Empty second Paycode
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                                                 _schoolsDict(tc.SchoolID).Code,
                                                                 tc.PersonName,
                                                                 $"Pay Code OT {payCodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        atLeastOneError = True
                    ElseIf tc.OTHours <> 0 And secondaryPayCodeOT.Length > 14 Then
                        ' paycode too long
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                                                 _schoolsDict(tc.SchoolID).Code,
                                                                 tc.PersonName,
                                                                 $"Pay Code OT {payCodeName} is greater than 14 characters in the CorporateV10.txt", _payrollErrorDict)
                        atLeastOneError = True
                    End If

                    ' Looked up by the lowercased school code. The value found is what
                    ' BuildPayrollOutputFile writes in the school column, not the school's own
                    ' code.
                    Dim sssnformat As String = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(tc.SchoolID).Code.ToLower(), _iniDictionary).Trim

                    ' Checked once per card, so a school missing from the settings is recorded
                    ' again for each card at that school.
                    If sssnformat.Trim().Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                                                 _schoolsDict(tc.SchoolID).Code,
                                                                 tc.PersonName,
                                                                 $"School Code {_schoolsDict(tc.SchoolID).Code.ToLower()} is not in the CorporateV10.txt", _payrollErrorDict)
                        atLeastOneError = True
                    ElseIf sssnformat.Trim().Length > 10 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                                                 _schoolsDict(tc.SchoolID).Code,
                                                                 tc.PersonName,
                                                                 $"School Code {_schoolsDict(tc.SchoolID).Code.ToLower()} is greater than ten characters in the CorporateV10.txt", _payrollErrorDict)
                        atLeastOneError = True
                    End If

                Next tc

                'Key: PersonID, Value: PersonKey or SSN (9 digits)
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
                ' Build and fill Dictionary. Dependent on Region and Usage Person Key may be:
                ' Primary Employee SSN (mostly)
                ' PrimaryPIN
                ' PrimaryEmployeeNumber
                ' Gov State ID
                ' UDF1

                If String.Compare(employeeKey.Trim(), "ZalnevelSSN", True) <> 0 Then
                    ' Both comparisons ignore case, so "zalnevelidnum" also matches. ZalnevelIDNum
                    ' builds keys from the cards' person IDs; any other non-SSN setting goes to
                    ' the generic loader along with the key name.
                    If String.Compare(employeeKey.Trim(), "ZalnevelIDNum", True) = 0 Then
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personSsnudfDict =
                            EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    End If
                    ' Any employeekey other than ZalnevelSSN writes SSN_Key.Key; ZalnevelSSN writes
                    ' SSN_Key.SSN.
                    isUdf = True

                    ' The argument 9 equals the width of the person column in
                    ' BuildPayrollOutputFile's line layout.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey,
                                                                                                    personSsnudfDict,
                                                                                                    _schoolsDict,
                                                                                                    _payrollErrorDict, 9) Then
                        atLeastOneError = True
                    End If
                Else
                    ' ZalnevelSSN uses the same generic loader, but its result is checked for SSN
                    ' errors rather than key errors.
                    personSsnudfDict =
                        EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict,
                          _schoolsDict,
                          _payrollErrorDict) Then
                        atLeastOneError = True
                    End If
                End If

                'Handle bad data and errors 
                If atLeastOneError Then
                    ' Shown through OutputErrorInformation together with the recorded errors.
                    Dim message As String =
                            $"Errors have been discovered which prevent further processing of the " &
                            $"Payroll Extract File.{Environment.NewLine}" &
                            $"All error have been written to {_extractFilePath} for your review"

                    ' The error report goes to the same path a successful extract would use.
                    ' Nothing from _outputDataSB is saved on this path.
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, message)
                    Exit Sub
                End If
                'End Bad Data 

                ' Pre Process Time Cards
                Dim processedTimeCardSummary = PreProcessTimeCards(timeCardSummary, paycodesDict, _iniDictionary)

                ' Build File
                Dim uncombinedGeneralLedgerTransactions As List(Of String) =
                        BuildPayrollOutputFile(processedTimeCardSummary, personSsnudfDict, isUdf, _iniDictionary,
                                               _schoolsDict)

                ' Create Output File 
                For Each entry As String In uncombinedGeneralLedgerTransactions
                    ' Each entry already ends in a line break, so appending them in order gives
                    ' one record per line in sorted order.
                    _outputDataSB.AppendFormat("{0}", entry)
                Next

                ' Reached only after validation passes. In this path the builder holds just the
                ' payroll lines.
                If Support.FileHelper.SaveDataToFile(_outputDataSB.ToString(), _extractFilePath) = True Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}",
                                    "Payroll Process Completed",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                End If
            Catch
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Pre processes the time cards.
        ''' Separates summed ST/Regular and OT pay into two separate records
        ''' </summary>
        ''' <param name="timeCardSummary">The time card summary.</param>
        ''' <param name="paycodesDict">The paycodes dictionary.</param>
        ''' <param name="iniDictionary">The ini dictionary.</param>
        ''' <returns></returns>
        Private Function PreProcessTimeCards(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                             ByVal paycodesDict As Dictionary(Of Integer, PayCode),
                                             ByVal iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) _
                As BindingList(Of TCSummaryHoursByPayCodeItem)

            ' Split step: each input card becomes up to two new items, one with only straight-time
            ' hours and the ST secondary code, and one with only overtime hours and the OT code. A
            ' card with zero in both produces nothing.
            Dim newTimeCardSummary As New BindingList(Of TCSummaryHoursByPayCodeItem)

            For Each tc In timeCardSummary
                Dim payCodeName As String =
                        paycodesDict(tc.Paycode).PayCodeName.Trim

                ' Repeats the lookups made during validation, so for any nonzero hours the
                ' secondary code found here is nonblank and at most 14 characters.
                Dim secondaryPayCodeST As String =
                        INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower(), iniDictionary).Trim

                Dim secondaryPayCodeOT As String =
                        INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower(), iniDictionary).Trim

                ' The test is for nonzero rather than positive, so negative hours are carried
                ' through as their own records.
                If tc.STHours <> 0 Then
                    ' New items are built rather than reusing the caller's cards, so the combining
                    ' step below can add into them without changing timeCardSummary.
                    Dim newTimeCardST As New TCSummaryHoursByPayCodeItem()
                    newTimeCardST.DepartmentID = tc.DepartmentID
                    newTimeCardST.PersonID = tc.PersonID
                    newTimeCardST.Paycode = tc.Paycode
                    newTimeCardST.SecondaryPayCode = secondaryPayCodeST
                    newTimeCardST.STHours = tc.STHours
                    newTimeCardST.OTHours = 0
                    newTimeCardST.EmployeeSchoolID = tc.EmployeeSchoolID
                    newTimeCardST.PersonName = tc.PersonName
                    newTimeCardST.SchoolID = tc.SchoolID
                    newTimeCardST.PrimarySchoolID = tc.PrimarySchoolID
                    newTimeCardST.WorkArea = tc.WorkArea

                    newTimeCardSummary.Add(newTimeCardST)
                End If

                ' Built the same way as the ST item; only the secondary code and which hours field
                ' is filled differ.
                If tc.OTHours <> 0 Then
                    Dim newTimeCardOT As New TCSummaryHoursByPayCodeItem()
                    newTimeCardOT.DepartmentID = tc.DepartmentID
                    newTimeCardOT.PersonID = tc.PersonID
                    newTimeCardOT.Paycode = tc.Paycode
                    newTimeCardOT.SecondaryPayCode = secondaryPayCodeOT
                    newTimeCardOT.STHours = 0
                    newTimeCardOT.OTHours = tc.OTHours
                    newTimeCardOT.EmployeeSchoolID = tc.EmployeeSchoolID
                    newTimeCardOT.PersonName = tc.PersonName
                    newTimeCardOT.SchoolID = tc.SchoolID
                    newTimeCardOT.PrimarySchoolID = tc.PrimarySchoolID
                    newTimeCardOT.WorkArea = tc.WorkArea

                    newTimeCardSummary.Add(newTimeCardOT)
                End If
            Next tc

            ' Combine identical
            Dim afterCombineNewTimeCardSummary As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
            ' Groups items by person, both school IDs and secondary code. The primary pay code is
            ' not in the key, so two pay codes mapped to the same secondary code merge: 8 ST hours
            ' under one and 4 under another become a single 12-hour item.
            Dim tempKey As String
            For Each tc In newTimeCardSummary
                tempKey = $"{tc.PersonID}_{tc.EmployeeSchoolID}_{tc.PrimarySchoolID}_{tc.SchoolID}_{tc.SecondaryPayCode}"
                ' Key matching is exact and case-sensitive, since the dictionary uses the default
                ' string comparer. An ST item and an OT item sharing a secondary code merge into
                ' one item carrying both kinds of hours.
                If afterCombineNewTimeCardSummary.ContainsKey(tempKey) Then
                    afterCombineNewTimeCardSummary(tempKey).STHours += tc.STHours
                    afterCombineNewTimeCardSummary(tempKey).OTHours += tc.OTHours
                Else
                    ' The first item for a key is stored as it is, and later matches add their
                    ' hours into it.
                    afterCombineNewTimeCardSummary.Add(tempKey, tc)
                End If
            Next tc

            'Convert from dictionary back to BindingList
            Dim finishedTimeSheetSummary As New BindingList(Of TCSummaryHoursByPayCodeItem)

            ' The order here does not reach the file, because BuildPayrollOutputFile sorts the
            ' lines it builds.
            For Each item In afterCombineNewTimeCardSummary
                finishedTimeSheetSummary.Add(item.Value)
            Next
            Return finishedTimeSheetSummary

        End Function

        ''' <summary>
        ''' Builds the payroll output file.
        ''' </summary>
        ''' <param name="timeCardSummary">The time card summary.</param>
        ''' <param name="personSsnudfDict">The Person Id, UDF or SSN dictionary.</param>
        ''' <param name="useUdf">The is udf.</param>
        ''' <param name="iniDictionary">The ini dictionary.</param>
        ''' <param name="schoolsDict">The schools dictionary.</param>
        ''' <returns></returns>
        Private Function BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                                ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                                ByVal useUdf As Boolean,
                                                ByRef iniDictionary _
                                                    As Dictionary(Of String, Dictionary(Of String, String)),
                                                ByVal schoolsDict As Dictionary(Of Integer, School)) As List(Of String)

            ' One line is produced for each nonzero hours kind of each item. A merged item with
            ' both ST and OT hours yields two lines with the same secondary code.
            Dim generaLedgerStrings As New List(Of String)

            For Each tc In timeCardSummary
                ' useUdf picks which member of SSN_Key is written: Key for every employeekey
                ' setting except ZalnevelSSN, and SSN for ZalnevelSSN. Dashes are removed before
                ' padding.
                If useUdf Then
                    ' Apart from the values taken from the card, each line has constant parts:
                    ' "00" left-aligned in 20 columns, one space from the empty argument after the
                    ' dates, then "0" before the line break.
                    If tc.STHours <> 0 Then
                        ' Alignment only pads and never truncates, so a value longer than its
                        ' width pushes every later column to the right. The limits checked in
                        ' ProcessPayroll keep values within these widths: pay code 14, school code
                        ' 10. The widths add up to 101 characters before the line break. Hours use
                        ' two decimals, so 7.5 becomes "7.50", and digit grouping follows regional
                        ' settings. The period field is two dates and a space, exactly 21
                        ' characters. The invariant culture keeps "/" as the date separator.
                        generaLedgerStrings.Add(
                            String.Format("{0,-9}{1,1}{2,-10}{3,-20}{4,-14}{5,-24}{6,-21}{7,1}{8,1}{9}",
                                          Replace(personSsnudfDict(tc.PersonID).Key, "-", "", , , CompareMethod.Binary),
                                          " ",
                                          INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(tc.SchoolID).Code.ToLower(), iniDictionary).Trim,
                                          "00",
                                          tc.SecondaryPayCode,
                                          FormatNumber(tc.STHours, 2),
                                          _startDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " " + _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture),
                                          "", "0", Environment.NewLine))
                    End If

                    ' Same layout as the ST line above; only the hours value differs.
                    If tc.OTHours <> 0 Then
                        generaLedgerStrings.Add(
                            String.Format("{0,-9}{1,1}{2,-10}{3,-20}{4,-14}{5,-24}{6,-21}{7,1}{8,1}{9}",
                                          Replace(personSsnudfDict(tc.PersonID).Key, "-", "", , , CompareMethod.Binary),
                                          " ",
                                          INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(tc.SchoolID).Code.ToLower(), iniDictionary).Trim,
                                          "00",
                                          tc.SecondaryPayCode,
                                          FormatNumber(tc.OTHours, 2),
                                          _startDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " " + _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture),
                                          "", "0", Environment.NewLine))
                    End If
                Else
                    ' SSN branch: same layout, with the first column taken from SSN_Key.SSN. Every
                    ' PersonID must be in personSsnudfDict, or the indexer throws.
                    If tc.STHours <> 0 Then
                        generaLedgerStrings.Add(
                            String.Format("{0,-9}{1,1}{2,-10}{3,-20}{4,-14}{5,-24}{6,-21}{7,1}{8,1}{9}",
                                          Replace(personSsnudfDict(tc.PersonID).SSN, "-", "", , , CompareMethod.Binary),
                                          " ",
                                          INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(tc.SchoolID).Code.ToLower(), iniDictionary).Trim,
                                          "00",
                                          tc.SecondaryPayCode,
                                          FormatNumber(tc.STHours, 2),
                                          _startDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " " + _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture),
                                          "", "0", Environment.NewLine))
                    End If

                    ' Same layout as the SSN straight-time line; only the hours value differs.
                    If tc.OTHours <> 0 Then
                        generaLedgerStrings.Add(
                            String.Format("{0,-9}{1,1}{2,-10}{3,-20}{4,-14}{5,-24}{6,-21}{7,1}{8,1}{9}",
                                          Replace(personSsnudfDict(tc.PersonID).SSN, "-", "", , , CompareMethod.Binary),
                                          " ",
                                          INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(tc.SchoolID).Code.ToLower(), iniDictionary).Trim,
                                          "00",
                                          tc.SecondaryPayCode,
                                          FormatNumber(tc.OTHours, 2),
                                          _startDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " " + _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture),
                                          "", "0", Environment.NewLine))
                    End If
                End If
            Next tc

            ' Uses the default, culture-sensitive string comparer. Lines begin with the person
            ' column, so all lines for one person end up together, ordered next by the school
            ' column.
            generaLedgerStrings.Sort()
            Return generaLedgerStrings
        End Function

        ''' <summary>
        ''' Processes the general ledger.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            ' Writes a header row, then one line per run of consecutive rows sharing a composed
            ' account, each with net debit and credit totals.
            Try
                ' Load the Data for the region and modified date range
                Dim generalLedgerData As List(Of GLJournalSummaryInfo) =
                        Data.Collections.GLJournalSummaryInfoCollection _
                            .GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                ' Holds the composed region.school.account string of the group in progress. It is
                ' compared in this form and swapped for its cross-reference value only at write
                ' time.
                Dim currentGLAcct As String = ""
                Dim secondaryGLAcct As String

                ' Load Up The INI dictionary
                Dim iniSecondaryGLAccountDictionary As Dictionary(Of String, String)
                ' Falls back to an empty map so the lookups below need no extra checks. With no
                ' cross-reference section, composed strings are written as they are.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 _
                        Then
                    iniSecondaryGLAccountDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    iniSecondaryGLAccountDictionary = New Dictionary(Of String, String)
                End If

                ' Running totals for the group in progress, reset at each account change.
                Dim currentGLDebitNumber As Decimal = 0
                Dim currentGLCreditNumber As Decimal = 0

                Dim regionCode As String = ""
                Dim schoolCode As String = ""

                ' Empty until the first row has been seen, which keeps the first row from writing
                ' an empty group. Afterwards it holds the previous row's account number.
                Dim currentGLAccountNumber As String = String.Empty
                Dim glEntriesFound As Boolean = False

                ' Add Header
                _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                           "Region Code", "School Code", "GL Number", "Debits", "Credits",
                                           Environment.NewLine, vbTab)

                ' Totals run only across consecutive rows with the same region.school.account
                ' string, compared ignoring case, so the grouping depends on the order returned by
                ' GetGLJournalSummaryInformation. The region code, school code and full account
                ' written for a group are those of its rows.
                For Each glDataItem In generalLedgerData
                    'Build the GL Account; it is replaced from the Ini Dictionary when written out
                    secondaryGLAcct = $"{glDataItem.RegionCode}.{glDataItem.SchoolCode}.{glDataItem.GlAccountNumber}"

                    ' If changing GL Account then create text for the last GL Account
                    If Not String.IsNullOrEmpty(currentGLAccountNumber) _
                            AndAlso String.Compare(secondaryGLAcct, currentGLAcct, True) <> 0 Then

                        ' The cross-reference key is the lowercased composed string, so
                        ' "R1.S2.4000" is looked up as "r1.s2.4000". A match replaces the whole
                        ' account column.
                        If iniSecondaryGLAccountDictionary.ContainsKey(currentGLAcct.ToLower) Then
                            currentGLAcct = iniSecondaryGLAccountDictionary(currentGLAcct.ToLower)
                        End If

                        ' Only one side is folded over. A negative credit total is added to the debit
                        ' total as a positive amount: credit -125.40 becomes debit 125.40 and
                        ' credit 0. A negative debit is handled the same way in reverse.
                        If currentGLCreditNumber < 0 Then
                            ' GL is negative number
                            currentGLDebitNumber += Math.Abs(currentGLCreditNumber)
                            ' Set Credit amount to 0
                            currentGLCreditNumber = 0
                        ElseIf currentGLDebitNumber < 0 Then
                            ' GL is negative number
                            currentGLCreditNumber += Math.Abs(currentGLDebitNumber)
                            ' Set Debit amount to 0
                            currentGLDebitNumber = 0
                        End If

                        ' After folding, a group is written if either total is nonzero. Debit 50
                        ' with credit 50 is written, while debit 0 with credit 0 is dropped.
                        ' Amounts are zero-padded on the left with two decimals.
                        If currentGLCreditNumber <> 0 OrElse currentGLDebitNumber <> 0 Then
                            ' DO not add GL Account with $0 Dollars
                            _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                                       regionCode, schoolCode, currentGLAcct,
                                                       currentGLDebitNumber.ToString("#0000000000000000.00"),
                                                       currentGLCreditNumber.ToString("#0000000000000000.00"),
                                                       Environment.NewLine, vbTab)
                        End If
                        ' Reset Debit and Credit amounts for new GL Account
                        currentGLDebitNumber = 0
                        ' Totals are reset only at an account change, so rows of the same account
                        ' keep adding into them.
                        currentGLCreditNumber = 0
                    End If

                    ' Assigned after the write above, so that write used the previous group's
                    ' account.
                    currentGLAcct = secondaryGLAcct

                    'Save current information for change of GL Account
                    currentGLAccountNumber = glDataItem.GlAccountNumber
                    ' Overwritten on every row, so the region and school written for a group come
                    ' from its last row.
                    regionCode = glDataItem.RegionCode
                    schoolCode = glDataItem.SchoolCode

                    ' Any type other than Debit counts as a credit. Amounts are added with their
                    ' sign, so a negative debit row lowers the debit total.
                    If glDataItem.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        currentGLDebitNumber += glDataItem.Amount
                    Else
                        currentGLCreditNumber += glDataItem.Amount
                    End If
                    ' Records Found
                    glEntriesFound = True
                Next

                ' With no rows only the header is written. Otherwise the final group, which no
                ' later row can trigger, is written here.
                If glEntriesFound Then
                    ' Write out the last line
                    If iniSecondaryGLAccountDictionary.ContainsKey(currentGLAcct.ToLower()) Then
                        currentGLAcct = iniSecondaryGLAccountDictionary(currentGLAcct.ToLower)
                    End If

                    ' Mirrors the folding in the loop; a change to one copy needs the same change
                    ' in the other to keep the last group consistent.
                    If currentGLCreditNumber < 0 Then
                        ' GL is negative number
                        currentGLDebitNumber += Math.Abs(currentGLCreditNumber)
                        ' Set Credit amount to 0
                        currentGLCreditNumber = 0
                    ElseIf currentGLDebitNumber < 0 Then
                        ' GL is negative number
                        currentGLCreditNumber += Math.Abs(currentGLDebitNumber)
                        ' Set Debit amount to 0
                        currentGLDebitNumber = 0
                    End If

                    If currentGLCreditNumber <> 0 OrElse currentGLDebitNumber <> 0 Then
                        ' DO not add GL Account with $0 Dollars
                        _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                                   regionCode, schoolCode, currentGLAcct,
                                                   currentGLDebitNumber.ToString("#0000000000000000.00"),
                                                   currentGLCreditNumber.ToString("#0000000000000000.00"),
                                                   Environment.NewLine, vbTab)
                    End If
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Processes the deposit reports.
        ''' </summary>
        Private Sub ProcessDepositReports()
            ' Writes after the ledger section into the same builder. Its header is written even
            ' when no deposits are found.
            Try
                ' TE Batch will only show `True` for an autocombined SchoolDeposit (i.e. several SchoolDeposits rolled up into one 
                ' SchoolDeposit download when they are fed to the bank in a single transaction)

                ' Load the Data for the region and modified date range
                Dim bankReportData As List(Of GLDepositReportSummaryInfo) =
                        Data.Collections.GLDepositReportSummaryInfoCollection _
                            .GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)


                Dim secondaryGLAcct As String
                Dim iniSecondaryGLAccountDictionary As Dictionary(Of String, String)
                ' Same fallback as in ProcessGeneralLedger, so a missing cross-reference section
                ' leaves composed accounts unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 _
                        Then
                    iniSecondaryGLAccountDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    iniSecondaryGLAccountDictionary = New Dictionary(Of String, String)
                End If
                ' For each SchoolDeposit, Create Text Lines
                _outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}",
                                           "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number",
                                           "Amount", "TE Batch", Environment.NewLine, vbTab)

                ' Deposits are neither grouped nor totaled: each row becomes one line, zero
                ' amounts included.
                For Each bankReportItem In bankReportData
                    secondaryGLAcct = $"{bankReportItem.RegionCode}.{bankReportItem.SchoolCode}.{bankReportItem.GlAccountNumber}"

                    ' Uses the same lowercased region.school.account key as the ledger section, so
                    ' one cross-reference entry renames an account in both sections.
                    If iniSecondaryGLAccountDictionary.ContainsKey(secondaryGLAcct.ToLower) Then
                        ' The post date is written as day, abbreviated month name and four-digit
                        ' year in the current culture. The amount uses its default text form, and
                        ' the batch flag is written as True or False.
                        secondaryGLAcct = iniSecondaryGLAccountDictionary(secondaryGLAcct.ToLower)
                    End If

                    ' Add Detail Line
                    _outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}",
                                               bankReportItem.RegionCode,
                                               bankReportItem.SchoolCode,
                                               secondaryGLAcct,
                                               bankReportItem.PostDate.ToString("dd MMM yyyy"),
                                               bankReportItem.SchoolDepositNumber,
                                               bankReportItem.Amount,
                                               bankReportItem.IsTEBatch,
                                               Environment.NewLine, vbTab)
                Next

            Catch ex As Exception
                Throw
            End Try
        End Sub

    End Class

End Namespace
