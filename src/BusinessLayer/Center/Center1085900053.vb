' Builds one of three extracts for a region and date range, chosen by the UsageContent passed in:
' a comma-separated payroll file, a tab-separated general ledger file, or operations data written
' into an existing Excel worksheet. ProcessExtract is the single entry point. It allocates the
' shared output buffer and then dispatches to ProcessPayroll, ProcessGeneralLedger or
' ProcessOperations. Settings come from _iniDictionary, which maps bracketed section names such as
' "[PayCodeST]" to key/value pairs. Payroll validation collects every problem into
' _payrollErrorDict before deciding whether to write data or an error report. Operations runs need
' the constructor that takes the parent form, because they drive its progress bar and controls.
Imports System.ComponentModel
Imports System.Text
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center
''' <summary>
''' An instance holds one run's settings. Per-run working state, meaning the output buffer and the
''' payroll error dictionary, is recreated by ProcessExtract rather than by the constructors.
''' </summary>
Friend NotInheritable Class Center1085900053
    ''' <summary>
    ''' Set only by the workbook constructor. It stays empty when the folder and file constructor is
    ''' used.
    ''' </summary>
    Private ReadOnly _workSheetName As String = ""
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' For payroll and general ledger this is the file written, including the payroll error report.
    ''' For operations it is the workbook that is opened and saved in place.
    ''' </summary>
    Private ReadOnly _extractFilePath As String = ""
    Private ReadOnly _targetUsage As UsageContent
    ''' <summary>
    ''' Assigned only by the workbook constructor. ProcessOperations and GetOperationData
    ''' dereference it, so an operations run needs that constructor.
    ''' </summary>
    Private ReadOnly _parentForm As FrmGenericEtlOperations

    Private ReadOnly _startDate As DateTime = #1/1/1900#
    ''' <summary>
    ''' The end date stamps every payroll line and every general ledger line. The day after it
    ''' becomes the new ledger posting limit.
    ''' </summary>
    Private _endDate As DateTime = #1/1/1900#
    Private ReadOnly _regionId As int32
    ''' <summary>
    ''' Allocated in ProcessExtract, then appended to by BuildPayrollOutputFile and
    ''' ProcessGeneralLedger. Those builders therefore depend on ProcessExtract having run first.
    ''' </summary>
    Private _outputDataSB As StringBuilder

    'Ops
    Private _iniDictionary As Dictionary(Of string, Dictionary(Of string, string)) = _
            New Dictionary(Of string, Dictionary(Of string, string))
    ''' <summary>
    ''' Stays False unless ProcessOperations reaches the save of the worksheet.
    ''' </summary>
    Private _opsCompleted As Boolean


    'Payroll
    Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
    Private _schoolsDict As Dictionary(Of int32, School)


    ''' <summary>
    ''' True only after an operations run saved its worksheet. Payroll and general ledger runs never
    ''' set it.
    ''' </summary>
    Public ReadOnly Property OpsCompleted() As Boolean
        Get
            Return _opsCompleted
        End Get
    End Property

    '3rd  ETl_Runner Screen
    Public Sub New()
        'Does nothing - Needed for C# class support
    End Sub


    ''' <summary>
    ''' Used for payroll and general ledger extracts. Both parts are trimmed and joined with a
    ''' backslash, so folder "C:\out " and file " pay.csv" give "C:\out\pay.csv". The school lookup
    ''' is loaded here, once per instance.
    ''' </summary>
    Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent,
                   ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                   Optional ByVal startDate As DateTime = #1/1/1900#,
                   Optional ByVal endDate As DateTime = #1/1/1900#,
                   Optional ByVal regionid As Int32 = 0)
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
            ' Keyed by school id and indexed directly later, so any time card whose school id is
            ' absent raises KeyNotFoundException.
            _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()

        Catch ex As Exception
            Throw
        End Try
    End Sub

    '1st Etl_Runner screen EtlOps
    Public Sub New(ByVal workBookPath As String, ByVal workSheetName As String, ByVal targetUsage As UsageContent,
                   ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef parentForm As FrmGenericEtlOperations,
                   Optional ByVal startDate As DateTime = #1/1/1900#,
                   Optional ByVal endDate As DateTime = #1/1/1900#,
                   Optional ByVal regionid As Int32 = 0)
        ' Both names are checked before any field is assigned. Null or empty values are rejected,
        ' but whitespace-only values pass.
        If String.IsNullOrEmpty(workBookPath) Then
            Throw (New ArgumentException("Work Book Name is required"))
        End If
        If String.IsNullOrEmpty(workSheetName) Then
            Throw (New ArgumentException("Work Sheet Name is required"))
        End If

        Try
            ' The workbook path is stored untrimmed and is used both to open and to save the
            ' workbook.
            _extractFilePath = workBookPath
            _workSheetName = workSheetName
            _targetUsage = targetUsage
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary

            _parentForm = parentForm
            _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()

        Catch ex As Exception
            Throw
        End Try
    End Sub


