' Builds a payroll extract CSV for one region and date range from time-card summaries, driven by a
' dictionary of INI sections. The constructor stores the inputs, builds the output path and loads
' school details. ProcessExtract does work only for payroll usage, where ProcessPayroll loads and
' filters time cards and then checks the employee key setting, the company code and the ST/OT pay
' code mappings. It loads and validates the person-to-key map, collecting every problem in a
' shared error dictionary before it decides whether to abort. With no errors it marks skipped
' employees, splits and merges lines by mapped pay code, and writes the formatted lines to the
' extract file.
Namespace BusinessLayer.Center
Public Class Center3308574599
    Private ReadOnly regionId As Integer
    Private ReadOnly filename As String
    Private ReadOnly folderName As String
    ''' <summary>
    ''' Replaced in the constructor by the folder and file name joined together; doubles as the
    ''' destination of the error report.
    ''' </summary>
    Private ReadOnly extractFilePath As String = ""
    Private ReadOnly targetUsage As Support.UsageContent
    Private ReadOnly startDate As Date = #1/1/1900#
    Private ReadOnly endDate As Date = #1/1/1900#

    ''' <summary>
    ''' Created in ProcessExtract rather than in the constructor, so each run starts with an empty
    ''' buffer.
    ''' </summary>
    Private outputDataSb As Text.StringBuilder
    ''' <summary>
    ''' Outer keys are section names including brackets, such as "[EmployeeSkip]"; inner
    ''' dictionaries map keys to their string values.
    ''' </summary>
    Private iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Filled by RecordPayrollError and the validation helpers during one run; ProcessPayroll
    ''' writes it out when any check failed.
    ''' </summary>
    Private payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))
    ''' <summary>
    ''' Keyed by school ID and used to turn a time card's SchoolID into a school code. A SchoolID
    ''' absent here throws KeyNotFoundException.
    ''' </summary>
    Private schoolsDict As Dictionary(Of Integer, Data.School)

    ''' <summary>
    ''' Only stores references and computes the path. The INI dictionary is kept as the same object
    ''' the caller passed, so the caller's later changes to it are visible here.
    ''' </summary>
    Sub New(ByVal folder As String,
            ByVal filename As String,
            ByVal targetUsage As Support.UsageContent,
            ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
            Optional ByVal startDate As Date = #1/1/1900#,
            Optional ByVal endDate As Date = #1/1/1900#,
            Optional ByVal regionid As Integer = 0)

        Try
            Me.folderName = folder.Trim
            Me.filename = filename.Trim
            ' Inputs are trimmed first, so folder " exports " and file "run.csv" give
            ' "exports\run.csv".
            extractFilePath = String.Format("{0}\{1}", folderName, Me.filename)
            Me.targetUsage = targetUsage
            Me.startDate = startDate
            Me.endDate = endDate
            Me.regionId = regionid
            Me.iniDictionary = iniDictionary
            schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()

        Catch ex As Exception
            ' Rethrows with the original stack trace; the catch adds no handling of its own.
            Throw
        End Try
    End Sub


    Sub ProcessExtract()
        outputDataSb = New Text.StringBuilder(1000000)
        ' Any other usage value leaves the buffer empty and writes nothing.
        If targetUsage = Support.UsageContent.Payroll Then
            payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
            ProcessPayroll()
        End If
    End Sub

    Private Sub ProcessPayroll()
        ' Each check sets this instead of returning, so a single run reports all mapping and key
        ' problems together.
        Dim err As Boolean
        ' Stays False on the ZalnevelSSN branch and is passed to the output builder, which is told
        ' which key style was loaded.
        Dim uploadIdNumWithUdf As Boolean
        '[PayrollRegion]
        'employeekey = ZalnevelIDNum

        'get time card entries that have enough information for payroll processing.
        Dim timeCardSummary = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(regionId, startDate, endDate)
        ' Filtering happens before the count test, so a range whose cards are all removed by INI
        ' skip flags is reported as having no time cards.
        EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, iniDictionary)

        If timeCardSummary.Count = 0 Then
            MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        'if empfile=ZalnevelSSN, determine if the employee in the timecards have the required information. If not, then abort the payroll
        Dim employeeKey As String = Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", iniDictionary)
        Dim employeeKeyList As New List(Of String)({"zalnevelidnum", "zalnevelssn", "udf"})
        ' The value is lowercased before the lookup, so "ZalnevelIDNum" is accepted. An empty or
        ' unknown value aborts before any error file is written.
        If employeeKey.Trim.Length = 0 OrElse Not employeeKeyList.Contains(employeeKey.ToLower) Then
            MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        'start validate input file here
        Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, Data.SSN_Key)
        Dim payCodesDict = Data.Collections.Paycodes.LoadPayCodeDictionary

        Dim companyCode As String
        ' The indexer throws if regionId is not a key of the region dictionary.
        Dim regionCodeIdx = Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()(regionId)._regionCode
        ' The region code is lowercased to find its entry in the [CompanyCode] section.
        companyCode = Support.INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", regionCodeIdx.ToLower, iniDictionary).Trim

        If companyCode.Trim.Length = 0 Then ' empty company code key
            EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing Company Code", regionCodeIdx, "The required Company Code for region " & regionCodeIdx & " is not in the [CompanyCode] section of the CorporateV10.txt.", payrollErrorDict)
            err = True
        End If

        'to see if the pay codes, primary & overtime, are present in the CorporateV10.txt
        'if they have time entries, then the appropriate pay codes need to be in the CorporateV10.txt to be processed
        'if they are missing, it is an error and the payroll will not be processed until the missing primary/overtime pay codes with time entires are in the CorporateV10.txt.
        Dim payCodeTarget As String
        Dim primaryPayCode As String
        Dim overTimePayCode As String
        ' A mapping is required only for hours actually present: 8 ST hours and 0 OT hours need
        ' only the [PayCodeST] entry. The check runs per line, so one missing mapping used on
        ' several lines is recorded several times. A Paycode absent from payCodesDict throws.
        For Each line In timeCardSummary
            payCodeTarget = payCodesDict(line.Paycode).PayCodeName.Trim
            primaryPayCode = Support.INI_SharedFileHander.RetrieveBaseValue("[" & "PayCodeST" & "]", payCodeTarget.ToLower, iniDictionary).Trim
            overTimePayCode = Support.INI_SharedFileHander.RetrieveBaseValue("[" & "PayCodeOT" & "]", payCodeTarget.ToLower, iniDictionary).Trim
            If line.STHours <> 0 And primaryPayCode.Length = 0 Then
                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, schoolsDict(line.SchoolID).Code, line.PersonName, $"Pay Code ST {payCodeTarget} is not in the CorporateV10.txt", payrollErrorDict)
                err = True
            End If
            If line.OTHours <> 0 And overTimePayCode.Length = 0 Then
                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, schoolsDict(line.SchoolID).Code, line.PersonName, $"Pay Code OT {payCodeTarget} is not in the CorporateV10.txt", payrollErrorDict)
                err = True
            End If
        Next

        'start loading payroll data from files.
        If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then ' load persons from the database
            If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
            Else
                zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
            End If

            'ensures that an idnum has a corresponding ssn number
            uploadIdNumWithUdf = True
            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, zalnevelPersonSsnKeyDict, schoolsDict, payrollErrorDict, 12) Then
                err = True
            End If

        Else ' load employee from a file, probably from a SSN in the UDF field
            zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)

            'ensures that all ssns have corresponding employeeid#s
            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(zalnevelPersonSsnKeyDict, schoolsDict, payrollErrorDict) Then
                err = True
            End If
        End If

        'the above issues will abort the payroll process since we cannot determine which employees to pay.
        'so, we cannot process that employee. if we cannot process even one employee then the payroll will not be run
        'we have to retry the payroll run after the underlying issues are resolved.
        If err Then 'we cannot process payroll times due to employee key linking problems
            Dim errorDetected = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, extractFilePath)
            ' The error report is written to the same path the payroll data would have used, so a
            ' failed run leaves that file holding errors.
            EtlSharedPayrollClass.OutputErrorInformation(payrollErrorDict, extractFilePath, errorDetected)
            Return
        End If

        ' This must run before PreProcessTimeCards, which is where lines flagged EmployeeSkip are
        ' dropped.
        MarkRecordsForEmployeeSkip(timeCardSummary, zalnevelPersonSsnKeyDict)
        timeCardSummary = PreProcessTimeCards(timeCardSummary, payCodesDict, iniDictionary)
        Const outputHeader = "Client ID,Worker ID,Org,Job Number,Pay Component,Rate,Rate Number,Hours,Units,Line Date,Amount,Check Seq Number,Override State,Override Local,Override Local Jurisdiction,Labor Override"
        Dim payrollStuff = EtlSharedPayrollClass.BuildPayrollOutputFileForPayChexForCsv(timeCardSummary, zalnevelPersonSsnKeyDict, uploadIdNumWithUdf, iniDictionary, schoolsDict, companyCode)
        ' A header is added only when the trimmed, lowercased option is exactly "true"; any other
        ' value leaves it out.
        If Support.INI_SharedFileHander.RetrieveBaseValue("[Options]", "includeheader", iniDictionary).Trim.ToLower.Trim.ToLower = "true" Then
            outputDataSb.Append(outputHeader & Environment.NewLine)
        End If
        For Each line In payrollStuff
            ' No separator is added here, so line breaks come only from the strings the builder
            ' returned.
            outputDataSb.AppendFormat("{0}", line)
        Next

        'save results to an output file
        If Support.FileHelper.SaveDataToFile(outputDataSb.ToString, extractFilePath) Then
            MessageBox.Show($"Results successfully saved to {extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Collects the [EmployeeSkip] keys whose value is "true" and flags every time card whose
    ''' person maps to one of those keys. The cards are changed in place. A person missing from
    ''' zalnevelPersonSsnKeyDict is never flagged.
    ''' </summary>
    Private Sub MarkRecordsForEmployeeSkip(ByVal timeCardSummary As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Integer, Data.SSN_Key))
        Dim lcIniDict As Dictionary(Of String, String)
        Dim lcEmployeeSkipList As List(Of String)
        If iniDictionary.ContainsKey("[EmployeeSkip]") Then
            lcIniDict = iniDictionary("[EmployeeSkip]")
            If lcIniDict IsNot Nothing AndAlso lcIniDict.Count > 0 Then
                lcEmployeeSkipList = New List(Of String)
                For Each key In lcIniDict.Keys
                    ' A leading ";" marks a key as commented out. With "12345=True", the key
                    ' "12345" is skipped; ";12345=true" and "12345=yes" are ignored.
                    If Not key.StartsWith(";") AndAlso lcIniDict(key).ToLower.Equals("true") Then
                        lcEmployeeSkipList.Add(key)
                    End If
                Next
                For Each employeeIdToSkip In lcEmployeeSkipList
                    For Each employeeTimeCard In timeCardSummary
                        If zalnevelPersonSsnKeyDict.ContainsKey(employeeTimeCard.PersonID) Then  'condition should be met
                            ' String.Equals is ordinal and case-sensitive, so the INI key must
                            ' match the stored Key exactly.
                            If zalnevelPersonSsnKeyDict(employeeTimeCard.PersonID).Key.Equals(employeeIdToSkip) Then
                                employeeTimeCard.EmployeeSkip = True
                            End If
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    'this routine ensures that each pay code in the timecards is adjusted to add unique lines within the extract to account for the ST and OT hours per pay code.
    'by extending the pay code, the unique lines with the timecard can be tracked through further processing of the timecards.
    Private Function PreProcessTimeCards(ByVal timeCardSummary As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem),
                                        ByVal paycodesDict As Dictionary(Of Integer, Data.PayCode),
                                        ByVal iniDict As Dictionary(Of String, Dictionary(Of String, String))) _
    As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
        ' Each non-skipped line becomes up to two new items: an ST-only item carrying the
        ' [PayCodeST] value and an OT-only item carrying the [PayCodeOT] value. A line with 8 ST
        ' and 2 OT hours yields two items. The original items are not modified.
        Dim results As New ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
        For Each line In timeCardSummary
            If Not line.EmployeeSkip Then
                Dim payCodeTarget As String
                Dim primaryPayCode As String
                Dim overTimePayCode As String
                payCodeTarget = paycodesDict(line.Paycode).PayCodeName.Trim
                primaryPayCode = Support.INI_SharedFileHander.RetrieveBaseValue("[" & "PayCodeST" & "]", payCodeTarget.ToLower, iniDict).Trim
                overTimePayCode = Support.INI_SharedFileHander.RetrieveBaseValue("[" & "PayCodeOT" & "]", payCodeTarget.ToLower, iniDict).Trim
                ' Only strictly positive hours create an item, so zero or negative hours are
                ' dropped here even though validation checked for nonzero.
                If line.STHours > 0D Then
                    Dim employeeTimeCard As New Data.TCSummaryHoursByPayCodeItem
                    employeeTimeCard.DepartmentID = line.DepartmentID
                    employeeTimeCard.PersonID = line.PersonID
                    employeeTimeCard.Paycode = line.Paycode
                    ' SecondaryPayCode holds the mapped output code, so different source pay codes
                    ' that map to the same value can merge below.
                    employeeTimeCard.SecondaryPayCode = primaryPayCode
                    employeeTimeCard.STHours = line.STHours
                    employeeTimeCard.OTHours = 0
                    employeeTimeCard.EmployeeSchoolID = line.EmployeeSchoolID
                    employeeTimeCard.PersonName = line.PersonName
                    employeeTimeCard.SchoolID = line.SchoolID
                    employeeTimeCard.PrimarySchoolID = line.PrimarySchoolID
                    employeeTimeCard.WorkArea = line.WorkArea
                    results.Add(employeeTimeCard)
                End If
                If line.OTHours > 0D Then
                    Dim employeeTimeCard As New Data.TCSummaryHoursByPayCodeItem
                    employeeTimeCard.DepartmentID = line.DepartmentID
                    employeeTimeCard.PersonID = line.PersonID
                    employeeTimeCard.Paycode = line.Paycode
                    employeeTimeCard.SecondaryPayCode = overTimePayCode
                    employeeTimeCard.STHours = 0
                    employeeTimeCard.OTHours = line.OTHours
                    employeeTimeCard.EmployeeSchoolID = line.EmployeeSchoolID
                    employeeTimeCard.PersonName = line.PersonName
                    employeeTimeCard.SchoolID = line.SchoolID
                    employeeTimeCard.PrimarySchoolID = line.PrimarySchoolID
                    employeeTimeCard.WorkArea = line.WorkArea
                    results.Add(employeeTimeCard)
                End If
            End If
        Next

        ' Items that share person, employee school, primary school, school and mapped code are
        ' summed. For example, source codes A and B both mapping ST to "REG" with 4 and 3 hours
        ' give one item with 7 hours. The first item's DepartmentID, WorkArea and Paycode are
        ' kept.
        Dim resultsDict As New Dictionary(Of String, Data.TCSummaryHoursByPayCodeItem)
        Dim combinedKey As String
        For Each item In results
            combinedKey = $"{item.PersonID}_{item.EmployeeSchoolID}_{item.PrimarySchoolID}_{item.SchoolID}_{item.SecondaryPayCode}"
            If resultsDict.ContainsKey(combinedKey) Then
                ' The item being changed is one of the new copies, so the summing never alters the
                ' caller's time cards.
                resultsDict(combinedKey).STHours += item.STHours
                resultsDict(combinedKey).OTHours += item.OTHours
            Else
                resultsDict.Add(combinedKey, item)
            End If
        Next

        Dim cleanedResults As New ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
        For Each item In resultsDict
            cleanedResults.Add(item.Value)
        Next
        Return cleanedResults
    End Function

End Class
End Namespace
