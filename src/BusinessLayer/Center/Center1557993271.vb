' Builds a tab-separated extract file for one region and date range, producing either payroll
' output or general-ledger output depending on the usage given to the constructor. The full
' constructor stores the folder, file, dates, region and the shared INI-style dictionary of
' bracketed sections, and loads the school dictionary; ProcessExtract must then be called to run
' the matching path. The payroll path checks every employee key, and if any check fails it writes
' the collected errors to the extract path and stops; otherwise it writes the formatted payroll
' output there. The general-ledger path appends summed journal lines and then deposit lines to one
' shared StringBuilder, saves it, and moves the region's posting limit to the day after the end
' date. Outcomes are reported through message boxes, and exceptions are rethrown unchanged.
Imports System.Text
Namespace BusinessLayer.Center
    ''' <summary>
    ''' Holds one extract run's settings in read-only fields; the collections and output buffer are
    ''' filled during ProcessExtract.
    ''' </summary>
    Friend NotInheritable Class Center1557993271
        'Generic straight copy

#Region "Private Class Variables"
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Stays empty unless the full constructor runs, since that constructor is the only place
        ''' that assigns it.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As Support.UsageContent
        ''' <summary>
        ''' The 1900 default is what an instance holds when the caller passes no start date.
        ''' </summary>
        Private ReadOnly _startDate As Date = #01/01/1900#
        Private ReadOnly _endDate As Date = #01/01/1900#
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' The full constructor replaces this empty dictionary with the caller's own dictionary
        ''' object, so changes the caller makes later are seen here.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Created fresh on each payroll run in ProcessExtract, so errors from an earlier run are
        ''' not carried over; the general-ledger path never touches it.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))
        Private _schoolsDict As Dictionary(Of Integer, Data.School)
        ''' <summary>
        ''' The general-ledger path appends both of its sections here, while the payroll path
        ''' replaces the whole buffer with the builder returned by the output routine.
        ''' </summary>
        Private _outputDataSB As StringBuilder
#End Region

