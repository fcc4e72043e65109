' Builds a comma-separated payroll extract for one region and date range from time-card summaries,
' and shows its outcome in message boxes. The constructor fixes the output path, settings
' dictionary and school lookup. ProcessExtract sends payroll requests to ProcessPayroll, which
' runs load, validate, merge and write in that order. Validation rewrites the shared time-card
' list by removing rows, flagging skipped employees and filling SecondaryPayCode, and the merge
' step groups on those filled codes. If validation finds any error, an error report is written to
' the extract path and no extract is produced.
Imports System.ComponentModel
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Public Class Center1305500074

#Region "Class Private Variables"
        Private ReadOnly folderName As String
        Private ReadOnly filename As String
        Private ReadOnly extractFilePath As String
        Private ReadOnly targetUsage As UsageContent
        Private ReadOnly startDate As Date
        Private ReadOnly endDate As Date
        Private ReadOnly regionId As Integer
        Private ReadOnly iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Keyed by school ID and filled once in the constructor; used only to label error entries
        ''' with a school code or name.
        ''' </summary>
        Private ReadOnly schoolsDict As Dictionary(Of Integer, School)
        ''' <summary>
        ''' Not ReadOnly because ValidateSettingsAndData replaces it on every call, so each run
        ''' reports only its own errors.
        ''' </summary>
        Private payrollErrorDict As Dictionary(Of PayrollError, List(Of String))

