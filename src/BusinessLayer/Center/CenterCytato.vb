Imports CorporateV10.Data
Imports CorporateV10.Support
Imports System.ComponentModel
Imports System.Text

Namespace BusinessLayer.Center
''' <summary>
''' Builds the payroll CSV for one region and date range. Validation problems are collected first,
''' so one error report lists every problem before anything is saved.
''' </summary>
Public Class CenterCytato

    Private ReadOnly selectedRegionId As Integer
    Private ReadOnly filename As String
    Private ReadOnly folderName As String
    Private ReadOnly extractFilePath As String = ""
    Private ReadOnly targetUsage As UsageContent
    Private ReadOnly startDate As Date = #1/1/1900#
    Private ReadOnly endDate As Date = #1/1/1900#
    Private outputDataSb As StringBuilder
    Private iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    Private payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))
    Private schoolsDict As Dictionary(Of Integer, School)

    Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)

        Try
            folderName = folder.Trim

            Me.filename = filename.Trim

            extractFilePath = $"{folderName}\{Me.filename}"

            Me.targetUsage = targetUsage

            ' used for payroll processing
            Me.startDate = startDate
            Me.endDate = endDate

            selectedRegionId = regionid

            Me.iniDictionary = iniDictionary

            ' needed for Payroll processing
            Me.schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay


        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Only the Payroll usage does any work. The builder is recreated on each call, so a repeated
    ''' run does not append to the previous output.
    ''' </summary>
    Sub ProcessExtract()

        outputDataSb = New StringBuilder(1000000)

        If targetUsage = UsageContent.Payroll Then
            payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary

            ProcessPayroll()
        End If

    End Sub


    Private Sub ProcessPayroll()

        '1. load timecard totals by EE
        Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(selectedRegionId, startDate, endDate)

        ' Skip-flagged cards are removed before the empty check, so a range holding only flagged
        ' cards counts as having no time cards.
        EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, iniDictionary)

        If timeCardSummary.Count = 0 Then
            MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim employeeKeyValue As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", iniDictionary)
        Dim validEmployeeKeysList As List(Of String) = New List(Of String) From {"zalnevelidnum", "zalnevelssn", "udf"}

        ' Accepted keys are zalnevelidnum, zalnevelssn and udf, compared in lower case. Any other
        ' value stops the run before errors are collected.
        If employeeKeyValue.Trim.Length = 0 OrElse validEmployeeKeysList.Contains(employeeKeyValue.ToLower) = False Then
            MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return
        End If


        ' used for error tracking
        Dim abortDueToPayrollKeyErrors As Boolean = False
        Dim pertainsToPersonId As Boolean = False       ' only valid when payroll key is ZalnevelPersonID.


        'load paycodes dictionary
        Dim payCodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary()


        ' Load the selected region
        ' CorporateV10.txt PayCode and Company Code validation
        ' check to see that each paycode in total hours is in the CorporateV10.txt [PayCodeST] or [PayCodeOT]
        ' check to see that each paycode in overtime hours is in the CorporateV10.txt [PayCodeST] or [PayCodeOT]
        '[CompanyCode]

        Dim regionsList As Dictionary(Of Integer, RegionBriefInfo) = Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey
        ' The indexer throws if the region id is not in the dictionary, including the default of
        ' 0.
        Dim thisRegionCode As String = regionsList(selectedRegionId)._regionCode
        Dim thisCompanyCode As String = INI_SharedFileHander.RetrieveBaseValue($"[CompanyCode]", thisRegionCode.ToLower, iniDictionary).Trim

        If thisCompanyCode.Trim.Length = 0 Then

            ' record an error for a missing company code in the CorporateV10.txt
            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing Company Code", thisRegionCode, $"The required Company Code for region {thisRegionCode} is not in the [CompanyCode] section of the CorporateV10.txt.", payrollErrorDict)
            ' The run does not stop here, so pay code and key errors are still gathered into the
            ' same report.
            abortDueToPayrollKeyErrors = True
        End If

        ' loop through time cards to check for paycodes that have hours but are not in the CorporateV10.txt
        Dim payCodeMapSt As String
        Dim payCodeMapOt As String

        For Each tcItem In timeCardSummary

            ' Every pay code on a card must exist in the pay code dictionary; the indexer throws
            ' otherwise.
            Dim thisPayCodeName As String = payCodesDict(tcItem.Paycode).PayCodeName.Trim
            payCodeMapSt = INI_SharedFileHander.RetrieveBaseValue($"[PayCodeST]", thisPayCodeName.ToLower, iniDictionary).Trim
            payCodeMapOt = INI_SharedFileHander.RetrieveBaseValue($"[PayCodeOT]", thisPayCodeName.ToLower, iniDictionary).Trim

            ' record errors if there are hours for a code that is not in the CorporateV10.txt
            If tcItem.STHours <> 0.0@ And payCodeMapSt.Length = 0 Then

                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(tcItem.SchoolID).Code, tcItem.PersonName, $"Pay Code ST {thisPayCodeName} is not in the CorporateV10.txt", payrollErrorDict)
                abortDueToPayrollKeyErrors = True
            End If

            If tcItem.OTHours <> 0.0@ And payCodeMapOt.Length = 0 Then

                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(tcItem.SchoolID).Code, tcItem.PersonName, $"Pay Code OT {thisPayCodeName} is not in the CorporateV10.txt", payrollErrorDict)
                abortDueToPayrollKeyErrors = True

            End If

        Next

        ' 2. load the Zalnevel ZalnevelID to Payroll Key mapping
        '   Also validates Payroll Keys for format and duplicate
        Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key)

        ' Any key other than ZalnevelSSN, compared without regard to case, goes to the person-id
        ' branch.
        If String.Compare(employeeKeyValue.Trim, "ZalnevelSSN", True) <> 0 Then

            If String.Compare(employeeKeyValue.Trim, "ZalnevelIDNum", True) = 0 Then
                zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
            Else

                ' Zalnevel UDF#
                zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyValue, timeCardSummary)
            End If

            ' the dictionary has the payroll key in it's ssn_key.Key
            pertainsToPersonId = True       ' dictionary contains PersonId, not SSN  .. foe reporting / messaging purposes.

            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyValue, zalnevelPersonSsnKeyDict, schoolsDict, payrollErrorDict, 6) Then abortDueToPayrollKeyErrors = True

        Else
            ' ZalnevelSSN for payroll key
            zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyValue, timeCardSummary)

            ' the dictionary has SSN in it's Ssn_Key.SSN

            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(zalnevelPersonSsnKeyDict, schoolsDict, payrollErrorDict) Then abortDueToPayrollKeyErrors = True

        End If

        ' Skip-marked employees are still validated, because skip marking happens only after this
        ' point.
        If abortDueToPayrollKeyErrors Then
            Dim message = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {extractFilePath} for your review"

            ' The error report goes to the same path the extract would have used.
            EtlSharedPayrollClass.OutputErrorInformation(payrollErrorDict, extractFilePath, message)
            Return
        End If

        ' This must run before PreProcessTimeCards, which drops items marked with EmployeeSkip.
        MarkRecordsForEmployeeSkip(timeCardSummary, zalnevelPersonSsnKeyDict)
        timeCardSummary = PreProcessTimeCards(timeCardSummary, payCodesDict, iniDictionary)
        '5. convert it to the standard csv format    --- build the output data ready, only certain fields get through.

        Dim outputFileData As List(Of String) = EtlSharedPayrollClass.BuildPayrollOutputFileForPayChexForCsv(timeCardSummary, zalnevelPersonSsnKeyDict, pertainsToPersonId, iniDictionary, schoolsDict, thisCompanyCode)

        '   this is where they would check overrides for each employee
        ' then add headers as needed.
        If INI_SharedFileHander.RetrieveBaseValue("[Options]", "includeheader", iniDictionary).Trim.ToLower.Trim.ToLower = "true" Then
            outputDataSb.Append($"Client ID,Worker ID,Org,Job Number,Pay Component,Rate,Rate Number,Hours,Units,Line Date,Amount,Check Seq Number,Override State,Override Local,Override Local Jurisdiction,Labor Override{Environment.NewLine}")

        End If


        For Each line As String In outputFileData

            ' add it to the other lines and save it to the file at end of run
            outputDataSb.AppendFormat("{0}", line)

        Next

        ' When the save does not report success, no message is shown here.
        If FileHelper.SaveDataToFile(outputDataSb.ToString, extractFilePath) = True Then

            ' success
            MessageBox.Show($"Results successfully saved to {extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End If



    End Sub

    ''' <summary>
    ''' Matches enabled [EmployeeSkip] keys against each person's payroll key in the dictionary.
    ''' Cards for persons missing from the dictionary are never marked.
    ''' </summary>
    Private Sub MarkRecordsForEmployeeSkip(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key))


        ' [EmployeeSkip] section check for each record, mark for skip
        '[EmployeeSkip]
        ';100008 = True

        If iniDictionary.ContainsKey("[EmployeeSkip]") = True Then

            Dim skipSection = iniDictionary("[EmployeeSkip]")

            If skipSection IsNot Nothing AndAlso skipSection.Count > 0 Then

                Dim skipSectionKeysList As New List(Of String)

                ' build list of keys that have value of true
                For Each key As String In skipSection.Keys
                    ' A leading ";" marks a disabled entry, as in the ";100008 = True" sample
                    ' above.
                    If key.StartsWith(";") = True Then Continue For
                    ' Only a value of "true" in any letter case enables a skip. The key itself is
                    ' kept as written.
                    If skipSection(key).ToLower.Equals("true") = True Then skipSectionKeysList.Add(key)
                Next

                ' check memory array for each value in skipSectionKeysList
                ' if it matches, set the EmployeeSkip as true
                For Each payrollKey As String In skipSectionKeysList

                    For Each item In timeCardSummary

                        If zalnevelPersonSsnKeyDict.ContainsKey(item.PersonID) Then

                            ' The comparison is exact and case-sensitive against the payroll key.
                            If zalnevelPersonSsnKeyDict.Item(item.PersonID).Key.Equals(payrollKey) Then
                                item.EmployeeSkip = True
                            End If

                        End If

                    Next

                Next

            End If

        End If


    End Sub

    ''' <summary>
    ''' Splits each card into a straight-time row and an overtime row, each tagged with its mapped
    ''' payroll code. Rows are then merged per person, school and payroll code.
    ''' </summary>
    Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, PayCode), iniDict As Dictionary(Of String, Dictionary(Of String, String))) As BindingList(Of TCSummaryHoursByPayCodeItem)


        Dim correctedSummaryAllList As New BindingList(Of TCSummaryHoursByPayCodeItem)

        For Each item In timeCardSummary
            If item.EmployeeSkip = False Then

                Dim thisPayCodeName As String = paycodesDict.Item(item.Paycode).PayCodeName.Trim
                Dim payCodeMapSt As String = INI_SharedFileHander.RetrieveBaseValue($"[PayCodeST]", thisPayCodeName.ToLower, iniDict).Trim
                Dim payCodeMapOt As String = INI_SharedFileHander.RetrieveBaseValue($"[PayCodeOT]", thisPayCodeName.ToLower, iniDict).Trim

                ' Only positive hours produce a row. A card with zero ST and 2 OT hours yields
                ' just one OT row.
                If item.STHours > 0 Then

                    Dim newTcItemSt As TCSummaryHoursByPayCodeItem = New TCSummaryHoursByPayCodeItem

                    newTcItemSt.DepartmentID = item.DepartmentID
                    newTcItemSt.PersonID = item.PersonID
                    newTcItemSt.Paycode = item.Paycode

                    ' SecondaryPayCode holds the mapped payroll code, which drives the merge
                    ' below.
                    newTcItemSt.SecondaryPayCode = payCodeMapSt

                    newTcItemSt.STHours = item.STHours
                    newTcItemSt.OTHours = 0

                    newTcItemSt.EmployeeSchoolID = item.EmployeeSchoolID
                    newTcItemSt.PersonName = item.PersonName
                    newTcItemSt.SchoolID = item.SchoolID
                    newTcItemSt.PrimarySchoolID = item.PrimarySchoolID
                    newTcItemSt.WorkArea = item.WorkArea
                    correctedSummaryAllList.Add(newTcItemSt)
                End If


                If item.OTHours > 0 Then

                    Dim newTcItemOt As TCSummaryHoursByPayCodeItem = New TCSummaryHoursByPayCodeItem
                    newTcItemOt.DepartmentID = item.DepartmentID
                    newTcItemOt.PersonID = item.PersonID
                    newTcItemOt.Paycode = item.Paycode

                    newTcItemOt.SecondaryPayCode = payCodeMapOt

                    newTcItemOt.STHours = 0
                    newTcItemOt.OTHours = item.OTHours

                    newTcItemOt.EmployeeSchoolID = item.EmployeeSchoolID
                    newTcItemOt.PersonName = item.PersonName
                    newTcItemOt.SchoolID = item.SchoolID
                    newTcItemOt.PrimarySchoolID = item.PrimarySchoolID
                    newTcItemOt.WorkArea = item.WorkArea

                    correctedSummaryAllList.Add(newTcItemOt)
                End If

            End If

        Next


        ' consolidate by secondary paycode for each employee
        ' start by filling dictionary with keys so no dupes

        '  key is personid_employeeschoolid_primaryschoolid_zalnevelschoolid_payrollpaycode
        Dim consolidationDict As Dictionary(Of String, TCSummaryHoursByPayCodeItem) = New Dictionary(Of String, TCSummaryHoursByPayCodeItem)

        Dim consolidationKey As String

        For Each item In correctedSummaryAllList
            ' Different pay codes that map to the same payroll code merge into one row. For
            ' example, 5 hours "Regular" and 3 hours "Training", both mapped to REG for person 12
            ' at the same schools, become one row of 8 ST hours.
            consolidationKey = $"{item.PersonID}_{item.EmployeeSchoolID}_{item.PrimarySchoolID}_{item.SchoolID}_{item.SecondaryPayCode}"

            If consolidationDict.ContainsKey(consolidationKey) Then
                ' Hours are added onto the first row stored under the key. That row is a copy made
                ' above, so the caller's cards are unchanged. The merged row keeps the first row's
                ' Paycode.
                With consolidationDict(consolidationKey)
                    .STHours += item.STHours
                    .OTHours += item.OTHours
                End With
            Else
                consolidationDict.Add(consolidationKey, item)
            End If

        Next

        ' save values to blist
        Dim retvalbl As New BindingList(Of TCSummaryHoursByPayCodeItem)

        For Each item In consolidationDict
            retvalbl.Add(item.Value)
        Next

        Return retvalbl

    End Function

End Class
End Namespace
