' Builds either a general-ledger or a payroll extract file for one region and date range,
' depending on the usage given to the constructor, and reports the result in message boxes.
' ProcessExtract sends control to ProcessGeneralLedger or ProcessPayroll. Both paths first check
' their rows against INI mapping sections and write an error report instead of the extract when a
' check fails. The GL path sums journal amounts per translated school code and account and writes
' tab-separated lines. The payroll path validates and filters time cards, splits them into
' straight-time and overtime items, merges duplicates and writes comma-separated lines. The INI
' dictionary, the school lookup loaded once in the constructor, and the extract path are shared by
' every step.
Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support


Namespace BusinessLayer.Center
Public Class Center9473011902
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' Both dates stay at 1/1/1900 unless the constructor is given others. _endDate is the upper
    ''' query bound and is also the date written on every output line of both extracts.
    ''' </summary>
    Private ReadOnly _startDate As Date = #1/1/1900#
    Private ReadOnly _endDate As Date = #1/1/1900#
    Private ReadOnly _regionId As Integer

    ''' <summary>
    ''' Maps a section name, brackets included, to that section's key/value pairs. Lookups below
    ''' pass keys lowercased, except GL account numbers, which are used as they come from the
    ''' journal summary.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

    Private _glFileKey As Integer
    Private _targetUsage As UsageContent
    Private ReadOnly _extractFilePath As String
    ''' <summary>
    ''' Keyed by school ID. The GL path indexes it directly, so a summary row whose SchoolID is
    ''' absent throws KeyNotFoundException.
    ''' </summary>
    Private ReadOnly _schoolsDict As Dictionary(Of Integer, School)

    ''' <summary>
    ''' Rebuilt at the start of every validation run, so errors never carry over from an earlier
    ''' call.
    ''' </summary>
    Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Folder and file name are trimmed and joined with a backslash, e.g. " C:\Out " and "gl.csv"
    ''' give "C:\Out\gl.csv". The caller's INI dictionary object is stored rather than copied, so
    ''' changes the caller makes to it are seen here. Any exception is rethrown unchanged.
    ''' </summary>
    Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionId As Integer = 0)
        Try
            _endDate = endDate
            _folderName = folder.Trim
            _filename = filename.Trim
            _startDate = startDate
            _regionId = regionId
            _iniDictionary = iniDictionary
            _targetUsage = targetUsage
            _extractFilePath = $"{_folderName}\{_filename}"
            _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Any usage other than Payroll or General_Ledger does nothing and shows no message.
    ''' </summary>
    Public Sub ProcessExtract()
        If _targetUsage = UsageContent.Payroll Then
            ProcessPayroll()
        ElseIf _targetUsage = UsageContent.General_Ledger Then
            ProcessGeneralLedger()
        End If
    End Sub

    ''' <summary>
    ''' Runs in two passes over the same summary list: first all mappings are validated, then totals
    ''' are built and written only if nothing failed.
    ''' </summary>
    Private Sub ProcessGeneralLedger()
        Try
            Dim glAccountSummaryList = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
            ' Indexing throws if the section is missing from the INI data, before any row is
            ' checked.
            Dim glAcctCrossRefDict = _iniDictionary("[GLAcctCrossRef]") '    [GLAcctCrossRef]
            Dim schoolCodeTranslation As String
            Dim hasError As Boolean

            ' Let's validate the data and save errors if there are any and quit
            Dim glErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
            For Each glSummary In glAccountSummaryList
                ' The school's code is lowercased before lookup in [SchoolCode]. A trimmed empty
                ' result is treated as "not mapped".
                schoolCodeTranslation = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(glSummary.SchoolID).Code.ToLower, _iniDictionary).Trim

                ' At most one error is recorded per row: the account mapping is checked only when
                ' the school code maps.
                If schoolCodeTranslation = "" Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(glSummary.SchoolID).Code, glSummary.SchoolCode, $"School Code {_schoolsDict(glSummary.SchoolID).Code.ToLower} is not in the CorporateV10.txt", glErrorDict)
                    hasError = True
                ElseIf Not glAcctCrossRefDict.ContainsKey(glSummary.GlAccountNumber) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(glSummary.SchoolID).Code, glSummary.SchoolCode, $"GL Account Number {glSummary.GlAccountNumber} is not in the CorporateV10.txt", glErrorDict)
                    hasError = True
                End If
            Next

            ' The error report sits next to the extract with the same base name and a .txt
            ' extension, e.g. extract "gl.csv" gives "C:\Out\gl.txt".
            If hasError Then
                Dim filename = System.IO.Path.GetFileNameWithoutExtension(_filename)
                Dim errorInformation = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {$"{_folderName}\{filename}.txt"} for your review"
                EtlSharedPayrollClass.OutputErrorInformation(glErrorDict, $"{_folderName}\{filename}.txt", errorInformation)
                Exit Sub
            End If

            Dim departmentDict As New Dictionary(Of String, String)
            ' Totals are keyed by the translated code, not the school ID, so two schools that
            ' translate to the same code are summed together.
            Dim schoolTotalsDict As New Dictionary(Of String, Dictionary(Of String, Double))
            Dim glAcctTypeDict = _iniDictionary("[GlAccountType]")
            For Each glInfo In glAccountSummaryList
                schoolCodeTranslation = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(glInfo.SchoolID).Code.ToLower, _iniDictionary).Trim

                ' Ensure school code is in dictionary
                If Not schoolTotalsDict.ContainsKey(schoolCodeTranslation) Then
                    schoolTotalsDict.Add(schoolCodeTranslation, New Dictionary(Of String, Double))
                End If
                Dim glAcctDict = schoolTotalsDict(schoolCodeTranslation)
                If Not glAcctDict.ContainsKey(glInfo.GlAccountNumber) Then
                    glAcctDict.Add(glInfo.GlAccountNumber, 0)
                End If
                ' Amounts accumulate as Double. Rows with the same translated school and account
                ' are added into one total.
                glAcctDict(glInfo.GlAccountNumber) += glInfo.Amount

                ' Add GL Dept info for later
                If Not departmentDict.ContainsKey(glInfo.GlAccountNumber) Then
                    ' GlType is not checked in the validation pass, so a type missing from
                    ' [GlAccountType] throws KeyNotFoundException here.
                    departmentDict.Add(glInfo.GlAccountNumber, glAcctTypeDict(glInfo.GlType.ToLower))
                End If
            Next

            ' formatString2 builds crossRef.school.department, e.g. cross-ref "4000", school "12",
            ' department "50" give "4000.12.50". Each line is then the end date, a tab, that
            ' string, a tab, and the total.
            Dim formatString As String = "{0}{4}{1}{4}{2}{3}"
            Dim formatString2 As String = "{0}.{1}.{2}"
            Dim strAmount As String
            Dim sbGlOutput As New StringBuilder
            For Each schoolKvp In schoolTotalsDict
                For Each acctKvp In schoolKvp.Value
                    strAmount = String.Format(formatString2, glAcctCrossRefDict(acctKvp.Key), schoolKvp.Key, departmentDict(acctKvp.Key))
                    ' ToShortDateString and the "0.00" format both follow the current culture, so
                    ' the date and decimal separators vary with regional settings. Totals are
                    ' rounded to two places.
                    sbGlOutput.AppendFormat(formatString, _endDate.ToShortDateString, strAmount, acctKvp.Value.ToString("0.00"), Environment.NewLine, vbTab)
                Next
            Next

            ' A False result only shows the error box. Exceptions from any step propagate to the
            ' caller through the rethrow.
            If FileHelper.SaveDataToFile(sbGlOutput.ToString, _extractFilePath) Then
                MessageBox.Show($"File Written:{Environment.NewLine}{_extractFilePath}", "GL File", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show($"File Failed to Write:{Environment.NewLine}{_extractFilePath}", "GL File", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub ProcessPayroll()
        Dim timeCardSummary = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)
        ' A null or empty load ends the run with an informational message and writes no file.
        If timeCardSummary Is Nothing OrElse timeCardSummary.Count = 0 Then
            MessageBox.Show("No time cards to process in the selected date range.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
        Dim workareaDict = WorkAreas.GetWorkAreaDictionary
        Dim paycodesDict = Paycodes.LoadPayCodeDictionary

        ' Let's validate the data and save errors if there are any and quit
        If ValidateSettingsAndData(timeCardSummary, zalnevelPersonSsnKeyDict, workareaDict, paycodesDict) Then
            Dim preProcessedTimeCardSummary = PreProcessTimeCards(timeCardSummary, paycodesDict, _iniDictionary, workareaDict)

            If FileHelper.SaveDataToFile(MakeCustomFormatPayrollData(preProcessedTimeCardSummary, zalnevelPersonSsnKeyDict).ToString, _extractFilePath) Then
                MessageBox.Show($"File Written:{Environment.NewLine}{_extractFilePath}", "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show($"File Failed to Write:{Environment.NewLine}{_extractFilePath}", "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every check passes. Each False path has already either shown a
    ''' message box or written the error report, so the caller only needs to stop.
    ''' </summary>
    Private Function ValidateSettingsAndData(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key), ByVal workareaDict As Dictionary(Of Integer, WorkArea), ByVal payCodesDict As Dictionary(Of Integer, PayCode)) As Boolean
        ' Let's validate the data and save errors if there are any and quit
        _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()

        Dim Hashoseerror = False

        ' Remove any records with paycodes to skip
        EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
        ' Removing skipped pay codes can empty the list. This ends the run with a warning and no
        ' error file.
        If timeCardSummary.Count = 0 Then
            MessageBox.Show("No time cards to process after removing PayCodes to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' Remove any records with employee IDS flagged to be skipped
        EtlSharedPayrollClass.MarkRecordsForEmployeeSkip(timeCardSummary, zalnevelPersonSsnKeyDict, _iniDictionary)
        ' Employee skips are only flagged, not removed, so the list counts as usable when at least
        ' one row is unflagged.
        Dim timeCardsExist As Boolean = False
        For Each timeCardItem In timeCardSummary
            If timeCardItem.EmployeeSkip = False Then
                timeCardsExist = True
                Exit For
            End If
        Next
        If timeCardsExist = False Then
            MessageBox.Show("No time cards to process after removing Employees to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        'Verify EmployeeKey in Ini
        Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
        Dim validEmployeeKeyList As New List(Of String)({"zalnevelidnum"})
        ' The key must equal ZalnevelIDNum, ignoring case. Surrounding whitespace is not trimmed
        ' for the Contains test, and any other value aborts without an error file.
        If employeeKey.Trim.Length = 0 OrElse validEmployeeKeyList.Contains(employeeKey.ToLower) = False Then
            MessageBox.Show($"CorporateV10.txt for this region is missing the required ""employeekey=ZalnevelIDNum"" setting.{Environment.NewLine}Please add the required setting.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Validate External Work Area Codes against Simple Settings
        For Each ts In timeCardSummary
            If workareaDict.ContainsKey(ts.WorkArea) = False Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing WorkArea", "0", $"WorkAreaID: {ts.WorkArea}, is in use in Time Cards but not found in current Zalnevel WorkArea collection.", _payrollErrorDict)
                Hashoseerror = True
            Else
                Dim workAreaName = workareaDict(ts.WorkArea).WorkAreaName.Trim.ToLower
                Dim workAreaMapping = INI_SharedFileHander.RetrieveBaseValue("[ZalnevelWorkAreaToNextepDepartment]", workAreaName, _iniDictionary).Trim
                If String.IsNullOrEmpty(workAreaMapping) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing WorkArea Mapping", "0", $"WorkArea: {workAreaName}, is in use in Time Cards but not mapped to a Nextep Department in the CorporateV10.txt file.", _payrollErrorDict)
                    Hashoseerror = True
                End If
            End If
        Next

        ' Validate External Paycodes Codes against Simple Settings in INI
        For Each ts In timeCardSummary
            If payCodesDict.ContainsKey(ts.Paycode) = False Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing PayCode", "0", $"PayCodeID: {ts.Paycode}, is in use in Time Cards but not found in current Zalnevel PayCode collection.", _payrollErrorDict)
                Hashoseerror = True
            Else
                ' The name is lowercased but not trimmed here, while PreProcessTimeCards trims
                ' before lowercasing. Both ST and OT mappings are required even for a row that has
                ' only one kind of hours.
                Dim paycodeName = payCodesDict(ts.Paycode).PayCodeName.ToLower
                Dim paycodeIniValue_ST = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName, _iniDictionary).Trim
                Dim paycodeIniValue_OT = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName, _iniDictionary).Trim
                If String.IsNullOrEmpty(paycodeIniValue_ST) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing PayCode Mapping ST", "0", $"PayCode: {paycodeName}, is in use in Time Cards but not mapped to a Nextep PayCodeST in the CorporateV10.txt file.", _payrollErrorDict)
                    Hashoseerror = True
                End If

                If String.IsNullOrEmpty(paycodeIniValue_OT) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing PayCode Mapping OT", "0", $"PayCode: {paycodeName}, is in use in Time Cards but not mapped to a Nextep PayCodeOT in the CorporateV10.txt file.", _payrollErrorDict)
                    Hashoseerror = True
                End If
            End If
        Next

        'Validate Employee Key
        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict, 6) Then Hashoseerror = True

        'Validate Employee in time card exist in zalnevelPersonSsnKeyDict
        For Each timeCardItem In timeCardSummary
            If zalnevelPersonSsnKeyDict.ContainsKey(timeCardItem.PersonID) = False Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing Employee", "0", $"Employee: {timeCardItem.PersonName}, is in use in Time Cards but not found in current Zalnevel Person Ssn Key Dictionary.", _payrollErrorDict)
                Hashoseerror = True
            Else
                ' An empty key only sets the flag here. Any message for it comes from the
                ' key-structure validation above.
                If String.IsNullOrEmpty(zalnevelPersonSsnKeyDict(timeCardItem.PersonID).Key) Then Hashoseerror = True
            End If
        Next

        If Hashoseerror Then
            Dim errorInformation = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
            ' The report is written to _extractFilePath itself, so on failure the extract path
            ' holds errors instead of payroll data. The GL path uses a separate .txt file instead.
            EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorInformation)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Splits each unflagged row into up to two items: one for straight time with the ST-mapped
    ''' code and one for overtime with the OT-mapped code. HoursType carries the mapped department.
    ''' For example, 8 ST and 2 OT hours on a pay code mapped to REG and OVT give items (8, 0, REG)
    ''' and (0, 2, OVT). Rows with hours of zero or less produce nothing. iniDict and _iniDictionary
    ''' are the same object when called from ProcessPayroll.
    ''' </summary>
    Private Function PreProcessTimeCards(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByVal paycodesDict As Dictionary(Of Integer, PayCode), ByVal iniDict As Dictionary(Of String, Dictionary(Of String, String)), ByVal workareaDict As Dictionary(Of Integer, WorkArea)) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim paycodeName As String
        Dim paycodeIniValue_ST As String
        Dim paycodeIniValue_OT As String

        ' Expand ST/OT and Make Updates
        Dim customPayrollList = New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each ts In timeCardSummary
            If ts.EmployeeSkip = False Then
                ' Direct indexing relies on validation having passed. A pay code or work area
                ' missing from its dictionary would throw here.
                paycodeName = paycodesDict(ts.Paycode).PayCodeName.Trim
                paycodeIniValue_ST = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName.ToLower, iniDict).Trim
                paycodeIniValue_OT = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName.ToLower, iniDict).Trim

                Dim workAreaName = workareaDict(ts.WorkArea).WorkAreaName.Trim.ToLower
                Dim workAreaIdIniValue = INI_SharedFileHander.RetrieveBaseValue("[ZalnevelWorkAreaToNextepDepartment]", workAreaName, _iniDictionary).Trim

                If ts.STHours > 0 Then
                    Dim newItem As New TCSummaryHoursByPayCodeItem
                    newItem.DepartmentID = ts.DepartmentID
                    newItem.PersonID = ts.PersonID
                    newItem.Paycode = ts.Paycode
                    newItem.SecondaryPayCode = paycodeIniValue_ST
                    newItem.STHours = ts.STHours
                    newItem.OTHours = 0
                    newItem.EmployeeSchoolID = ts.EmployeeSchoolID
                    newItem.PersonName = ts.PersonName
                    newItem.SchoolID = ts.SchoolID
                    newItem.PrimarySchoolID = ts.PrimarySchoolID
                    newItem.WorkArea = ts.WorkArea
                    newItem.HoursType = workAreaIdIniValue
                    customPayrollList.Add(newItem)
                End If
                If ts.OTHours > 0 Then
                    Dim newItem As New TCSummaryHoursByPayCodeItem
                    newItem.DepartmentID = ts.DepartmentID
                    newItem.PersonID = ts.PersonID
                    newItem.Paycode = ts.Paycode
                    newItem.SecondaryPayCode = paycodeIniValue_OT
                    newItem.STHours = 0
                    newItem.OTHours = ts.OTHours
                    newItem.EmployeeSchoolID = ts.EmployeeSchoolID
                    newItem.PersonName = ts.PersonName
                    newItem.SchoolID = ts.SchoolID
                    newItem.PrimarySchoolID = ts.PrimarySchoolID
                    newItem.WorkArea = ts.WorkArea
                    newItem.HoursType = workAreaIdIniValue
                    customPayrollList.Add(newItem)
                End If
            End If
        Next

        ' Add origial values from the same employee with the same paycode and dept
        Dim payrollDict As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
        Dim dictKey As String
        For Each tc In customPayrollList
            dictKey = $"{tc.PersonID}_{tc.EmployeeSchoolID}_{tc.SchoolID}_{tc.SecondaryPayCode}_{tc.HoursType}"
            If Not payrollDict.ContainsKey(dictKey) Then
                payrollDict.Add(dictKey, tc)
            Else
                payrollDict(dictKey).STHours += tc.STHours
                ' When the ST and OT mappings give the same code, an ST item and an OT item share
                ' a key, and the merged item ends up with both hour kinds above zero.
                payrollDict(dictKey).OTHours += tc.OTHours
            End If
        Next

        ' The result follows the dictionary's enumeration order, not the order of the source rows.
        Dim finalList = New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each kvp In payrollDict
            finalList.Add(kvp.Value)
        Next
        Return finalList
    End Function

    Private Function MakeCustomFormatPayrollData(ByVal records As BindingList(Of TCSummaryHoursByPayCodeItem), ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key)) As StringBuilder
        ' Each line is employee key, name, mapped pay code, hours and date, separated by commas
        ' without quoting.
        Dim formatString = "{0},{1},{2},{3},{4}" & Environment.NewLine
        Dim extractFile As New StringBuilder(1000000)

        ' The header is written only when [Options] includeheader is "true", ignoring case and
        ' surrounding spaces.
        If INI_SharedFileHander.RetrieveBaseValue("[Options]", "includeheader", _iniDictionary).ToLower.Trim.Equals("true") Then extractFile.AppendFormat(formatString, "EmployeeID", "EmployeeName", "PayCode", "Hours", "Date")

        ' The invariant culture keeps "/" as the date separator. ToShortDateString in the GL file
        ' depends on regional settings.
        Dim PayDate = _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)

        For Each line In records
            ' A merged item with both ST and OT hours writes two lines with the same pay code, one
            ' per hour kind. Hours use the default numeric formatting of the current culture.
            If line.STHours > 0 Then extractFile.AppendFormat(formatString, zalnevelPersonSsnKeyDict(line.PersonID).Key.Trim, FormatName(line.PersonName), line.SecondaryPayCode, line.STHours, PayDate)
            If line.OTHours > 0 Then extractFile.AppendFormat(formatString, zalnevelPersonSsnKeyDict(line.PersonID).Key.Trim, FormatName(line.PersonName), line.SecondaryPayCode, line.OTHours, PayDate)
        Next

        Return extractFile
    End Function

    ''' <summary>
    ''' Swaps "Last, First" into "First Last" after trimming spaces and commas from both ends. For
    ''' example, "Smith, John" splits into "Smith" and " John", giving " John Smith", which is
    ''' trimmed to "John Smith". With more commas, only the first two parts are used: "Smith, John,
    ''' Jr" gives "John Smith". A name without a comma is returned after the end-trim only.
    ''' </summary>
    Private Function FormatName(name As String) As String
        Dim RemoveSpacesAndComma = name.Trim(" "c, ","c)
        Dim splitName() As String
        If RemoveSpacesAndComma.Contains(",") Then
            splitName = RemoveSpacesAndComma.Split(","c)
            Return $"{splitName(1)} {splitName(0)}".Trim
        Else
            Return RemoveSpacesAndComma
        End If
    End Function

End Class
End Namespace
