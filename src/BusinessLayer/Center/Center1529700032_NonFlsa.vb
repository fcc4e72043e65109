' Turns time card, ledger and school data into import files or a filled worksheet, with
' ProcessExtract choosing the work by the usage given to a constructor. Payroll builds five
' comma-separated hour files plus an optional cross-region list; general ledger builds a deposit
' file and then a journal file; operations writes gathered data into a named worksheet. The first
' constructor serves payroll and ledger runs from a folder and file name, and the second serves
' operations runs and also takes the calling form for progress and button state. All runs read the
' shared settings dictionary, whose outer keys are bracketed section names and whose inner
' settings are looked up by lowercase names. The ledger path depends on order:
' LoadOptionalDataForGl sets the journal, fiscal and receivables values, then
' ProcessDepositReports fills the reversed-deposit list that ProcessGeneralLedger turns into
' balancing line pairs.
Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.BusinessLayer.PayChex
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports Microsoft.Office.Interop

Namespace BusinessLayer.Center
    ''' <summary>
    ''' Holds one run's inputs and output buffers. The builders and lists are created inside
    ''' ProcessExtract and the payroll routine, so an instance is set up by a constructor and then
    ''' driven only through ProcessExtract.
    ''' </summary>
    Friend NotInheritable Class Center1529700032_NonFlsa

#Region "Form Level Fields"

        ''' <summary>
        ''' Set only by the operations constructor; stays empty for extract runs.
        ''' </summary>
        Private ReadOnly _workSheetName As String = ""
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Chooses the branch in ProcessExtract; a value other than Payroll, General_Ledger or
        ''' Operations makes ProcessExtract load the regions and return without any output.
        ''' </summary>
        Private ReadOnly _targetUsage As Support.UsageContent
        ''' <summary>
        ''' Zero makes the first constructor pick "[GLRegionMaster]"; the same id is passed
        ''' unchanged to every data loader and to the posting-limit update.
        ''' </summary>
        Private ReadOnly _regionId As Integer

        Private ReadOnly _parentForm As FrmGenericEtlOperations
        Private ReadOnly _optionalData As String
        ''' <summary>
        ''' Only the first constructor derives this; it names the settings section that holds the
        ''' ledger and cash file names.
        ''' </summary>
        Private ReadOnly _sectionName As String
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private _endDate As Date = #1/1/1900#
        ''' <summary>
        ''' The workbook read by ProcessOperations. The first constructor also fills it, but the
        ''' payroll and ledger paths build their own file paths from _folderName instead.
        ''' </summary>
        Private _extractFilePath As String = ""
        ''' <summary>
        ''' Shared by both ledger outputs: ProcessExtract creates it, ProcessDepositReports fills
        ''' it, it is saved as the cash file, and then it is replaced by a fresh builder before
        ''' ProcessGeneralLedger writes the journal.
        ''' </summary>
        Private _outputDataSB As StringBuilder
        ''' <summary>
        ''' Cross-region listing written by BuildAdpGeneralOutputNormeto; ProcessPayrollAdp saves it
        ''' only when it has content.
        ''' </summary>
        Private _outputPayrollMultiRegionSB As StringBuilder
        ''' <summary>
        ''' Outer key is a bracketed section name, inner key a setting name. Both constructors
        ''' replace this initial empty dictionary with the caller's object, so file-name entries
        ''' added in ProcessExtract land in the caller's dictionary as well.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Becomes True only after ProcessOperations calls SaveExcelWorkSheet; every early exit
        ''' leaves it False.
        ''' </summary>
        Private _opsCompleted As Boolean
        Public ReadOnly Property OpsCompleted As Boolean
            Get
                Return _opsCompleted
            End Get
        End Property

        ''' <summary>
        ''' Collects payroll validation problems by category. ProcessExtract creates it fresh for
        ''' each payroll run, and OutputErrorInformation writes it out.
        ''' </summary>
        Private _payrollErrorDictAdp As Dictionary(Of PayrollError, List(Of String))


        ''' <summary>
        ''' _journalNumber, _fiscalYear and _fiscalPeriod come from splitting _optionalData in
        ''' LoadOptionalDataForGl and appear on every ledger output line.
        ''' </summary>
        Private _journalNumber As String
        Private _fiscalYear As String
        Private _fiscalPeriod As String
        ''' <summary>
        ''' Either exactly two characters after trimming or the default "JE".
        ''' </summary>
        Private _sourceJournal As String
        ''' <summary>
        ''' Four-character receivables account number, truncated or zero-padded in
        ''' LoadOptionalDataForGl. It replaces the account on deposit and bank rows and is the
        ''' credit side of reversed deposits.
        ''' </summary>
        Private _ar_GLNumber As String

        '       PAYCHEX
        Private _schoolsDict As Dictionary(Of Integer, School)
        ''' <summary>
        ''' Deposit rows whose account equals the [DepositReverse] setting. ProcessDepositReports
        ''' resets and fills it and ProcessGeneralLedger reads it, so the deposit step has to run
        ''' first.
        ''' </summary>
        Private _skippedDepositItems As List(Of GLDepositReportSummaryInfo)
        ''' <summary>
        ''' Keyed by region id. The payroll routine loads time cards once per entry, and the
        ''' cross-region listing reads region codes from it.
        ''' </summary>
        Private _regionDict As Dictionary(Of Int32, RegionBriefInfo)
        ''' <summary>
        ''' Person ids whose time cards fall under schools of more than one region, found before
        ''' skipped pay codes are removed.
        ''' </summary>
        Private _multiRegionPersonIDList As List(Of Int32)

        '       ADP
        Private _corporateFile78SB As StringBuilder
        ''' <summary>
        ''' _corporateFile78SB through _everyoneElseFile77SB each become one payroll CSV: a title
        ''' row, then one record per hours figure. The target file is chosen by the employee key
        ''' prefix and, for k77 keys, by group membership.
        ''' </summary>
        Private _headStartLlcFile79SB As StringBuilder
        Private _preKFile77SB As StringBuilder
        Private _directorsFile77SB As StringBuilder
        Private _everyoneElseFile77SB As StringBuilder

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Leaves every field at its declared initial value; the settings dictionary is then the
        ''' empty one from its initializer.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Initializer used to process data extracts
        ''' </summary>
        ''' <param name="folder"></param>
        ''' <param name="filename"></param>
        ''' <param name="targetUsage"></param>
        ''' <param name="iniDictionary"></param>
        ''' <param name="startDate"></param>
        ''' <param name="endDate"></param>
        ''' <param name="regionid"></param>
        ''' <param name="optionalData"></param>
        ''' <remarks></remarks>
        Public Sub New(folder As String, filename As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Int32 = 0, Optional ByVal optionalData As String = Nothing)
            ' The Try only rethrows with a bare Throw, which keeps the original exception and
            ' stack, so any failure below leaves the constructor by exception.
            Try
                ' Trim on a Nothing folder or file name raises NullReferenceException; surrounding
                ' spaces are removed before the path is joined.
                _folderName = folder.Trim
                _filename = filename.Trim
                ' Joined with a backslash, so folder " Out " and file "data.csv " give
                ' "Out\data.csv".
                _extractFilePath = $"{_folderName}\{_filename}"
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                ' Keyed by school id. The payroll and listing code index it by each row's
                ' SchoolID, so a school id missing here ends those steps with
                ' KeyNotFoundException.
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
                _optionalData = optionalData

                '   Derives Region Section name to load INI File
                If _regionId = 0 Then
                    ' The brackets are part of the key, matching how every other section name is
                    ' written.
                    _sectionName = "[GLRegionMaster]"
                Else
                    ' Region code "NE" gives "[GLRegionNE]"; the ledger branch reads its file
                    ' names from that section and writes them back there.
                    _sectionName = $"[GLRegion{EtlSharedClass.RegionInfoDictionaryById(_regionId).RegionCode}]"
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Initializer used to process Operations uploads
        ''' </summary>
        ''' <param name="workBookPath"></param>
        ''' <param name="workSheetName"></param>
        ''' <param name="targetUsage"></param>
        ''' <param name="iniDictionary"></param>
        ''' <param name="parentForm"></param>
        ''' <param name="startDate"></param>
        ''' <param name="endDate"></param>
        ''' <param name="regionid"></param>
        ''' <remarks></remarks>
        Public Sub New(workBookPath As String, workSheetName As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef parentForm As FrmGenericEtlOperations, Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Int32 = 0)

            ' Checked before the Try, so a Nothing or empty path or sheet name throws
            ' ArgumentException at once; a path made only of spaces passes.
            If String.IsNullOrEmpty(workBookPath) Then
                Throw New ArgumentException("Work Book Name is required")
            End If
            If String.IsNullOrEmpty(workSheetName) Then
                Throw New ArgumentException("Work Sheet Name is required")
            End If
            Try
                ' Taken as given, without trimming. _folderName and _sectionName are left Nothing
                ' here, and only ProcessOperations reads the workbook path, sheet name and parent
                ' form set by this constructor.
                _extractFilePath = workBookPath
                _workSheetName = workSheetName
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                _parentForm = parentForm
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