#Region " Export"
    ''' <summary>
    ''' Processes the extract.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub ProcessExtract()
        Try
            ' A new buffer on every call keeps a second ProcessExtract on the same instance from
            ' carrying over earlier output.
            _outputDataSB = New StringBuilder(1000000)

            ' A UsageContent other than these three values falls through and does nothing.
            If _targetUsage = UsageContent.Payroll Then
                ' Created fresh for each payroll run, so errors from an earlier run are not
                ' reported again.
                _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()

                ProcessPayroll()
            ElseIf _targetUsage = UsageContent.General_Ledger Then
                ' False comes only from missing region or school mappings. In that case nothing is
                ' saved and the posting limit is left unchanged.
                If ProcessGeneralLedger() = False Then
                    Return
                End If
                If FileHelper.SaveDataToFile(_outputDataSB.ToString(), _extractFilePath) Then
                    MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath),
                                  "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' The posting limit moves to the day after the end date; for example, an end date
                ' of 3/31 stores 4/1. This call follows the save attempt.
                EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
            ElseIf _targetUsage = UsageContent.Operations Then
                ProcessOperations()
            End If

        Catch ex As Exception
            Throw 'Propagation the exception to front end
        End Try
    End Sub

    ''' <summary>
    ''' Processes the payroll.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub ProcessPayroll()
        Try
            ' Loads one summary row per person, school and pay code in the region and date range.
            ' Each row carries separate ST and OT hours.
            Dim timeCardSummary As BindingList(Of tcsummaryhoursbypaycodeitem) = _
                  TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode _
                  (_regionId, _startDate, _endDate)

            ' Skip flags are removed before the empty check. A range in which every card is
            ' skipped therefore reports that there are no time cards.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range",
                                "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' The section name is built from the region code; for example, a code of 3 reads from
            ' "[PayrollRegion3]". A blank value aborts the run before any validation.
            Dim empKey As String = INI_SharedFileHander.RetrieveBaseValue _
                ($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)

            If empKey.Trim().Length = 0 Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}" &
                                "Please add the required key.", "Payroll Run Aborted",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Dim personIdToSsnKeySkipSchoolDict As Dictionary(Of Int32, SSN_Key)
            Dim paycodesDict As Dictionary(Of Int32, PayCode) = Paycodes.LoadPayCodeDictionary()
            ' Each validator below only raises this flag and lets processing continue, so a single
            ' run gathers every error for the report.
            Dim hasProcessErrors As Boolean

            ' The key name is compared without regard to case. "ZalnevelSSN" takes the SSN branch,
            ' "ZalnevelIDNum" keys by person id, and any other value is passed on as the name to
            ' load by.
            If (String.Compare(empKey.Trim(), "ZalnevelSSN", True)) <> 0 Then
                ' "ZalnevelIDNum" builds the key map from person ids. Any other name is passed to
                ' the loader as the key to read.
                If String.Compare(empKey.Trim(), "ZalnevelIDNum", True) = 0 Then
                    personIdToSsnKeySkipSchoolDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict _
                        (timeCardSummary)
                Else
                    personIdToSsnKeySkipSchoolDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict _
                        (empKey, timeCardSummary)
                End If

                ' Validation of the chosen keys appends to _payrollErrorDict. It does not stop the
                ' run.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors _
                    (empKey, personIdToSsnKeySkipSchoolDict, _schoolsDict, _payrollErrorDict, 1000) _
                    Then hasProcessErrors = True

                ' The verify file is optional. A blank path skips every verify-file check,
                ' including the SSN check done inside that block.
                Dim verifyPath = INI_SharedFileHander.RetrieveBaseValue _
                (($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]"), "verifyfilepath", _iniDictionary).Trim()
                If verifyPath.Trim().Length > 0 Then
                    ' A configured verify file that does not exist aborts the run at once, and no
                    ' error report is written.
                    If Not File.Exists(verifyPath) Then
                        MessageBox.Show($"The unable to find verify file {verifyPath}.{Environment.NewLine}" &
                                        "Please insure you have the correct file path for your verify file " &
                                        "in the CorporateV10.txt File.",
                                        "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    Else
                        ' this validation should be put in the below 
                        ' block so it does not break existing clients
                        ' btr screen updated possibly avoiding changes
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors _
                            (personIdToSsnKeySkipSchoolDict, _schoolsDict, _payrollErrorDict) _
                            Then hasProcessErrors = True

                        ' Filled from the verify file, mapping the SSN in the first column to the
                        ' key in the second. ValidateUdfFileData then compares that map with the
                        ' keys loaded from the time cards.
                        Dim importSsnDict = New Dictionary(Of String, String)
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary _
                            (importSsnDict, verifyPath, _payrollErrorDict, empKey) _
                            Then hasProcessErrors = True

                        If EtlSharedPayrollClass.ValidateUdfFileData(empKey, timeCardSummary, importSsnDict,
                            personIdToSsnKeySkipSchoolDict, _schoolsDict, _payrollErrorDict, "-") _
                            Then hasProcessErrors = True

                    End If
                End If
            Else
                'Must be SSN
                personIdToSsnKeySkipSchoolDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(empKey, timeCardSummary)
                ' In the SSN branch only the SSN checks run. No verify file is read.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors _
                    (personIdToSsnKeySkipSchoolDict, _schoolsDict, _payrollErrorDict) _
                    Then hasProcessErrors = True

            End If


            Dim psdOtTxt As String
            Dim psdStTxt As String
            Dim paycodeNameTxt As String
            ' verfiy all paycodes in time card are in CorpV10.txt
            For Each item As tcsummaryhoursbypaycodeitem In timeCardSummary
                ' Indexed directly by pay code id, so a pay code missing from the pay code table
                ' raises KeyNotFoundException rather than recording an error.
                paycodeNameTxt = paycodesDict(item.Paycode).PayCodeName.Trim()
                psdStTxt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeNameTxt.ToLower(), _iniDictionary).Trim
                psdOtTxt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeNameTxt.ToLower(), _iniDictionary).Trim
                ' A mapping is required only for hours that are present. For example, a row with 8
                ' ST hours and 0 OT hours needs a [PayCodeST] entry but no [PayCodeOT] entry.
                If item.STHours <> 0 And psdStTxt.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError _
                        (PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, item.PersonName,
                        $"Pay Code ST {paycodeNameTxt} is not in the CorporateV10.txt", _payrollErrorDict)
                    hasProcessErrors = True
                End If
                If item.OTHours <> 0 And psdOtTxt.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError _
                        (PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, item.PersonName,
                        $"Pay Code OT {paycodeNameTxt} is not in the CorporateV10.txt", _payrollErrorDict)
                    hasProcessErrors = True
                End If
            Next


            ' Any error makes the extract path receive the error report instead of payroll data,
            ' so that file holds one or the other.
            If hasProcessErrors Then
                Dim msg As String = ($"Errors have been discovered which prevent further processing " &
                                     $"of the Payroll Extract File.{Environment.NewLine}" &
                                     $"All error have been written to {_extractFilePath} for your review")
                EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, msg)
                Return
            End If

            ' Build comma separated data
            BuildPayrollOutputFile(timeCardSummary, paycodesDict, personIdToSsnKeySkipSchoolDict)

            'Save output file
            If FileHelper.SaveDataToFile(_outputDataSB.ToString(), _extractFilePath) Then
                MessageBox.Show($"Results successfully saved to {_extractFilePath}",
                                "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads the verify file, one SSN and key pair per line, into importSsnKeyDictionary. It
    ''' returns True when any SSN or key repeats. For a repeated SSN the first mapping is kept and
    ''' each repeat is recorded as an Issue_Verify_File error.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary _
        (ByRef importSsnKeyDictionary As Dictionary(Of string, string),
         filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
         employeeKey As String) As Boolean
        ' build list of employee SSN to employee Key in the import DataFile
        Dim hasErrors As Boolean = false

        ' Collapses each run of whitespace to a single space, so tab- or space-aligned columns
        ' split cleanly. For example, "A1 \t  K9" becomes "A1 K9".
        Dim rgx As New System.Text.RegularExpressions.Regex("\s+")
        Dim keyList As New List(Of String)
        Dim fields() As String
        Dim ssn As String
        Dim empKey As String

        Using sr As New StreamReader(filePath)
            Try
                While sr.Peek <> -1
                    ' The line is trimmed after the collapse, so leading spaces do not create an
                    ' empty first field. Fields beyond the second are ignored, and lines with
                    ' fewer than two fields are skipped.
                    fields = Split(rgx.Replace(sr.ReadLine(), " ").Trim, " ")
                    If fields.Length > 1 Then
                        ssn = fields(0)
                        empKey = fields(1)
                        ' Both duplicate checks use default string equality, so they are
                        ' case-sensitive. "k9" and "K9" count as different keys.
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            hasErrors = True
                            EtlSharedPayrollClass.RecordPayrollError _
                                (PayrollError.Issue_Verify_File, ssn, empKey, $"The SSN {ssn} is duplicated in CorporateV10.txt file.",
                                 errorDict)
                        Else
                            importSsnKeyDictionary.Add(ssn, empKey)
                        End If
                        ' Keys are trimmed before comparison here but stored untrimmed in the
                        ' dictionary. The whitespace collapse above normally leaves no spaces to
                        ' trim.
                        If keyList.Contains(empKey.Trim()) Then
                            hasErrors = True
                            EtlSharedPayrollClass.RecordPayrollError _
                                (PayrollError.Issue_Verify_File, ssn, empKey, $"{employeeKey} {empKey} is duplicated in CorporateV10.txt file.",
                                 errorDict)
                        Else
                            keyList.Add(empKey.Trim())
                        End If

                        Continue While
                    End If
                End While

            Catch
                Throw

            Finally
                sr.Close()
            End Try

            Return hasErrors
        End Using
    End Function

    ''' <summary>
    ''' Builds the payroll file to export.
    ''' </summary>
    ''' <param name="timeCardSummary">The time card summary.</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of tcsummaryhoursbypaycodeitem),
                                       ByRef paycodesDict As Dictionary(Of Int32, PayCode),
                                       ByRef personSsnUdfDict As Dictionary(Of Int32, ssn_key))
        ' An empty summary leaves the output buffer untouched.
        If timeCardSummary.Count = 0 Then Return

        Dim myOutputData As New List(Of String)
        Dim groupedTimeCardsItem As New Dictionary(Of String, PayComPayrollItem)
        Dim paycodeNameText As String
        Dim psdStText As String
        Dim psdOtText As String
        Dim school As String
        ' The [EmployeeSkip] section is optional. When it is absent, no employee is skipped at
        ' this stage.
        Dim empItemConfigDictionary As Dictionary(Of string, string) = _
            If(_iniDictionary.ContainsKey("[EmployeeSkip]"), _iniDictionary("[EmployeeSkip]"), Nothing)

        For Each row As tcsummaryhoursbypaycodeitem In timeCardSummary

            'skip any persons who are in the INI with skip flags
            If empItemConfigDictionary IsNot Nothing Then
                ' The skip list is keyed by the employee key from personSsnUdfDict, not by person
                ' id. A row whose person is missing from that map raises KeyNotFoundException.
                If empItemConfigDictionary.ContainsKey(personSsnUdfDict(row.PersonID).Key) Then
                    ' Only the value "True", compared without regard to case and after trimming,
                    ' skips the row. Any other value keeps it.
                    If string.Compare(empItemConfigDictionary(personSsnUdfDict(row.PersonID).Key).Trim(), "True", True) = 0 Then
                        Continue For
                    End If
                End If
            End If

            paycodeNameText = paycodesDict(row.Paycode).PayCodeName.Trim()
            psdStText = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeNameText.ToLower(), _iniDictionary).Trim
            psdOtText = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeNameText.ToLower(), _iniDictionary).Trim
            ' The school code is lowercased and mapped through [PayrollSchoolCode]. A missing
            ' mapping throws ArgumentException, which propagates out of ProcessExtract and leaves
            ' nothing saved.
            If row.PrimarySchoolID = row.SchoolID Then
                school = INI_SharedFileHander.RetrieveBaseValue("[PayrollSchoolCode]",
                                                                _schoolsDict(row.PrimarySchoolID).Code().ToLower, _iniDictionary).Trim
                If school = "" Then Throw (New ArgumentException("School Code " & _schoolsDict(row.PrimarySchoolID).Code().ToLower _
                                & " is not in the [PayrollSchoolCode] section of the Corporate Organizer Configuration File."))
            Else
                school = INI_SharedFileHander.RetrieveBaseValue("[PayrollSchoolCode]",
                                                                _schoolsDict(row.SchoolID).Code().ToLower, _iniDictionary).Trim
                If school = "" Then Throw (New ArgumentException("School Code " & _schoolsDict(row.SchoolID).Code().ToLower _
                                & " is not in the [PayrollSchoolCode] section of the Corporate Organizer Configuration File."))
            End If

            ' ST and OT hours become separate entries under their own mapped pay codes. Zero hours
            ' add nothing.
            If row.STHours <> 0 Then
                AddToPayrollDictionary(groupedTimeCardsItem, personSsnUdfDict(row.PersonID).Key, school, psdStText, row.STHours)
            End If
            If row.OTHours <> 0 Then
                AddToPayrollDictionary(groupedTimeCardsItem, personSsnUdfDict(row.PersonID).Key, school, psdOtText, row.OTHours)
            End If
        Next

        ' Each grouped entry becomes one line. All lines carry the same end date, so only
        ' employee, school, pay code and hours differ between them.
        For Each itm As KeyValuePair(Of String, PayComPayrollItem) In groupedTimeCardsItem
            Dim item As PayComPayrollItem = itm.Value
            ' Each line has eleven comma-separated fields, the last empty, and carries its own
            ' newline: employee, school, date, two blanks, pay code, three blanks, hours. For
            ' example, "E1,S2,MM/dd/yyyy,,,REG,,,,7.5,".
            myOutputData.Add(String.Format("{0},{1},{2},,,{3},,,,{4},{5}",
                                           item.EmployeeId, item.School, item.PayrollDate, item.Paycode,
                                           item.Hours, Environment.NewLine))
        Next
        ' Sorting whole strings orders lines by employee id text first, then school, then pay
        ' code. The dictionary's insertion order is not kept.
        myOutputData.Sort()

        For Each line As String In myOutputData
            ' Each line already ends with its newline, so lines are appended as they are.
            _outputDataSB.AppendFormat("{0}", line)
        Next
    End Sub

    ''' <summary>
    ''' Adds the payroll item to the payroll dictionary with recording total hours.
    ''' </summary>
    ''' <param name="payrollDict">The payroll dictionary.</param>
    ''' <param name="employeeId">The employee unique identifier.</param>
    ''' <param name="school">The school.</param>
    ''' <param name="paycode">The paycode.</param>
    ''' <param name="hours">The hours.</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub AddToPayrollDictionary(ByRef payrollDict As Dictionary(Of String, PayComPayrollItem),
                                       ByVal employeeId As String, ByVal school As String, ByVal paycode As String,
                                       ByVal hours As Decimal)
        ' Entries are grouped by employee, school and mapped pay code; for example, "E1|S2|REG".
        ' Two rows giving 4 and 3.5 hours for that key become a single 7.5-hour line. If ST and OT
        ' map to the same pay code text, their hours merge as well.
        Dim key As String = String.Format("{0}|{1}|{2}", employeeId, school, paycode)

        If payrollDict.ContainsKey(key) Then
            payrollDict(key).Hours += hours
        Else
            Dim item As New PayComPayrollItem()
            item.EmployeeId = employeeId
            item.School = school
            ' Every item is dated with the end date. The invariant culture keeps "/" as the
            ' date separator.
            item.PayrollDate = _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            item.Paycode = paycode
            item.Hours = hours
            payrollDict.Add(key, item)
        End If
    End Sub

    ''' <summary>
    ''' Replaces each item's region and school codes in place, writing the values mapped through
    ''' [RegionCode] and [SchoolCode] into its _regionCode and _schoolCode fields. Unmapped original
    ''' codes are collected once each. It returns False, after showing one combined message, when
    ''' any code lacks a mapping.
    ''' </summary>
    Private Function ValidateSchoolRegionCode(ByRef gLData As List(Of gljournalsummaryinfo)) As Boolean
        ' 1. look up region crossreference for gl grouping

        Dim tempRegionCode As String

        Dim tempSchoolCode As String
        Dim badRegionList As New List(Of String)
        Dim badSchoolList As New List(Of String)
        Dim errMsg As String = ""

        For Each glItem As gljournalsummaryinfo In gLData
            tempRegionCode =
                INI_SharedFileHander.RetrieveBaseValue("[RegionCode]", glItem.RegionCode.ToLower(), _iniDictionary).Trim()

            If tempRegionCode.Trim().Length = 0 Then
                If Not badRegionList.Contains(glItem._regionCode) Then
                    badRegionList.Add(glItem._regionCode)
                End If
            Else
                ' The mapped value is written back to the item, so key building in
                ' ProcessGeneralLedger sees it after this method has run.
                glItem._regionCode = tempRegionCode
            End If

            tempSchoolCode =
                 INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", glItem.SchoolCode.ToLower(), _iniDictionary).Trim()
            If tempSchoolCode.Trim().Length = 0 Then
                If Not badSchoolList.Contains(glItem._schoolCode) Then
                    badSchoolList.Add(glItem._schoolCode)
                End If
            Else
                glItem._schoolCode = tempSchoolCode
            End If
        Next
        ' report any missing region and/or schools in the ini file
        For Each badRegiom As String In badRegionList
            errMsg &= $"Missing [RegionCode] for {badRegiom} in CorporateV10.txt{Environment.NewLine}"
        Next
        For Each badSchool As String In badSchoolList
            errMsg &= $"Missing [SchoolCode] for {badSchool} in CorporateV10.txt{Environment.NewLine}"
        Next

        ' Every missing-code line is longer than 10 characters, so this is true only when no code
        ' was reported.
        If errMsg.Length <= 10 Then
            Return True
        End If

        MessageBox.Show(errMsg, "Missing Information", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return False
    End Function

    ''' <summary>
    ''' Runs a control break over the rows, which must arrive with each account, region and school
    ''' combination consecutive. Otherwise that combination is written once per run of rows. It
    ''' returns True with nothing appended when there are no rows.
    ''' </summary>
    Private Function ProcessGeneralLedger() As Boolean   ' Return true for Success, False For failure with parent screen as parameter
        Try
            Dim glData As List(Of gljournalsummaryinfo) = _
                GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
            Dim currentAccountNumberKey As String

            ' Dictionary of account transactions
            Dim accountingTransactionDict As Dictionary(Of String, String)
            ' [GLAcctCrossRef] is optional. An empty replacement dictionary means every combined
            ' key is written as it stands.
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                accountingTransactionDict = _iniDictionary("[GLAcctCrossRef]")
            Else
                accountingTransactionDict = New Dictionary(Of String, String)
            End If
            '------------------------------------------------------------

            Dim currentCreditAmount As Decimal = 0
            Dim currentDebitAmount As Decimal = 0
            Dim previousAccountNumberKey As String = String.Empty
            Dim dataFound As Boolean = False

            If Not ValidateSchoolRegionCode(glData) Then Return False ' go back to screen

            For Each item In glData
                ' The parts are joined with no separator; for example, "4000", "R1" and "S2" give
                ' "4000R1S2". This is also the lowercased lookup key in [GLAcctCrossRef].
                currentAccountNumberKey = String.Format("{0}{1}{2}", item.GlAccountNumber, item.RegionCode, item.SchoolCode)

                ' The empty check skips the flush on the first row, since there is nothing to
                ' write before it. Keys are compared without regard to case.
                If Not String.IsNullOrEmpty(previousAccountNumberKey) AndAlso _
                   String.Compare(currentAccountNumberKey, previousAccountNumberKey, True) <> 0 Then
                    'New line is encounter - write the previous line
                    If accountingTransactionDict.ContainsKey(previousAccountNumberKey.ToLower()) Then
                        ' The cross-reference value replaces only the account text that is
                        ' written. The totals are unchanged.
                        previousAccountNumberKey = accountingTransactionDict(previousAccountNumberKey.ToLower())
                    End If

                    ' A negative total moves to the opposite column as a positive amount. For
                    ' example, debit 0 and credit -25 become debit 25 and credit 0.
                    If currentCreditAmount < 0 Then
                        currentDebitAmount += Math.Abs(currentCreditAmount)
                        currentCreditAmount = 0
                    ElseIf currentDebitAmount < 0 Then
                        currentCreditAmount += Math.Abs(currentDebitAmount)
                        currentDebitAmount = 0
                    End If

                    ' Combinations netting to zero in both columns produce no line.
                    If currentCreditAmount <> 0 OrElse currentDebitAmount <> 0 Then
                        ' The line is short date, account, debit and credit, separated by tabs.
                        ' Amounts use "#0.00", so 7.5 becomes "7.50". The short date follows the
                        ' current culture.
                        _outputDataSB.AppendFormat("{0}{4}{1}{4}{2}{4}{3}{5}", _
                            FormatDateTime(_endDate, DateFormat.ShortDate), previousAccountNumberKey, currentDebitAmount.ToString("#0.00"), _
                            currentCreditAmount.ToString("#0.00"), ControlChars.Tab, Environment.NewLine)
                    End If
                    currentDebitAmount = 0
                    currentCreditAmount = 0
                End If
                ' Updated after the flush, so the comparison above always sees the key of the
                ' group being accumulated.
                previousAccountNumberKey = currentAccountNumberKey

                ' Each amount is added to the debit or credit total by account type. Any type
                ' other than Debit counts as credit.
                If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                    currentDebitAmount += item.Amount
                Else
                    currentCreditAmount += item.Amount
                End If

                dataFound = True
            Next

            ' The last group is never flushed inside the loop. dataFound ensures it is written
            ' only when at least one row was read.
            If dataFound Then
                If accountingTransactionDict.ContainsKey(previousAccountNumberKey.ToLower()) Then
                    'Write last record
                    previousAccountNumberKey = accountingTransactionDict(previousAccountNumberKey.ToLower())
                End If

                If currentCreditAmount < 0 Then
                    currentDebitAmount += Math.Abs(currentCreditAmount)
                    currentCreditAmount = 0
                ElseIf currentDebitAmount < 0 Then
                    currentCreditAmount += Math.Abs(currentDebitAmount)
                    currentDebitAmount = 0
                End If

                If currentCreditAmount <> 0 OrElse currentDebitAmount <> 0 Then
                    _outputDataSB.AppendFormat("{0}{4}{1}{4}{2}{4}{3}{5}", _
                        FormatDateTime(_endDate, DateFormat.ShortDate), previousAccountNumberKey, currentDebitAmount.ToString("#0.00"), _
                        currentCreditAmount.ToString("#0.00"), ControlChars.Tab, Environment.NewLine)
                End If
            End If

        Catch ex As Exception
            Throw
        End Try

        Return True
    End Function

#End Region


#Region " Operations Calendar Export "

    ''' <summary>
    ''' Confirms that the workbook exists, disables the form's controls, and opens the named sheet
    ''' through the shared helper. It then gathers data, writes it into the sheet and saves. Every
    ''' early exit after opening first releases the Excel objects through the cleanup helper.
    ''' </summary>
    Private Sub ProcessOperations()
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim objBook As workbook = Nothing
        Dim objSheet As worksheet = Nothing

        ' confirm the file exists
        Try
            ' The exception is caught immediately to show its text. A missing workbook returns
            ' before any form control is changed.
            If Not File.Exists(_extractFilePath) Then
                Throw (New ArgumentException(String.Format("Excel Workbook {0} does not exist.", _extractFilePath)))
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("{0}", ex.Message), "Excel Workbook Not Found",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        _parentForm.PB_Ops.Visible = True
        _parentForm.PB_Ops.Value = 0
        _parentForm.BtnExit.Enabled = False
        _parentForm.BtnStart.Enabled = False
        _parentForm.Cbx_PeriodEndingDate.Enabled = False
        _parentForm.Cbx_Regions.Enabled = False

        ' When the open fails, nothing further runs and _opsCompleted stays False.
        If EtlSharedOpsClass.OpenExcelWorkSheet(objApp, objBook, objSheet, _extractFilePath, _workSheetName) Then
            _parentForm.PB_Ops.Value = 5
            ' A read-only workbook could not be saved back to the same path, so the run stops
            ' before any data is gathered.
            If objBook.ReadOnly Then
                _parentForm.Cursor = Cursors.Default
                MessageBox.Show(String.Format("Unable to continue since this Excel Workbook is currently in a Read Only state.{0}" &
                    "This indicates the file is currently in use or has had the Read Only File Attribute set.{0}",
                    Environment.NewLine), "Read Only Excel Workbook", MessageBoxButtons.OK, MessageBoxIcon.Error)

                EtlSharedClass.CleanupExcelComObjectAfterError(objApp, objBook, objSheet)
                Return
            End If

            Try
                Dim operationsDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

                _parentForm.LblProgress.Text = "Validating "
                ' DoEvents lets the label repaint, since this work runs on the UI thread.
                System.Windows.Forms.Application.DoEvents()
                GetOperationData(operationsDictionary)

                ' Errors from gathering or loading are shown together under one caption. The Excel
                ' objects are released and _opsCompleted stays False.
                EtlSharedOpsClass.LoadExcelSheet(objSheet, operationsDictionary, _regionId, _parentForm)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error Loading Operations Data",
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                EtlSharedClass.CleanupExcelComObjectAfterError(objApp, objBook, objSheet)
                Return
            End Try

            ' _opsCompleted is set only after the save call returns without throwing.
            EtlSharedOpsClass.SaveExcelWorkSheet(objApp, objBook, objSheet, _extractFilePath)
            _opsCompleted = True

        End If 'OpenExcelWorkSheet
    End Sub


    ''' <summary>
    ''' Fills opsDictionary in a fixed order: the shared dictionaries are reset first, then school
    ''' and region rows are loaded, then generic data is added to the same dictionary.
    ''' </summary>
    Private Sub GetOperationData(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
        Try
            _parentForm.LblProgress.Text = "Validating"
            System.Windows.Forms.Application.DoEvents()

            EtlSharedOpsClass.InitializeOperationsSharedDictionaries()

            ' Get school information
            EtlSharedOpsClass.LoadSchoolsAndRegionsRows(opsDictionary, _startDate, _endDate)

            'Get general information like Stipend, Time Off, Total days worked, Cleaning Work hours, etc.
            EtlSharedOpsClass.LoadOperationGenericData(opsDictionary, _iniDictionary, _regionId, _startDate, _endDate, EtlSharedClass.UserId, _parentForm)

        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose text includes the original
            ' message. ProcessOperations displays that text.
            Throw New Exception(String.Format("Error gathering Generic Operations Data.{0}Error message: {1}",
                                              Environment.NewLine, ex.Message))
        End Try
    End Sub

#End Region

End Class
End Namespace
