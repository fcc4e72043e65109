' Produces a comma-separated punch-in/punch-out payroll export for one region and date range,
' driven by a nested dictionary of configuration sections that each map keys to values. The
' constructor stores the region, dates, output location and shared configuration. ProcessExtract
' then loads time cards and validates the configuration, pay codes and employee keys. Most
' problems are collected into one payroll error dictionary so they can be reported together, while
' a few conditions abort at once with a message box. HeaderDataCount and HeaderDataMap must run
' before BuildPunchinPunchout, because they fill the column-layout fields the builder reads; on
' any recorded error the report is written to the export path instead of data.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center
Public Class PRPunchInOut
    Private ReadOnly _targetUsage As UsageContent
    ''' <summary>
    ''' Both are trimmed in the constructor and joined into one path, which receives either the
    ''' export or the error report.
    ''' </summary>
    Private ReadOnly _filename, _folderName As String

    ''' <summary>
    ''' Passed to the raw-hours query and written by the StartDate and EndDate columns; when omitted
    ''' they keep the same default as the constructor's optional parameters.
    ''' </summary>
    Private ReadOnly _startDate As Date = #1/1/1900#, _endDate As Date = #1/1/1900#

    ''' <summary>
    ''' Used both to select time cards and to find the region code that is translated through the
    ''' [RegionCode] section.
    ''' </summary>
    Private ReadOnly _regionId As Integer

    ''' <summary>
    ''' Section name, brackets included such as "[PRData]", to that section's key/value pairs;
    ''' callers here pass lower-cased keys for pay code, school and region lookups.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Loaded once at construction; the builder uses it to turn each card's PrimarySchoolID into a
    ''' school code.
    ''' </summary>
    Private ReadOnly _schoolsDict As Dictionary(Of Integer, School)
    ''' <summary>
    ''' Filled by HeaderDataMap from [PRHeaders], where element n-1 holds the entry keyed n; it
    ''' stays Nothing until that method runs on a present section.
    ''' </summary>
    Private _mappedHeaders As String()
    ''' <summary>
    ''' Filled the same way from [PRData]; each element names the source of one output column,
    ''' interpreted by the Select Case in BuildPunchinPunchout.
    ''' </summary>
    Private _mappedData As String()

    ''' <summary>
    ''' Only stores arguments and loads school details, with no configuration checked here; the
    ''' field refers to the caller's dictionary object, so changes made by either side are visible
    ''' to the other.
    ''' </summary>
    Sub New(ByVal folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
        Try
            _targetUsage = targetUsage
            _folderName = folder.Trim
            _filename = filename.Trim
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary

            _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

        Catch ex As Exception
            ' A bare Throw rethrows the original exception with its stack trace intact.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Checks that abort show a message box and return without writing any file, while later
    ''' problems set hasNonExistPaycodeError and are recorded in payrollErrorDict, so all of them
    ''' are reported together at the end.
    ''' </summary>
    Public Sub ProcessExtract()
        Try
            'Key error data
            Dim payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary

            ' Despite its name, this flag is set by header, key, verify-file and pay code failures
            ' alike, and it decides between writing the error report and writing the export.
            Dim hasNonExistPaycodeError As Boolean = False

            ' This local copy feeds the validation calls, while the builder uses the _schoolsDict
            ' field.
            Dim schoolsDict As Dictionary(Of Integer, School) = Schools.LoadSchoolDetailsAllSchoolsDictionay


            Dim filepath = $"{_folderName}\{_filename}"

            '//Load raw hours
            Dim rawHours As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.
                LoadTCRawDataByRegionID(_regionId, "0", _startDate, _endDate, 0)

            '//Skip employee time cards with skip in the site ini file
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(rawHours, _iniDictionary)

            ' The count is taken after skip-flagged cards are removed, so a range that holds only
            ' skipped employees also aborts here.
            If rawHours.Count = 0 Then
                MessageBox.Show(
                    "No time cards to process in the selected date range",
                    "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' The section name is built from the payroll region code; the value names the
            ' identifier written to the EmployeeID column, either ZalnevelIDNum or a UDF name.
            Dim employeekey As String = INI_SharedFileHander.RetrieveBaseValue(
                $"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)

            If employeekey.Trim.Length = 0 Then
                MessageBox.Show(
                    $"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine} Please set 'employeekey' to ZalnevelIDNum or a UDF.",
                    "Payroll Run Aborted",
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If


            ' The comparison is made after trimming and lower-casing, so any capitalisation of
            ' ZalnevelSSN is rejected.
            If employeekey.ToLower.Trim = "zalnevelssn" Then
                MessageBox.Show(
                    $"CorporateV10.txt  'employeekey' cannot be ZalnevelSSN.{Environment.NewLine}Please set 'employeekey' to ZalnevelIDNum or a UDF .",
                    "Payroll Run Aborted",
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            'Load payCode sto dict
            Dim paycodesDict = Collections.Paycodes.LoadPayCodeDictionary

            '//Paycode errors
            Dim inipaycodeNonExistErrors As New List(Of String)

            ' A missing section is recorded but processing continues; HeaderDataCount then yields
            ' 0 and HeaderDataMap leaves the matching field untouched.
            If Not _iniDictionary.ContainsKey("[PRHeaders]") Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "[PRHeaders] Format Validation", "",
                             $"Missing Payroll Header Mapping: [PRHeaders] is missing.", payrollErrorDict)
                hasNonExistPaycodeError = True
            End If
            If Not _iniDictionary.ContainsKey("[PRData]") Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "[PRData] Format Validation", "",
                             $"Missing Payroll Header Mapping: [PRData] is missing.", payrollErrorDict)
                hasNonExistPaycodeError = True
            End If

            ' HeaderDataMap returns True when it finds a problem and, as a side effect, fills
            ' _mappedHeaders. For example, active keys 1, 2 and 4 give a count of 3, so key 4 is
            ' out of range and an error is recorded.
            Dim HCount As Integer = HeaderDataCount("[PRHeaders]")
            If HeaderDataMap("[PRHeaders]", HCount) Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "[PRHeaders] Format Validation", "",
                                $"Mapped Payroll Header Mapping: Check that all header numbers are in order starting at 1 and no header numbers are skipped.", payrollErrorDict)
                hasNonExistPaycodeError = True
            End If
            Dim DCount As Integer = HeaderDataCount("[PRData]")
            If HeaderDataMap("[PRData]", DCount) Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "[PRData] Format Validation", "",
                                $"Mapped Payroll Data Mapping: Check that all data numbers are in order starting at 1 and no header numbers are skipped.", payrollErrorDict)
                hasNonExistPaycodeError = True
            End If
            ' Equal counts let each header label exactly one data column; a missing section (count
            ' 0) beside a present one also trips this check.
            If HCount <> DCount Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "[PRData]/[PRHeaders] Format Validation", "",
                                $"[PRData]/[PRHeaders] must have the same number of Entries: Check that all entries exist.", payrollErrorDict)
                hasNonExistPaycodeError = True
            End If

            '//Gather paycodes with regard to skipping
            For Each timecard In rawHours
                ' Each unmapped pay code is reported only once, however many cards use it. The
                ' list holds the trimmed name, while the configuration lookup uses its lower-cased
                ' form; cards with zero ST and OT hours never need a mapping.
                Dim paycode As String = paycodesDict(timecard.PayCodeID).PayCodeName.Trim

                Dim mappedPaycodeST As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycode.ToLower, _iniDictionary).Trim

                If timecard.STHours <> 0 OrElse timecard.OTHours <> 0 Then
                    If mappedPaycodeST.Length = 0 AndAlso Not _
                        (inipaycodeNonExistErrors.Contains(paycode)) Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, paycode, "Missing Pay Code",
                            $"Pay Code {paycode} is not in the configuration file",
                            payrollErrorDict)
                        inipaycodeNonExistErrors.Add(paycode)
                        hasNonExistPaycodeError = True
                    End If
                End If
            Next

            '//Gather Employee key
            Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
            ' The ZalnevelIDNum key uses person ids. Any other name is loaded as a UDF key.
            If String.Compare(employeekey.Trim, "ZalnevelSSN", True) <> 0 Then

                ' The match ignores case: ZalnevelIDNum keys employees by person id, and any other
                ' name is read as a UDF key.
                If String.Compare(employeekey.Trim, "ZalnevelIDNum", True) = 0 Then
                    personSsnudfDict = EtlSharedPayrollClass.
                        LoadPersonIdPersonIdToSsnKeyStructureDict(rawHours)
                Else
                    personSsnudfDict = EtlSharedPayrollClass.
                        LoadPersonIdSsnUdfStructureDict(employeekey, rawHours)
                End If

                '//Validate person dictionary for udf key errors
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeekey, personSsnudfDict, schoolsDict, payrollErrorDict, 1000) Then
                    hasNonExistPaycodeError = True
                End If

                '// Validate verify file
                Dim verifyfilepath As String = INI_SharedFileHander.RetrieveBaseValue(
                    $"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim

                ' Verify-file and SSN checks run only when a path is configured; a blank value
                ' skips them entirely.
                If verifyfilepath.Trim.Length > 0 Then

                    ' A configured but missing file aborts the whole run, even if errors have
                    ' already been collected.
                    If Not File.Exists(verifyfilepath) Then
                        MessageBox.Show(
                            $"The unable to find verify file {verifyfilepath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the configuration file.",
                            "Payroll Run Aborted",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)

                        Exit Sub
                    End If

                    'Validate zalnevel SSN's 
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, schoolsDict,
                         payrollErrorDict) Then
                        hasNonExistPaycodeError = True
                    End If

                    'Load mapped file SSN-UDf's into dictionary
                    Dim importSsnToKeyDictionary As New Dictionary(Of String, String)
                    ' The loader fills importSsnToKeyDictionary from the file and returns True if
                    ' it found duplicates.
                    If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnToKeyDictionary, verifyfilepath,
                           payrollErrorDict, employeekey) Then
                        hasNonExistPaycodeError = True
                    End If

                    ' Cross-checks the time cards' employee keys against the values loaded from
                    ' the verify file.
                    If EtlSharedPayrollClass.ValidateUdfFileData(employeekey, rawHours, importSsnToKeyDictionary, personSsnudfDict,
                           schoolsDict, payrollErrorDict, "-") Then
                        hasNonExistPaycodeError = True
                    End If
                End If

            Else
                MessageBox.Show(
                    $"CorporateV10.txt  'employeekey' cannot be ZalnevelSSN.{Environment.NewLine}Please set 'employeekey' to ZalnevelIDNum or a UDF .",
                    "Payroll Run Aborted",
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            If hasNonExistPaycodeError Then
                Dim msg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {filepath} for your review"
                ' The report goes to the same path that would otherwise hold the export.
                EtlSharedPayrollClass.OutputErrorInformation(payrollErrorDict, filepath, msg)
            Else
                '//Save to file
                If FileHelper.SaveDataToFile(BuildPunchinPunchout(rawHours, _iniDictionary, paycodesDict, personSsnudfDict).ToString, IO.Path.Combine(_folderName, _filename)) Then
                    MessageBox.Show($"Results successfully saved to {IO.Path.Combine(_folderName, _filename)}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub


#Region "Build Export Data"
    ''' <summary>
    ''' Groups the cards by school, employee key and punch-in date, sorts the groups, then writes an
    ''' optional header row and one comma-joined row per card. It reads _mappedHeaders and
    ''' _mappedData, so HeaderDataMap must already have run, and every card's PersonID must exist in
    ''' personSsnudfDict.
    ''' </summary>
    Private Function BuildPunchinPunchout(ByRef rawHours As BindingList(Of TimeCardRawDataItem), ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key)) As StringBuilder


        Dim _cPaycode As String = ""
        Dim _mappedPaycodeST As String = ""

        '//create dictionary for each paycode_year
        Dim PaycodeYearDict As New Dictionary(Of String, List(Of TimeCardRawDataItem))
        Dim paycodeYear As String = ""

        Dim yearPaycodeOrderList As New List(Of String)

        'set up script to skipping
        Dim skipRoleDict As New Dictionary(Of String, String)
        ' The skip section is optional; without it the empty dictionary skips nobody.
        If iniDictionary.ContainsKey("[EmployeeSkip]") Then
            skipRoleDict = iniDictionary.Item("[EmployeeSkip]")
        End If


        '//SEPARTION VARIABLES             
        Dim _mappedOTRow As String = ""
        Dim _stringArray As String()

        '//build timeCardsDict
        For Each timeCard As TimeCardRawDataItem In rawHours
            ' A card is skipped when its lower-cased employee key is listed with a value equal to
            ' "True" in any case; for example, an entry e42=true skips key E42.
            If skipRoleDict.ContainsKey(personSsnudfDict(timeCard.PersonID).Key.Trim.ToLower) AndAlso
                String.Compare(skipRoleDict.Item(personSsnudfDict(timeCard.PersonID).Key.Trim.ToLower).Trim, CStr(True), True) = 0 Then
                Continue For
            End If

            ' The group key joins the school id, the employee key and the MM/dd/yyyy punch-in
            ' date; school 7 with key E42 gives "7E42" followed by that date text.
            paycodeYear = timeCard.PrimarySchoolID.ToString.Trim & personSsnudfDict(timeCard.PersonID).Key.
                Trim & timeCard.PunchInDateTimeRound.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)

            If PaycodeYearDict.ContainsKey(paycodeYear) Then
                PaycodeYearDict(paycodeYear).Add(timeCard)
            Else
                Dim _timeCards As New List(Of TimeCardRawDataItem)
                _timeCards.Add(timeCard)
                PaycodeYearDict.Add(paycodeYear, _timeCards)
                ' Each key is added only the first time it appears, so the list holds every group
                ' once.
                yearPaycodeOrderList.Add(paycodeYear) 'Order
            End If
        Next

        '//build timeCardsDict order
        yearPaycodeOrderList.Sort()

        '//Build the file
        Dim mapFirstRowHeader As String = ""
        Dim _mapFirstRow As String = ""

        Dim _entireFile As New StringBuilder(1000000)
        Dim regionDict As Dictionary(Of Integer, RegionBriefInfo) = Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey
        ' The region's code is lower-cased and translated through [RegionCode] into the
        ' MappedRegion column value.
        Dim mappedRegion As String = INI_SharedFileHander.RetrieveBaseValue("[RegionCode]", regionDict(_regionId).RegionCode.ToLower, _iniDictionary).Trim


        'HEADER
        If INI_SharedFileHander.RetrieveBaseValue("[Options]", "includeheader", _iniDictionary).ToLower = "true" Then

            For Each _header In _mappedHeaders
                mapFirstRowHeader = mapFirstRowHeader & _header & ","
            Next
            ' Mid drops the trailing comma before the newline is added.
            mapFirstRowHeader = Mid(mapFirstRowHeader, 1, mapFirstRowHeader.Length - 1) & vbNewLine
            _entireFile.Append(mapFirstRowHeader)
        End If

        '//Iterate through rows
        For Each key2 As String In yearPaycodeOrderList
            For Each _rawItem As TimeCardRawDataItem In PaycodeYearDict.Item(key2)
                _mapFirstRow = ""


                '//Remap _rawitem.PayCode
                _cPaycode = paycodesDict(_rawItem.PayCodeID).PayCodeName.Trim.ToLower
                _mappedPaycodeST = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", _cPaycode, iniDictionary).Trim
                ' The school code is translated through [SchoolCode]; despite the variable name,
                ' this value fills the MappedSchool column.
                _mappedOTRow = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", (_schoolsDict.Item(_rawItem.PrimarySchoolID).Code).ToLower, _iniDictionary).Trim

                Dim _employeeID As String = personSsnudfDict(_rawItem.PersonID).Key


                '// Split EmployeeLName, EmployeeFName
                _stringArray = _rawItem.EmployeeName.Split(",")
                ' Backslash-separated parts of the mapped pay code feed the STDPn columns;
                ' "REG\01\X" gives STDP1 "REG", STDP2 "01" and STDP3 "X".
                Dim _STDP As String() = _mappedPaycodeST.Split("\")

                ' Dates use a fixed MM/dd/yyyy format under the invariant culture, and times use
                ' 24-hour HH:mm.
                Dim _INDate As String = _rawItem.PunchInDateTimeRound.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                Dim _INTime As String = _rawItem.PunchInDateTimeRound.ToString("HH:mm")
                Dim _OUTDate As String = _rawItem.PunchOutDateTimeRound.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                Dim _OUTTime As String = _rawItem.PunchOutDateTimeRound.ToString("HH:mm")

                '//We are making one row in the format
                For Each header In _mappedData
                    Select Case header
                        Case "MappedRegion"
                            _mapFirstRow = _mapFirstRow & mappedRegion & ","
                        Case "MappedSchool"
                            _mapFirstRow = _mapFirstRow & _mappedOTRow & ","
                        Case "EmployeeID"
                            _mapFirstRow = _mapFirstRow & _employeeID & ","
                        Case "EmpFullName"
                            _mapFirstRow = _mapFirstRow & _stringArray(1).Trim & " " & _stringArray(0).Trim & ","
                        Case "EmpLName"
                            _mapFirstRow = _mapFirstRow & _stringArray(0).Trim & ","
                        Case "EmpFMName"
                            _mapFirstRow = _mapFirstRow & _stringArray(1).Trim & ","
                        Case "MappedPaycodeST"
                            _mapFirstRow = _mapFirstRow & _mappedPaycodeST & ","
                        Case "STHours"
                            _mapFirstRow = _mapFirstRow & _rawItem.STHours & ","
                        Case "OTHours"
                            _mapFirstRow = _mapFirstRow & _rawItem.OTHours & ","

                        Case "InDateTime"
                            _mapFirstRow = _mapFirstRow & _INDate & " " & _INTime & ","

                        Case "OutDateTime"
                            _mapFirstRow = _mapFirstRow & _OUTDate & " " & _OUTTime & ","

                        Case "InDate"
                            _mapFirstRow = _mapFirstRow & _INDate & ","
                        Case "InTime"
                            _mapFirstRow = _mapFirstRow & _INTime & ","

                        Case "OutDate"
                            _mapFirstRow = _mapFirstRow & _OUTDate & ","
                        Case "OutTime"
                            _mapFirstRow = _mapFirstRow & _OUTTime & ","

                            'ADDITIONAL MAPPABLE VARIABLES
                        Case "StartDate"
                            ' The "d" format follows the current culture's short date, so these
                            ' columns can be formatted differently from InDate and OutDate.
                            _mapFirstRow = _mapFirstRow & _startDate.ToString("d") & ","
                        Case "EndDate"
                            _mapFirstRow = _mapFirstRow & _endDate.ToString("d") & ","
                        Case "TodaysDate"
                            _mapFirstRow = _mapFirstRow & Date.Today.ToString("d") & ","

                        ' For STDPn, the text left after removing "STDP" is taken as a one-based
                        ' part index; "STDP" alone, or STDP4 when there are three parts, writes an
                        ' empty field.
                        Case Else 'STDPn
                            Dim intValue As Integer = 0
                            If header.Contains("STDP") Then
                                If header.Length > 4 Then 'STDP1
                                    intValue = CInt(header.Replace("STDP", ""))
                                End If
                                If intValue > 0 AndAlso intValue <= _STDP.Length Then
                                    _mapFirstRow = _mapFirstRow & _STDP(intValue - 1) & ","
                                Else
                                    _mapFirstRow = _mapFirstRow & ","
                                End If
                                Exit Select
                            End If
                            ' Any name that matches no case is written literally, so a data entry
                            ' of USD puts USD in that column on every row.
                            _mapFirstRow = _mapFirstRow & header & ","

                    End Select
                Next

                ' Each row loses its trailing comma and ends with a newline, just as the header
                ' row does.
                _mapFirstRow = Mid(_mapFirstRow, 1, _mapFirstRow.Length - 1) & vbNewLine

                _entireFile.Append(_mapFirstRow)

            Next
        Next

        Return _entireFile
    End Function
#End Region
    ''' <summary>
    ''' Validates employee keys from the verify file. Returns true if error was found.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                                                        ByVal filePath As String,
                                                        ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), ByVal employeeKey As String) As Boolean
        ' Left unset, hasError starts as False and only becomes True on a duplicate.
        Dim hasError As Boolean

        Dim ssn As String
        Dim testData As String

        ' Runs of whitespace, tabs included, are collapsed to a single space but are not trimmed.
        Dim regex = New Regex("\s+")
        Dim splitData As String()
        'Testing for duplicate UDF's
        Dim udfList As New List(Of String)

        Using inputStream = New StreamReader(filePath)
            Try
                ' Peek returns -1 once the end of the stream is reached.
                Do While inputStream.Peek <> -1


                    ' For example, a line "A1,\tE42" becomes "A1, E42" and splits into "A1" and "
                    ' E42"; the second field keeps its leading space.
                    splitData = Split(regex.Replace(inputStream.ReadLine, " "), ",")

                    ' Lines with fewer than two fields are ignored, and any fields after the
                    ' second are dropped.
                    If splitData.Length > 1 Then
                        ssn = splitData(0)
                        testData = splitData(1)

                        ' The first occurrence of an SSN is kept and each later one is recorded as
                        ' an error.
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            hasError = True
                            'just read the first dup ssn
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, testData,
                                            $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            importSsnKeyDictionary.Add(ssn, testData)
                        End If
                        'Check for duplicate udf
                        If udfList.Contains(testData.Trim) Then
                            hasError = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, testData,
                                            $"{employeeKey} {testData} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            udfList.Add(testData.Trim)
                        End If
                    End If
                Loop

            Catch ex As Exception
                Throw
            Finally
                inputStream.Close()
            End Try
        End Using

        Return hasError

    End Function

    ''' <summary>
    ''' Counts the entries whose value does not start with ";", which marks a commented-out entry;
    ''' values "Employee", ";old" and "Hours" give 2. If the section is absent, the function's
    ''' default result of 0 is returned.
    ''' </summary>
    Private Function HeaderDataCount(ByVal data As String) As Integer

        Dim HCounter As Integer

        If _iniDictionary.ContainsKey(data) Then
            For Each item In _iniDictionary.Item(data)
                If Left(item.Value, 1) <> ";" Then
                    HCounter = HCounter + 1
                End If
            Next
            HeaderDataCount = HCounter
        End If

    End Function

    ''' <summary>
    ''' Returns True when any active entry has a non-numeric key or a key outside 1 to Count. It
    ''' also stores the array into _mappedHeaders for [PRHeaders], or into _mappedData for any other
    ''' section.
    ''' </summary>
    Private Function HeaderDataMap(ByVal data As String, ByVal Count As Integer) As Boolean
        HeaderDataMap = False
        If _iniDictionary.ContainsKey(data) Then
            ' The array has Count slots, and a count of 0 gives an empty array; a slot whose
            ' number no key uses stays Nothing.
            Dim mapData(Count - 1) As String
            For Each item In _iniDictionary.Item(data)
                If Left(item.Value, 1) <> ";" Then
                    ' Keys must be numeric and fall between 1 and Count, so active entries keyed
                    ' 1, 2 and 3 fill slots 0 to 2 in key order, whatever order the dictionary
                    ' holds them in.
                    If IsNumeric(item.Key) AndAlso CInt(item.Key) <= Count AndAlso CInt(item.Key) >= 1 Then
                        mapData(CInt(item.Key) - 1) = item.Value
                    Else
                        HeaderDataMap = True
                    End If
                End If
            Next
            If data = "[PRHeaders]" Then
                _mappedHeaders = mapData
            Else
                _mappedData = mapData
            End If
        End If
    End Function

End Class
End Namespace