#Region "Public Method - ProcessExtract"

        ''' <summary>
        ''' Entry point for every usage. The ledger branch runs a fixed chain: parse the journal
        ''' input, resolve file names, build and save the deposit file, build and save the journal
        ''' file, report, then record the file names and move the posting limit. A failed save
        ''' returns before any later step.
        ''' </summary>
        Public Sub ProcessExtract()
            ' Exceptions from any branch, including ArgumentException from LoadOptionalDataForGl,
            ' reach the caller unchanged through the bare Throw below.
            Try

                '	Load Region Dictionary
                _regionDict = Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey

                '       Output File Content
                _outputDataSB = New StringBuilder(1000000)

                ' Build specific output based on specific target USE and setup File Name
                If _targetUsage = Support.UsageContent.Payroll Then

                    ' A new error dictionary per run keeps problems from an earlier run out of
                    ' this run's error file.
                    _payrollErrorDictAdp = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ProcessPayrollAdp()

                ElseIf _targetUsage = Support.UsageContent.General_Ledger Then

                    ' Runs first because it sets the journal, fiscal, source journal and
                    ' receivables values that both ledger outputs and PreProcessGlData use. Its
                    ' exceptions stop the run before any file is written.
                    LoadOptionalDataForGl()

                    Dim glfileName As String
                    ' Holds the configured journal file name first and is then reused for the cash
                    ' file name.
                    Dim cashfileName As String = ""

                    ' The section is read only when present. A blank result falls back to
                    ' "GLImport.txt", and a configured name is used as it stands.
                    If _iniDictionary.ContainsKey(_sectionName) Then
                        cashfileName = INI_SharedFileHander.RetrieveBaseValue(_sectionName, "glfilename", _iniDictionary)
                    End If
                    If cashfileName.Trim.Length = 0 Then
                        glfileName = "GLImport.txt"
                    Else
                        glfileName = cashfileName
                    End If

                    ' Cleared so a missing cash setting does not inherit the journal file name
                    ' read above.
                    cashfileName = ""
                    If _iniDictionary.ContainsKey(_sectionName) Then
                        cashfileName = INI_SharedFileHander.RetrieveBaseValue(_sectionName, "cashfilename", _iniDictionary)
                    End If
                    If cashfileName.Trim.Length = 0 Then
                        cashfileName = "cashImp.txt"
                    End If

                    ' With folder "Out" and no settings, the paths are "Out\GLImport.txt" and
                    ' "Out\cashImp.txt".
                    Dim glFullName As String = $"{_folderName}\{glfileName}"
                    Dim cashExtractFullname As String = $"{_folderName}\{cashfileName}"

                    '           General Ledger File Processing can involve two files: General Ledger data and Deposit Reports
                    '           With Childcare, both reports are needed to reach the targetted net revenue. This routine
                    '           will process the deposit reports and MUST be called first.

                    ProcessDepositReports()
                    ' If the cash file cannot be saved, the run ends here: no journal file, no
                    ' settings change and no posting-limit update.
                    If Not FileHelper.SaveDataToFile(_outputDataSB.ToString, cashExtractFullname) Then
                        ShowMessageBoxInfo($"Attempt to save file to {cashExtractFullname} has failed.", "General Ledger Process Aborted")
                        Return
                    End If

                    ' The success message is built up across both saves and shown only when both
                    ' succeed.
                    Dim returnMssg As String = $"Deposit Report results successfully saved to {cashExtractFullname}.{System.Environment.NewLine}"

                    '       Prepare for the General Ledger file processing
                    _outputDataSB = New StringBuilder(1000000)

                    '       Process
                    ProcessGeneralLedger()

                    ' A failure here leaves the cash file already written but skips the settings
                    ' update and the posting-limit move.
                    If Not FileHelper.SaveDataToFile(_outputDataSB.ToString, glFullName) Then
                        ShowMessageBoxInfo($"Attempt to save file to {glFullName} has failed.", "General Ledger Process Aborted")
                        Return
                    End If

                    returnMssg = $"{returnMssg}General Ledger Results successfully saved to {glFullName}"

                    ' The message box is modal, so the settings updates below happen only after
                    ' the user closes it.
                    ShowMessageBoxInfo(returnMssg, "General Ledger Process Completed")

                    '       Update the file names in the configuration settings
                    If Not _iniDictionary.ContainsKey(_sectionName) Then
                        ' The section is created when missing so the two file names can be stored
                        ' for the next run.
                        _iniDictionary.Add(_sectionName, New Dictionary(Of String, String))
                    End If
                    ' The stored name is replaced only when it differs ignoring case. A stored
                    ' "GLImport.txt" against the new "glimport.txt" compares equal and stays as it
                    ' is, while a new entry is stored trimmed and lowercased.
                    If (_iniDictionary(_sectionName).ContainsKey("glfilename")) Then
                        If String.Compare(_iniDictionary(_sectionName)("glfilename").Trim, glfileName.Trim.ToLower, True) <> 0 Then
                            _iniDictionary(_sectionName)("glfilename") = glfileName.Trim.ToLower
                        End If
                    Else
                        _iniDictionary(_sectionName).Add("glfilename", glfileName.Trim.ToLower)
                    End If

                    ' Same rule for the cash file name.
                    If (_iniDictionary(_sectionName).ContainsKey("cashfilename")) Then
                        If String.Compare(_iniDictionary(_sectionName)("cashfilename").Trim, cashfileName.Trim.ToLower, True) <> 0 Then
                            _iniDictionary(_sectionName)("cashfilename") = cashfileName.Trim.ToLower
                        End If
                    Else
                        _iniDictionary(_sectionName).Add("cashfilename", cashfileName.Trim.ToLower)
                    End If

                    ' Passes the day after _endDate along with the region and the settings.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)

                ElseIf _targetUsage = Support.UsageContent.Operations Then
                    ' Uses the workbook path, sheet name and form from the operations constructor.
                    ProcessOperations()
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