#Region "Class Constructors"
        ''' <summary>
        ''' Leaves the path empty and the school dictionary unloaded, so only the other constructor
        ''' prepares an instance for ProcessExtract.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Only the reference held in iniDictionary is stored; the constructor never reassigns the
        ''' parameter, so ByRef has no effect on the caller.
        ''' </summary>
        Public Sub New(ByVal folder As String,
                       ByVal filename As String,
                       ByVal targetUsage As Support.UsageContent,
                       ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                       Optional ByVal startDate As Date = #01/01/1900#,
                       Optional ByVal endDate As Date = #01/01/1900#,
                       Optional ByVal regionid As Integer = 0)

            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                ' The path is joined with a backslash after trimming, so a folder of " C:\Out "
                ' and a file of "x.txt " give "C:\Out\x.txt".
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
                'Load basic properties
                _folderName = folder.Trim
                _filename = filename.Trim
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                'Load required collections into memory
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            Catch ex As Exception
                ' A bare Throw rethrows the same exception with its original stack trace; the
                ' catch blocks in this class add nothing else.
                Throw
            End Try

        End Sub
#End Region

#Region "Public Class Methods"
        ''' <summary>
        ''' Any usage other than Payroll or General_Ledger builds and saves nothing.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                ' The buffer starts with room for one million characters, so large ledger extracts
                ' need fewer reallocations.
                _outputDataSB = New StringBuilder(1000000)

                If _targetUsage = Support.UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()
                    ' Returning here keeps the payroll run apart from the ledger branch below.
                    Exit Sub
                End If

                If _targetUsage = Support.UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' Each journal line already ends with a newline, so this extra newline leaves
                    ' one blank line between the journal and deposit sections.
                    _outputDataSB.Append(Environment.NewLine)
                    ProcessDepositReports()

                    ' The success message appears only when the save reports True.
                    If Support.FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}",
                                        "General Ledger Process Completed",
                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' Runs whatever the save returned; the limit is set one day past the end date,
                    ' so an end date on the 31st of a month gives the 1st of the next.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId,
                                               DateAdd(DateInterval.Day, 1, _endDate),
                                               _iniDictionary)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

#Region "Payroll Specific"

        ''' <summary>
        ''' Runs the payroll checks in a fixed order: load and filter time cards, read the key name,
        ''' build the person-to-key dictionary, validate it, then test each key for digits; any
        ''' failure ends the run before output is built.
        ''' </summary>
        Private Sub ProcessPayroll()
            'Obtain Time Card Batch Information with TcBatchPayPeriodEnds in the requested date range
            Dim timeCards As System.ComponentModel.BindingList(Of Data.TCSummaryHoursByPayCodeItem)
            Dim hasError As Boolean
            Dim userDefinedFieldName As String
            Dim paycodesById As Dictionary(Of Integer, Data.PayCode)
            Dim departmentsById As Dictionary(Of Integer, Data.Department)
            Dim payrollSsnKeysByPersonId As Dictionary(Of Integer, Data.SSN_Key)
            ' Passed unchanged to the output builder.
            Dim nameSortOrder As Boolean = True 'ASCENDING

            Try
                timeCards = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)
                ' Filtering happens before the empty check, so a range whose cards are all skipped
                ' is reported as having no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(
                    timeCards, _iniDictionary)
                If timeCards.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range",
                                    "No Time Cards",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' The section name is built in the bracketed form the dictionary uses for its
                ' keys, with the payroll region code appended to PayrollRegion.
                userDefinedFieldName = Support.INI_SharedFileHander.RetrieveBaseValue(
                    $"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]",
                    "employeekey",
                    _iniDictionary)
                ' Trimming means a value of only spaces is treated as missing, and the run stops.
                If userDefinedFieldName.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.",
                                    "Payroll Run Aborted",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' The comparison ignores case, so zalnevelssn is rejected the same way.
                If String.Compare(userDefinedFieldName, "ZalnevelSSN", True) = 0 Then
                    MessageBox.Show($"ZalnevelSSN is not a valid 'employeekey' for then PayCor System.{Environment.NewLine}Please change to ZalnevelIDNum or a UDF.",
                                    "Payroll Run Aborted",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                paycodesById = Data.Collections.Paycodes.LoadPayCodeDictionary()
                departmentsById = Data.Collections.Departments.LoadDepartmentDictionary()

                ' The name ZalnevelIDNum, in any case, keys employees by person id. Any other name
                ' is treated as a user-defined field.
                If String.Compare(
                    userDefinedFieldName.Trim, "ZalnevelIDNum", True
                        ) = 0 Then
                    ' Both branches produce a dictionary keyed by person id, which later steps use
                    ' without knowing how it was built.
                    payrollSsnKeysByPersonId = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(
                        timeCards)
                Else
                    payrollSsnKeysByPersonId = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(
                        userDefinedFieldName,
                        timeCards)
                End If

                nameSortOrder = True 'ASCENDING
                ' A True result marks the run as failed, but the loop below still runs so its
                ' errors join the same dictionary.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(
                    userDefinedFieldName,
                    payrollSsnKeysByPersonId,
                    _schoolsDict,
                    _payrollErrorDict,
                    6
                    ) Then
                    hasError = True
                End If

                ' Every entry is checked rather than stopping at the first failure, so one error
                ' file lists all bad keys. The school lookup uses the dictionary indexer, which
                ' throws if a key's school id is not loaded.
                For Each payrollKey As KeyValuePair(Of Integer, Data.SSN_Key) In payrollSsnKeysByPersonId
                    ' A key such as A123 fails IsNumeric and is recorded as a UDF key error.
                    If Not IsNumeric(payrollKey.Value.Key) Then
                        EtlSharedPayrollClass.RecordPayrollError(
                            Support.PayrollError.Issue_With_UDF_Key,
                            _schoolsDict(payrollKey.Value.SchoolId).Code,
                            payrollKey.Value.Name,
                            $"Zalnevel {userDefinedFieldName}({payrollKey.Value.Key.Trim}) is not numeric.  Employee Number must be numeric.",
                            _payrollErrorDict
                        )
                        hasError = True
                    End If
                Next

                ' The error report is written to the extract path, so it takes the place of the
                ' payroll file for that run.
                If hasError Then
                    Dim extractErrorMesg As String
                    extractErrorMesg = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(
                        _payrollErrorDict,
                        _extractFilePath,
                        extractErrorMesg
                    )
                    Exit Sub
                End If

                ' This replaces the buffer allocated in ProcessExtract with the builder the output
                ' routine returns.
                _outputDataSB = EtlSharedPayrollPaycorClass.CreatePayCorOutput(
                    timeCards,
                    departmentsById,
                    paycodesById,
                    payrollSsnKeysByPersonId,
                    nameSortOrder,
                    _iniDictionary,
                    _endDate
                )


                'SAVE OUTPUT TO FILE
                If Support.FileHelper.SaveDataToFile(
                    _outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub
#End Region

#Region "General Ledger Specific"
        ''' <summary>
        ''' Sums consecutive journal items that share a region.school.account label into one line
        ''' per group. Items with the same label are merged only when they are adjacent in the
        ''' loaded list, so the load order decides the grouping.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Dim glJournalSummarys As List(Of Data.GLJournalSummaryInfo)
            Dim computedAcctNumber As String
            Dim computedAcctNumber_Prev As String
            Dim acctXrefDict As Dictionary(Of String, String)
            Dim debitAmount As Decimal
            Dim creditAmount As Decimal
            Dim regionCode As String
            Dim schoolCode As String
            Dim acctNo As String
            Dim hasData As Boolean
            Try
                glJournalSummarys = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                computedAcctNumber_Prev = ""
                ' With no cross-reference section, an empty dictionary makes every lookup below
                ' miss, and labels stay unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                    acctXrefDict = _iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    acctXrefDict = New Dictionary(Of String, String)
                End If
                debitAmount = 0D
                creditAmount = 0D
                regionCode = String.Empty
                schoolCode = String.Empty
                acctNo = String.Empty
                hasData = False
                'Create Column Header
                _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                                         "Region Code",
                                                         "School Code",
                                                         "GL Number",
                                                         "Debits",
                                                         "Credits",
                                                         Environment.NewLine,
                                                         vbTab)

                ' The current group is written out only when a new label arrives, so the last
                ' group is flushed after the loop.
                For Each item As Data.GLJournalSummaryInfo In glJournalSummarys
                    computedAcctNumber = $"{item.RegionCode}.{item.SchoolCode}.{item.GlAccountNumber}"
                    ' A group closes when the region.school.account label changes, compared
                    ' ignoring case. Consecutive items with the same label are summed into one
                    ' line, labelled with the region and school of that group.
                    If String.IsNullOrEmpty(acctNo) = False AndAlso
                        String.Compare(computedAcctNumber, computedAcctNumber_Prev, True) <> 0 Then

                        ' The lookup uses the label in lower case, so cross-reference keys must be
                        ' lower case to match; a match replaces only the GL Number column, not the
                        ' region or school columns.
                        If acctXrefDict.ContainsKey(computedAcctNumber_Prev.ToLower) Then
                            computedAcctNumber_Prev = acctXrefDict.Item(computedAcctNumber_Prev.ToLower)
                        End If

                        ' A negative credit total is added to the debit as its absolute value and
                        ' zeroes the credit. A negative debit is moved to credit only when the
                        ' credit is not negative. Example: credit -25.00 gives debit 25.00 and
                        ' credit 0.00.
                        If creditAmount < 0 Then
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = 0D
                        Else
                            ' When both totals are negative, only the credit is moved: debit -10
                            ' and credit -25 give debit 15 and credit 0.
                            If debitAmount < 0 Then
                                creditAmount += Math.Abs(debitAmount)
                                debitAmount = 0D
                            End If
                        End If
                        ' A group whose amounts cancel out, such as debits of 10 and -10 with no
                        ' credits, writes no line.
                        If creditAmount <> 0 OrElse debitAmount <> 0 Then
                            ' The format pads to sixteen integer digits with two decimals, so 25.5
                            ' prints as 0000000000000025.50.
                            _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                                        regionCode,
                                                        schoolCode,
                                                        computedAcctNumber_Prev,
                                                        debitAmount.ToString("#0000000000000000.00"),
                                                        creditAmount.ToString("#0000000000000000.00"),
                                                        Environment.NewLine,
                                                        vbTab)
                        End If

                        ' Resetting here, before the current item is added below, starts the new
                        ' group from zero.
                        debitAmount = 0D
                        creditAmount = 0D
                    End If
                    computedAcctNumber_Prev = computedAcctNumber
                    ' acctNo is only tested for emptiness, which keeps the first item from
                    ' flushing a group that does not exist yet.
                    acctNo = item.GlAccountNumber
                    regionCode = item.RegionCode
                    schoolCode = item.SchoolCode
                    ' Every type other than Debit is summed as a credit.
                    If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitAmount += item.Amount
                    Else
                        creditAmount += item.Amount
                    End If
                    hasData = True
                Next
                ' Applies the same cross-reference, sign moves and zero check to the last pending
                ' group; an empty list leaves only the header line.
                If hasData = True Then
                    If acctXrefDict.ContainsKey(computedAcctNumber_Prev.ToLower) Then
                        computedAcctNumber_Prev = acctXrefDict.Item(computedAcctNumber_Prev.ToLower)
                    End If

                    If creditAmount < 0 Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0D
                    Else
                        If debitAmount < 0 Then
                            creditAmount += Math.Abs(debitAmount)
                            debitAmount = 0D
                        End If
                    End If
                    If creditAmount <> 0 OrElse debitAmount <> 0 Then
                        _outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                                    regionCode,
                                                    schoolCode,
                                                    computedAcctNumber_Prev,
                                                    debitAmount.ToString("#0000000000000000.00"),
                                                    creditAmount.ToString("#0000000000000000.00"),
                                                    Environment.NewLine,
                                                    vbTab)
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one line per deposit item, with no grouping or sign handling, under its own
        ''' seven-column header.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Dim glDepositSummaryItems As List(Of Data.GLDepositReportSummaryInfo)
            Dim computedAcctNumber As String
            Dim acctXrefDict As Dictionary(Of String, String)

            Try
                glDepositSummaryItems = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                    acctXrefDict = _iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    acctXrefDict = New Dictionary(Of String, String)
                End If

                _outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}",
                                         "Region Code",
                                           "School Code",
                                           "GL Number",
                                         "Post Date",
                                           "Deposit Number",
                                           "Amount",
                                           "TE Batch",
                                           Environment.NewLine, vbTab)

                For Each item As Data.GLDepositReportSummaryInfo In glDepositSummaryItems
                    computedAcctNumber = $"{item.RegionCode}.{item.SchoolCode}.{item.GlAccountNumber}"

                    ' The same lower-case cross-reference lookup as the journal section, replacing
                    ' only the GL Number column.
                    If acctXrefDict.ContainsKey(computedAcctNumber.ToLower) Then
                        computedAcctNumber = acctXrefDict.Item(computedAcctNumber.ToLower)
                    End If

                    ' The amount and batch flag use their default text, so the amount is not
                    ' padded the way the journal columns are, and the flag prints as True or
                    ' False.
                    _outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}",
                                          item.RegionCode,
                                          item.SchoolCode,
                                          computedAcctNumber,
                                            item.PostDate.ToString("dd MMM yyyy"),
                                             item.SchoolDepositNumber, item.Amount,
                                             item.IsTEBatch, Environment.NewLine, vbTab)
                Next
            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

#End Region

    End Class
End Namespace
