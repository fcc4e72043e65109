' Builds a payroll CSV extract from time card summaries for one region and date range, or stops
' and reports errors when checks fail. The constructor stores the file path, dates and INI
' settings and loads every school. ProcessExtract creates the output buffer and error dictionary,
' which ProcessPayroll and the shared payroll helpers then fill. ProcessPayroll loads the
' summaries, checks their pay codes and employee keys, marks skipped employees, and reshapes the
' rows through PreProcessTimeCards before writing lines to the file. ProcessExtract must run
' first, because ProcessPayroll reads the buffer and error dictionary it creates.
Imports CorporateV10.BusinessLayer.Common

Namespace BusinessLayer.Center
    Public Class Center4873582053

#Region " - Local Variables -"

        Private ReadOnly regionId As Integer
        Private ReadOnly filename As String
        Private ReadOnly folderName As String
        ''' <summary>
        ''' The empty default is always replaced in the constructor by the folder and file name
        ''' joined together.
        ''' </summary>
        Private ReadOnly extractFilePath As String = ""
        Private ReadOnly targetUsage As Support.UsageContent
        ''' <summary>
        ''' The 1/1/1900 default matches the default of the optional constructor parameters.
        ''' </summary>
        Private ReadOnly startDate As Date = #1/1/1900#
        Private ReadOnly endDate As Date = #1/1/1900#
        ''' <summary>
        ''' Replaced with a new buffer on each ProcessExtract call, so output never carries over
        ''' between runs.
        ''' </summary>
        Private outputDataSb As System.Text.StringBuilder
        Private iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Created only for Payroll usage. ProcessPayroll indexes its Issue_Other entry directly.
        ''' </summary>
        Private payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))
        ''' <summary>
        ''' Keyed by school id. The pay-code error lines index it directly, so a summary whose
        ''' SchoolID is missing throws KeyNotFoundException.
        ''' </summary>
        Private schoolsDict As Dictionary(Of Integer, Data.School)

#End Region

#Region " --- Constructor --- "

        ''' <summary>
        ''' Both folder and filename are trimmed and joined with a backslash, so folder "out " and
        ''' filename " pay.csv" give "out\pay.csv". A Nothing folder or filename throws from Trim.
        ''' The ini dictionary reference is stored and shared, not copied.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Try
                Me.folderName = folder.Trim
                Me.filename = filename.Trim
                Me.extractFilePath = String.Format("{0}\{1}", Me.folderName, Me.filename)
                Me.targetUsage = targetUsage
                Me.startDate = startDate
                Me.endDate = endDate
                Me.regionId = regionid
                Me.iniDictionary = iniDictionary
                Me.schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
            Catch ex As Exception
                ' Rethrows the same exception with its stack trace intact, so callers see
                ' constructor failures unchanged.
                Throw
            End Try

        End Sub

#End Region

#Region "--- Public Methods ---- "

        ''' <summary>
        ''' Only the Payroll usage does any work. Any other targetUsage allocates the buffer and
        ''' returns without writing a file.
        ''' </summary>
        Public Sub ProcessExtract()
            Me.outputDataSb = New System.Text.StringBuilder(1000000)
            If Me.targetUsage = Support.UsageContent.Payroll Then
                Me.payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                Me.ProcessPayroll()
            End If

        End Sub

#End Region

