' Builds a tab-delimited payroll extract file from time card summaries for one date range, driven
' by an INI-style settings dictionary. The constructor fixes the output path, date range, region
' and settings, and loads the school lookup once; ProcessExtract then routes to the payroll path,
' the only one implemented. ProcessPayroll loads the time cards and lookup dictionaries, runs
' ValidateSettingsAndData, then passes the cards through PreProcessTimeCards and
' MakeCustomFormatPayrollData before saving the text. Validation must come first, because the
' later steps index the lookup dictionaries directly and assume every pay code, employee key,
' school code and department mapping has already been found. Problems are gathered in
' PayrollErrorDict and, if there are any, handed to OutputErrorInformation with the extract path
' in place of the payroll data.
Imports CorporateV10.Support
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports System.Text
Imports System.Collections.ObjectModel
Imports CorporateV10.Support.FileHelper
Imports System.ComponentModel

Namespace BusinessLayer.Center


    Public Class Center3849981387

#Region " Class level variables "

        Private ReadOnly FolderName As String
        Private ReadOnly Filename As String
        Private ReadOnly ExtractFilePath As String
        Private ReadOnly TargetUsage As UsageContent
        Private ReadOnly StartDate As DateTime
        Private ReadOnly EndDate As DateTime
        Private ReadOnly RegionId As Integer  ' 0 will be all Regions. Only true for Payroll.
        ''' <summary>
        ''' Settings keyed by section name including its brackets, such as "[Departments]" or
        ''' "[PayCodeST]"; every lookup in this class passes a lowercased key, so entries must match
        ''' that case to be found.
        ''' </summary>
        Private ReadOnly IniDictionary As Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Keyed by school ID and filled once in the constructor; every card's SchoolID is read
        ''' from it with a direct index, so a card whose school is absent raises
        ''' KeyNotFoundException rather than recording an error.
        ''' </summary>
        Private ReadOnly SchoolsDict As Dictionary(Of Integer, School)

        ''' <summary>
        ''' Not ReadOnly because each validation run replaces it with a fresh dictionary, so errors
        ''' never carry over between runs.
        ''' </summary>
        Private PayrollErrorDict As Dictionary(Of PayrollError, List(Of String))

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Both dates default to Nothing, which for DateTime is DateTime.MinValue. The settings
        ''' dictionary is stored by reference, so later changes the caller makes to it are seen
        ''' here. folderName and filename must not be Nothing, since both are trimmed.
        ''' </summary>
        Public Sub New(ByVal folderName As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As DateTime = Nothing, Optional ByVal endDate As DateTime = Nothing, Optional ByVal regionid As Integer = 0)

            Me.FolderName = folderName.Trim
            Me.Filename = filename.Trim
            Me.TargetUsage = targetUsage
            Me.StartDate = startDate
            Me.EndDate = endDate
            Me.RegionId = regionid

            Me.IniDictionary = iniDictionary

            ' The extract and any error report both go to this one path, built from the trimmed
            ' folder and file names.
            Me.ExtractFilePath = $"{Me.FolderName}\{Me.Filename}"

            ' Loaded at construction, so every run on this instance uses the same snapshot of
            ' schools.
            SchoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

        End Sub

#End Region

#Region " Process Extract - entry point "

        Public Sub ProcessExtract()

            ' Only Payroll produces output; the other three named usages raise
            ' NotImplementedException.
            Select Case Me.TargetUsage

                Case UsageContent.Payroll
                    ProcessPayroll()

                Case UsageContent.Accounts_Payable
                    Throw New NotImplementedException("Accounts_Payable")

                Case UsageContent.General_Ledger
                    Throw New NotImplementedException("General_Ledger")

                Case UsageContent.Operations
                    Throw New NotImplementedException("Operations")

                Case Else
                    ' Any usage value not listed returns quietly, with no message and no file.
                    Exit Sub

            End Select

        End Sub

#End Region

#Region " Process Payroll Detail "

        Private Sub ProcessPayroll()

            ' An empty or missing result stops the run here, before any settings are read.
            Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByDepartmentPayCode(Me.RegionId, Me.StartDate, Me.EndDate)
            If timeCardSummary Is Nothing OrElse timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Maps each person on the loaded cards to the key written as the first column of each
            ' output row.
            Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key) = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
            Dim workareaDict As Dictionary(Of Integer, WorkArea) = WorkAreas.GetWorkAreaDictionary
            Dim paycodesDict As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary
            Dim departmentDict As Dictionary(Of Integer, Department) = Collections.Departments.LoadDepartmentDictionary

            ' Checked before validation because both validation and formatting read department
            ' mappings from this section.
            If Not IniDictionary.ContainsKey("[Departments]") Then
                MessageBox.Show("The configuration file is missing a [Departments] section.", "No Mapped Departments", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            Dim mappedDepartments = IniDictionary("[Departments]")

            If Not ValidateSettingsAndData(timeCardSummary, zalnevelPersonSsnKeyDict, workareaDict, paycodesDict, departmentDict, mappedDepartments) Then
                Exit Sub
            End If

            ' Receives the same list that validation changed: skipped pay codes removed and
            ' skipped employees marked.
            Dim preProcessed = PreProcessTimeCards(timeCardSummary, paycodesDict, Me.IniDictionary, workareaDict)

            Dim customPayrollData = Me.MakeCustomFormatPayrollData(preProcessed, zalnevelPersonSsnKeyDict, departmentDict, mappedDepartments)

            ' The builder's whole content is written at once; the Boolean result only selects
            ' which message is shown.
            Dim success = SaveDataToFile(customPayrollData.ToString(), Me.ExtractFilePath)

            If success Then
                MessageBox.Show($"File Written:{Environment.NewLine}{Me.ExtractFilePath}", "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show($"File Failed to Write:{Environment.NewLine}{Me.ExtractFilePath}", "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        End Sub

        Private Function ValidateSettingsAndData(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key), ByVal workareaDict As Dictionary(Of Integer, WorkArea), ByVal payCodesDict As Dictionary(Of Integer, PayCode), ByVal departmentDict As Dictionary(Of Integer, Department), ByVal mappedDepartments As Dictionary(Of String, String)) As Boolean

            ' Checked before the skip pay codes are removed below, so a list emptied by that
            ' removal passes this test.
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process after removing PayCodes to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

            Dim errorsHaveBeenDiscovered As Boolean = False

            ' Reset here so a second call on the same instance starts with no errors.
            Me.PayrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()

            ' Both calls act on the list instance that ProcessPayroll later passes to
            ' PreProcessTimeCards, so their changes decide what is exported.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, Me.IniDictionary)

            EtlSharedPayrollClass.MarkRecordsForEmployeeSkip(timeCardSummary, zalnevelPersonSsnKeyDict, Me.IniDictionary)

            Dim hasNotSkippedEmployee = False

            ' Stops at the first card not marked for skipping; one such card is enough to
            ' continue.
            For Each item In timeCardSummary
                If Not item.EmployeeSkip Then
                    hasNotSkippedEmployee = True
                    Exit For
                End If
            Next

            If Not hasNotSkippedEmployee Then
                MessageBox.Show("No time cards to process after removing Employees to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

            'validate the setting is correct
            Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", Me.IniDictionary)
            ' The only accepted employeekey value is ZalnevelIDNum, compared case-insensitively. A
            ' blank or other value aborts the run before any per-card checks.
            Dim employeeKeyList As New List(Of String) From {"zalnevelidnum"}
            If employeeKey.Trim.Length = 0 OrElse Not employeeKeyList.Contains(employeeKey.ToLower) Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required ""employeekey=ZalnevelIDNum"" setting.{Environment.NewLine}Please add the required setting.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            'make sure all paycodes are mapped first
            For Each timeCard In timeCardSummary

                ' This loop covers every card, including those marked for skipping, so a skipped
                ' employee's unmapped pay code still blocks the run.
                If Not payCodesDict.ContainsKey(timeCard.Paycode) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing PayCode", "0", "PayCodeID: " & timeCard.Paycode & ", is in use in Time Cards but not found in current Zalnevel PayCode collection.", Me.PayrollErrorDict)
                    errorsHaveBeenDiscovered = True
                Else

                    Dim payrollPayCode As String = payCodesDict(timeCard.Paycode).PayCodeName.Trim
                    Dim psc As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payrollPayCode.ToLower, Me.IniDictionary).Trim
                    Dim loc As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payrollPayCode.ToLower, Me.IniDictionary).Trim

                    ' A nonzero value, negative included, needs a [PayCodeST] entry under the
                    ' lowercased pay code name; an empty value means the entry is missing or
                    ' blank.
                    If timeCard.STHours <> 0 And psc.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, SchoolsDict.Item(timeCard.SchoolID).Code, timeCard.PersonName, $"Pay Code ST {payrollPayCode} is not in the CorporateV10.txt", Me.PayrollErrorDict)
                        errorsHaveBeenDiscovered = True
                    End If

                    ' The school check repeats for ST and for OT, so a card with hours of both
                    ' kinds and an unmapped school records the same error twice.
                    If timeCard.STHours <> 0 AndAlso INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", SchoolsDict.Item(timeCard.SchoolID).Code.ToLower, Me.IniDictionary).Trim = "" Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, SchoolsDict.Item(timeCard.SchoolID).Code, timeCard.PersonName, $"School Code {SchoolsDict.Item(timeCard.SchoolID).Code.ToLower} is not in the CorporateV10.txt", Me.PayrollErrorDict)
                        errorsHaveBeenDiscovered = True
                    End If

                    If timeCard.OTHours <> 0 And loc.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, SchoolsDict.Item(timeCard.SchoolID).Code, timeCard.PersonName, $"Pay Code OT {payrollPayCode} is not in the CorporateV10.txt", Me.PayrollErrorDict)
                        errorsHaveBeenDiscovered = True
                    End If

                    If timeCard.OTHours <> 0 AndAlso INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", SchoolsDict.Item(timeCard.SchoolID).Code.ToLower, Me.IniDictionary).Trim = "" Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, SchoolsDict.Item(timeCard.SchoolID).Code, timeCard.PersonName, $"School Code {SchoolsDict.Item(timeCard.SchoolID).Code.ToLower} is not in the CorporateV10.txt", Me.PayrollErrorDict)
                        errorsHaveBeenDiscovered = True
                    End If

                End If

            Next

            'simulate asc error validation
            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, zalnevelPersonSsnKeyDict, SchoolsDict, Me.PayrollErrorDict, 6) Then
                errorsHaveBeenDiscovered = True
            End If

            For Each timeCard In timeCardSummary
                ' Cards whose person is absent from the key dictionary would later fail the direct
                ' index in MakeCustomFormatPayrollData, so they are caught here.
                If Not zalnevelPersonSsnKeyDict.ContainsKey(timeCard.PersonID) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing Employee", "0", "Employee: " & timeCard.PersonName & ", is in use in Time Cards but not found in current Zalnevel Person Ssn Key Dictionary.", Me.PayrollErrorDict)
                    errorsHaveBeenDiscovered = True
                Else
                    Dim KeyToValidate As SSN_Key = zalnevelPersonSsnKeyDict(timeCard.PersonID)
                    ' Both Nothing and an empty key count as invalid, since the key becomes the
                    ' first column of each row.
                    If String.IsNullOrEmpty(KeyToValidate.Key) Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Invalid EmployeeID IDNumber", SchoolsDict(timeCard.SchoolID).SchoolName, "Employee: " & timeCard.PersonName.Trim & ", is in use in Time Cards but does not have a valid Employee Identification Number.", Me.PayrollErrorDict)
                        errorsHaveBeenDiscovered = True
                    End If
                End If
            Next

            For Each timeCard In timeCardSummary
                If Not departmentDict.ContainsKey(timeCard.DepartmentID) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, SchoolsDict(timeCard.SchoolID).SchoolName, timeCard.PersonName, "Department on timecard was not found.", Me.PayrollErrorDict)
                    errorsHaveBeenDiscovered = True
                    ' A card without a department cannot be checked for a mapping, so the second
                    ' test is skipped for it.
                    Continue For
                End If

                Dim departmentName = departmentDict(timeCard.DepartmentID).DepartmentName
                ' Department names are lowercased with the invariant culture here and again in
                ' MakeCustomFormatPayrollData, so the two lookups always agree on the key.
                If Not mappedDepartments.ContainsKey(departmentName.ToLowerInvariant) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, SchoolsDict(timeCard.SchoolID).SchoolName, timeCard.PersonName, $"Department map for {departmentName} was not found in configuration file.", Me.PayrollErrorDict)
                    errorsHaveBeenDiscovered = True
                End If
            Next

            ' All three loops run to the end before this test, so one run reports every problem
            ' found rather than only the first.
            If errorsHaveBeenDiscovered Then
                Dim errorMessage = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {Me.ExtractFilePath} for your review"
                EtlSharedPayrollClass.OutputErrorInformation(Me.PayrollErrorDict, Me.ExtractFilePath, errorMessage)
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Turns each card that is not skipped into up to two cards, one ST-only under its mapped
        ''' ST code and one OT-only under its mapped OT code, then merges matching cards. For
        ''' example, a card with ST 8 and OT 2 under one pay code becomes an ST card of 8 and an OT
        ''' card of 2, each carrying its mapped output code in SecondaryPayCode.
        ''' </summary>
        Private Function PreProcessTimeCards(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByVal paycodesDict As Dictionary(Of Integer, PayCode), ByVal iniDict As Dictionary(Of String, Dictionary(Of String, String)), ByVal workareaDict As Dictionary(Of Integer, WorkArea)) As BindingList(Of TCSummaryHoursByPayCodeItem)

            Dim ps As String
            Dim psc As String
            Dim loc As String

            Dim extraTimeCards As New BindingList(Of TCSummaryHoursByPayCodeItem)

            For Each timeCard In timeCardSummary
                ' Cards marked for skipping pass validation but are dropped here, so they never
                ' reach the output.
                If timeCard.EmployeeSkip Then
                    Continue For
                Else

                    ' Indexed directly; validation has already confirmed that every card's pay
                    ' code is in the dictionary.
                    ps = paycodesDict(timeCard.Paycode).PayCodeName.Trim
                    psc = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", ps.ToLower, iniDict).Trim
                    loc = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", ps.ToLower, iniDict).Trim

                    ' Only positive hours produce a card, so a card with zero or negative hours of
                    ' both kinds yields nothing.
                    If timeCard.STHours > 0 Then
                        ' New objects keep the merge below from changing the cards loaded in
                        ' ProcessPayroll.
                        Dim newTC As New TCSummaryHoursByPayCodeItem
                        newTC.DepartmentID = timeCard.DepartmentID
                        newTC.PersonID = timeCard.PersonID
                        newTC.Paycode = timeCard.Paycode
                        newTC.SecondaryPayCode = psc
                        newTC.STHours = timeCard.STHours
                        newTC.OTHours = 0
                        newTC.EmployeeSchoolID = timeCard.EmployeeSchoolID
                        newTC.PersonName = timeCard.PersonName
                        newTC.SchoolID = timeCard.SchoolID
                        newTC.PrimarySchoolID = timeCard.PrimarySchoolID
                        newTC.WorkArea = timeCard.WorkArea
                        extraTimeCards.Add(newTC)
                    End If

                    If timeCard.OTHours > 0 Then

                        Dim newTC As New TCSummaryHoursByPayCodeItem
                        newTC.DepartmentID = timeCard.DepartmentID
                        newTC.PersonID = timeCard.PersonID
                        newTC.Paycode = timeCard.Paycode
                        newTC.SecondaryPayCode = loc
                        newTC.STHours = 0
                        newTC.OTHours = timeCard.OTHours
                        newTC.EmployeeSchoolID = timeCard.EmployeeSchoolID
                        newTC.PersonName = timeCard.PersonName
                        newTC.SchoolID = timeCard.SchoolID
                        newTC.PrimarySchoolID = timeCard.PrimarySchoolID
                        newTC.WorkArea = timeCard.WorkArea
                        extraTimeCards.Add(newTC)

                    End If


                End If
            Next

            ' Holds the first card seen for each key; later cards with the same key only add their
            ' hours to it.
            Dim summaryList As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
            Dim key As String

            For Each item In extraTimeCards

                ' Cards merge when person, employee school, school, department and mapped output
                ' code all match. The source pay code is not in the key. For example, ST 3.0 and
                ' ST 4.5 under two pay codes that map to the same ST code become one row of 7.5.
                key = $"{item.PersonID}_{item.EmployeeSchoolID}_{item.SchoolID}_{item.DepartmentID}_{item.SecondaryPayCode}"

                If Not summaryList.ContainsKey(key) Then
                    summaryList.Add(key, item)
                Else
                    ' If a pay code's ST and OT codes are the same text, its ST card and OT card
                    ' share a key and merge into one item, for example ST 8 and OT 2 together,
                    ' which MakeCustomFormatPayrollData then writes as two rows.
                    summaryList.Item(key).STHours += item.STHours
                    summaryList.Item(key).OTHours += item.OTHours
                End If

            Next

            Dim consolidatedTimeCardItems As New BindingList(Of TCSummaryHoursByPayCodeItem)

            ' Output order follows the dictionary's enumeration of the merged items.
            For Each item In summaryList
                consolidatedTimeCardItems.Add(item.Value)
            Next

            Return consolidatedTimeCardItems

        End Function

        Private Function MakeCustomFormatPayrollData(ByVal records As BindingList(Of TCSummaryHoursByPayCodeItem), ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key), ByVal departmentDict As Dictionary(Of Integer, Department), ByVal mappedDepartments As Dictionary(Of String, String)) As StringBuilder

            ' Each row has twelve tab-separated columns: key, date, pay code, hours, blank, school
            ' code, blank, department, three blanks and the pay code again in the last column.
            Dim rowString As String = "{0}" & vbTab &
                                      "{1}" & vbTab &
                                      "{2}" & vbTab &
                                      "{3}" & vbTab &
                                      vbTab &
                                      "{4}" & vbTab &
                                      vbTab &
                                      "{5}" & vbTab &
                                      vbTab &
                                      vbTab &
                                      vbTab &
                                      "{2}" & Environment.NewLine
            ' Starts with room for one million characters, so large extracts grow the buffer less
            ' often.
            Dim theText = New StringBuilder(1000000)

            ' The header is written only when the includeheader option reads "true" after
            ' trimming, in any letter case; it uses the same twelve-column layout.
            If INI_SharedFileHander.RetrieveBaseValue("[Options]", "includeheader", Me.IniDictionary).ToLower.Trim.Equals("true") Then
                theText.AppendFormat(rowString, "EmployeeID", "Date", "PayCode", "Hours", "SchoolCode", "Department")
            End If

            ' Every row carries the period end date as month, day and four-digit year with no
            ' separators, not the date of the work.
            Dim formattedDate As String = Me.EndDate.ToString("MMddyyyy")

            For Each data As TCSummaryHoursByPayCodeItem In records

                ' Indexed directly; validation has already confirmed each card's department and
                ' its mapping exist.
                Dim employeeDepartment = mappedDepartments(departmentDict(data.DepartmentID).DepartmentName.ToLowerInvariant)
                ' An item holding both kinds of hours after the merge produces one row for each,
                ' both under the same pay code.
                If data.STHours > 0 Then


                    ' Hours go through AppendFormat with the current culture, so the decimal
                    ' separator follows the machine's settings.
                    theText.AppendFormat(rowString, zalnevelPersonSsnKeyDict(data.PersonID).Key.Trim, formattedDate, data.SecondaryPayCode, data.STHours, INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", SchoolsDict.Item(data.SchoolID).Code.ToLower, Me.IniDictionary).Trim, employeeDepartment)
                End If

                If data.OTHours > 0 Then
                    theText.AppendFormat(rowString, zalnevelPersonSsnKeyDict(data.PersonID).Key.Trim, formattedDate, data.SecondaryPayCode, data.OTHours, INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", SchoolsDict.Item(data.SchoolID).Code.ToLower, Me.IniDictionary).Trim, employeeDepartment)
                End If

            Next

            Return theText

        End Function

        Private Function FormatName(ByVal name As String) As String

            ' Removes commas and spaces from both ends, then turns "Last, First" into "First
            ' Last"; only the first two comma-separated parts are used, so "A, B, C" gives "B A".
            ' A name without a comma comes back trimmed and otherwise unchanged.
            Dim tempName As String = name.Trim(", ".ToCharArray)
            Dim formattedName As String = ""

            If tempName.Contains(",") Then
                Dim nameParts() As String = tempName.Split(CChar(","))
                formattedName = nameParts(1) & " " & nameParts(0)
                formattedName = formattedName.Trim
            Else
                formattedName = tempName
            End If

            Return formattedName

        End Function

#End Region

    End Class

End Namespace
