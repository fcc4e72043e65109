' Produces one of three extracts for a region and date range, chosen by the usage passed to the
' constructor. Payroll gives a fixed-width file built from summarized time cards. General ledger
' gives a pair of tab-separated files. Operations writes data into an existing Excel workbook.
' ProcessExtract is the entry point and sends each usage to its own private routine. The payroll
' and ledger routines append text to a shared StringBuilder, which is then saved to disk. Company,
' school, pay code and cross-reference values all come from the sectioned INI dictionary handed in
' by the caller, looked up by lowercased keys.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports Excel = Microsoft.Office.Interop.Excel

Namespace BusinessLayer.Center
    ''' <summary>
    ''' Holds settings fixed at construction. An instance suits one extract: ProcessExtract
    ''' recreates the output buffer but reuses the dates, region and dictionaries given to the
    ''' constructor.
    ''' </summary>
    Friend NotInheritable Class Center1904300099
        ''' <summary>
        ''' Set only by the workbook constructor, and used only to pick the sheet for the operations
        ''' extract.
        ''' </summary>
        Private ReadOnly _workSheetName As String
        ''' <summary>
        ''' Target of every read and write. For payroll it is the output or error file, for the
        ''' ledger its folder and name seed the _GL and _DR file names, and for operations it is the
        ''' workbook opened and saved.
        ''' </summary>
        Private ReadOnly _extractFilePath As String
        ''' <summary>
        ''' Filled only by the folder constructor. The ledger branch derives both output names from
        ''' _filename, so that branch depends on this constructor.
        ''' </summary>
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' Text accumulated by the payroll, ledger and deposit routines. ProcessExtract recreates
        ''' it before each routine, so the two ledger files never share content.
        ''' </summary>
        Private _outputDataSB As StringBuilder
        ''' <summary>
        ''' The 1/1/1900 initializers apply only when no constructor assigns a value; the optional
        ''' constructor parameters carry the same default.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private _endDate As Date = #1/1/1900#
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' Sections keyed by bracketed names such as "[CompanyCode]", each mapping lowercase keys
        ''' to values. Constructors assign the caller's dictionary reference, so both sides see the
        ''' same object.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Set only by the workbook constructor. ProcessOperations and GetOperationData use its
        ''' progress bar, label and controls, so the operations path needs that constructor.
        ''' </summary>
        Private ReadOnly _parentForm As FrmGenericEtlOperations
        ''' <summary>
        ''' Becomes True only after the operations workbook has been loaded and the save call
        ''' returns; every early exit leaves it False.
        ''' </summary>
        Private _opsCompleted As Boolean
        ''' <summary>
        ''' Keyed by school ID and looked up for every time card and error record, so a card whose
        ''' school is absent raises KeyNotFoundException.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)
        ''' <summary>
        ''' Loaded only when the region's "useworkarea" setting is "true"; otherwise it stays
        ''' Nothing and the work-area branches never read it.
        ''' </summary>
        Private _workareaDict As Dictionary(Of Integer, WorkArea)
        ''' <summary>
        ''' Created fresh at the start of each payroll run and filled by every validation step, so
        ''' one error file lists everything found in that run.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))

        Public ReadOnly Property OpsCompleted As Boolean
            Get
                Return _opsCompleted
            End Get
        End Property
        ''' <summary>
        ''' The routines read this property in place of _startDate; both give the same value.
        ''' </summary>
        Public ReadOnly Property StartDate As Date
            Get
                Return _startDate
            End Get
        End Property

        ''' <summary>
        ''' Leaves every field at its default, with no path, region or dictionaries set, so
        ''' ProcessExtract has nothing to work from.
        ''' </summary>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Used for payroll and general ledger runs. Folder and file name are trimmed and joined
        ''' with a backslash, so folder "Out " and file " pay.txt" give "Out\pay.txt". The school
        ''' dictionary is loaded once per instance here.
        ''' </summary>
        Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Try
                _folderName = folder.Trim()
                _filename = filename.Trim()
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)

                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()


            Catch ex As Exception

                ' Rethrows the same exception, keeping its original stack trace for the caller.
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Used for the operations run. Both the workbook path and the sheet name are checked
        ''' before any field is set, so an empty value throws ArgumentException without loading
        ''' schools.
        ''' </summary>
        Public Sub New(ByVal workBookPath As String, ByVal workSheetName As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef parentForm As FrmGenericEtlOperations, Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            If String.IsNullOrEmpty(workBookPath) Then
                Throw New ArgumentException("Work Book Name is required")
            End If

            If String.IsNullOrEmpty(workSheetName) Then
                Throw New ArgumentException("Work Sheet Name is required")
            End If

            Try
                _extractFilePath = workBookPath
                _workSheetName = workSheetName
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                _parentForm = parentForm
                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()


            Catch ex As Exception

                Throw
            End Try

        End Sub
        ''' <summary>
        ''' Entry point for every usage. Exceptions from the routines reach the caller, while
        ''' expected problems are shown in message boxes and end the call normally.
        ''' </summary>
        Public Sub ProcessExtract()

            Try
                ' One million characters is only the starting capacity; the builder grows past it
                ' when needed.
                _outputDataSB = New StringBuilder(1000000)
                Dim resultsMessage = "Results successfully saved to "
                ' Only one branch runs. A usage outside these three does nothing and shows no
                ' message.
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ' Payroll saves and reports its own results; the message built above is used
                    ' only by the ledger branch.
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' Strips the file name from the full path, leaving the folder with its
                    ' trailing separator. Replace removes every occurrence, so a folder containing
                    ' the same text would be altered too.
                    Dim path = System.IO.Path.GetFullPath(_extractFilePath).Replace(_filename, "")
                    ' Inserts "_GL" before each dot, so "extract.txt" becomes "extract_GL.txt" and
                    ' a name with no dot gets "_GL" appended. A name such as "a.b.txt" becomes
                    ' "a_GL.b_GL.txt".
                    Dim glFilePath = path + If(_filename.Contains("."), _filename.Replace(".", "_GL."), _filename + "_GL")
                    ' A failed save ends the run before the deposit report is built and before the
                    ' posting limit moves.
                    If Not FileHelper.SaveDataToFile(_outputDataSB.ToString(), glFilePath) Then

                        MessageBox.Show($"Attempt to save file to {glFilePath} has failed.",
                                        "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return

                    End If
                    resultsMessage = resultsMessage + $"{glFilePath} and "
                    ' A fresh buffer keeps ledger lines out of the deposit report file.
                    _outputDataSB = New StringBuilder(1000000)

                    ProcessDepositReports()
                    ' Same naming rule as the ledger file, with "_DR" inserted instead.
                    glFilePath = path + If(_filename.Contains("."), _filename.Replace(".", "_DR."), _filename + "_DR")
                    If Not FileHelper.SaveDataToFile(_outputDataSB.ToString(), glFilePath) Then

                        MessageBox.Show($"Attempt to save file to {glFilePath} has failed.",
                                        "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return

                    End If
                    resultsMessage = resultsMessage + $"{glFilePath}"

                    MessageBox.Show(resultsMessage, "General Ledger Process Completed", MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    ' Runs only after both files are saved. The limit is set to the day after the
                    ' period end, so an end date on the 31st moves the limit to the 1st of the
                    ' next month.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)

                ElseIf _targetUsage = UsageContent.Operations Then
                    ' Operations writes to the workbook itself and reports its problems through
                    ' message boxes inside ProcessOperations.
                    ProcessOperations()
                End If

            Catch ex As Exception

                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Validates the time cards and configuration in stages, returning with a message or an
        ''' error file at each failing stage. The payroll file is built and saved only when no stage
        ''' has set validationError.
        ''' </summary>
        Private Sub ProcessPayroll()
            Dim validationError As Boolean
            Dim seedStructureDict As Dictionary(Of Integer, SSN_Key)

            Try
                ' Each item holds one person's straight-time and overtime hours for one school,
                ' work area and pay code across the period.
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, StartDate, _endDate)

                ' Filtering happens before the empty check, so a period whose cards are all
                ' skipped reports that there are no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' The section name includes the shared payroll region code, so one INI dictionary
                ' can hold settings for several regions.
                Dim employeeKey = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                ' A blank employeekey stops the run, since that setting decides how every person
                ' is identified below.
                If employeeKey.Trim().Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' Keyed by pay code ID. Each card's pay code must be present or the lookup throws
                ' KeyNotFoundException.
                Dim paycodeDict = Collections.Paycodes.LoadPayCodeDictionary()

                Dim paycodeName As String
                Dim paycodeST As String
                Dim paycodeOT As String

                ' Checks every card before stopping, so all pay code problems land in one error
                ' file.
                For Each timeCardSummaryItem In timeCardSummary

                    paycodeName = paycodeDict(timeCardSummaryItem.Paycode).PayCodeName.Trim()

                    ' ST and OT codes come from separate sections keyed by the lowercased pay code
                    ' name, so "Regular" is looked up as "regular".
                    paycodeST = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName.ToLower(), _iniDictionary).Trim()
                    paycodeOT = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName.ToLower(), _iniDictionary).Trim()

                    ' A code is required only for non-zero hours. It must be one or two characters
                    ' because the output layout gives the pay code a two-column field.
                    If timeCardSummaryItem.STHours <> 0 And paycodeST.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummaryItem.SchoolID).Code, timeCardSummaryItem.PersonName, $"Pay Code ST {paycodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        validationError = True
                    ElseIf timeCardSummaryItem.STHours <> 0 And paycodeST.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummaryItem.SchoolID).Code, timeCardSummaryItem.PersonName, $"Pay Code ST {paycodeName} is greater than two characters in the CorporateV10.txt", _payrollErrorDict)
                        validationError = True
                    End If
                    If timeCardSummaryItem.OTHours <> 0 And paycodeOT.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummaryItem.SchoolID).Code, timeCardSummaryItem.PersonName, $"Pay Code OT {paycodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        validationError = True
                    ElseIf timeCardSummaryItem.OTHours <> 0 And paycodeOT.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummaryItem.SchoolID).Code, timeCardSummaryItem.PersonName, $"Pay Code OT {paycodeName} is greater than two characters in the CorporateV10.txt", _payrollErrorDict)
                        validationError = True
                    End If
                Next

                ' Stops before the employee key checks, so pay code errors are reported on their
                ' own.
                If validationError Then
                    Dim errorMessage = $"Errors have been discovered which prevent further processing of Time Card from Zalnevel due to missing Pay Code Information.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorMessage)
                    Return
                End If

                ' True makes grouping and output use each person's key value; False makes them use
                ' the SSN.
                Dim useUdf As Boolean = False

                ' The comparison ignores case. "ZalnevelSSN" keys lines by SSN, "ZalnevelIDNum" keys
                ' them by person ID, and any other value is treated as a user-defined field name.
                ' All modes except ZalnevelSSN set useUdf.
                If String.Compare(employeeKey.Trim(), "ZalnevelSSN", True) <> 0 Then
                    ' Person ID mode builds the dictionary from the cards' person IDs; the other
                    ' branch reads the field named by employeeKey for each person.
                    If String.Compare(employeeKey.Trim(), "ZalnevelIDNum", True) = 0 Then
                        seedStructureDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        seedStructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    End If

                    useUdf = True

                    ' Key errors are recorded but don't stop here, so the verify file checks still
                    ' run and one error file lists everything.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, seedStructureDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        validationError = True
                    End If

                    Dim verifyFilePath As String
                    ' The verify file is optional. When the setting is blank, the SSN and verify
                    ' file checks for these modes are skipped.
                    verifyFilePath = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim()
                    If verifyFilePath.Trim().Length > 0 Then
                        ' A verify file that is configured but missing aborts at once, without
                        ' writing the errors gathered so far.
                        If Not File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If

                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(seedStructureDict, _schoolsDict, _payrollErrorDict) Then
                            validationError = True
                        End If

                        Dim empKeyPayrollSsnToKeyDict = New Dictionary(Of String, String)()
                        ' Reads the verify file into SSN-to-key pairs, recording duplicates in the
                        ' same error dictionary the checks below use.
                        LoadEmployeeKeyPayrollImportSSNToKeyDictionary(empKeyPayrollSsnToKeyDict, verifyFilePath, _payrollErrorDict, employeeKey)
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, empKeyPayrollSsnToKeyDict, seedStructureDict, _schoolsDict, _payrollErrorDict, "none") Then
                            validationError = True
                        End If
                    End If
                Else
                    ' SSN mode builds the person dictionary with the same loader, then checks only
                    ' the SSNs.
                    seedStructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(seedStructureDict, _schoolsDict, _payrollErrorDict) Then
                        validationError = True
                    End If
                End If

                ' Collects errors from every stage after the pay code check, so key, SSN and
                ' verify file problems are reported together.
                If validationError Then
                    Dim errorMessage = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorMessage)
                    Return
                End If

                ' Writes into _outputDataSB. Nothing is saved if this throws, for example for a
                ' school with no company code.
                BuildPayrollOutputFile(timeCardSummary, paycodeDict, seedStructureDict, useUdf)

                ' A failed save shows no message here.
                If FileHelper.SaveDataToFile(_outputDataSB.ToString(), _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                End If

            Catch ex As Exception

                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reads lines holding an SSN followed by an employee key, separated by any whitespace.
        ''' Runs of spaces or tabs collapse to one space and the line is trimmed before splitting,
        ''' so "  A1   B2  x" gives "A1" and "B2". Later tokens are ignored, and lines with fewer
        ''' than two tokens are skipped.
        ''' </summary>
        Private Sub LoadEmployeeKeyPayrollImportSSNToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String)

            Dim ssn As String
            Dim empId As String

            Dim lineArray() As String
            Dim textAreNotInline = New Regex("\s+")

            Dim empIdList As New List(Of String)

            Using inputFile = New StreamReader(filePath)
                Try
                    'Importing the data
                    Do While inputFile.Peek <> -1
                        lineArray = Split(textAreNotInline.Replace(inputFile.ReadLine(), " ").Trim, " ")
                        If lineArray.Length >= 2 Then
                            ssn = lineArray(0)
                            empId = lineArray(1)

                            ' For a repeated SSN the first key is kept, and the repeat is only
                            ' recorded as an error.
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empId, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, empId)
                            End If

                            ' Key duplicates are tracked in a separate list, because the
                            ' dictionary only guards against repeated SSNs.
                            If empIdList.Contains(empId.Trim()) Then
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empId, $"{employeeKey} {empId} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                empIdList.Add(empId.Trim())
                            End If
                        End If
                    Loop
                Catch ex As Exception
                    Throw
                Finally
                    inputFile.Close()
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Groups the cards into one line per person, work area and output pay code, then writes
        ''' those lines in sorted key order. ST and OT hours go into separate groups because their
        ''' codes differ, and each line carries only the hours type matching the pay code at the end
        ''' of its key.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), useUdf As Boolean)
            ' Repeats the caller's empty check, so the method also holds up when called on its
            ' own.
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim combinedTcSummary = New Dictionary(Of String, TCSummaryHoursByPayCodeItem)()
            Dim tcSummary As TCSummaryHoursByPayCodeItem

            Dim paycodeName As String
            Dim paycodeST As String
            Dim paycodeOT As String
            Dim company As String
            Dim workArea As String
            ' When "useworkarea" is "true", ignoring case, the work area column comes from the
            ' card's work area name; any other value uses a school code.
            Dim nonHomeRooms = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "useworkarea", _iniDictionary).Trim()
            If String.Compare(nonHomeRooms, "true", True) = 0 Then
                _workareaDict = Collections.WorkAreas.GetWorkAreaDictionary()
            End If
            Dim hashKey As String

            For Each timeCardSummaryItem In timeCardSummary

                paycodeName = paycodesDict(timeCardSummaryItem.Paycode).PayCodeName.Trim()

                paycodeST = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName.ToLower(), _iniDictionary).Trim()
                paycodeOT = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName.ToLower(), _iniDictionary).Trim()

                ' A missing company code throws in this grouping loop, before any line has been
                ' appended.
                company = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", _schoolsDict(timeCardSummaryItem.SchoolID).Code.ToLower(), _iniDictionary).Trim()

                If company.Trim().Length = 0 Then
                    Throw New ArgumentException($"Missing Company Code for school {_schoolsDict(timeCardSummaryItem.SchoolID).Code.ToLower()} ")
                End If

                If String.Compare(nonHomeRooms, "true", True) = 0 Then
                    ' Strings.Left keeps at most the first three characters, so "Kitchen" becomes
                    ' "Kit" and a two-letter name stays whole.
                    workArea = Strings.Left(_workareaDict(timeCardSummaryItem.WorkArea).WorkAreaName, 3)
                Else
                    ' The [SchoolCode] section can map a school to another code; with no mapping,
                    ' the school's own code is used.
                    workArea = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(timeCardSummaryItem.SchoolID).Code.ToLower(), _iniDictionary).Trim()
                    If workArea.Trim().Length = 0 Then
                        workArea = _schoolsDict(timeCardSummaryItem.SchoolID).Code
                    End If
                End If


                ' Keys take the form "<person value> <work area> <pay code>". Cards whose source
                ' pay codes map to the same output code therefore merge. For example, 4 and 3.5 ST
                ' hours under one key total 7.5.
                If useUdf Then

                    If timeCardSummaryItem.STHours <> 0 Then
                        'Add ST Item to Summary
                        hashKey = $"{personSsnudfDict(timeCardSummaryItem.PersonID).Key} {workArea} {paycodeST}"
                        ' The first card for a key is stored as that group's entry and later cards
                        ' add their hours onto it. A card with both ST and OT hours can be stored
                        ' under both its keys.
                        If combinedTcSummary.ContainsKey(hashKey) Then
                            'Add to existing entry
                            combinedTcSummary(hashKey).STHours += timeCardSummaryItem.STHours
                        Else
                            'Create a new entry
                            combinedTcSummary.Add(hashKey, timeCardSummaryItem)
                        End If
                    End If

                    If timeCardSummaryItem.OTHours <> 0 Then
                        'Add OT Item to Summary
                        hashKey = $"{personSsnudfDict(timeCardSummaryItem.PersonID).Key} {workArea} {paycodeOT}"
                        If combinedTcSummary.ContainsKey(hashKey) Then
                            'Add to existing entry
                            combinedTcSummary(hashKey).OTHours += timeCardSummaryItem.OTHours
                        Else
                            'Create a new entry
                            combinedTcSummary.Add(hashKey, timeCardSummaryItem)
                        End If
                    End If
                Else

                    ' Same grouping as above, with the SSN in place of the key value.
                    If timeCardSummaryItem.STHours <> 0 Then
                        'Add ST Item to Summary
                        hashKey = $"{personSsnudfDict(timeCardSummaryItem.PersonID).SSN} {workArea} {paycodeST}"
                        If combinedTcSummary.ContainsKey(hashKey) Then
                            'Add to existing entry
                            combinedTcSummary(hashKey).STHours += timeCardSummaryItem.STHours
                        Else
                            'Create a new entry
                            combinedTcSummary.Add(hashKey, timeCardSummaryItem)
                        End If
                    End If

                    If timeCardSummaryItem.OTHours <> 0 Then
                        'Add OT Item to Summary
                        hashKey = $"{personSsnudfDict(timeCardSummaryItem.PersonID).SSN} {workArea} {paycodeOT}"
                        If combinedTcSummary.ContainsKey(hashKey) Then
                            'Add to existing entry
                            combinedTcSummary(hashKey).OTHours += timeCardSummaryItem.OTHours
                        Else
                            'Create a new entry
                            combinedTcSummary.Add(hashKey, timeCardSummaryItem)
                        End If
                    End If

                End If

            Next

            'Sort records
            Dim combinedSortKeys = New List(Of String)()
            For Each tcKeyValuePair In combinedTcSummary
                combinedSortKeys.Add(tcKeyValuePair.Key)
            Next
            ' Sorting orders the lines by the whole key text, which starts with the person value.
            combinedSortKeys.Sort()

            For Each tcKey In combinedSortKeys
                ' Always true here, since every key was taken from the dictionary itself.
                If (combinedTcSummary.ContainsKey(tcKey)) Then
                    tcSummary = combinedTcSummary(tcKey)

                    ' Pay code, company and work area are looked up again from the group's stored
                    ' card, which is the first card added under that key.
                    paycodeName = paycodesDict(tcSummary.Paycode).PayCodeName.Trim()

                    paycodeST = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName.ToLower(), _iniDictionary).Trim()
                    paycodeOT = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName.ToLower(), _iniDictionary).Trim()

                    company = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", _schoolsDict(tcSummary.SchoolID).Code.ToLower(), _iniDictionary).Trim()

                    If company.Trim().Length = 0 Then
                        Throw New ArgumentException($"Missing Company Code for school {_schoolsDict(tcSummary.SchoolID).Code.ToLower()} ")
                    End If

                    If String.Compare(nonHomeRooms, "true", True) = 0 Then
                        workArea = Strings.Left(_workareaDict(tcSummary.WorkArea).WorkAreaName, 3)
                    Else
                        workArea = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(tcSummary.SchoolID).Code.ToLower(), _iniDictionary).Trim()
                        If workArea.Trim().Length = 0 Then
                            workArea = _schoolsDict(tcSummary.SchoolID).Code
                        End If
                    End If

                    ' The last space-separated token of the key is read back as the pay code.
                    If String.Compare(tcKey.Substring(tcKey.LastIndexOf(" ") + 1).Trim(), paycodeST, True) = 0 Then

                        ' Layout: a literal prefix in 7 columns, company in 5, the period end as
                        ' yyyyMMdd in 8, the person value right-aligned in 30, and four spaces
                        ' from {8,4}. Then the pay code in 2, hours as zero-padded text (7.5
                        ' becomes "000000000007.50"), "#", "0" right-aligned in 22, five spaces,
                        ' and the work area in 28. Longer values aren't cut, and negative hours
                        ' add a minus sign; either shifts the later columns.
                        _outputDataSB.AppendFormat("{0,-7}{1,-5}{2,8}{3,30}{8,4}{4,-2}{5}{6,1}{7,22}{8,5}{9,-28}{10}",
                                                   "01C901",
                                                   company,
                                                   _endDate.Year.ToString("0000") + _endDate.Month.ToString("00") + _endDate.Day.ToString("00"),
                                                   IIf(useUdf, personSsnudfDict(tcSummary.PersonID).Key, personSsnudfDict(tcSummary.PersonID).SSN),
                                                   paycodeST,
                                                   tcSummary.STHours.ToString("000000000000.00"),
                                                   "#",
                                                   "0",
                                                   " ",
                                                   workArea,
                                                   Environment.NewLine)
                    Else
                        ' The key ended in the OT code, so the same layout is written with that
                        ' code and the overtime hours. When the ST and OT codes are equal, every
                        ' group takes the ST branch instead.
                        _outputDataSB.AppendFormat("{0,-7}{1,-5}{2,8}{3,30}{8,4}{4,-2}{5}{6,1}{7,22}{8,5}{9,-28}{10}",
                                                   "01C901",
                                                   company,
                                                   _endDate.Year.ToString("0000") + _endDate.Month.ToString("00") + _endDate.Day.ToString("00"),
                                                   IIf(useUdf, personSsnudfDict(tcSummary.PersonID).Key, personSsnudfDict(tcSummary.PersonID).SSN),
                                                   paycodeOT,
                                                   tcSummary.OTHours.ToString("000000000000.00"),
                                                   "#",
                                                   "0",
                                                   " ",
                                                   workArea,
                                                   Environment.NewLine)
                    End If

                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes one tab-separated line per run of consecutive rows sharing the same built account
        ''' number, so the list's order decides the grouping. A line is written each time the
        ''' account changes, and once more after the loop for the last run.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try

                ' Rows are used in the order returned. Rows for one account that aren't adjacent
                ' produce separate lines.
                Dim glJournalList = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, StartDate, _endDate)
                Dim xRef As Dictionary(Of String, String)
                ' Cross-reference lookups use the lowercased built account number. An absent or
                ' empty section leaves account numbers unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    xRef = _iniDictionary("[GLAcctCrossRef]")
                Else
                    ' No cross reference data - create an empty dictionary.
                    xRef = New Dictionary(Of String, String)
                End If
                Dim debitAmount As Decimal = 0D
                Dim creditAmount As Decimal = 0.0D
                Dim accountNumber = String.Empty
                Dim hasGlItem = False
                Dim comment = String.Empty
                Dim journalType As Integer
                Dim printTotal As Decimal
                Dim companyNumber As String
                Dim companyCode As String = String.Empty
                Dim schoolCode As String
                Dim glAccountNumber As String
                For Each glJournalSummaryInfo In glJournalList

                    companyNumber = INI_SharedFileHander.RetrieveBaseValue("[CompanyNumber]", glJournalSummaryInfo.SchoolCode.ToLower(), _iniDictionary).Trim()
                    If companyNumber.Trim().Length = 0 Then
                        Throw New ArgumentException($"Missing Company Number for school {glJournalSummaryInfo.SchoolCode} ")
                    End If

                    companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", glJournalSummaryInfo.SchoolCode.ToLower(), _iniDictionary).Trim()
                    If companyCode.Trim().Length = 0 Then
                        Throw New ArgumentException($"Missing Company Code for school {glJournalSummaryInfo.SchoolCode} ")
                    End If

                    schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", glJournalSummaryInfo.SchoolCode.ToLower(), _iniDictionary).Trim()
                    If schoolCode.Trim().Length = 0 Then
                        schoolCode = glJournalSummaryInfo.SchoolCode
                    End If

                    ' For example, company number "10", GL account "4000" and school code "A" give
                    ' "10-4000-A".
                    glAccountNumber = $"{companyNumber}-{glJournalSummaryInfo.GlAccountNumber}-{schoolCode}"


                    ' accountNumber is empty before the first row, so nothing is written until a
                    ' different account follows.
                    If Not String.IsNullOrEmpty(accountNumber) AndAlso String.Compare(glAccountNumber, accountNumber) <> 0 Then

                        ' Only the written value is converted; grouping compares the unconverted
                        ' numbers.
                        If xRef.ContainsKey(accountNumber.ToLower()) Then
                            ' Convert account number.
                            accountNumber = xRef(accountNumber.ToLower())
                        End If

                        ' A negative side moves to the other side as a positive amount. Credit -25
                        ' with debit 100 becomes debit 125 and credit 0.
                        If creditAmount < 0 Then
                            debitAmount += System.Math.Abs(creditAmount)
                            creditAmount = 0
                        ElseIf debitAmount < 0 Then
                            creditAmount += System.Math.Abs(debitAmount)
                            debitAmount = 0
                        End If

                        ' journalType holds the type of the run's last row. It matters only when
                        ' both sides are positive: -1 picks the debit, and any other type picks
                        ' the credit.
                        If journalType = -1 Then
                            If debitAmount > 0 Then
                                printTotal = debitAmount * -1
                            Else
                                printTotal = creditAmount
                            End If
                        Else
                            If creditAmount > 0 Then
                                printTotal = creditAmount
                            Else
                                printTotal = debitAmount * -1
                            End If
                        End If
                        ' After this flip, debits print positive and credits negative. Debit 100
                        ' prints "100.00" and credit 40 prints "-40.00".
                        printTotal *= -1
                        ' A run whose amounts cancel to zero on both sides writes no line.
                        If creditAmount <> 0 OrElse debitAmount <> 0 Then
                            ' Columns are the company code, the period end as yyyyMMdd, the
                            ' account, the signed total with two decimals, the run's last
                            ' description and a fixed source label. companyCode already holds the
                            ' value looked up for the current row.
                            _outputDataSB.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{6}",
                                                       companyCode,
                                                       _endDate.Year.ToString("0000") + _endDate.Month.ToString("00") + _endDate.Day.ToString("00"),
                                                       accountNumber,
                                                       printTotal.ToString("#0.00"),
                                                       comment,
                                                       "Zalnevel",
                                                       Environment.NewLine,
                                                       vbTab)
                        End If

                        ' Resets the totals so the new account's run starts from zero.
                        debitAmount = 0D
                        creditAmount = 0.0D
                    End If

                    ' Type, number and description are overwritten by each row, so a run keeps the
                    ' values of its last row.
                    journalType = glJournalSummaryInfo.GlaccountType
                    accountNumber = glAccountNumber
                    comment = glJournalSummaryInfo.GlDescription

                    ' Amounts are added as given. A negative amount reduces its side and is moved
                    ' across by the netting step at write time.
                    If glJournalSummaryInfo.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitAmount += glJournalSummaryInfo.Amount
                    Else
                        creditAmount += glJournalSummaryInfo.Amount
                    End If

                    hasGlItem = True

                Next

                ' Writes the final run, which the loop never reaches a change for. hasGlItem keeps
                ' an empty list from writing a line.
                If hasGlItem Then

                    ' Same conversion, netting and sign rules as inside the loop.
                    If xRef.ContainsKey(accountNumber.ToLower()) Then
                        ' Convert account number.
                        accountNumber = xRef(accountNumber.ToLower())
                    End If

                    If creditAmount < 0 Then
                        debitAmount += System.Math.Abs(creditAmount)
                        creditAmount = 0
                    ElseIf debitAmount < 0 Then
                        creditAmount += System.Math.Abs(debitAmount)
                        debitAmount = 0
                    End If

                    If journalType = -1 Then
                        If debitAmount > 0 Then
                            printTotal = debitAmount * -1
                        Else
                            printTotal = creditAmount
                        End If
                    Else
                        If creditAmount > 0 Then
                            printTotal = creditAmount
                        Else
                            printTotal = debitAmount * -1
                        End If
                    End If
                    printTotal *= -1

                    If creditAmount <> 0 OrElse debitAmount <> 0 Then
                        _outputDataSB.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{6}",
                                                   companyCode,
                                                   _endDate.Year.ToString("0000") + _endDate.Month.ToString("00") + _endDate.Day.ToString("00"),
                                                   accountNumber,
                                                   printTotal.ToString("#0.00"),
                                                   comment,
                                                   "Zalnevel",
                                                   Environment.NewLine,
                                                   vbTab)
                    End If

                End If

            Catch ex As Exception

                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one tab-separated line per deposit row, with no grouping, numbering the rows from
        ''' 1 in list order.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim glDepositList = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, StartDate, _endDate)
                Dim xRefAcct As Dictionary(Of String, String)
                Dim xRefCheckBook As Dictionary(Of String, String)

                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    xRefAcct = _iniDictionary("[GLAcctCrossRef]")
                Else
                    ' No cross reference data - create an empty dictionary.
                    xRefAcct = New Dictionary(Of String, String)
                End If

                ' Unlike the account cross-reference, a check book mapping is required for every
                ' row.
                If _iniDictionary.ContainsKey("[CheckBookCrossRef]") AndAlso _iniDictionary("[CheckBookCrossRef]").Count > 0 Then
                    xRefCheckBook = _iniDictionary("[CheckBookCrossRef]")
                Else
                    ' No cross reference data - create an empty dictionary.
                    xRefCheckBook = New Dictionary(Of String, String)
                End If

                'Deposit Report starts with a "1" and is constantly insrement so it does not duplicate.
                Dim reportNumber = 1
                Dim companyNumber As String
                Dim companyCode As String
                Dim schoolCode As String
                Dim accountNumber As String
                Dim checkBookDescription As String
                For Each glDepositSummaryInfo In glDepositList

                    companyNumber = INI_SharedFileHander.RetrieveBaseValue("[CompanyNumber]", glDepositSummaryInfo.SchoolCode.ToLower(), _iniDictionary).Trim()
                    If companyNumber.Trim().Length = 0 Then
                        Throw New ArgumentException($"Missing Company Number for school {glDepositSummaryInfo.SchoolCode} ")
                    End If

                    companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", glDepositSummaryInfo.SchoolCode.ToLower(), _iniDictionary).Trim()
                    If companyCode.Trim().Length = 0 Then
                        Throw New ArgumentException($"Missing Company Code for school {glDepositSummaryInfo.SchoolCode} ")
                    End If

                    schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", glDepositSummaryInfo.SchoolCode.ToLower(), _iniDictionary).Trim()
                    If schoolCode.Trim().Length = 0 Then
                        schoolCode = glDepositSummaryInfo.SchoolCode
                    End If

                    ' Same account-building rule as the ledger; the converted account goes in the
                    ' last column.
                    accountNumber = $"{companyNumber}-{glDepositSummaryInfo.GlAccountNumber}-{schoolCode}"


                    If xRefAcct.ContainsKey(accountNumber.ToLower()) Then
                        ' Convert account number.
                        accountNumber = xRefAcct(accountNumber.ToLower())
                    End If

                    ' The key joins the description and company code with "|" and is looked up
                    ' lowercased, so "Main Bank|AB" is found as "main bank|ab".
                    checkBookDescription = $"{glDepositSummaryInfo.Description}|{companyCode}"

                    If xRefCheckBook.ContainsKey(checkBookDescription.ToLower()) Then
                        ' Convert account name
                        checkBookDescription = xRefCheckBook(checkBookDescription.ToLower())
                    Else
                        ' Throwing stops the run partway; earlier appended lines are never saved,
                        ' because the file save in ProcessExtract isn't reached.
                        Throw New ArgumentException($"Missing [CheckBookCrossRef] for {checkBookDescription} in CorporateV10.Txt.  Please correct and try again.")
                    End If

                    ' Columns are the company code, report number, a fixed transaction label, and
                    ' an increase or decrease label by the amount's sign, with zero counting as an
                    ' increase. Then the mapped check book, the comment, the post date as
                    ' yyyyMMdd, the amount in default number format, the school code and deposit
                    ' number joined by "-", and the account.
                    _outputDataSB.AppendFormat("{0}{11}{1}{11}{2}{11}{3}{11}{4}{11}{5}{11}{6}{11}{7}{11}{8}{11}{9}{10}",
                                                   companyCode,
                                                   reportNumber,
                                                   "Enter Transaction",
                                                   IIf(glDepositSummaryInfo.Amount >= 0, "Increase Adjustment", "Decrease Adjustment"),
                                                   checkBookDescription,
                                                   glDepositSummaryInfo.Comment,
                                                   glDepositSummaryInfo.PostDate.Year.ToString("0000") + glDepositSummaryInfo.PostDate.Month.ToString("00") + glDepositSummaryInfo.PostDate.Day.ToString("00"),
                                                   glDepositSummaryInfo.Amount,
                                                   $"{schoolCode}-{glDepositSummaryInfo.SchoolDepositNumber}",
                                                   accountNumber,
                                                   Environment.NewLine,
                                                   vbTab)

                    ' Each row gets its own number, so three rows are numbered 1, 2 and 3.
                    reportNumber += 1
                Next


            Catch ex As Exception

                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Fills the named sheet of an existing workbook with operations data and saves it,
        ''' updating the parent form's progress bar and disabling its controls during the run. On
        ''' the read-only and loading failures, Excel objects are released through the shared
        ''' cleanup call.
        ''' </summary>
        Private Sub ProcessOperations()
            Dim excelApp As Excel.Application = Nothing
            Dim workBook As Excel.Workbook = Nothing
            Dim workSheet As Excel.Worksheet = Nothing

            Try
                ' The existence check has its own Try, so a missing file only shows a message and
                ' returns, before any control is disabled.
                If Not File.Exists(_extractFilePath) Then
                    Throw New ArgumentException($"Excel Workbook {_extractFilePath} does not exist.")
                End If

            Catch ex As Exception
                MessageBox.Show($"{ex.Message}", "Excel Workbook Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try

            ' The exit, start, period and region controls are disabled before Excel opens, so the
            ' inputs can't change while the sheet is being filled.
            _parentForm.PB_Ops.Visible = True
            _parentForm.PB_Ops.Value = 0
            _parentForm.BtnExit.Enabled = False
            _parentForm.BtnStart.Enabled = False
            _parentForm.Cbx_PeriodEndingDate.Enabled = False
            _parentForm.Cbx_Regions.Enabled = False

            ' If opening fails, nothing else happens here and OpsCompleted stays False.
            If EtlSharedOpsClass.OpenExcelWorkSheet(excelApp, workBook, workSheet, _extractFilePath, _workSheetName) Then
                _parentForm.PB_Ops.Value = 5

                ' A read-only workbook can't be saved back to its path, so the run stops before
                ' any data is gathered.
                If workBook.ReadOnly Then
                    _parentForm.Cursor = Cursors.Default

                    MessageBox.Show($"Unable to continue since this Excel Workbook is currently in a Read Only state.{Environment.NewLine}This indicates the file is currently in use or has had the Read Only File Attribute set.{Environment.NewLine}",
                                        "Read Only Excel Workbook", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    'Cleanup Microsoft Excel
                    EtlSharedClass.CleanupExcelComObjectAfterError(excelApp, workBook, workSheet)
                    Return
                End If

                Try
                    Dim operationsDictionary = New Dictionary(Of String, Dictionary(Of String, String))()
                    _parentForm.LblProgress.Text = "Validating "
                    ' DoEvents lets the label repaint before the long data gathering, which runs
                    ' on the UI thread.
                    Application.DoEvents()
                    GetOperationData(operationsDictionary)

                    ' Errors from gathering or loading both land in the Catch below, which shows
                    ' the message and releases Excel.
                    EtlSharedOpsClass.LoadExcelSheet(workSheet, operationsDictionary, _regionId, _parentForm)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error Loading Operations Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    'Cleanup Microsoft Excel
                    EtlSharedClass.CleanupExcelComObjectAfterError(excelApp, workBook, workSheet)
                    Exit Sub
                End Try

                ' Saving runs only after a successful load, and the flag below is set only if this
                ' call returns without throwing.
                EtlSharedOpsClass.SaveExcelWorkSheet(excelApp, workBook, workSheet, _extractFilePath)

                _opsCompleted = True

            End If

        End Sub

        ''' <summary>
        ''' Resets the shared operations dictionaries, then fills opsDictionary with school and
        ''' region rows and then with generic operations data for the period and user. Any failure
        ''' is rethrown as a plain Exception carrying the original message, which ProcessOperations
        ''' shows to the user.
        ''' </summary>
        Private Sub GetOperationData(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
            Try
                _parentForm.LblProgress.Text = "Validating"
                Application.DoEvents()

                ' Runs before both loads, so they start from freshly initialized shared
                ' dictionaries.
                EtlSharedOpsClass.InitializeOperationsSharedDictionaries()
                EtlSharedOpsClass.LoadSchoolsAndRegionsRows(opsDictionary, _startDate, _endDate)

                ' Get the operation data for the appropriate options.
                EtlSharedOpsClass.LoadOperationGenericData(opsDictionary, _iniDictionary, _regionId, _startDate, _endDate, EtlSharedClass.UserId, _parentForm)

            Catch ex As Exception
                ' The new exception keeps only the original message. The original type and stack
                ' trace are not attached as an inner exception.
                Throw New Exception($"Error gathering Generic Operations Data.{Environment.NewLine}Error message: {ex.Message}")
            End Try
        End Sub

    End Class

End Namespace
