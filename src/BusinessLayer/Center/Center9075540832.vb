' Reads one region's time-card or ledger data for a date range and writes either a comma-separated
' payroll extract or an Excel ledger workbook, chosen by the usage passed to the constructor.
' ProcessExtract is the only entry point. For payroll, ProcessPayroll runs
' ValidateSettingsAndData, then PreProcessTimeCards, then MakeCustomFormatPayrollData, and the
' order matters because validation builds _specialFields, which the later steps read. For the
' ledger, ProcessGeneralLedger totals debits and credits per school and account and hands the
' grouped rows to LoadGeneralLedgerExcel. Settings come from the shared INI dictionary, and
' problems are reported through message boxes or an error file.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Namespace BusinessLayer.Center

''' <summary>
''' Builds the extract for the single region, date range and usage given at construction, so each
''' run needs a new instance.
''' </summary>
Public Class Center9075540832
    Private ReadOnly _regionId As Integer
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' Decides in ProcessExtract whether a payroll file or a ledger workbook is produced.
    ''' </summary>
    Private ReadOnly _targetUsage As UsageContent
    Private ReadOnly _workAreaDict As Dictionary(Of Integer, WorkArea)
    Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
    ''' <summary>
    ''' Section-keyed INI settings, such as "[SchoolCode]" and "[SpecialHours]", each mapping keys
    ''' to raw string values.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Collects validation problems by category so they can be written out together instead of
    ''' stopping at the first one.
    ''' </summary>
    Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
    Private _schoolsDict As Dictionary(Of Integer, School)
    Private ReadOnly _startDate As Date = #01/01/1900#
    Private _endDate As Date = #01/01/1900#
    ''' <summary>
    ''' Full output path, folder and file name joined with a backslash; payroll error reports are
    ''' also written here.
    ''' </summary>
    Private ReadOnly _extractFilePath As String = ""
    Private _outputDataSB As StringBuilder
    ''' <summary>
    ''' Set only once the workbook has been saved, and it gates the update of the ledger posting
    ''' limit.
    ''' </summary>
    Private _ledgerProduced As Boolean

    ''' <summary>
    ''' One configured special pay-code column; ST holds the hours that have been moved into that
    ''' column for one employee.
    ''' </summary>
    Private Class SpecialHours
        Public Property PayCodeName As String
        Public Property ColumnIndex As Integer
        Public Property PayCodeID As Integer
        Public Property Header1 As String
        Public Property Header2 As String
        Public Property Header3 As String
        ''' <summary>
        ''' Hours summed from every time-card row whose pay code matches PayCodeName for the same
        ''' employee-school key.
        ''' </summary>
        Public Property ST As Decimal
    End Class
    ''' <summary>
    ''' Parsed from "[SpecialHours]" during validation and sorted by ColumnIndex, so the extract's
    ''' extra columns follow that order.
    ''' </summary>
    Private _specialFields As List(Of SpecialHours)
    ''' <summary>
    ''' Keyed by EmployeeSchoolID; each list holds one entry per special field, in the same order as
    ''' _specialFields.
    ''' </summary>
    Private _employeeSpecialHours As Dictionary(Of Integer, List(Of SpecialHours))
    Private specialHoursDict As Dictionary(Of Integer, SpecialHours)

    ''' <summary>
    ''' A flat payroll row whose fields are already formatted strings.
    ''' </summary>
    Public Class SelnoVioPayrollRecord
        Public EmployeeName As String
        Public ZalnevelIdNum As String
        Public JobCode As String
        Public Hours As String
        Public EndDate As String
        Public SchoolCode As String
        Public JobTitle As String

        Public Sub New(employeeName As String, zalnevelIdNum As String, jobCode As String, hours As String, endDate As String, schoolCode As String, jobTitle As String)
            Me.EmployeeName = employeeName
            Me.ZalnevelIdNum = zalnevelIdNum
            Me.JobCode = jobCode
            Me.Hours = hours
            Me.EndDate = endDate
            Me.SchoolCode = schoolCode
            Me.JobTitle = jobTitle
        End Sub

        ''' <summary>
        ''' Joins the seven fields with commas in declaration order and ends with a line break.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0},{1},{2},{3},{4},{5},{6}{7} ",
                          Me.EmployeeName,
                          Me.ZalnevelIdNum,
                          Me.JobCode,
                          Me.Hours,
                          Me.EndDate,
                          Me.SchoolCode,
                          Me.JobTitle,
                          Environment.NewLine)
        End Function
    End Class

    ''' <summary>
    ''' One ledger line as written to the workbook; every value is a preformatted string.
    ''' </summary>
    Public Class SelnoVioGlRecord
        Public GlNumber As String
        Public SchoolCode As String

        ''' <summary>
        ''' The same text that LoadGeneralLedgerExcel writes to column 3 of each row.
        ''' </summary>
        Public Const [Import] As String = "Import"
        Public EndDate As String
        Public Debit As String
        Public Credit As String
        Public SchoolName As String

        Public Sub New(glNumber As String, schoolCode As String, endDate As String, debit As String, credit As String, schoolName As String)
            Me.GlNumber = glNumber
            Me.SchoolCode = schoolCode
            Me.EndDate = endDate
            Me.Debit = debit
            Me.Credit = credit
            Me.SchoolName = schoolName
        End Sub

    End Class

    ''' <summary>
    ''' Leaves every field unset, so ProcessExtract on this instance would find no settings or
    ''' lookups.
    ''' </summary>
    Public Sub New()
        'should never be called
    End Sub

    ''' <summary>
    ''' Stores the settings dictionary by reference, so entries changed later by shared helpers are
    ''' visible here. The default dates and region 0 are used when the caller omits them.
    ''' </summary>
    Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #01/01/1900#, Optional ByVal endDate As Date = #01/01/1900#, Optional regionid As Integer = 0)
        Try
            Me._folderName = folder.Trim()
            Me._filename = filename.Trim()
            ' The backslash separator is fixed, so the path assumes Windows-style folders.
            Me._extractFilePath = String.Format("{0}\{1}", Me._folderName, Me._filename)
            Me._targetUsage = targetUsage
            Me._startDate = startDate
            Me._endDate = endDate
            Me._regionId = regionid
            Me._iniDictionary = iniDictionary

            ' These lookups are loaded once per instance and are used for school names and codes
            ' in both payroll and ledger work.
            Me._schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
            Me._regionDict = Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()
            Me._workAreaDict = WorkAreas.GetWorkAreaDictionary()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Only Payroll and General_Ledger do any work; any other usage returns without output. After
    ''' a ledger step that produces the workbook the posting limit is set to the day after the end date.
    ''' </summary>
    Public Sub ProcessExtract()
        ' Exceptions are rethrown unchanged, so the caller handles every failure.
        Try
            If Me._targetUsage = UsageContent.Payroll Then
                ' Preallocated for a large extract; the payroll text itself is built in a separate
                ' builder inside MakeCustomFormatPayrollData.
                Me._outputDataSB = New StringBuilder(1000000)
                Me._payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                Me.ProcessPayroll()
            ElseIf Me._targetUsage = UsageContent.General_Ledger Then
                ' Reset before the run so a run that stops on errors leaves the posting limit
                ' alone.
                Me._ledgerProduced = False
                Me.ProcessGeneralLedger()
                If Me._ledgerProduced Then
                    ' Moves the posting limit to the day after the end date, so the next run
                    ' begins right after this period ends.
                    EtlSharedClass.UpdateLedgerPostingLimit(Me._regionId, DateAdd(DateInterval.Day, 1, Me._endDate), Me._iniDictionary)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Loads summarized time cards and the lookups, validates them, folds special pay codes into
    ''' their own columns, writes the file and reports the outcome to the user.
    ''' </summary>
    Private Sub ProcessPayroll()
        ' One row per person, work area and pay code summary for the region and dates.
        Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(Me._regionId, Me._startDate, Me._endDate)

        ' A missing or empty result ends the run with an information message and writes no file.
        If timeCardSummary Is Nothing OrElse timeCardSummary.Count = 0 Then
            MessageBox.Show("No time cards to process in the selected date range.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key) = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
            Dim paycodesDict As Dictionary(Of Integer, PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary()
            Dim schoolsDict As Dictionary(Of Integer, School) = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
            ' Validation must come first: it builds _specialFields, which PreProcessTimeCards and
            ' the column headers both rely on.
            If ValidateSettingsAndData(timeCardSummary, zalnevelPersonSsnKeyDict, paycodesDict, schoolsDict) Then
                ' The returned list holds one row per employee-school and person pair and replaces
                ' the original rows.
                timeCardSummary = PreProcessTimeCards(timeCardSummary, paycodesDict)
                Dim payrollDetailsSB As StringBuilder = MakeCustomFormatPayrollData(timeCardSummary,
                                                                               zalnevelPersonSsnKeyDict,
                                                                               schoolsDict)
                ' The user is told whether the save succeeded, and the result is not returned to
                ' the caller.
                If FileHelper.SaveDataToFile(payrollDetailsSB.ToString(), Me._extractFilePath) Then
                    MessageBox.Show(String.Format("File Written:{0}{1}", Environment.NewLine, Me._extractFilePath), "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(String.Format("File Failed to Write:{0}{1}", Environment.NewLine, Me._extractFilePath), "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when no check found a problem. Most checks record every problem they find
    ''' before deciding, and all recorded errors are written to the extract path for review.
    ''' </summary>
    Private Function ValidateSettingsAndData(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key), paycodesDict As Dictionary(Of Integer, PayCode), schoolsDict As Dictionary(Of Integer, School)) As Boolean
        Dim errorsFound = False
        Dim haveSpecialFieldsErrors As Boolean
        Dim hasSpecialSectionAndFields As Boolean
        Dim specialFieldsAndValues As Dictionary(Of String, String)

        ' A fresh error dictionary, so problems from an earlier call are not carried into this
        ' one.
        Me._payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
        ' The count is read again afterwards, so this call is expected to leave only pay codes
        ' that are not configured to be skipped.
        EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, Me._iniDictionary)

        ' When every row was filtered out, only a warning is shown and no error file is written.
        If timeCardSummary.Count = 0 Then
            MessageBox.Show("No time cards to process after removing PayCodes to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' Marks rows rather than removing them; EmployeeSkip is checked again when the extract
        ' rows are written.
        EtlSharedPayrollClass.MarkRecordsForEmployeeSkip(timeCardSummary, zalnevelPersonSsnKeyDict, Me._iniDictionary)
        Dim anyRecordsToExport As Boolean = False
        ' Stops at the first row that will be exported; one such row is enough to continue.
        For Each tc As TCSummaryHoursByPayCodeItem In timeCardSummary
            If Not tc.EmployeeSkip Then
                anyRecordsToExport = True
                Exit For
            End If
        Next

        If Not anyRecordsToExport Then
            MessageBox.Show("No time cards to process after removing Employees to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If


        'Requires "EmployeeKey=ZalnevelIDNum" in the [PayrollRegion8] section of the corporateV10.txt
        Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", Me._iniDictionary)
        ' The only accepted value; it is compared after converting the setting to lower case.
        Dim validEmplKeyItems As New List(Of String)(New String() {"zalnevelidnum"})
        ' The value must be "zalnevelidnum" in any letter case. The length test trims, but the
        ' match does not, so a value with surrounding spaces is rejected.
        If employeeKey.Trim.Length = 0 OrElse Not validEmplKeyItems.Contains(employeeKey.ToLower) Then
            MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required ""employeekey=ZalnevelIDNum"" setting.{0}Please add the required setting.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' Requires that Employee IDs be numeric in the Zalnevel records
        Dim EmployeeId As Integer
        ' Every row is checked, skipped employees included. A person with no key entry is recorded
        ' as missing, and a key that does not parse as an Integer is recorded as invalid; for
        ' example "00123" passes and "A123" fails.
        For Each tc As TCSummaryHoursByPayCodeItem In timeCardSummary
            If Not zalnevelPersonSsnKeyDict.ContainsKey(tc.PersonID) Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing Employee", "0", String.Concat("Employee: ", tc.PersonName, ", is in use in Time Cards but not found in current Zalnevel Person Ssn Key Dictionary."), Me._payrollErrorDict)
                errorsFound = True
            Else
                Dim ssnKey As SSN_Key = zalnevelPersonSsnKeyDict(tc.PersonID)
                Dim incomingEmplID As String = ssnKey.Key
                EmployeeId = 0
                ' The parsed number is not kept; only whether the key is numeric matters here.
                If Not Integer.TryParse(incomingEmplID, EmployeeId) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Invalid EmployeeID IDNumber", _schoolsDict(tc.SchoolID).SchoolName, String.Concat("Employee: ", tc.PersonName.Trim(), ", is in use in Time Cards but does not have a valid Employee Identification Number."), Me._payrollErrorDict)
                    errorsFound = True
                End If
            End If
        Next
        ' schoolcode found in [SchoolCode] IsString
        Dim schoolCodesInIni As Dictionary(Of String, String) = Me._iniDictionary("[SchoolCode]")
        ' Receives the school's code in lower case, which must exist as a key in "[SchoolCode]"
        ' for every row.
        Dim targetSchoolCode As String
        For Each tc As TCSummaryHoursByPayCodeItem In timeCardSummary

            Dim schoolId As Integer = tc.SchoolID
            ' Throws if the school is missing from the lookup; the key used is the lowercased
            ' code.
            targetSchoolCode = schoolsDict(schoolId).Code.ToLower
            If Not schoolCodesInIni.ContainsKey(targetSchoolCode) Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing School Code", Me._schoolsDict(tc.SchoolID).Code, "School code missing from [SchoolCode] from the CorporateV10.txt", Me._payrollErrorDict)
                errorsFound = True
            End If
        Next

        ' Special Hours section with properly formatted field definitions
        ' Verify Special Hours fields are in the CorporateV10.txt
        hasSpecialSectionAndFields = Me._iniDictionary.ContainsKey("[SpecialHours]")
        ' Format errors that stop the parsing loop set this flag, and either this flag or
        ' errorsFound aborts the run.
        haveSpecialFieldsErrors = False
        ' A missing section counts as an error, which also keeps the parsing block below from
        ' running.
        If hasSpecialSectionAndFields Then
            specialFieldsAndValues = Me._iniDictionary("[SpecialHours]")
        Else
            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing Special Hours", "", "[SpecialHours] section not found in the CorporateV10.txt file.", Me._payrollErrorDict)
            errorsFound = True
        End If
        ' if we have special fields in Me._iniDictionary then get them
        If Not errorsFound Then
            ' Special fields are parsed only when no earlier check failed, so the dictionary
            ' assigned above is always present here.
            Me._specialFields = New List(Of SpecialHours)(specialFieldsAndValues.Count)
            For Each specField As String In specialFieldsAndValues.Keys
                ' Each value must be "column index/header 1/header 2/header 3"; for example
                ' "3/Sick/Leave/Hours" gives index 3 and three headers.
                Dim specFldArr() As String = specialFieldsAndValues(specField).Split("/"c)
                ' A value with the wrong number of parts stops parsing, and the fields already
                ' read stay in the list.
                If specFldArr.Length <> 4 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Special Hours", specField, "Value not in expected format. Expected: 'Zalnevel Pay code=Column index/Header 1/Header 2/Header 3'.", Me._payrollErrorDict)
                    haveSpecialFieldsErrors = True
                    Exit For
                End If
                Dim ColumnIndexString As String = specFldArr(0)
                Dim ColumnIndex As Integer = 0
                ' A non-numeric index also stops parsing.
                If Not Integer.TryParse(ColumnIndexString, ColumnIndex) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Special Hours", specField, "Value not in expected format. Column index is not an integer.", Me._payrollErrorDict)
                    haveSpecialFieldsErrors = True
                    errorsFound = True
                    Exit For
                End If
                ' Empty headers are recorded but do not stop parsing, so later fields are still
                ' checked and still added.
                If String.IsNullOrEmpty(specFldArr(1)) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Special Hours", specField, "Value not in expected format. Column Header 1 cannot be empty.", Me._payrollErrorDict)
                    errorsFound = True
                End If
                If String.IsNullOrEmpty(specFldArr(2)) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Special Hours", specField, "Value not in expected format.  Column Header 2 cannot be empty.", Me._payrollErrorDict)
                    errorsFound = True
                End If
                If String.IsNullOrEmpty(specFldArr(3)) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Special Hours", specField, "Value not in expected format.  Column Header 3 cannot be empty.", Me._payrollErrorDict)
                    errorsFound = True
                End If

                ' The index was already parsed above, so this conversion succeeds.
                Me._specialFields.Add(New SpecialHours() With {.PayCodeName = specField, .ColumnIndex = CInt(specFldArr(0)), .Header1 = specFldArr(1), .Header2 = specFldArr(2), .Header3 = specFldArr(3)})
            Next
            ' sorted by column index
            Me._specialFields.Sort(Function(x, y)
                                       ' Ascending by column index, which the sequence check below
                                       ' and the column output both depend on.
                                       Return x.ColumnIndex.CompareTo(y.ColumnIndex)
                                   End Function)
            'check that SpecialHours fields have sequential ColumnIndexes
            If Not haveSpecialFieldsErrors Then
                ' Skipped after an early format error. Otherwise position n must hold index n:
                ' indexes 1, 2, 3 pass, while 1, 3 fails at the second position.
                Dim SpecialFieldsCount As Integer = Me._specialFields.Count
                For curColIndex As Integer = 1 To SpecialFieldsCount
                    If Me._specialFields(curColIndex - 1).ColumnIndex <> curColIndex Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Special Hours", "", "Value not in expected format. Column indexes are not sequential starting with 1.", Me._payrollErrorDict)
                        errorsFound = True
                        Exit For
                    End If
                Next
            End If
        End If

        ' Abort if any problems found
        If errorsFound Or haveSpecialFieldsErrors Then
            ' The message points at the extract path, because that is where OutputErrorInformation
            ' is given the errors to write.
            Dim msgText As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, Me._extractFilePath)
            EtlSharedPayrollClass.OutputErrorInformation(Me._payrollErrorDict, Me._extractFilePath, msgText)
            Return False
        End If

        'there are no errors. Proceed with processing
        Return True
    End Function

    ''' <summary>
    ''' Moves hours for special pay codes out of regular hours into per-employee special columns,
    ''' then merges the rows so each employee-school and person pair appears once with summed
    ''' regular and overtime hours.
    ''' </summary>
    Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, PayCode)) As BindingList(Of TCSummaryHoursByPayCodeItem)

        'move special times to data structure for later
        ' and remove these hours from the timeCardsummary
        Me._employeeSpecialHours = New Dictionary(Of Integer, List(Of SpecialHours))()
        ' Every employee-school key gets a full list of zeroed special entries, so each extract
        ' row later writes one value per special column even when it has none of those hours.
        For Each timeCrd As TCSummaryHoursByPayCodeItem In timeCardSummary
            If Not Me._employeeSpecialHours.ContainsKey(timeCrd.EmployeeSchoolID) Then
                Dim specialhrList As New List(Of SpecialHours)(Me._specialFields.Count)
                For i As Integer = 0 To Me._specialFields.Count - 1
                    specialhrList.Add(New SpecialHours() With {.ColumnIndex = Me._specialFields(i).ColumnIndex, .PayCodeName = Me._specialFields(i).PayCodeName})
                Next
                Me._employeeSpecialHours.Add(timeCrd.EmployeeSchoolID, specialhrList)
            End If
        Next

        ' Maps a pay code name to its position in _specialFields, which is also its position in
        ' each employee's list.
        Dim specialHoursDict As New Dictionary(Of String, Integer)(Me._specialFields.Count)

        For i As Integer = 0 To Me._specialFields.Count - 1
            specialHoursDict.Add(Me._specialFields(i).PayCodeName, i)
        Next

        Dim lowerTrimmedPayCodeName As String
        For Each timeCrd As TCSummaryHoursByPayCodeItem In timeCardSummary
            ' Throws when a row's pay code is missing from the pay code lookup.
            lowerTrimmedPayCodeName = paycodesDict.Item(timeCrd.Paycode).PayCodeName.Trim()
            ' A match needs the key in "[SpecialHours]" to equal the trimmed pay code name in
            ' lower case.
            If specialHoursDict.ContainsKey(lowerTrimmedPayCodeName.ToLower) Then
                ' Adds the hours to that employee's special column and zeroes them on the row so
                ' they are not counted again as regular hours; for example 4 sick hours on a row
                ' make ST 4 and leave regular at 0.
                Me._employeeSpecialHours.Item(timeCrd.EmployeeSchoolID).Item(specialHoursDict(lowerTrimmedPayCodeName.ToLower())).ST += timeCrd.STHours
                timeCrd.STHours = 0
            End If

        Next

        ' Keyed by employee-school ID and person ID joined with a hyphen, so the same person at
        ' two keys stays as two rows.
        Dim combinedSchoolPersonDict As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)()
        Dim combinedDictKey As String
        For Each timeCrd As TCSummaryHoursByPayCodeItem In timeCardSummary
            ' The first row seen for a key supplies the name, school and skip flag; later rows
            ' only add hours.
            combinedDictKey = String.Format("{0}-{1}", timeCrd.EmployeeSchoolID, timeCrd.PersonID)
            If Not combinedSchoolPersonDict.ContainsKey(combinedDictKey) Then
                Dim tcSummaryHoursByPayCodeItem As New TCSummaryHoursByPayCodeItem With {.PersonID = timeCrd.PersonID,
                                                                                         .EmployeeSchoolID = timeCrd.EmployeeSchoolID,
                                                                                         .EmployeeSkip = timeCrd.EmployeeSkip,
                                                                                         .PersonName = timeCrd.PersonName,
                                                                                         .SchoolID = timeCrd.SchoolID,
                                                                                         .STHours = timeCrd.STHours,
                                                                                         .OTHours = timeCrd.OTHours}
                combinedSchoolPersonDict.Add(combinedDictKey, tcSummaryHoursByPayCodeItem)
            Else
                ' Special hours were zeroed above, so only regular hours remain to be summed here;
                ' for example rows of 30 and 10 regular hours merge into 40.
                combinedSchoolPersonDict(combinedDictKey).STHours += timeCrd.STHours
                combinedSchoolPersonDict(combinedDictKey).OTHours += timeCrd.OTHours
            End If
        Next
        ' A new list holding copies of the rows; the pay code is not copied because it no longer
        ' applies once rows are merged.
        Dim combinedBindingList As New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each kvp As KeyValuePair(Of String, TCSummaryHoursByPayCodeItem) In combinedSchoolPersonDict
            combinedBindingList.Add(kvp.Value)
        Next

        Return combinedBindingList
    End Function

    Private Function MakeCustomFormatPayrollData(records As BindingList(Of TCSummaryHoursByPayCodeItem), zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key), schoolsDict As Dictionary(Of Integer, School)) As StringBuilder
        ' Writes a comma-separated file made of an eight-column title block, three header lines
        ' and one line for each employee row that is not skipped.
        Dim sbExtractContent As New StringBuilder(1000000)

        ' Each title row has exactly eight comma-separated cells, several of them empty, to fill
        ' the fixed layout.
        Dim headerFmtString = "{0},{1},{2},{3},{4},{5},{6},{7}" & Environment.NewLine
        sbExtractContent.AppendFormat(headerFmtString,
                                      "Firm:", "", "Payroll Logic  LLC", "", "", "Firm Code:", "", "PAYRO9966")
        sbExtractContent.AppendFormat(headerFmtString,
                                      "Employer:", "", "SelnoVio Learning Corp.", "", "", "Client Code:", "", "158")
        ' Dates use the invariant culture, so the slashes and month-first order do not depend on
        ' the machine's settings.
        sbExtractContent.AppendFormat(headerFmtString,
                                      "Pay Period:", "", (Me._startDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " to " + Me._endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)), "", "", "", "", "")
        sbExtractContent.AppendFormat(headerFmtString,
                                       "Pay Schedule:", "", "Bi-Weekly (Bi-Weekly)", "", "", "", "", "")
        sbExtractContent.AppendLine()
        sbExtractContent.AppendFormat(headerFmtString,
                                                   "Pay Date:", "", "", "", "", "", "", "")
        sbExtractContent.AppendLine()

        ' Six fixed columns come first; each header line then appends one cell per special field,
        ' taken from header 1, 2 or 3 in turn.
        Dim line1FormatString As String = "{0},{1},{2},{3},{4},{5}"
        sbExtractContent.AppendFormat(line1FormatString,
                                      "", "", "S/H", "LOC", "Reg", "OT")
        ' _specialFields is already sorted, so these headers line up with the values written for
        ' each employee.
        For i As Integer = 0 To Me._specialFields.Count - 1
            sbExtractContent.Append("," & Me._specialFields(i).Header1)
        Next
        sbExtractContent.AppendLine()

        sbExtractContent.AppendFormat(line1FormatString,
                                      "Emp", "Employee", "Salaried", "Location", "Regular", "Overtime")
        For i As Integer = 0 To Me._specialFields.Count - 1
            sbExtractContent.Append("," & Me._specialFields(i).Header2)
        Next
        sbExtractContent.AppendLine()

        sbExtractContent.AppendFormat(line1FormatString,
                                      "Num", "Name", "/Hourly", "Code", "Hours", "Hours")
        For i As Integer = 0 To Me._specialFields.Count - 1
            sbExtractContent.Append("," & Me._specialFields(i).Header3)
        Next
        sbExtractContent.AppendLine()

        ' Cells: employee key, name, the fixed "H", location code, regular hours and overtime
        ' hours.
        Dim lineFormatString As String = "{0},{1},{2},{3},{4},{5}"
        ' Note: The school codes that will be output to the payroll extract is taken from the [SchoolCode] section
        ' of the CorporateV10.txt and NOT from the SchoolCode field in the school table.
        Dim schoolCodesInIni As Dictionary(Of String, String) = Me._iniDictionary("[SchoolCode]")
        ' Receives the location code that "[SchoolCode]" maps each school to; validation has
        ' already confirmed that every row's school code is present there.
        Dim reportCodeFilter As String

        ' The rows come in the order of the merge dictionary built in PreProcessTimeCards.
        For Each record As TCSummaryHoursByPayCodeItem In records
            ' Looked up before the skip test, so it runs for skipped rows as well.
            reportCodeFilter = schoolCodesInIni.Item(schoolsDict.Item(record.SchoolID).Code.ToLower)
            If Not record.EmployeeSkip Then
                ' Commas are removed from the name so it cannot shift the columns; hours use
                ' default decimal formatting.
                sbExtractContent.AppendFormat(lineFormatString,
                                          zalnevelPersonSsnKeyDict(record.PersonID).Key, record.PersonName.Replace(",", ""), "H", reportCodeFilter, record.STHours, record.OTHours)
                'output the special hours fields
                Dim specialHourList As List(Of SpecialHours) = Me._employeeSpecialHours(record.EmployeeSchoolID)
                ' A comma is written for every special column, so the columns stay aligned, but a
                ' value is written only when it is above zero; zero leaves the cell empty.
                For Each shrsItem As SpecialHours In specialHourList
                    sbExtractContent.Append(",")
                    If shrsItem.ST > 0 Then
                        sbExtractContent.Append(shrsItem.ST)
                    End If
                Next
                sbExtractContent.AppendLine()

            End If
        Next

        Return sbExtractContent
    End Function

    ''' <summary>
    ''' Checks that every ledger row's school has a "[SchoolCode]" entry, then sums amounts by
    ''' control break into one debit-or-credit line per school and account, and writes the grouped
    ''' lines to the workbook.
    ''' </summary>
    Private Sub ProcessGeneralLedger()
        Try
            ' The rows are used in the order returned; the grouping below relies on that order.
            Dim glRecords As List(Of GLJournalSummaryInfo) = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(Me._regionId, Me._startDate, Me._endDate)
            Dim errorsFound As Boolean
            ' A local error collection, kept apart from the payroll one in _payrollErrorDict.
            Dim payrollErrorDict As Dictionary(Of PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
            For Each summaryinfo As GLJournalSummaryInfo In glRecords
                ' A school whose "[SchoolCode]" lookup is blank after trimming is recorded as an
                ' error; all rows are checked before stopping.
                If String.Compare(INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", Me._schoolsDict.Item(summaryinfo.SchoolID).Code.ToLower(), Me._iniDictionary).Trim(), "", False) = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, Me._schoolsDict(summaryinfo.SchoolID).Code, summaryinfo.SchoolCode, String.Format("School Code {0} is not in the CorporateV10.txt", Me._schoolsDict(summaryinfo.SchoolID).Code.ToLower()), payrollErrorDict)
                    errorsFound = True
                End If
            Next
            If errorsFound Then
                ' Errors go to a .txt file with the same base name in the output folder; for
                ' example an output named "gl.xls" sends errors to "gl.txt".
                Dim justFilename As String = Path.GetFileNameWithoutExtension(Me._filename)
                Dim errMessage As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, String.Format("{0}\{1}.txt", Me._folderName, justFilename))
                EtlSharedPayrollClass.OutputErrorInformation(payrollErrorDict, String.Format("{0}\{1}.txt", Me._folderName, justFilename), errMessage)
                Return
            End If

            ' Records grouped under a key of school name followed by the final account number, so
            ' a group that reappears later in the rows joins the same key.
            Dim selnoVioGlRecords As New Dictionary(Of String, List(Of SelnoVioGlRecord))()
            Dim accountNumberCrossReferenceNumDict As Dictionary(Of String, String)

            ' Without a usable "[GLAcctCrossRef]" section an empty map is used, so account numbers
            ' pass through unchanged.
            If Me._iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso Me._iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                accountNumberCrossReferenceNumDict = Me._iniDictionary("[GLAcctCrossRef]")
            Else
                accountNumberCrossReferenceNumDict = New Dictionary(Of String, String)
            End If

            ' Running totals for the open group, reset after each group is closed.
            Dim debitAccum As Decimal = 0
            Dim creditAccum As Decimal = 0
            Dim currentSchoolCode As String = String.Empty
            Dim currentGlAcctNumberValue As String = String.Empty
            ' Shows whether any row was read, so the group still open when the loop ends can be
            ' written afterwards.
            Dim hasFirstRecord As Boolean = False
            Dim currentSchoolId As Integer = 0
            Dim glNum As String
            Dim recs As Integer = 0
            ' Holds each key once, in first-seen order until it is sorted before output.
            Dim glOrderList As New List(Of String)

            ' Groups are closed by control break: a group ends when the account number changes,
            ' compared case-insensitively, or when the school changes, so rows must arrive grouped
            ' by school and account.
            For Each ledgerRec As GLJournalSummaryInfo In glRecords
                ' The account is empty only before the first row, so the first row never closes a
                ' group.
                If Not String.IsNullOrEmpty(currentGlAcctNumberValue) AndAlso (String.Compare(ledgerRec.GlAccountNumber, currentGlAcctNumberValue, True) <> 0 OrElse ledgerRec.SchoolID <> currentSchoolId) Then
                    recs += 1
                    ' Cross-reference keys are matched in lower case, and the mapped value
                    ' replaces the account number shown in the output.
                    If accountNumberCrossReferenceNumDict.ContainsKey(currentGlAcctNumberValue.ToLower()) Then
                        currentGlAcctNumberValue = accountNumberCrossReferenceNumDict(currentGlAcctNumberValue.ToLower())
                    End If
                    'do we need to reverse the debits and credits?
                    If creditAccum < 0 Then
                        ' A negative total moves to the other side so both sides end up zero or
                        ' positive; for example debit 100 and credit -30 become debit 130 and
                        ' credit 0, while debit -20 and credit 50 become debit 0 and credit 70.
                        debitAccum += Math.Abs(creditAccum)
                        creditAccum = 0
                    ElseIf debitAccum < 0 Then
                        creditAccum += Math.Abs(debitAccum)
                        debitAccum = 0
                    End If
                    ' In demo mode the loop stops as the fifth group closes, before that group is
                    ' stored and before its totals are reset, so the block after the loop then
                    ' writes that group.
                    If EtlSharedClass.IsDemo AndAlso (recs >= 5) Then
                        Exit For
                    End If
                    ' Groups that net to zero on both sides produce no line.
                    If Not (creditAccum = 0 AndAlso debitAccum = 0) Then
                        ' School name comes first in the key, so sorting later orders the output
                        ' by school name and then by account text.
                        glNum = String.Format("{0}{1}", Me._schoolsDict(currentSchoolId).SchoolName, currentGlAcctNumberValue)
                        If Not glOrderList.Contains(glNum) Then
                            glOrderList.Add(glNum)
                        End If
                        ' The leading apostrophe makes Excel keep account, code and name as text;
                        ' amounts have two decimals and no grouping separators.
                        Dim glRecord As New SelnoVioGlRecord("'" & currentGlAcctNumberValue, "'" & currentSchoolCode, Me._endDate.ToShortDateString, debitAccum.ToString("################0.00"), creditAccum.ToString("################0.00"), "'" & Me._schoolsDict(currentSchoolId).SchoolName)
                        'either add this record to the existing entry or put it into a new entry
                        If selnoVioGlRecords.ContainsKey(glNum) Then
                            selnoVioGlRecords.Item(glNum).Add(glRecord)
                        Else
                            Dim tyRecordList As New List(Of SelnoVioGlRecord)
                            tyRecordList.Add(glRecord)
                            selnoVioGlRecords.Add(glNum, tyRecordList)
                        End If
                    End If
                    ' Reset whether or not a line was written, so the next group starts from zero.
                    debitAccum = 0
                    creditAccum = 0
                End If

                ' These track the row just read; they describe the open group when the next break
                ' is tested.
                currentSchoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", Me._schoolsDict(ledgerRec.SchoolID).Code.ToLower(), Me._iniDictionary).Trim()
                currentGlAcctNumberValue = ledgerRec.GlAccountNumber
                currentSchoolId = ledgerRec.SchoolID

                ' Each amount goes to one side according to its account type; any type other than
                ' Debit is added to credits.
                If ledgerRec.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then  ' Debit
                    debitAccum += ledgerRec.Amount
                Else
                    creditAccum += ledgerRec.Amount
                End If

                hasFirstRecord = True
            Next

            ' Allow for single record with no change place into SelnoVio dictionary
            If hasFirstRecord Then
                ' Closes the last group with the same steps used at each break, since no later row
                ' triggers one.
                If accountNumberCrossReferenceNumDict.ContainsKey(currentGlAcctNumberValue.ToLower()) Then
                    currentGlAcctNumberValue = accountNumberCrossReferenceNumDict(currentGlAcctNumberValue.ToLower())
                End If
                'do we need to reverse the debits and credits?
                If creditAccum < 0 Then
                    ' The same sign swap as at each break: a negative side is moved to the other
                    ' side.
                    debitAccum += Math.Abs(creditAccum)
                    creditAccum = 0
                ElseIf debitAccum < 0 Then
                    creditAccum += Math.Abs(debitAccum)
                    debitAccum = 0
                End If
                ' An empty ledger never sets hasFirstRecord, so no record is made and the workbook
                ' gets only its header row.
                If Not (creditAccum = 0 AndAlso debitAccum = 0) Then
                    glNum = String.Format("{0}{1}", Me._schoolsDict(currentSchoolId).SchoolName, currentGlAcctNumberValue)
                    If Not glOrderList.Contains(glNum) Then
                        glOrderList.Add(glNum)
                    End If
                    Dim glRecord As New SelnoVioGlRecord("'" & currentGlAcctNumberValue, "'" & currentSchoolCode, Me._endDate.ToShortDateString, debitAccum.ToString("################0.00"), creditAccum.ToString("################0.00"), "'" & Me._schoolsDict(currentSchoolId).SchoolName)
                    'either add this record to the existing entry or put it into a new entry
                    If selnoVioGlRecords.ContainsKey(glNum) Then
                        selnoVioGlRecords.Item(glNum).Add(glRecord)
                    Else
                        Dim tyRecordList As New List(Of SelnoVioGlRecord)
                        tyRecordList.Add(glRecord)
                        selnoVioGlRecords.Add(glNum, tyRecordList)
                    End If
                End If
            End If
            ' A plain string sort, so the row order does not follow the order of the ledger rows.
            glOrderList.Sort()
            LoadGeneralLedgerExcel(selnoVioGlRecords, glOrderList)
            ' Reached only when the workbook has been written without an exception, which allows
            ' the posting limit update in ProcessExtract.
            Me._ledgerProduced = True
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Opens or creates the workbook at the output path and fills one sheet, named for the end
    ''' date, with a header row and then the records in glOrderList order. It names that range,
    ''' protects the workbook and saves it, and the COM objects are always released.
    ''' </summary>
    Private Sub LoadGeneralLedgerExcel(selnoVioGlRecords As Dictionary(Of String, List(Of SelnoVioGlRecord)), glOrderList As List(Of String))
        Dim xlsApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim newWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Try
            ' Sheet name is "GL" followed by the end date as two-digit month, two-digit day and
            ' four-digit year.
            Dim sheetName As String = String.Concat("GL", Me._endDate.ToString("MMddyyyy"))
            Dim xlFilePath As String = String.Format("{0}\{1}", Me._folderName, Me._filename)
            ' Fills in the application and workbook references passed to it, so both refer to the
            ' workbook at xlFilePath afterwards.
            EtlSharedClass.SetupGenericExcelWorkbook(xlsApp, newWb, xlFilePath)

            ' Rerunning for the same end date reuses that sheet rather than adding a second one.
            If EtlSharedOpsClass.DoesSheetExist(sheetName, newWb) Then
                ws = CType(newWb.Worksheets(sheetName), Microsoft.Office.Interop.Excel.Worksheet)
            Else
                ws = CType(newWb.Worksheets.Add, Microsoft.Office.Interop.Excel.Worksheet)
                ws.Name = sheetName
            End If

            ws.Activate()
            ' Clearing first removes rows left from an earlier run that may have been longer.
            ws.Cells.Clear()
            ws.Cells(1, 1) = "GL Number"
            ws.Cells(1, 2) = "Center ID"
            ws.Cells(1, 3) = "Import"
            ws.Cells(1, 4) = "End Date"
            ws.Cells(1, 5) = "Debit"
            ws.Cells(1, 6) = "Credit"
            ws.Cells(1, 7) = "School Name"

            ' Counts data rows written; data starts on sheet row 2, below the headers.
            Dim tyIdx As Integer = 0
            For Each glKey As String In glOrderList
                If selnoVioGlRecords.ContainsKey(glKey) Then

                    For Each tyRecord As SelnoVioGlRecord In selnoVioGlRecords.Item(glKey)
                        ' Every record under a key is written, so a key holding two groups
                        ' produces two rows.
                        ws.Cells(tyIdx + 2, 1) = tyRecord.GlNumber
                        ws.Cells(tyIdx + 2, 2) = tyRecord.SchoolCode
                        ws.Cells(tyIdx + 2, 3) = "Import"
                        ws.Cells(tyIdx + 2, 4) = tyRecord.EndDate
                        ws.Cells(tyIdx + 2, 5) = tyRecord.Debit
                        ws.Cells(tyIdx + 2, 6) = tyRecord.Credit
                        ws.Cells(tyIdx + 2, 7) = tyRecord.SchoolName
                        tyIdx += 1
                    Next
                End If
            Next

            ' Columns are sized to their contents before the range is named.
            ws.Columns.EntireColumn.AutoFit()
            Dim oRng As Microsoft.Office.Interop.Excel.Range
            ' Covers the header plus every data row; for example three records give A1 to G4.
            oRng = ws.Range("A1", String.Format("G{0}", (tyIdx + 1)))
            newWb.Names.Add(sheetName, oRng)

            ' Protected before saving, so the saved file keeps the protection.
            newWb.Protect()
            ' Saved in the legacy xlWorkbookNormal format at the same path it was opened from.
            newWb.SaveAs(xlFilePath, Microsoft.Office.Interop.Excel.XlFileFormat.xlWorkbookNormal)
            MessageBox.Show(String.Format("Results successfully saved to {0}", xlFilePath), "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on failure, so Excel is not left running after an exception.
            EtlSharedClass.CleanupExcelComObjectAfterError(xlsApp, newWb, ws)
        End Try
    End Sub
End Class

End Namespace
