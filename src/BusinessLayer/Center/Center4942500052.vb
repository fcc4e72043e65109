Imports System.Collections.ObjectModel
Imports CorporateV10.Data
Imports System.ComponentModel
Imports CorporateV10.Support
Imports System.Text


Namespace BusinessLayer.Center

    ''' <summary>
    ''' Builds either a payroll or a general ledger export for one region and date range and writes
    ''' it to a single file at folder\filename.
    ''' </summary>
    Friend NotInheritable Class Center4942500052

        'Fields
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _extractFilePath As String = ""

        Private ReadOnly _targetUsage As UsageContent
        Private ReadOnly _startDate As DateTime = #01/01/1900#
        Private ReadOnly _endDate As DateTime = #01/01/1900#
        Private ReadOnly _regionId As Integer
        Private _outputDataSb As StringBuilder
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))


        'PayRollStuff
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        Private _schoolsDict As Dictionary(Of Integer, School)


        'Constructor
        Public Sub New()

        End Sub


        ''' <summary>
        ''' Schools are loaded once here. Every SchoolID met later must be in this dictionary, or
        ''' the lookups throw KeyNotFoundException. Omitted dates default to 1900-01-01.
        ''' </summary>
        Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As DateTime = #01/01/1900#, Optional ByVal endDate As DateTime = #01/01/1900#, Optional ByVal regionid As Integer = 0)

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
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Catch ex As Exception
                ' A bare Throw rethrows with the original stack trace.
                Throw
            End Try
        End Sub

        'Methods
        Public Sub ProcessExtract()

            Try

                ' The initial capacity is one million characters; the builder still grows past it
                ' if needed.
                _outputDataSb = New StringBuilder(1000000)

                If _targetUsage = UsageContent.Payroll Then

                    ' A new dictionary for each payroll run keeps errors from an earlier run out
                    ' of this report.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()

                    ProcessPayroll()

                ElseIf _targetUsage = UsageContent.General_Ledger Then

                    ProcessGeneralLedger()
                    ' The blank line separates the ledger section from the deposit section in the
                    ' same file.
                    _outputDataSb.Append(Environment.NewLine)
                    ProcessDepositReports()

                    If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                        MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath), "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    End If
                    ' Runs whether or not the save reported success. The limit is set to the day
                    ' after _endDate, so an end date on the 31st of a 31-day month gives the 1st
                    ' of the next month.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)

                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Loads and filters time cards, then validates pay code mappings and employee keys. Any
        ''' error writes an error report and stops; otherwise it writes the payroll lines.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                'Used to prevent saving and viewing output when error are present
                Dim errorsPresent As Boolean

                'get timecard data for this payroll extract file
                Dim timeCardSummaryList = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)

                'Before starting a possibly time consuming payroll extract
                'The Rules for creating a record
                'Take into account setting in the CorporateV10.txt file

                'Remove all TimeCards with home or work code that coincide with a [PayrollSkip] settings

                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummaryList, _iniDictionary)

                'Insure we have timecard records to process
                If timeCardSummaryList.Count = 0 Then
                    ' With no time cards nothing is written, not even an error report.
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                'The IniDictionary has the PayrollRegion setting that defines how the employeekey field
                ' is to be used to link with the zalnevelID elements.

                'This Region renames two payroll output columns that can be
                'rename through th use of the IniDictioinary Below

                'rename any "ST" or "OT" paycode names in the [PayCodeST] & [PayCodeOT]  Sections of the CorporateV10.txt file.
                ' The default is a completely blank cell value

                'rename lunch for positive pay purposes

                'Section to be added to the iniDictionary part of the CorporateV1.txt
                'with the value formONE replaced with the actual PayCode names form the PayCodeTABLE
                '
                '[PayCodeST]
                'FormONE="..."
                '
                '[PayCodeOT]
                'FormONE="Pay Code Name TWO"
                '
                '[PayCodeONE]
                'FormONE="LUNCH"


                'With the Payroll Extract process we will need several data dictionaries of data;
                'we will also need to get the specific [PayrollRegion] KEY from the CorporateV10.txt file to determine
                ' how to link the ZalnevelPersonID and the employee ID form the payroll file.
                'In all cases we will use the PersonID elements(s) from the TimeCardSummary as our primary data file.
                'We us PersonID as our link to all other data collections that will match the PersonID element


                'Data Collection Dictionaries involved in this process include the following:
                'Employee/Person SSN
                'SSN -> Key via CorporateV10.txt import file to link PersonID and SSN for UDF carrying ZalnevelID's
                'SSN -> Key -> via Payroll Import file Key from the data load CorporateV10.txt file
                'PayCode information


                'First task is to determine what the Payroll Region Key is
                Dim payIdKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", $"employeekey", _iniDictionary)
                ' Without an employeekey the run stops before any validation or output.
                If payIdKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                'Next we need to determine if the PayCode information needed for this payroll run is
                'present and correct in the CorporateV10.txt file.  We have 3 paycodes elements to consider

                'Initiate flag to suppress a csv file generation when we have ZalnevelPersonID errors.
                Dim usingUdfFlag As Boolean = False

                'Astract PayCode information into page level data dictionaries

                Dim payCodeDict As Dictionary(Of Integer, PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary

                'Create paycode elements to test for rename values in the [PayCodeST] or [PayCodeOT] sections of the CorporateV10.txt file
                Dim primaryPayCodeName As String
                Dim stPayCodeName As String
                Dim otPayCodeName As String

                'Add a PayCode Errors section to accumulate any PayCode NameErrors
                For Each item In timeCardSummaryList
                    ' Throws KeyNotFoundException if a time card's pay code is not in the pay code
                    ' table. Mapping sections are looked up by the lower-cased pay code name, so
                    ' their keys must be lower case.
                    primaryPayCodeName = payCodeDict(item.Paycode).PayCodeName.Trim
                    stPayCodeName = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", primaryPayCodeName.ToLower, _iniDictionary).Trim
                    otPayCodeName = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", primaryPayCodeName.ToLower, _iniDictionary).Trim

                    ' A missing mapping only counts when that hour type is non-zero. The loop does
                    ' not stop at the first error, so one run reports every missing ST and OT
                    ' mapping.
                    If item.STHours <> 0 And stPayCodeName.Length = 0 Then
                        'Add EtlPayrollError
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, item.PersonName, $"Pay Code ST {primaryPayCodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        ' Errors only set the flag here. Processing stops after all checks, so the
                        ' error report lists every problem at once.
                        errorsPresent = True
                    End If
                    If item.OTHours <> 0 And otPayCodeName.Length = 0 Then
                        'Add EtlPayrollError
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, item.PersonName, $"Pay Code OT {primaryPayCodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        errorsPresent = True
                    End If
                Next


                'Now that we have tested for needed PayCodeData we can move on
                'To the actual remapping of payroll data dictionaries

                'Lets check that data source of the elements that link id information
                'To payroll Id information

                Dim personSsnUdfDict As Dictionary(Of Integer, SSN_Key)

                'Get the appropriate dictionary sources based upon PayrollRegion settings in CorporateV10.txt
                ' Note payIdKey variable was set earlier in this procedure.
                If String.Compare(payIdKey.Trim, "ZalnevelSSN", True) <> 0 Then

                    'We are here because we have determined that the 'key' that joins ZalnevelPersonID
                    'And the payroll file key is NOT via SSN.  SSN's are used for a primary link, but
                    'the rules of the EtlDataLoad and Culture of Corporate V10 is stronger; to use SSN's
                    'with caution, hush-hush.  Data Security should prevent SSN's from being exposed
                    'on import load files.

                    'Extract information from the Timecard Summary Table to create our dictionary
                    If String.Compare(payIdKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        ' "ZalnevelIDNum" builds the key from the time card data. Any other value
                        ' other than "ZalnevelSSN" is passed on as the name of the person UDF to
                        ' read.
                        personSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummaryList)
                    Else
                        'Extract information from the person udf structure
                        personSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(payIdKey, timeCardSummaryList)

                    End If

                    'Set indicator for payroll output section
                    usingUdfFlag = True

                    'there should be not errors in the presentation of our UDF information
                    'The odds are that we will ALWAYS have formatting errors in the UDF population process
                    'This is a source of CONSTANT trouble
                    'For that reason we now have ZalnevelPersonIDErrors... I hate when this happens.


                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(payIdKey,
                                                                             personSsnUdfDict,
                                                                              _schoolsDict,
                                                                              _payrollErrorDict,
                                                                              1000) Then
                        errorsPresent = True
                    End If

                    'Also need to see if id data is in the CorporateV10.txt file needs to be verified as well.
                    'Since we recieve payroll files with ssn numbers we need to see if [PayrollUsage]
                    'informationneeds to be called upon to verify Payroll SSN and returned SSN

                    'First we need to determine if the IniDictionary has a 'verifyfile' KEY
                    Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", $"verifyfilepath", _iniDictionary).Trim

                    'See if verify file path is present
                    If verifyFilePath.Trim.Length > 0 Then

                        'test if a path exists to the import verify file
                        If Not IO.File.Exists(verifyFilePath) Then
                            ' This abort writes no error report, even if errors were already
                            ' collected above.
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If

                        'load a dictionary with the EtlDataLoad verify file data

                        'First ensure that we have no SSN errors in personSsnUdfDict
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfDict,
                                                                                     _schoolsDict,
                                                                                     _payrollErrorDict) Then
                            errorsPresent = True
                        End If

                        Dim personSsnKeyDict As New Dictionary(Of String, String)
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(personSsnKeyDict, verifyFilePath, _payrollErrorDict, payIdKey) Then
                            errorsPresent = True
                        End If

                        'cleanup UDF errors in UDF information (GOD HELP US);  keep your eyes open 'cause this gonig to happen


                        If EtlSharedPayrollClass.ValidateUdfFileData(payIdKey,
                                                                     timeCardSummaryList,
                                                                     personSsnKeyDict,
                                                                     personSsnUdfDict,
                                                                     _schoolsDict,
                                                                     _payrollErrorDict,
                                                                     "-") Then
                            errorsPresent = True
                        End If


                    End If

                Else
                    'placeholder;  What to do if we identify employees based up SSN
                    'This option is set in the payroll region setting
                    'Example [PayrollRegion200]
                    'employeekey = "ZalnevelSSN"

                    personSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(payIdKey, timeCardSummaryList)

                    'The primary link information between zalnevelID and payroll id is the employeeKey;
                    'at some point some SSN data (an udf in most cases) is loaded into the personudf struture in a parallel data table
                    'with the key identification information

                    'SSNudf process is one of the greatest souces of PAIN in ZalnevelID issues
                    'NULL, double entries, wrong format.  However, the SSN-udf group of data NEEDS to have the premier place
                    'In terms of personal identification.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(
                        personSsnUdfDict,
                        _schoolsDict,
                        _payrollErrorDict) Then
                        errorsPresent = True
                    End If
                End If

                'Critical error checks completed
                'Before we complete the timecardSummary and export SSN information
                'we need to see if any MAKE STOPPING errors were encountered
                If errorsPresent Then

                    ' The error report goes to the same path the payroll file would use, so a
                    ' failed run leaves an error report there instead of payroll data.
                    Dim errorMessage = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorMessage)

                    Exit Sub

                End If

                'Update timeCard summary so it has both St and Ot hours by PayCode
                'Not Performed in original CC5192100001
                timeCardSummaryList = PreProcessTimeCards(timeCardSummaryList, payCodeDict, _iniDictionary)

                'BuildPayrollOutputFile
                'List Of String
                'Take into account EtlDataLoad Payroll Region ini settings
                Dim payrollData = BuildPayrollOutputFile(timeCardSummaryList, personSsnUdfDict, usingUdfFlag, _iniDictionary, _schoolsDict)

                ' Each line already ends with a newline, so no separator is added here.
                For Each item In payrollData
                    _outputDataSb.AppendFormat("{0}", item)
                Next

                If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                    MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Splits each time card into an ST-only row and an OT-only row, each tagged with its
        ''' mapped output pay code, then merges rows that share person, employee school, primary
        ''' school, school and output code. Example: code A with ST 6 and code B with ST 2, both
        ''' mapped to the same ST name, give one row with ST 8. If a code's ST and OT names are
        ''' equal, its two rows merge into one row carrying both hours.
        ''' </summary>
        Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, PayCode), iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) As BindingList(Of TCSummaryHoursByPayCodeItem)


            Dim primaryPayCodeName As String
            Dim stPayCodeName As String
            Dim otPayCodeName As String


            Dim preProccesedList As BindingList(Of TCSummaryHoursByPayCodeItem) = New BindingList(Of TCSummaryHoursByPayCodeItem)
            'isssue 1 create two timeCard items for each payCode ST and OT
            For Each item In timeCardSummary

                primaryPayCodeName = paycodesDict(item.Paycode).PayCodeName.Trim
                stPayCodeName = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", primaryPayCodeName.ToLower, iniDictionary).Trim
                otPayCodeName = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", primaryPayCodeName.ToLower, iniDictionary).Trim

                'Create A ST element
                'prevented creation of hours 0 items
                If item.STHours <> 0 Then
                    ' A zero-hour side is skipped, so only non-zero rows enter the merge.
                    Dim stItem As New TCSummaryHoursByPayCodeItem
                    stItem.DepartmentID = item.DepartmentID
                    stItem.PersonID = item.PersonID
                    stItem.Paycode = item.Paycode
                    stItem.SecondaryPayCode = stPayCodeName
                    stItem.STHours = item.STHours
                    stItem.OTHours = 0
                    stItem.EmployeeSchoolID = item.EmployeeSchoolID
                    stItem.PersonName = item.PersonName
                    stItem.SchoolID = item.SchoolID
                    stItem.PrimarySchoolID = item.PrimarySchoolID
                    stItem.WorkArea = item.WorkArea
                    preProccesedList.Add(stItem)
                End If

                'Create an Ot element
                If item.OTHours <> 0 Then
                    Dim otItem As New TCSummaryHoursByPayCodeItem
                    otItem.DepartmentID = item.DepartmentID
                    otItem.PersonID = item.PersonID
                    otItem.Paycode = item.Paycode
                    otItem.SecondaryPayCode = otPayCodeName
                    otItem.STHours = 0
                    otItem.OTHours = item.OTHours
                    otItem.EmployeeSchoolID = item.EmployeeSchoolID
                    otItem.PersonName = item.PersonName
                    otItem.SchoolID = item.SchoolID
                    otItem.PrimarySchoolID = item.PrimarySchoolID
                    otItem.WorkArea = item.WorkArea
                    preProccesedList.Add(otItem)
                End If

            Next

            'Compact like SchoolCodes by SchoolID_EmployeeSchoolID_SecondaryPayCode
            '                       That was created in the last step using this method
            ' Create a dictionary to hold consolidated paycodes by school id, and secondaryPaycode
            ' When duplicates are encountered appropriate change the ST and OT values of the duplicate item.
            Dim compDict = New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
            Dim compKey As String
            For Each item In preProccesedList
                ' The key uses SecondaryPayCode rather than Paycode, so different primary pay
                ' codes mapped to the same output name merge into one row. DepartmentID and
                ' WorkArea are not in the key, so a merged row keeps those of the first item
                ' added.
                compKey = $"{item.PersonID}_{item.EmployeeSchoolID}_{item.PrimarySchoolID}_{item.SchoolID}_{item.SecondaryPayCode}"
                If compDict.ContainsKey(compKey) Then
                    ' This adds into the copy made above, never into an input item, so the
                    ' caller's list keeps its original hours. Hours of opposite sign can cancel to
                    ' 0; such rows are still returned, and BuildPayrollOutputFile writes no line
                    ' for them.
                    compDict(compKey).STHours += item.STHours
                    compDict(compKey).OTHours += item.OTHours
                Else
                    compDict.Add(compKey, item)
                End If
            Next

            'Now we have a new value based ST & OT that has both 0 and non-zero  values added form all other same secondaryPayCode values

            'The result each running total has repressed differently, sometimes creating a lot of 0 value elements.
            Dim returnList As New BindingList(Of TCSummaryHoursByPayCodeItem)
            For Each kvp In compDict
                returnList.Add(kvp.Value)
            Next

            Return returnList

        End Function

        ''' <summary>
        ''' Fills importSsnKeyDictionary from the verify file, mapping SSN to employee key. Returns
        ''' True when any duplicate SSN or key was found; duplicates are recorded in errorDict
        ''' rather than thrown.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                                                                   ByVal filePath As String,
                                                                   ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                                   ByVal employeeKey As String) As Boolean

            Dim payrollIssuesExist As Boolean

            'Example Import Verify File Format
            ' Single Space Separates SSN and AlternatID Key
            ' "123-123-1234" "000000000999999"

            Dim rgx = New System.Text.RegularExpressions.Regex("\s+")

            'create a list that we can use to test for duplicate Employee Keys
            Dim employeeKeyList As New List(Of String)

            Using inputStream As New IO.StreamReader(filePath)
                Try

                    Do While inputStream.Peek <> -1

                        ' Runs of whitespace collapse to one space before the split. Tokens past
                        ' the second are ignored, lines with fewer than two tokens are skipped,
                        ' and quote characters stay part of the values. Leading whitespace is
                        ' trimmed first.
                        Dim nextBatchValue = Split(rgx.Replace(inputStream.ReadLine(), " ").Trim, " ")

                        If nextBatchValue.Length > 1 Then

                            Dim ssn As String = nextBatchValue(0)
                            Dim empKey As String = nextBatchValue(1)

                            ' The first occurrence of an SSN is kept and later ones are only
                            ' reported. The match is exact and case-sensitive.
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                payrollIssuesExist = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empKey, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, empKey)
                            End If

                            'check if key entry is in 
                            If employeeKeyList.Contains(empKey.Trim) Then
                                payrollIssuesExist = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empKey, $"{employeeKey} {empKey} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                employeeKeyList.Add(empKey.Trim)
                            End If

                        End If

                    Loop
                Catch ex As Exception
                    Throw
                Finally
                    inputStream.Close()
                End Try
            End Using
            Return payrollIssuesExist
        End Function

        ''' <summary>
        ''' Produces the sorted payroll lines. useUdf selects Key or SSN as the employee id column.
        ''' </summary>
        Private Function BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                                ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), useUdf As Boolean,
                                                ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                schoolsDict As Dictionary(Of Integer, School)) As List(Of String)

            'Values that are now changeable through setting in [PayrollRegionX] setting in the CorporateV10.txt file
            '1. Use SSN or <EmployeeKey>
            '2. 2ndPaycode name for StandardHours and OvertimeHours paycodes
            '3.  Department prefix info Region A B C D ... info as removed
            '4.  School Coding by  Changed to a SchoolID and SchoolCode value will
            '   always be from the CorporateV10.txt file
            '
            'School Code Arrangement is N/A


            'Region Name, SchoolName&Code are processed in the intial primary CorporateV10.text processing

            'Method return list of string elements
            Dim returnList As New List(Of String)
            Dim schoolCode As String

            'The shape for output uses this file structure
            '1. If using EmployeeKey into payroll file set the PayrollSSNOrKey element to EmployeeKey
            '2. IF using SSN into payroll file set the PayrollSSNOrKey element to SSN
            '3 & 4 are now accounted for when the Script columns are ordered;  we just need to see that we get them correct

            '5. 2ndPayCodeName = primaryPaycode value from DB translated via IniDictionary to complete the right output value
            '6. Total Hours for timecard item for two separate paycode entries
            '7. Schole A-Z =
            '8. We use the +1 to acees the next element in the header column array


            ''Process setting  paycodes for Overtime items
            ''The element is reversed depending on CorporateV10.txt settings
            For Each item In timeCardSummary
                'Accommodate the [SchoolCode] setting in the CorporateV10.txt file

                schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower, iniDictionary).Trim
                ' The [SchoolCode] section can rename a school, looked up by its lower-cased code.
                ' A missing or blank entry falls back to the school's own code.
                If schoolCode.Trim.Length = 0 Then
                    schoolCode = schoolsDict(item.SchoolID).Code.Trim
                End If

                If useUdf Then
                    ' Each non-zero hour type gives one quoted six-column line: id, output pay
                    ' code, empty, hours, empty, school code. FormatNumber uses the current
                    ' culture with grouping, so 1234.5 becomes "1,234.50" in a US culture; the
                    ' quotes keep that comma inside the field. Throws if the person is missing
                    ' from personSsnudfDict.
                    If item.STHours <> 0 Then returnList.Add(String.Format("""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}""{6}", personSsnudfDict(item.PersonID).Key.Trim, item.SecondaryPayCode, "", FormatNumber(item.STHours, 2), "", schoolCode, Environment.NewLine))
                    If item.OTHours <> 0 Then returnList.Add(String.Format("""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}""{6}", personSsnudfDict(item.PersonID).Key.Trim, item.SecondaryPayCode, "", FormatNumber(item.OTHours, 2), "", schoolCode, Environment.NewLine))
                Else
                    If item.STHours <> 0 Then returnList.Add(String.Format("""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}""{6}", personSsnudfDict(item.PersonID).SSN.Trim, item.SecondaryPayCode, "", FormatNumber(item.STHours, 2), "", schoolCode, Environment.NewLine))
                    If item.OTHours <> 0 Then returnList.Add(String.Format("""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}""{6}", personSsnudfDict(item.PersonID).SSN.Trim, item.SecondaryPayCode, "", FormatNumber(item.OTHours, 2), "", schoolCode, Environment.NewLine))
                End If
            Next


            'Bring the entire file into an order that will make payroll checking easier to maniplate.
            'Set up for GROUP BY & ORDER to make cut/paste process to EXEL a snap
            returnList.Sort()

            ' The list was sorted with the default string comparer, so lines group by employee id
            ' and then by output pay code.
            Return returnList

        End Function

        ''' <summary>
        ''' Writes one tab-separated line per GL account with its debit and credit totals. It is a
        ''' control break over rows that the query must return grouped by account.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try

                Dim results = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim prevGlAccountNumber = ""


                Dim glXref As Dictionary(Of String, String)
                ' A missing or empty [GLAcctCrossRef] section leaves an empty map, so every
                ' account keeps its composed number.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                    glXref = _iniDictionary.Item("[GLAcctCrossRef]")

                Else
                    glXref = New Dictionary(Of String, String)

                End If

                Dim debitAmount As Decimal
                Dim creditAmount As Decimal
                Dim prevRegionString As String = String.Empty
                Dim prevSchoolName As String = String.Empty
                Dim prevGlNumber As String = String.Empty
                Dim hasEntries As Boolean = False

                _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, vbTab)
                For Each entry In results

                    Dim glAccountNumber As String
                    glAccountNumber = $"{entry.RegionCode}.{entry.SchoolCode}.{entry.GlAccountNumber}"


                    ' Groups close when the composed region.school.gl number changes, compared
                    ' case-insensitively. A change of region or school also closes a
                    ' group, so the results must already be ordered with each account's rows
                    ' adjacent. The first row never flushes because prevGlNumber is still empty.
                    If Not String.IsNullOrEmpty(prevGlNumber) AndAlso String.Compare(glAccountNumber, prevGlAccountNumber, True) <> 0 Then

                        ' The cross reference is looked up by the lower-cased "region.school.gl"
                        ' string of the group being closed. When an account has no entry, it is
                        ' written under that composed string.
                        If glXref.ContainsKey(prevGlAccountNumber.ToLower) Then
                            prevGlAccountNumber = glXref.Item(prevGlAccountNumber.ToLower)
                        End If

                        'Process accounts when the cross reference number has been processed by Zalnevel and when it is  not
                        If creditAmount < 0 Then
                            ' A negative net moves to the other column. Example: credits summing
                            ' to -50 are written as debit 50 and credit 0. Debits and credits are
                            ' not netted against each other: debit 100 and credit 30 are both
                            ' written.
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = 0
                        ElseIf debitAmount < 0 Then
                            creditAmount += Math.Abs(debitAmount)
                            debitAmount = 0
                        End If

                        ' Accounts whose totals are both zero produce no line.
                        If creditAmount <> 0 OrElse debitAmount <> 0 Then
                            ' "#0000000000000000.00" pads to at least 16 integer digits. Example:
                            ' 1234.5 is written as 0000000000001234.50. The decimal separator
                            ' follows the current culture.
                            _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", prevRegionString, prevSchoolName, prevGlAccountNumber, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)

                        End If


                        'reset info
                        debitAmount = 0
                        creditAmount = 0
                    End If
                    ' The previous-row values are updated only after the flush, so the flushed
                    ' line carries the labels of the group that just ended.
                    prevGlAccountNumber = glAccountNumber

                    prevGlNumber = entry.GlAccountNumber
                    prevRegionString = entry.RegionCode
                    prevSchoolName = entry.SchoolCode

                    ' Only an account type of -1 counts as a debit; every other value adds to
                    ' credits.
                    If entry.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitAmount += entry.Amount
                    Else
                        creditAmount += entry.Amount
                    End If

                    hasEntries = True
                Next

                ' The last group is flushed here with the same steps as inside the loop; keep the
                ' two in step. With no rows, only the header is written.
                If hasEntries Then

                    'Process last account
                    If glXref.ContainsKey(prevGlAccountNumber.ToLower) Then
                        prevGlAccountNumber = glXref.Item(prevGlAccountNumber.ToLower)
                    End If

                    'Process accounts when the cross reference number has been processed by Zalnevel and when it is  not
                    If creditAmount < 0 Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0
                    ElseIf debitAmount < 0 Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0
                    End If

                    If creditAmount <> 0 OrElse debitAmount <> 0 Then
                        _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", prevRegionString, prevSchoolName, prevGlAccountNumber, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                    End If


                End If


            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one tab-separated line per deposit row with no totals. The cross reference is
        ''' applied to each row the same way as for the ledger. "dd MMM yyyy" uses the current
        ''' culture's month abbreviation.
        ''' </summary>
        Private Sub ProcessDepositReports()

            Try


                Dim results = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)


                Dim glXref As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                    glXref = _iniDictionary.Item("[GLAcctCrossRef]")

                Else
                    glXref = New Dictionary(Of String, String)

                End If

                'Total GL Details by date in here. Could be 30-70K records that take 2.5 seconds to get from db in Category3

                'Use a stringbuilder loop here to add to the output stringbuilder.
                _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, vbTab)

                For Each entry In results

                    Dim glAccountNumber As String
                    glAccountNumber = $"{entry.RegionCode}.{entry.SchoolCode}.{entry.GlAccountNumber}"

                    If glXref.ContainsKey(glAccountNumber.ToLower) Then
                        glAccountNumber = glXref.Item(glAccountNumber.ToLower)
                    End If

                    _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", entry.RegionCode, entry.SchoolCode, glAccountNumber, entry.PostDate.ToString("dd MMM yyyy"), entry.SchoolDepositNumber, entry.Amount, entry.IsTEBatch, Environment.NewLine, vbTab)
                Next


            Catch ex As Exception
                Throw
            End Try
        End Sub

    End Class

End Namespace
