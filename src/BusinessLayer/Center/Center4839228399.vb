' Builds a comma-separated payroll extract from time-card summaries for one region and date range,
' and writes it to a file. ProcessExtract is the entry point and only the payroll path runs.
' ProcessPayroll loads the summaries and lookup tables, then calls ValidateSettingsAndData,
' PreProcessTimeCards and MakeCustomFormatPayrollData in that order. The settings dictionary
' passed to the constructor supplies the skip rules, the code mappings and the options. The output
' path receives either the payroll lines or, when validation fails, an error report, and the user
' is told the outcome through message boxes.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports CorporateV10.Data

Namespace BusinessLayer.Center
Public Class Center4839228399

    Private ReadOnly folderName As String
    Private ReadOnly filename As String
    ''' <summary>
    ''' Built once from the trimmed folder and file name. Both the payroll file and the validation
    ''' error report are written here, so a failed run leaves the error report at this path.
    ''' </summary>
    Private ReadOnly extractFilePath As String
    ''' <summary>
    ''' Chooses the branch in ProcessExtract. Only the payroll value leads to work.
    ''' </summary>
    Private ReadOnly targetUsage As Support.UsageContent
    Private ReadOnly startDate As Date
    ''' <summary>
    ''' Passed to the time-card query as the end of the pay period, and also used as the date on
    ''' every output line.
    ''' </summary>
    Private ReadOnly endDate As Date
    Private ReadOnly regionId As Integer
    ''' <summary>
    ''' Holds sections that map keys to values. Section names are looked up with their brackets, as
    ''' in "[PayCodeST]". Keys such as work-area and pay-code names are looked up trimmed and in
    ''' lower case.
    ''' </summary>
    Private ReadOnly iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly schoolsDict As Dictionary(Of Integer, School)
    ''' <summary>
    ''' Not ReadOnly because ValidateSettingsAndData replaces it with a fresh dictionary on every
    ''' run, so errors from an earlier run are not carried over.
    ''' </summary>
    Private payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))


    ''' <summary>
    ''' When the optional arguments are left out, both dates default to 1/1/1900 and the region
    ''' becomes 0. The school lookup is loaded here, once per instance, and later supplies school
    ''' names for error messages.
    ''' </summary>
    Public Sub New(folder As String, filename As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As DateTime = #1/1/1900#, Optional endDate As DateTime = #1/1/1900#, Optional regionid As Integer = Nothing)
        Try
            Me.folderName = folder.Trim
            Me.filename = filename.Trim
            Me.extractFilePath = $"{Me.folderName}\{Me.filename}"
            Me.targetUsage = targetUsage
            Me.startDate = startDate
            Me.endDate = endDate
            Me.regionId = regionid
            Me.iniDictionary = iniDictionary
            Me.schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Only Payroll produces output. The other three listed values throw NotImplementedException,
    ''' and any value not listed falls through and does nothing.
    ''' </summary>
    Public Sub ProcessExtract()
        Select Case targetUsage
            Case Support.UsageContent.Payroll
                ProcessPayroll()
            Case Support.UsageContent.Accounts_Payable
                Throw New NotImplementedException("Accounts_Payable")
            Case Support.UsageContent.General_Ledger
                Throw New NotImplementedException("General_Ledger")
            Case Support.UsageContent.Operations
                Throw New NotImplementedException("Operations")
        End Select
    End Sub


    ''' <summary>
    ''' The steps run in order: load summaries, build lookups, validate, preprocess, then save. Each
    ''' early exit shows a message and writes no payroll file.
    ''' </summary>
    Private Sub ProcessPayroll()
        Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(region:=Me.regionId, payPeriodStartDate:=Me.startDate, payPeriodEnddate:=Me.endDate)
        If timeCardSummary Is Nothing OrElse timeCardSummary.Count = 0 Then
            MessageBox.Show("No time cards to process in the selected date range.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Maps each person to a record whose Key becomes the EmployeeID column. Validation
        ' requires that key to be six characters long.
        Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key) = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
        Dim workareaDict As Dictionary(Of Integer, WorkArea) = Data.Collections.WorkAreas.GetWorkAreaDictionary
        Dim payCodesDict As Dictionary(Of Integer, PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary

        ' The same list object is passed to validation and then to preprocessing. The skip
        ' filtering and the EmployeeSkip flags set during validation therefore shape what
        ' PreProcessTimeCards reads.
        Dim valid As Boolean = ValidateSettingsAndData(timeCardSummary, zalnevelPersonSsnKeyDict, workareaDict, payCodesDict)
        If Not valid Then Exit Sub

        Dim records As BindingList(Of TCSummaryHoursByPayCodeItem) = PreProcessTimeCards(timeCardSummary, payCodesDict, Me.iniDictionary, workareaDict)

        ' The StringBuilder is converted to a single string and handed to the file helper, whose
        ' Boolean result picks the message shown.
        Dim wasSaved As Boolean = Support.FileHelper.SaveDataToFile(MakeCustomFormatPayrollData(records, zalnevelPersonSsnKeyDict).ToString, Me.extractFilePath)
        If wasSaved Then
            MessageBox.Show($"File Written:{Environment.NewLine}{Me.extractFilePath}", "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show($"File Failed to Write:{Environment.NewLine}{Me.extractFilePath}", "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Returns False at the first of three hard stops: no cards left, no employee left to process,
    ''' or a bad employeekey setting. Otherwise it checks every card and gathers all mapping and key
    ''' problems before deciding. This lets one error report list every issue at once.
    ''' </summary>
    Private Function ValidateSettingsAndData(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key), workareaDict As Dictionary(Of Integer, WorkArea), payCodesDict As Dictionary(Of Integer, PayCode)) As Boolean
        Me.payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
        Dim foundErrors As Boolean = False
        EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, Me.iniDictionary)
        If timeCardSummary.Count = 0 Then
            MessageBox.Show("No time cards to process after removing PayCodes to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' After this call, records are only flagged through EmployeeSkip, not removed. The loop
        ' below looks for at least one record that is not flagged.
        EtlSharedPayrollClass.MarkRecordsForEmployeeSkip(timeCardSummary, zalnevelPersonSsnKeyDict, iniDictionary)
        Dim hasEmployeesToProcess As Boolean = False
        For Each summary As CorporateV10.Data.TCSummaryHoursByPayCodeItem In timeCardSummary
            If Not summary.EmployeeSkip Then
                hasEmployeesToProcess = True
                Exit For
            End If
        Next
        If Not hasEmployeesToProcess Then
            MessageBox.Show("No time cards to process after removing Employees to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        'Verify all departments are convertible to Nextep Departments
        Dim employeeKeySection As String = $"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]"
        Dim employeeKeyKeyName = "employeekey"
        ' Looked up in the section for the current payroll region, so each region needs its own
        ' setting.
        Dim employeeKeyKeyValue As String = Support.INI_SharedFileHander.RetrieveBaseValue(employeeKeySection, employeeKeyKeyName, iniDictionary)
        Dim allowedOptions As New List(Of String) From {
            "zalnevelidnum"
        }
        ' The only accepted setting is zalnevelidnum, in any letter case; a blank or any other
        ' value stops the run before other errors are collected.
        If String.IsNullOrEmpty(employeeKeyKeyValue.Trim) OrElse Not allowedOptions.Contains(employeeKeyKeyValue.ToLower) Then
            Dim errMsg As String = $"CorporateV10.txt for this region is missing the required ""employeekey=ZalnevelIDNum"" setting.{Environment.NewLine}Please add the required setting."
            MessageBox.Show(errMsg, "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Runs over every card, including those flagged EmployeeSkip. A skipped employee with an
        ' unmapped work area still blocks the run.
        For Each summary As TCSummaryHoursByPayCodeItem In timeCardSummary
            If Not workareaDict.ContainsKey(summary.WorkArea) Then
                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing WorkArea", "0", $"WorkAreaID: {summary.WorkArea}, is in use in Time Cards but not found in current Zalnevel WorkArea collection.", Me.payrollErrorDict)
                foundErrors = True
            Else
                ' Mapping keys are the work-area names trimmed and in lower case, so the settings
                ' file must list them that way.
                Dim departmentName As String = workareaDict(summary.WorkArea).WorkAreaName.Trim.ToLower
                Dim workAreaSection = "[ZalnevelWorkAreaToNextepDepartment]"
                Dim workAreaKey = departmentName
                Dim departmentValue As String = Support.INI_SharedFileHander.RetrieveBaseValue(workAreaSection, workAreaKey, Me.iniDictionary)
                If String.IsNullOrEmpty(departmentValue.Trim) Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing WorkArea Mapping", "0", $"WorkArea: {departmentName}, is in use in Time Cards but not mapped to a Nextep Department in the CorporateV10.txt file.", Me.payrollErrorDict)
                    foundErrors = True
                End If
            End If
        Next

        'Verify all paycode are convertible to Nextep PayCodes
        For Each summary As TCSummaryHoursByPayCodeItem In timeCardSummary
            If Not payCodesDict.ContainsKey(summary.Paycode) Then
                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing PayCode", "0", $"PayCodeID: {summary.Paycode}, is in use in Time Cards but not found in current Zalnevel PayCode collection.", Me.payrollErrorDict)
                foundErrors = True
            Else
                Dim paycodeName As String = payCodesDict(summary.Paycode).PayCodeName.Trim.ToLower
                Dim precodestSection As String = "[PayCodeST]"
                Dim precodestKey As String = paycodeName
                Dim paycodestValue As String = Support.INI_SharedFileHander.RetrieveBaseValue(precodestSection, precodestKey, Me.iniDictionary).Trim
                Dim paycodeotSection As String = "[PayCodeOT]"
                Dim paycodeotKey As String = paycodeName
                Dim paycodeotValue As String = Support.INI_SharedFileHander.RetrieveBaseValue(paycodeotSection, paycodeotKey, Me.iniDictionary).Trim
                If String.IsNullOrEmpty(paycodestValue) Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing PayCode Mapping ST", "0", $"PayCode: {paycodeName}, is in use in Time Cards but not mapped to a Nextep PayCodeST in the CorporateV10.txt file.", Me.payrollErrorDict)
                    foundErrors = True
                End If
                If String.IsNullOrEmpty(paycodeotValue) Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing PayCode Mapping OT", "0", $"PayCode: {paycodeName}, is in use in Time Cards but not mapped to a Nextep PayCodeOT in the CorporateV10.txt file.", Me.payrollErrorDict)
                    foundErrors = True
                End If
            End If
        Next

        Dim employeeKeyValue As String = employeeKeyKeyValue
        ' The 6 is the expected key length, matching the per-card check below. A True result means
        ' errors were added to the shared error dictionary.
        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyValue, zalnevelPersonSsnKeyDict, Me.schoolsDict, Me.payrollErrorDict, 6) Then
            foundErrors = True
        End If

        For Each summary As TCSummaryHoursByPayCodeItem In timeCardSummary
            If Not zalnevelPersonSsnKeyDict.ContainsKey(summary.PersonID) Then
                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing Employee", "0", $"Employee: {summary.PersonName}, is in use in Time Cards but not found in current Zalnevel Person Ssn Key Dictionary.", Me.payrollErrorDict)
                foundErrors = True
            Else
                Dim ssnKeyItem As SSN_Key = zalnevelPersonSsnKeyDict(summary.PersonID)
                Dim keyRestAsInt As Integer
                ' A key passes when it has exactly six characters, starts with a letter, and its
                ' last five parse as an Integer. For example, "A12345" passes, "12345" fails on
                ' length, and "AB1234" fails because "B1234" does not parse.
                If String.IsNullOrEmpty(ssnKeyItem.Key) OrElse ssnKeyItem.Key.Length <> 6 OrElse Not Char.IsLetter(ssnKeyItem.Key.Substring(0, 1)) OrElse Not Integer.TryParse(ssnKeyItem.Key.Substring(1, 5), keyRestAsInt) Then
                    ' The card's SchoolID must exist in the schools lookup, or this lookup throws
                    ' instead of recording an error.
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Invalid EmployeeID IDNumber", Me.schoolsDict(summary.SchoolID).SchoolName, $"Employee: {summary.PersonName.Trim}, is in use in Time Cards but does not have a valid Employee Identification Number.", Me.payrollErrorDict)
                    foundErrors = True
                End If
            End If
        Next

        If foundErrors Then
            Dim introText As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {Me.extractFilePath} for your review"
            ' Writes the collected errors to the extract path, so that file then holds the report
            ' and not payroll data.
            EtlSharedPayrollClass.OutputErrorInformation(Me.payrollErrorDict, Me.extractFilePath, introText)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Assumes validation has already passed, since the pay-code and work-area lookups here index
    ''' the dictionaries directly and would throw on a missing ID. Flagged employees are left out.
    ''' </summary>
    Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, PayCode), iniDict As Dictionary(Of String, Dictionary(Of String, String)), workareaDict As Dictionary(Of Integer, WorkArea)) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim personPayCodeName As String, fltPayCodeSTValue As String, fltPayCodeOTValue As String
        Dim preprocessedRecords As New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each summary As TCSummaryHoursByPayCodeItem In timeCardSummary
            If Not summary.EmployeeSkip Then
                personPayCodeName = paycodesDict(summary.Paycode).PayCodeName.Trim
                fltPayCodeSTValue = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", personPayCodeName.ToLower, iniDict).Trim
                fltPayCodeOTValue = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", personPayCodeName.ToLower, iniDict).Trim

                Dim workAreaName As String = workareaDict(summary.WorkArea).WorkAreaName.Trim.ToLower
                Dim workAreaSection = "[ZalnevelWorkAreaToNextepDepartment]"
                Dim workAreaKey = workAreaName
                ' This is the mapped department value, not an hours category. It travels in
                ' HoursType and is written as the Department column.
                Dim hoursType As String = Support.INI_SharedFileHander.RetrieveBaseValue(workAreaSection, workAreaKey, Me.iniDictionary).Trim

                ' Each card is split into at most two records, straight time and overtime, each
                ' carrying its own mapped pay code. For example, 8 ST hours and 2 OT hours give
                ' two records. Zero or negative hours give no record.
                If summary.STHours > 0 Then
                    Dim stPayrollItem As New TCSummaryHoursByPayCodeItem
                    stPayrollItem.DepartmentID = summary.DepartmentID
                    stPayrollItem.PersonID = summary.PersonID
                    stPayrollItem.Paycode = summary.Paycode
                    stPayrollItem.SecondaryPayCode = fltPayCodeSTValue
                    stPayrollItem.STHours = summary.STHours
                    stPayrollItem.OTHours = 0
                    stPayrollItem.EmployeeSchoolID = summary.EmployeeSchoolID
                    stPayrollItem.PersonName = summary.PersonName
                    stPayrollItem.SchoolID = summary.SchoolID
                    stPayrollItem.PrimarySchoolID = summary.PrimarySchoolID
                    stPayrollItem.WorkArea = summary.WorkArea
                    stPayrollItem.HoursType = hoursType

                    preprocessedRecords.Add(stPayrollItem)
                End If

                If summary.OTHours > 0 Then
                    Dim otPayrollItem As New TCSummaryHoursByPayCodeItem
                    otPayrollItem.DepartmentID = summary.DepartmentID
                    otPayrollItem.PersonID = summary.PersonID
                    otPayrollItem.Paycode = summary.Paycode
                    otPayrollItem.SecondaryPayCode = fltPayCodeOTValue
                    otPayrollItem.STHours = 0D
                    otPayrollItem.OTHours = summary.OTHours
                    otPayrollItem.EmployeeSchoolID = summary.EmployeeSchoolID
                    otPayrollItem.PersonName = summary.PersonName
                    otPayrollItem.SchoolID = summary.SchoolID
                    otPayrollItem.PrimarySchoolID = summary.PrimarySchoolID
                    otPayrollItem.WorkArea = summary.WorkArea
                    otPayrollItem.HoursType = hoursType

                    preprocessedRecords.Add(otPayrollItem)
                End If
            End If
        Next

        Dim preProcessedDict As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
        For Each rec As TCSummaryHoursByPayCodeItem In preprocessedRecords
            ' Records with the same person, employee school, school, mapped pay code and mapped
            ' department are merged. For example, 4 and 3 ST hours from two work areas that map to
            ' the same department become one record of 7. If a pay code maps ST and OT to the same
            ' value, its two records merge into one holding both hour types.
            Dim dictKey As String = $"{rec.PersonID}_{rec.EmployeeSchoolID}_{rec.SchoolID}_{rec.SecondaryPayCode}_{rec.HoursType}"
            If Not preProcessedDict.ContainsKey(dictKey) Then
                preProcessedDict.Add(dictKey, rec)
            Else
                ' Adds into the first record stored for the key. These are the new records built
                ' above, so the input summaries are not changed.
                preProcessedDict(dictKey).STHours += rec.STHours
                preProcessedDict(dictKey).OTHours += rec.OTHours
            End If
        Next
        Dim dedupedTimeCardsHours As New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each kvp As KeyValuePair(Of String, TCSummaryHoursByPayCodeItem) In preProcessedDict
            dedupedTimeCardsHours.Add(kvp.Value)
        Next
        Return dedupedTimeCardsHours
    End Function

    Private Function MakeCustomFormatPayrollData(records As BindingList(Of TCSummaryHoursByPayCodeItem), zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key)) As StringBuilder
        ' Six fields per line, joined by commas with no quoting, in the same order as the optional
        ' header.
        Dim nextepOutputFormat = "{0},{1},{2},{3},{4},{5}" & Environment.NewLine
        Dim fileContentTxt As New StringBuilder(1000000)
        ' The header is written only when the option reads "true", ignoring case and surrounding
        ' spaces. A missing or other value writes no header.
        If Support.INI_SharedFileHander.RetrieveBaseValue("[Options]", "includeheader", Me.iniDictionary).ToLower.Trim.Equals("true") Then
            fileContentTxt.AppendFormat(nextepOutputFormat, "EmployeeID", "EmployeeName", "Department", "PayCode", "Hours", "Date")
        End If
        ' Every output line is dated with the end of the range. The invariant culture keeps the
        ' slash as the date separator.
        Dim postDate As String = Me.endDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        For Each ts As TCSummaryHoursByPayCodeItem In records
            If ts.STHours > 0 Then
                ' A merged record holding both hour types produces two lines with the same pay
                ' code, one for its ST hours and one for its OT hours.
                fileContentTxt.AppendFormat(nextepOutputFormat, zalnevelPersonSsnKeyDict(ts.PersonID).Key.Trim, Me.FormatName(ts.PersonName), ts.HoursType, ts.SecondaryPayCode, ts.STHours, postDate)
            End If
            If ts.OTHours > 0 Then
                fileContentTxt.AppendFormat(nextepOutputFormat, zalnevelPersonSsnKeyDict(ts.PersonID).Key.Trim, Me.FormatName(ts.PersonName), ts.HoursType, ts.SecondaryPayCode, ts.OTHours, postDate)
            End If
        Next
        Return fileContentTxt
    End Function

    ''' <summary>
    ''' Turns "Last, First" into "First Last". For example, "Smith, John" becomes "John Smith",
    ''' because the inner space is removed by the final Trim. Text after a second comma is dropped,
    ''' so "Doe, Jane, Ann" becomes "Jane Doe". A name without a comma is returned trimmed and
    ''' otherwise unchanged.
    ''' </summary>
    Private Function FormatName(name As String) As String
        ' Trimming spaces and commas from both ends first means "Smith," becomes "Smith", and
        ' takes the no-comma branch instead of splitting into an empty first name.
        Dim fltName As String = name.Trim({" "c, ","c})

        Dim nextepName As String
        If fltName.Contains(",") Then
            Dim zalnevelFirstLast As String() = fltName.Split(","c)
            nextepName = $"{zalnevelFirstLast(1)} {zalnevelFirstLast(0)}".Trim
        Else
            nextepName = fltName
        End If

        Return nextepName
    End Function

End Class
End Namespace
