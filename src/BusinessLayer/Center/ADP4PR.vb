Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center

    ''' <summary>
    ''' This ETL class builds the ADP payroll file format template
    ''' </summary>
    ''' <remarks></remarks>
    Friend NotInheritable Class ADP4PR

#Region "'Private Instance Variables'"

        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent
        Private ReadOnly _regionId As Integer
        Private ReadOnly _schoolGroup As String
        Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
        Private ReadOnly _startDate As DateTime = New DateTime(1900, 1, 1)
        Private _endDate As DateTime = New DateTime(1900, 1, 1)
        Private _outputDataSB As StringBuilder

        'A dictionary storing ini informaiton;  
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

        'State of completions messages  
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))

        Private _schoolsDict As Dictionary(Of Integer, School)

#End Region

#Region "'New and Open Methods'"

        Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent,
                       ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                       Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#,
                       Optional regionid As Integer = 0, Optional ByVal schoolGroup As String = "")
            Try

                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = $"{_folderName}\{_filename}"
                _targetUsage = targetUsage

                _startDate = startDate
                _endDate = endDate

                _regionId = regionid
                _schoolGroup = schoolGroup

                'Dictionary to use for retrieving data on schools when looping through schools
                _iniDictionary = iniDictionary


                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
                _regionDict = Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()

            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region


