' Builds one extract file for a region and date range: either a fixed-width payroll file from
' time-card summaries or a comma-separated general-ledger journal import. The usage given to the
' full constructor picks which. ProcessExtract is the entry point; it creates the shared output
' buffer that both paths append to, then dispatches. The payroll path gathers every validation
' problem into _payrollErrorDict, and if any exist it writes that error report to the extract path
' in place of payroll data. The ledger path returns its rows to ProcessExtract, which saves them
' and then advances the region's posting limit. The parameterless constructor leaves the path,
' usage, dates and lookups unset, so ProcessExtract needs an instance made with the full
' constructor.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace BusinessLayer.Center

    Friend NotInheritable Class Center1970900092

#Region "Declarations"

        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Full output path, built once in the constructor as folder, a backslash and file name;
        ''' both the extract and any payroll error report are written here.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As Support.UsageContent
        ''' <summary>
        ''' Both dates default to the same value as the constructor's optional parameters, so
        ''' omitting them still gives a defined range for the queries.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private ReadOnly _endDate As Date = #1/1/1900#
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' Section-to-key-to-value configuration lookup. Section names include their brackets, as
        ''' in "[PayCodeST]", and the code looks keys up in lower case.
        ''' </summary>
        Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Created only when the payroll path runs; the payroll validators append messages to it,
        ''' grouped by error kind.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))
        ''' <summary>
        ''' Schools by id, loaded once per instance. Error messages, school-code lookups and output
        ''' lines all index it by a card's SchoolID, so each such id must be present or the lookup
        ''' throws.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, Data.School)
        ''' <summary>
        ''' Created fresh by every ProcessExtract call, so repeated calls do not carry rows over
        ''' from an earlier run.
        ''' </summary>
        Private _outputDataSB As StringBuilder

#End Region

#Region "Constructor"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Stores the run settings and loads the school lookup. The dictionary field refers to the
        ''' caller's object rather than a copy, so configuration the caller changes later is seen
        ''' here too. Any failure is rethrown to the caller unchanged.
        ''' </summary>
        Public Sub New(ByVal folder As String, filename As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Try
                _folderName = folder.Trim
                _filename = filename.Trim

                ' Folder and file are joined with a backslash; a trailing backslash on the folder
                ' would give a doubled separator in the path.
                _extractFilePath = $"{_folderName}\{_filename}"

                _folderName = folder.Trim
                _filename = filename.Trim
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                ' Loaded eagerly, so creating an instance hits the data layer even before any
                ' extract is processed.
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Catch ex As Exception
                Throw
            End Try

        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Runs one extract for the usage chosen at construction. A usage other than payroll or
        ''' general ledger does nothing.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                ' Initial capacity of one million characters lowers the number of buffer regrowths
                ' for large extracts; the buffer still grows past this if needed.
                _outputDataSB = New StringBuilder(1000000)
                If _targetUsage = Support.UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ' Payroll saves its own output, or an error report, inside ProcessPayroll, so
                    ' nothing is saved here for this branch.
                    ProcessPayroll()
                ElseIf _targetUsage = Support.UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' An empty buffer means the ledger step aborted on missing configuration, so
                    ' no file is written and the posting limit is left unchanged.
                    If _outputDataSB.Length > 0 AndAlso Support.FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' The posting limit moves to the day after _endDate, and only after the
                        ' file has been saved successfully.
                        EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

#Region "Payroll"

        ''' <summary>
        ''' Validates every time card before building any output. Checks do not stop at the first
        ''' problem; each sets hasErrors and records a message, so one run reports all issues. Early
        ''' exits with a message box leave no file behind: no cards, no employee-key setting, or a
        ''' missing verify file.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                Dim timeCardsTcSummaryCollection = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)
                ' Skip-flagged cards are removed before the emptiness check, so a range holding
                ' only skipped cards is reported as having no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardsTcSummaryCollection, _iniDictionary)
                Dim hasErrors As Boolean
                If timeCardsTcSummaryCollection.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' get Zalnevel employee key 
                Dim emplyeeKey = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                ' The employee-key setting picks how people are identified in the output; without
                ' it no later step can build a key, so the run stops here.
                If emplyeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' The lookup is keyed by numeric pay code id. Every card's Paycode must be
                ' present, because Item throws on a missing key.
                Dim paycodesDict = Data.Collections.Paycodes.LoadPayCodeDictionary

                For Each tc In timeCardsTcSummaryCollection
                    Dim paycode = paycodesDict.Item(tc.Paycode).PayCodeName.Trim
                    ' A blank pay code name only counts as an error when the card carries hours,
                    ' since cards without hours produce no output lines.
                    If tc.STHours <> 0 OrElse tc.OTHours <> 0 Then
                        If paycode.Length = 0 Then
                            EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Zalnevel Pay Code '{paycodesDict.Item(tc.Paycode).PayCodeName.Trim}' for  is not in the Zalnevel Paycode Dictionary", _payrollErrorDict)
                            hasErrors = True
                        End If
                    End If
                    ' The ST and OT sections map a lower-cased pay code name to the code written
                    ' into the output. The output field for it is two characters wide, which is
                    ' why values longer than two are reported below.
                    Dim iniPaycodesST = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayCodeST]", paycode.ToLower, _iniDictionary).Trim
                    Dim iniPaycodesOT = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayCodeOT]", paycode.ToLower, _iniDictionary).Trim

                    ' Missing and over-long codes are exclusive checks: a code is either blank or
                    ' too long, never both.
                    If tc.STHours <> 0 AndAlso iniPaycodesST.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Pay Code ST {paycode} is not in the CorporateV10.txt", _payrollErrorDict)
                        hasErrors = True
                    ElseIf tc.STHours <> 0 AndAlso iniPaycodesST.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Pay Code ST {paycode} is greater than two characters in the CorporateV10.txt", _payrollErrorDict)
                        hasErrors = True
                    End If

                    ' A school code is only needed when the card's school differs from the
                    ' person's primary school, matching the output, which leaves that field blank
                    ' for primary-school work.
                    If tc.STHours <> 0 AndAlso tc.PrimarySchoolID <> tc.SchoolID AndAlso Support.INI_SharedFileHander.RetrieveBaseValue($"[SchoolCode]", _schoolsDict(tc.SchoolID).Code.ToLower, _iniDictionary).Trim = "" Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"School Code {_schoolsDict(tc.SchoolID).Code.ToLower} is not in the CorporateV10.txt", _payrollErrorDict)
                        hasErrors = True
                    End If

                    ' OT checks mirror the ST checks, so a card with both kinds of hours can
                    ' record errors twice, once for each kind.
                    If tc.OTHours <> 0 AndAlso iniPaycodesOT.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Pay Code OT {paycode} is not in the CorporateV10.txt", _payrollErrorDict)
                        hasErrors = True
                    ElseIf tc.OTHours <> 0 AndAlso iniPaycodesOT.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Pay Code OT {paycode} is greater than two characters in the CorporateV10.txt", _payrollErrorDict)
                        hasErrors = True
                    End If

                    ' Same school-code rule as for straight-time hours, applied to overtime.
                    If tc.OTHours <> 0 AndAlso tc.PrimarySchoolID <> tc.SchoolID AndAlso Support.INI_SharedFileHander.RetrieveBaseValue($"[SchoolCode]", _schoolsDict(tc.SchoolID).Code.ToLower, _iniDictionary).Trim.Trim.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"School Code {_schoolsDict(tc.SchoolID).Code.ToLower} is not in the CorporateV10.txt", _payrollErrorDict)
                        hasErrors = True
                    End If
                Next

                Dim personSsnudfDict As Dictionary(Of Integer, Data.SSN_Key)
                ' Modes are compared case-insensitively. "ZalnevelSSN" uses the SSN itself,
                ' "ZalnevelIDNum" maps by person id, and any other value is passed to the UDF
                ' loader as it stands.
                If Not String.Compare(emplyeeKey.Trim, "ZalnevelSSN", True) = 0 Then

                    ' SSN UDF Processing
                    ' Populate personSSnudfDict
                    If String.Compare(emplyeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        ' ID-number mode builds the key structures from the people on the cards
                        ' themselves, with no UDF name passed in.
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardsTcSummaryCollection)
                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(emplyeeKey, timeCardsTcSummaryCollection)

                    End If

                    ' Validate personSSnudfDict
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(emplyeeKey, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        hasErrors = True
                    End If

                    ' The verify file is optional. When the setting is blank, the SSN and
                    ' import-file cross-checks below are skipped entirely and only the key-error
                    ' validation above applies.
                    Dim verifyFilePath = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                    If verifyFilePath.Trim.Length > 0 Then

                        ' A configured but missing verify file aborts at once, without writing the
                        ' error report for errors already collected.
                        If Not File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If

                        ' Validate personSSnudfDict for ssk key errors
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                            hasErrors = True
                        End If

                        ' Read ImportSsnKey Data from BES Import File
                        Dim importSsnKeyDictionary As New Dictionary(Of String, String)
                        ' Fills importSsnKeyDictionary from the verify file and reports
                        ' duplicates. The dictionary must be filled before ValidateUdfFileData,
                        ' which compares the time cards against it.
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDictionary, verifyFilePath, _payrollErrorDict, emplyeeKey) Then
                            hasErrors = True
                        End If

                        ' Validate that all TimeCardSummaryHours records have corresponding import File data
                        If EtlSharedPayrollClass.ValidateUdfFileData(emplyeeKey, timeCardsTcSummaryCollection, importSsnKeyDictionary, personSsnudfDict, _schoolsDict, _payrollErrorDict, "-") Then
                            hasErrors = True
                        End If

                    End If

                Else

                    ' ZalnevelSSN Processing
                    ' Populate personSSnudfDict
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(emplyeeKey, timeCardsTcSummaryCollection)

                    ' Validate personSSnudfDict
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                        hasErrors = True
                    End If

                End If

                ' Any recorded error replaces the payroll data with the error report at the same
                ' path, so a file at _extractFilePath does not by itself mean a successful
                ' extract.
                If hasErrors Then
                    Dim errormessage = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{System.Environment.NewLine}" & $"All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errormessage)
                    Exit Sub
                End If

                ' Only reached when every check passed, so each remaining card's pay codes,
                ' schools and person keys are resolvable when the lines are built.
                timeCardsTcSummaryCollection = PreProcessTimeCards(timeCardsTcSummaryCollection, paycodesDict, _iniDictionary, personSsnudfDict, emplyeeKey.Trim)
                Dim extractData = BuildPayrollOutputFileForPayChex(timeCardsTcSummaryCollection, personSsnudfDict, _iniDictionary, _schoolsDict)

                ' write to text file
                For Each line In extractData
                    ' Each line already ends with a newline, so lines are appended without a
                    ' separator.
                    _outputDataSB.AppendFormat("{0}", line)
                Next
                ' A failed save shows no message here; whatever the helper does on failure is all
                ' the user sees.
                If Support.FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Reads the verify file, one record per line, taking the first two comma-separated fields
        ''' as SSN and employee key. It returns True if any SSN or key repeats. For a repeated SSN
        ''' the first value stays in the dictionary and each repeat is recorded as an error, as is
        ''' each repeated key value. Lines with fewer than two fields are skipped silently, and any
        ''' fields after the second are ignored.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of Support.PayrollError, List(Of String)), employeeKey As String) As Boolean
            Dim hasErrors As Boolean
            Dim key As String
            Dim value As String
            Dim splitData As String()

            ' Collapses every run of whitespace, tabs included, to one space before splitting, so
            ' padded columns still yield clean fields after Trim.
            Dim reg As Regex = New Regex("\s+")
            Dim listOfImportSsnKeysToCheckForDuplicates As New List(Of String)

            Using sr As New StreamReader(filePath)
                Try
                    ' Peek returns -1 at end of stream, so the loop reads every line, including a
                    ' final line with no trailing newline.
                    While sr.Peek <> -1
                        ' For example, "A   ,   B" becomes "A , B", splits into "A " and " B", and
                        ' trims to key A and value B.
                        splitData = Split(reg.Replace(sr.ReadLine(), " "), ",")
                        If splitData.Length > 1 Then
                            key = splitData(0).Trim
                            value = splitData(1).Trim
                            If importSsnKeyDictionary.ContainsKey(key) Then

                                ' check of Duplicate Ssn
                                hasErrors = True
                                ' The error entry gets the SSN where other callers pass a school
                                ' code, and the key value where they pass a person name.
                                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, key, value, $"The SSN {key} is duplicated in {filePath}.", errorDict)
                            Else
                                ' add data to import SSN Dictionary
                                importSsnKeyDictionary.Add(key, value)
                            End If

                            ' check of Duplicate Key value
                            If listOfImportSsnKeysToCheckForDuplicates.Contains(value.Trim) Then
                                ' Key uniqueness is checked across every line read, including
                                ' lines whose SSN was itself a duplicate.
                                hasErrors = True
                                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, key, value, $"{employeeKey} {value} is duplicated in {filePath}.", errorDict)
                            Else
                                listOfImportSsnKeysToCheckForDuplicates.Add(value.Trim)
                            End If

                        End If
                    End While

                Catch ex As Exception
                    Throw
                Finally
                    sr.Close()
                End Try
            End Using

            ' False means the file had no duplicates; an empty or unreadable-as-records file also
            ' returns False.
            Return hasErrors

        End Function

        ''' <summary>
        ''' Splits each card into a straight-time item and an overtime item, each carrying its own
        ''' output code in SecondaryPayCode. Cards with zero hours of both kinds vanish. Items with
        ''' the same person, schools, output code and pay code are then merged, and the result is
        ''' ordered by the merge key. New items are made rather than editing the input, so the
        ''' merge's additions never change the caller's cards.
        ''' </summary>
        Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, Data.PayCode), iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), personSsnudfDict As Dictionary(Of Integer, Data.SSN_Key), employeekey As String) As BindingList(Of Data.TCSummaryHoursByPayCodeItem)

            Dim adjustedTimeCardCollection As New BindingList(Of Data.TCSummaryHoursByPayCodeItem)

            For Each tcItem In timeCardSummary
                Dim paycode = paycodesDict.Item(tcItem.Paycode).PayCodeName.Trim
                Dim iniPaycodesST = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayCodeST]", paycode.ToLower, iniDictionary).Trim
                Dim iniPaycodesOT = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayCodeOT]", paycode.ToLower, iniDictionary).Trim
                ' The ST item gets OTHours set to 0 so a later merge cannot pick up overtime
                ' through it; the OT item below likewise zeroes STHours.
                If tcItem.STHours <> 0 Then
                    Dim newtcItem As New Data.TCSummaryHoursByPayCodeItem
                    newtcItem.DepartmentID = tcItem.DepartmentID
                    newtcItem.PersonID = tcItem.PersonID
                    newtcItem.Paycode = tcItem.Paycode
                    newtcItem.SecondaryPayCode = iniPaycodesST
                    newtcItem.STHours = tcItem.STHours
                    newtcItem.OTHours = 0
                    newtcItem.EmployeeSchoolID = tcItem.EmployeeSchoolID
                    newtcItem.PersonName = tcItem.PersonName
                    newtcItem.SchoolID = tcItem.SchoolID
                    newtcItem.PrimarySchoolID = tcItem.PrimarySchoolID
                    newtcItem.WorkArea = tcItem.WorkArea
                    adjustedTimeCardCollection.Add(newtcItem)

                End If

                If tcItem.OTHours <> 0 Then
                    Dim newtcItem As New Data.TCSummaryHoursByPayCodeItem
                    newtcItem.DepartmentID = tcItem.DepartmentID
                    newtcItem.PersonID = tcItem.PersonID
                    newtcItem.Paycode = tcItem.Paycode
                    newtcItem.SecondaryPayCode = iniPaycodesOT
                    newtcItem.STHours = 0
                    newtcItem.OTHours = tcItem.OTHours
                    newtcItem.EmployeeSchoolID = tcItem.EmployeeSchoolID
                    newtcItem.PersonName = tcItem.PersonName
                    newtcItem.SchoolID = tcItem.SchoolID
                    newtcItem.PrimarySchoolID = tcItem.PrimarySchoolID
                    newtcItem.WorkArea = tcItem.WorkArea
                    adjustedTimeCardCollection.Add(newtcItem)
                End If

            Next


            '' consolidate like entries - secondary paycode / ssn key
            Dim tcSummaryDict As New Dictionary(Of String, Data.TCSummaryHoursByPayCodeItem)
            ' Records the first-seen order of keys for the sort below, since the dictionary does
            ' not promise any order.
            Dim keySortlist As New List(Of String)
            Dim key As String
            For Each tcItem In adjustedTimeCardCollection
                If String.Compare(employeekey.Trim, "ZalnevelSSN", True) <> 0 Then
                    ' Key format is leading identifier, person, employee school, primary school,
                    ' work school, output code and pay code id, joined with underscores. Items
                    ' differing only in department or work area share a key and are merged.
                    key = $"{personSsnudfDict(tcItem.PersonID).Key}_{tcItem.PersonID}_{tcItem.EmployeeSchoolID}_{tcItem.PrimarySchoolID}_{tcItem.SchoolID}_{tcItem.SecondaryPayCode}_{tcItem.Paycode.ToString}"
                Else
                    ' ZalnevelSSN mode leads the key with the SSN instead of the Key field. Every
                    ' person on a remaining card must be in personSsnudfDict or the lookup throws.
                    key = $"{personSsnudfDict(tcItem.PersonID).SSN}_{tcItem.PersonID}_{tcItem.EmployeeSchoolID}_{tcItem.PrimarySchoolID}_{tcItem.SchoolID}_{tcItem.SecondaryPayCode}_{tcItem.Paycode.ToString}"
                End If

                ' The first item for a key is kept and later hours are added to it. For example,
                ' ST items of 4 and 3.5 hours with the same key become one item of 7.5. If the ST
                ' and OT sections give the same output code, a person's ST and OT items merge into
                ' one item holding both kinds of hours.
                If tcSummaryDict.ContainsKey(key) Then
                    tcSummaryDict(key).STHours += tcItem.STHours
                    tcSummaryDict(key).OTHours += tcItem.OTHours
                Else
                    tcSummaryDict.Add(key, tcItem)
                    keySortlist.Add(key)
                End If
            Next

            ' Plain string sort of the keys, so output is ordered by the leading identifier text
            ' first; numeric parts compare as text, so "10" sorts before "9".
            keySortlist.Sort()
            Dim tempCollection As New BindingList(Of Data.TCSummaryHoursByPayCodeItem)

            For Each item In keySortlist
                If tcSummaryDict.ContainsKey(item) Then
                    tempCollection.Add(tcSummaryDict(item))
                End If
            Next

            Return tempCollection
        End Function

        ''' <summary>
        ''' Writes one fixed-width line per non-zero hours kind on each item. Fields are the
        ''' employee key right-aligned in 6, 25 spaces, the work-school code right-aligned in 6, 13
        ''' spaces, "E", the output code in 2, 9 spaces, the hours with two decimals right-aligned
        ''' in 8, then 63 spaces, 133 characters before the newline. Alignment pads but never
        ''' truncates, so an over-long value shifts every later field.
        ''' </summary>
        Private Function BuildPayrollOutputFileForPayChex(ByRef timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByRef personSsnudfDict As Dictionary(Of Integer, Data.SSN_Key), ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), schoolsDict As Dictionary(Of Integer, Data.School)) As List(Of String)
            Dim paycheckOutputList As List(Of String) = New List(Of String)
            For Each tc In timeCardSummary
                If tc.STHours <> 0 Then
                    ' IIf evaluates both branches, so the school lookup runs even when the card's
                    ' school is the primary school; the school must still exist in schoolsDict.
                    ' For example, a key "1234" with 7.5 hours gives "  1234" at the start and "
                    ' 7.50" in the hours field.
                    paycheckOutputList.Add($"{personSsnudfDict(tc.PersonID).Key,6}{" ",25}{IIf(tc.PrimarySchoolID = tc.SchoolID, "", Support.INI_SharedFileHander.RetrieveBaseValue($"[SchoolCode]", schoolsDict(tc.SchoolID).Code.ToLower, iniDictionary).Trim),6}{" ",13}{"E",1}{tc.SecondaryPayCode,2}{"",9}{FormatNumber(tc.STHours, 2),8}{" ",63}{System.Environment.NewLine}")
                End If
                If tc.OTHours <> 0 Then
                    ' {"",9} and {" ",9} both pad to nine spaces, so ST and OT lines have the same
                    ' layout; only the hours source differs.
                    paycheckOutputList.Add($"{personSsnudfDict(tc.PersonID).Key,6}{" ",25}{IIf(tc.PrimarySchoolID = tc.SchoolID, "", Support.INI_SharedFileHander.RetrieveBaseValue($"[SchoolCode]", schoolsDict(tc.SchoolID).Code.ToLower, iniDictionary).Trim),6}{" ",13}{"E",1}{tc.SecondaryPayCode,2}{" ",9}{FormatNumber(tc.OTHours, 2),8}{" ",63}{System.Environment.NewLine}")
                End If
            Next
            Return paycheckOutputList
        End Function

