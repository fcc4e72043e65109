' Builds one fixed-width extract text file, either payroll hours or general-ledger journal lines,
' from database summaries for a region and date range. Settings come from a dictionary of
' bracketed section names to key/value pairs. The constructor stores the output path, dates,
' region and settings and loads all schools. ProcessExtract then creates a fresh output buffer and
' runs one of two paths. Each path validates its settings first and, if anything fails, writes the
' error list to the extract path instead of the extract. The payroll path needs ResetOptions to
' run before each of its two time-card loads.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.DataAccess
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    ''' <summary>
    ''' One instance serves one extract target, and each ProcessExtract call starts a new output
    ''' buffer, so lines from an earlier call are never carried into the next file.
    ''' </summary>
    Friend NotInheritable Class Center1463100001
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' The extract and any error log are both written to this single path.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' When the caller omits the dates, both stay at this default and are passed to the loaders
        ''' unchanged.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private ReadOnly _endDate As Date = #1/1/1900#
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' Holds the same dictionary object the caller passed, so the journal-number update at the
        ''' end of a general-ledger run is visible to the caller.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Created only on the payroll path and filled by the shared payroll helpers. It is then
        ''' written out as the error file when the run halts.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Maps school ID to School and supplies the school Code used as a settings key. A time
        ''' card whose SchoolID is absent here throws KeyNotFoundException.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)
        ''' <summary>
        ''' Collects every output line, and the whole buffer is saved to the file in one step at the
        ''' end.
        ''' </summary>
        Private _outputDataSB As Text.StringBuilder


        ''' <summary>
        ''' Trims both parts and joins them with a backslash. For example, folder " C:\Out " and
        ''' file "pay.txt " give "C:\Out\pay.txt". Any exception is rethrown unchanged.
        ''' </summary>
        Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional ByVal regionid As Integer = 0)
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
                ' Loads the schools once here, so every time-card and school-code lookup
                ' afterwards is done in memory.
                _schoolsDict = CorporateV10.Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Entry point. A target other than Payroll or General_Ledger produces no output and writes
        ''' no file.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                ' The buffer is replaced on every call and preset to a capacity of 1,000,000
                ' characters.
                _outputDataSB = New Text.StringBuilder(1000000)
                If _targetUsage = UsageContent.Payroll Then
                    ' Starts a new error dictionary for each payroll run, so errors from an
                    ' earlier run do not carry over.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub
        '================    Payroll Extract  ====================================================================
        Private Sub ProcessPayroll()
            ' Each validation failure sets this flag instead of returning at once. That way every
            ' row and key is checked and the error file lists all problems in one pass.
            Dim haltRun As Boolean = False
            Try
                ' Both loads use identical arguments. The only difference between them is the
                ' NVSpecialOT row that ResetOptions leaves in G_OptionsDefault, value 1 before the
                ' first load and 2 before the second. ResetOptions(0) then deletes that row again.
                ResetOptions(1)
                Dim timeCardSummary1 As BindingList(Of TCSummaryHoursByPayCodeItem) = CorporateV10.Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)
                ResetOptions(2)
                Dim timeCardSummary2 As BindingList(Of TCSummaryHoursByPayCodeItem) = CorporateV10.Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)
                ResetOptions(0)

                ' Rows flagged to be skipped in the settings are dropped from both lists before
                ' any count or validation.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary1, _iniDictionary)
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary2, _iniDictionary)

                ' Only the first list is tested for being empty. If it is, the run ends here with
                ' a message and no file is written.
                If timeCardSummary1.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' The employee key chooses the identifier. "ZalnevelSSN" uses the SSN,
                ' "ZalnevelIDNum" uses the person ID, and any other value names a UDF. All
                ' comparisons ignore case.
                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)
                'Verify we have employee key indicator
                If employeeKey.Trim.Length = 0 Then
                    ' A missing employee key aborts with a message only, and no error file is
                    ' written.
                    MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                ' This is set to True for any key other than ZalnevelSSN. BuildPayrollOutputFile
                ' then takes the identifier from SSN_Key.Key instead of SSN_Key.SSN.
                Dim usingEmployeeKey As Boolean = False 'Determine if employee identifier is the ZalnevelSSN or something else

                ' A time card whose Paycode is not in this dictionary throws KeyNotFoundException
                ' on the lookups below.
                Dim dictPaycode As Dictionary(Of Integer, PayCode) = CorporateV10.Data.Collections.Paycodes.LoadPayCodeDictionary


                ' For each row, the ST code, OT code and school code are read from three settings
                ' sections, using the lower-case pay code name and school code as keys.
                For Each timecard As TCSummaryHoursByPayCodeItem In timeCardSummary1
                    Dim payCodeName = dictPaycode(timecard.Paycode).PayCodeName.Trim
                    Dim paycodeSTExtractName = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, _iniDictionary).Trim
                    Dim payCodeOTExtractName = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, _iniDictionary).Trim
                    Dim schoolExtractName = INI_SharedFileHander.RetrieveBaseValue("[PayrollSchoolCode]", _schoolsDict(timecard.SchoolID).Code.ToLower, _iniDictionary).Trim


                    ' The school mapping is checked only for rows with ST hours. The value must be
                    ' exactly two characters: empty gives the "not in" error, while "A" or "ABC"
                    ' gives the "two characters" error and "AB" passes.
                    If timecard.STHours <> 0 Then
                        If schoolExtractName.Length = 0 Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timecard.SchoolID).Code, timecard.PersonName, String.Format("[PayrollSchoolCode] for {0} is not in the CorporateV10.txt", _schoolsDict(timecard.SchoolID).Code.ToLower), _payrollErrorDict)
                            haltRun = True
                        ElseIf timecard.STHours <> 0 Then
                            If schoolExtractName.Length = 1 OrElse schoolExtractName.Length > 2 Then
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timecard.SchoolID).Code, timecard.PersonName, String.Format("[PayrollSchoolCode] for {0} must be two characters in the CorporateV10.txt", _schoolsDict(timecard.SchoolID).Code.ToLower), _payrollErrorDict)
                                haltRun = True
                            End If
                        End If
                    End If

                    ' Applies the same exactly-two-characters rule to the ST pay code mapping, and
                    ' only when the row has ST hours.
                    If timecard.STHours <> 0 Then 'If no hours no reason to require
                        If paycodeSTExtractName.Length = 0 Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timecard.SchoolID).Code, timecard.PersonName, String.Format("Pay Code ST {0} is not in the CorporateV10.txt", payCodeName), _payrollErrorDict)
                            haltRun = True
                        ElseIf timecard.STHours <> 0 Then
                            If paycodeSTExtractName.Length = 1 OrElse paycodeSTExtractName.Length > 2 Then
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timecard.SchoolID).Code, timecard.PersonName, String.Format("Pay Code ST {0} must be two characters in the CorporateV10.txt", payCodeName), _payrollErrorDict)
                                haltRun = True
                            End If
                        End If
                    End If


                    ' Applies the same two-character rule to the OT pay code, and only when the
                    ' row has OT hours, so a row with ST hours only needs no OT mapping.
                    If timecard.OTHours <> 0 Then 'If no hours no reason to require
                        If payCodeOTExtractName.Length = 0 Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timecard.SchoolID).Code, timecard.PersonName, String.Format("Pay Code OT {0} is not in the CorporateV10.txt", payCodeName), _payrollErrorDict)
                            haltRun = True
                        ElseIf timecard.OTHours <> 0 Then
                            If payCodeOTExtractName.Length = 1 OrElse payCodeOTExtractName.Length > 2 Then
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timecard.SchoolID).Code, timecard.PersonName, String.Format("Pay Code OT {0}  must be two characters in the CorporateV10.txt", payCodeName), _payrollErrorDict)
                                haltRun = True
                            End If
                        End If
                    End If

                Next


                ' Maps person ID to SSN_Key and is built from the first list before the merge. The
                ' comparisons ignore case. ZalnevelIDNum uses the person-ID loader, and any other
                ' value except ZalnevelSSN is passed to the UDF loader as the field name.
                ' ZalnevelSSN also uses the UDF loader but is validated for SSN errors instead of
                ' key errors.
                Dim personSSNUDFDict As Dictionary(Of Integer, SSN_Key)
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSSNUDFDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary1)
                    Else
                        personSSNUDFDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary1)
                    End If
                    usingEmployeeKey = True
                    'Any issues that return from validation would be a show-stopper
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSSNUDFDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        haltRun = True
                    End If
                Else
                    personSSNUDFDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary1)
                    'Any issues that return from validation would be a show-stopper
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSSNUDFDict, _schoolsDict, _payrollErrorDict) Then
                        haltRun = True
                    End If
                End If

                ' On any recorded error, the error dictionary replaces the extract at the output
                ' path and nothing of the extract is produced.
                If haltRun Then
                    Dim logMessage As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, _extractFilePath)
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, logMessage)
                    Return
                End If


                ' This list collects the person IDs whose SSN digits appear in the [40hrEmployee]
                ' section.
                Dim employeeList As New List(Of Integer)
                Dim specialNevadaEmployees As List(Of Integer) = GetSpecialNevadaSpecial()
                Dim employeeSSN As String
                For Each person In personSSNUDFDict
                    ' Non-digits are stripped before parsing, so "123-45-6789" becomes 123456789.
                    ' Leading zeros are lost on both this side and the settings side, so such
                    ' values still match. An SSN with no digits makes Integer.Parse throw.
                    employeeSSN = Regex.Replace(person.Value.SSN, "[^0-9]", "")
                    If specialNevadaEmployees.Contains(Integer.Parse(employeeSSN)) Then
                        employeeList.Add(person.Key)
                    End If
                Next
                'Merge two lists
                MergeTimeCardSummarys(timeCardSummary1, timeCardSummary2, employeeList)

                ' The merged first list is grouped, sorted and appended to _outputDataSB here.
                BuildPayrollOutputFile(timeCardSummary1, dictPaycode, personSSNUDFDict, usingEmployeeKey)

                ' The success message appears only when SaveDataToFile reports success.
                If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Listed employees keep their rows from the first load, and everyone else takes rows from
        ''' the second load. Example: list {7}, first load has persons 7 and 9, second load has 7
        ''' and 9. The result is the first load's row for 7 followed by the second load's row for 9.
        ''' The first list is changed in place.
        ''' </summary>
        Private Sub MergeTimeCardSummarys(ByRef timeCardSummary1 As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef timeCardSummary2 As BindingList(Of TCSummaryHoursByPayCodeItem), ByVal employeeList As List(Of Integer))
            ' Both removal loops run from the last index down, so RemoveAt never shifts an index
            ' that has not been visited yet.
            For time1 As Integer = timeCardSummary1.Count - 1 To 0 Step -1
                If Not employeeList.Contains(timeCardSummary1(time1).PersonID) Then
                    timeCardSummary1.RemoveAt(time1)
                End If
            Next
            For time2 As Integer = timeCardSummary2.Count - 1 To 0 Step -1
                If employeeList.Contains(timeCardSummary2(time2).PersonID) Then
                    timeCardSummary2.RemoveAt(time2)
                End If
            Next
            ' The remaining rows from the second list are appended after the kept rows of the
            ' first.
            For Each timecard As TCSummaryHoursByPayCodeItem In timeCardSummary2
                timeCardSummary1.Add(timecard)
            Next


        End Sub

        ''' <summary>
        ''' Deletes any NVSpecialOT row in its own committed transaction. For a nonzero key it then
        ''' inserts one row carrying that key as its value. Key 0 leaves no row behind.
        ''' </summary>
        Private Sub ResetOptions(ByVal key As Integer)

            Using query As New SqlDataAccessLayer()
                query.CreateConnection(DatabaseHelper.GetConnectionString, Nothing)
                query.BeginTransaction()
                query.Query = "DELETE FROM G_OptionsDefault WHERE (Description = 'NVSpecialOT')"
                query.ExecuteNonQuery()
                ' The delete is committed before the insert starts, so the old value is already
                ' gone even if the insert later fails.
                query.CommitTransaction()
                If key = 0 Then
                    Exit Sub
                End If
                query.BeginTransaction()
                query.Query = "INSERT  G_OptionsDefault (  Description,  value,  ToolTip, 	Sys  ) VALUES ( 'NVSpecialOT', " & key & ", '', 0 )"
                query.ExecuteNonQuery()
                query.CommitTransaction()
            End Using
        End Sub

        ''' <summary>
        ''' Reads the [40hrEmployee] section and skips entries whose key starts with ";". Each
        ''' remaining value is stripped to digits and parsed. A missing section throws
        ''' KeyNotFoundException, a value with no digits throws FormatException, and a number over
        ''' 2147483647 throws OverflowException.
        ''' </summary>
        Private Function GetSpecialNevadaSpecial() As List(Of Integer)
            Dim employeeList As New List(Of Integer)
            Dim dict As Dictionary(Of String, String) = _iniDictionary("[40hrEmployee]")
            For Each kvp As KeyValuePair(Of String, String) In dict
                If Not kvp.Key.StartsWith(";") Then
                    employeeList.Add(Integer.Parse(Regex.Replace(kvp.Value, "[^0-9]", "")))
                End If
            Next
            Return employeeList
        End Function

#Region "Build Payroll Output Files"

        ''' <summary>
        ''' Groups rows by the key "identifier personID schoolCode extractPayCode", with ST and OT
        ''' keyed separately by their own extract codes. The hours of later rows are added onto the
        ''' first row object stored for a key, which changes that object in the caller's list too.
        ''' Example: two ST rows of 4.5 and 3.5 for the same person, school and code become one line
        ''' of 008.00.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByVal useUdf As Boolean)
            ' The list can be empty here after the merge even though the first load had rows.
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If


            Dim payCodeName As String
            Dim paycodeSTExtractName As String
            Dim payCodeOTExtractName As String
            Dim schoolExtractName As String
            Dim timecardKey As String
            Dim timecardDictionary As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
            For Each timecard As TCSummaryHoursByPayCodeItem In timeCardSummary
                payCodeName = paycodesDict(timecard.Paycode).PayCodeName.Trim
                paycodeSTExtractName = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, _iniDictionary).Trim
                payCodeOTExtractName = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, _iniDictionary).Trim
                schoolExtractName = INI_SharedFileHander.RetrieveBaseValue("[PayrollSchoolCode]", _schoolsDict(timecard.SchoolID).Code.ToLower, _iniDictionary).Trim


                ' useUdf selects SSN_Key.Key, otherwise SSN_Key.SSN, stripped to digits. Person ID
                ' is also in the key, so two people with the same identifier never merge.
                If useUdf Then 'Get SSN Key
                    If timecard.STHours <> 0 Then
                        timecardKey = String.Format("{0} {1} {2} {3}", Regex.Replace(personSsnudfDict(timecard.PersonID).Key, "[^0-9]", ""), timecard.PersonID, schoolExtractName, paycodeSTExtractName)
                        If timecardDictionary.ContainsKey(timecardKey) Then
                            timecardDictionary(timecardKey).STHours += timecard.STHours
                        Else
                            timecardDictionary.Add(timecardKey, timecard)
                        End If
                    End If

                    If timecard.OTHours <> 0 Then
                        timecardKey = String.Format("{0} {1} {2} {3}", Regex.Replace(personSsnudfDict(timecard.PersonID).Key, "[^0-9]", ""), timecard.PersonID, schoolExtractName, payCodeOTExtractName)
                        If timecardDictionary.ContainsKey(timecardKey) Then
                            timecardDictionary(timecardKey).OTHours += timecard.OTHours
                        Else
                            timecardDictionary.Add(timecardKey, timecard)
                        End If
                    End If
                    'is SSN
                    'This is to merge two paycodes (NVMW Related and Nevada Special - perhaps others) that are the same
                    '(LiveRun or SchoolCode excluded so we always have an extract per employee no matter what's in the CorporateV10.txt
                Else
                    If timecard.STHours <> 0 Then
                        timecardKey = String.Format("{0} {1} {2} {3}", Regex.Replace(personSsnudfDict(timecard.PersonID).SSN, "[^0-9]", ""), timecard.PersonID, schoolExtractName, paycodeSTExtractName)
                        If timecardDictionary.ContainsKey(timecardKey) Then
                            timecardDictionary(timecardKey).STHours += timecard.STHours
                        Else
                            timecardDictionary.Add(timecardKey, timecard)
                        End If
                    End If
                    If timecard.OTHours <> 0 Then
                        timecardKey = String.Format("{0} {1} {2} {3}", Regex.Replace(personSsnudfDict(timecard.PersonID).SSN, "[^0-9]", ""), timecard.PersonID, schoolExtractName, payCodeOTExtractName)
                        If timecardDictionary.ContainsKey(timecardKey) Then
                            timecardDictionary(timecardKey).OTHours += timecard.OTHours
                        Else
                            timecardDictionary.Add(timecardKey, timecard)
                        End If
                    End If
                End If

            Next

            ' The keys are sorted with the default string comparer, so ordering is textual: an
            ' identifier starting "10" sorts before one starting "9".
            Dim keys As New List(Of String)
            'Sort timecardDictionary
            For Each kvp As KeyValuePair(Of String, TCSummaryHoursByPayCodeItem) In timecardDictionary
                keys.Add(kvp.Key)
            Next
            keys.Sort()

            For Each timecardkeySorted As String In keys
                If timecardDictionary.ContainsKey(timecardkeySorted) Then
                    Dim timecard As TCSummaryHoursByPayCodeItem = timecardDictionary(timecardkeySorted)
                    payCodeName = paycodesDict(timecard.Paycode).PayCodeName.Trim
                    paycodeSTExtractName = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, _iniDictionary).Trim
                    payCodeOTExtractName = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, _iniDictionary).Trim
                    schoolExtractName = INI_SharedFileHander.RetrieveBaseValue("[PayrollSchoolCode]", _schoolsDict(timecard.SchoolID).Code.ToLower, _iniDictionary).Trim
                    ' Token 0 of the key is the identifier written to the file, and token 3 is the
                    ' extract pay code. A match with the ST code, ignoring case, writes an ST line
                    ' and anything else writes an OT line. So when a pay code's ST and OT codes
                    ' are equal, its lines are written as ST.
                    Dim keysundscore() As String = Split(timecardkeySorted, " ")
                    Dim employeekey As String = keysundscore(0)

                    If String.Compare(keysundscore(3).Trim, paycodeSTExtractName, True) = 0 Then
                        ' Every width is positive, so each field is right-aligned and padded on
                        ' the left to 141 characters in total. The widths are minimums, and a
                        ' longer value pushes the later columns right. Hours use "000.00", so 8
                        ' becomes "008.00" and 7.25 becomes "007.25".
                        _outputDataSB.AppendFormat("{0,12}{1,36}{2,6}{3,29}{4,8}{5,8}{6,2}{7,8}{8,8}{9,8}{10,16}{11}", employeekey, timecard.STHours.ToString("000.00"), "000.00", paycodeSTExtractName, "00000000", "00000000", schoolExtractName, "00000000", "00000000", "00000000", "00000000", Environment.NewLine)
                    Else
                        ' An OT line writes "000.00" in the ST column and puts the OT hours in the
                        ' six-character column after it.
                        _outputDataSB.AppendFormat("{0,12}{1,36}{2,6}{3,29}{4,8}{5,8}{6,2}{7,8}{8,8}{9,8}{10,16}{11}", employeekey, "000.00", timecard.OTHours.ToString("000.00"), payCodeOTExtractName, "00000000", "00000000", schoolExtractName, "00000000", "00000000", "00000000", "00000000", Environment.NewLine)
                    End If

                End If

            Next
        End Sub

#End Region
        '================    G/L Extract  ====================================================================

        Private Sub ProcessGeneralLedger()
            ' Validates the journal settings and school mappings, then rolls consecutive summary
            ' rows into journal lines and saves the file. Finally it advances the posting limit
            ' and the journal number.
            Try
                ' The roll-up below merges only adjacent rows, so rows for the same account and
                ' school must already be next to each other in this order.
                Dim glJournalSumInfo As List(Of GLJournalSummaryInfo) = CorporateV10.Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim currentGLAcct As String
                Dim crossReferenceAcct As String = ""
                Dim iniGlCrossReferenceDict As Dictionary(Of String, String)
                ' The cross-reference section is optional. When it is missing or empty, accounts
                ' are written unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    iniGlCrossReferenceDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    iniGlCrossReferenceDict = New Dictionary(Of String, String)
                End If

                Dim sourcejournal As String = INI_SharedFileHander.RetrieveBaseValue("[MAS90]", "sourcejournal", _iniDictionary).Trim
                Dim journalnumber As String = INI_SharedFileHander.RetrieveBaseValue("[MAS90]", "journalnumber", _iniDictionary).Trim
                ' Uses MM/dd/yy with the invariant culture, so the date is always eight characters
                ' wide whatever the machine's culture.
                Dim journalDate As String = _endDate.ToString("MM/dd/yy", System.Globalization.CultureInfo.InvariantCulture)
                ' Only the last three digits are written, so 1001 prints as "001", 1002 as "002",
                ' and so on.
                Dim item As Integer = 1001
                Dim outputGlAmtDr As Decimal = 0
                Dim outputGlAmtCr As Decimal = 0
                Dim outSchoolCode As String = String.Empty
                Dim outGLAccount As String = String.Empty
                Dim outputDescription As String = String.Empty
                Dim atLeastOneGLTransaction As Boolean = False
                ' Holds the account type of the last row in the current run, which is read when
                ' that run is written.
                Dim glacctType As Integer
                Dim schoolextractName As String
                Dim haltErrors As Boolean = False
                ' Errors are keyed by setting name, offending value or raw school code, so each
                ' school is reported only once.
                Dim errorDict As New Dictionary(Of String, String)

                'Check for errors and fail early
                If journalnumber.Trim.Length = 0 Then
                    ' The journal number must be one to four characters. Only its length is
                    ' checked here; non-digits are caught by Integer.Parse further down.
                    haltErrors = True
                    errorDict.Add("journalNumber", "The required setting [MAS90] journalnumber is not in the CorporateV10.txt.")
                ElseIf journalnumber.Trim.Length > 4 Then
                    haltErrors = True
                    errorDict.Add(journalnumber, "The required setting [MAS90] journalnumber may not be greater than 9999 in the CorporateV10.txt.")
                End If

                ' The source journal must be exactly two characters, so "A" and "ABC" fail and an
                ' empty value gets its own "not in" message.
                If sourcejournal.Trim.Length = 1 OrElse sourcejournal.Trim.Length > 2 Then
                    haltErrors = True
                    errorDict.Add(sourcejournal, String.Format("The required setting [MAS90] sourcejournal is set to {0} in the CorporateV10.txt. The sourcejournal setting must be must be two characters.", sourcejournal))
                ElseIf sourcejournal.Trim.Length = 0 Then
                    haltErrors = True
                    errorDict.Add("sourceJournal", "The required setting [MAS90] SourceJournal is not in the CorporateV10.txt.  The sourcejournal setting is required.")
                End If


                For Each itemGLItem As GLJournalSummaryInfo In glJournalSumInfo
                    ' School codes for the ledger come from the [SchoolCode] section, not the
                    ' [PayrollSchoolCode] section used by payroll.
                    schoolextractName = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", itemGLItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If schoolextractName.Trim.Length = 1 OrElse schoolextractName.Trim.Length > 2 Then
                        haltErrors = True
                        If Not errorDict.ContainsKey(itemGLItem.SchoolCode) Then
                            errorDict.Add(itemGLItem.SchoolCode, String.Format("School {0} has a School Code of {1} in the CorporateV10.txt.  School Codes must be 2 digits.", itemGLItem.SchoolCode, schoolextractName))
                        End If
                    ElseIf schoolextractName.Trim.Length = 0 Then
                        haltErrors = True
                        If Not errorDict.ContainsKey(itemGLItem.SchoolCode) Then

                            errorDict.Add(itemGLItem.SchoolCode, String.Format("School {0} is missing a School Code in the CorporateV10.txt.  School Codes must be 2 digits.", itemGLItem.SchoolCode))
                        End If
                    End If
                Next
                ' The error text replaces the extract at the output path. The method returns
                ' before the posting limit or journal number is changed.
                If haltErrors Then
                    Dim logMessage As String = String.Format("Error Processing General Ledger{0}", Environment.NewLine)
                    For Each kvp As KeyValuePair(Of String, String) In errorDict
                        logMessage &= kvp.Value & Environment.NewLine
                    Next
                    If CorporateV10.Support.FileHelper.SaveDataToFile(logMessage, _extractFilePath) Then
                        MessageBox.Show(String.Format("Unable to produce General Ledger Report due to errors.  Errors have been saved to {0} for your review.", _extractFilePath), "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    Exit Sub
                End If


                ' Pads the number to four digits, so "37" becomes "0037". A four-character value
                ' that is not numeric throws FormatException here.
                Dim newNum As Integer = Integer.Parse(journalnumber)
                journalnumber = newNum.ToString("D4")
                ' Rows are rolled up while the GL account number (compared case-insensitively) and
                ' the [SchoolCode] extract code stay the same. A line is written only when either
                ' changes, and once more after the loop. The description on a line comes from the
                ' last row of its run.
                For Each itemGLItem As GLJournalSummaryInfo In glJournalSumInfo

                    currentGLAcct = itemGLItem.GlAccountNumber
                    ' A run is written out when a previous account exists and either the account
                    ' (compared ignoring case) or the school extract code differs from the current
                    ' row's. On the first row outGLAccount is empty, so nothing is written.
                    If Not String.IsNullOrEmpty(outGLAccount) AndAlso (String.Compare(itemGLItem.GlAccountNumber, outGLAccount, True) <> 0 OrElse INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", itemGLItem.SchoolCode.ToLower, _iniDictionary).Trim <> outSchoolCode) Then
                        'Crossreference
                        If iniGlCrossReferenceDict.ContainsKey(crossReferenceAcct.ToLower) Then
                            ' The lookup uses the lower-case account. When there is no match, the
                            ' raw account number is kept.
                            crossReferenceAcct = iniGlCrossReferenceDict(crossReferenceAcct.ToLower)
                        End If
                        'switch if negative 
                        If outputGlAmtCr < 0 Then
                            ' Nets a negative side into the other side. For example, Dr 50 and Cr
                            ' -20 become Dr 70 and Cr 0. A negative credit is checked first, so
                            ' when both sides are negative only the credit is moved.
                            outputGlAmtDr += Math.Abs(outputGlAmtCr)
                            outputGlAmtCr = 0
                        ElseIf outputGlAmtDr < 0 Then
                            outputGlAmtCr += Math.Abs(outputGlAmtDr)
                            outputGlAmtDr = 0
                        End If

                        Dim ourAmount As Decimal
                        ' Worked signs after the final negation at output. With type -1, Dr 70
                        ' prints "70.00" and Dr 0, Cr 30 prints "-30.00". With any other type, Cr
                        ' 40 prints "-40.00" and Cr 0, Dr 25 prints "25.00".
                        If glacctType = -1 Then  'If we're Dr
                            If outputGlAmtDr > 0 Then
                                'Dr in CorporateV10, Dr in MAS90
                                ourAmount = outputGlAmtDr * -1
                            Else
                                'Dr in CorporateV10, Cr in MAS90
                                ourAmount = outputGlAmtCr
                            End If
                        Else
                            If outputGlAmtCr > 0 Then
                                'Cr in CorporateV10, Cr in MAS90
                                ourAmount = outputGlAmtCr
                            Else
                                'Cr in CorporateV10, Dr in MAS90
                                ourAmount = outputGlAmtDr * -1
                            End If
                        End If

                        ' A run that nets to zero on both sides writes no line and uses no item
                        ' number. Fields are: account cut to four characters, school code cut to
                        ' two, "000" padded to 33, date, source, journal, item, "PC", description
                        ' left-aligned in 40 (not cut), and the amount. With "##########.00", 0.5
                        ' prints ".50".
                        If outputGlAmtCr <> 0 OrElse outputGlAmtDr <> 0 Then
                            '4160  8 17017510        10         129818           007070                                        = CR GL Line Item
                            _outputDataSB.AppendFormat("{0,-4}{1,-2}{2,-33}{3,8}{4,2}{5,4}{6,3}{7,2}{8,-40}{9,-13}{10}", Left(crossReferenceAcct, 4), Right(outSchoolCode, 2), "000", journalDate, sourcejournal, journalnumber, Right(item.ToString, 3), "PC", outputDescription, (ourAmount * -1).ToString("##########.00"), Environment.NewLine)
                            item += 1
                        End If

                        ' The totals are cleared after every flush, whether or not a line was
                        ' written.
                        outputGlAmtDr = 0
                        outputGlAmtCr = 0
                    End If

                    ' The type, account and description are overwritten on every row, so the
                    ' written line takes them from the last row of its run.
                    glacctType = itemGLItem.GlaccountType
                    crossReferenceAcct = currentGLAcct
                    outGLAccount = itemGLItem.GlAccountNumber
                    outputDescription = itemGLItem.GlDescription
                    Dim extractSchoolCode As String = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", itemGLItem.SchoolCode.ToLower, _iniDictionary).Trim
                    outSchoolCode = extractSchoolCode
                    ' Each row's amount goes to the debit or credit total according to that row's
                    ' own type.
                    If itemGLItem.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        outputGlAmtDr += itemGLItem.Amount
                    Else
                        outputGlAmtCr += itemGLItem.Amount
                    End If

                    atLeastOneGLTransaction = True
                Next
                ' Writes the last run, which the loop never flushes, using the same
                ' cross-reference, netting and sign rules.
                If atLeastOneGLTransaction Then
                    'Crossreference
                    If iniGlCrossReferenceDict.ContainsKey(crossReferenceAcct.ToLower) Then
                        crossReferenceAcct = iniGlCrossReferenceDict(crossReferenceAcct.ToLower)
                    End If
                    'switch if negative 
                    If outputGlAmtCr < 0 Then
                        outputGlAmtDr += Math.Abs(outputGlAmtCr)
                        outputGlAmtCr = 0
                    ElseIf outputGlAmtDr < 0 Then
                        outputGlAmtCr += Math.Abs(outputGlAmtDr)
                        outputGlAmtDr = 0
                    End If

                    Dim ourAmount As Decimal
                    If glacctType = -1 Then  'If we're Dr
                        If outputGlAmtDr > 0 Then
                            'Dr in CorporateV10, Dr in MAS90
                            ourAmount = outputGlAmtDr * -1
                        Else
                            'Dr in CorporateV10, Cr in MAS90
                            ourAmount = outputGlAmtCr
                        End If
                    Else
                        If outputGlAmtCr > 0 Then
                            'Cr in CorporateV10, Cr in MAS90
                            ourAmount = outputGlAmtCr
                        Else
                            'Cr in CorporateV10, Dr in MAS90
                            ourAmount = outputGlAmtDr * -1
                        End If
                    End If


                    If outputGlAmtCr <> 0 OrElse outputGlAmtDr <> 0 Then
                        _outputDataSB.AppendFormat("{0,-4}{1,-2}{2,-33}{3,8}{4,2}{5,4}{6,3}{7,2}{8,-40}{9,-13}{10}", Left(crossReferenceAcct, 4), Right(outSchoolCode, 2), "000", journalDate, sourcejournal, journalnumber, Right(item.ToString, 3), "PC", outputDescription, (ourAmount * -1).ToString("##########.00"), Environment.NewLine)
                    End If
                End If

                ' The posting-limit and journal-number updates below run even when saving fails.
                If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath), "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' The posting limit is set to the day after the end date.
                EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                ' The next number wraps from 9999 to 1, so "0037" becomes 38 and "9999" becomes 1.
                ' It is stored unpadded, and only when the journalnumber key already exists in the
                ' settings dictionary.
                Dim nextNum As Integer = Integer.Parse(journalnumber) + 1
                If nextNum > 9999 Then
                    nextNum = 1
                End If
                If _iniDictionary.ContainsKey("[MAS90]") AndAlso _iniDictionary("[MAS90]").ContainsKey("journalnumber") Then
                    _iniDictionary("[MAS90]")("journalnumber") = nextNum.ToString
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub



    End Class

End Namespace
