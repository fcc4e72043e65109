' Builds extract files for one region and date range. For payroll it produces an ADP-style CSV
' from time card summaries. For the general ledger it produces a ledger extract and a deposit
' report. The constructor captures the output location, the usage, the INI settings and the date
' range, and loads school and region lookups. ProcessExtract is the only entry point. Payroll runs
' filter, validate and write, or write an error file instead. The ledger path writes the GL files,
' moves the posting limit, then writes the deposit report. _glFileKey collects a 1 and a 2 from
' those two steps to pick the final message.
Imports System.ComponentModel
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Friend NotInheritable Class Center1484100022


        ''' <summary>
        ''' Output file name; it names the payroll or tab-delimited GL extract directly, and the GL
        ''' and DR files reuse it with a prefix.
        ''' </summary>
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' The "" initializer is always replaced by the constructor, which joins folder and file
        ''' name.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent
        Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
        Private ReadOnly _regionId As Integer
        Private ReadOnly _optionalValue As String
        ''' <summary>
        ''' The 1900 defaults match the constructor's optional parameters; the constructor always
        ''' overwrites both dates.
        ''' </summary>
        Private ReadOnly _startDate As Date = New Date(1900, 1, 1)
        Private _endDate As Date = New Date(1900, 1, 1)


        ''' <summary>
        ''' Settings keyed first by bracketed section name such as "[ADPFormat]" or
        ''' "[GLAcctCrossRef]", then by key. The field holds the caller's dictionary instance, not a
        ''' copy.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Replaced with a fresh dictionary at the start of every payroll run, so errors from an
        ''' earlier run on this instance are not carried over.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        Private _schoolsDict As Dictionary(Of Integer, School)


        ''' <summary>
        ''' Sum of flags for the ledger run: ProcessGeneralLedger adds 1 and ProcessDepositReports
        ''' adds 2. A value of 3 means both files were written.
        ''' </summary>
        Private _glFileKey As Integer

        ''' <summary>
        ''' Throws through the catch unchanged if folder or filename is Nothing, or if either lookup
        ''' load fails.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#,
                       Optional ByVal endDate As Date = #1/1/1900#, Optional ByVal regionid As Integer = 0, Optional optionalValue As String = "")
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                ' Joined with a literal backslash: folder "C:\Out" and file "pr.csv" give
                ' "C:\Out\pr.csv".
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                ' Both lookups are loaded once per instance. Payroll validation and
                ' BuildPayrollOutputFile resolve a time card's school and region through them.
                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
                _regionDict = Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey
                _optionalValue = optionalValue
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Any usage other than Payroll or General_Ledger does nothing.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    Try
                        ' Reset so that the completion message reflects only this run's files.
                        _glFileKey = 0
                        ProcessGeneralLedger()
                        ' Runs only after ProcessGeneralLedger returns without throwing. The
                        ' posting limit becomes the day after the end date, so an end date on the
                        ' 31st of a month sets the 1st of the next month.
                        EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                        ProcessDepositReports()
                        Dim message As String = "No files have been created"
                        If _glFileKey = 1 Then
                            message = "General Ledger files has been created."
                        ElseIf _glFileKey = 2 Then
                            message = "Deposit Report  file has been created."
                        ElseIf _glFileKey = 3 Then
                            message = "General Ledger and Deposit Report files have been created."
                        End If
                        MessageBox.Show(message, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Catch aex As ArgumentException
                        MessageBox.Show(aex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    Catch ex As Exception
                        Throw
                    End Try

                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Each check below ends the run with Exit Sub before any output is written. Only a key or
        ''' SSN error writes a file, and that file is the error report.
        ''' </summary>
        Private Sub ProcessPayroll()

            Try
                Dim summary As BindingList(Of TCSummaryHoursByPayCodeItem) = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)

                ' Filters the summary list in place, so the count check below sees only cards that
                ' are not flagged to skip.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(summary, _iniDictionary)

                If summary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range",
                                    "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' A False result aborts quietly here; this method shows no message for it.
                Dim hLessAdpExtra As Boolean = EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary)
                If Not hLessAdpExtra Then
                    Exit Sub
                End If

                ' The section name is built from the payroll region code, e.g. a code of 3 reads
                ' "employeekey" from "[PayrollRegion3]".
                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                Dim personSsnUdfDict As Dictionary(Of Integer, SSN_Key)

                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary
                ' Stays False unless one of the validators below reports an error.
                Dim keyErrorFound As Boolean
                ' "ZalnevelSSN" (any case) takes the SSN from the person and runs the SSN checks.
                ' "ZalnevelIDNum" maps person IDs. Any other value is passed as employeeKey to
                ' LoadPersonIdSsnUdfStructureDict.
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    'Check for errors
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(summary)
                    Else
                        personSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, summary)
                    End If
                    ' Errors are added to _payrollErrorDict and a True result marks the run as
                    ' failed. The same employeeKey that selected the loader is passed for
                    ' validation.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey,
                                                                                                    personSsnUdfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        keyErrorFound = True
                    End If
                Else
                    'IDNum = ssn
                    'Use ssn from person to build the dictionary
                    personSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, summary)
                    ' In SSN mode the SSN-specific validator is used instead of the key validator.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfDict, _schoolsDict, _payrollErrorDict) Then
                        keyErrorFound = True
                    End If
                End If


                ' The error report is written to the path meant for the payroll output, so no
                ' partial payroll file is produced.
                If keyErrorFound Then
                    Dim msg As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, _extractFilePath)
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, msg)
                    Exit Sub
                End If

                BuildPayrollOutputFile(summary, paycodesDict, personSsnUdfDict, employeeKey)

            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' None of the ByRef arguments is reassigned here; only the dictionaries passed to
        ''' BuildAdpGeneralOutput are filled.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), employeeKey As String)
            If timeCardSummary.Count = 0 Then
                Exit Sub
            End If

            Dim sb As New Text.StringBuilder(150000)

            ' Six fixed columns; pairs of extra-hours columns are added below from the [ADPFormat]
            ' settings.
            Dim headerLine As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"
            Dim ihrs3 As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
            If IsNumeric(ihrs3) = False Then
                ' This ArgumentException propagates out of ProcessExtract, because only the ledger
                ' branch catches it.
                Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            End If
            Dim numExtraHrs3 As Integer
            If ihrs3.Length = 0 Then
                numExtraHrs3 = 0
            Else
                numExtraHrs3 = Integer.Parse(ihrs3)
            End If
            Dim ihrs4 As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
            If IsNumeric(ihrs4) = False Then
                Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            End If
            Dim numExtraHrs4 As Integer
            If ihrs4.Length = 0 Then
                numExtraHrs4 = 0
            Else
                numExtraHrs4 = Integer.Parse(ihrs4)
            End If
            ' Example: hours3 = 2 and hours4 = 1 add two "Hours 3" pairs and one "Hours 4" pair,
            ' giving 6 + 4 + 2 = 12 header columns.
            For i As Integer = 1 To numExtraHrs3
                headerLine &= ",Hours 3 Code,Hours 3 Amount"
            Next
            For i As Integer = 1 To numExtraHrs4
                headerLine &= ",Hours 4 Code,Hours 4 Amount"
            Next

            ' The region code comes from the first card's primary school only. A missing school or
            ' region key throws KeyNotFoundException from the dictionary indexer.
            Dim payrollRegionCode As String = _regionDict(_schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode
            sb.AppendFormat("{0}{1}", headerLine, Environment.NewLine)

            ' Using extract information, copy extract information into this file as a one-line string for each time card
            Dim outputHeaderList As New List(Of String)
            ' BuildAdpGeneralOutput fills the key list and the key-to-line dictionary; the order
            ' of the keys decides the order of the lines.
            Dim outputDetailDict As New Dictionary(Of String, String)


            ' Month and day of the end date, each padded to two digits, e.g. March 5 gives "0305".
            Dim dateString As String = String.Format("{0:00}{1:00}", _endDate.Month, _endDate.Day)

            EtlSharedPayrollClass.BuildAdpGeneralOutput(timeCardSummary, _iniDictionary, payrollRegionCode, personSsnudfDict, paycodesDict, outputHeaderList, outputDetailDict, employeeKey, _schoolsDict, dateString)

            ' Lines are written in sorted key order. A key with no entry in the detail dictionary
            ' is skipped.
            outputHeaderList.Sort()

            For Each headerKey As String In outputHeaderList
                If outputDetailDict.ContainsKey(headerKey) Then
                    sb.Append(outputDetailDict(headerKey))
                End If
            Next

            ' The success message appears only when the save reports success; a failed save shows
            ' nothing here.
            If FileHelper.SaveDataToFile(sb.ToString, _extractFilePath) Then
                MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath),
                                "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        End Sub

        ''' <summary>
        ''' Grouping by change of key: adjacent journal items with the same account-school key are
        ''' summed into one output line. Items with the same key that are not adjacent therefore
        ''' produce separate lines.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try


                Dim journalItems As List(Of GLJournalSummaryInfo) = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim sBuilder As New System.Text.StringBuilder(150000)
                Dim sBuilder2 As New System.Text.StringBuilder(150000)

                Dim GlCashCrossRefDict As Dictionary(Of String, String)

                ' An absent or empty [GLAcctCrossRef] section falls back to an empty map, so every
                ' lookup below misses and codes pass through unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    GlCashCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    GlCashCrossRefDict = New Dictionary(Of String, String)
                End If

                Dim debitTotal As Decimal = 0
                Dim creditTotal As Decimal = 0
                Dim schoolCode As String = String.Empty
                Dim accountNumber As String = String.Empty
                Dim glAccountNumber As String = String.Empty
                Dim glDescription As String = String.Empty

                Dim hasData As Boolean = False
                Dim scGlcodeNum As String = ""

                For Each jsi As GLJournalSummaryInfo In journalItems
                    ' Group key: account number and school code joined with a hyphen, e.g.
                    ' "4000-12".
                    glAccountNumber = String.Format("{0}-{1}", jsi.GlAccountNumber, jsi.SchoolCode)

                    ' The first item never triggers a flush because accountNumber is still empty.
                    ' A key change compared without case flushes the previous group.
                    If Not String.IsNullOrEmpty(accountNumber) AndAlso String.Compare(glAccountNumber, accountNumber, True) <> 0 Then

                        ' The school code is first remapped through [SchoolCode] using its
                        ' lower-case form. A blank result keeps the original code.
                        Dim tmpSchoolCode As String = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolCode.ToLower, _iniDictionary)
                        If tmpSchoolCode.Trim.Length > 0 Then
                            schoolCode = tmpSchoolCode
                        End If

                        ' The cross-reference key uses the already remapped school code, e.g.
                        ' "4000-" followed by the [SchoolCode] value.
                        If GlCashCrossRefDict.ContainsKey(scGlcodeNum & "-" & schoolCode) Then
                            schoolCode = GlCashCrossRefDict.Item(scGlcodeNum & "-" & schoolCode)
                        End If

                        ' A negative side moves to the other side as a positive amount: debit 100
                        ' and credit -30 become debit 130 and credit 0.
                        If creditTotal < 0 Then
                            debitTotal += Math.Abs(creditTotal)
                            creditTotal = 0
                        ElseIf debitTotal < 0 Then
                            creditTotal += Math.Abs(debitTotal)
                            debitTotal = 0
                        End If

                        ' Groups that net to zero on both sides produce no line.
                        If (creditTotal <> 0 OrElse debitTotal <> 0) Then
                            ' The same seven fields go to two files: tab-separated with the raw
                            ' description here, and comma-separated with a CSV-escaped description
                            ' on the next line.
                            sBuilder2.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", scGlcodeNum, schoolCode, _optionalValue, FormatDateTime(_endDate, DateFormat.ShortDate), debitTotal.ToString("#0.00"), creditTotal.ToString("#0.00"), glDescription, vbTab, Environment.NewLine)
                            sBuilder.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", scGlcodeNum, schoolCode, _optionalValue, FormatDateTime(_endDate, DateFormat.ShortDate), debitTotal.ToString("#0.00"), creditTotal.ToString("#0.00"), FileHelper.CsvField(glDescription), ",", Environment.NewLine)
                        End If

                        ' Totals are cleared so the next group starts from zero. The group's other
                        ' fields are overwritten just below.
                        debitTotal = 0
                        creditTotal = 0
                    End If

                    ' Every item, flushed or not, becomes the current group's values; only the
                    ' last item's description is kept.
                    accountNumber = glAccountNumber
                    scGlcodeNum = jsi.GlAccountNumber
                    schoolCode = jsi.SchoolCode
                    glDescription = jsi.GlDescription
                    ' Debit-type items add to the debit total; every other account type adds to
                    ' the credit total.
                    If jsi.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitTotal += jsi.Amount
                    Else
                        creditTotal += jsi.Amount
                    End If
                    hasData = True
                Next
                ' Flushes the final group, which the loop never reaches a key change for. The
                ' steps mirror the in-loop flush exactly.
                If hasData Then

                    Dim tmpSchoolCode As String = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolCode.ToLower, _iniDictionary)
                    If tmpSchoolCode.Trim.Length > 0 Then
                        schoolCode = tmpSchoolCode
                    End If

                    If GlCashCrossRefDict.ContainsKey(scGlcodeNum & "-" & schoolCode) Then
                        schoolCode = GlCashCrossRefDict.Item(scGlcodeNum & "-" & schoolCode)
                    End If

                    If creditTotal < 0 Then
                        debitTotal += Math.Abs(creditTotal)
                        creditTotal = 0
                    ElseIf debitTotal < 0 Then
                        creditTotal += Math.Abs(debitTotal)
                        debitTotal = 0
                    End If

                    If (creditTotal <> 0 OrElse debitTotal <> 0) Then
                        sBuilder2.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", scGlcodeNum, schoolCode, _optionalValue, FormatDateTime(_endDate, DateFormat.ShortDate), debitTotal.ToString("#0.00"), creditTotal.ToString("#0.00"), glDescription, vbTab, Environment.NewLine)
                        sBuilder.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", scGlcodeNum, schoolCode, _optionalValue, FormatDateTime(_endDate, DateFormat.ShortDate), debitTotal.ToString("#0.00"), creditTotal.ToString("#0.00"), FileHelper.CsvField(glDescription), ",", Environment.NewLine)
                    End If


                End If


                ' Both files are written even when there were no journal items, and the flag is
                ' added no matter what the save calls return.
                FileHelper.SaveDataToFile(sBuilder2.ToString, _extractFilePath)

                ' GL file name is the extract name with a "GL" prefix, e.g. "pr.txt" becomes
                ' "GLpr.txt".
                Dim glFilePath As String = String.Format("{0}\GL{1}", _folderName, _filename)
                FileHelper.SaveDataToFile(sBuilder.ToString, glFilePath)
                _glFileKey += 1


            Catch ex As Exception
                Throw
            End Try
        End Sub


        Private Sub ProcessDepositReports()
            Try


                Dim journalItems As List(Of GLDepositReportSummaryInfo) = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                ' An empty result writes no DR file and does not add 2, so the message reports
                ' only the GL files.
                If journalItems.Count = 0 Then
                    Exit Sub
                End If
                Dim sBuilder As New System.Text.StringBuilder(100000)
                Dim GlCashCrossRefDict As Dictionary(Of String, String)

                ' Same cross-reference section as the ledger pass, but looked up by the
                ' lower-cased account number alone, without a school code.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    GlCashCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    GlCashCrossRefDict = New Dictionary(Of String, String)
                End If
                sBuilder.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)
                Dim glNumber As String
                For Each item As GLDepositReportSummaryInfo In journalItems
                    If GlCashCrossRefDict.ContainsKey(item.GlAccountNumber.ToLower) Then
                        glNumber = GlCashCrossRefDict(item.GlAccountNumber.ToLower)
                    Else
                        glNumber = item.GlAccountNumber
                    End If


                    ' Amount uses default number formatting and IsTEBatch prints as True or False.
                    ' The post date is written as two-digit day, abbreviated month and four-digit
                    ' year.
                    sBuilder.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", item.RegionCode, item.SchoolCode, glNumber,
                                          item.PostDate.ToString("dd MMM yyyy"), item.SchoolDepositNumber, item.Amount, item.IsTEBatch, Environment.NewLine)

                Next


                ' Deposit report name is the extract name with a "DR" prefix.
                Dim glFilePath As String = String.Format("{0}\DR{1}", _folderName, _filename)
                FileHelper.SaveDataToFile(sBuilder.ToString, glFilePath)
                _glFileKey += 2

            Catch ex As Exception
                Throw
            End Try
        End Sub

    End Class

End Namespace
