' Builds a region's extract for a date range. Depending on the usage given to the constructor, it
' either validates time cards and writes a comma-separated payroll file, or runs the general
' ledger and deposit report steps and reports which files exist. The constructor stores the paths,
' dates, region and shared settings dictionary, and loads the school and region lookups that
' payroll uses to find the region code. ProcessExtract is the entry point. The payroll path stops
' with a message when there are no time cards or no employee key; when validation finds errors, it
' writes them to the extract path instead of the payroll file.
Imports CorporateV10.BusinessLayer.General
Imports CorporateV10.BusinessLayer.PayrollLibrary
Imports CorporateV10.Data
Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports CorporateV10.Support.INI_SharedFileHander
Imports ExcelTextStringLibrary

Namespace BusinessLayer.Center
Partial Friend NotInheritable Class Obrovex0000000001
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' Folder and file name joined with a backslash. Payroll output and payroll error output both
    ''' go to this same path.
    ''' </summary>
    Private ReadOnly _extractFilePath As String = ""
    Private ReadOnly _targetUsage As UsageContent
    Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
    Private ReadOnly _regionId As Integer
    Private ReadOnly _optionalValue As String
    Private ReadOnly _startDate As Date = #1/1/1900#
    ''' <summary>
    ''' Used for the payroll time card range and the ledger posting limit.
    ''' </summary>
    Private _endDate As Date = #1/1/1900#
    ''' <summary>
    ''' Settings keyed by section name and then key name. Sections are looked up with their brackets
    ''' included, as in "[ADPFormat]".
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Created fresh in ProcessExtract before each payroll run, so errors never carry over between
    ''' runs.
    ''' </summary>
    Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
    Private _schoolsDict As Dictionary(Of Integer, School)

    ''' <summary>
    ''' Reset to 0 before ledger processing. Afterwards, 1, 2 and 3 select the completion message,
    ''' and any other value reports that no files were created.
    ''' </summary>
    Private _glFileKey As Integer


    ''' <summary>
    ''' Both strings are trimmed before joining, so folder "Out " and file " pr.csv" give
    ''' "Out\pr.csv". The school and region dictionaries are loaded for every usage, not only
    ''' payroll.
    ''' </summary>
    Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0, Optional optionalValue As String = "")
        Try
            _folderName = folder.Trim()
            _filename = filename.Trim()
            _extractFilePath = $"{_folderName}\{_filename}"
            _targetUsage = targetUsage
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary
            _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
            _regionDict = Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()
            _optionalValue = optionalValue

        Catch ex As Exception
            Throw
        End Try

    End Sub

    Public Sub ProcessExtract()
        Try
            ' Usage values other than Payroll and General_Ledger fall through and do nothing.
            If _targetUsage = UsageContent.Payroll Then
                _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                ProcessPayroll()
            ElseIf _targetUsage = UsageContent.General_Ledger Then
                Try
                    _glFileKey = 0 'start with no files saved
                    ProcessGeneralLedger()
                    ' The posting limit is one day past the end date, so an end date of 3/31
                    ' stores 4/1. It is updated before the deposit reports run, whatever the
                    ' ledger step produced.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                    ProcessDepositReports()
                    Dim msg As String = "No files have been created"
                    If _glFileKey = 1 Then
                        msg = "General Ledger files has been created."
                    ElseIf _glFileKey = 2 Then
                        msg = "Deposit Report  file has been created."
                    ElseIf _glFileKey = 3 Then
                        msg = "General Ledger and Deposit Report files have been created."
                    End If
                    MessageBox.Show(msg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch arg As ArgumentException
                    MessageBox.Show(arg.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub

                Catch ex As Exception
                    Throw
                End Try
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

    Private Sub ProcessPayroll()
        Try
            Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem)
            Dim errorDiscoveredFlag As Boolean


            timeCardSummary = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)
            ' Skip-flagged cards are removed before the count check, so a range where every card
            ' is skipped also reports no time cards.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' A false result ends the run without writing any file.
            Dim result As Boolean = EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary)
            If Not result Then
                Exit Sub
            End If

            ' The section name comes from the payroll region code, so code 7 reads "employeekey"
            ' from "[PayrollRegion7]".
            Dim employeeKey As String = RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
            If employeeKey.Trim.Length = 0 Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim paycodesDict As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary()

            Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
            ' The comparison ignores case. "ZalnevelSSN" is checked for SSN errors. "ZalnevelIDNum"
            ' and any other key name are checked for key errors.
            If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                    ' ZalnevelIDNum builds its mapping from the person ids on the time cards. Any
                    ' other key name is passed through to load that person field by name.
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                Else
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                End If

                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                    errorDiscoveredFlag = True
                End If

            Else
                ' ZalnevelSSN uses the same loader as other key names, but it is validated for SSN
                ' errors rather than key errors.
                personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                    errorDiscoveredFlag = True
                End If
            End If

            ' Either validation branch can set the flag. Details accumulate in _payrollErrorDict
            ' and are written in place of the payroll file.
            If errorDiscoveredFlag Then
                'at least one error discovered
                Dim msg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, msg)
                Exit Sub
            End If


            BuildPayrollOutputFile(timeCardSummary, paycodesDict, personSsnudfDict, employeeKey)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), employeeKey As String)
        ' An empty list writes nothing, not even the header.
        If timeCardSummary.Count = 0 Then
            Exit Sub
        End If

        Dim sb As New StringBuilder(150000)
        Dim line As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"
        ' A blank or absent hours3 value means 0 extra column pairs. A value that is present but
        ' not numeric throws an ArgumentException.
        Dim sValue As String = RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim()
        Dim hours3Qty As Integer
        If sValue.Length > 0 AndAlso IsNumeric(sValue) = False Then
            Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
        End If
        If sValue.Length = 0 Then
            hours3Qty = 0
        Else
            hours3Qty = Integer.Parse(sValue)
        End If

        sValue = RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim()
        Dim hours4Qty As Integer
        If sValue.Length > 0 AndAlso IsNumeric(sValue) = False Then
            Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
        End If
        If sValue.Length = 0 Then
            hours4Qty = 0
        Else
            hours4Qty = Integer.Parse(sValue)
        End If

        ' Each count adds a code and amount column pair. For example, hours3 = 2 and hours4 = 1
        ' turn the 6 base columns into 12.
        For i As Integer = 1 To hours3Qty
            line = line & ",Hours 3 Code,Hours 3 Amount"
        Next

        For i As Integer = 1 To hours4Qty
            line = line & ",Hours 4 Code,Hours 4 Amount"
        Next

        ' The region code comes only from the first card's primary school. A school or region
        ' missing from the lookups throws here.
        Dim regionCode As String = _regionDict(_schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode

        sb.AppendFormat("{0}{1}", line, Environment.NewLine)

        Dim arrayOfAllPersonsLines As List(Of String) = New List(Of String)
        Dim personDict As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim outputDateString As String = $"{_endDate.Month:00}{_endDate.Day:00}"
        ' Fills the line list with sort keys and the person dictionary with the text for each key.
        ' Both collections are passed in empty.
        EtlSharedPayrollClass.BuildAdpGeneralOutput(timeCardSummary, _iniDictionary, regionCode, personSsnudfDict, paycodesDict, arrayOfAllPersonsLines, personDict, employeeKey, _schoolsDict, "")
        ' Sorting the keys fixes the output order of person lines. A key with no dictionary entry
        ' is skipped, and a repeated key would append its text twice.
        arrayOfAllPersonsLines.Sort()


        For Each key As String In arrayOfAllPersonsLines
            If personDict.ContainsKey(key) Then
                sb.Append(personDict(key))
            End If
        Next

        ' The success message appears only when the save reports true.
        If FileHelper.SaveDataToFile(sb.ToString(), _extractFilePath) Then
            MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

End Class

End Namespace