#End Region

#Region "General Ledger"

        ''' <summary>
        ''' Produces comma-separated journal import rows: a column heading row, one journal heading
        ''' row, then one row per group of consecutive records with the same region, school and
        ''' account. Each group nets its debits and credits into a single amount. Amounts go out
        ''' with at least 16 integer digits and two decimals.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                Dim glJournalSummaryDetails = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim glaccount = ""
                ' A missing or empty account section becomes an empty lookup, so account numbers
                ' are written through unmapped rather than stopping the run.
                Dim iniGlAcctXref = If(_iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0, _iniDictionary.Item("[GLAcctCrossRef]"),
                                        New Dictionary(Of String, String))
                Dim iniGlSchoolCodeXref = If(_iniDictionary.ContainsKey("[GLSchoolCode]") AndAlso _iniDictionary.Item("[GLSchoolCode]").Count > 0, _iniDictionary.Item("[GLSchoolCode]"),
                                            Nothing)
                ' A missing school section aborts before anything is appended, leaving the buffer
                ' empty so ProcessExtract saves no file.
                If iniGlSchoolCodeXref Is Nothing Then
                    MessageBox.Show("[GLSchoolCode] section is missing from configuration.  Please update the configuration", "Configuration Issue", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If


                Dim xDebitAccumulator As Decimal = 0D
                Dim xCreditAccumulator As Decimal = 0D
                Dim xDebitAmount As String = String.Empty
                Dim xCreditAmount As String = String.Empty
                Dim xSchoolCode As String = String.Empty
                Dim xglAccount As String = String.Empty
                Dim xHasRecords As Boolean = False
                ' Line numbers start at 1 for the journal heading row and increase only when a row
                ' is actually written, so groups netting to zero leave no gap.
                Dim xLineNum As Integer = 1

                ' Argument 25 is the line ending and argument 26 the separator, so every row has
                ' 25 columns and 24 commas.
                _outputDataSB.AppendFormat("{0}{26}{1}{26}{2}{26}{3}{26}{4}{26}{5}{26}{6}{26}{7}{26}{8}{26}{9}{26}{10}{26}{11}{26}{12}{26}{13}{26}{14}{26}{15}{26}{16}{26}{17}{26}{18}{26}{19}{26}{20}{26}{21}{26}{22}{26}{23}{26}{24}{25}", "DONOTIMPORT", "JOURNAL", "DATE", "REVERSEDATE", "DESCRIPTION", "REFERENCE_NO", "LINE_NO", "ACCT_NO", "LOCATION_ID", "DEPT_ID", "DOCUMENT", "MEMO", "DEBIT", "CREDIT", "SOURCEENTITY", "CURRENCY", "EXCH_RATE_DATE", "EXCH_RATE_TYPE_ID", "EXCHANGE_RATE", "STATE", "ALLOCATION_ID", "GLENTRY_VENDORID", "GLENTRY_EMPLOYEEID", "GLENTRY_CUSTOMERID", "GLENTRY_CLASSID", System.Environment.NewLine, ",")

                ' Journal heading row: journal GJ, dated _endDate, with a description built from
                ' that date, and LINE_NO 1.
                _outputDataSB.AppendFormat("{0}{26}{1}{26}{2}{26}{3}{26}{4}{26}{5}{26}{6}{26}{7}{26}{8}{26}{9}{26}{10}{26}{11}{26}{12}{26}{13}{26}{14}{26}{15}{26}{16}{26}{17}{26}{18}{26}{19}{26}{20}{26}{21}{26}{22}{26}{23}{26}{24}{25}", "", "GJ", _endDate.ToShortDateString, "", _endDate.ToShortDateString & " From Zalnevel", "", xLineNum, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", Environment.NewLine, ",")
                xLineNum += 1

                For Each account In glJournalSummaryDetails
                    ' Consecutive records with the same region.school.account string (ignoring case)
                    ' form one output line, written when the string changes. The same account
                    ' appearing again later, not adjacent, produces another line. xSchoolCode holds
                    ' the previous record's region.school.account string.
                    Dim accountKey As String = $"{account.RegionCode}.{account.SchoolCode}.{account.GlAccountNumber}"
                    ' The first record has no earlier group to close, because xSchoolCode starts
                    ' empty.
                    If Not String.IsNullOrEmpty(xSchoolCode) AndAlso String.Compare(accountKey, xSchoolCode, True) <> 0 Then
                        ' glaccount still holds the closing group's account here; it is mapped
                        ' through [GLAcctCrossRef] by its lower-cased value, and unmapped accounts
                        ' are written as they stand.
                        If iniGlAcctXref.ContainsKey(glaccount.ToLower) Then
                            glaccount = iniGlAcctXref.Item(glaccount.ToLower)
                        End If

                        ' A negative side moves to the other side as a positive amount. For
                        ' example, credits of -50 with debits of 200 give debits of 250 and
                        ' credits of 0. Only one side is checked, credit first.
                        If xCreditAccumulator < 0D Then
                            xDebitAccumulator += Math.Abs(xCreditAccumulator)
                            xCreditAccumulator = 0D
                        ElseIf xDebitAccumulator < 0D Then
                            xCreditAccumulator += Math.Abs(xDebitAccumulator)
                            xDebitAccumulator = 0D
                        End If

                        If xCreditAccumulator <> 0D OrElse xDebitAccumulator <> 0D Then
                            ' Credit takes precedence: a group with both totals non-zero writes
                            ' only its credit amount and leaves DEBIT blank.
                            If xCreditAccumulator <> 0D Then
                                ' The custom format pads with zeros to 16 integer digits, so
                                ' 1234.5 is written as 0000000000001234.50.
                                xCreditAmount = xCreditAccumulator.ToString("#0000000000000000.00")
                                xDebitAmount = String.Empty
                            ElseIf xDebitAccumulator <> 0D Then
                                xDebitAmount = xDebitAccumulator.ToString("#0000000000000000.00")
                                xCreditAmount = String.Empty
                            End If
                            ' ACCT_NO takes the mapped account and LOCATION_ID the mapped school
                            ' code of the closing group; all other columns are left empty.
                            _outputDataSB.AppendFormat("{0}{26}{1}{26}{2}{26}{3}{26}{4}{26}{5}{26}{6}{26}{7}{26}{8}{26}{9}{26}{10}{26}{11}{26}{12}{26}{13}{26}{14}{26}{15}{26}{16}{26}{17}{26}{18}{26}{19}{26}{20}{26}{21}{26}{22}{26}{23}{26}{24}{25}", "", "", "", "", "", "", xLineNum, glaccount, xglAccount, "", "", "", xDebitAmount, xCreditAmount, "", "", "", "", "", "", "", "", "", "", "", Environment.NewLine, ",")
                            xLineNum += 1
                        End If
                        ' Both totals are cleared even when no row was written, so a zero-net
                        ' group does not carry into the next.
                        xDebitAccumulator = 0D
                        xCreditAccumulator = 0D
                    End If

                    ' Set after any group break, so at the next break these still describe the
                    ' group being closed.
                    glaccount = account.GlAccountNumber
                    xSchoolCode = accountKey

                    If iniGlSchoolCodeXref.ContainsKey(account.SchoolCode.ToLower) Then
                        ' LOCATION_ID takes the school code of the group's records. A
                        ' school code missing from [GLSchoolCode] leaves it blank.
                        xglAccount = iniGlSchoolCodeXref.Item(account.SchoolCode.ToLower)
                    Else
                        xglAccount = String.Empty
                    End If

                    ' Any account type other than Debit is summed as credit.
                    If account.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        xDebitAccumulator += account.Amount
                    Else
                        xCreditAccumulator += account.Amount
                    End If
                    xHasRecords = True
                Next

                ' The last group never sees a group break inside the loop, so it is flushed
                ' here. With no records, the file holds only the two heading rows.
                If xHasRecords Then

                    ' Same closing steps as the group break inside the loop; a change to one copy
                    ' needs the same change in the other.
                    If iniGlAcctXref.ContainsKey(glaccount.ToLower) Then
                        glaccount = iniGlAcctXref.Item(glaccount.ToLower)
                    End If

                    ' Same netting rule as in the loop: a negative side moves to the other side as
                    ' a positive amount, checking credit first.
                    If xCreditAccumulator < 0D Then
                        xDebitAccumulator += Math.Abs(xCreditAccumulator)
                        xCreditAccumulator = 0D
                    ElseIf xDebitAccumulator < 0D Then
                        xCreditAccumulator += Math.Abs(xDebitAccumulator)
                        xDebitAccumulator = 0D
                    End If

                    ' A last group netting to zero writes nothing, so the file can end with the
                    ' journal heading row.
                    If xCreditAccumulator <> 0D OrElse xDebitAccumulator <> 0D Then

                        If xCreditAccumulator <> 0D Then
                            xCreditAmount = xCreditAccumulator.ToString("#0000000000000000.00")
                            xDebitAmount = String.Empty
                        ElseIf xDebitAccumulator <> 0D Then
                            xDebitAmount = xDebitAccumulator.ToString("#0000000000000000.00")
                            xCreditAmount = String.Empty
                        End If

                        ' Unlike the in-loop write, the line number is not advanced afterwards,
                        ' since no further rows follow.
                        _outputDataSB.AppendFormat("{0}{26}{1}{26}{2}{26}{3}{26}{4}{26}{5}{26}{6}{26}{7}{26}{8}{26}{9}{26}{10}{26}{11}{26}{12}{26}{13}{26}{14}{26}{15}{26}{16}{26}{17}{26}{18}{26}{19}{26}{20}{26}{21}{26}{22}{26}{23}{26}{24}{25}", "", "", "", "", "", "", xLineNum, glaccount, xglAccount, "", "", "", xDebitAmount, xCreditAmount, "", "", "", "", "", "", "", "", "", "", "", Environment.NewLine, ",")
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try

        End Sub

#End Region

#End Region
    End Class

End Namespace