#Region "Payroll"

        ''' <summary>
        ''' Stops at the first missing section, so only one missing-section message appears per run
        ''' even when several sections are absent.
        ''' </summary>
        Private Function CheckRequiredAdpConfigSections(configSections As List(Of String)) As Boolean
            For Each configSection In configSections
                If Not ConfigSectionExists(configSection) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Shows an error box naming the section, as a side effect, before returning False.
        ''' </summary>
        Private Function ConfigSectionExists(configSection As String) As Boolean
            If Not _iniDictionary.ContainsKey(configSection) Then
                ShowMessageBoxErr($"The {configSection} section is missing from CorporateV10.txt", "Missing Configuration Section")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns the "value" setting only when the section holds exactly one entry; a section
        ''' with that entry plus any other returns an empty string. The section must exist, which
        ''' the callers ensure by running CheckRequiredAdpConfigSections first.
        ''' </summary>
        Private Function GetSingleSettingFromConfigSection(configSection As String) As String
            Dim singleSettingText As String
            If _iniDictionary(configSection).Count = 1 Then
                singleSettingText = INI_SharedFileHander.RetrieveBaseValue(configSection, "value", _iniDictionary)
            Else
                singleSettingText = String.Empty
            End If
            Return singleSettingText
        End Function

        ''' <summary>
        ''' Validates settings, gathers time cards for all regions, finds people working across
        ''' regions, drops skipped pay codes, and checks employee keys and pay code mappings. It
        ''' then either writes every problem to the error file or builds and saves the payroll
        ''' files; no payroll file is written on any error path.
        ''' </summary>
        Private Sub ProcessPayrollAdp()

            ' Each check below sets this flag instead of leaving, so one run reports all problems
            ' together.
            Dim skipExtractProcess As Boolean
            Dim adpStRegularFound As Boolean
            Dim adpStOtFound As Boolean


            ' Output builders are recreated on each run, so content from an earlier run never
            ' carries over.
            _corporateFile78SB = New StringBuilder(1000000)
            _headStartLlcFile79SB = New StringBuilder(1000000)
            _preKFile77SB = New StringBuilder(1000000)
            _directorsFile77SB = New StringBuilder(1000000)
            _everyoneElseFile77SB = New StringBuilder(1000000)
            _outputPayrollMultiRegionSB = New StringBuilder(1000000)
            _multiRegionPersonIDList = New List(Of Integer)

            '   the employeekeyadp setting is in the [PayrollRegionNORMETO] section
            '   the setting value MUST BE 'ZalnevelIDNum'. 

            '   The ADP system expects the employee id to be a combination of 
            '   subsidiary code and employee id number. The ADP subsidiary code is stored in 
            '   the SSN_UDF field and the Zalnevel employee id number is stored in 
            '   the Zalnevel ID Num field.

            Dim adpEmployeeKey As String = INI_SharedFileHander.RetrieveBaseValue("[PayrollRegionNORMETO]", "employeekeyadp", _iniDictionary)

            ' Compared in lowercase, so any casing of ZalnevelIDNum passes.
            If Not adpEmployeeKey.ToLower.Equals("zalnevelidnum") Then
                'the employeekey setting is missing or invalid
                ShowMessageBoxInfo("The employeekey setting in the CorporateV10.txt file is missing or invalid. It must equal ""ZalnevelIDNum"".", "Invalid Configuration Setting")
                ' Leaves before any time card is read or any file is touched.
                Exit Sub
            End If

            '  The ADP Export needs a number of configuration sections to be defined. They 
            '  allow skipping timecards, skipping employees, identifying employees for specific ADP Reports
            '  and associating EMPLOYEE CLASS codes with employees. This code will attempt to validate the 
            '  sections are all present. If there is missing data it will indicate an identification error.
            If CheckRequiredAdpConfigSections(New List(Of String) From {
                "[ADPPayCodeSkip]",
                "[ADPEmployeeSkip]",
                "[ADPEmployeeGroupK77PreK]",
                "[ADPEmployeeGroupK77Directors]",
                "[ADPPayCodeST]",
                "[ADPPayCodeOT]",
                "[ADPHeadStartSchoolCrossRef]",
                "[ADPHeadStartJobCodeCrossRef]",
                "[ADPRegHoursST]",
                "[ADPRegHoursOT]"
            }) = False Then
                ' A missing section has already been reported by ConfigSectionExists.
                Exit Sub
            End If


            '   CollectionSettings
            Dim adpRegulatyHoursST As String = GetSingleSettingFromConfigSection("[ADPRegHoursST]")
            ' Each read yields an empty string when its section does not hold exactly one entry.
            Dim adpRegulatyHoursOT As String = GetSingleSettingFromConfigSection("[ADPRegHoursOT]")

            If adpRegulatyHoursST.Equals(String.Empty) Then
                ShowMessageBoxErr($"The {"[ADPRegHoursST]"} section of CorporateV10.txt should contain single value, value=regularPayCodeID, where regularPayCodeID is the pay code for standard regular time.", "Missing Configuration Section")
                ' When both are empty, only the ST message is shown, because ST is tested first.
                Exit Sub

            ElseIf adpRegulatyHoursOT.Equals(String.Empty) Then
                ShowMessageBoxErr($"The {"[ADPRegHoursOT]"} section of CorporateV10.txt should contain single value, value=regularPayCodeID, where regularPayCodeID is the pay code for standard over time.", "Missing Configuration Section")
                Exit Sub

            End If


            '   Time Cards Collection
            Dim timeCardSummary As New BindingList(Of TCSummaryHoursByPayCodeItem)

            '   load persons work schools and the related regions related to schools
            Dim personMultiRegionListDict As New Dictionary(Of Int32, List(Of Int32))
            Dim activeRegionList As New List(Of Integer)(30)
            Dim activeSchoolList As New List(Of Integer)(30)


            '       Decision to not Load Data using the _iniDictionary("[ADPDateFilterList]") since
            '       Loading the Passed in Month/Year Date as the End Date sets the Time Card Ending Date 
            '       to Schools Month Ending Date which supersedes any previous processing criteria.

            '   load Regions related to active schools
            For Each region In _regionDict
                ' One load per region in _regionDict. Each row's region is taken from its school,
                ' not from the region being looped. A person with rows at schools in regions 1 and
                ' 3 ends with the list {1, 3} and is later flagged as cross-region.
                For Each person In Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolPayCodeByWeek(region.Key, _startDate, _endDate)
                    '   Used to track if any people are worked for multiple regions. They can only be active to one region on the ADP system
                    Dim activePersonID As Int32 = person.PersonID
                    ' Each person's region list holds distinct region ids only.
                    If personMultiRegionListDict.ContainsKey(activePersonID) Then
                        If Not personMultiRegionListDict(activePersonID).Contains(_schoolsDict(person.SchoolID).RegionId) Then
                            personMultiRegionListDict(activePersonID).Add(_schoolsDict(person.SchoolID).RegionId)
                        End If
                    Else
                        Dim activeRegionFromPersonSchoolIDList As New List(Of Int32)
                        activeRegionFromPersonSchoolIDList.Add(_schoolsDict(person.SchoolID).RegionId)
                        personMultiRegionListDict.Add(activePersonID, activeRegionFromPersonSchoolIDList)
                    End If

                    ' Every row is kept here; skipped pay codes are removed only after the
                    ' cross-region check.
                    timeCardSummary.Add(person)
                    If Not activeRegionList.Contains(_schoolsDict(person.SchoolID).RegionId) Then
                        activeRegionList.Add(_schoolsDict(person.SchoolID).RegionId)
                    End If

                    If Not activeSchoolList.Contains(person.SchoolID) Then
                        activeSchoolList.Add(person.SchoolID)
                    End If
                Next
            Next

            '   Verify if any employees work for more than one region (school regions)
            ' People With Hours For Multiple Schools Regions
            For Each personRegion In personMultiRegionListDict
                ' More than one distinct region marks the person. Because this runs before skipped
                ' pay codes are removed, rows dropped later still count toward the flag.
                If personRegion.Value.Count > 1 Then
                    _multiRegionPersonIDList.Add(personRegion.Key)
                End If
            Next

            '       Remove Timecards with Designed Pay Codes that should be skipped
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInCustonSkipSection("[ADPPayCodeSkip]", timeCardSummary, _iniDictionary)

            ' Leaves without touching the error file or any output when nothing remains.
            If timeCardSummary.Count = 0 Then
                ShowMessageBoxInfo("No time cards to process in the selected date range.", "No Time Cards")
                Exit Sub
            End If

            '       Load Employee Identification data
            Dim personIdStructureDict As Dictionary(Of Integer, SSN_Key)
            If String.Compare(adpEmployeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                personIdStructureDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
            Else
                personIdStructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(adpEmployeeKey, timeCardSummary)
            End If

            '       VERIFY EMPLOYEES ARE NOT CROSS REFERENCED TO BE PART OF SEVERAL COLLECTIONS ON CONFIG FILE
            Dim adpEmployeePreKSection As Dictionary(Of String, String) = _iniDictionary("[ADPEmployeeGroupK77PreK]")
            ' A key listed in both k77 groups is recorded as an error. Without this check,
            ' BuildPayrollOutputFileAdp would place it in PreK, because that section is tested
            ' first.
            Dim adpEmployeeDirectorSection As Dictionary(Of String, String) = _iniDictionary("[ADPEmployeeGroupK77Directors]")

            For Each key In adpEmployeePreKSection.Keys
                If adpEmployeeDirectorSection.ContainsKey(key) Then
                    'report the error
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Configuration", "",
                                     $"Employee ID Number ""{key}"" appears in both the [ADPEmployeeGroupK77PreK] and [ADPEmployeeGroupK77Directors] sections of the CorporateV10.txt file.",
                                    _payrollErrorDictAdp)
                    skipExtractProcess = True
                End If
            Next

            '   Verify that the employees have a designated SSN-Key
            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(adpEmployeeKey, personIdStructureDict, _schoolsDict, _payrollErrorDictAdp, 1000) Then
                ' The validator signals that it found key problems by returning True.
                skipExtractProcess = True
            End If

            '               Verify that employees in SSN-Key are using adp employee id format
            '               
            '                   EMPLOYEE ID must be in K78-###### where the 6 digit number corresponds to the employee number
            '                   Checks to confirm that employees have the corected emplpoyee id defined by the ADP Payroll System
            '                   adpEmployeeId must comply with the following
            '                       begin with k78, k79 or k77 characters
            '                       dash
            '                       followed by an integer value from 100000 to 999999
            '                       Example k78-100001 is valid, k78-10000 is invalid as well as ZZZ-stuff
            For Each item In personIdStructureDict
                ' Every loaded key is checked with ValidateAdpEmployeeId; a bad key records an
                ' error under its school code and person name.
                Dim currentSsnKey As SSN_Key = item.Value

                If ValidateAdpEmployeeId(currentSsnKey.Key) = False Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(currentSsnKey.SchoolId).Code, currentSsnKey.Name,
                         $"Employee ID Number ""{currentSsnKey.Key}"" is not valid. Employee ID Number must begin with K77, K78 or K79 " &
                          "followed by a dash and a numeric employeeID, i.e. K78-1234.",
                            _payrollErrorDictAdp)
                    skipExtractProcess = True
                End If

            Next

            '   Validate the the ADP Relevant Reg Hour StringCodes exist in Pay Code List
            ' Load PayCodeDictionary
            Dim paycodesDict As Dictionary(Of Integer, PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary

            ' Collect ADP Designated Regular Hours Standard ST and OT
            Dim adpRegularHoursST As Dictionary(Of String, String) = _iniDictionary("[ADPPayCodeST]")
            ' Keys are Zalnevel pay code names in lowercase; values are ADP codes.
            Dim adpRegularHoursOT As Dictionary(Of String, String) = _iniDictionary("[ADPPayCodeOT]")

            '       VERIFY dominant ADP REGULAR HOURS Pay Code is present in ADP Pay Code Lists
            For Each item In adpRegularHoursST.Keys
                ' Scans the values, not the keys, of [ADPPayCodeST] for the single regular code,
                ' using case-sensitive equality. With an [ADPRegHoursST] value of "REG", a mapping
                ' to "reg" would not count here.
                If adpRegularHoursST(item).Equals(adpRegulatyHoursST) Then
                    adpStRegularFound = True
                    Exit For
                End If
            Next

            ' Same scan of the [ADPPayCodeOT] values for the overtime code.
            For Each item In adpRegularHoursOT.Keys
                If adpRegularHoursOT(item).Equals(adpRegulatyHoursOT) Then
                    adpStOtFound = True
                    Exit For
                End If
            Next

            '       EMPLOYEE PayCode Checks 'PayCode VALIDATIONS ERROR MESSAGE REPORTS

            If Not adpStRegularFound Then
                ' "XXXX" fills the location field because these errors concern settings, not a
                ' school.
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "XXXX", "",
                         $"Required setting [ADPRegHoursST] contains a value ""{adpRegulatyHoursST}"" that is not used in the [ADPRegHoursST] section. This should be the value that is the Paychex Standard ST code.",
                            _payrollErrorDictAdp)
                skipExtractProcess = True
            End If

            If Not adpStOtFound Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "XXXX", "",
                         $"Required setting [ADPRegHoursOT] contains a value ""{adpRegulatyHoursOT}"" that is not used in the [ADPRegHoursOT] section. This should be the value that is the Paychex Standard OT code.",
                            _payrollErrorDictAdp)
                skipExtractProcess = True
            End If

            '   Validate PayCodes
            For Each item In timeCardSummary
                ' Each row's pay code id must exist, and its lowercased name must be a key in
                ' [ADPPayCodeST]; only when the row has overtime must it also be in
                ' [ADPPayCodeOT]. A pay code "Holiday" with 8 regular and 0 overtime hours needs
                ' only "holiday" under [ADPPayCodeST].
                If paycodesDict.ContainsKey(item.Paycode) Then
                    Dim workPayCode As PayCode = paycodesDict(item.Paycode)
                    If Not adpRegularHoursST.ContainsKey(workPayCode.PayCodeName.ToLower) Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, "",
                                              $"Required setting [ADPPayCodeST] for PayCode ""{workPayCode.PayCodeName}"" is missing from CorporateV10.txt file.",
                                             _payrollErrorDictAdp)
                        skipExtractProcess = True
                    End If
                    If item.OTHours > 0 AndAlso Not adpRegularHoursOT.ContainsKey(workPayCode.PayCodeName.ToLower) Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, "",
                                              $"Required setting [ADPPayCodeOT] for PayCode ""{workPayCode.PayCodeName}"" is missing from CorporateV10.txt file.",
                                             _payrollErrorDictAdp)
                        skipExtractProcess = True
                    End If
                Else
                    ' A pay code id absent from the pay code table is recorded as an error of its
                    ' own.
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, "",
                             $"Unable to find PayCode for {item.PersonName} in Zalnevel for PayCodeID: {item.Paycode}.",
                            _payrollErrorDictAdp)
                    skipExtractProcess = True
                End If
            Next

            ' Any recorded problem writes the whole error dictionary to ADPErrors.txt in the
            ' output folder and ends the run. A clean run deletes an old copy so it is not read as
            ' this run's result.
            Dim payrollErrorFullFilePath As String = $"{_folderName}\{"ADPErrors.txt"}"
            If skipExtractProcess Then
                Dim returnMssg As String

                returnMssg = $"Errors have been discovered which prevent further processing of the Payroll Extract File. All errors have been written to:{System.Environment.NewLine}{System.Environment.NewLine}{payrollErrorFullFilePath}."

                EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDictAdp, payrollErrorFullFilePath, returnMssg)
                Exit Sub
            Else
                If IO.File.Exists(payrollErrorFullFilePath) Then
                    IO.File.Delete(payrollErrorFullFilePath)
                End If
            End If


            ' Fixed file names in the output folder: one per group and one for the cross-region
            ' listing.
            Dim corporateAdpFullFilePath As String = $"{_folderName}\{"EPIK78RG.CSV"}"
            Dim headStartAdpFullFilePath As String = $"{_folderName}\{"EPIK79RG.CSV"}"
            Dim directorsAdpFullFilePath As String = $"{_folderName}\{"EPIK77DR.CSV"}"
            Dim preKAdpFullFilePath As String = $"{_folderName}\{"EPIK77PK.CSV"}"
            Dim everyoneElseFullPath As String = $"{_folderName}\{"EPIK77EO.CSV"}"
            Dim adpMultiRegionFullPath As String = $"{_folderName}\{"CrossRegionsADP.txt"}"

            Dim returnMssgPayroll As String

            '       Build the Output file - Validations previously done so this step is only executed if there are no issues.
            BuildPayrollOutputFileAdp(timeCardSummary, paycodesDict, personIdStructureDict)

            ' BuildPayrollOutputFileAdp has filled the builders. Each save below is independent,
            ' and a failed save only leaves its line out of the summary, without any error
            ' message.
            returnMssgPayroll = ""

            ' Every group file is written even if it holds only the title row.
            If FileHelper.SaveDataToFile(_corporateFile78SB.ToString, corporateAdpFullFilePath) Then
                returnMssgPayroll = $"{returnMssgPayroll}Corporate K78 Payroll file saved: {System.Environment.NewLine}        {System.IO.Path.GetFileName(corporateAdpFullFilePath)}{System.Environment.NewLine}{System.Environment.NewLine}"
            End If

            If FileHelper.SaveDataToFile(_headStartLlcFile79SB.ToString, headStartAdpFullFilePath) Then
                returnMssgPayroll = $"{returnMssgPayroll}Head Start LLC K79 file saved: {System.Environment.NewLine}        {System.IO.Path.GetFileName(headStartAdpFullFilePath)}{System.Environment.NewLine}{System.Environment.NewLine}"
            End If

            If FileHelper.SaveDataToFile(_preKFile77SB.ToString, preKAdpFullFilePath) Then
                returnMssgPayroll = $"{returnMssgPayroll}PreK K77 file saved: {System.Environment.NewLine}        {System.IO.Path.GetFileName(preKAdpFullFilePath)}{System.Environment.NewLine}{System.Environment.NewLine}"
            End If

            If FileHelper.SaveDataToFile(_directorsFile77SB.ToString, directorsAdpFullFilePath) Then
                returnMssgPayroll = $"{returnMssgPayroll}Directors K77 file saved: {System.Environment.NewLine}        {System.IO.Path.GetFileName(directorsAdpFullFilePath)}{System.Environment.NewLine}{System.Environment.NewLine}"
            End If

            If FileHelper.SaveDataToFile(_everyoneElseFile77SB.ToString, everyoneElseFullPath) Then
                returnMssgPayroll = $"{returnMssgPayroll}Everyone Else K77 file saved: {System.Environment.NewLine}        {System.IO.Path.GetFileName(everyoneElseFullPath)}{System.Environment.NewLine}{System.Environment.NewLine}"
            End If

            ' The cross-region file is written only when at least one cross-region person had
            ' output rows.
            If _outputPayrollMultiRegionSB.Length > 0 Then
                If FileHelper.SaveDataToFile(_outputPayrollMultiRegionSB.ToString, adpMultiRegionFullPath) Then
                    returnMssgPayroll = $"{returnMssgPayroll}Cross Regions file saved: {System.Environment.NewLine}        {System.IO.Path.GetFileName(adpMultiRegionFullPath)}{System.Environment.NewLine}"
                End If
            End If


            ' Lists the saved files; if every save failed, the message is empty.
            ShowMessageBoxInfo(returnMssgPayroll, "ADP Payroll Complete")

        End Sub

        ''' <summary>
        ''' Sorts employee keys into the five ADP groups by prefix, gives each card its Standard or
        ''' Hours4 type, and passes the result to BuildAdpGeneralOutputNormeto.
        ''' </summary>
        Private Sub BuildPayrollOutputFileAdp(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key))

            ' Count is used as a Boolean, so any nonzero count proceeds; the caller has already
            ' left on zero.
            If timeCardSummary.Count Then

                Dim corporateList78 As New List(Of String)(151)
                Dim headStartLlcList79 As New List(Of String)(151)
                Dim preKList77 As New List(Of String)(151)
                Dim directorsList77 As New List(Of String)(151)
                Dim everyoneElseList77 As New List(Of String)(151)

                ' Groups employee keys by their first three characters in lowercase. A k77 key
                ' goes to PreK if its lowercased form is listed in that section, else to Directors
                ' if listed there, else to the everyone-else list. "K77-123456" listed as
                ' "k77-123456" under [ADPEmployeeGroupK77PreK] lands in PreK; keys with any other
                ' prefix join no list.
                For Each key In personSsnudfDict.Keys
                    Dim currentAdpKeyPrefix As String = personSsnudfDict(key).Key.Substring(0, 3).ToLower
                    Select Case currentAdpKeyPrefix
                        Case "k78"
                            ' Contains keeps one entry per key when several person ids share it.
                            If Not corporateList78.Contains(personSsnudfDict(key).Key) Then
                                corporateList78.Add(personSsnudfDict(key).Key)
                            End If
                        Case "k79"
                            If Not headStartLlcList79.Contains(personSsnudfDict(key).Key) Then
                                headStartLlcList79.Add(personSsnudfDict(key).Key)
                            End If
                        Case "k77"
                            If _iniDictionary("[ADPEmployeeGroupK77PreK]").ContainsKey(personSsnudfDict(key).Key.ToLower) Then
                                If Not preKList77.Contains(personSsnudfDict(key).Key) Then
                                    preKList77.Add(personSsnudfDict(key).Key)
                                End If
                            ElseIf _iniDictionary("[ADPEmployeeGroupK77Directors]").ContainsKey(personSsnudfDict(key).Key.ToLower) Then
                                If Not directorsList77.Contains(personSsnudfDict(key).Key) Then
                                    directorsList77.Add(personSsnudfDict(key).Key)
                                End If
                            Else
                                If Not everyoneElseList77.Contains(personSsnudfDict(key).Key) Then
                                    everyoneElseList77.Add(personSsnudfDict(key).Key)
                                End If
                            End If
                    End Select
                Next

                '   Title Row rogw for Each of the Files.
                Dim filesTitleRow As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Hours 4 Code,Hours 4 Amount,Temp Dept,Temp Rate,Workweek"

                ' All five files share the same title row.
                _corporateFile78SB.AppendFormat("{0}{1}", filesTitleRow, System.Environment.NewLine)
                _headStartLlcFile79SB.AppendFormat("{0}{1}", filesTitleRow, System.Environment.NewLine)
                _preKFile77SB.AppendFormat("{0}{1}", filesTitleRow, System.Environment.NewLine)
                _directorsFile77SB.AppendFormat("{0}{1}", filesTitleRow, System.Environment.NewLine)
                _everyoneElseFile77SB.AppendFormat("{0}{1}", filesTitleRow, System.Environment.NewLine)

                '   Records Collection Key sequence expressed as String
                Dim timeCardSummaryFlattened As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)(timeCardSummary.Count)

                ' The two regular codes are read again to classify each row below.
                Dim normetoRegHoursST As String = GetSingleSettingFromConfigSection("[ADPRegHoursST]")
                Dim normetoRegHoursOT As String = GetSingleSettingFromConfigSection("[ADPRegHoursOT]")
                Dim itemDictSequence As Integer = 0
                ' Rows with neither positive regular nor positive overtime hours are dropped here
                ' and reach no file.
                For Each item In timeCardSummary

                    '       only process time cards hours ST or OT
                    If item.STHours > 0 Or item.OTHours > 0 Then
                        Dim secondaryPayCodeSt As String = ""
                        Dim secondaryPayCodeOt As String = ""
                        Dim hourTypeSt As String = ""
                        Dim hourTypeOt As String = ""
                        Dim timecardHourCode As String = ""

                        ' The pay code exists in paycodesDict, since the earlier validation would
                        ' otherwise have stopped the run.
                        timecardHourCode = paycodesDict(item.Paycode).PayCodeName.Trim

                        '       Hours 4 Type
                        If item.STHours > 0 Then
                            ' Mapped codes are compared to the regular code ignoring case.
                            ' "Regular" mapped to "REG" with an [ADPRegHoursST] value of "reg" is
                            ' Standard, while "Holiday" mapped to "HOL" is Hours4 and keeps "HOL"
                            ' as its code.
                            secondaryPayCodeSt = INI_SharedFileHander.RetrieveBaseValue("[ADPPayCodeST]", timecardHourCode.ToLower, _iniDictionary).Trim
                            hourTypeSt = IIf(secondaryPayCodeSt.ToLower.Equals(normetoRegHoursST.ToLower), "Standard", "Hours4").ToString
                        End If
                        If item.OTHours > 0 Then
                            ' Overtime is classified the same way, against [ADPPayCodeOT] and the
                            ' overtime regular code.
                            secondaryPayCodeOt = INI_SharedFileHander.RetrieveBaseValue("[ADPPayCodeOT]", timecardHourCode.ToLower, _iniDictionary).Trim
                            hourTypeOt = IIf(secondaryPayCodeOt.ToLower.Equals(normetoRegHoursOT.ToLower), "Standard", "Hours4").ToString
                        End If

                        ' Sequence numbers "0", "1", "2" and so on key the flattened dictionary,
                        ' one per kept row.
                        Dim itemdictKey As String = $"{itemDictSequence.ToString}"
                        itemDictSequence += 1
                        ' The copy carries the mapped codes and hour types for both parts; later
                        ' steps read only these, not the pay code id.
                        Dim updatedItem As New TCSummaryHoursByPayCodeItem With {
                            .SchoolID = item.SchoolID,
                            .PersonID = item.PersonID,
                            .EmployeeSchoolID = item.EmployeeSchoolID,
                            .PersonName = item.PersonName,
                            .SecondaryPayCode = secondaryPayCodeSt,
                            .SecondaryPayCodeOt = secondaryPayCodeOt,
                            .TCDate = item.TCDate,
                            .HoursType = hourTypeSt,
                            .HoursTypeOT = hourTypeOt,
                            .STHours = item.STHours,
                            .OTHours = item.OTHours
                        }

                        timeCardSummaryFlattened.Add(itemdictKey, updatedItem)
                    End If

                Next

                '       Create the ADP Output files
                BuildAdpGeneralOutputNormeto(personSsnudfDict, corporateList78, headStartLlcList79, preKList77, directorsList77, everyoneElseList77, timeCardSummaryFlattened)

            End If

        End Sub

        ''' <summary>
        ''' Turns each flattened row into up to two records, one for regular and one for overtime
        ''' hours, and sends each to one group list. It then appends the lists to the file builders
        ''' and, when any cross-region person appears, writes the sorted cross-region listing.
        ''' </summary>
        Private Sub BuildAdpGeneralOutputNormeto(ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), corporateList78 As List(Of String), headStartLlcList79 As List(Of String), preKList77 As List(Of String), directorsList77 As List(Of String), everyoneElseList77 As List(Of String), timeCardSummaryFlattened As Dictionary(Of String, TCSummaryHoursByPayCodeItem))

            Dim multiRegionPersons As New Dictionary(Of String, List(Of TCSummaryHoursByPayCodeItem))
            Dim iniEmployeesSkip As Dictionary(Of String, String) = Nothing

            Try
                '       Skip Switch Dictionary for processing specific employees
                If _iniDictionary.ContainsKey("[ADPEmployeeSkip]") Then
                    ' The skip section is optional here; without it, no employee is skipped.
                    iniEmployeesSkip = _iniDictionary("[ADPEmployeeSkip]")
                End If

                '       Load Time Cards
                Dim correctCap As Boolean
                Dim cp2 As Boolean
                Dim headstartConversion As Boolean
                Dim normeto As Boolean
                Dim everyoneElse As Boolean

                '       Output records for each file
                Dim corporateOutput78 As New List(Of String)(1000)
                Dim headStartLlcOutput79 As New List(Of String)(1000)
                Dim preKOutput77 As New List(Of String)(1000)
                Dim directorsOutput77 As New List(Of String)(1000)
                Dim everyoneElseOutput77 As New List(Of String)(1000)

                Dim outputRecord As String
                Dim workDate As Date

                Dim homeAdpBatchId As String
                Dim homeAdpFileNumber As String
                Dim homeAdpSubsidiaryCodeVariable As String
                Dim homeAdpJobCodeVariable As String
                Dim homeAdpSchoolCodeVariable As String
                Dim homeAdpLocationJobCodeVariable As String

                Dim tcDateString As String
                Dim tcDateStringEndDate As String

                Dim reportingStandardHoursST As Decimal
                Dim reportingStandardHoursOT As Decimal

                Dim reportingAlternativeHoursCode As String
                Dim reportingAlternativeHoursValue As Decimal

                Const personDetailsHours As String = "{0},{1},{2},{3},{4},{5},{6},{7},{8},{9}"

                ' The batch id is the run date as MMddyyyy; the end date in the same format
                ' decides the workweek column.
                homeAdpBatchId = DateTime.Today.Date.ToString("MMddyyyy")
                tcDateStringEndDate = _endDate.Date.ToString("MMddyyyy")

                For Each timeCardKey In timeCardSummaryFlattened.Keys
                    Dim item As TCSummaryHoursByPayCodeItem = timeCardSummaryFlattened(timeCardKey)
                    ' A row is skipped when its employee key, looked up as stored without
                    ' lowercasing, is listed with a value equal to "True" ignoring case; any other
                    ' value keeps the row.
                    If Not iniEmployeesSkip Is Nothing Then
                        If iniEmployeesSkip.ContainsKey(personSsnudfDict(item.PersonID).Key) AndAlso String.Compare(iniEmployeesSkip(personSsnudfDict(item.PersonID).Key).Trim, "True", True) = 0 Then
                            Continue For
                        End If
                    End If

                    '       ADP EMPLOYEE UDF MUST BE IN FORMAT K78-xxxxx, K79-xxxxx, k77-xxxxx and SSN field MUST BE UNIQUE PER ADP KEY
                    '       Value will be validated at another step.

                    correctCap = corporateList78.Contains(personSsnudfDict(item.PersonID).Key)
                    ' The five flags come from the group lists. The routing below tests them in
                    ' the order k78, k79, PreK, Directors, everyone else, and a key in none of
                    ' them also goes to the everyone-else file.
                    cp2 = headStartLlcList79.Contains(personSsnudfDict(item.PersonID).Key)
                    headstartConversion = preKList77.Contains(personSsnudfDict(item.PersonID).Key)
                    normeto = directorsList77.Contains(personSsnudfDict(item.PersonID).Key)
                    everyoneElse = everyoneElseList77.Contains(personSsnudfDict(item.PersonID).Key)

                    ' Cross-region people have their rows gathered by employee key for the listing
                    ' at the end.
                    If _multiRegionPersonIDList.Contains(item.PersonID) Then
                        If multiRegionPersons.ContainsKey(personSsnudfDict(item.PersonID).Key) Then
                            multiRegionPersons(personSsnudfDict(item.PersonID).Key).Add(item)
                        Else
                            Dim multiRegionData = New List(Of TCSummaryHoursByPayCodeItem)
                            multiRegionData.Add(item)
                            multiRegionPersons.Add(personSsnudfDict(item.PersonID).Key, multiRegionData)
                        End If
                    End If

                    '   ADP Employee Keys
                    Dim empKeyValues As String() = personSsnudfDict(item.PersonID).Key.Split("-"c)
                    ' The key was validated to have exactly one dash, so "K78-123456" splits into
                    ' the company code "K78" and the file number "123456".
                    homeAdpSubsidiaryCodeVariable = empKeyValues(0).Trim
                    homeAdpFileNumber = empKeyValues(1).Trim

                    '       Get ADP JobCode from the HeadStart Job Code cross reference
                    homeAdpJobCodeVariable = INI_SharedFileHander.RetrieveBaseValue("[ADPHeadStartJobCodeCrossRef]", item.SecondaryPayCode.ToLower, _iniDictionary).Trim

                    '       Get SchoolCode
                    homeAdpSchoolCodeVariable = _schoolsDict(item.SchoolID).Code

                    ' The default temporary department is the school code left-padded with zeros
                    ' to three characters, plus "000": code "7" gives "007000". A longer code is
                    ' not shortened, so "1234" gives "1234000".
                    homeAdpLocationJobCodeVariable = homeAdpSchoolCodeVariable.PadLeft(3, "0") & "000"

                    '       Head Start LLC (k79) ADP File Transformation
                    If cp2 Then
                        '   Department = School Location +  Job Code
                        homeAdpSchoolCodeVariable = INI_SharedFileHander.RetrieveBaseValue("[ADPHeadStartSchoolCrossRef]", homeAdpSchoolCodeVariable.ToLower, _iniDictionary).Trim

                        ' k79 rows replace the department with cross-referenced school and job
                        ' codes, each padded to three characters, with "XXX" standing in when a
                        ' code is blank. School "12" and job "5" give "012005".
                        If String.IsNullOrEmpty(homeAdpSchoolCodeVariable) Then
                            'ERROR SHOULD NOT OCCUR, PAYCHEX JOBCODE FOUND
                            homeAdpSchoolCodeVariable = "XXX"
                        End If

                        homeAdpSchoolCodeVariable = homeAdpSchoolCodeVariable.PadLeft(3, "0")

                        If String.IsNullOrEmpty(homeAdpJobCodeVariable) Then
                            'ERROR SHOULD NOT OCCUR, PAYCHEX JOBCODE FOUND
                            homeAdpJobCodeVariable = "XXX"
                        End If

                        homeAdpJobCodeVariable = homeAdpJobCodeVariable.PadLeft(3, "0")

                        homeAdpLocationJobCodeVariable = homeAdpSchoolCodeVariable & homeAdpJobCodeVariable

                    End If

                    workDate = item.TCDate
                    ' Compared with the end date string to set the Workweek column: "2" when the
                    ' card date equals _endDate, otherwise "1".
                    tcDateString = workDate.ToString("MMddyyyy")

                    '   Proces if there are ST Hours for this Timecard
                    reportingStandardHoursST = 0
                    ' Amounts and code are reset per row so values from the previous row never
                    ' leak into this record.
                    reportingStandardHoursOT = 0
                    reportingAlternativeHoursCode = String.Empty
                    reportingAlternativeHoursValue = 0

                    If item.STHours > 0 Then

                        '       If Hours Type is Standard, then read the ST_Hours Value into ADP Standard Hours
                        '       Otherwise, capture Secondary PayCode and Hours 
                        If item.HoursType.Equals("Standard") Then
                            reportingStandardHoursST = item.STHours
                        Else
                            reportingAlternativeHoursCode = item.SecondaryPayCode
                            reportingAlternativeHoursValue = item.STHours
                        End If

                        ' Regular record: Reg Hours holds the hours when Standard; otherwise Hours
                        ' 4 Code and Hours 4 Amount do. O/T Hours and Temp Rate stay empty. Hours
                        ' use "#0.00", so 7.5 becomes "7.50", and zero leaves the field empty. A
                        ' Standard 8-hour row for "K78-123456" at school "7" gives
                        ' "K78,<batch>,123456,8.00,,,,007000,,1".
                        outputRecord = String.Format(personDetailsHours, homeAdpSubsidiaryCodeVariable, homeAdpBatchId, homeAdpFileNumber, IIf(reportingStandardHoursST <> 0, reportingStandardHoursST.ToString("#0.00"), ""), "", reportingAlternativeHoursCode, IIf(reportingAlternativeHoursValue <> 0, reportingAlternativeHoursValue.ToString("#0.00"), ""), homeAdpLocationJobCodeVariable, "", IIf(tcDateString.Equals(tcDateStringEndDate), "2", "1"))

                        '       Correct Cap 78
                        If correctCap Then
                            ' Routing is an ElseIf chain, so a key in several lists goes only to
                            ' the first matching file.
                            corporateOutput78.Add(outputRecord)

                            '       Headstart LLC 79
                        ElseIf cp2 Then
                            headStartLlcOutput79.Add(outputRecord)

                            '       headstart conversion 77
                        ElseIf headstartConversion Then
                            preKOutput77.Add(outputRecord)

                            '       NORMETO 77 Employee
                        ElseIf normeto Then
                            directorsOutput77.Add(outputRecord)

                        ElseIf everyoneElse Then
                            everyoneElseOutput77.Add(outputRecord)

                        Else
                            ' Keys in no list still reach the everyone-else file.
                            everyoneElseOutput77.Add(outputRecord)

                        End If
                    End If

                    '   Process if there are OT Hours for this Timecard
                    If item.OTHours > 0 Then

                        ' Only the Hours 4 pair is cleared again; reportingStandardHoursOT is
                        ' still zero from the per-row reset.
                        reportingAlternativeHoursCode = String.Empty
                        reportingAlternativeHoursValue = 0

                        '       If Hours Type is Standard, then read the OT_Hours Value into ADP Standard Hours
                        '       Otherwise, capture Secondary PayCode and Hours 
                        If item.HoursTypeOT.Equals("Standard") Then
                            reportingStandardHoursOT = item.OTHours
                        Else
                            reportingAlternativeHoursCode = item.SecondaryPayCodeOt
                            reportingAlternativeHoursValue = item.OTHours
                        End If

                        ' Overtime record: the O/T Hours column holds Standard overtime; otherwise
                        ' Hours 4 Code and Amount carry the mapped overtime code and hours, and
                        ' Reg Hours stays empty. A row with both kinds of hours thus yields two
                        ' records in the same file.
                        outputRecord = String.Format(personDetailsHours, homeAdpSubsidiaryCodeVariable, homeAdpBatchId, homeAdpFileNumber, "", IIf(reportingStandardHoursOT <> 0, reportingStandardHoursOT.ToString("#0.00"), ""), reportingAlternativeHoursCode, IIf(reportingAlternativeHoursValue <> 0, reportingAlternativeHoursValue.ToString("#0.00"), ""), homeAdpLocationJobCodeVariable, "", IIf(tcDateString.Equals(tcDateStringEndDate), "2", "1"))

                        '       Correct Cap 78
                        If correctCap Then
                            corporateOutput78.Add(outputRecord)

                            '       Headstart LLC 79
                        ElseIf cp2 Then
                            headStartLlcOutput79.Add(outputRecord)

                            '       headstart conversion 77
                        ElseIf headstartConversion Then
                            preKOutput77.Add(outputRecord)

                            '       NORMETO 77 Employee
                        ElseIf normeto Then
                            directorsOutput77.Add(outputRecord)

                        ElseIf everyoneElse Then
                            everyoneElseOutput77.Add(outputRecord)

                        Else
                            everyoneElseOutput77.Add(outputRecord)

                        End If
                    End If
                Next

                ' Records follow the title row in the order the rows were processed.
                ListToStringBuilder(corporateOutput78, _corporateFile78SB)
                ListToStringBuilder(headStartLlcOutput79, _headStartLlcFile79SB)
                ListToStringBuilder(preKOutput77, _preKFile77SB)
                ListToStringBuilder(directorsOutput77, _directorsFile77SB)
                ListToStringBuilder(everyoneElseOutput77, _everyoneElseFile77SB)

                '   Output Multi Region People Data
                If multiRegionPersons.Count > 0 Then
                    ' Each line reads name, key, region code and school code. Duplicates are
                    ' dropped, so a person with several cards at one school appears once per
                    ' school.
                    Dim workRegionSchools As List(Of String) = New List(Of String)

                    Dim workstr As String
                    For Each multiRegionPerson In multiRegionPersons
                        For Each personItem In multiRegionPerson.Value
                            workstr = $"{personItem.PersonName},  {personSsnudfDict(personItem.PersonID).Key},  {"Region: " & _regionDict(_schoolsDict(personItem.SchoolID).RegionId).RegionCode},  {"School: " & _schoolsDict(personItem.SchoolID).Code}"
                            If Not workRegionSchools.Contains(workstr) Then
                                workRegionSchools.Add(workstr)
                            End If
                        Next
                    Next

                    ' Default string sorting puts each person's lines together, because every line
                    ' starts with the name.
                    workRegionSchools.Sort()

                    '       NAME
                    '       Identifier
                    '       REGION
                    '       Schools
                    _outputPayrollMultiRegionSB.AppendFormat("{0},  {1},  {2},  {3}{4}", "Employee Name", "ID Number", "Region", "School", System.Environment.NewLine)


                    Dim nameBreak As String = ""
                    Dim workstr2 As String
                    For Each item In workRegionSchools
                        ' The part before "Region:" is the name and key. A blank line is written
                        ' whenever it changes ignoring case, so a line for name A followed by one
                        ' for name B gets a blank line between them, while the first line gets
                        ' none.
                        workstr2 = item.Substring(0, item.IndexOf("Region:", StringComparison.Ordinal))
                        If nameBreak.Trim.Length > 0 And String.Compare(nameBreak, workstr2, True) <> 0 Then
                            _outputPayrollMultiRegionSB.AppendFormat("{0}", System.Environment.NewLine)
                        End If
                        _outputPayrollMultiRegionSB.AppendFormat("{0}{1}", item, System.Environment.NewLine)
                        nameBreak = workstr2
                    Next

                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Appends each record followed by a newline.
        ''' </summary>
        Private Sub ListToStringBuilder(recordsList As List(Of String), filsSb As StringBuilder)
            For Each item In recordsList
                filsSb.AppendFormat("{0}{1}", item, System.Environment.NewLine)
            Next
        End Sub

        ''' <summary>
        ''' Accepts a key only when it splits on dashes into exactly two parts, the first is k77,
        ''' k78 or k79 ignoring case and spaces, and the second converts with CInt to a value from
        ''' 100000 to 999999. "K78-100001" passes; "K78-10000", "K80-123456" and "K78-12-34" fail,
        ''' and a non-numeric second part fails through the Catch.
        ''' </summary>
        Private Function ValidateAdpEmployeeId(employeeIdentificationNumber As String) As Boolean
            Dim parts As String() = employeeIdentificationNumber.Split("-"c)
            If parts.Length <> 2 Then
                Return False

            Else
                Try
                    Dim part1 As String = parts(0).Trim.ToLower
                    Dim part2 As Int32 = CInt(parts(1))

                    If Not part1.Equals("k78") And Not part1.Equals("k79") And Not part1.Equals("k77") Then
                        Return False
                    End If

                    If part2 < 100000 Or part2 > 999999 Then
                        Return False
                    End If
                Catch
                    Return False
                End Try
                Return True
            End If
        End Function