#End Region

        Public Sub New(ByVal folder As String, filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Try
                Me.folderName = folder.Trim()
                Me.filename = filename.Trim()
                ' Folder and file name are trimmed before being joined with a backslash; the same
                ' path receives either the extract or the error report.
                Me.extractFilePath = $"{Me.folderName}\{Me.filename}"
                Me.targetUsage = targetUsage
                Me.startDate = startDate
                Me.endDate = endDate
                Me.regionId = regionid
                Me.iniDictionary = iniDictionary

                ' Errors here are rethrown unchanged, so a failed school load means no instance is
                ' created.
                Me.schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()

            Catch ex As Exception
                Throw
            End Try
        End Sub

        Public Sub ProcessExtract()
            ' Only Payroll does work; the other three listed usages throw, and any value not
            ' listed returns without doing anything.
            Select Case targetUsage
                Case UsageContent.Payroll
                    ProcessPayroll()

                Case UsageContent.Accounts_Payable
                    Throw New NotImplementedException("Accounts_Payable")

                Case UsageContent.General_Ledger
                    Throw New NotImplementedException("General_Ledger")

                Case UsageContent.Operations
                    Throw New NotImplementedException("Operations")
            End Select
        End Sub

        Private Sub ProcessPayroll()
            ' With the constructor defaults, the 1/1/1900 dates and region 0 are passed to the
            ' load unchanged.
            Dim timeCardSummary = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(Me.regionId, Me.startDate, Me.endDate)
            If timeCardSummary Is Nothing OrElse timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
            Dim payCodesDict As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary()

            ' Validation mutates timeCardSummary, so the list handed to PreProcessTimeCards
            ' already has skip-flagged rows removed, employee skips marked and SecondaryPayCode
            ' set.
            If ValidateSettingsAndData(timeCardSummary, zalnevelPersonSsnKeyDict, payCodesDict) Then
                Dim tcProcessed As BindingList(Of TCSummaryHoursByPayCodeItem) = PreProcessTimeCards(timeCardSummary)
                Dim payrollData = MakeCustomFormatPayrollData(tcProcessed, zalnevelPersonSsnKeyDict)

                ' Only reached when validation passed; on failure the error report has already
                ' been written to the same path.
                If FileHelper.SaveDataToFile(payrollData.ToString(), extractFilePath) Then
                    MessageBox.Show($"File Written:{Environment.NewLine}{extractFilePath}", "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show($"File Failed to Write:{Environment.NewLine}{extractFilePath}", "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End If
            End If
        End Sub

#Region "Payroll Processing Functions"

        Private Function ValidateSettingsAndData(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                                 ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key),
                                                 ByVal paycodesDict As Dictionary(Of Integer, PayCode)) As Boolean

            ' Checks after the first two guards record errors and keep going, so the report lists
            ' every problem found rather than stopping at the first.
            Me.payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
            Dim payrollErrorFound As Boolean = False

            ' Rows are removed from the caller's list in place, which is why the count is checked
            ' again straight after.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, Me.iniDictionary)
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process after removing PayCodes to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

            ' Employees are only flagged, not removed, so their rows still go through the pay code
            ' and key checks and the merge, and are dropped only when the file is written.
            EtlSharedPayrollClass.MarkRecordsForEmployeeSkip(timeCardSummary, zalnevelPersonSsnKeyDict, Me.iniDictionary)

            Dim hasRecordToExport As Boolean = False
            For Each sd In timeCardSummary
                If sd.EmployeeSkip = False Then
                    hasRecordToExport = True
                    Exit For
                End If
            Next
            If Not hasRecordToExport Then
                MessageBox.Show("No time cards to process after removing Employees to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

            ' The section name is built with square brackets because the settings dictionary is
            ' looked up by that bracketed form.
            Dim regionSectionKey As String = $"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]"
            Dim employeeKeyKey As String = "employeekey"
            Dim employeeKeyIni As String = INI_SharedFileHander.RetrieveBaseValue(regionSectionKey, employeeKeyKey, Me.iniDictionary)

            Dim validKeys As New List(Of String) From {"zalnevelidnum"}
            ' The check ignores case, so "ZalnevelIDNum" matches. An empty value or any other key
            ' type aborts the run before any error report is written.
            If employeeKeyIni.Trim.Length = 0 OrElse Not validKeys.Contains(employeeKeyIni.ToLower) Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required ""employeekey=ZalnevelIDNum"" setting.{Environment.NewLine}Please add the required setting.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Return False
            End If

            ' ****************************************************************
            ' The next block of code is for Centers  which need a Paycode in
            ' the CorporateV10.txt file which maps the ClockWise Paycode to a
            ' Customer specific one.
            ' ****************************************************************
            For Each tc In timeCardSummary
                ' Assumes every time card's Paycode exists in paycodesDict; the pay code name is
                ' trimmed and lowercased to form the [PayCodeST] key.
                Dim clockwisePayCode = paycodesDict(tc.Paycode).PayCodeName.Trim()
                Dim codeSectionKey = "[PayCodeST]"
                Dim codeKeyKey = clockwisePayCode.ToLower()
                Dim secondaryPayCode = INI_SharedFileHander.RetrieveBaseValue(codeSectionKey, codeKeyKey, Me.iniDictionary).Trim()
                If secondaryPayCode.Length = 0 Then
                    ' Errors are labelled with the school's Code, so every time card with an
                    ' unmapped pay code adds its own entry.
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(tc.SchoolID).Code, "Employee Time Cards", $"Pay Code ""{clockwisePayCode}"" is not in the CorporateV10.txt [PayCodeST] section.", Me.payrollErrorDict)
                    payrollErrorFound = True
                Else
                    tc.SecondaryPayCode = secondaryPayCode
                End If
            Next

            ' ****************************************************************
            ' Check the CorporateV10.txt for a valid EmployeeId designation.
            ' Verify that the key type (based on the CorporateV10.txt ini setting
            ' ****************************************************************
            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyIni, zalnevelPersonSsnKeyDict, Me.schoolsDict, Me.payrollErrorDict, 9) Then
                payrollErrorFound = True
            End If

            ' ****************************************************************
            ' Check that all used EmployeeID values look like valid integers
            ' ****************************************************************
            For Each tc In timeCardSummary
                ' Every remaining time card is checked, skipped employees included, which means
                ' MakeCustomFormatPayrollData can later index the key dictionary by PersonID for
                ' any row.
                If Not zalnevelPersonSsnKeyDict.ContainsKey(tc.PersonID) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing Employee", "0", "Employee: " & tc.PersonName & ", is in use in Time Cards but not found in current Zalnevel Person Ssn Key Dictionary.", Me.payrollErrorDict)
                    payrollErrorFound = True
                Else
                    Dim idnum As String = zalnevelPersonSsnKeyDict(tc.PersonID).Key
                    Dim id As Integer = 0     ' if this is Integer.TryParse(idnum, id)  where idnum is "032341" it will parse to 32341  NOT Acceptable
                    ' The key must parse as an Integer, so a value such as "12A45", or one beyond
                    ' the Integer range, is recorded as invalid.
                    If Not Integer.TryParse(idnum, id) Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Invalid EmployeeID IDNumber", Me.schoolsDict(tc.SchoolID).SchoolName, ("Employee: " & tc.PersonName.Trim() & ", is in use in Time Cards but does not have a valid Employee Identification Number."), Me.payrollErrorDict)
                        payrollErrorFound = True
                    End If
                End If
            Next

            ' ****************************************************************
            ' Decision must be made to abort processing or not
            ' ****************************************************************
            If payrollErrorFound Then
                Dim msg = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}" &
                         $"All error have been written to {Me.extractFilePath} for your review"
                ' The report is written to the extract path, so a failed run leaves errors where
                ' the extract would have been.
                EtlSharedPayrollClass.OutputErrorInformation(Me.payrollErrorDict, Me.extractFilePath, msg)
                Return False
            End If
            Return True
        End Function

