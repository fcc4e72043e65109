' Builds a payroll extract file for one region and date range from per-person time-card summaries,
' using column titles taken from the settings. The constructor stores the output path and settings
' and loads the school and region lookups, and ProcessExtract runs ProcessPayroll only for the
' payroll usage. ProcessPayroll filters the time cards, checks required settings, and validates
' identities by the employeekey scheme, reading an optional verify file through
' LoadEmployeeKeyPayrollImportSsnToKeyDictionary. All validations feed one error dictionary and
' flag, and any error writes a report to the extract path instead of data. Otherwise
' BuildPayrollOutputFile writes a header whose extra columns are named from the extra-hours
' section, appends the shared builder's per-employee text in key order, and the result is saved.
Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Friend NotInheritable Class RNPR

        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Folder and file name joined with a backslash; receives either the extract or the error
        ''' report from one run.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent

        Private ReadOnly _regionId As Integer
        Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)

        ''' <summary>
        ''' Both dates default to 1 January 1900 and are passed unchanged to the time-card summary
        ''' load.
        ''' </summary>
        Private ReadOnly _startDate As Date = New Date(1900, 1, 1)
        Private _endDate As Date = New Date(1900, 1, 1)

        ''' <summary>
        ''' Recreated on every ProcessExtract call and sized for one million characters, so earlier
        ''' output never leaks into a new run.
        ''' </summary>
        Private _outputDataSB As StringBuilder
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Collects every validation error of a run; written out as a report when any check fails.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Every school keyed by school ID; used by validation and to look up the region code for
        ''' the header rows.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)

        ''' <summary>
        ''' Folder and file name are trimmed before joining. The school and region lookups load
        ''' here, so a failure loading them surfaces from construction. The settings dictionary is
        ''' stored as the same reference that was passed in.
        ''' </summary>
        Public Sub New(folder As String,
                       filename As String,
                       targetUsage As UsageContent,
                       ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                       Optional startDate As Date = #01/01/1900#,
                       Optional endDate As Date = #01/01/1900#,
                       Optional regionid As Integer = 0)
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = $"{_folderName}\{_filename}"

                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate

                _regionId = regionid
                _iniDictionary = iniDictionary

                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
                _regionDict = Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Any usage other than payroll only resets the buffer. The buffer and error dictionary
        ''' must exist before ProcessPayroll, which writes into both.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                _outputDataSB = New StringBuilder(1000000)
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ProcessPayroll()
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The early exits (no time cards after filtering, a failed extra-hours check, a blank
        ''' employeekey) each end the run with no file written.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                If EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) = False Then
                    Exit Sub
                End If

                Dim employeeKeyDetail As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                If employeeKeyDetail.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' Raised by any failing check; the checks that follow still run, so the report
                ' covers every problem found.
                Dim errorsDiscovered As Boolean
                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)

                ' employeekey picks the identity scheme and is compared trimmed and
                ' case-insensitively. "ZalnevelSSN" checks SSNs only, "ZalnevelIDNum" maps person
                ' IDs, and any other value is used as a UDF name.
                If String.Compare(employeeKeyDetail.Trim, "ZalnevelSSN", True) <> 0 Then

                    If String.Compare(employeeKeyDetail.Trim, "ZalnevelIDNum", True) = 0 Then

                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyDetail, timeCardSummary)
                    End If

                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyDetail, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then errorsDiscovered = True

                    ' When verifyfilepath is blank, the verify-file checks are skipped and only
                    ' the key check above applies.
                    Dim iniPath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim()

                    If iniPath.Trim.Length > 0 Then
                        ' A configured path that does not exist ends the run immediately, so
                        ' errors recorded so far are not written.
                        If IO.File.Exists(iniPath) = False Then
                            MessageBox.Show($"The unable to find verify file {iniPath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If


                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then errorsDiscovered = True

                        ' THIS INFORMATION IS COMING FROM A FILE
                        Dim importSsnKeyDict As New Dictionary(Of String, String)
                        ' The file's SSN-to-key pairs are then compared by the shared check with
                        ' the time cards and the identity map.
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDict, iniPath, _payrollErrorDict, employeeKeyDetail) Then errorsDiscovered = True

                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKeyDetail, timeCardSummary, importSsnKeyDict, personSsnudfDict, _schoolsDict, _payrollErrorDict, "-") Then errorsDiscovered = True

                    End If

                Else
                    ' The SSN scheme still goes through the UDF loader, with the employeekey value
                    ' itself passed as the name.
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyDetail, timeCardSummary)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then errorsDiscovered = True

                End If

                If errorsDiscovered Then
                    Dim infoMessage As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}" &
                                                $"All error have been written to {_extractFilePath} for your review"

                    ' The report is written where the extract would go, and no extract is built.
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, infoMessage)
                    Exit Sub
                End If

                BuildPayrollOutputFile(timeCardSummary, paycodesDict, personSsnudfDict, employeeKeyDetail)

                ' The completion message appears only when the save returns True.
                If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Each line is trimmed, whitespace runs are collapsed to single spaces, and it is split on
        ''' spaces; field 1 is the SSN and field 2 the key, further fields are ignored, and lines
        ''' with fewer than two fields are skipped. Example: "  B2   K9 " gives SSN "B2" and key
        ''' "K9". A repeated SSN keeps its first key and a repeated key is also recorded; reading
        ''' goes on so every duplicate reaches the report. Returns True when any duplicate was
        ''' found.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                                                     filePath As String,
                                                     ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                     employeeKey As String) As Boolean
            Dim regEx As New Regex("\s+")
            Dim ssn As String
            Dim keyID As String
            Dim row() As String
            Dim userIdList As New List(Of String)
            Dim errorsDiscovered As Boolean

            Using sr As New IO.StreamReader(filePath)
                Try
                    Do While sr.Peek() <> -1
                        row = Split(regEx.Replace(sr.ReadLine.Trim, " "), " ")
                        If row.Length > 1 Then
                            ssn = row(0)
                            keyID = row(1)

                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                errorsDiscovered = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, keyID, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, keyID)
                            End If

                            If userIdList.Contains(keyID.Trim) Then
                                errorsDiscovered = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, keyID, $"{employeeKey} {keyID} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                userIdList.Add(keyID.Trim)
                            End If
                        End If
                    Loop

                Catch ex As Exception
                    Throw
                Finally
                    sr.Close()
                End Try

                Return errorsDiscovered

            End Using
        End Function

        ''' <summary>
        ''' Writes a header whose extra columns are named from settings, then each employee's text
        ''' in sorted key order.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                           ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                           ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                           employeeKey As String)

            If timeCardSummary.Count = 0 Then Exit Sub
            ' The extra-hours section must exist, since the Item lookup throws
            ' KeyNotFoundException when it is absent.
            Dim extraHoursDict As Dictionary(Of String, String) = _iniDictionary.Item("[ADPExtraHours]")
            Dim secondLine As String = "Emp #,Pay,First Name,Last Name,Dept.,Default Rate,Reg Hours,OT Hours,Amount"

            Dim hours3s As Integer
            Dim valueString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim()
            ' A non-empty, non-numeric hours3 value throws here, ending the run before anything is
            ' saved.
            If valueString.Length > 0 AndAlso Not IsNumeric(valueString) Then Throw New ArgumentException($"Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            If valueString.Length = 0 Then
                hours3s = 0
            Else
                hours3s = Integer.Parse(valueString)
            End If

            Dim hours4s As Integer
            valueString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim()
            If valueString.Length > 0 AndAlso Not IsNumeric(valueString) Then Throw New ArgumentException($"Under [ADPFormat], hours4 must have a numeric value of 0-99")
            If valueString.Length = 0 Then
                hours4s = 0
            Else
                hours4s = Integer.Parse(valueString)
            End If

            ' Each extra-hours value has the form "group/index/title"; group "3" or "4" picks the
            ' map, and index maps to the column title. Example: "3/1/Sick" stores "1" -> "Sick" in
            ' hours3Dict. A value needs at least three slash-separated parts, and a repeated index
            ' within a group makes Add throw.
            Dim hours3Dict As New Dictionary(Of String, String)
            Dim hours4Dict As New Dictionary(Of String, String)
            Dim arrayOfValues(3) As String

            For Each kvp In extraHoursDict
                arrayOfValues = kvp.Value.Split("/")
                If arrayOfValues(0) = "3" Then
                    hours3Dict.Add(arrayOfValues(1), arrayOfValues(2))
                End If
                If arrayOfValues(0) = "4" Then
                    hours4Dict.Add(arrayOfValues(1), arrayOfValues(2))
                End If
            Next

            ' Columns are appended by index from 1 up to the count, so every index in that range
            ' must be present. Example: hours3 = 2 with entries "3/1/Sick" and "3/2/Vac" appends
            ' ",Sick,Vac"; a missing index throws KeyNotFoundException. A count of zero or less
            ' adds no columns.
            For h3i As Integer = 1 To hours3s
                secondLine &= "," & hours3Dict.Item(CStr(h3i))
            Next

            For h4j As Integer = 1 To hours4s
                secondLine &= "," & hours4Dict.Item(CStr(h4j))
            Next

            ' The region code comes from the first summary's primary school and applies to the
            ' whole extract; a school or region missing from the lookups throws.
            Dim regionCode As String = _regionDict.Item(_schoolsDict.Item(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode

            _outputDataSB.AppendFormat("{0}{1}", secondLine, Environment.NewLine)

            Dim sortedEmployeeList As New List(Of String)
            Dim timeCardSummaryByEmployeeStringDict As New Dictionary(Of String, String)
            ' Building Output Data.
            EtlSharedPayrollClass.BuildRNPROutput(timeCardSummary, _iniDictionary, regionCode, personSsnudfDict, paycodesDict, sortedEmployeeList, timeCardSummaryByEmployeeStringDict, employeeKey, _schoolsDict, "")
            ' Keys sort as strings with the default comparer, so digit keys order "10" before "9".
            sortedEmployeeList.Sort()
            ' Building Output Data.
            For Each key In sortedEmployeeList
                ' Keys without text in the dictionary are skipped instead of throwing.
                If timeCardSummaryByEmployeeStringDict.ContainsKey(key) Then
                    _outputDataSB.Append(timeCardSummaryByEmployeeStringDict(key))
                End If
            Next

        End Sub
    End Class
End Namespace
