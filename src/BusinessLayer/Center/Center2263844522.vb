' Builds payroll or general ledger extract files for one region and date range, using settings
' from a nested dictionary that maps bracketed section headers to key/value pairs. The constructor
' records the folder, file name, usage, dates and region and loads all schools, and ProcessExtract
' then branches on usage. The payroll path loads time-card summaries, drops flagged entries and
' resolves and validates each person's employee key. If any check fails it writes an error report
' instead of output; otherwise ProcessPayrollFiles groups records by school code and writes one
' file per school plus a combined file. The ledger path calls the shared ledger and deposit
' routines, and Option Compare Text makes every string = comparison here case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports CorporateV10.BusinessLayer.EtlSharedPayrollClass
Imports CorporateV10.BusinessLayer.EtlSharedClass
Imports CorporateV10.BusinessLayer.EtlSharedGeneralLedger
Imports CorporateV10.Data.Collections.Schools
Imports CorporateV10.Data.Collections.TimeCardsPersonsSummaries
Imports CorporateV10.Support.INI_SharedFileHander
Imports CorporateV10.Support.FileHelper

Namespace BusinessLayer.Center
Public Class Center2263844522
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    Private ReadOnly _extractFilePath As String = ""
    Private ReadOnly _targetUsage As UsageContent
    ''' <summary>
    ''' 1900-01-01 is the default for both dates when the caller passes none; the constructor always
    ''' overwrites these fields with its arguments.
    ''' </summary>
    Private ReadOnly _startDate As Date = New Date(1900, 1, 1)
    Private ReadOnly _endDate As Date = New Date(1900, 1, 1)
    Private ReadOnly _regionId As Integer
    ''' <summary>
    ''' Keyed by bracketed section header such as "[EmployeeSkip]", then by setting name; the
    ''' constructor replaces this instance with the caller's dictionary.
    ''' </summary>
    Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Filled by the validation steps in ProcessPayroll and written out by OutputErrorInformation
    ''' when any error was found.
    ''' </summary>
    Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
    Private _schoolsDict As Dictionary(Of Integer, School)
    ''' <summary>
    ''' The completion message in ProcessExtract is chosen from this value as it stands after both
    ''' ledger routines have run.
    ''' </summary>
    Dim _glFileKey As Integer

    Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
        Try
            _folderName = folder.Trim
            _filename = filename.Trim
            ' Path of the combined payroll output, which is also where the error report is saved
            ' when validation fails.
            _extractFilePath = $"{_folderName}\{_filename}"
            _folderName = folder.Trim
            _filename = filename.Trim
            _targetUsage = targetUsage
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary
            ' Used to turn each record's SchoolID into a school code; a SchoolID missing from this
            ' dictionary raises KeyNotFoundException on lookup.
            _schoolsDict = LoadSchoolDetailsAllSchoolsDictionay()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub ProcessExtract()
        Try


            If _targetUsage = UsageContent.Payroll Then
                ' A new error dictionary for each run keeps errors from an earlier call on the
                ' same instance out of this report.
                _payrollErrorDict = CreateNewPayrollErrorDictionary()
                ProcessPayroll()
            ElseIf _targetUsage = UsageContent.General_Ledger Then
                _glFileKey = 0
                Try
                    ProcessGeneralLedger(_regionId, _startDate, _endDate, _iniDictionary, _folderName, _filename, _glFileKey)
                    ProcessDepositReports(_regionId, _startDate, _endDate, _iniDictionary, _folderName, _filename, _glFileKey)
                    ' 1 means the ledger file, 2 the deposit report and 3 both; any other value,
                    ' including the 0 set above, reports that no files were created.
                    Dim sMsg = "No files have been created"
                    If _glFileKey = 1 Then
                        sMsg = "General Ledger file was created."
                    ElseIf _glFileKey = 2 Then
                        sMsg = "Deposit Report  file was created."
                    ElseIf _glFileKey = 3 Then
                        sMsg = "Both General Ledger and Deposit Report files were created."
                    End If

                    MessageBox.Show(sMsg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Catch ex As ArgumentException
                    MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                Catch ex As Exception
                    Throw
                End Try

            Else
                ' Raised inside the outer Try, so it reaches the caller through the rethrow below.
                Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    Private Sub ProcessPayroll()
        Try
            Dim timeCardSummary = Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)

            ' Filtering comes before the empty check, so a range whose cards are all flagged
            ' reports that there are no time cards.
            RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim sSectionHdr = $"[PayrollRegion{PayrollRegionCode}]"
            ' The section name embeds the region code; for example, region code 3 reads
            ' "employeekey" from "[PayrollRegion3]".
            Dim sZalnevelPersonIdKey = RetrieveBaseValue(sSectionHdr, "employeekey", _iniDictionary)

            'Make sure a value was provided for the ZalnevelPersonIdKey
            If sZalnevelPersonIdKey.Trim.Length = 0 Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            'Make sure a valid key is been used for Darwinet
            If sZalnevelPersonIdKey = "ZalnevelSSN" Then
                MessageBox.Show($"ZalnevelSSN is not a valid 'employeekey' for then PayCor System.{Environment.NewLine}Please change to ZalnevelIDNum or a UDF.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Dim paycodesDict = Paycodes.LoadPayCodeDictionary
            Dim deptsDict = Departments.LoadDepartmentDictionary

            'Load the StructureDictionary with Key keyed by PersonId that provides the In-Net employee id or Key based on the ZalnevelPersonIdKey
            Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key)
            ' Only ZalnevelIDNum selects the ID-number lookup; any other value is treated as the
            ' name of a UDF.
            If sZalnevelPersonIdKey.Trim = "ZalnevelIDNum" Then
                zalnevelPersonSsnKeyDict = LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
            Else
                zalnevelPersonSsnKeyDict = LoadPersonIdSsnUdfStructureDict(sZalnevelPersonIdKey, timeCardSummary)
            End If

            ' This path always passes True to the output routine.
            Dim useUdf = True

            Dim errorsExistFlag = False

            ' A True result means the validator recorded at least one error in _payrollErrorDict;
            ' checking still continues below.
            If ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(sZalnevelPersonIdKey, zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict, 6) Then errorsExistFlag = True

            For Each ssnKeyKvp In zalnevelPersonSsnKeyDict
                ' "00123" passes IsNumeric while "A123" is recorded as an error, and the loop
                ' keeps going so that every bad key lands in the report.
                If Not IsNumeric(ssnKeyKvp.Value.Key) Then
                    RecordPayrollError(PayrollError.Issue_With_UDF_Key, _schoolsDict(ssnKeyKvp.Value.SchoolId).Code, ssnKeyKvp.Value.Name, $"Zalnevel {sZalnevelPersonIdKey}({ssnKeyKvp.Value.Key.Trim}) is not numeric.  Employee Number must be numeric.", _payrollErrorDict)
                    errorsExistFlag = True
                End If
            Next

            ' Any recorded error stops the run before a payroll file is written, and the report
            ' goes to the combined output path.
            If errorsExistFlag Then
                Dim sMsg = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                OutputErrorInformation(_payrollErrorDict, _extractFilePath, sMsg)
                Return
            End If

            'Can now process the Payroll Data
            ProcessPayrollFiles(timeCardSummary, zalnevelPersonSsnKeyDict, deptsDict, paycodesDict, useUdf)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub ProcessPayrollFiles(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key), deptsDict As Dictionary(Of Integer, Department), paycodesDict As Dictionary(Of Integer, PayCode), useUdf As Boolean)
        ' Starts with room for a million characters to limit regrowth while every school's content
        ' is appended.
        Dim overAllContent As New System.Text.StringBuilder(1000000)

        Dim personsHoursDict As New Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem))
        Dim schoolCodesList As New List(Of String)
        Dim sSchoolCode As String

        Dim skipDict As Dictionary(Of String, String) = Nothing
        If _iniDictionary.ContainsKey("[EmployeeSkip]") Then skipDict = _iniDictionary.Item("[EmployeeSkip]")

        For Each tcSumItem In timeCardSummary
            'Before processing check if the employee has been marked as being skipped in the Ini
            If skipDict IsNot Nothing AndAlso skipDict.ContainsKey(zalnevelPersonSsnKeyDict(tcSumItem.PersonID).Key.Trim.ToLower) AndAlso skipDict.Item(zalnevelPersonSsnKeyDict(tcSumItem.PersonID).Key.Trim.ToLower).Trim = "True" Then Continue For

            sSchoolCode = _schoolsDict(tcSumItem.SchoolID).Code

            ' Groups records by school code; the first record for a code also adds that code to
            ' schoolCodesList, so the list holds each code once.
            If personsHoursDict.ContainsKey(sSchoolCode) Then
                personsHoursDict.Item(sSchoolCode).Add(tcSumItem)
            Else
                Dim newList As New BindingList(Of TCSummaryHoursByPayCodeItem)
                newList.Add(tcSumItem)
                personsHoursDict.Add(sSchoolCode, newList)
                schoolCodesList.Add(sSchoolCode)
            End If
        Next

        ' Sorting fixes the order in which the school files are written and in which sections
        ' appear in the combined file.
        schoolCodesList.Sort()

        'Loop through each school code and create its own output
        For Each schoolCode In schoolCodesList
            Dim itemsList As BindingList(Of TCSummaryHoursByPayCodeItem)

            If IsDemo Then
                itemsList = New BindingList(Of TCSummaryHoursByPayCodeItem)
                For Each item In personsHoursDict.Item(schoolCode)
                    ' Demo mode caps each school at three records: the count is checked before
                    ' each add, so the loop exits once the list holds three.
                    If itemsList.Count > 2 Then Exit For
                    itemsList.Add(item)
                Next
            Else
                itemsList = personsHoursDict.Item(schoolCode)
            End If

            overAllContent.AppendFormat("Payroll Records for School Code {0}{1}", schoolCode, Environment.NewLine)
            'Create the DarWinNet formatted payroll transactions for the specified month
            Dim DarwinetContent = EtlSharedPayrollDARWINET.CreateDarwinnetOutput(itemsList, _schoolsDict, deptsDict, paycodesDict, zalnevelPersonSsnKeyDict, useUdf, _iniDictionary, _endDate)
            overAllContent.AppendFormat("{0}{1}{1}", DarwinetContent.ToString, Environment.NewLine)
            ' The school code is prefixed to the base file name, so code "A12" with "pay.txt"
            ' gives folder\A12pay.txt.
            Dim newFilePath = $"{_folderName}\{schoolCode}{_filename}"

            SaveDataToFile(DarwinetContent.ToString, newFilePath)
        Next

        ' Written after all per-school files; it holds each school's header line, then its content
        ' followed by a blank line.
        SaveDataToFile(overAllContent.ToString, _extractFilePath)
        ' The count covers only the per-school files, not the combined file saved above.
        MessageBox.Show($"Results successfully saved to {schoolCodesList.Count} payroll files", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
End Namespace
