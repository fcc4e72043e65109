' Checks a region's time cards against an INI-style configuration dictionary and, when no problems
' are found, writes them out as a comma-separated punch-in/punch-out extract. ProcessPayroll loads
' and filters the time cards and validates the configuration and the employee keys. It collects
' every problem in one error dictionary behind a single fatal flag. On failure it writes that
' dictionary to the output path. Otherwise BuildAdpPunchinPunchout turns the cards into text that
' is saved to that same path. LoadEmployeeKeyPayrollImportSsnToKeyDictionary supplies the
' verify-file data used in the key checks, and the configuration dictionary passed to the
' constructor is read by every step.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center
Public Class Center4839899414

    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    Private ReadOnly _startDate As Date = #1/1/1900#
    Private ReadOnly _endDate As Date = #1/1/1900#
    Private ReadOnly _regionId As Integer
    ''' <summary>
    ''' Holds the caller's dictionary itself, not a copy. Sections are keyed by bracketed names such
    ''' as "[PayCode]", and their entries are looked up with lowercased keys.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))


    ''' <summary>
    ''' Trim is called on folder and filename, so a Nothing argument throws NullReferenceException,
    ''' which the Catch rethrows unchanged. Omitted dates stay at #1/1/1900#, and an omitted region
    ''' is 0.
    ''' </summary>
    Public Sub New(ByVal folder As String, ByVal filename As String, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional ByVal regionid As Integer = 0)
        Try
            _folderName = folder.Trim()
            _filename = filename.Trim()
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary
        Catch ex As Exception
            Throw

        End Try
    End Sub


    ''' <summary>
    ''' Every early exit shows a message box and writes nothing. A run that reaches its end writes
    ''' either the error report or the extract, both to the same folder and file.
    ''' </summary>
    Public Sub ProcessPayroll()

        Try
            Dim fatalerror As Boolean
            Dim errorsLoc = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
            Dim schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay
            ' Built with a literal backslash, while the success path uses Path.Combine on the same
            ' parts, so errors and the extract normally land in one file.
            Dim filePath = $"{_folderName}\{_filename}"


            Dim timeCardCollection As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataByRegionIDByPersonidAndPunchInDateTimeRound(_regionId, "0", _startDate, _endDate, 0)

            ' Skipped cards are removed before the count check, so a range whose cards are all
            ' skipped also reports that there are no time cards.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardCollection, _iniDictionary)

            ' check to makes sure we had timecards to process.
            If (timeCardCollection.Count = 0) Then

                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Despite its name, this variable holds the 'employeekey' setting, not a path. The
            ' section name comes from the region code, so code 3 reads "[PayrollRegion3]".
            Dim verifyfilepath = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
            If verifyfilepath.Trim().Length = 0 Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine} Please set 'employeekey' to ZalnevelIDNum or a UDF.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                Return

            ElseIf verifyfilepath.ToLower.Trim = "zalnevelssn" Then
                MessageBox.Show($"CorporateV10.txt  'employeekey' cannot be ZalnevelSSN.{Environment.NewLine}Please set 'employeekey' to ZalnevelIDNum or a UDF .", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                Return
            End If
            Dim payCodesDict = Paycodes.LoadPayCodeDictionary()
            Dim schoolsMissingAdpCodeList As New List(Of String)
            Dim payCodesMissingPayCodeList As New List(Of String)

            ' Gathers configuration gaps only. The two lists make each missing pay code or school
            ' produce one error, not one per card. An ID missing from payCodesDict or schoolsDict
            ' throws KeyNotFoundException.
            For Each rawItem In timeCardCollection
                ' based on the clocked info figure out what to do.
                Dim clockedpaycode = payCodesDict(rawItem.PayCodeID).PayCodeName.Trim
                ' The pay code name keeps its case for messages and the duplicate list but is
                ' lowercased for the configuration lookup.
                Dim paycodeMapping = INI_SharedFileHander.RetrieveBaseValue("[PayCode]", clockedpaycode.ToLower(), _iniDictionary).Trim

                Dim school = schoolsDict(rawItem.SchoolID).Code

                Dim schoolName = INI_SharedFileHander.RetrieveBaseValue("[ADPSchools]", school.ToLower(), _iniDictionary).Trim
                If paycodeMapping.Length = 0 AndAlso Not payCodesMissingPayCodeList.Contains(clockedpaycode) Then
                    'log the missing paycode
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, school, "Pay Code:        ", $"Pay Code '{clockedpaycode}' is not in the [PayCode] section of the configuration file.", errorsLoc)
                    fatalerror = True
                    payCodesMissingPayCodeList.Add(clockedpaycode)
                End If

                If schoolName.Trim.Length = 0 AndAlso Not schoolsMissingAdpCodeList.Contains(school) Then
                    ' school was missing information.
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, school, "ADP School Code:  ", $"ADPSchool code for school '{school}' is not in the [ADPSchools] section of the configuration file.", errorsLoc)
                    fatalerror = True
                    schoolsMissingAdpCodeList.Add(school)

                End If
            Next

            ' load people 
            Dim personssndudfdict As Dictionary(Of Integer, SSN_Key)

            ' Any value other than ZalnevelIDNum is treated as the name of a UDF holding each
            ' person's key.
            If String.Compare(verifyfilepath.Trim, "ZalnevelSSN", True) <> 0 Then
                If String.Compare(verifyfilepath.Trim, "ZalnevelIDNum", True) = 0 Then
                    personssndudfdict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardCollection)
                Else
                    personssndudfdict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(verifyfilepath, timeCardCollection)
                End If

                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(verifyfilepath, personssndudfdict, schoolsDict, errorsLoc, 1000) Then
                    fatalerror = True
                End If

                ' The verify file is optional. When this setting is blank, the SSN check and the
                ' verify-file comparisons are skipped and only the key check above applies.
                Dim verifyfilepathLoc = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                If verifyfilepathLoc.Trim.Length > 0 Then

                    If Not File.Exists(verifyfilepathLoc) Then
                        MessageBox.Show($"The unable to find verify file {verifyfilepathLoc}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the configuration file.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                        Return
                    End If

                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personssndudfdict, schoolsDict, errorsLoc) Then

                        fatalerror = True
                    End If

                    Dim importIdToSsnDict As New Dictionary(Of String, String)
                    If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importIdToSsnDict, verifyfilepathLoc, errorsLoc, verifyfilepath) Then

                        fatalerror = True
                    End If

                    If EtlSharedPayrollClass.ValidateUdfFileData(verifyfilepath, timeCardCollection, importIdToSsnDict, personssndudfdict, schoolsDict, errorsLoc, "-") Then

                        fatalerror = True
                    End If

                End If
            Else
                MessageBox.Show($"CorporateV10.txt  'employeekey' cannot be ZalnevelSSN.{Environment.NewLine}Please set 'employeekey' to ZalnevelIDNum or a UDF .", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                Return
            End If

            ' Every check above runs before this test, so one run's error file lists all of its
            ' problems at once.
            If fatalerror Then

                Dim message = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {filePath} for your review"
                EtlSharedPayrollClass.OutputErrorInformation(errorsLoc, filePath, message)
                Return

            End If

            ' lets build the file
            If FileHelper.SaveDataToFile(BuildAdpPunchinPunchout(timeCardCollection, _iniDictionary, payCodesDict, personssndudfdict, schoolsDict).ToString(), Path.Combine(_folderName, _filename)) Then
                MessageBox.Show($"Results successfully saved to {Path.Combine(_folderName, _filename)}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If


        Catch ex As Exception
            Throw
        End Try


    End Sub


    ''' <summary>
    ''' Groups cards by each person's numeric key, sorts the keys ascending and writes two lines per
    ''' card: a punch-in line and a punch-out line. The header line is added only when
    ''' "[IncludeHeaded]" has header set to "true".
    ''' </summary>
    Private Function BuildAdpPunchinPunchout(ByRef rawHours As BindingList(Of TimeCardRawDataItem), ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByRef schoolsDict As Dictionary(Of Integer, School)) As StringBuilder

        Dim returnStr As New StringBuilder(1000000)
        If INI_SharedFileHander.RetrieveBaseValue("[IncludeHeaded]", "header", iniDictionary).ToLower.Trim = "true" Then
            returnStr.AppendFormat("{0}{1}", "PERSONNUM,DATE,TIME,LABORACCOUNT,ACCRUAL", Environment.NewLine)
        End If
        Dim clockedpaycode As String
        Dim paycodeMapping As String
        Dim personSsnkeyToTimecardDict As New Dictionary(Of Integer, List(Of TimeCardRawDataItem))
        Dim sortedPersonKeyList As New List(Of Integer)
        ' Indexed directly, so a missing "[ADPSchools]" or "[Accrual]" section throws
        ' KeyNotFoundException. "[EmployeeSkip]" is optional.
        Dim schoolDict = iniDictionary("[ADPSchools]")
        Dim accrualSection = iniDictionary("[Accrual]")
        Dim employeeSkipSection As Dictionary(Of String, String) = Nothing
        If iniDictionary.ContainsKey("[EmployeeSkip]") Then employeeSkipSection = iniDictionary("[EmployeeSkip]")

        For Each rawItem In rawHours
            ' based on the clocked info figure out what to do.
            If Not employeeSkipSection Is Nothing Then
                ' A card is dropped when its person's trimmed, lowercased key appears in
                ' "[EmployeeSkip]" with the value "True", compared ignoring case.
                If employeeSkipSection.ContainsKey(personSsnudfDict(rawItem.PersonID).Key.Trim.ToLower) Then
                    If String.Compare(employeeSkipSection(personSsnudfDict(rawItem.PersonID).Key.Trim.ToLower).Trim, "True", True) = 0 Then
                        Continue For
                    End If
                End If
            End If

            ' Integer.Parse makes the grouping numeric, so keys "100" and "20" sort as 20 then
            ' 100, and "007" and "7" fall into one group. A non-numeric key throws
            ' FormatException.
            Dim adppersonnum = Integer.Parse(personSsnudfDict(rawItem.PersonID).Key)
            If personSsnkeyToTimecardDict.ContainsKey(adppersonnum) Then
                personSsnkeyToTimecardDict(adppersonnum).Add(rawItem)
            Else
                Dim newList = New List(Of TimeCardRawDataItem)
                newList.Add(rawItem)
                personSsnkeyToTimecardDict.Add(adppersonnum, newList)
                sortedPersonKeyList.Add(adppersonnum)
            End If
        Next

        ' Only the person order is sorted. Each person's cards keep the order of the incoming
        ' collection.
        sortedPersonKeyList.Sort()
        For Each sortedKey In sortedPersonKeyList
            Dim rawtimecardList = personSsnkeyToTimecardDict(sortedKey)
            For Each rawItem In rawtimecardList
                ' based on the clocked info figure out what to do.
                clockedpaycode = paycodesDict(rawItem.PayCodeID).PayCodeName.ToLower.Trim
                paycodeMapping = INI_SharedFileHander.RetrieveBaseValue("[PayCode]", clockedpaycode, iniDictionary).Trim
                Dim accruallCode As Boolean = False
                ' The accrual value is lowercased but not trimmed, so " true" does not count as an
                ' accrual.
                If accrualSection.ContainsKey(clockedpaycode) AndAlso accrualSection(clockedpaycode).ToLower = "true" Then
                    accruallCode = True
                End If

                ' ProcessPayroll treats a missing school mapping as fatal before calling here, so
                ' this direct lookup expects the entry to exist.
                Dim schoolName = schoolDict(schoolsDict(rawItem.SchoolID).Code.ToLower)

                Dim personNum = personSsnudfDict(rawItem.PersonID).Key

                ' Every line has five columns. For a normal code the fourth column is school
                ' mapping plus pay mapping and the fifth is empty, giving
                ' "12345,<date>,08:00,S01REG," where the date follows the current culture and the
                ' time is 24-hour.
                If Not accruallCode Then
                    returnStr.AppendFormat("{0},{1},{2},{3},{4}", personNum, rawItem.PunchInDateTimeRound.ToShortDateString, rawItem.PunchInDateTimeRound.ToString("HH:mm"), schoolName & paycodeMapping, Environment.NewLine)
                Else
                    ' For an accrual code the fourth column is left empty and the pay mapping goes
                    ' into the fifth column.
                    returnStr.AppendFormat("{0},{1},{2},,{3}{4}", personNum, rawItem.PunchInDateTimeRound.ToShortDateString, rawItem.PunchInDateTimeRound.ToString("HH:mm"), paycodeMapping, Environment.NewLine)
                End If
                ' The punch-out line leaves both of the last two columns empty, for example
                ' "12345,<date>,16:30,,".
                returnStr.AppendFormat("{0},{1},{2},,{3}", personNum, rawItem.PunchOutDateTimeRound.ToShortDateString, rawItem.PunchOutDateTimeRound.ToString("HH:mm"), Environment.NewLine)
            Next
        Next

        Return returnStr

    End Function

    ''' <summary>
    ''' Reads the verify file one line at a time, taking the first comma field as the SSN and the
    ''' second as the key. Lines with fewer than two fields are ignored. Returns True if any SSN or
    ''' key repeats.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
        Dim fatalError As Boolean
        Dim _regex As New Regex("\s+") ' handles multiple spaces.
        Dim ssn As String
        Dim employeeKeyValue As String
        Dim employeeKeyValueList As New List(Of String)
        Using sr As New StreamReader(filePath)
            Try
                While sr.Peek <> -1

                    ' Each whitespace run becomes one space but is not removed. So "123 , 456"
                    ' yields SSN "123 " and key " 456".
                    Dim currentLine As String() = Split(_regex.Replace(sr.ReadLine, " "), ",")
                    If currentLine.Length > 1 Then
                        ssn = currentLine(0)
                        employeeKeyValue = currentLine(1)

                        ' For a repeated SSN, the first key is kept and the later line is only
                        ' reported.
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            fatalError = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeKeyValue, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)

                        Else
                            importSsnKeyDictionary.Add(ssn, employeeKeyValue)
                        End If

                        ' Keys are compared after trimming, but SSNs are not. So " 456" and "456"
                        ' count as a repeated key, while "123 " and "123" count as different SSNs.
                        If employeeKeyValueList.Contains(employeeKeyValue.Trim) Then
                            fatalError = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeKeyValue, $"{employeeKey} {employeeKeyValue} is duplicated in CorporateV10.txt file.", errorDict)

                        Else
                            employeeKeyValueList.Add(employeeKeyValue.Trim)
                        End If


                    End If


                End While


            Catch ex As Exception
                Throw
            Finally
                sr.Close()
            End Try

        End Using
        Return fatalError


    End Function


End Class
End Namespace