#End Region

#Region "Make Payroll Export"

        Private Function MakeCustomFormatPayrollData(ByVal records As BindingList(Of TCSummaryHoursByPayCodeItem),
                                                    ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key)) As Text.StringBuilder

            ' Five fields per line in the order ID, name, secondary pay code, ST hours and OT
            ' hours; only the name is wrapped in double quotes.
            Dim strOutput As String = "{0},{1},{2},{3},{4}" & Environment.NewLine
            ' The initial capacity is 1,000,000 characters so that large extracts can be built
            ' without resizing.
            Dim fileData As New Text.StringBuilder(1000000)

            ' A header row is written only when [Options] includeheader, trimmed and lowercased,
            ' equals "true".
            If INI_SharedFileHander.RetrieveBaseValue("[Options]", "includeheader", Me.iniDictionary).ToLower.Trim.Equals("true") Then
                fileData.AppendFormat(strOutput, "Id Number", "Full Name", "PayCode", "ST Hours", "OT Hours")
            End If

            For Each sumRec In records
                If sumRec.EmployeeSkip <> True Then
                    ' The employee key is trimmed, and hours are written with default number
                    ' formatting.
                    fileData.AppendFormat(strOutput, zalnevelPersonSsnKeyDict(sumRec.PersonID).Key.Trim, """" & sumRec.PersonName.Trim & """", sumRec.SecondaryPayCode, sumRec.STHours, sumRec.OTHours)
                End If
            Next

            Return fileData
        End Function

        Private Function PreProcessTimeCards(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem)) As BindingList(Of TCSummaryHoursByPayCodeItem)
            Dim records As Dictionary(Of String, TCSummaryHoursByPayCodeItem) = New Dictionary(Of String, TCSummaryHoursByPayCodeItem)()

            For Each timeCardItem In timeCardSummary
                ' Rows are grouped by school, person and mapped pay code, so different source pay
                ' codes that map to the same secondary code merge into one line. For example,
                ' person 7 at school 3 with REG rows of 4.0 and 3.5 ST hours gives key "3-7-REG"
                ' and a total of 7.5.
                Dim key As String = $"{timeCardItem.EmployeeSchoolID}-{timeCardItem.PersonID}-{timeCardItem.SecondaryPayCode}"
                If Not records.ContainsKey(key) Then
                    ' A group's name, Paycode and EmployeeSkip are copied from its first card;
                    ' later cards in the group add only their hours.
                    Dim summaryItem As New TCSummaryHoursByPayCodeItem()
                    summaryItem.PersonID = timeCardItem.PersonID
                    summaryItem.EmployeeSchoolID = timeCardItem.EmployeeSchoolID
                    summaryItem.EmployeeSkip = timeCardItem.EmployeeSkip
                    summaryItem.PersonName = timeCardItem.PersonName

                    summaryItem.Paycode = timeCardItem.Paycode
                    summaryItem.SecondaryPayCode = timeCardItem.SecondaryPayCode
                    summaryItem.STHours = timeCardItem.STHours
                    summaryItem.OTHours = timeCardItem.OTHours
                    records.Add(key, summaryItem)
                Else
                    records(key).STHours += timeCardItem.STHours
                    records(key).OTHours += timeCardItem.OTHours
                End If
            Next

            ' Groups are copied in the dictionary's enumeration order; no sort is applied.
            Dim sourceSorted As BindingList(Of TCSummaryHoursByPayCodeItem) = New BindingList(Of TCSummaryHoursByPayCodeItem)()
            For Each rec In records
                sourceSorted.Add(rec.Value)
            Next

            Return sourceSorted
        End Function

#End Region

    End Class
End Namespace