#Region "'Class Methods'"

        ''' <summary>
        ''' Only the payroll usage produces output; for any other usage the builder stays empty and
        ''' nothing is written.
        ''' </summary>
        Public Sub ProcessExtract()
            Try

                'Initial the class structures 
                _outputDataSB = New StringBuilder(1000000)

                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()
                End If


            Catch ex As Exception
                Throw
            End Try
        End Sub

        Private Sub ProcessPayroll()
            Try

                'Variable results from method calls 
                Dim errorExtractAbort As Boolean
                Dim empKey As String
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
                Dim paycodesDict As Dictionary(Of Integer, PayCode)

                'Create an output list to determine the number of extract files to write out; as the
                'state homepage caused the need for multiple output files created on a per school basis
                Dim listOfSummariesByDepartmentCode As Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem))
                Dim payrollDataForEmpType As BindingList(Of TCSummaryHoursByPayCodeItem)
                Dim timeCardDataForPayroll As BindingList(Of TCSummaryHoursByPayCodeItem)

                'Variables 
                Dim eachFolder As String
                Dim outputFile As String
                Dim filePath As String

                Dim schoolsList As String() = _schoolGroup.Split(",")

                ' If the school list entry box has schools in it; only process those schools; otherwise process them all
                If _schoolGroup.Length > 0 Then
                    'Project time cards for all flagged schools in the requested data range

                    'Initialize a list that will hold school IDs read from the INTERNAL Zalnevel database
                    Dim listSchoolId As New List(Of Integer)

                    'Based on the schoolGroup content in the ini, retrieve those schoolIds
                    'and add them to a list for use in loading TCSummaryHoursByPayCodeItem objects containing time card data
                    Dim matchFound As Boolean

                    ' Each code is matched against every school, so several schools sharing one
                    ' code are all added. The comparison ignores case and surrounding spaces.
                    For Each schoolCode As String In schoolsList

                        ' The flag is inverted: it starts True, turns False on any hit, and
                        ' staying True after the inner loop means the code was not found.
                        matchFound = True

                        'Get the ID of the school with the passed in code
                        For Each keyvaluepair As KeyValuePair(Of Integer, School) In _schoolsDict
                            If keyvaluepair.Value._Code.ToLower = schoolCode.Trim.ToLower Then
                                listSchoolId.Add(keyvaluepair.Value._schoolId)
                                matchFound = False
                            End If
                        Next

                        If matchFound Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolCode.Trim, "School code not found in Zalnevel, ",
                                                                     $"School code {schoolCode.Trim} is not in Zalnevel", _payrollErrorDict)
                            ' Errors only set the abort flag here, so later checks still run and
                            ' every problem can go into one report.
                            errorExtractAbort = True
                        End If

                    Next

                    'Ensure all school codes have matching ADP department codes in the CorporateV10.txt
                    For Each schoolcode As String In schoolsList
                        ' Department codes are looked up by the lowercased, trimmed school code,
                        ' the same key MakeCustomFormatPayrollData uses later.
                        If String.IsNullOrEmpty(Support.INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolcode.ToLower.Trim, _iniDictionary).Trim()) Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolcode.Trim, "Missing [ADPDepartmentCode], ",
                                                                     $"School code {schoolcode.Trim} is missing from CorporateV10.txt file.", _payrollErrorDict)
                            errorExtractAbort = True
                        End If
                    Next

                    'With all the school ids list, load the time card data using list overloaded method on the bindinglist
                    timeCardDataForPayroll = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartmentSchoolID(listSchoolId, _startDate, _endDate)

                    'Project time cards for all schools (IDNumber or SSN)
                Else
                    timeCardDataForPayroll = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)

                End If

                'Remove any timecards where the "SkipFlag" is set to "True" for any payrollimportentry lines contained in the ini
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardDataForPayroll, _iniDictionary)
                ' Skip-flagged cards are removed before this count, so a range holding only
                ' skipped cards also counts as having no time cards.
                If timeCardDataForPayroll.Count = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "No time cards to process for the selected schools in the date range.", "", "",
                                                             _payrollErrorDict)
                    errorExtractAbort = True
                End If

                'ADP 4/PR only: Ensure we have necessary settings in place for computing the needed extra hours fields accurately
                If Not (EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary)) Then Return

                'Retrieve the field name used for the employeekey (PayrollImportEntry Key Setting)
                empKey = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]",
                                                                        "employeekey", _iniDictionary)

                ' A missing employeekey stops the run with a message box only; no error report is
                ' written.
                If empKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}" _
                        + $"Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                'Load related paycode details for the mapped pay codes
                paycodesDict = Collections.Paycodes.LoadPayCodeDictionary()

                'Decision structure based on the indentified employee key; time cards were processed.
                ' Determine which processing path to follow
                If String.Compare(empKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    ' Three paths: "ZalnevelSSN" takes the Else branch below, "ZalnevelIDNum" maps
                    ' person IDs directly, and any other value is treated as a UDF field name.
                    ' Both comparisons ignore case.
                    If String.Compare(empKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardDataForPayroll)
                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(empKey, timeCardDataForPayroll)
                    End If

                    'Ensure all employeeid values are set for the schools associated with the timecards (using leading zeros)
                    If EtlSharedPayrollClass.ValidateADP4ZalnevelPersonIdSsnKeyStructureDictForKeyErrors(empKey, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        errorExtractAbort = True
                    End If

                    'Now, remove any timecards where an employee is in the list of employeekeys that should be skipped completely from the payroll
                    If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                        Dim skipEmployeeDictionary As Dictionary(Of String, String) = Nothing
                        skipEmployeeDictionary = _iniDictionary.Item("[EmployeeSkip]")
                        If Not IsNothing(skipEmployeeDictionary) Then
                            ' Walking backwards keeps the indexes not yet visited valid while
                            ' items are removed.
                            For i As Integer = timeCardDataForPayroll.Count - 1 To 0 Step -1
                                ' Every remaining card's PersonID must be in personSsnudfDict,
                                ' otherwise the dictionary indexer throws.
                                If skipEmployeeDictionary.ContainsKey(personSsnudfDict(timeCardDataForPayroll(i).PersonID).Key) Then
                                    timeCardDataForPayroll.Remove(timeCardDataForPayroll(i))
                                End If
                            Next
                        End If
                    End If

                    ' filePath is reused at the end for the payroll output path.
                    filePath = Support.INI_SharedFileHander.RetrieveBaseValue(
                        $"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                    ' A blank verifyfilepath skips all verify-file checks, and the run continues
                    ' on the keys alone.
                    If filePath.Trim.Length > 0 Then 'Zalnevel file with SSN information exists
                        If Not IO.File.Exists(filePath) Then
                            MessageBox.Show($"The unable to find verify file {filePath}.{Environment.NewLine}" _
                                + "Please insure you have the correct file path for your verify file in the CorporateV10.txt File.",
                                            "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            ' A missing verify file ends the run straight away with a message box,
                            ' not through the error report.
                            Return
                        Else
                            'Ensure all school personids are represented in the related ssn/keystructure dictionary of information 
                            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                                errorExtractAbort = True
                            End If

                            'Initialize a dictionary to load ssn and related employee keys into 
                            Dim importSsnKeyDictionary As New Dictionary(Of String, String)

                            'Verify there the payroll import has no issues
                            If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDictionary, filePath, _payrollErrorDict, empKey) Then
                                errorExtractAbort = True
                            End If

                            'Now process the external employeekey dictionary and validate UDF choice from the ini
                            If EtlSharedPayrollClass.ValidateUdfFileData(empKey, timeCardDataForPayroll,
                                                                         importSsnKeyDictionary, personSsnudfDict,
                                                                         _schoolsDict, _payrollErrorDict, "-") Then
                                errorExtractAbort = True
                            End If

                        End If
                    End If

                Else


                    '========================================================================
                    '=Processing path where we are NOT getting the SSN from an external file
                    '========================================================================

                    'Ensure all school personids are represented in the related ssn/keystructure dictionary of information 

                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(empKey, timeCardDataForPayroll)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                        errorExtractAbort = True
                    End If

                End If

                'Let's determine if the time cards have a Pay Code were not assigned a department select different 
                'create a temporary function to massage the data into separting the previous data into seperate
                listOfSummariesByDepartmentCode = New Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem))
                ' The result groups records by ADP department code; the empty dictionary created
                ' just above is replaced by this result.
                listOfSummariesByDepartmentCode = MakeCustomFormatPayrollData(timeCardDataForPayroll)

                'VerifyADPCompanyCode in the ini file
                For Each kvEntry As KeyValuePair(Of String, BindingList(Of TCSummaryHoursByPayCodeItem)) In listOfSummariesByDepartmentCode
                    ' Every group gets its first record when it is created, so item 0 exists. That
                    ' record's PrimarySchoolID decides the region for the whole group.
                    Dim regionCode As String = _regionDict.Item(_schoolsDict.Item(kvEntry.Value(0).PrimarySchoolID).RegionId).RegionCode
                    If Support.INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, _iniDictionary).Trim = String.Empty Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, regionCode.Trim, "Missing from [ADPCompanyCode], ",
                                                                 $"Region code {regionCode.Trim} is missing from CorporateV10.txt file.", _payrollErrorDict)
                        errorExtractAbort = True
                    End If
                    _outputDataSB = New StringBuilder(1000000)
                Next

                ' Are there any errors flagged? 
                If errorExtractAbort Then
                    'File had issue and payroll extract could not complete
                    Dim errorkMsg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}" +
                                              $"All error have been written to {_extractFilePath} for your review"
                    ' The error report goes to _extractFilePath, the same path the payroll file
                    ' would use, so a failed run leaves the report there instead of a payroll
                    ' file.
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorkMsg)
                    Return
                End If

                'Initiali a string to write out when all files have been written
                eachFolder = ""
                Dim eachFolderCheck As String = ""


                'Initialize the output data string builder
                _outputDataSB = New StringBuilder(1000000)

                'Output the payroll header
                BuildPayrollHeader()

                'Begin looping through each department ADP code crreated and output a payroll import file to the representative department
                For Each kvEntry As KeyValuePair(Of String, BindingList(Of TCSummaryHoursByPayCodeItem)) In listOfSummariesByDepartmentCode
                    payrollDataForEmpType = kvEntry.Value

                    'Real work of writing out the ADP Payroll file data
                    BuildPayrollOutputFile(payrollDataForEmpType, paycodesDict, personSsnudfDict, empKey)

                Next

                outputFile = _filename
                ' This is the same path as _extractFilePath built in the constructor.
                filePath = $"{_folderName}\{outputFile}"

                'Write out the payroll file to the folder
                If Support.FileHelper.SaveDataToFile(_outputDataSB.ToString(), filePath) Then
                    eachFolder = eachFolder & "File Written: " & outputFile & vbCrLf
                Else
                    eachFolder = eachFolder & "File Failed To Write: " & outputFile & vbCrLf
                End If

                'Output all the files written to the user along with the path information
                MessageBox.Show(eachFolder, "Custom ADP Payroll Files", MessageBoxButtons.OK, MessageBoxIcon.Information)

                'Output what department codes were not created due to missing from the time cards 
                For Each item In schoolsList
                    If _schoolGroup.Length = 0 Then Exit For
                    Dim departmentCode As String = Support.INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]",
                                                                                                  item.ToLower.Trim, _iniDictionary).Trim()
                    ' Groups are keyed by department code rather than school code, so a school is
                    ' reported here only if no card produced its department code.
                    If Not listOfSummariesByDepartmentCode.ContainsKey(departmentCode) Then
                        eachFolderCheck = eachFolderCheck & "No Time Cards for: " & departmentCode & vbCrLf
                    End If
                Next
                If eachFolderCheck.Length > 0 Then _
                    MessageBox.Show(eachFolderCheck, "Custom ADP Payroll Files", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch
                Throw
            End Try
        End Sub


        ''' <summary>Based on the filename of the employeekey file; validate each entry by reading it.</summary>
        ''' <param name="importSsnKeyDictionary">DICTIONARY</param>
        ''' <param name="filePath">Complete path to the referenced file</param>
        ''' <param name="errorDict">ErroDict</param>
        ''' <returns></returns>
        ''' <remarks>On errors, returns TRUE; otherwise a valid dictionary of SSNs and employeekey is built</remarks>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                                                                        ByVal filePath As String,
                                                                        ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                                        ByVal employeeKey As String) As Boolean
            Dim isErrorsFound As Boolean

            ' Runs of whitespace are collapsed to a single space, so tabs or several spaces both
            ' separate columns. For example, "123456789   E001" splits into "123456789" and
            ' "E001". Only the first two columns are used.
            Dim regex As New Regex("\s+")
            Dim employeeKeyList As New List(Of String)

            'parse and add each employeekey
            Using sr As New IO.StreamReader(filePath)
                Try
                    While sr.Peek() <> -1
                        Dim row As String() = Strings.Split(regex.Replace(sr.ReadLine, " ").Trim, " ")
                        ' Lines with fewer than two columns are skipped without an error.
                        If row.Length > 1 Then
                            Dim ssn As String = row(0)
                            Dim empkey As String = row(1)
                            ' On a duplicate SSN the first mapping is kept. The key check below
                            ' runs on its own, so one line can record two errors.
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                isErrorsFound = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empkey,
                                    $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, empkey)
                            End If

                            'Lets check for a duplicate employeekey
                            If Not employeeKeyList.Contains(empkey.Trim) Then
                                employeeKeyList.Add(empkey.Trim)
                            Else
                                isErrorsFound = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empkey,
                                       $"{employeeKey} {empkey} is duplicated in CorporateV10.txt file.", errorDict)
                            End If

                        End If

                    End While
                Catch ex As Exception
                    Throw
                Finally
                    sr.Close()
                End Try
            End Using

            'Return the final results 
            Return isErrorsFound
        End Function


        Private Sub BuildPayrollHeader()
            ' These six columns are always present. Hours 3 and Hours 4 pairs are appended after
            ' them.
            Dim hdrLine As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"

            Dim max3 As Integer
            Dim max4 As Integer

            Dim readValue As String = Support.INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim()
            ' The value must be numeric. For example, hours3=2 and hours4=1 add three Code/Amount
            ' pairs, which gives 12 columns in total. A value of 0 adds no pairs.
            If readValue.Length > 0 AndAlso Not IsNumeric(readValue) Then Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            If readValue.Length = 0 Then
                max3 = 0
            Else
                max3 = Integer.Parse(readValue)
            End If
            readValue = Support.INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim()
            If readValue.Length > 0 AndAlso Not IsNumeric(readValue) Then Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            If readValue.Length = 0 Then
                max4 = 0
            Else
                max4 = Integer.Parse(readValue)
            End If

            ' All Hours 3 pairs come before all Hours 4 pairs. The row builder has to emit its
            ' columns in this same order.
            For idx As Integer = 1 To max3
                hdrLine = hdrLine & $",Hours 3 Code,Hours 3 Amount"
            Next
            For idx As Integer = 1 To max4
                hdrLine = hdrLine & $",Hours 4 Code,Hours 4 Amount"
            Next

            _outputDataSB.AppendFormat("{0}{1}", hdrLine, Environment.NewLine)

        End Sub


        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                           ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                           ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                           ByVal employeeKey As String)
            'Was a recursive structure earlier in test pilot, but the custom import has changed since then
            If timeCardSummary.Count = 0 Then
                Return
            End If

            'Retrieve the regioncode for the current time cards for use in the costcenter classfication code
            Dim regionCode As String = _regionDict.Item(_schoolsDict.Item(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode
            If Support.INI_SharedFileHander.RetrieveBaseValue(
                "[ADPCompanyCode]", regionCode.ToLower, _iniDictionary).Trim = "" Then
                ' With a region that has no [ADPCompanyCode] entry, the name "unknown" is passed
                ' to the row builder instead. ProcessPayroll already aborts on that case before
                ' any file is written.
                regionCode = "unknown"
            End If


            'Initialize a list of employeekeys to verify they are all keyed up to be added appropriately in the CSV data output
            Dim employeeKeyList As New List(Of String)

            'Initialize a dictionary of employeeKey --> outputStr to write out along with applicable key/values to use
            Dim employeeKeyDict As New Dictionary(Of String, String)

            ' This fills employeeKeyList and employeeKeyDict. Each dictionary value is the text
            ' for one employee, written as-is.
            EtlSharedPayrollClass.BuildAdpGeneralOutputEndeavorADP4(timeCardSummary, _iniDictionary, regionCode,
                                                                    personSsnudfDict, paycodesDict, employeeKeyList,
                                                                    employeeKeyDict, employeeKey, _schoolsDict, "")

            'Sort the employeekeylist
            employeeKeyList.Sort()

            'Loop through the sorted array; retrieve each employeekey
            For Each key As String In employeeKeyList

                'Does it key on the structure
                If employeeKeyDict.ContainsKey(key) Then
                    _outputDataSB.Append(employeeKeyDict(key))
                End If

            Next

        End Sub

        ''' <summary>
        ''' Groups time-card records by the ADP department code of each record's SchoolID. Every
        ''' SchoolID must be in _schoolsDict. Schools that share a department code end up in the
        ''' same group.
        ''' </summary>
        Private Function MakeCustomFormatPayrollData(records As BindingList(Of TCSummaryHoursByPayCodeItem)) _
            As Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem))

            Dim retListSchedId As New Dictionary(Of String, BindingList(Of TCSummaryHoursByPayCodeItem))

            For Each record As TCSummaryHoursByPayCodeItem In records

                ' Build a new classification code for tablecode X1 using the user's DepartmentCode value assigned in the Ini file.
                Dim curClassId As String =
                    Support.INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]",
                        _schoolsDict(record.SchoolID).Code.ToLower, _iniDictionary).Trim
                ' A group is created together with its first record, so no group is ever empty.
                If Not retListSchedId.ContainsKey(curClassId) Then
                    retListSchedId.Add(curClassId, New BindingList(Of TCSummaryHoursByPayCodeItem))
                    retListSchedId(curClassId).Add(record)
                Else
                    retListSchedId(curClassId).Add(record)
                End If

            Next

            Return retListSchedId
        End Function

#End Region

    End Class

End Namespace