#End Region

#Region "General Ledger"

        ''' <summary>
        ''' Writes the journal file: header lines, one netted line per run of adjacent rows sharing
        ''' an account-and-school key, a closing line for the last run, a balancing pair for each
        ''' reversed deposit, and end markers. Rows with the same key merge only when adjacent, so
        ''' the loader's ordering decides the grouping.
        ''' </summary>
        Private Sub ProcessGeneralLedger()

            Try
                ' Load Ledger Entries To be Posted
                Dim glSummary As List(Of GLJournalSummaryInfo) = Data.Collections.GLJournalSummaryInfoCollection.GetSolvaVelGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim glCrossReference As Dictionary(Of String, String)

                ' Initialize to Work with the most common GL Cross Reference Parameters
                ' Protects code when a GL Cross Reference is not defined
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glCrossReference = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glCrossReference = New Dictionary(Of String, String)
                End If

                ' Initial SetUp
                Dim netDebit As Decimal = 0
                Dim netCredit As Decimal = 0

                '       Set Initial control Values
                Dim priorGLNumber As String = String.Empty
                Dim glNumber As String = String.Empty
                '       
                Dim accountType As Integer
                Dim calculatedTotal As Decimal
                Dim converterDealCorrection As Boolean = False

                ' Process Information

                ' Build Header Block
                _outputDataSB.AppendFormat("{0},{1},{2},{3}{4}", "`@HDR`", "`BATCH`", _endDate.ToString("yyyyMMdd"), "Net Revenue Posting for " & Format(_endDate, "dd MMM yyyy"), Environment.NewLine)
                ' Follows the batch header, which carries the end date as yyyyMMdd; this journal
                ' header uses the literal "JE", not _sourceJournal.
                _outputDataSB.AppendFormat("`@HDR`,`JOURNAL`,`{0}`,{1}", "JE", Environment.NewLine)

                ' Pre-Process GL Account Data
                PreProcessGlData(glSummary)

                ' PreProcessGlData, called just above, has already replaced deposit and bank
                ' account numbers with _ar_GLNumber, so those rows group under the receivables
                ' account.
                Dim glNumberLengthString As String
                Dim schoolCodeLengthString As String

                Dim gLAccount As String
                Dim schoolCode As String
                ' The first row only seeds the retained values, because priorGLNumber is still
                ' empty.
                For Each item In glSummary

                    '   SetUp Active GLNumber to Process
                    If glCrossReference.ContainsKey(item.GlAccountNumber.Trim.ToLower) Then
                        gLAccount = glCrossReference($"{item.GlAccountNumber.Trim.ToLower}")
                    Else
                        gLAccount = item.GlAccountNumber
                    End If

                    ' The account is cut or padded to four characters: "12" gives "0012" and
                    ' "123456" gives "1234".
                    If gLAccount.Trim.Length > 4 Then
                        glNumberLengthString = gLAccount.Substring(0, 4)
                    Else
                        glNumberLengthString = gLAccount.PadLeft(4, "0")
                    End If

                    ' PeopleSoft school codes have no leading spaces
                    If item.SchoolCode.Trim.Length > 3 Then
                        ' School codes become three characters the same way: "5" gives "005". With
                        ' account "1234", the key is "1234005".
                        schoolCodeLengthString = item.SchoolCode.Trim.Substring(0, 3)
                    Else
                        schoolCodeLengthString = item.SchoolCode.PadLeft(3, "0")
                    End If

                    schoolCode = glNumberLengthString & schoolCodeLengthString

                    If Not String.IsNullOrEmpty(priorGLNumber) Then
                        ' A case-sensitive key change closes the previous run and writes its line
                        ' before the current row is counted.
                        If Not String.Compare(schoolCode, priorGLNumber, False) = 0 Then
                            ' A negative side is moved to the other side as a positive amount:
                            ' credit -50 with debit 0 becomes debit 50 and credit 0.
                            If netCredit < 0 Then
                                netDebit += Math.Abs(netCredit)
                                netCredit = 0
                            ElseIf netDebit < 0 Then
                                netCredit += Math.Abs(netDebit)
                                netDebit = 0
                            End If

                            ' Type -1 takes the negated debit when the debit is positive,
                            ' otherwise the credit. Other types take the credit when it is
                            ' positive, otherwise the negated debit. Credit 200 with debit 50
                            ' under another type gives 200, which is flipped below to -200.
                            If accountType = -1 Then
                                If netDebit > 0 Then
                                    calculatedTotal = netDebit * (-1)
                                Else
                                    calculatedTotal = netCredit
                                End If
                            Else
                                If netCredit > 0 Then
                                    calculatedTotal = netCredit
                                Else
                                    calculatedTotal = netDebit * (-1)
                                End If
                            End If

                            ' Sign flip for the output: under type -1, a debit of 120 becomes -120
                            ' above and is written as 120.00.
                            calculatedTotal = calculatedTotal * (-1)

                            ' A run whose sides both net to zero writes nothing.
                            If Not netCredit = 0 OrElse Not netDebit = 0 Then
                                ' Build and Save Detail Line
                                _outputDataSB.AppendFormat("{0},,{1},{2},{3},{4},{5},,,{6},,,,USD,{7},,,,NORMETO{8}", priorGLNumber, _fiscalYear.Trim, _fiscalPeriod.Trim, _endDate.ToString("yyyyMMdd"), _sourceJournal, _journalNumber, "SolvaVel #" & glNumber, calculatedTotal.ToString("#0.00"), Environment.NewLine)
                            End If

                            netDebit = 0
                            netCredit = 0
                        End If
                    End If

                    '   Set Retention Values for Comparison
                    accountType = item.GlaccountType
                    ' The retained key, school code and type describe the run now open. The amount
                    ' goes to the debit side when the row's type is Debit, otherwise to credit.
                    priorGLNumber = schoolCode
                    glNumber = item.SchoolCode
                    If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        netDebit = netDebit + item.Amount
                    Else
                        netCredit = netCredit + item.Amount
                    End If

                    ' Marks that at least one row was read, so the closing line below is written
                    ' only for a non-empty summary.
                    converterDealCorrection = True
                Next

                If converterDealCorrection Then

                    '   SetUp the LAST GLNumber Posting

                    If glCrossReference.ContainsKey(priorGLNumber.ToLower) Then
                        priorGLNumber = glCrossReference(priorGLNumber.ToLower)
                    End If

                    ' The last run has no following row to trigger the break, so it is closed here
                    ' with the same normalising, selection and sign rules as in the loop.
                    If netCredit < 0 Then
                        netDebit += Math.Abs(netCredit)
                        netCredit = 0
                    ElseIf netDebit < 0 Then
                        netCredit += Math.Abs(netDebit)
                        netDebit = 0
                    End If

                    If accountType = -1 Then
                        If netDebit > 0 Then
                            calculatedTotal = netDebit * (-1)
                        Else
                            calculatedTotal = netCredit
                        End If
                    Else
                        If netCredit > 0 Then
                            calculatedTotal = netCredit
                        Else
                            calculatedTotal = netDebit * (-1)
                        End If
                    End If

                    calculatedTotal = calculatedTotal * (-1)

                    If Not netCredit = 0 OrElse Not netDebit = 0 Then
                        ' Build and Save Detail Line
                        _outputDataSB.AppendFormat("{0},,{1},{2},{3},{4},{5},,,{6},,,,USD,{7},,,,NORMETO{8}", priorGLNumber, _fiscalYear.Trim, _fiscalPeriod.Trim, _endDate.ToString("yyyyMMdd"), _sourceJournal, _journalNumber, "SolvaVel #" & glNumber, calculatedTotal.ToString("#0.00"), Environment.NewLine)
                    End If
                End If

                '   EXCLUDE GL ENTRIES for EACH SKIPPED DEPOSIT AND CREATE A SINGLE RECONCILED GL ENTRY FOR EACH deposit report to the AR_GLNumber

                '   Add GL Numbers To Each Skipped Deposit to Reverse the items out since Credit Card Deposits 
                '   shows entries against AR GL Account for Credit Card deposits.

                For Each gld As GLDepositReportSummaryInfo In _skippedDepositItems

                    ' Adds account and 4th Segment to GL Number

                    '   SetUp Active GLNumber to Process
                    If glCrossReference.ContainsKey($"{gld.GlAccountNumber.Trim.ToLower}") Then
                        ' _skippedDepositItems comes from ProcessDepositReports. Each reversed
                        ' deposit is re-keyed with the same four-plus-three formatting as the
                        ' journal rows.
                        gLAccount = glCrossReference($"{gld.GlAccountNumber.Trim.ToLower}")
                    Else
                        gLAccount = gld.GlAccountNumber
                    End If

                    If gLAccount.Trim.Length > 4 Then
                        glNumberLengthString = gLAccount.Substring(0, 4)
                    Else
                        glNumberLengthString = gLAccount.PadLeft(4, "0")
                    End If

                    ' PeopleSoft school codes have no leading spaces
                    If gld.SchoolCode.Trim.Length > 3 Then
                        schoolCodeLengthString = gld.SchoolCode.Trim.Substring(0, 3)
                    Else
                        schoolCodeLengthString = gld.SchoolCode.PadLeft(3, "0")
                    End If

                    ' The pair nets to zero: amount 300 gives a line of -300.00 on the receivables
                    ' account plus school, and a line of 300.00 on the deposit's own account plus
                    ' school.
                    gLAccount = $"{glNumberLengthString}{schoolCodeLengthString}"
                    Dim arGLAccount As String
                    ' _ar_GLNumber is already exactly four characters, so this step leaves it
                    ' unchanged.
                    If _ar_GLNumber.Trim.Length > 4 Then
                        arGLAccount = _ar_GLNumber.Substring(0, 4)
                    Else
                        arGLAccount = _ar_GLNumber.PadLeft(4, "0")
                    End If

                    arGLAccount = $"{arGLAccount}{schoolCodeLengthString}"

                    ' Build and Save Credit to AR GL Account
                    ' Build and Save Detail Line
                    _outputDataSB.AppendFormat("{0},,{1},{2},{3},{4},{5},,,{6},,,,USD,{7},,,,NORMETO{8}", arGLAccount, _fiscalYear.Trim, _fiscalPeriod.Trim, _endDate.ToString("yyyyMMdd"), _sourceJournal, _journalNumber, "SolvaVel #" & schoolCodeLengthString, (-1 * gld.Amount).ToString("#0.00"), Environment.NewLine)

                    ' Build and Save Debit
                    _outputDataSB.AppendFormat("{0},,{1},{2},{3},{4},{5},,,{6},,,,USD,{7},,,,NORMETO{8}", gLAccount, _fiscalYear.Trim, _fiscalPeriod.Trim, _endDate.ToString("yyyyMMdd"), _sourceJournal, _journalNumber, "SolvaVel #" & schoolCodeLengthString, gld.Amount.ToString("#0.00"), Environment.NewLine)
                Next

                ' The journal end marker precedes the batch end marker, mirroring the header
                ' order.
                _outputDataSB.AppendFormat("{0},{1}{2}", "@END", "JOURNAL", Environment.NewLine)
                _outputDataSB.AppendFormat("{0},{1}{2}", "@END", "BATCH", Environment.NewLine)

            Catch ex As Exception
                Throw
            End Try

        End Sub

