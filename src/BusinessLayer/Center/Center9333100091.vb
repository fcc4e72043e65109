' Builds ADP payroll import files for one region from time-card hours summaries, or writes an
' error report instead when validation fails. ProcessPayroll loads the summaries for the date
' range and region and checks the shared INI dictionary for each school's company code, file name
' and batch. It then resolves every person's employee key and collects problems in one error
' dictionary. If any were collected, the report goes to the file named at construction and the run
' stops; otherwise skipped employees are dropped and BuildPayrollOutputFile writes one file per
' company code into the folder.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Support
Namespace BusinessLayer.Center
Public Class Center9333100091

    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' The optional constructor parameters use the same default, and the constructor always assigns
    ''' these fields, so these initializers are always replaced.
    ''' </summary>
    Private ReadOnly _startDate As Date = #12/30/1899#
    Private ReadOnly _endDate As Date = #12/30/1899#
    Private ReadOnly _regionId As Integer
    ''' <summary>
    ''' Keyed by region ID; BuildPayrollOutputFile uses it to turn a school's region ID into the
    ''' region code shown in its log text and passed to the shared builder.
    ''' </summary>
    Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
    ''' <summary>
    ''' Sections are keyed by bracketed names such as "[ADPBatch]", each mapping keys to values;
    ''' every INI lookup in this class reads this one dictionary.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Folder and file name are trimmed; the file name is used only for the error report, while
    ''' output file names come from the INI. Region info is loaded here, before any payroll call.
    ''' </summary>
    Public Sub New(ByVal folder As String, ByVal filename As String, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #12/30/1899#, Optional ByVal endDate As Date = #12/30/1899#, Optional ByVal regionid As Integer = 0)
        Try
            _folderName = folder.Trim
            _filename = filename.Trim
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary
            _regionDict = Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey

        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Besides collecting validation errors, the run can end early with a message box alone and no
    ''' error report: when no time cards remain, when extra-hours validation fails, when employeekey
    ''' is blank, or when the verify file is absent.
    ''' </summary>
    Public Sub ProcessPayroll()
        Try
            Dim errorDictionary = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary

            Dim schoolsDict As Dictionary(Of Integer, School) = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Dim fullFileName = String.Format("{0}\{1}", _folderName, _filename)
            Dim hasErrors As Boolean
            Dim timeCardsHrsByPaycodeSummary As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
            'Load and Filter timecards
            timeCardsHrsByPaycodeSummary = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)
            ' Skip-flagged cards are removed before the count check, so a range whose cards are
            ' all skipped is treated as having none.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardsHrsByPaycodeSummary, _iniDictionary)
            If timeCardsHrsByPaycodeSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            Dim schoolIdList As New List(Of Integer)
            Dim adpCompanyCode As String

            'Make sure the ini has the needed keys and all keys have values
            'Verify that all schools have adpcompanycode

            For Each summary In timeCardsHrsByPaycodeSummary
                ' Each primary school is checked once, however many summaries share it. A school
                ' ID missing from schoolsDict raises KeyNotFoundException, which is rethrown.
                If schoolIdList.Contains(summary.PrimarySchoolID) Then
                    Continue For
                Else
                    schoolIdList.Add(summary.PrimarySchoolID)
                    ' The company code is found under the lowercased school code; the file name
                    ' and batch checks below then look up the lowercased company code.
                    adpCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", schoolsDict(summary.PrimarySchoolID).Code.ToLower, _iniDictionary).Trim
                    If adpCompanyCode.Trim.Length = 0 Then
                        ' When the company code is blank, the file name and batch checks are
                        ' skipped for that school, so one error is recorded instead of three.
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(summary.PrimarySchoolID).SchoolName, "Missing ADP Company Code", String.Format("The ADPCompanyCode for  {0} is missing in CorporateV10.txt file.", schoolsDict(summary.PrimarySchoolID).Code), errorDictionary)
                        hasErrors = True

                    Else
                        If INI_SharedFileHander.RetrieveBaseValue("[ADPFileName]", adpCompanyCode.ToLower, _iniDictionary).Trim.Trim.Length = 0 Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(summary.PrimarySchoolID).SchoolName, "Missing ADP file name", String.Format("The ADPFileName for  ADP Company Code {0} is missing in CorporateV10.txt file.", adpCompanyCode), errorDictionary)
                            hasErrors = True
                        End If
                        If INI_SharedFileHander.RetrieveBaseValue("[ADPBatch]", adpCompanyCode.ToLower, _iniDictionary).Trim.Trim.Length = 0 Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(summary.PrimarySchoolID).SchoolName, "Missing ADP Batch", String.Format("The ADP Batch for  ADP Company Code {0} is missing in CorporateV10.txt file.", adpCompanyCode), errorDictionary)
                            hasErrors = True
                        End If
                    End If
                End If

            Next
            ' A failed extra-hours check ends the run here without writing the error report built
            ' so far.
            If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then
                Exit Sub
            End If


            'GetEmployeeDictionary
            Dim employeekey As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)
            If employeekey.Trim.Length = 0 Then
                MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If


            'LoadPaycode Dictionary
            Dim paycodesDict As Dictionary(Of Integer, PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary
            Dim personSsnUdfDictionary As Dictionary(Of Integer, SSN_Key)
            ' Ignoring case, the employee key is ZalnevelSSN, ZalnevelIDNum, or else the name used
            ' to look up each person's key.
            If String.Compare(employeekey.Trim, "ZalnevelSSN", True) <> 0 Then
                If String.Compare(employeekey.Trim, "ZalnevelIDNum", True) = 0 Then
                    personSsnUdfDictionary = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardsHrsByPaycodeSummary)
                Else
                    personSsnUdfDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeekey, timeCardsHrsByPaycodeSummary)
                End If

                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeekey, personSsnUdfDictionary, schoolsDict, errorDictionary, 6) Then
                    hasErrors = True
                End If
                ' For non-SSN keys the verify file is optional: with a blank path, the SSN and
                ' verify-file checks below are all skipped.
                Dim ssnPath = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim
                If ssnPath.Trim.Length > 0 Then
                    If Not File.Exists(ssnPath) Then
                        MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", ssnPath, Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfDictionary, schoolsDict, errorDictionary) Then
                        hasErrors = True
                    End If
                    Dim ssnkeydict As New Dictionary(Of String, String)
                    ' Returns True when the verify file repeats an SSN or a key value; these
                    ' duplicates are recorded in errorDictionary.
                    If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ssnkeydict, ssnPath, errorDictionary, employeekey) Then
                        hasErrors = True
                    End If

                    If EtlSharedPayrollClass.ValidateUdfFileData(employeekey, timeCardsHrsByPaycodeSummary, ssnkeydict, personSsnUdfDictionary, schoolsDict, errorDictionary, "-") Then
                        hasErrors = True
                    End If
                End If
            Else
                personSsnUdfDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeekey, timeCardsHrsByPaycodeSummary)
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfDictionary, schoolsDict, errorDictionary) Then
                    hasErrors = True
                End If
            End If

            ' Every error gathered above is reported together, so a maintainer sees all issues
            ' from one run rather than only the first.
            If hasErrors Then
                Dim message = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, fullFileName)
                EtlSharedPayrollClass.OutputErrorInformation(errorDictionary, fullFileName, message)
                Exit Sub
            End If

            ' Keys in the EmployeeSkip section are compared with the lowercased employee key of
            ' each person.
            Dim employeeSkipDict As Dictionary(Of String, String) = Nothing
            If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                employeeSkipDict = _iniDictionary("[EmployeeSkip]")
            End If
            If Not employeeSkipDict Is Nothing Then
                ' Walking backwards keeps unvisited indexes stable: with three items, removing
                ' index 2 leaves indexes 1 and 0 unchanged. A PersonID absent from
                ' personSsnUdfDictionary raises KeyNotFoundException.
                For X As Integer = timeCardsHrsByPaycodeSummary.Count - 1 To 0 Step -1
                    Dim summaryItem As TCSummaryHoursByPayCodeItem = timeCardsHrsByPaycodeSummary(X)
                    If employeeSkipDict.ContainsKey(personSsnUdfDictionary(summaryItem.PersonID).Key.ToLower) Then
                        timeCardsHrsByPaycodeSummary.Remove(summaryItem)
                    End If
                Next
            End If

            ' If the skip list removed every summary, this returns without writing files or
            ' showing a message.
            BuildPayrollOutputFile(timeCardsHrsByPaycodeSummary, paycodesDict, personSsnUdfDictionary, schoolsDict, employeekey)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Each line has whitespace runs collapsed to one space, then is split on commas; field one is
    ''' the SSN and field two the key, and lines with fewer than two fields are ignored. For "A  B,
    ''' K1" the SSN is "A B" and " K1" is stored, while "K1" is the trimmed form used for duplicate
    ''' checks. The first occurrence stays in the dictionary; each later repeat only records an
    ''' error and sets the result True.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), ByVal filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), ByVal employeeKey As String) As Boolean
        Dim hasErrors As Boolean
        Dim ssn As String
        Dim keyValue As String
        Dim parts As String()
        Dim whiteSpace As New Regex("\s+")
        Dim keyList As New List(Of String)
        Using reader As New StreamReader(filePath)
            Try
                While reader.Peek <> -1
                    parts = Split(whiteSpace.Replace(reader.ReadLine, " "), ",")
                    If parts.Length > 1 Then
                        ssn = parts(0)
                        keyValue = parts(1)
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            hasErrors = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, keyValue, String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn), errorDict)
                        Else
                            importSsnKeyDictionary.Add(ssn, keyValue)
                        End If
                        If keyList.Contains(keyValue.Trim) Then
                            hasErrors = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, keyValue, String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, keyValue), errorDict)
                        Else
                            keyList.Add(keyValue.Trim)
                        End If
                    End If
                End While
            Catch ex As Exception
                Throw
            Finally
                reader.Close()
            End Try
            Return hasErrors
        End Using
    End Function

    ''' <summary>
    ''' The region code comes from the first summary's primary school, so it is used for the whole
    ''' list.
    ''' </summary>
    Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByRef schoolsDict As Dictionary(Of Integer, School), employeekey As String)

        If timeCardSummary.Count = 0 Then
            Exit Sub
        End If
        Dim detailLogData As New System.Text.StringBuilder(1000000)
        Dim regionCode As String = _regionDict(schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode
        detailLogData.AppendLine("Pay Record Summary for Region " & regionCode)
        Dim headerCodes = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"
        ' Hours3 and hours4 give how many extra code/amount column pairs the header gets; blank
        ' means none and a non-numeric value throws. With hours3 = 2 and hours4 = 1, the header
        ' ends with two "Hours 3 Code,Hours 3 Amount" pairs, then one "Hours 4 Code,Hours 4
        ' Amount" pair.
        Dim maxHours3 As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
        Dim maxHours3Int As Integer
        If maxHours3.Length > 0 AndAlso Not IsNumeric(maxHours3) Then
            Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
        Else
            If maxHours3.Length = 0 Then
                maxHours3Int = 0
            Else
                maxHours3Int = Integer.Parse(maxHours3)
            End If
        End If
        Dim maxHours4 As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
        Dim maxHours4Int As Integer
        If maxHours4.Length > 0 AndAlso Not IsNumeric(maxHours4) Then
            Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
        Else
            If maxHours4.Length = 0 Then
                maxHours4Int = 0
            Else
                maxHours4Int = Integer.Parse(maxHours4)
            End If
        End If
        For X As Integer = 1 To maxHours3Int
            headerCodes &= ",Hours 3 Code,Hours 3 Amount"
        Next
        For X As Integer = 1 To maxHours4Int
            headerCodes &= ",Hours 4 Code,Hours 4 Amount"
        Next
        headerCodes &= Environment.NewLine


        Dim outputList As New List(Of String)
        Dim newLineDictionary As New Dictionary(Of String, String)


        ' The shared builder writes this marker where the batch belongs; the literal "@@" replaced
        ' later must match this value.
        Dim placeHolderString = "@@"

        ' Fills outputList with entry keys and newLineDictionary with key-to-line text; each key
        ' begins with a company code prefix followed by an underscore.
        EtlSharedPayrollClass.BuildApdGeneralOutputFileBySchool(timeCardSummary, _iniDictionary, regionCode, personSsnudfDict, paycodesDict, outputList, newLineDictionary, employeekey, schoolsDict, placeHolderString)


        outputList.Sort()

        ' Matches two or three letters or digits and an underscore at the start of the key:
        ' "AB1_123" groups under "AB1". A key with no such prefix groups under the empty string.
        Dim adpCompanyCodeprefix As New Regex("^[0-9a-zA-Z]{2,3}_")
        Dim adpCompanyCodeSchoolInOutputListDict As New Dictionary(Of String, Dictionary(Of String, String)) ' key adpcompanycode value dictionary value
        Dim adpcompanycodeKey As String
        ' Every entry must also be a key of newLineDictionary, or the lookup throws.
        For Each entry In outputList
            adpcompanycodeKey = adpCompanyCodeprefix.Match(entry).Value.TrimEnd("_"c)
            If adpCompanyCodeSchoolInOutputListDict.ContainsKey(adpcompanycodeKey) Then
                adpCompanyCodeSchoolInOutputListDict(adpcompanycodeKey).Add(entry, newLineDictionary(entry))
            Else
                Dim tempDict As New Dictionary(Of String, String)

                adpCompanyCodeSchoolInOutputListDict.Add(adpcompanycodeKey, tempDict)
                adpCompanyCodeSchoolInOutputListDict(adpcompanycodeKey).Add(entry, newLineDictionary(entry))

            End If
        Next
        Dim dictWithFinishedLinesByADPCompanyCode As New Dictionary(Of String, List(Of String))


        ' Per company code, the batch value replaces the marker, lines are sorted by text and the
        ' header is put first.
        For Each dictItem In adpCompanyCodeSchoolInOutputListDict
            Dim batchValue As String = INI_SharedFileHander.RetrieveBaseValue("[ADPBatch]", dictItem.Key.ToLower, _iniDictionary).Trim
            Dim tempList As New List(Of String)
            For Each listItem In dictItem.Value
                tempList.Add(listItem.Value.Replace("@@", batchValue))
            Next
            tempList.Sort()
            tempList.Insert(0, headerCodes)
            Dim stb As New System.Text.StringBuilder(100000)
            ' Append adds no separator, so each line must carry its own line break, as the header
            ' does with its NewLine.
            For Each line In tempList
                stb.Append(line)
            Next
            dictWithFinishedLinesByADPCompanyCode.Add(dictItem.Key, tempList)
            ' The output name is the company code's [ADPFileName] value, already checked as
            ' non-blank during validation.
            Dim filename = INI_SharedFileHander.RetrieveBaseValue("[ADPFileName]", dictItem.Key.ToLower, _iniDictionary).Trim
            Dim fullFilePath As String
            ' Avoids a doubled backslash when the folder already ends with one.
            If _folderName.Trim.EndsWith("\") Then
                fullFilePath = _folderName & filename
            Else
                fullFilePath = String.Format("{0}\{1}", _folderName, filename)
            End If

            FileHelper.SaveDataToFile(stb.ToString, fullFilePath)


        Next
        ' Shown only after every company code's file has been saved; an exception while saving
        ' escapes before this message.
        MessageBox.Show("Results successfully saved", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

End Class
End Namespace
