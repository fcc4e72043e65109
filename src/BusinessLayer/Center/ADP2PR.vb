Imports System.IO
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support


Namespace BusinessLayer.Center
    ''' <summary>
    ''' Exports time-card hours as ADP payroll CSV files, one per department, or a single error
    ''' report when the data fails validation.
    ''' </summary>
    Friend NotInheritable Class ADP2PR

#Region "Private Variables"
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    Private ReadOnly _extractFilePath As String = ""
    Private ReadOnly _targetUsage As UsageContent

    Private ReadOnly _regionId As Integer
    Private ReadOnly _schoolGroup As String
    Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
    Private ReadOnly _startDate As Date = #1/1/1900#
    Private _endDate As Date = #1/1/1900#

    ' Standard Payroll variables
    Private _outputDataSB As Text.StringBuilder
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
    Private _schoolsDict As Dictionary(Of Integer, School)

#End Region

        ''' <summary>
        ''' Schools and regions are loaded once here and reused for every lookup in the run. An
        ''' empty schoolGroup selects the whole region given by regionid.
        ''' </summary>
        Sub New(folder As String,
            filename As String,
            targetUsage As UsageContent,
            ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
            Optional startDate As Date = #1/1/1900#,
            Optional endDate As Date = #1/1/1900#,
            Optional regionid As Integer = 0,
            Optional schoolGroup As String = "")

            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = $"{_folderName}\{_filename}"
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _schoolGroup = schoolGroup
                _iniDictionary = iniDictionary
                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
                _regionDict = Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()
            Catch ex As Exception
                Throw
            End Try
        End Sub


        Public Sub ProcessExtract()
            Try
                ' Pre-sized to one million characters to limit regrowth while a department's file
                ' is built.
                _outputDataSB = New Text.StringBuilder(1000000)

                Select Case _targetUsage

                    Case UsageContent.Payroll

                        ' A fresh error dictionary per run, so errors from an earlier run are not
                        ' reported again.
                        _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                        ProcessPayroll()

                End Select
            Catch ex As Exception
                Throw
            End Try
        End Sub


        Private Sub ProcessPayroll()
            Try

                ' An empty _schoolGroup still splits into one empty string; the final "No Time
                ' Cards" loop skips it.
                Dim schoolCodeArray = _schoolGroup.Split(","c)
                Dim prTimeCardSummaryListByDeptSchool As ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem)

                Dim errorInData As Boolean

                ' at least one school selected, use Dept and Schools Codes to aquire data
                ' get data for all employees at the listed schools
                ' the ADP department code is the school code used for profile  
                If _schoolGroup.Length > 0 Then

                    ' make list of school ids from passed in school codes
                    Dim schoolIdList As New List(Of Integer)

                    For Each schoolCode As String In schoolCodeArray

                        Dim codeNotFound As Boolean = True



                        ' find school in _schoolsDict by matching code
                        For Each sc In _schoolsDict

                            ' One code may match several schools and all of them are added. Only
                            ' the requested code is trimmed, not the stored one.
                            If sc.Value._Code.ToLower = schoolCode.Trim.ToLower Then
                                schoolIdList.Add(sc.Value._schoolId)
                                codeNotFound = False
                            End If

                        Next

                        ' can't find school with matching code in _schoolsDict
                        If codeNotFound Then
                            ' Errors are recorded and the run continues, so one report lists every
                            ' problem found.
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolCode.Trim, "School code not found in Zalnevel, ", $"School code {schoolCode.Trim} is not in Zalnevel", _payrollErrorDict)
                            errorInData = True

                        End If

                    Next


                    ' validate existence of department code for the selected schools
                    ' the ADP department code is the school code used for profile 

                    For Each school As String In schoolCodeArray

                        If String.IsNullOrEmpty(INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", school.ToLower.Trim, _iniDictionary).Trim) Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, school.Trim, "Missing [ADPDepartmentCode], ", $"School code {school.Trim} is missing from CorporateV10.txt file.", _payrollErrorDict)
                            errorInData = True
                        End If

                    Next

                    ' Unmatched codes are left out of schoolIdList; their error is already
                    ' recorded.
                    prTimeCardSummaryListByDeptSchool = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartmentSchoolID(schoolIdList, _startDate, _endDate)

                Else
                    prTimeCardSummaryListByDeptSchool = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)

                End If

                ' remove entries with employees or schools with payroll skip flags or no school code in CorporateV10.txt [SchoolProfile]
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(prTimeCardSummaryListByDeptSchool, _iniDictionary)

                ' can't continue - RemoveTimeCardsWithSkipFlagsInIni removed enough cards to 
                ' exclude ALL cards in the extract
                If prTimeCardSummaryListByDeptSchool.Count = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "No time cards to process for the selected schools in the date range.", "", "", _payrollErrorDict)
                    errorInData = True
                End If

                ' If the extra-hours settings fail validation the run stops here, before the error
                ' report is written, so any errors already collected are never shown.
                If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then Return

                ' get the key for the file this region is using to get employee id for this run
                Dim keyToUseToPullEmployeeIdentifier As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)

                ' Without an employee key no identifier can be written, so the run stops with a
                ' message box and no error report.
                If keyToUseToPullEmployeeIdentifier.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' Get InfoCodes, build list
                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary()

                Dim personIdToSsnUdfDict As Dictionary(Of Integer, SSN_Key)

                ' Compared ignoring case. ZalnevelSSN takes the Else branch below; ZalnevelIDNum and
                ' any other key take this branch, which also checks key errors, employee skips and
                ' the verify file.
                If String.Compare(keyToUseToPullEmployeeIdentifier.Trim, "ZalnevelSSN", True) <> 0 Then

                    If String.Compare(keyToUseToPullEmployeeIdentifier.Trim, "ZalnevelIDNum", True) = 0 Then
                        personIdToSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(prTimeCardSummaryListByDeptSchool)
                    Else
                        personIdToSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(keyToUseToPullEmployeeIdentifier, prTimeCardSummaryListByDeptSchool)
                    End If

                    ' if any errors are found that would prevent the loading of ssn by person id
                    ' a error record is written in the ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors 
                    ' and a Boolean true is returned
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(keyToUseToPullEmployeeIdentifier, personIdToSsnUdfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        errorInData = True
                    End If

                    ' if [EmployeeSkip] flagged in CorporateV10.txt file, remove those employees from file
                    ' the employee must exist in the ssn by key ini dictionary being used
                    ' but to allow for when employees are not in the ini or is no EmployeeSkip events no error is reported
                    If _iniDictionary.ContainsKey("[EmployeeSkip]") Then

                        Dim employeeSkipDict As Dictionary(Of String, String) = Nothing
                        employeeSkipDict = _iniDictionary("[EmployeeSkip]")

                        If employeeSkipDict IsNot Nothing Then
                            ' Walk backwards so removing an item does not shift the indices still
                            ' to be visited.
                            For index As Integer = prTimeCardSummaryListByDeptSchool.Count - 1 To 0 Step -1

                                ' NOTE: this approach assures the expanded data path will never process an employee
                                ' deemed by the payroll as inactive in the ADP reporting software.
                                If employeeSkipDict.ContainsKey(personIdToSsnUdfDict(prTimeCardSummaryListByDeptSchool(index).PersonID).Key) Then
                                    prTimeCardSummaryListByDeptSchool.Remove(prTimeCardSummaryListByDeptSchool(index))
                                End If
                            Next
                        End If

                    End If


                    ' if non-standard employeeKey 
                    ' this step must occur after prTimeCardSummaryLIstByDeptSchool are removed with skip flags in ini
                    ' validate records in verify file to what is in the db for employees in the report
                    Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim

                    ' The verify file is optional: a blank path skips it, but a path that does not
                    ' exist aborts the run with only a message box.
                    If verifyFilePath.Trim.Length > 0 Then

                        If Not File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        Else

                            ' if any errors are found that would prevent the loading of ssn by person id
                            ' a error record is written in the ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors
                            ' and a Boolean true is returned
                            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdToSsnUdfDict, _schoolsDict, _payrollErrorDict) Then
                                errorInData = True
                            End If


                            ' first load dictionary with key of 'key to process' values and value being SSN
                            Dim importSsnKeyDictionary As New Dictionary(Of String, String)
                            If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDictionary, verifyFilePath, _payrollErrorDict, keyToUseToPullEmployeeIdentifier) Then
                                errorInData = True
                            End If

                            ' validate that the records in Zalnevel to the verify file 
                            ' an error record is written in the ValidateUdfFileData

                            If EtlSharedPayrollClass.ValidateUdfFileData(keyToUseToPullEmployeeIdentifier, prTimeCardSummaryListByDeptSchool, importSsnKeyDictionary, personIdToSsnUdfDict, _schoolsDict, _payrollErrorDict, "-") Then
                                errorInData = True
                            End If

                        End If

                    End If

                Else
                    personIdToSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(keyToUseToPullEmployeeIdentifier, prTimeCardSummaryListByDeptSchool)

                    ' if any errors are found that would prevent the loading of ssn by person id
                    ' a error record is written in the ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors
                    ' and a Boolean true is returned
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdToSsnUdfDict, _schoolsDict, _payrollErrorDict) Then
                        errorInData = True
                    End If

                End If


                ' Make Dictionary containing Department code keys, and values are the time card summary for the department
                Dim prTimeCardDictByDeptNumber As New Dictionary(Of String, ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem))
                prTimeCardDictByDeptNumber = MakeCustomFormatPayrollData(prTimeCardSummaryListByDeptSchool)

                ' validate adp company code for each region
                For Each ta In prTimeCardDictByDeptNumber

                    ' The region, and so the ADP company code, comes from the first record's
                    ' PrimarySchoolID, so the department's other records are taken to share it.
                    ' Value(0) always exists because each list is created holding its first
                    ' record.
                    Dim regionCode As String = _regionDict(_schoolsDict(ta.Value(0).PrimarySchoolID).RegionId).RegionCode
                    ' find ADP company code in the CorporateV10.txt
                    If INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, _iniDictionary).Trim = String.Empty Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, regionCode.Trim, "Missing from [ADPCompanyCode], ", $"Region code {regionCode.Trim} is missing from CorporateV10.txt file.", _payrollErrorDict)
                        errorInData = True
                    End If

                    _outputDataSB = New Text.StringBuilder(1000000)

                Next

                ' At this point in the routine, if any error was found then return
                If errorInData Then

                    Dim errorMessage As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorMessage)
                    Return
                End If


                Dim messageToEndUser As String = ""
                Dim messageText As String = ""

                For Each tc In prTimeCardDictByDeptNumber

                    '****** most important code in routine 
                    BuildPayrollOutputFile(tc.Value, paycodesDict, personIdToSsnUdfDict, keyToUseToPullEmployeeIdentifier)

                    Dim regionCode As String = _regionDict(_schoolsDict(tc.Value(0).PrimarySchoolID).RegionId).RegionCode

                    Dim companyCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, _iniDictionary).Trim
                    ' For example company code "12", department "300" and filename "pr.csv" give
                    ' "12-300-pr.csv".
                    Dim outputFileName As String = companyCode & "-" & tc.Key & "-" & _filename

                    Dim path = $"{_folderName}\{outputFileName}"
                    ' A failed write is only reported in the summary message; the remaining
                    ' departments are still written.
                    Dim result As Boolean = FileHelper.SaveDataToFile(_outputDataSB.ToString, path)

                    If result Then
                        messageToEndUser &= "File Written: " & outputFileName & vbNewLine
                    Else
                        messageToEndUser &= "File Failed To Write: " & outputFileName & vbNewLine
                    End If


                    ' BuildPayrollOutputFile appends to the shared _outputDataSB, so it must be
                    ' emptied before the next department or that file would repeat the earlier
                    ' departments' rows.
                    _outputDataSB = New Text.StringBuilder(1000000)
                Next

                MessageBox.Show(messageToEndUser, "Custom ADP Payroll Files", MessageBoxButtons.OK, MessageBoxIcon.Information)

                ' Lists requested schools whose department code received no time cards after the
                ' skip filters.
                For Each school As String In schoolCodeArray
                    Dim deptCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", school.ToLower.Trim, _iniDictionary).Trim
                    If _schoolGroup.Length > 0 AndAlso Not prTimeCardDictByDeptNumber.ContainsKey(deptCode) Then messageText &= "No Time Cards for: " & deptCode & vbNewLine
                Next

                If messageText.Length > 0 Then MessageBox.Show(messageText, "Custom ADP Payroll Files", MessageBoxButtons.OK, MessageBoxIcon.Information)


            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Reads the verify file. Each line is split on runs of whitespace, the first token taken
        ''' as the SSN and the second as the employee key; lines with fewer than two tokens are
        ''' skipped. On a duplicate SSN or key the first is kept, an error is recorded and True is
        ''' returned.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
            Dim dataError As Boolean

            ' This routine assumes the first value in a line of data in the file is ssn and second value is the employee key


            Dim rgx As New Regex("\s+")


            Dim uniqueKeyVaulesList As New List(Of String)

            Using sr As New StreamReader(filePath)

                Try

                    ' Read the old file.
                    While sr.Peek() <> -1


                        ' This is the Visual Basic Split with a space delimiter, after leading
                        ' whitespace is trimmed.
                        Dim data() As String = Split(rgx.Replace(sr.ReadLine, " ").Trim)

                        If data.Length > 1 Then

                            Dim key_SSN As String = data(0)
                            Dim employeeKeyValue As String = data(1)

                            ' the use of ssn as  key to the dictionary has no purpose at this point
                            ' it is just a sanity check
                            If importSsnKeyDictionary.ContainsKey(key_SSN) Then
                                dataError = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, key_SSN, employeeKeyValue, $"The SSN {key_SSN} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(key_SSN, employeeKeyValue)
                            End If


                            ' Keys are compared after Trim, so "A1" and "A1 " count as duplicates.
                            If uniqueKeyVaulesList.Contains(employeeKeyValue.Trim) Then
                                dataError = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, key_SSN, employeeKeyValue, $"{employeeKey} {employeeKeyValue} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                uniqueKeyVaulesList.Add(employeeKeyValue.Trim)
                            End If

                        End If

                    End While

                Catch ex As Exception
                    Throw

                Finally
                    sr.Close()
                End Try

            End Using

            Return dataError
        End Function


        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem),
                                           ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                           ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                           employeeKey As String)


            ' An empty list writes nothing, not even the header row.
            If timeCardSummary.Count <> 0 Then


                ' for future if allow for more columns or variable columns
                ' would to change ADP extract to same method 
                ' build column headers

                Dim headerString As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"

                Dim numberOfhours3Columns As Integer
                Dim hour3 As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
                ' IsNumeric returns False for an empty string, so a missing hours3 setting is
                ' let through here and taken as zero below.
                If hour3.Length > 0 AndAlso Not IsNumeric(hour3) Then Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
                If hour3.Length = 0 Then numberOfhours3Columns = 0 Else numberOfhours3Columns = Integer.Parse(hour3)

                Dim numberOfhours4Columns As Integer
                Dim hour4 As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
                If hour4.Length > 0 AndAlso Not IsNumeric(hour4) Then Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
                If hour4.Length = 0 Then numberOfhours4Columns = 0 Else numberOfhours4Columns = Integer.Parse(hour4)

                ' Each hours3 and hours4 column adds a code/amount pair after the six fixed
                ' columns; hours3 = 2 and hours4 = 1 give 6 + 4 + 2 = 12 columns.
                Dim loopCount As Integer = numberOfhours3Columns
                Dim loopCounter As Integer = 1


                ' this code is added if columns can be set in the ini
                ' for more than just extra hours values
                While loopCounter <= loopCount
                    headerString &= ",Hours 3 Code,Hours 3 Amount"
                    loopCounter += 1
                End While

                loopCount = numberOfhours4Columns
                loopCounter = 1

                ' this code is added if columns can be set in the ini
                ' for more than just extra hours values
                While loopCounter <= loopCount
                    headerString &= ",Hours 4 Code,Hours 4 Amount"
                    loopCounter += 1
                End While

                ' to get regionKey find region code and get key
                Dim regionKey As String = _regionDict(_schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode


                ' find ADP company code in the CorporateV10.txt
                If INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionKey.ToLower, _iniDictionary).Trim = "" Then
                    ' Key not found, use the default value of 'unknown'
                    regionKey = "unknown"
                End If


                ' write column headers
                _outputDataSB.AppendFormat("{0}{1}", headerString, Environment.NewLine)

                ' Build ADP general Output Starts
                Dim employeeList As New List(Of String)
                Dim employeeDetailsDict As New Dictionary(Of String, String)

                ' list of employee keys used to sort output alphabetically when converted to file
                ' stringbuilder can not be sorted and needs to be placed in order
                EtlSharedPayrollClass.BuildAdpGeneralOutput(timeCardSummary, _iniDictionary, regionKey, personSsnudfDict, paycodesDict, employeeList, employeeDetailsDict, employeeKey, _schoolsDict, "")
                ' Rows are held in employeeDetailsDict and written in the order of employeeList,
                ' sorted with the default string comparer.
                employeeList.Sort()

                For Each employeeId As String In employeeList
                    If employeeDetailsDict.ContainsKey(employeeId) Then _outputDataSB.Append(employeeDetailsDict(employeeId))

                Next

            End If
        End Sub


        ''' <summary>
        ''' Groups records by the ADP department code of each record's SchoolID, keeping input order
        ''' within each group. Every list in the result holds at least one record.
        ''' </summary>
        Private Function MakeCustomFormatPayrollData(records As ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem)) As Dictionary(Of String, ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem))

            ' Split payroll data into dictionary of smaller payroll data based on Dept
            Dim dataSplitDict As New Dictionary(Of String, ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem))()


            For Each record As TCSummaryHoursByPayCodeItem In records
                ' Throws if a record's SchoolID is not in _schoolsDict.
                Dim costcenter As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", _schoolsDict(record.SchoolID).Code.ToLower, _iniDictionary).Trim

                If Not dataSplitDict.ContainsKey(costcenter) Then

                    ' Ditionary does not have the Cost Center so add it in with its own empty TimeCardSummary
                    dataSplitDict.Add(costcenter, New ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem))
                    dataSplitDict(costcenter).Add(record)

                Else
                    ' Dictionary already have that Cost Center, so just add to already assigned TimeCardSummary
                    dataSplitDict(costcenter).Add(record)
                End If
            Next

            Return dataSplitDict
        End Function


    End Class
End Namespace
