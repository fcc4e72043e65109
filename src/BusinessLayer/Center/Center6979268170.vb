Imports System.Text
Imports System.IO
Imports System.ComponentModel
Imports CorporateV10.Data
Imports Microsoft.Office.Interop
Imports CorporateV10.Support

Namespace BusinessLayer.Center
''' <summary>
''' One instance serves either the payroll CSV or the Operations workbook, depending on targetUsage
''' and on which constructor built it.
''' </summary>
Friend NotInheritable Class Center6979268170

    Private ReadOnly regionId As Integer
    Private ReadOnly filename As String
    Private ReadOnly folderName As String
    Private ReadOnly extractFilePath As String = ""
    Private ReadOnly targetUsage As UsageContent
    Private ReadOnly startDate As Date = #1900-1-1#
    Private ReadOnly endDate As Date = #1900-1-1#
    Private ReadOnly parentForm As FrmGenericEtlOperations
    Private ReadOnly workSheetName As String
    Private _opsCompleted As Boolean
    Public ReadOnly Property OpsCompleted As Boolean
        Get
            Return _opsCompleted
        End Get
    End Property

    Private outputDataSb As StringBuilder
    Private iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' This is Nothing for Operations runs.
    ''' </summary>
    Private payrollErrorDict As Dictionary(Of PayrollError, List(Of String))

    Private schoolsDict As Dictionary(Of Integer, School)
    ''' <summary>
    ''' Maps SchoolId to the school code written as the first CSV field.
    ''' </summary>
    Private schoolCodeMapping As Dictionary(Of Integer, String)


    ''' <summary>
    ''' Payroll constructor. The path is built as folder\filename after trimming, and parentForm
    ''' stays Nothing.
    ''' </summary>
    Public Sub New(folder As String, filename As String, targetUsage As UsageContent,
                   ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                   Optional startDate As Date = #1900-1-1#, Optional endDate As Date = #1900-1-1#, Optional regionid As Integer = 0)
        Try
            Me.folderName = folder.Trim
            Me.filename = filename.Trim
            extractFilePath = String.Format("{0}\{1}", Me.folderName, Me.filename)
            Me.targetUsage = targetUsage
            Me.startDate = startDate
            Me.endDate = endDate
            Me.regionId = regionid
            Me.iniDictionary = iniDictionary

            schoolsDict = CorporateV10.Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            schoolCodeMapping = New Dictionary(Of Integer, String)

        Catch e As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Operations constructor. ProcessOperations uses parentForm without a check, so Operations
    ''' runs need this constructor.
    ''' </summary>
    Public Sub New(workBookPath As String, wkSheetName As String, tgtUsage As UsageContent,
                   ByRef iniDict As Dictionary(Of String, Dictionary(Of String, String)),
                   ByRef prntForm As FrmGenericEtlOperations,
                   Optional sDate As Date = #1900-1-1#, Optional eDate As Date = #1900-1-1#, Optional rgnid As Integer = 0)

        If String.IsNullOrEmpty(workBookPath) Then
            Throw New ArgumentException("Work Book Name is required")
        End If
        If String.IsNullOrEmpty(wkSheetName) Then
            Throw New ArgumentException("Work Sheet Name is required")
        End If

        Try
            extractFilePath = workBookPath
            workSheetName = wkSheetName
            targetUsage = tgtUsage
            startDate = sDate
            endDate = eDate
            regionId = rgnid
            iniDictionary = iniDict
            parentForm = prntForm

            schoolsDict = CorporateV10.Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            schoolCodeMapping = New Dictionary(Of Integer, String)

        Catch e As Exception
            Throw
        End Try
    End Sub

    Public Sub ProcessExtract()

        ' The buffer is allocated for both usages, but only payroll writes to it.
        outputDataSb = New StringBuilder(1000000)

        ' Only UsageContent.Operations or UsageContent.Payroll make sense.
        If targetUsage = UsageContent.Payroll Then
            ' Payroll affects all Regions and Schools
            payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
            ' The error dictionary exists only for payroll runs, and RecordPayrollError writes
            ' into it.
            ProcessPayroll()
        ElseIf targetUsage = UsageContent.Operations Then
            ' Operations affects a single Region and multiple Schools within a date range
            ProcessOperations()
        End If
    End Sub

    Private Sub ProcessPayroll()
        Dim timecardSummary = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(regionId, startDate, endDate)

        ' Remove any timecards with the SkipEtlPayroll flag set to True
        EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timecardSummary, iniDictionary)


        ' The empty check runs after skip-flagged cards are removed. If everything was skipped, no
        ' file is written.
        If timecardSummary.Count = 0 Then
            Windows.Forms.MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim lkupKey = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", iniDictionary)
        Dim validKeySelections = New List(Of String) From {"zalnevelidnum", "zalnevelssn", "udf"}
        ' Blank or unknown keys abort before any validation. Only the three listed keys, in any
        ' case, are accepted.
        If lkupKey.Trim.Length = 0 OrElse Not validKeySelections.Contains(lkupKey.ToLower) Then
            Windows.Forms.MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted",
                                          Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim payrollHasErrors As Boolean = False
        Dim useUdf As Boolean
        Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)

        ' Build collection summarizing hours by PC and Employee within region.
        ' Load PayCodeDictionary
        Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary()
        ' The indexer throws KeyNotFoundException when regionId is not a known region, including
        ' the default of 0.
        Dim region = Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()(regionId)._regionCode
        ' The Company Code is needed for the Payroll Output File for PayChex.
        Dim companyCode As String = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", region.ToLower, iniDictionary).Trim()
        ' Missing settings are recorded, and processing continues so that one error file lists
        ' every problem found.
        If companyCode.Trim.Length = 0 Then
            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing Company Code", region, "The required Company Code for region " & region & " is not in the [CompanyCode] section of the CorporateV10.txt.", payrollErrorDict)
            payrollHasErrors = True
        End If

        ' --------------------
        ' schoolcode mapping
        ' --------------------
        For Each dictElement In schoolsDict.Values
            ' The mapping lives for the whole instance, so a second run keeps the codes from the
            ' first. A school with no [SchoolCode] entry uses its own Code.
            If Not schoolCodeMapping.ContainsKey(dictElement.SchoolId) Then ' This stops us from duplicating
                Dim schoolCode As String = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", dictElement.Code, iniDictionary).Trim
                If schoolCode = "" Then
                    schoolCode = dictElement.Code
                End If
                schoolCodeMapping.Add(dictElement.SchoolId, schoolCode)
            End If
        Next


        ' As each employee is processed accumulate any employees without keys into a collection.
        ' If a key is needed for the ZalnevelIDNum or UDF options loop through collection accumlating and displaying any missing keys
        ' (both empty and duplicates).

        For Each tcSummaryHoursByPayCodeItem In timecardSummary
            ' Get SecondaryPayCode from INI for Primary Paycode and for STHours
            ' Translate mapped secondary paycode
            Dim payCodeName = paycodesDict.Item(tcSummaryHoursByPayCodeItem.Paycode).PayCodeName.Trim
            ' Get Secondary Paycodes for ST and OT from IniDictionary
            Dim secondaryPayCodeST As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, iniDictionary).Trim
            Dim secondaryPayCodeOt As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, iniDictionary).Trim

            ' ST Hours must have Secondary Paycode (no gaps in INI for mapping)
            If tcSummaryHoursByPayCodeItem.STHours <> 0 And secondaryPayCodeST.Length = 0 Then             ' has ST Hours
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(tcSummaryHoursByPayCodeItem.SchoolID).Code, tcSummaryHoursByPayCodeItem.PersonName, String.Format("Pay Code ST {0} is not in the CorporateV10.txt", payCodeName), payrollErrorDict)
                payrollHasErrors = True
            End If

            ' OT Hours must have Secondary Paycode (no gaps in INI for mapping)
            If tcSummaryHoursByPayCodeItem.OTHours <> 0 And secondaryPayCodeOt.Length = 0 Then             ' has OT Hours
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(tcSummaryHoursByPayCodeItem.SchoolID).Code, tcSummaryHoursByPayCodeItem.PersonName, String.Format("Pay Code OT {0} is not in the CorporateV10.txt", payCodeName), payrollErrorDict)
                payrollHasErrors = True
            End If

        Next


        ' The dictionary keyed by PersonID of a structure containing the PersonID, 
        ' Zalnevel ID Number, Zalnevel SSN and the user defined field (if any).
        If String.Compare(lkupKey.Trim(), "ZalnevelSSN", ignoreCase:=True) <> 0 Then

            If String.Compare(lkupKey.Trim(), "ZalnevelIDNum", ignoreCase:=True) = 0 Then
                ' Load personID to SSNKey structure Dict --- ONLY key field is populated
                personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timecardSummary)
            Else
                personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(lkupKey, timecardSummary)
            End If
            ' useUdf is True for both ZalnevelIDNum and udf, and stays False only for ZalnevelSSN.
            useUdf = True

            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(lkupKey, personSsnudfDict, schoolsDict, payrollErrorDict, 12) Then
                payrollHasErrors = True
            End If
        Else
            ' As each employee is processed accumulate any employees without SSN into a collection.
            ' Look for SSN in the Zalnevel Employees table and the Additional SSNs table.
            ' Then loop through collection accumlating and displaying any missing SSN (both empty and Duplicates). 
            ' Make a note that we should not sort the Excel Sheet by SSN because numerics in string form sort incorrectly

            personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(lkupKey, timecardSummary)

            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, schoolsDict, payrollErrorDict) Then
                payrollHasErrors = True
            End If
        End If

        ' Write out the error information if any errors are found.
        If payrollHasErrors Then
            ' When errors exist, the error report is written to extractFilePath in place of the
            ' payroll CSV, and nothing else is exported.
            Dim displayMsg = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, extractFilePath)
            EtlSharedPayrollClass.OutputErrorInformation(payrollErrorDict, extractFilePath, displayMsg)
            Exit Sub
        End If

        ' Marking must happen before PreProcessTimeCards, which drops marked entries. The copies
        ' it builds do not carry EmployeeSkip, so marking afterwards would have no effect.
        MarkRecordsForEmployeeSkip(timecardSummary, personSsnudfDict)

        timecardSummary = PreProcessTimeCards(timecardSummary, paycodesDict, iniDictionary)
        ' Every PersonID and SchoolID that is left must be in personSsnudfDict and
        ' schoolCodeMapping, or the indexers throw KeyNotFoundException.
        Dim payrollOutputLines As List(Of String) = BuildPayrollOutputFileForPayChexForCsv(timecardSummary, personSsnudfDict, useUdf, companyCode)

        ' Add an optional header row to parallel the BIDS Payroll file
        If INI_SharedFileHander.RetrieveBaseValue("[Options]", "includeheader", iniDictionary).Trim.ToLower.Trim.ToLower = "true" Then
            outputDataSb.Append(String.Concat("Client ID,Worker ID,Org,Job Number,Pay Component,Rate,Rate Number,Hours,Units,Line Date,Amount,Check Seq Number,Override State,Override Local,Override Local Jurisdiction,Labor Override", Environment.NewLine))
        End If

        ' Add the payroll output lines to the StringBuilder
        For Each outputLine As String In payrollOutputLines
            ' Each line already ends with NewLine, so no separator is added here.
            outputDataSb.AppendFormat("{0}", outputLine)
        Next

        ' The success message appears only when SaveDataToFile returns True.
        If FileHelper.SaveDataToFile(outputDataSb.ToString(), extractFilePath) Then
            Windows.Forms.MessageBox.Show(String.Format("Results successfully saved to {0}", extractFilePath), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If


    End Sub

    ''' <summary>
    ''' Each line has 16 fields, the same count as the optional header. The hours go in the eighth
    ''' field, for example 7.5 as "7.50".
    ''' </summary>
    Private Function BuildPayrollOutputFileForPayChexForCsv(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), useUdf As Boolean, companyCode As String) As List(Of String)

        ' Inputs: sorted collection of timecard summaries with SS Numbers and UDF strings filled in by LoadPersonIdSsnUdfStructureDict()
        ' Prepares a payroll output file CSV entry for each payroll timecard entry which aggregates hours by employee and pay code.

        Dim timeCardList As New List(Of String)

        ' An ST item and an OT item with the same secondary code arrive merged as one item. For
        ' example, REG with 30 ST and 5 OT hours yields an "Hourly" line of 30.00 and an
        ' "Overtime" line of 5.00.
        For Each summaryLine As TCSummaryHoursByPayCodeItem In timeCardSummary
            ' Since secondarypaycodes are currently the same in ST and OT we do them both
            ' Process Straight Time Line
            If summaryLine.STHours > 0 Then
                ' Add ST Payroll Line
                timeCardList.Add(String.Format("{0},{1},{2},,{3},,,{4},,,,,,,,{5}", schoolCodeMapping(summaryLine.SchoolID), personSsnudfDict(summaryLine.PersonID).Key, summaryLine.SecondaryPayCode, "Hourly", FormatNumber(summaryLine.STHours, 2), Environment.NewLine))
            End If

            If summaryLine.OTHours > 0 Then
                ' Add Ot Paycode line to output file
                timeCardList.Add(String.Format("{0},{1},{2},,{3},,,{4},,,,,,,,{5}", schoolCodeMapping(summaryLine.SchoolID), personSsnudfDict(summaryLine.PersonID).Key, summaryLine.SecondaryPayCode, "Overtime", FormatNumber(summaryLine.OTHours, 2), Environment.NewLine))
            End If
        Next
        ' Whole lines are sorted as text, so order follows the school code, then the employee key.
        ' Numeric keys order as text, for example "100" before "20".
        timeCardList.Sort()
        Return timeCardList
    End Function


    ''' <summary>
    ''' [EmployeeSkip] keys are employee keys whose value is "true" in any case. Keys starting with
    ''' ";" are ignored. A match needs an exact, case-sensitive Key, so people missing from the key
    ''' dictionary are never skipped.
    ''' </summary>
    Private Sub MarkRecordsForEmployeeSkip(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key))
        ' Marks specific employees for skipping by analyzing the [EmployeeSkip] ini settings.

        Dim etlPayrollSkipEmployeeDictionary As Dictionary(Of String, String) = Nothing

        If iniDictionary.ContainsKey("[EmployeeSkip]") Then
            etlPayrollSkipEmployeeDictionary = iniDictionary("[EmployeeSkip]")

            If etlPayrollSkipEmployeeDictionary IsNot Nothing Then
                If etlPayrollSkipEmployeeDictionary.Count > 0 Then
                    Dim skipList As New List(Of String)
                    For Each employeeSkipCodeKey As String In etlPayrollSkipEmployeeDictionary.Keys
                        ' Ignore commented-out lines
                        If Not employeeSkipCodeKey.StartsWith(";") AndAlso etlPayrollSkipEmployeeDictionary.Item(employeeSkipCodeKey).ToLower.Equals("true") Then
                            skipList.Add(employeeSkipCodeKey)
                        End If
                    Next
                    For Each skipEmployeeID As String In skipList
                        ' Loop through set of summary records to mark the flag to True for any entries matching the current SkipEmployeeID
                        For Each timeCardEntry In timeCardSummary
                            ' Is there a zalnevel ID associated with this PersonID?
                            If zalnevelPersonSsnKeyDict.ContainsKey(timeCardEntry.PersonID) Then
                                ' Does its number match the current Skip EmployeeID?
                                If zalnevelPersonSsnKeyDict(timeCardEntry.PersonID).Key.Equals(skipEmployeeID) Then
                                    ' Mark EmployeeSkip flag to True for the current entry
                                    timeCardEntry.EmployeeSkip = True
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Each input item is split into an ST-only item and an OT-only item under its mapped secondary
    ''' code. The items are then merged by person, schools and secondary code.
    ''' </summary>
    Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, PayCode), iniDict As Dictionary(Of String, Dictionary(Of String, String))) As BindingList(Of TCSummaryHoursByPayCodeItem)

        ' Create Hour specific (ST/OT) timecard records that share the same secondary paycode.
        Dim mappedTimeCards As New BindingList(Of TCSummaryHoursByPayCodeItem)
        ' Build new, mapped list by pay code hours, omitting employees marked with 'Employee Skip'
        For Each summaryItem As TCSummaryHoursByPayCodeItem In timeCardSummary
            ' Skipped employees are left out of the output completely.
            If Not summaryItem.EmployeeSkip Then
                ' Get Primary Paycode Name from collection and snip off extra spaces
                Dim payCodeName = paycodesDict.Item(summaryItem.Paycode).PayCodeName.Trim
                ' Get Secondary Paycodes (for both ST and OT) frm IniDictionary
                Dim secondaryPayCodeST As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, iniDict).Trim
                Dim secondaryPayCodeOt As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, iniDict).Trim
                ' Get Secondary Pay Code to translate school /zalnevel code into organization code.
                Dim secondarySchoolOrganizationCode As String = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", summaryItem.SchoolID.ToString, iniDict).Trim

                ' Create a separate ST line item when appropriate
                If summaryItem.STHours > 0 Then
                    Dim newTimeCardItemST As New TCSummaryHoursByPayCodeItem With {
                        .DepartmentID = summaryItem.DepartmentID,
                        .PersonID = summaryItem.PersonID,
                        .Paycode = summaryItem.Paycode,
                        .SecondaryPayCode = secondaryPayCodeST,
                        .STHours = summaryItem.STHours,
                        .OTHours = 0.00,
                        .EmployeeSchoolID = summaryItem.EmployeeSchoolID,
                        .PersonName = summaryItem.PersonName,
                        .SchoolID = summaryItem.SchoolID,
                        .PrimarySchoolID = summaryItem.PrimarySchoolID,
                        .WorkArea = summaryItem.WorkArea
                    }

                    ' Add ST line to timecard list
                    mappedTimeCards.Add(newTimeCardItemST)
                End If
                ' Create a separate OT line item when appropriate
                If summaryItem.OTHours > 0 Then
                    Dim newTimeCardItemOT As New TCSummaryHoursByPayCodeItem With {
                        .DepartmentID = summaryItem.DepartmentID,
                        .PersonID = summaryItem.PersonID,
                        .Paycode = summaryItem.Paycode,
                        .SecondaryPayCode = secondaryPayCodeOt,
                        .STHours = 0,
                        .OTHours = summaryItem.OTHours,
                        .EmployeeSchoolID = summaryItem.EmployeeSchoolID,
                        .PersonName = summaryItem.PersonName,
                        .SchoolID = summaryItem.SchoolID,
                        .PrimarySchoolID = summaryItem.PrimarySchoolID,
                        .WorkArea = summaryItem.WorkArea
                    }
                    mappedTimeCards.Add(newTimeCardItemOT)
                End If
            End If
        Next

        ' Aggregate hours across like primary/secondary paycodes, person and school areas
        Dim aggregatedTimeCardSummariesDict As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
        For Each summaryEntry As TCSummaryHoursByPayCodeItem In mappedTimeCards
            ' Key example: person 12, employee school 3, primary school 3, school 5, secondary
            ' code REG gives "12_3_3_5_REG". Items with different primary pay codes that map to
            ' the same secondary code share a key and are summed. DepartmentID and WorkArea are
            ' not in the key, so the first item's values are kept.
            Dim aggregateTimeCardSummaryKey As String = String.Format("{0}_{1}_{2}_{3}_{4}", summaryEntry.PersonID, summaryEntry.EmployeeSchoolID, summaryEntry.PrimarySchoolID, summaryEntry.SchoolID, summaryEntry.SecondaryPayCode)
            If aggregatedTimeCardSummariesDict.ContainsKey(aggregateTimeCardSummaryKey) Then
                aggregatedTimeCardSummariesDict(aggregateTimeCardSummaryKey).STHours += summaryEntry.STHours
                aggregatedTimeCardSummariesDict(aggregateTimeCardSummaryKey).OTHours += summaryEntry.OTHours

            Else
                ' The first item for a key is stored and later ones are added into it. These are
                ' the new objects built above, so the caller's summary hours stay unchanged.
                aggregatedTimeCardSummariesDict.Add(aggregateTimeCardSummaryKey, summaryEntry)
            End If
        Next

        ' Convert aggregated dictionary to a BindingList for return
        Dim aggregatedTimecardSummariesBindingList As New BindingList(Of TCSummaryHoursByPayCodeItem)
        ' Dictionary order does not matter here because the output lines are sorted later.
        For Each dictElement In aggregatedTimeCardSummariesDict
            aggregatedTimecardSummariesBindingList.Add(dictElement.Value)
        Next

        Return aggregatedTimecardSummariesBindingList
    End Function

    Private Sub ProcessOperations()
        Dim xlApp As Excel.Application = Nothing
        Dim xlWkbk As Excel.Workbook = Nothing
        Dim xlWkSheet As Excel.Worksheet = Nothing

        Try
            ' A missing workbook is reported and the method returns before any form controls
            ' change.
            If Not File.Exists(extractFilePath) Then
                Throw New ArgumentException(String.Format("Excel Workbook {0} does not exist.", extractFilePath))
            End If
        Catch e As Exception
            Windows.Forms.MessageBox.Show(String.Format("{0}", e.Message), "Excel Workbook Not Found", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' Progress and input controls are set before Excel is opened, so the user cannot restart
        ' or change the selection during the run.
        parentForm.PB_Ops.Visible = True
        parentForm.PB_Ops.Value = 0
        parentForm.BtnExit.Enabled = False
        parentForm.BtnStart.Enabled = False
        parentForm.Cbx_PeriodEndingDate.Enabled = False
        parentForm.Cbx_Regions.Enabled = False

        ' If the sheet fails to open, nothing else happens and OpsCompleted stays False.
        If EtlSharedOpsClass.OpenExcelWorkSheet(xlApp, xlWkbk, xlWkSheet, extractFilePath, workSheetName) Then
            parentForm.PB_Ops.Value = 5
            ' See if the workbook is read only
            If xlWkbk.ReadOnly Then
                parentForm.Cursor = Cursors.Default
                Windows.Forms.MessageBox.Show(String.Format("Unable to continue since this Excel Workbook is currently in a Read Only state.{0}This indicates the file is currently in use or has had the Read Only File Attribute set.{0}", Environment.NewLine), "Read Only Excel Workbook", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                EtlSharedClass.CleanupExcelComObjectAfterError(xlApp, xlWkbk, xlWkSheet)
                Exit Sub
            End If

            Dim opsDictionary As Dictionary(Of String, Dictionary(Of String, String))
            Try
                ' Get Operations data for inclusion on Excel Worksheet
                opsDictionary = New Dictionary(Of String, Dictionary(Of String, String))
                parentForm.LblProgress.Text = "Validating "
                Application.DoEvents()
                ' Load dictionary with generic data for each school and (opts) region
                GetOperationData(opsDictionary)

                ' Create source specific SheetLevel data for inclusion on Excel Worksheet
                EtlSharedOpsClass.LoadExcelSheet(xlWkSheet, opsDictionary, regionId, parentForm)

            Catch ex As Exception
                Windows.Forms.MessageBox.Show(ex.Message, "Error Loading Operations Data", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                EtlSharedClass.CleanupExcelComObjectAfterError(xlApp, xlWkbk, xlWkSheet)
                Exit Sub
            End Try

            ' Save the Worksheet
            EtlSharedOpsClass.SaveExcelWorkSheet(xlApp, xlWkbk, xlWkSheet, extractFilePath)

            ' This is the only place OpsCompleted becomes True, after the save call returns.
            _opsCompleted = True

        End If

    End Sub

    Private Sub GetOperationData(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
        Try
            parentForm.LblProgress.Text = "Validating"
            Application.DoEvents()
            ' The shared dictionaries are reset before the loads below fill them.
            EtlSharedOpsClass.InitializeOperationsSharedDictionaries()

            EtlSharedOpsClass.LoadSchoolsAndRegionsRows(opsDictionary, startDate, endDate)

            EtlSharedOpsClass.LoadOperationGenericData(opsDictionary, iniDictionary, regionId, startDate, endDate, EtlSharedClass.UserId, parentForm)

        Catch ex As Exception
            ' Only the original message text is passed on, after this prefix, and the caller shows
            ' it.
            Throw New Exception(String.Format("Error gathering Generic Operations Data.{0}Error message: {1}", Environment.NewLine, ex.Message))
        End Try
    End Sub


End Class
End Namespace