#Region "Deposit Reports"

        ''' <summary>
        ''' Writes the cash file lines from deposit summaries for the region and dates. It leaves
        ''' out skipped accounts, sets aside reversed ones for the journal step, and writes one
        ''' quoted line per other nonzero deposit.
        ''' </summary>
        Private Sub ProcessDepositReports()

            Try
                ' Reset on each call so ProcessGeneralLedger sees only this run's reversed
                ' deposits.
                _skippedDepositItems = New List(Of GLDepositReportSummaryInfo)

                ' Load Deposit Report Summary Data
                Dim depositSummary As List(Of GLDepositReportSummaryInfo) = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

                Dim glNumberSkip As String
                Dim glNumberReverse As String
                Dim glCrossReference As Dictionary(Of String, String)

                '   Get Settings that might be present in the configuration file
                '   List GL Number that should NOT be exported from GL Accounts
                glNumberSkip = INI_SharedFileHander.RetrieveBaseValue("[DepositSkip]", "glnumskip", _iniDictionary)
                ' Both settings are optional; an empty value disables its test below.
                glNumberReverse = INI_SharedFileHander.RetrieveBaseValue("[DepositReverse]", "reverse", _iniDictionary)

                '   Initialize to Work with the most common GL Cross Reference Parameters
                '   Protects code when a GL Cross Reference is not defined
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glCrossReference = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glCrossReference = New Dictionary(Of String, String)
                End If

                '   Process all Summary Items except for those that need to be skipped
                For Each item As GLDepositReportSummaryInfo In depositSummary
                    'Get Account for the Item
                    Dim glAccount As String
                    Dim formatedGLAccount As String
                    Dim formattedSchoolCode As String

                    ' Skip GL if there is a match
                    ' Only skip if a skip value is present - prevent accidental exclusion
                    If Not String.IsNullOrEmpty(glNumberSkip) Then
                        ' Matches the raw account number exactly and case-sensitively, before any
                        ' cross-reference; a skipped row appears in neither file.
                        If item.GlAccountNumber = glNumberSkip Then
                            Continue For
                        End If
                    End If

                    ' Reverse Ledger if there is a match
                    ' Only reverse if a reverse value is present
                    If Not String.IsNullOrEmpty(glNumberReverse) Then
                        ' Tested after the skip test, so an account matching both settings is
                        ' skipped, not reversed. Reversed rows are kept even when their amount is
                        ' zero.
                        If item.GlAccountNumber = glNumberReverse Then
                            _skippedDepositItems.Add(item)
                            Continue For
                        End If
                    End If

                    '   Only Process items that have posting amounts
                    If Not item.Amount = 0 Then

                        '   SetUp Active GLNumber to Process
                        If glCrossReference.ContainsKey($"{item.GlAccountNumber.Trim.ToLower}") Then
                            ' Reached only for nonzero amounts. Cross-referencing and formatting
                            ' follow the journal rules: four characters for the account and three
                            ' for the school.
                            glAccount = glCrossReference($"{item.GlAccountNumber.Trim.ToLower}")
                        Else
                            glAccount = item.GlAccountNumber
                        End If

                        '   Resulting GL Numbers
                        If glAccount.Trim.Length > 4 Then
                            formatedGLAccount = glAccount.Substring(0, 4)
                        Else
                            formatedGLAccount = glAccount.PadLeft(4, "0")
                        End If

                        ' PeopleSoft school codes have no leading spaces
                        If item.SchoolCode.Trim.Length > 3 Then
                            formattedSchoolCode = item.SchoolCode.Trim.Substring(0, 3)
                        Else
                            formattedSchoolCode = item.SchoolCode.PadLeft(3, "0")
                        End If

                        glAccount = formatedGLAccount

                        ' The department is the three-character school code padded right with
                        ' zeros to five: "005" gives "00500". Each line quotes the account, the
                        ' post date as MM/dd/yyyy, the journal number, the receivables account,
                        ' the department, "Deposit Report #" plus the deposit number, and the
                        ' negated amount with default Decimal formatting rather than "#0.00".
                        Dim formattedDepartment As String = formattedSchoolCode.PadRight(5, "0"c)

                        ' Build and Save Detail Line
                        _outputDataSB.AppendFormat("""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}"",""{6}""{7}", glAccount, item.PostDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), _journalNumber, _ar_GLNumber, formattedDepartment, "Deposit Report #" & item.SchoolDepositNumber, item.Amount * (-1), Environment.NewLine)

                    End If

                Next

            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Parses _optionalData as three slash-separated numbers (journal number, fiscal year and
        ''' fiscal period), then fills the source journal and the receivables account. Every failure
        ''' throws an exception that ProcessExtract passes to its caller before any file is written.
        ''' </summary>
        Private Sub LoadOptionalDataForGl()

            If _optionalData Is Nothing Then
                Throw New ArgumentException("Missing Journal Number, Fiscal Year and Fiscal Period")

            Else
                ' VB Split keeps empty parts, so "1234//5" still yields three tokens but then
                ' fails the numeric test.
                Dim optionalDataTokens As String() = Split(_optionalData, "/")

                If optionalDataTokens.Length = 3 Then
                    _journalNumber = optionalDataTokens(0)
                    _fiscalYear = optionalDataTokens(1)
                    _fiscalPeriod = optionalDataTokens(2)

                    ' Validate that they are numbers
                    If Not IsNumeric(_journalNumber) OrElse Not IsNumeric(_fiscalYear) OrElse Not IsNumeric(_fiscalPeriod) Then
                        Throw New ArgumentException("Journal Number, Fiscal Year and Fiscal Period must be numeric values separated by a /. For example 2000/2012/13.")
                    End If

                    ' Validate ranges
                    If Int32.Parse(_journalNumber) < 1000 OrElse Int32.Parse(_journalNumber) > 9999 Then
                        Throw New ArgumentException("The Journal Number MUST BE between 1000 and 9999.")
                    End If

                    ' The fiscal year must be within one year of the current year: if the clock is
                    ' in year Y, only Y-1, Y and Y+1 pass.
                    If Int32.Parse(_fiscalYear) < Year(Now) - 1 OrElse Int32.Parse(_fiscalYear) > Year(Now) + 1 Then
                        Throw New ArgumentException("The Fiscal Year MUST BE between " & Year(Now) - 1 & " and " & Year(Now) + 1 & ".")
                    End If

                    ' Period 13 is accepted; 0 and 14 are not.
                    If Int32.Parse(_fiscalPeriod) < 1 OrElse Int32.Parse(_fiscalPeriod) > 13 Then
                        Throw New ArgumentException("The Fiscal Period MUST BE between 1 and 13.")
                    End If
                Else
                    Throw New ArgumentException("Journal Number, Fiscal Year and Fiscal Period not properly formated. Journal Number, Fiscal Year and Fiscal Period must be numeric values separated by a /. For example 2000/2012/13.")
                End If
            End If

            '       SOURCE JOURNAL Pull from INI File and Validate
            If _iniDictionary.ContainsKey("[SourceJournal]") Then
                _sourceJournal = INI_SharedFileHander.RetrieveBaseValue("[SourceJournal]", "sj", _iniDictionary)
            Else
                _sourceJournal = Nothing
            End If
            ' A missing section or a blank value gives "JE". Any other value must be exactly two
            ' characters after trimming, and the untrimmed value is kept.
            If _sourceJournal Is Nothing OrElse _sourceJournal.Trim.Length = 0 Then
                _sourceJournal = "JE"
            ElseIf Not _sourceJournal.Trim.Length = 2 Then
                Throw New ArgumentException("The [SourceJournal] setting in the configuration file must have a length of 2.")
            End If

            ' The region option holds the account's id as text, and Int32.Parse throws on
            ' non-numeric text. The loaded account number is cut or padded to four characters:
            ' "12000" gives "1200" and "45" gives "0045".
            Dim regionGLAccountId As String = OptionsRegion.Load_Value_ByDescriptionRegion("GL_AR_Account", _regionId)
            Dim glAccount As New GLAccount
            glAccount.GLAccountId = Int32.Parse(regionGLAccountId)
            glAccount.Load()
            _ar_GLNumber = glAccount.GLAccountNumber.Trim
            If _ar_GLNumber.Trim.Length > 4 Then
                _ar_GLNumber = _ar_GLNumber.Substring(0, 4)
            Else
                _ar_GLNumber = _ar_GLNumber.PadLeft(4, "0")
            End If


        End Sub

        ''' <summary>
        ''' Every row with a negative account id or a bank-account id gets _ar_GLNumber as its
        ''' account number, so this must run after LoadOptionalDataForGl. ProcessGeneralLedger then
        ''' cross-references and groups these rows under that number.
        ''' </summary>
        Private Sub PreProcessGlData(ByRef gLData As List(Of GLJournalSummaryInfo))

            ' Get List of Bank Account GLNumbers
            ' These GL Numbers need to be updated to AR_GLNumber since the cash is flowing into the bank account GL
            Dim bankAccountGLNumbers As List(Of Integer) = Data.Collections.BankAccountGLList.GetListOfBankAccountGLNumbers

            ' Update Account Number to AR_GLNumber if the GLNumber equals -1 (Deposit) or a Bank Account GLNumber
            For Each item In gLData
                If item.GlaccountID < 0 OrElse bankAccountGLNumbers.Contains(item.GlaccountID) Then
                    item._glAccountNumber = _ar_GLNumber
                End If
            Next

        End Sub

#End Region

#Region "Operations"

        ''' <summary>
        ''' Fills the named worksheet: confirm the workbook exists, lock the form's controls, open
        ''' the sheet, refuse read-only workbooks, gather and load the operations data, then save
        ''' and mark the run completed. Each handled failure shows an error box and returns instead
        ''' of throwing.
        ''' </summary>
        Private Sub ProcessOperations()

            ' Check to Make Sure that the Workbook Exists otherwise send out error and return
            Try
                ' The throw is caught just below and turned into an error box, so a missing
                ' workbook does not reach ProcessExtract's caller.
                If Not System.IO.File.Exists(_extractFilePath) Then
                    Throw New ArgumentException($"Excel Workbook {_extractFilePath} does not exist.")
                End If
            Catch ex As Exception
                Dim workMessage As String = $"{ex.Message}"
                ShowMessageBoxErr(workMessage, "Excel Workbook Not Found")
                Exit Sub
            End Try

            Dim excelApp As Excel.Application = Nothing
            Dim excelwb As Excel.Workbook = Nothing
            Dim excelws As Excel.Worksheet = Nothing

            ' At start of Operations Module Initialize the Progress Bar
            _parentForm.PB_Ops.Visible = True
            ' The progress bar starts at 0 and moves to 5 once the workbook is open.
            _parentForm.PB_Ops.Value = 0

            ' Disable Command Buttons, Combo Boxes so that the User cannot start another process
            _parentForm.BtnExit.Enabled = False
            ' Exit, Start and both combo boxes are disabled so a second run cannot be started
            ' while this one works.
            _parentForm.BtnStart.Enabled = False
            _parentForm.Cbx_PeriodEndingDate.Enabled = False
            _parentForm.Cbx_Regions.Enabled = False

            ' When the sheet cannot be opened, the method ends without saving or setting
            ' _opsCompleted.
            If EtlSharedOpsClass.OpenExcelWorkSheet(excelApp, excelwb, excelws, _extractFilePath, _workSheetName) Then

                ' Progress Bar to show Workbook is now Open
                _parentForm.PB_Ops.Value = 5

                ' A read-only workbook cannot take the results, so the COM objects are released
                ' and the run stops.
                If excelwb.ReadOnly Then
                    _parentForm.Cursor = Cursors.Default
                    Dim message As String = $"Unable to continue since this Excel Workbook is currently in a Read Only state.{System.Environment.NewLine}This indicates the file is currently in use or has had the Read Only File Attribute set.{System.Environment.NewLine}"
                    ShowMessageBoxErr(message, "Read Only Excel Workbook")
                    EtlSharedClass.CleanupExcelComObjectAfterError(excelApp, excelwb, excelws)
                    Return
                End If

                '   Build Operations Dictionary and load it into the Excel sheet
                Try
                    Dim opsDictionary As New Dictionary(Of String, Dictionary(Of String, String))

                    _parentForm.LblProgress.Text = "Validating "
                    ' DoEvents lets the form repaint the label before the long work that follows.
                    Application.DoEvents()

                    GetOperationData(opsDictionary)

                    ' Any exception from gathering or loading is shown, the COM objects are
                    ' released, and nothing is saved.
                    EtlSharedOpsClass.LoadExcelSheet(excelws, opsDictionary, _regionId, _parentForm)

                Catch ex As Exception
                    ShowMessageBoxErr(ex.Message, "Error Loading Operations Data")
                    EtlSharedClass.CleanupExcelComObjectAfterError(excelApp, excelwb, excelws)
                    Return
                End Try

                ' Save Worksheet Changes and Cleanup
                EtlSharedOpsClass.SaveExcelWorkSheet(excelApp, excelwb, excelws, _extractFilePath)
                ' Set only after SaveExcelWorkSheet returns; an exception from saving leaves it
                ' False and propagates to the caller.
                _opsCompleted = True

            End If

        End Sub

        ''' <summary>
        ''' Runs three steps in sequence: shared dictionaries are initialised, then school and
        ''' region rows are added, then the generic data that fills them. A failure is rethrown as a
        ''' new Exception whose message carries only the original message text.
        ''' </summary>
        Private Sub GetOperationData(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
            Try

                _parentForm.LblProgress.Text = "Validating"
                Application.DoEvents()

                EtlSharedOpsClass.InitializeOperationsSharedDictionaries()

                ' Load the Rows for Schools and Regions
                EtlSharedOpsClass.LoadSchoolsAndRegionsRows(opsDictionary, _startDate, _endDate)

                '       Load Schools, Classrooms, Enrollment and Meal Counts
                EtlSharedOpsClass.LoadOperationGenericData(opsDictionary, _iniDictionary, _regionId, _startDate, _endDate, EtlSharedClass.UserId, _parentForm)

            Catch ex As Exception
                Throw New Exception($"Error gathering Generic Operations Data.{System.Environment.NewLine}Error message: {ex.Message}")
            End Try
        End Sub


#End Region

#Region "Shared Validation Routines"

        ''' <summary>
        ''' Modal information box with a single OK button.
        ''' </summary>
        Private Sub ShowMessageBoxInfo(message As String, caption As String)
            MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub
        ''' <summary>
        ''' Modal error box with a single OK button.
        ''' </summary>
        Private Sub ShowMessageBoxErr(message As String, caption As String)
            MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub


#End Region

    End Class
End Namespace
