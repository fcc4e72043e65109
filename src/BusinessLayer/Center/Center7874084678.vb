' Turns a region's time card summaries for a date range into comma-separated payroll export files,
' one file per location, plus a run summary. ProcessPayroll validates the INI settings, builds a
' PersonID-to-key map according to the employeekey setting and can cross-check a verify file. It
' collects every problem in a shared error dictionary and, if any was found, writes them to the
' extract path and stops. Otherwise it drops skipped employees and calls BuildPayrollOutputFile,
' which gets one line per record key from BuildApdGeneralOutputFileBySchool. That method uses
' BuildNewADPRecord and FillADPHours, and the caller then writes each location group with its
' batch number filled in.
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace BusinessLayer.Center

    Public Class Center7874084678

        Private ReadOnly _regionId As Integer
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Folder and file name joined with a backslash. A failed run writes the error report here,
        ''' and a successful run writes the summary here.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        ''' <summary>
        ''' Region ID to brief region info; BuildPayrollOutputFile reads only the region code of the
        ''' first time card's primary school.
        ''' </summary>
        Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
        ''' <summary>
        ''' The 1/1/1900 default is passed unchanged to the time card query when no date is given.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private ReadOnly _endDate As Date = #1/1/1900#
        ''' <summary>
        ''' Section name with brackets, such as "[WorkArea]", mapped to that section's key/value
        ''' pairs; indexing a missing section throws KeyNotFoundException.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Errors accumulated by category across all validation steps of one run, so that a single
        ''' report can list every problem.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' School ID to school; every time card's PrimarySchoolID must be present or the indexer
        ''' throws KeyNotFoundException.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)

        ''' <summary>
        ''' Stores trimmed folder and file names and loads the school, region and error lookups
        ''' once, so this must run before ProcessPayroll; the INI dictionary is kept by reference,
        ''' not copied.
        ''' </summary>
        Sub New(folder As String, filename As String, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)

            Try
                _folderName = folder.Trim()
                _filename = filename.Trim()
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
                _folderName = folder.Trim()
                _filename = filename.Trim()

                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                ' Loaded from the data layer for all schools, so later lookups by PrimarySchoolID
                ' need no further queries.
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
                _regionDict = Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()
                _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
            Catch ex As Exception
                Throw
            End Try


        End Sub

        ''' <summary>
        ''' Runs the whole payroll export. Configuration failures (missing employeekey or a missing
        ''' verify file) show a message box and return without writing a report. Data and settings
        ''' errors are gathered first and reported together at the end.
        ''' </summary>
        Public Sub ProcessPayroll()

            Try
                ' When this check returns False the run ends here with nothing written by this
                ' method.
                If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then
                    Exit Sub
                End If

                ' Each item is one person's hours for one work area and pay code, carrying
                ' PersonID, schools, ST and OT hours.
                Dim timeCardSummary = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)
                ' Filtering happens before the count check, so a range whose cards are all skipped
                ' still ends with the "No time cards" message.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                Dim workAreaDict = Data.Collections.WorkAreas.GetWorkAreaDictionary()
                ' The indexer throws if the INI has no [WorkArea] section; its keys are a location
                ' followed by "ehs" or "standard".
                Dim companyIniDict = _iniDictionary("[WorkArea]")

                Dim errorFound As Boolean
                Dim location As String
                Dim companyName As String
                Dim adpCompanyString As String
                Dim adpBatchString As String
                Dim adpfileNameString As String
                Dim companyCode As String
                ' In the first loop this holds school codes already checked, so each school's
                ' settings are validated and reported once; it is cleared and reused in the second
                ' loop for work-area keys already reported.
                Dim adpCodeToCheck As List(Of String) = New List(Of String)

                For Each timeCard In timeCardSummary

                    companyCode = _schoolsDict(timeCard.PrimarySchoolID).Code.ToLower
                    companyName = _schoolsDict(timeCard.PrimarySchoolID).SchoolName
                    If Not adpCodeToCheck.Contains(companyCode) Then
                        adpCodeToCheck.Add(companyCode)

                        ' Lowercased because it becomes the key for the [ADPBatch] and
                        ' [ADPFileName] lookups and for the work-area keys below.
                        location = INI_SharedFileHander.RetrieveBaseValue("[ADPLocation]", companyCode, _iniDictionary).Trim.ToLower

                        adpCompanyString = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", companyCode, _iniDictionary).Trim.ToLower

                        adpBatchString = INI_SharedFileHander.RetrieveBaseValue("[ADPBatch]", location, _iniDictionary).Trim()

                        adpfileNameString = INI_SharedFileHander.RetrieveBaseValue("[ADPFileName]", location, _iniDictionary).Trim()

                        ' With no location only this error is recorded for the school, because the
                        ' batch and file name lookups, keyed by location, cannot succeed.
                        If location.Length = 0 Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Configuration ", "Location", String.Format("CorporateV10.txt  is missing [ADPLocation] entry for {0}.  Please add the required  Zalnevel School Code = ADP Location Code entry to the CorporateV10.txt.", companyName), _payrollErrorDict)
                            errorFound = True
                        Else
                            If adpCompanyString.Length = 0 Then
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Configuration ", "Company", String.Format("CorporateV10.txt  is missing [ADPCompany] entry for {0}.   Please add the required  Zalnevel School Code = ADP Company Code entry to the CorporateV10.txt.", companyName), _payrollErrorDict)
                                errorFound = True
                            End If
                            If adpBatchString.Length = 0 Then
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Configuration ", "Batch", String.Format("CorporateV10.txt  is missing [ADPBatch] entry for location {0}.  Please add the required ADP Location Code = Batch Number entry to the CorporateV10.txt.", companyName), _payrollErrorDict)
                                errorFound = True
                            End If
                            If adpfileNameString.Length = 0 Then
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Configuration ", "File Name", String.Format("CorporateV10.txt  is missing [ADPFileName] entry for ADP location {0}.  Please add the required ADP Location Code = FileName entry to the CorporateV10.txt.", companyName), _payrollErrorDict)
                                errorFound = True
                            End If
                        End If
                    End If

                Next

                adpCodeToCheck.Clear()

                'Ensures each school has an associated work area for extra hours
                For Each timetimeCard In timeCardSummary

                    companyCode = _schoolsDict(timetimeCard.PrimarySchoolID).Code.ToLower
                    companyName = _schoolsDict(timetimeCard.PrimarySchoolID).SchoolName

                    location = INI_SharedFileHander.RetrieveBaseValue("[ADPLocation]", companyCode, _iniDictionary).Trim.ToLower
                    ' Schools without a location were already reported in the first loop and have
                    ' no key to derive.
                    If location.Length = 0 Then
                        Continue For
                    End If
                    ' The trailing space in "ehs " means a name such as "ehsoffice" counts as
                    ' standard.
                    If workAreaDict(timetimeCard.WorkArea).WorkAreaName.ToLower.StartsWith("ehs ") Then
                        If Not adpCodeToCheck.Contains(location.ToLower & "ehs") AndAlso Not companyIniDict.ContainsKey(location.ToLower & "ehs") Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Configuration ", "Missing Work Area", String.Format("CorporateV10.txt  is missing EHS [WorkArea] entry for school {0}.  Please add the required  {1} = ADP Dept Number entry to the CorporateV10.txt.", companyName, location.ToLower & "ehs"), _payrollErrorDict)
                            errorFound = True
                            ' Recording the missing key stops the same error from being repeated
                            ' for every other card at that location.
                            adpCodeToCheck.Add(location.ToLower & "ehs")
                        End If
                    Else
                        If Not companyIniDict.ContainsKey(location.ToLower & "standard") AndAlso Not adpCodeToCheck.Contains(location.ToLower & "standard") Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Configuration ", "Missing Work Area", String.Format("CorporateV10.txt  is missing Standard [WorkArea] entry for school {0}.  Please add the required  {1} = ADP Dept Number entry to the CorporateV10.txt.", companyName, location.ToLower & "standard"), _payrollErrorDict)
                            errorFound = True
                            adpCodeToCheck.Add(location.ToLower & "standard")
                        End If
                    End If

                Next

                ' Section name built from the region code, so code 3 reads "employeekey" under
                ' "[PayrollRegion3]".
                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                Dim payCodesDict = Data.Collections.Paycodes.LoadPayCodeDictionary()

                ' PersonID to SSN and employee key; both the skip filter and BuildNewADPRecord
                ' index it by PersonID, so a missing person throws there.
                Dim personIdSsnKey As Dictionary(Of Integer, SSN_Key)

                ' "ZalnevelSSN" only checks SSNs. "ZalnevelIDNum" keys by person ID. Any other value
                ' names the UDF used as the key. The verify file is read only when the mode is not
                ' SSN.
                If String.Compare(employeeKey.Trim(), "ZalnevelSSN", True) <> 0 Then

                    If String.Compare(employeeKey.Trim(), "ZalnevelIDNum", True) = 0 Then
                        ' PersonId to SSN_Key
                        personIdSsnKey = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        'PersonID to SSN_Key where SSN_Key = UDFs
                        personIdSsnKey = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    End If

                    ' A True result means key errors were recorded in the error dictionary;
                    ' processing continues so later checks can add their own errors.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personIdSsnKey, _schoolsDict, _payrollErrorDict, 1000) Then
                        errorFound = True
                    End If


                    ' Optional; when it is empty the SSN check and the file cross-check below are
                    ' skipped entirely.
                    Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim()
                    If verifyFilePath.Trim().Length > 0 Then
                        If Not File.Exists(verifyFilePath) Then
                            ' This abort happens before the report is written, so errors gathered
                            ' so far are not saved.
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If

                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnKey, _schoolsDict, _payrollErrorDict) Then
                            errorFound = True
                        End If

                        ' Filled from the verify file as SSN to key; ValidateUdfFileData compares
                        ' it with the keys loaded for the time cards.
                        Dim ssnToELINdictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ssnToELINdictionary, verifyFilePath, _payrollErrorDict, employeeKey) Then
                            errorFound = True
                        End If

                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, ssnToELINdictionary, personIdSsnKey, _schoolsDict, _payrollErrorDict, "-") Then
                            errorFound = True
                        End If

                    End If
                Else

                    ' SSN mode still loads the map through the same routine, because later steps
                    ' read both SSN and Key from it.
                    personIdSsnKey = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)

                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnKey, _schoolsDict, _payrollErrorDict) Then
                        errorFound = True
                    End If

                End If


                ' Every validation above has run by now, so the report written here holds all
                ' problems found in this run, not just the first.
                If errorFound Then
                    Dim msg = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, msg)
                    Exit Sub
                End If

                ' [EmployeeSkip] is optional; its keys are employee key values and a value of
                ' "True" in any case marks that employee for removal.
                Dim employeeSkipDict As Dictionary(Of String, String) = Nothing
                If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                    employeeSkipDict = _iniDictionary("[EmployeeSkip]")
                End If

                'remove any people defined as skip in ini
                For index = timeCardSummary.Count - 1 To 0 Step -1
                    Dim tc = timeCardSummary.Item(index)
                    If Not employeeSkipDict Is Nothing Then
                        ' Matching uses the Key field of the person's entry, not the PersonID, so
                        ' the skip list must use the same key values as the output.
                        If employeeSkipDict.ContainsKey(personIdSsnKey(tc.PersonID).Key) Then
                            ' employee in ini
                            If String.Compare(employeeSkipDict(personIdSsnKey(tc.PersonID).Key).Trim, "True", True) = 0 Then
                                'remove skipped employee from staff list
                                timeCardSummary.Remove(tc)
                            End If
                        End If

                    End If
                Next

                ' Receives the list after skipped employees are removed; if that leaves it empty,
                ' the called method returns without writing anything.
                BuildPayrollOutputFile(timeCardSummary, payCodesDict, personIdSsnKey, workAreaDict, employeeKey)


            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Builds the header, gets one line per record, groups lines by location prefix, inserts
        ''' each location's batch number, writes one file per location and finally the combined
        ''' summary.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As System.ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByRef workAreaDict As Dictionary(Of Integer, WorkArea), employeeKey As String)

            If timeCardSummary.Count = 0 Then
                Exit Sub
            End If

            Dim summaryString As StringBuilder = New StringBuilder(1000000)

            ' The summary title uses the region of the first card's primary school only.
            Dim regionCode As String = _regionDict(_schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode
            summaryString.AppendLine("Pay Record Summary for Region " & regionCode)

            ' The base six columns are extended below; hours3 = 2 and hours4 = 1 add two "Hours 3"
            ' pairs and one "Hours 4" pair, 12 columns in all. BuildApdGeneralOutputFileBySchool
            ' reads the same two settings, so data lines have the same width.
            Dim outputString As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"
            Dim hours3ListSize As Integer
            Dim hours4ListSize As Integer

            Dim strHours3ListSize = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim()
            ' A missing hours3 entry counts as 0; a non-numeric one throws here.
            If strHours3ListSize.Length > 0 AndAlso Not IsNumeric(strHours3ListSize) Then
                Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            End If
            If strHours3ListSize.Length = 0 Then
                hours3ListSize = 0
            Else
                hours3ListSize = Integer.Parse(strHours3ListSize)
            End If

            Dim strHours4ListSize = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim()
            If strHours4ListSize.Length > 0 AndAlso Not IsNumeric(strHours4ListSize) Then
                Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            End If
            If strHours4ListSize.Length = 0 Then
                hours4ListSize = 0
            Else
                hours4ListSize = Integer.Parse(strHours4ListSize)
            End If

            ' A count of zero or a negative count adds no columns, because the loop body never
            ' runs.
            For index = 1 To hours3ListSize
                outputString = outputString & ",Hours 3 Code,Hours 3 Amount"
            Next

            For index = 1 To hours4ListSize
                outputString = outputString & ",Hours 4 Code,Hours 4 Amount"
            Next

            outputString = outputString & Environment.NewLine

            Dim outputList As List(Of String) = New List(Of String)
            Dim outputDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)


            ' Every line gets "@@" in its batch column; the loop over location groups replaces it
            ' with that location's [ADPBatch] value.
            Dim batchId = "@@"
            BuildApdGeneralOutputFileBySchool(timeCardSummary, _iniDictionary, personSsnudfDict, paycodesDict, outputList, outputDictionary, employeeKey, _schoolsDict, workAreaDict, batchId)
            ' Sorting the record keys makes the grouping below visit locations and entries in key
            ' order.
            outputList.Sort()

            ' Captures the leading 2–3 letters or digits before the first underscore, which is the
            ' location part of the record key. "ab1_405_Doe, Jane_17_4_9" gives "ab1". A location
            ' outside this pattern yields an empty match, so its lines fall into a group with an
            ' empty key.
            Dim reg = New Regex("^[0-9a-zA-Z]{2,3}_")
            Dim locationGroup = New Dictionary(Of String, Dictionary(Of String, String))

            For Each entry In outputList
                Dim key = reg.Match(entry).Value.TrimEnd("_"c)
                If Not locationGroup.ContainsKey(key) Then
                    Dim generic = New Dictionary(Of String, String)
                    locationGroup.Add(key, generic)
                    locationGroup(key).Add(entry, outputDictionary(entry))
                Else
                    locationGroup(key).Add(entry, outputDictionary(entry))
                End If
            Next

            Dim locationOutputList As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))

            For Each entry In locationGroup
                Dim locationKey = entry.Key
                ' The group key is lowercased here to match the lowercase location keys validated
                ' for [ADPBatch].
                Dim outputKeyBatch As String = INI_SharedFileHander.RetrieveBaseValue("[ADPBatch]", locationKey.ToLower(), _iniDictionary).Trim()

                Dim locationOutput As List(Of String) = New List(Of String)
                For Each ee As KeyValuePair(Of String, String) In entry.Value
                    locationOutput.Add(ee.Value.Replace(batchId, outputKeyBatch))
                Next
                ' Lines start with company code, batch and employee number, so this sort orders
                ' each file by those fields.
                locationOutput.Sort()
                ' The header is inserted after sorting so it stays first; the count printed below
                ' subtracts one to exclude it.
                locationOutput.Insert(0, outputString)

                Dim sb1 = New StringBuilder(100000)
                summaryString.AppendLine($"Location  {locationKey.ToUpper()}: {locationOutput.Count - 1} PAY RECORDS ")
                ' The header and every data line already end with a newline, so plain Append keeps
                ' one record per line.
                For Each value In locationOutput
                    sb1.Append(value)
                    summaryString.Append(value)
                Next
                summaryString.AppendLine($"{Environment.NewLine}")
                locationOutputList.Add(entry.Key, locationOutput)

                ' The group key, which is the location as it appears in the record key, selects
                ' the [ADPFileName] entry.
                Dim filePath As String = GetModifiedPathAndFileName(entry.Key)

                ' "error" is the failure value from GetModifiedPathAndFileName. Returning here
                ' skips the remaining locations and the summary, while files already written for
                ' earlier locations stay.
                If String.Compare(filePath, "error", True) = 0 Then
                    Dim fileName = INI_SharedFileHander.RetrieveBaseValue("[ADPFileName]", "filename", _iniDictionary).Trim()
                    MessageBox.Show($"Unable to produce a valid filename given {fileName} and company code of {entry.Key}", "FileName error", MessageBoxButtons.OK)
                    Exit Sub
                End If
                FileHelper.SaveDataToFile(sb1.ToString(), filePath)

            Next

            ' Written only after every location file succeeded, to the same path that holds the
            ' error report on failed runs.
            FileHelper.SaveDataToFile(summaryString.ToString(), _extractFilePath)
            MessageBox.Show("Results successfully saved", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        ''' <summary>
        ''' Merges time card rows into one record per location, department, person and school pair,
        ''' then formats each record as a line. It fills outputDict with key to line and outputList
        ''' with the keys; specialBatch goes into the batch column.
        ''' </summary>
        Private Sub BuildApdGeneralOutputFileBySchool(ByRef timeCardSummary As System.ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem),
                                                      ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                      ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                                      ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                                      ByRef outputList As List(Of String),
                                                      ByRef outputDict As Dictionary(Of String, String),
                                                      ByRef employeeKey As String,
                                                      ByRef schoolsDict As Dictionary(Of Integer, School),
                                                      ByRef workAreaDIct As Dictionary(Of Integer, WorkArea),
                                                      Optional specialBatch As String = "")

            Try
                Dim location As String
                Dim companyDesignator As String
                ' Pay code names in lowercase mapped to "group/slot/code" strings that route hours
                ' into extra columns; the indexer throws if the section is missing.
                Dim adpExtraHoursDict As Dictionary(Of String, String) = iniDictionary("[ADPExtraHours]")
                Dim companyIniDict As Dictionary(Of String, String) = iniDictionary("[WorkArea]")

                ' Recomputed with the same rules as BuildPayrollOutputFile, so the slots created
                ' per record match the header columns.
                Dim strHours3ListSize As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", iniDictionary).Trim()
                Dim hours3ListSize As Integer
                If strHours3ListSize.Length > 0 AndAlso Not IsNumeric(strHours3ListSize) Then
                    Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
                End If
                If strHours3ListSize.Length = 0 Then
                    hours3ListSize = 0
                Else
                    hours3ListSize = Integer.Parse(strHours3ListSize)
                End If

                Dim strHours4ListSize As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", iniDictionary).Trim()
                Dim hours4ListSize As Integer
                If strHours4ListSize.Length > 0 AndAlso Not IsNumeric(strHours4ListSize) Then
                    Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
                End If
                If strHours4ListSize.Length = 0 Then
                    hours4ListSize = 0
                Else
                    hours4ListSize = Integer.Parse(strHours4ListSize)
                End If

                Dim adpRecordDict As Dictionary(Of String, AdpRecordCenter7874084678) = New Dictionary(Of String, AdpRecordCenter7874084678)

                Dim deptNumber As String
                Dim keyToRecord As String

                For Each timeCard In timeCardSummary

                    ' Kept in its INI case; lookups below lowercase it, but the record key and
                    ' therefore the file grouping use it as stored.
                    location = INI_SharedFileHander.RetrieveBaseValue("[ADPLocation]", schoolsDict(timeCard.PrimarySchoolID).Code.ToLower(), iniDictionary).Trim()
                    companyDesignator = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", schoolsDict(timeCard.PrimarySchoolID).Code.ToLower(), iniDictionary).Trim()

                    ' currently uses ADP Location
                    If workAreaDIct(timeCard.WorkArea).WorkAreaName.ToLower.StartsWith("ehs ") Then
                        ' The key exists because ProcessPayroll stops the run when any needed ehs
                        ' or standard entry is missing.
                        deptNumber = companyIniDict(location.ToLower & "ehs")
                    Else
                        deptNumber = companyIniDict(location.ToLower() & "standard")
                    End If
                    ' Location "ab1", dept "405", name "Doe, Jane", person 17, primary school 4
                    ' and school 9 give "ab1_405_Doe, Jane_17_4_9". Rows differing only in pay
                    ' code merge into one record, while a different SchoolID produces a separate
                    ' line.
                    keyToRecord = String.Format("{0}_{1}_{2}_{3}_{4}_{5}", location, deptNumber, timeCard.PersonName, timeCard.PersonID, timeCard.PrimarySchoolID, timeCard.SchoolID)

                    ' A new key gets an empty record first, so both branches end by adding this
                    ' card's hours to the stored record.
                    If adpRecordDict.ContainsKey(keyToRecord) Then
                        FillADPHours(timeCard, adpExtraHoursDict, adpRecordDict(keyToRecord), paycodesDict, iniDictionary)
                    Else
                        adpRecordDict.Add(keyToRecord, BuildNewADPRecord(hours3ListSize, hours4ListSize, companyDesignator, personSsnudfDict, timeCard, deptNumber, employeeKey))
                        FillADPHours(timeCard, adpExtraHoursDict, adpRecordDict(keyToRecord), paycodesDict, iniDictionary)
                    End If
                Next


                For Each entry In adpRecordDict


                    Dim adprecord As AdpRecordCenter7874084678 = entry.Value
                    Dim outputString As String = ""
                    ' ST and OT have fixed columns and are skipped; the remaining Hours3 and
                    ' Hours4 slots are written in the dictionary's enumeration order.
                    For Each hoursRecord In entry.Value.HoursDict
                        If String.Compare(hoursRecord.Key, "ST", True) <> 0 AndAlso String.Compare(hoursRecord.Key, "OT", True) <> 0 Then
                            ' An unused slot still emits two empty fields so every line has the
                            ' header's width; with two Hours3 slots and only the first used as
                            ' "HOL" 3.5, the tail is ",HOL,3.50,,".
                            If String.Compare(hoursRecord.Value.Code, "none", True) = 0 Then
                                outputString = outputString & ",,"
                            Else
                                outputString = outputString & String.Format(",{0},{1:#0.00}", hoursRecord.Value.Code, hoursRecord.Value.Amount)
                            End If
                        End If
                    Next

                    ' Fields are company, batch, employee number, ST hours, OT hours and
                    ' department, then the extra pairs and a newline; "#0.00" turns 3.5 into
                    ' "3.50" and 0.25 into "0.25".
                    Dim output = String.Format("{0},{1},{2},{3},{4},{5}{6}{7}", adprecord.Company, specialBatch, adprecord.EmplAdp, adprecord.HoursDict("ST").Amount.ToString("#0.00"), adprecord.HoursDict("OT").Amount.ToString("#0.00"), adprecord.AdpDept, outputString, Environment.NewLine)
                    Dim keyPrimary = entry.Key

                    ' Keys come from adpRecordDict, so they are unique within one call and Add
                    ' cannot collide here.
                    outputDict.Add(keyPrimary, output)
                    outputList.Add(keyPrimary)
                Next

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Creates a record with ST and OT totals at zero plus hours3 slots named "Hours31",
        ''' "Hours32"… and hours4 slots "Hours41"…, each with code "none" until FillADPHours assigns
        ''' one.
        ''' </summary>
        Private Function BuildNewADPRecord(hours3 As Integer, hours4 As Integer, companyName As String, ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByRef timeCardInfo As TCSummaryHoursByPayCodeItem, adpDept As String, employeeKey As String) As AdpRecordCenter7874084678

            Dim hoursDict As Dictionary(Of String, AdpHoursRecord) = New Dictionary(Of String, AdpHoursRecord)
            hoursDict.Add("ST", New AdpHoursRecord("ST", 0D))
            hoursDict.Add("OT", New AdpHoursRecord("OT", 0D))

            For index = 1 To hours3
                hoursDict.Add($"Hours3{index}", New AdpHoursRecord("none", 0D))
            Next

            For index = 1 To hours4
                hoursDict.Add($"Hours4{index}", New AdpHoursRecord("none", 0D))
            Next

            ' EmplAdp becomes the employee number column of the output line.
            Dim record As AdpRecordCenter7874084678
            ' This compare ignores case. Only "ZalnevelSSN" writes the SSN. Any other
            ' value writes the Key.
            If String.Compare(employeeKey.Trim(), "ZalnevelSSN", True) = 0 Then
                record = New AdpRecordCenter7874084678(companyName, personSsnudfDict(timeCardInfo.PersonID).SSN, timeCardInfo.PrimarySchoolID, timeCardInfo.SchoolID, adpDept, hoursDict)
            Else
                record = New AdpRecordCenter7874084678(companyName, personSsnudfDict(timeCardInfo.PersonID).Key, timeCardInfo.PrimarySchoolID, timeCardInfo.SchoolID, adpDept, hoursDict)
            End If
            Return record
        End Function

        ''' <summary>
        ''' Adds one card's hours to a record. A pay code listed in [ADPExtraHours] goes to its
        ''' extra slot; any other adds ST and OT to the record's ST and OT totals. Changes reach the
        ''' record held by the caller because the record's HoursDict field refers to the same
        ''' dictionary.
        ''' </summary>
        Private Sub FillADPHours(ByRef timeCard As TCSummaryHoursByPayCodeItem, ByRef adpExtraHoursDict As Dictionary(Of String, String), ByRef record As AdpRecordCenter7874084678, ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)))
            Dim payCodeName = paycodesDict(timeCard.Paycode).PayCodeName.ToLower

            If adpExtraHoursDict.ContainsKey(payCodeName) Then

                ' Expects "group/slot/code", optionally with a fourth part that this method never
                ' reads.
                Dim adpArray() As String = Split(adpExtraHoursDict(payCodeName), "/")
                If adpArray.GetLength(0) = 3 OrElse adpArray.GetLength(0) = 4 Then
                    ' Only the group part is trimmed, so "3/2/HOL" maps to "Hours32". A slot that
                    ' BuildNewADPRecord did not create makes the indexer below throw
                    ' KeyNotFoundException.
                    Dim hoursDictKey As String = $"Hours{adpArray(0).Trim()}{adpArray(1)}"
                    ' Optional per-pay-code factor for OT hours; when empty the factor is 1, and a
                    ' non-numeric value makes Decimal.Parse throw.
                    Dim strOtMultiplier As String = INI_SharedFileHander.RetrieveBaseValue("[ADPOTMultiplier]", payCodeName.ToLower(), iniDictionary).Trim()
                    Dim otMultiplier As Decimal = 1D
                    If strOtMultiplier.Trim().Length > 0 Then
                        otMultiplier = Decimal.Parse(strOtMultiplier)
                    End If

                    ' With 4 ST hours, 2 OT hours and factor 1.5 the slot gains 4 + 2 × 1.5 = 7.
                    Dim hoursAmount As Decimal = timeCard.STHours + (timeCard.OTHours * otMultiplier)

                    ' The updated entry is written back into the dictionary, so the change
                    ' persists whether AdpHoursRecord is a structure or a class.
                    Dim newAdpHoursRecord = record.HoursDict(hoursDictKey)
                    ' When several pay codes share a slot, amounts add up and the code from the
                    ' last card processed is kept.
                    newAdpHoursRecord.Code = adpArray(2).Trim()
                    newAdpHoursRecord.Amount = newAdpHoursRecord.Amount + hoursAmount
                    record.HoursDict(hoursDictKey) = newAdpHoursRecord
                Else
                    Throw New ArgumentException($"[ADPExtraHours] for {payCodeName} is not correctly formated.  Please Correct.")
                End If

            Else

                Dim adpHoursRecord = record.HoursDict("ST")
                adpHoursRecord.Amount = adpHoursRecord.Amount + timeCard.STHours
                record.HoursDict("ST") = adpHoursRecord

                adpHoursRecord = record.HoursDict("OT")
                adpHoursRecord.Amount = adpHoursRecord.Amount + timeCard.OTHours
                record.HoursDict("OT") = adpHoursRecord

            End If

        End Sub

        ''' <summary>
        ''' Returns the full output path for a location, or the string "error" when the location has
        ''' no [ADPFileName] entry or FileHelper rejects the name. Folder "D:\Exports" with
        ''' "ab1.csv" gives "D:\Exports\ab1.csv"; a folder ending in a backslash gets no second one.
        ''' </summary>
        Private Function GetModifiedPathAndFileName(location As String) As String
            Dim filename As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFileName]", location, _iniDictionary).Trim()

            If filename.Length = 0 Then
                ' file name was not in ini dictionary so skip processing of this location
                ' Exit function so that no file is written for this location
                Return "error" '<----- Exit with an error result
            End If

            Dim fullFilePath As String
            If _folderName.Trim().EndsWith("\") Then
                fullFilePath = _folderName & filename
            Else
                fullFilePath = $"{_folderName}\{filename}"
            End If

            If Not FileHelper.ValidateFileInfoSilent(filename.Trim, fullFilePath) Then
                Return "error" '<----- Exit with an error result
            End If

            Return fullFilePath '<----- Exit with a correct file path result
        End Function

        ''' <summary>
        ''' Reads the verify file into SSN to key and returns True if any SSN or key appears twice.
        ''' The first entry of a duplicated SSN is kept. A duplicated key is reported, but its SSN
        ''' is still added when that SSN is new.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
            Dim hasError As Boolean

            ' Every run of whitespace is collapsed to one space before splitting, and the Trim
            ' calls then remove the spaces around each field.
            Dim reg = New Regex("\s+")
            Const commaDelimiter As String = ","
            Const space As String = " "
            Dim line As String()
            Dim fileSsn As String
            Dim fileKey As String
            Dim fileTracker As List(Of String) = New List(Of String)


            Using sr As StreamReader = New StreamReader(filePath)
                Try
                    ' Peek returns -1 at end of stream, so every line is read, including a last
                    ' line without a newline.
                    While sr.Peek() <> -1
                        line = Split(reg.Replace(sr.ReadLine(), space), commaDelimiter)
                        ' Lines with no comma yield a single field and are ignored, so blank or
                        ' header-like lines without commas add nothing.
                        If line.Length > 1 Then
                            fileSsn = line(0).Trim()
                            fileKey = line(1).Trim()
                            If importSsnKeyDictionary.ContainsKey(fileSsn) Then
                                hasError = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, fileSsn, fileKey, $"The SSN {fileSsn} is duplicated in {filePath}.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(fileSsn, fileKey)
                            End If

                            If fileTracker.Contains(fileKey.Trim()) Then
                                hasError = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, fileSsn, fileKey, $"{employeeKey} {fileKey} is duplicated in {filePath}.", errorDict)
                            Else
                                fileTracker.Add(fileKey.Trim())
                            End If

                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    sr.Close()
                End Try
            End Using


            Return hasError
        End Function


        ''' <summary>
        ''' One output line's data: company code, employee number (SSN or key), the two school IDs,
        ''' department and the hours slots. Copies of this structure share one HoursDict, so hours
        ''' added through any copy appear in all of them.
        ''' </summary>
        Public Structure AdpRecordCenter7874084678
            Dim Company As String
            Dim EmplAdp As String
            Dim PrimarySchool As Integer
            Dim SecondarySchool As Integer
            Dim AdpDept As String
            Dim HoursDict As Dictionary(Of String, AdpHoursRecord)

            Public Sub New(company As String, emplAdp As String, primarySchool As Integer, secondarySchool As Integer, adpDept As String, hoursDict As Dictionary(Of String, AdpHoursRecord))
                Me.Company = company
                Me.EmplAdp = emplAdp
                Me.PrimarySchool = primarySchool
                Me.SecondarySchool = secondarySchool
                Me.AdpDept = adpDept
                Me.HoursDict = hoursDict
            End Sub

        End Structure

    End Class

End Namespace
