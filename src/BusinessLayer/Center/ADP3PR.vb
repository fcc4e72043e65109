' Builds ADP payroll CSV files from time card hour summaries, either for one region or for a
' comma-separated list of school codes. ProcessExtract starts a fresh output buffer and, only for
' the Payroll usage, creates the error dictionary and runs ProcessPayroll. ProcessPayroll loads
' the summaries and checks ini settings, employee keys and an optional verify file, recording
' every problem in the shared error dictionary. It then groups records by ADP department code with
' MakeCustomFormatPayrollData. If any error was found it writes only the error report. Otherwise
' it calls BuildPayrollOutputFile for each group and saves the shared StringBuilder to disk before
' replacing it, so groups must be built and saved one at a time in that order.
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports System.Text.RegularExpressions
Imports System.ComponentModel

Namespace BusinessLayer.Center

    ''' <summary>
    ''' Everything is set through the constructor, and the school and region lookups loaded there
    ''' are reused by every later step.
    ''' </summary>
    Friend NotInheritable Class ADP3PR

        Private ReadOnly _filename As String

        ''' <summary>
        ''' FolderName path
        ''' </summary>
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Folder and file name joined with a backslash; this path only receives the error report,
        ''' while the CSV files go directly into _folderName.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""

        ''' <summary>
        ''' Usage content selected for the run.
        ''' </summary>
        Private ReadOnly _targetUsage As UsageContent

        ''' <summary>
        ''' Region Id for the time selected
        ''' </summary>
        Private ReadOnly _regionId As Integer

        ''' <summary>
        ''' List of schools for the custom schools
        ''' </summary>
        Private ReadOnly _schoolGroup As String

        ''' <summary>
        ''' Dictionary of all regions in DB.
        ''' </summary>
        Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)

        ''' <summary>
        ''' Start date for the report
        ''' </summary>
        Private ReadOnly _startDate As Date = New Date(1900, 1, 1)

        ''' <summary>
        ''' End date for the report
        ''' </summary>
        Private _endDate As Date = New Date(1900, 1, 1)

        ''' <summary>
        ''' Contains all output data as it is built.
        ''' </summary>
        Private _outputDataSB As Text.StringBuilder

        ''' <summary>
        ''' The ini proc file.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Filled by every validation step in ProcessPayroll and by the verify-file loader; it must
        ''' exist before ProcessPayroll runs, since each step writes into it rather than stopping at
        ''' the first problem.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))

        'dictionary of all schools
        Private _schoolsDict As Dictionary(Of Integer, [School])

        ''' <summary>
        ''' Folder and filename must not be Nothing, because Trim is called on them. The 1/1/1900
        ''' date defaults, region id 0 and an empty school group are passed on as given, and an
        ''' empty school group selects the region path in ProcessPayroll. All schools and regions
        ''' are loaded from the database here, once per instance.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0, Optional schoolGroup As String = "")
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _schoolGroup = schoolGroup
                _iniDictionary = iniDictionary

                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
                _regionDict = Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()

            Catch ex As Exception
                ' A bare Throw rethrows with the original stack trace, so callers see the
                ' underlying failure.
                Throw
            End Try

        End Sub

        Public Sub ProcessExtract()

            Try
                ' Capacity of one million characters; replacing the builder here means a second
                ' call does not carry over text from an earlier run.
                _outputDataSB = New Text.StringBuilder(1000000)

                ' Any other usage value makes the call do nothing.
                If _targetUsage = UsageContent.Payroll Then
                    ' Created before ProcessPayroll because every check there records into this
                    ' dictionary.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ProcessPayroll()
                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Process time cards into Payroll data
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ProcessPayroll()
            Try
                'load the time cards data

                Dim summary As BindingList(Of TCSummaryHoursByPayCodeItem)

                ' Splitting an empty group still yields one empty element, which is why the loop
                ' at the end also tests _schoolGroup.Length. Entries keep their spaces, so "ab,
                ' cd" gives "ab" and " cd", and later code trims them.
                Dim strsplitSchoolGroupColumn As String() = _schoolGroup.Split(",")
                ' Collects failures from every check, so one run can report all problems together
                ' instead of stopping at the first; it is tested only once, just before files are
                ' written.
                Dim hasErrors As Boolean
                Dim payrollRegionEmployeeKey As String
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
                Dim paycodesDict As Dictionary(Of Integer, PayCode)
                Dim verifyFilePath As String
                Dim importSsnKeyDictionary As Dictionary(Of String, String)

                If _schoolGroup.Length > 0 Then

                    'custom schools group
                    'determine all schools for customer and get their school ids to load into summary object
                    Dim schoolIdList As List(Of Integer)
                    ' Reset for each code; it stays True only if no school's code matches.
                    Dim schoolGroupIsMissingSchool As Boolean
                    schoolIdList = New List(Of Integer)
                    For Each schoolCode As String In strsplitSchoolGroupColumn
                        schoolGroupIsMissingSchool = True
                        For Each school As KeyValuePair(Of Integer, [School]) In _schoolsDict
                            ' Compared case-insensitively after trimming, so " AB" matches school
                            ' code "ab". Every matching school is added, not only the first.
                            If school.Value._Code.ToLower = schoolCode.Trim.ToLower Then
                                schoolIdList.Add(school.Value._schoolId)
                                schoolGroupIsMissingSchool = False
                            End If
                        Next

                        ' An unknown code is logged and left out of the id list, but the run
                        ' continues so the remaining codes are still checked.
                        If schoolGroupIsMissingSchool Then
                            'school code not found - log an error and skip this school
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolCode.Trim, "School code not found in Zalnevel, ", String.Format("School code {0} is not in Zalnevel", schoolCode.Trim), _payrollErrorDict)
                            hasErrors = True
                        End If

                    Next

                    For Each school In strsplitSchoolGroupColumn
                        ' A second, independent check: each code also needs an entry under
                        ' [ADPDepartmentCode], looked up lowercased and trimmed. A code absent
                        ' from both the database and the ini therefore produces two errors.
                        If String.IsNullOrEmpty(INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", school.ToLower.Trim, _iniDictionary).Trim()) Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, school.Trim, "Missing [ADPDepartmentCode], ", String.Format("School code {0} is missing from CorporateV10.txt file.", school.Trim), _payrollErrorDict)
                            hasErrors = True
                        End If
                    Next

                    ' The id list may be empty or shorter than the code list if codes were not
                    ' found; those errors are already recorded.
                    summary = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartmentSchoolID(schoolIdList, _startDate, _endDate)
                Else

                    'normal process 
                    summary = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)
                End If


                'remove any timecards with skip flags in the ini
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(summary, _iniDictionary)

                If summary.Count = 0 Then
                    ' An empty summary is recorded as an error, but checking goes on so the report
                    ' also covers ini and key problems.
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "No time cards to process for the selected schools in the date range.", "", "", _payrollErrorDict)
                    hasErrors = True
                End If

                'validate paycode code values in ini.
                If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then
                    ' Returns at once, without writing the error report, so errors gathered up to
                    ' here are not output.
                    Return
                End If

                'get key region payrollEmployeeKey value 
                payrollRegionEmployeeKey = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)
                If payrollRegionEmployeeKey.Trim.Length = 0 Then
                    MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                'load the pay codes
                paycodesDict = Paycodes.LoadPayCodeDictionary()

                'get the employeekey udf data from file or db
                Select Case String.Compare(payrollRegionEmployeeKey.Trim, "ZalnevelSSN", True)
                    Case 0 'db
                        ' In this branch only SSN errors are checked; the [EmployeeSkip] list and
                        ' the verify file are applied only in the Case Else branch.
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(payrollRegionEmployeeKey, summary)

                        'Validate Proc  person records for SSN missing Errors
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                            hasErrors = True
                        End If
                    Case Else
                        'check for person id key
                        If String.Compare(payrollRegionEmployeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                            personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(summary)
                        Else
                            'get the employeekey udf data from file or db
                            personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(payrollRegionEmployeeKey, summary)

                        End If


                        'Validate
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(payrollRegionEmployeeKey, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                            hasErrors = True
                        End If

                        ' Keys of the [EmployeeSkip] section are employee key values. The loop
                        ' runs backward so removing an item does not shift the indexes still to be
                        ' visited. Every remaining summary person must have an entry in
                        ' personSsnudfDict, or the dictionary indexer throws.
                        If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                            Dim skipEmps As Dictionary(Of String, String) = Nothing
                            skipEmps = _iniDictionary("[EmployeeSkip]")

                            If skipEmps IsNot Nothing Then
                                For i As Integer = summary.Count - 1 To 0 Step -1
                                    If skipEmps.ContainsKey(personSsnudfDict(summary.Item(i).PersonID).Key) Then
                                        summary.Remove(summary.Item(i))
                                    End If
                                Next
                            End If

                        End If


                        ' The verify file is optional; a blank setting skips the checks below,
                        ' while a path that does not exist stops the run with a message box and no
                        ' error file.
                        verifyFilePath = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim
                        If verifyFilePath.Trim.Length > 0 Then
                            If Not IO.File.Exists(verifyFilePath) Then
                                MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", verifyFilePath, Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Return
                            End If

                            'Validate Proc  person records for SSN missing Errors
                            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                                hasErrors = True
                            End If

                            'SSN key errors check
                            importSsnKeyDictionary = New Dictionary(Of String, String)
                            ' Returns True on any duplicate SSN or duplicate key in the verify
                            ' file; the dictionary is filled in place for the cross-check below.
                            If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDictionary, verifyFilePath, _payrollErrorDict, payrollRegionEmployeeKey) Then
                                hasErrors = True
                            End If

                            'Validate
                            If EtlSharedPayrollClass.ValidateUdfFileData(payrollRegionEmployeeKey, summary, importSsnKeyDictionary, personSsnudfDict, _schoolsDict, _payrollErrorDict, "-") Then
                                hasErrors = True
                            End If

                        End If

                End Select

                'divide data into file groupings
                Dim custFormatDataDict As Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem))


                custFormatDataDict = New Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem))
                ' Groups are keyed by ADP department code; each key later becomes part of an
                ' output file name.
                custFormatDataDict = MakeCustomFormatPayrollData(
                        summary)

                'validate report names
                Dim fileName As String
                Dim regionCompany As String
                For Each fileset As KeyValuePair(Of String, BindingList(Of TCSummaryHoursByPayCodeItem)) In custFormatDataDict
                    ' The company is taken from the first record's PrimarySchoolID, then its
                    ' school, then its region. Every group was created with at least one record,
                    ' so Item(0) exists. A school or region missing from the lookups throws here.
                    regionCompany = _regionDict(_schoolsDict(fileset.Value.Item(0).PrimarySchoolID).RegionId).RegionCode

                    'add region code to File Title
                    If INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCompany.ToLower, _iniDictionary).Trim = String.Empty Then
                        'Company name not found - log an error and skip this File set
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, regionCompany.Trim, "Missing from [ADPCompanyCode], ", String.Format("Region code {0} is missing from CorporateV10.txt file.", regionCompany.Trim), _payrollErrorDict)
                        hasErrors = True
                    End If

                    ' Leaves the buffer empty before the first build, so no header or rows from an
                    ' earlier step end up in a file.
                    _outputDataSB = New Text.StringBuilder(1000000)

                Next

                ' All-or-nothing: if any check failed, the full error list goes to
                ' _extractFilePath and no CSV file is written.
                If hasErrors Then
                    Dim errorHeader As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, _extractFilePath)
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorHeader)
                    Return
                End If

                'contains all files being written
                Dim createdFilesList As String = ""
                Dim labelsNotCreatedList As String = ""

                For Each fileset As KeyValuePair(Of String, BindingList(Of TCSummaryHoursByPayCodeItem)) In custFormatDataDict
                    'build all the records into the file content
                    BuildPayrollOutputFile(fileset.Value, paycodesDict, personSsnudfDict, payrollRegionEmployeeKey)

                    regionCompany = _regionDict(_schoolsDict(fileset.Value.Item(0).PrimarySchoolID).RegionId).RegionCode

                    'write files + add file name to list
                    fileName = "PR" & fileset.Key & "EPI.csv"
                    Dim filePath As String = String.Format("{0}\{1}", _folderName, fileName)
                    ' A failed save is only listed in the message; the loop goes on to the
                    ' remaining groups.
                    If FileHelper.SaveDataToFile(_outputDataSB.ToString, filePath) Then
                        createdFilesList = createdFilesList & "File Written: " & fileName & vbCrLf
                    Else
                        createdFilesList = createdFilesList & "File Failed To Write: " & fileName & vbCrLf
                    End If

                    ' Replacing the builder after each save keeps one group's rows out of the next
                    ' group's file.
                    _outputDataSB = New Text.StringBuilder(1000000)
                Next

                'show files created and not created
                MessageBox.Show(createdFilesList, "Custom ADP Payroll Files", MessageBoxButtons.OK, MessageBoxIcon.Information)

                For Each schoolCode2 As String In strsplitSchoolGroupColumn
                    Dim adpdepartmentcode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolCode2.ToLower.Trim, _iniDictionary).Trim()
                    ' Only in the school-group path: a code whose department code has no group had
                    ' no time cards left after loading and filtering. The lookup here uses the
                    ' same lowercased ini key as the grouping, so the names match.
                    If _schoolGroup.Length > 0 AndAlso Not custFormatDataDict.ContainsKey(adpdepartmentcode) Then
                        labelsNotCreatedList = labelsNotCreatedList & "No Time Cards for: " & adpdepartmentcode & vbCrLf
                    End If
                Next
                If labelsNotCreatedList.Length > 0 Then
                    MessageBox.Show(labelsNotCreatedList, "Custom ADP Payroll Files", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        '''     Load employee key dict - Returns true on errors
        ''' </summary>
        ''' <param name="importSsnKeyDictionary"></param>
        ''' <param name="filePath"></param>
        ''' <param name="errorDict"></param>
        ''' <returns></returns>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean

            Dim errors As Boolean = False
            Dim sr As IO.StreamReader
            Dim regex As New Regex("\s+")

            Dim ssn As String
            Dim payrollCode As String

            Dim row() As String

            Dim EmployeeKeyCheck As New List(Of String)

            sr = New IO.StreamReader(filePath)

            Try
                ' Peek returns -1 at end of stream, which ends the loop.
                While sr.Peek <> -1
                    ' Each run of whitespace collapses to one space before splitting. "111   A7 x"
                    ' gives SSN "111" and key "A7", and extra tokens are ignored. Leading
                    ' whitespace is trimmed first.
                    row = Split(regex.Replace(sr.ReadLine(), " ").Trim, " ")
                    If row.Length > 1 Then

                        ssn = row(0)
                        payrollCode = row(1)

                        'Test for Duplicate Keys 
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            errors = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, payrollCode, String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn), errorDict)

                        Else
                            importSsnKeyDictionary.Add(ssn, payrollCode)
                        End If

                        If EmployeeKeyCheck.Contains(payrollCode.Trim) Then
                            errors = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, payrollCode, String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, payrollCode), errorDict)

                        Else
                            EmployeeKeyCheck.Add(payrollCode.Trim)
                        End If

                    End If
                End While

            Catch ex As Exception
                Throw
            Finally
                sr.Close()
            End Try

            Return errors
        End Function

        ''' <summary>
        '''     Create and save timecard data file for ADP for the payroll region.
        ''' </summary>
        ''' <param name="timeCardSummary"></param>
        ''' <param name="paycodesDict"></param>
        ''' <param name="personSsnudfDict"></param>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), employeeKey As String)
            If timeCardSummary.Count = 0 Then
                Return
            End If

            'The header will vary based on the customer specifications.  start with the required columns.
            Dim firstLine As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"
            Dim hours3Cols As Integer
            Dim hours4Cols As Integer
            Dim numCols As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
            ' A blank or missing key counts as 0; a non-numeric one throws.
            If numCols.Length > 0 AndAlso Not IsNumeric(numCols) Then
                Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            Else
                If numCols.Length = 0 Then
                    hours3Cols = 0
                Else
                    hours3Cols = Integer.Parse(numCols)
                End If
            End If

            numCols = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
            If numCols.Length > 0 AndAlso Not IsNumeric(numCols) Then
                Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            Else
                If numCols.Length = 0 Then
                    hours4Cols = 0
                Else
                    hours4Cols = Integer.Parse(numCols)
                End If

            End If

            ' With hours3 = 2 and hours4 = 1 the header gets 6 + 4 + 2 = 12 columns. A value of 0
            ' or less adds no pairs.
            For i As Integer = 1 To hours3Cols
                firstLine = firstLine & ",Hours 3 Code,Hours 3 Amount"
            Next

            For i As Integer = 1 To hours4Cols
                firstLine = firstLine & ",Hours 4 Code,Hours 4 Amount"
            Next

            Dim companyCode As String
            ' The region code itself is passed on, not the value looked up from [ADPCompanyCode].
            ' If that lookup is blank, "unknown" is used instead.
            companyCode = _regionDict(_schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode


            If INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", companyCode.ToLower, _iniDictionary).Trim = "" Then

                companyCode = "unknown"
            End If

            'headers line
            _outputDataSB.AppendFormat("{0}{1}", firstLine, Environment.NewLine)

            Dim allFileData As New List(Of String)
            Dim entireFileSummaryDataSB As New Dictionary(Of String, String)

            ' Fills allFileData with row keys and entireFileSummaryDataSB with the text for each
            ' key; both are passed in empty and filled by the shared builder.
            EtlSharedPayrollClass.BuildAdpGeneralOutputEndeavor(timeCardSummary, _iniDictionary, companyCode, personSsnudfDict, paycodesDict, allFileData,
                                       entireFileSummaryDataSB, employeeKey, _schoolsDict, "")

            ' The list's default Sort fixes the order of rows in the file.
            allFileData.Sort()

            For Each employeeLine As String In allFileData
                'if employee then add to struct
                If entireFileSummaryDataSB.ContainsKey(employeeLine) Then
                    _outputDataSB.Append(entireFileSummaryDataSB(employeeLine))
                End If
            Next


        End Sub


        ''' <summary>
        '''     Creates Dict by region, but in this case it is really only 1 entry as there is one per school
        ''' </summary>
        ''' <param name="records"></param>
        ''' <returns></returns>
        Private Function MakeCustomFormatPayrollData(records As BindingList(Of TCSummaryHoursByPayCodeItem)) As Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem))
            Dim regionalBLists As New Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem))
            Dim companyId As String

            For Each record As TCSummaryHoursByPayCodeItem In records
                ' SchoolID is used here, while company lookups use PrimarySchoolID; a SchoolID
                ' missing from _schoolsDict throws.
                companyId = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", _schoolsDict(record.SchoolID).Code.ToLower, _iniDictionary).Trim
                ' Both branches add the record; the first record for a new key creates that key's
                ' list.
                If Not regionalBLists.ContainsKey(companyId) Then
                    regionalBLists.Add(companyId, New BindingList(Of TCSummaryHoursByPayCodeItem))
                    regionalBLists(companyId).Add(record)
                Else
                    regionalBLists(companyId).Add(record)
                End If
            Next

            Return regionalBLists

        End Function

    End Class

End Namespace