#Region " --- Private Methods ---- "

        Private Sub ProcessPayroll()
            Dim pr_TC_SummaryHoursByPayCodeList As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
            pr_TC_SummaryHoursByPayCodeList = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(Me.regionId, Me.startDate, Me.endDate)

            ' Skip flags are removed before the count check, so a list emptied by the INI flags
            ' also shows the "no time cards" message.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(pr_TC_SummaryHoursByPayCodeList, Me.iniDictionary)
            If pr_TC_SummaryHoursByPayCodeList.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim employeeKeyName As String
            ' The section name is built from the region code, so code 3 reads "employeekey" from
            ' "[PayrollRegion3]".
            employeeKeyName = Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", Me.iniDictionary)

            'Check to see if the key word for the unique identifier(employeekey) is in CorporateV10.txt for the current region
            Dim employeeKeyValidKeys As New List(Of String)(New String() {"zalnevelidnum", "zalnevelssn", "udf"})
            ' The name is lowercased before the lookup, so "ZalnevelSSN" and "zalnevelssn" are
            ' both accepted. A blank value or any other name ends the run here.
            If employeeKeyName.Trim.Length = 0 OrElse Not employeeKeyValidKeys.Contains(employeeKeyName.ToLower) Then
                MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' Set by every validation step below. All summaries and keys are checked first, so one
            ' run reports every error rather than only the first.
            Dim payCodeErrorsFound As Boolean
            Dim zalnevelIdNumberKeyStructure As Boolean
            Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, Data.SSN_Key)
            Dim payCodesDict = Data.Collections.Paycodes.LoadPayCodeDictionary()

            'validate the paycodes between the groupcode in the database and the obviated paycode labels in the CorporateV10 INI file
            Dim payCodeName As String
            Dim paychexPayCodeSt As String
            Dim paychexPayCodeOT As String
            For Each summary As Data.TCSummaryHoursByPayCodeItem In pr_TC_SummaryHoursByPayCodeList
                ' Indexed directly, so a summary whose Paycode is not in the database dictionary
                ' throws instead of recording an error.
                payCodeName = payCodesDict(summary.Paycode).PayCodeName.Trim
                paychexPayCodeSt = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, Me.iniDictionary).Trim
                paychexPayCodeOT = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, Me.iniDictionary).Trim
                ' A missing mapping matters only when the row actually has hours of that kind.
                ' Example: "Regular" with 8 ST hours, 0 OT hours and no [PayCodeOT] entry records
                ' no error.
                If summary.STHours <> 0D And paychexPayCodeSt.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, Me.schoolsDict(summary.SchoolID).Code, summary.PersonName, String.Format("Pay Code ST {0} is not in the CorporateV10.txt", payCodeName), Me.payrollErrorDict)
                    payCodeErrorsFound = True
                End If
                If summary.OTHours <> 0D And paychexPayCodeOT.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, Me.schoolsDict(summary.SchoolID).Code, summary.PersonName, String.Format("Pay Code OT {0} is not in the CorporateV10.txt", payCodeName), Me.payrollErrorDict)
                    payCodeErrorsFound = True
                End If
            Next

            ' The comparison ignores case. Every key other than ZalnevelSSN is looked up from
            ' person data and checked for key errors; ZalnevelSSN is checked for SSN errors
            ' instead.
            If String.Compare(employeeKeyName.Trim, "ZalnevelSSN", True) <> 0 Then
                'retrieve the primary Zalnevel employee identification number ie:zalnevelidnum, zalnevelssn, udf and current SSN for each employee
                If String.Compare(employeeKeyName.Trim, "ZalnevelIDNum", True) = 0 Then
                    ' ZalnevelIDNum keys are loaded from person data instead of the summaries.
                    zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(pr_TC_SummaryHoursByPayCodeList)
                Else
                    zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyName, pr_TC_SummaryHoursByPayCodeList)
                End If
                ' True for both ZalnevelIDNum and udf, and False for ZalnevelSSN. The flag is
                ' passed to the output builder to tell it which key structure the dictionary
                ' holds.
                zalnevelIdNumberKeyStructure = True

                'validate the primary Zalnevel employee identification number: no duplicates, no blank values
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyName, zalnevelPersonSsnKeyDict, Me.schoolsDict, Me.payrollErrorDict, 12) Then
                    payCodeErrorsFound = True
                End If

            Else
                'GRID will be used for the employee id, this is the ssn also, and is present in the timecard data
                zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyName, pr_TC_SummaryHoursByPayCodeList)

                'validate the SSN used as the employee id, no duplicates, no blank values
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(zalnevelPersonSsnKeyDict, Me.schoolsDict, Me.payrollErrorDict) Then
                    payCodeErrorsFound = True
                End If

            End If

            ' Pay-code, key and SSN errors all stop the run at this point, before any employee
            ' skip marking or output building.
            If payCodeErrorsFound Then
                Dim payrollErrorMessage As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All errors have been written to {1} for your review", Environment.NewLine, Me.extractFilePath)
                EtlSharedPayrollClass.OutputErrorInformation(Me.payrollErrorDict, Me.extractFilePath, payrollErrorMessage)
                Return
            End If

            'Check for Employees flagged to be removed with zero timecards  
            Me.MarkRecordsForEmployeeSkip(pr_TC_SummaryHoursByPayCodeList, zalnevelPersonSsnKeyDict)
            Dim preProcessingErrors As Integer
            preProcessingErrors = Me.payrollErrorDict(Support.PayrollError.Issue_Other).Count

            ' Replaces the list with split and merged rows. Summaries marked EmployeeSkip are
            ' dropped here, so marking must happen first.
            pr_TC_SummaryHoursByPayCodeList = Me.PreProcessTimeCards(pr_TC_SummaryHoursByPayCodeList, payCodesDict, Me.iniDictionary)
            Dim payrollOutputData = EtlSharedPayrollClass.BuildPayrollFullOutputFileForPayChexForCsv(pr_TC_SummaryHoursByPayCodeList, zalnevelPersonSsnKeyDict, zalnevelIdNumberKeyStructure, Me.iniDictionary, Me.schoolsDict, Me.payrollErrorDict)
            ' Any Issue_Other error raised while building lines discards the built output and
            ' writes the errors instead.
            If preProcessingErrors < Me.payrollErrorDict(Support.PayrollError.Issue_Other).Count Then
                Dim payrollErrorMessage As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All errors have been written to {1} for your review", Environment.NewLine, Me.extractFilePath)
                EtlSharedPayrollClass.OutputErrorInformation(Me.payrollErrorDict, Me.extractFilePath, payrollErrorMessage)
                Return
            End If

            'Check to see if we are to print a column header
            Dim includeHeader As String = Support.INI_SharedFileHander.RetrieveBaseValue("[Options]", "includeheader", Me.iniDictionary).Trim.ToLower
            ' The "2" row is always the first line, so a header, when enabled, becomes the second
            ' line.
            Me.outputDataSb.Append("2,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,," + Environment.NewLine)
            ' includeHeader is already trimmed and lowercased. Only the exact value "true" adds
            ' the header, and a missing key or any other value leaves it out.
            If includeHeader.Trim.ToLower = "true" Then
                Me.outputDataSb.Append("Client ID,Worker ID,Org,Job Number,Pay Component,Rate,Rate Number,Hours,Units,Line Date,Amount,Check Seq Number,Override State,Override Local,Override Local Jurisdiction,Labor Override,Check Template,Output Type,Net Pay,Check Number,FIT Amt,SS Amt,Medicare Amt,Fed Backup Withholding Amt,State Tax Jurisdiction,SIT Amount,SDI Amt,SUI Amt,State Misc Amt,State Surcharge Amt,State WC Amt,State Backup Withholding Amt,State Allocation %,Local Tax Jurisdiction,Local Tax Name,Local Amt,Local Allocation %" + Environment.NewLine)
            End If

            For Each plineItem In payrollOutputData
                ' Each item is appended as is with no separator, so line breaks must already be in
                ' the builder's items.
                Me.outputDataSb.AppendFormat("{0}", plineItem)
            Next

            ' The success message shows only when the save returns True. Nothing is shown here for
            ' a False result.
            If Support.FileHelper.SaveDataToFile(Me.outputDataSb.ToString, Me.extractFilePath) Then
                MessageBox.Show(String.Format("Results successfully saved to {0}", Me.extractFilePath), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        End Sub

        ''' <summary>
        ''' Marks, but does not remove, every summary whose person key matches an enabled
        ''' [EmployeeSkip] entry. Example: "12345=True" marks all of that person's summaries, while
        ''' "12345=false" or ";12345=true" marks nothing. The value is compared case-insensitively
        ''' and the key case-sensitively.
        ''' </summary>
        Private Sub MarkRecordsForEmployeeSkip(ByVal timeCardSummary As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Integer, Data.SSN_Key))
            If Me.iniDictionary.ContainsKey("[EmployeeSkip]") Then
                Dim employeeSkipDict As Dictionary(Of String, String) = Me.iniDictionary("[EmployeeSkip]")
                If employeeSkipDict Is Nothing OrElse employeeSkipDict.Count <= 0 Then
                    Return
                End If
                ' Enabled keys are gathered first, so the summary list is walked once for each
                ' enabled key.
                Dim removeKeyList As New List(Of String)
                For Each key As String In employeeSkipDict.Keys
                    'if remark or disabled then do not process
                    If key.StartsWith(";") Then
                        Continue For
                    ElseIf employeeSkipDict(key).ToLower.Equals("true") Then
                    Else
                        'if the value is not equal to true then don't process
                        Continue For
                    End If
                    removeKeyList.Add(key)
                Next

                For Each removekey In removeKeyList
                    For Each timeCardSummaryItem In timeCardSummary
                        'update the TimeCardSummaryItems
                        If zalnevelPersonSsnKeyDict.ContainsKey(timeCardSummaryItem.PersonID) Then
                            ' The match is case-sensitive against the person's key. People with no
                            ' entry in zalnevelPersonSsnKeyDict are never skipped.
                            If zalnevelPersonSsnKeyDict(timeCardSummaryItem.PersonID).Key.Equals(removekey) Then
                                ' Only a flag is set here. PreProcessTimeCards then leaves these
                                ' rows out of the output.
                                timeCardSummaryItem.EmployeeSkip = True
                            End If
                        End If
                    Next
                Next

            End If

        End Sub

        Private Function PreProcessTimeCards(ByVal timeCardSummary As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByVal paycodesDict As Dictionary(Of Integer, Data.PayCode), ByVal iniDict As Dictionary(Of String, Dictionary(Of String, String))) As ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
            'Part 1 
            'create a new collection of TimeCardSummaryItems, each containing only one type of hours,
            'the indended result to is to ONLY have TimeCardSummaryItems with either ST or OT hours, not both.
            Dim newTimeCards As New ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
            Dim payCodeName As String
            Dim paychexPayCodeSt As String
            Dim paychexPayCodeOT As String
            For Each timeCardSummaryItem In timeCardSummary
                'Skip summaries for employees marked Skip
                If timeCardSummaryItem.EmployeeSkip Then Continue For

                'first lookup the paycode name in the database
                payCodeName = paycodesDict(timeCardSummaryItem.Paycode).PayCodeName.Trim
                'in the INI, lookup the corresponding Paychex paycode or billing code
                paychexPayCodeSt = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, iniDict).Trim
                paychexPayCodeOT = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, iniDict).Trim

                ' Only positive hours create a row, so zero or negative ST hours produce no ST
                ' item, even though validation checked for any nonzero value.
                If timeCardSummaryItem.STHours > 0 Then
                    Dim newTimeCardSummary As New Data.TCSummaryHoursByPayCodeItem
                    newTimeCardSummary.DepartmentID = timeCardSummaryItem.DepartmentID
                    newTimeCardSummary.PersonID = timeCardSummaryItem.PersonID
                    newTimeCardSummary.Paycode = timeCardSummaryItem.Paycode
                    ' The INI-mapped code is stored here and later becomes part of the merge key,
                    ' so database pay codes with the same mapping can combine.
                    newTimeCardSummary.SecondaryPayCode = paychexPayCodeSt
                    newTimeCardSummary.STHours = timeCardSummaryItem.STHours
                    newTimeCardSummary.OTHours = 0D
                    newTimeCardSummary.EmployeeSchoolID = timeCardSummaryItem.EmployeeSchoolID
                    newTimeCardSummary.PersonName = timeCardSummaryItem.PersonName
                    newTimeCardSummary.SchoolID = timeCardSummaryItem.SchoolID
                    newTimeCardSummary.PrimarySchoolID = timeCardSummaryItem.PrimarySchoolID
                    newTimeCardSummary.WorkArea = timeCardSummaryItem.WorkArea
                    newTimeCards.Add(newTimeCardSummary)
                End If

                If timeCardSummaryItem.OTHours > 0 Then
                    Dim newTimeCardSummary As New Data.TCSummaryHoursByPayCodeItem
                    newTimeCardSummary.DepartmentID = timeCardSummaryItem.DepartmentID
                    newTimeCardSummary.PersonID = timeCardSummaryItem.PersonID
                    newTimeCardSummary.Paycode = timeCardSummaryItem.Paycode
                    newTimeCardSummary.SecondaryPayCode = paychexPayCodeOT
                    ' Each new item holds only one kind of hours, so an original row with both ST
                    ' and OT becomes two items.
                    newTimeCardSummary.STHours = 0D
                    newTimeCardSummary.OTHours = timeCardSummaryItem.OTHours
                    newTimeCardSummary.EmployeeSchoolID = timeCardSummaryItem.EmployeeSchoolID
                    newTimeCardSummary.PersonName = timeCardSummaryItem.PersonName
                    newTimeCardSummary.SchoolID = timeCardSummaryItem.SchoolID
                    newTimeCardSummary.PrimarySchoolID = timeCardSummaryItem.PrimarySchoolID
                    newTimeCardSummary.WorkArea = timeCardSummaryItem.WorkArea
                    newTimeCards.Add(newTimeCardSummary)
                End If

            Next

            'Part 2 
            'condense into as few Summaries as possible and overwrite to original collection
            Dim prCodeSummariesDict As New Dictionary(Of String, Data.TCSummaryHoursByPayCodeItem)
            Dim timeCardKey As String
            For Each newtimeCardSummary In newTimeCards
                ' Department, WorkArea and the database Paycode are not in the key, so a merged
                ' item keeps those values from the first item added. Example: person 7 at the same
                ' schools with "Regular" 6 ST hours and "Training" 2 ST hours, both mapped to ST
                ' code "R", gives one item with 8 ST hours.
                timeCardKey = String.Format("{0}_{1}_{2}_{3}_{4}", newtimeCardSummary.PersonID, newtimeCardSummary.EmployeeSchoolID, newtimeCardSummary.PrimarySchoolID, newtimeCardSummary.SchoolID, newtimeCardSummary.SecondaryPayCode)
                If prCodeSummariesDict.ContainsKey(timeCardKey) Then
                    'combine
                    With prCodeSummariesDict(timeCardKey)
                        ' Adds to the first item stored under the key. That item is a fresh copy
                        ' from Part 1, so the caller's original summaries are never changed. If ST
                        ' and OT map to the same code, one item ends up with both hours.
                        .STHours += newtimeCardSummary.STHours
                        .OTHours += newtimeCardSummary.OTHours
                    End With
                Else
                    'add to list
                    prCodeSummariesDict.Add(timeCardKey, newtimeCardSummary)
                End If
            Next
            Dim preProcessedTimeCards As New ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
            For Each prCodeSummaryEntry In prCodeSummariesDict
                preProcessedTimeCards.Add(prCodeSummaryEntry.Value)
            Next
            ' One item is returned per distinct key. A list where every employee is skipped comes
            ' back empty.
            Return preProcessedTimeCards

        End Function


#End Region

    End Class
End Namespace
