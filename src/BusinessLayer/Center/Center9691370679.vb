' Builds either an ADP-style payroll CSV or a tab-separated general ledger extract for one region
' and date range, and writes it to one file. The constructor fixes the output path, dates, region
' and settings, and loads the school and region lookups. ProcessExtract then branches on
' TargetUsage. The payroll branch loads time cards, checks settings, resolves person keys through
' GetPersons, and then writes either the errors or the extract. The ledger branch appends grouped
' journal totals and then deposit detail to the shared Document builder, saves it once, and moves
' the ledger posting limit to the day after EndDate.
Namespace BusinessLayer.Center

    Friend NotInheritable Class Center9691370679

        Private ReadOnly FolderName As String
        Private ReadOnly Filename As String
        ''' <summary>
        ''' Set once in the constructor as folder\filename. Payroll data, payroll errors and ledger
        ''' output all go to this same path.
        ''' </summary>
        Private ReadOnly OutputPath As String = ""
        Private ReadOnly TargetUsage As Support.UsageContent
        Private ReadOnly Settings As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' These defaults match the constructor's optional parameters, and the constructor always
        ''' overwrites both dates.
        ''' </summary>
        Private ReadOnly StartDate As Date = #1/1/1900#
        Private ReadOnly EndDate As Date = #1/1/1900#
        Private ReadOnly RegionId As Integer
        Private ReadOnly Regions As Dictionary(Of Integer, Data.RegionBriefInfo)
        Private ReadOnly Schools As Dictionary(Of Integer, Data.School)
        ''' <summary>
        ''' Recreated on each ProcessExtract call, so repeated runs do not accumulate text. Only the
        ''' ledger branch writes to it; payroll builds its own StringBuilder.
        ''' </summary>
        Private Document As System.Text.StringBuilder
        ''' <summary>
        ''' Created only on the payroll branch. GetPersons passes it to the validators, which add
        ''' their findings to it.
        ''' </summary>
        Private Errors As Dictionary(Of Support.PayrollError, List(Of String))

        ''' <summary>
        ''' Settings is the INI content as section name to key/value pairs, and only the reference
        ''' is kept. Schools and Regions are loaded once here and later resolve the payroll region
        ''' code and feed the person validators.
        ''' </summary>
        Public Sub New(ByVal folderName As String, ByVal filename As String, ByVal targetUsage As Support.UsageContent, ByRef settings As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Me.FolderName = folderName.Trim
            Me.Filename = filename.Trim
            ' For example, folder "C:\Out " and file "gl.txt" give "C:\Out\gl.txt" after trimming.
            outputPath = String.Format("{0}\{1}", Me.FolderName, Me.Filename)


            Me.FolderName = folderName.Trim
            Me.Filename = filename.Trim
            Me.TargetUsage = targetUsage
            Me.StartDate = startDate
            Me.EndDate = endDate
            Me.RegionId = regionid
            Me.Settings = settings

            Me.Schools = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Me.Regions = Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey
        End Sub

        Public Sub ProcessExtract()
            Try
                ' Starts with room for a million characters to limit regrowth on large ledger
                ' extracts.
                Me.Document = New System.Text.StringBuilder(1000000)
                If Me.TargetUsage = Support.UsageContent.Payroll Then
                    ' Must exist before ProcessPayroll, because GetPersons hands it to the
                    ' validators.
                    Me.Errors = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ProcessPayroll()

                ElseIf Me.TargetUsage = Support.UsageContent.General_Ledger Then
                    ProcessGeneralLedger()

                    ' A blank line separates the journal totals section from the deposit section
                    ' in the same file.
                    Me.Document.Append(Environment.NewLine)
                    ProcessDepositReports()

                    ' The success message appears only when SaveDataToFile returns True.
                    If Support.FileHelper.SaveDataToFile(Document.ToString, OutputPath) Then
                        MessageBox.Show(String.Format("Results successfully saved to {0}", OutputPath), "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' Runs whether or not the save returned True. It passes the day after EndDate,
                    ' so an EndDate at month end yields the first day of the next month.
                    EtlSharedClass.UpdateLedgerPostingLimit(Me.RegionId, DateAdd(DateInterval.Day, 1, Me.EndDate), Settings)
                End If

            Catch ex As Exception
                ' Rethrows with the original stack trace and does no cleanup.
                Throw
            End Try
        End Sub

        Private Sub ProcessPayroll()
            Dim timeCardSummary = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(Me.RegionId, Me.StartDate, Me.EndDate)
            '' assume errors never occur
            Dim errorsOccurred As Boolean
            ' Skipped cards are removed before the count check, so a range holding only skipped
            ' cards reports that there are no time cards.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, Me.Settings)

            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' Returns without writing any file when ValidateAdpExtraHours returns False.
                If Not EtlSharedPayrollClass.ValidateAdpExtraHours(Me.Settings) Then Exit Sub
                'Get the employeekey set in the ini
                Dim employeeKey As String = Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", Settings)
                ' The key comes from a section named after PayrollRegionCode, such as
                ' [PayrollRegion3]. A missing or empty key stops the run before any person lookup.
                If String.IsNullOrEmpty(employeeKey) Then
                    MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}" & _
                                               "Please add the required key.", Environment.NewLine),
                                        "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    Exit Sub
                End If
                '' using the values from the ini as the PersonID Key
                '' retrieve the person data for all employees processed in this run
                Dim persons As Dictionary(Of Integer, Data.SSN_Key) = GetPersons(employeeKey, timeCardSummary, errorsOccurred, Me.Errors)

                ' Errors are written to OutputPath in place of the extract, so the file holds
                ' either the error report or the payroll data, never both.
                If errorsOccurred Then
                    EtlSharedPayrollClass.OutputErrorInformation(Me.Errors, OutputPath, String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, OutputPath))
                Else
                    ' Pay codes are loaded only when validation passed.
                    Dim paycodes As Dictionary(Of Integer, Data.PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary
                    BuildPayrollOutputFile(timeCardSummary, paycodes, persons, employeeKey)
                End If
            End If

        End Sub

        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As System.ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByRef paycodes As Dictionary(Of Integer, Data.PayCode), ByRef persons As Dictionary(Of Integer, Data.SSN_Key), ByVal employeeKey As String)
            ' An empty list would otherwise fail at Item(0) when the region code is resolved
            ' below.
            If timeCardSummary.Count = 0 Then Exit Sub
            Dim sb As New System.Text.StringBuilder(150000)
            Dim headerString As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"

            ' hours3 sets how many Other Hours code/amount column pairs the header gets. A blank
            ' or missing value means none.
            Dim OtherHoursCount As String = Support.INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", Me.Settings).Trim
            If Not String.IsNullOrEmpty(OtherHoursCount) AndAlso Not IsNumeric(OtherHoursCount) Then Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            Dim numberOfOtherHoursGroupings As Integer
            If String.IsNullOrEmpty(OtherHoursCount) Then
                numberOfOtherHoursGroupings = 0
            Else
                numberOfOtherHoursGroupings = Integer.Parse(OtherHoursCount)
            End If

            ' hours4 works the same way for the Hours 4 column pairs.
            Dim hours4Count As String = Support.INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", Me.Settings).Trim
            If Not String.IsNullOrEmpty(hours4Count) AndAlso Not IsNumeric(hours4Count) Then Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            Dim numberOfHours4Groupings As Integer
            If String.IsNullOrEmpty(hours4Count) Then
                numberOfHours4Groupings = 0
            Else
                numberOfHours4Groupings = Integer.Parse(hours4Count)
            End If

            Dim counter As Integer
            ' With hours3 = 2 and hours4 = 1, the header ends "Temp Dept,Other Hours Code,Other
            ' Hours Amount,Other Hours Code,Other Hours Amount,Hours 4 Code,Hours 4 Amount".
            For counter = 1 To numberOfOtherHoursGroupings
                headerString &= ",Other Hours Code,Other Hours Amount"
            Next

            For counter = 1 To numberOfHours4Groupings
                headerString &= ",Hours 4 Code,Hours 4 Amount"
            Next

            ' The region code for every line is taken from the first time card's primary school. A
            ' school or region missing from the lookups raises KeyNotFoundException.
            Dim regionCode As String = Regions(Schools(timeCardSummary.Item(0).PrimarySchoolID).RegionId).RegionCode
            sb.AppendFormat("{0}{1}", headerString, Environment.NewLine)

            Dim outputLines As New List(Of String)
            Dim sortedResults As New Dictionary(Of String, String)

            ' Fills outputLines with sort keys and sortedResults with each key's text. No
            ' separator is added afterwards, so each text is written exactly as produced here.
            EtlSharedPayrollClass.BuildAdpGeneralOutput(timeCardSummary, Me.Settings, regionCode, persons, paycodes, outputLines, sortedResults, employeeKey, Schools, String.Empty)


            ' The default string comparer orders the keys, and this order, not time card order,
            ' decides the row order in the file.
            outputLines.Sort()

            For Each key As String In outputLines
                ' Keys without text are skipped. A key listed twice writes its text twice.
                If sortedResults.ContainsKey(key) Then sb.Append(sortedResults.Item(key))
            Next


            If Support.FileHelper.SaveDataToFile(sb.ToString, OutputPath) Then
                MessageBox.Show(String.Format("Results successfully saved to {0}", OutputPath), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Sub

        ''' <summary>
        ''' This expects results ordered so that rows with the same GL account number are adjacent.
        ''' Each run of equal region, school and account numbers is summed into one output row.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                ' Grouping depends on the order of these results. Equal region.school.account
                ' values must be adjacent, or they produce separate rows.
                Dim results As List(Of Data.GLJournalSummaryInfo) = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(Me.RegionId, Me.StartDate, Me.EndDate)
                Dim lastGlNumber As String = ""
                Dim glNumber As String
                Dim crossReference As Dictionary(Of String, String)
                ' Lookups use the lower-cased region.school.account string, so only lower-case
                ' keys in [GLAcctCrossRef] can match. A matched value replaces the whole GL Number
                ' column. An absent or empty section leaves numbers unchanged.
                If Me.Settings.ContainsKey("[GLAcctCrossRef]") AndAlso Me.Settings.Item("[GLAcctCrossRef]").Count > 0 Then
                    crossReference = Me.Settings.Item("[GLAcctCrossRef]")
                Else
                    crossReference = New Dictionary(Of String, String)
                End If

                ' Running totals for the group currently being accumulated.
                Dim debits As Decimal = 0
                Dim credits As Decimal = 0
                Dim regionCode As String = String.Empty
                Dim schoolCode As String = String.Empty
                ' Stays empty until a record has been read, so the first record does not flush an
                ' empty group.
                Dim lastGLAcctNumber As String = String.Empty
                ' Becomes True once any record is read. It gates the final flush, so an empty
                ' result gives only the header row.
                Dim correctSignReverseFlag As Boolean = False

                ' Character 9 is a tab, so columns are tab-separated.
                Me.Document.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, Convert.ToChar(9))

                For Each record As Data.GLJournalSummaryInfo In results
                    ' A group's region and school are those of all its records, because a change
                    ' of either closes the group.
                    glNumber = String.Format("{0}.{1}.{2}", record.RegionCode, record.SchoolCode, record.GlAccountNumber)

                    ' Region.school.account numbers are compared case-insensitively. A change
                    ' flushes the previous group before the current record is added.
                    If Not String.IsNullOrEmpty(lastGLAcctNumber) AndAlso
                       String.Compare(glNumber, lastGlNumber, True) <> 0 Then
                        ' The cross-reference applies only when the finished group is written.
                        ' Comparison keeps using the raw number.
                        If crossReference.ContainsKey(lastGlNumber.ToLower) Then
                            lastGlNumber = crossReference.Item(lastGlNumber.ToLower)
                        End If
                        ' Negative totals move to the other side. Debits 100 and credits -30
                        ' become debits 130 and credits 0. If both are negative, only credits
                        ' move: debits -10 and credits -5 become -5 and 0.
                        If credits < 0 Then
                            debits += Math.Abs(credits)
                            credits = 0
                        ElseIf debits < 0 Then
                            credits += Math.Abs(debits)
                            debits = 0
                        End If
                        ' Groups whose totals are both zero produce no row.
                        If credits <> 0 OrElse debits <> 0 Then
                            ' The format pads to sixteen integer digits and two decimals, so 130
                            ' becomes 0000000000000130.00.
                            Me.Document.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", regionCode, schoolCode, lastGlNumber, debits.ToString("#0000000000000000.00"), credits.ToString("#0000000000000000.00"), Environment.NewLine, Convert.ToChar(9))
                        End If
                        ' Resets before the current record's amount is added below.
                        debits = 0
                        credits = 0
                    End If

                    ' Updated after the flush, so the current record opens the new group.
                    lastGlNumber = glNumber
                    lastGLAcctNumber = record.GlAccountNumber
                    regionCode = record.RegionCode
                    schoolCode = record.SchoolCode

                    ' Debit-type accounts add to debits, and every other type adds to credits.
                    ' Amounts keep their sign from the data.
                    If record.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debits += record.Amount
                    Else
                        credits += record.Amount
                    End If

                    correctSignReverseFlag = True
                Next

                ' Flushes the last group, which the loop never closes, using the same mapping,
                ' sign and zero rules.
                If correctSignReverseFlag Then
                    If crossReference.ContainsKey(lastGlNumber.ToLower) Then
                        lastGlNumber = crossReference.Item(lastGlNumber.ToLower)
                    End If

                    If credits < 0 Then
                        debits += Math.Abs(credits)
                        credits = 0
                    ElseIf debits < 0 Then
                        credits += Math.Abs(debits)
                        debits = 0
                    End If

                    If credits <> 0 OrElse debits <> 0 Then
                        Me.Document.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", regionCode, schoolCode, lastGlNumber, debits.ToString("#0000000000000000.00"), credits.ToString("#0000000000000000.00"), Environment.NewLine, Convert.ToChar(9))

                    End If
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        Private Sub ProcessDepositReports()
            Try

                ' Deposit records are written one row each, with no grouping or sign handling.
                Dim results As List(Of Data.GLDepositReportSummaryInfo) = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(Me.RegionId, Me.StartDate, Me.EndDate)

                Dim glNumber As String
                Dim crossReference As Dictionary(Of String, String)
                If Me.Settings.ContainsKey("[GLAcctCrossRef]") AndAlso Me.Settings.Item("[GLAcctCrossRef]").Count > 0 Then
                    crossReference = Me.Settings.Item("[GLAcctCrossRef]")
                Else
                    crossReference = New Dictionary(Of String, String)
                End If

                Me.Document.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, Convert.ToChar(9))

                For Each record As Data.GLDepositReportSummaryInfo In results
                    glNumber = String.Format("{0}.{1}.{2}", record.RegionCode, record.SchoolCode, record.GlAccountNumber)
                    ' Uses the same lower-cased cross-reference lookup as the journal section.
                    If crossReference.ContainsKey(glNumber.ToLower) Then
                        glNumber = crossReference.Item(glNumber.ToLower)
                    End If

                    ' Amount uses default formatting, and IsTEBatch prints as a Boolean text
                    ' value.
                    Me.Document.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", record.RegionCode, record.SchoolCode, glNumber, record.PostDate.ToString("dd MMM yyyy"), record.SchoolDepositNumber, record.Amount, record.IsTEBatch, Environment.NewLine, Convert.ToChar(9))
                Next

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Retrieve the appropriate person records using a provided unique employee key from the INI
        ''' The employeekey may be ZalnevelSSN, ZalnevelIDNum or a school specific key
        ''' </summary>
        ''' <param name="employeeKey"></param>
        ''' <param name="timeCardSummary"></param>
        ''' <param name="errorsOccurred"></param>
        ''' <returns>A dictionary with SSN_Key entries</returns>
        ''' <remarks>errorsOccurred is set to 'true' when the validation of the keys or SSNs reports errors</remarks>
        Private Function GetPersons(ByVal employeeKey As String, ByVal timeCardSummary As System.ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByRef errorsOccurred As Boolean, ByRef Errors As Dictionary(Of Support.PayrollError, List(Of String))) As Dictionary(Of Integer, Data.SSN_Key)
            ' Reset first, so a caller's earlier True does not carry over.
            errorsOccurred = False
            Dim persons As Dictionary(Of Integer, Data.SSN_Key)
            ' The key is trimmed and compared case-insensitively. "ZalnevelSSN" leads to SSN
            ' validation. "ZalnevelIDNum" keys by person ID. Any other value is passed on as the
            ' key name.
            If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                    ' The person ID itself serves as the key, so no separate key field is read.
                    persons = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                Else
                    ' Any other key name is passed to the loader to pick the key field.
                    persons = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                End If
                ' Returns True when key problems are found. Findings go into Errors.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, persons, Schools, Errors, 1000) Then
                    errorsOccurred = True
                End If
            Else
                ' The SSN path loads with the key name exactly as given, untrimmed, and is then
                ' checked for SSN problems instead of key problems.
                persons = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(persons, Schools, Errors) Then
                    errorsOccurred = True
                End If
            End If
            ' The dictionary is returned even when errors were found. The caller checks
            ' errorsOccurred before using it.
            Return persons
        End Function

    End Class

End Namespace
