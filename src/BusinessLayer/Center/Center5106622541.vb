' Builds extract files for one region and date range: either payroll files or a general ledger
' file plus a deposit report file, chosen by the usage passed to the constructor. The constructor
' stores the paths, range, region and parsed INI sections, and loads a school dictionary once;
' ProcessExtract is the entry point and dispatches on that usage. The payroll path loads time-card
' summaries, resolves the configured employee key and runs validators that gather problems into
' _payrollErrorDict. It then either writes those errors to the extract path, or sums hours per
' school and writes one file per school plus a combined file. The GL path runs
' ProcessGeneralLedger and then ProcessDepositReports, which add 1 and 2 to _glFileKey so the
' total picks the completion message.
Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Public Class Center5106622541

#Region "Variables and Properties"

        ''' <summary>
        ''' Sum of file flags. ProcessGeneralLedger adds 1 and ProcessDepositReports adds 2, so 0 to
        ''' 3 tells ProcessExtract which files were written. It is reset to 0 before each GL run.
        ''' </summary>
        Private _glFileKey As Int32
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Folder and file name joined with a backslash. It receives the combined payroll output,
        ''' or the error report when validation fails; the GL and deposit files instead prefix "GL"
        ''' or "DR" to the file name.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""

        Private ReadOnly _targetUsage As UsageContent

        ''' <summary>
        ''' This initial value is always replaced in the constructor, whose optional parameters
        ''' default to the same date.
        ''' </summary>
        Private ReadOnly _startDate As DateTime = New DateTime(1900, 1, 1)
        Private ReadOnly _endDate As DateTime = New DateTime(1900, 1, 1)
        Private ReadOnly _regionId As Int32

        ''' <summary>
        ''' Passed as the first constructor argument of every ExecupayPayrollObjectClass built in
        ''' ProcessPayrollFiles.
        ''' </summary>
        Private Const _companyCode As String = "13015"

        ''' <summary>
        ''' Keyed by INI section header with its brackets, such as "[SchoolCrossRef]". The
        ''' constructor replaces this empty instance with the caller's dictionary, so sections are
        ''' shared with the caller, not copied here.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Created fresh by ProcessExtract for each payroll run. The validators and
        ''' RecordPayrollError add to it, and OutputErrorInformation writes it out; GL runs leave it
        ''' untouched.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Keyed by school ID. ProcessPayrollFiles reads each school's Code from it, and an ID
        ''' missing here throws KeyNotFoundException there.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Int32, School)
#End Region 'Variables and Properties

#Region "Constructor"

        ''' <summary>
        ''' An omitted regionid becomes 0. The school dictionary is loaded here, so a failure in
        ''' that load, or a Nothing folder or filename, ends construction with the original
        ''' exception rethrown.
        ''' </summary>
        Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As DateTime = #1/1/1900#, Optional ByVal endDate As DateTime = #1/1/1900#, Optional ByVal regionid As Int32 = Nothing)
            Try

                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
                _folderName = folder.Trim
                _filename = filename.Trim
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                _schoolsDict = CorporateV10.Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
            Catch ex As Exception
                Throw
            End Try
        End Sub
#End Region 'Constructor

#Region "PayCor Business Logic"
        ''' <summary>
        ''' A new error dictionary is made per payroll run, so a second call on the same instance
        ''' does not report the first run's errors. For GL, an ArgumentException from either step is
        ''' shown and swallowed; if it comes from the ledger step, the deposit report is not
        ''' produced. An unsupported usage throws ArgumentException to the caller, because the outer
        ''' handler only rethrows.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    Call ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    _glFileKey = 0
                    Try
                        Call ProcessGeneralLedger()
                        Call ProcessDepositReports()
                        Dim outMsg As String

                        ' This point is reached only after both calls return, so in the current
                        ' flow _glFileKey is 3 here (1 from the ledger plus 2 from deposits). The
                        ' lower values pick the other messages.
                        outMsg = "No files have been created"
                        If (_glFileKey = 1) Then
                            outMsg = "General Ledger file was created."
                        ElseIf (_glFileKey = 2) Then
                            outMsg = "Deposit Report  file was created."
                        ElseIf (_glFileKey = 3) Then
                            outMsg = "Both General Ledger and Deposit Report files were created."
                        End If
                        MessageBox.Show(outMsg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Catch ex As ArgumentException
                        MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    Catch ex As Exception
                        Throw
                    End Try
                Else
                    Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        Private Sub ProcessPayroll()

            Try
                Dim haveErrors As Boolean
                ' Summaries for the stored region and date range. Each item carries a PersonID,
                ' SchoolID, work area, pay code and straight and overtime hours used later.
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)

                ' Skipped cards are removed before the count, so a range holding only skipped
                ' cards ends with the "No time cards" message.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' The employee key setting is read from the [PayrollRegion<code>] section. It is
                ' either ZalnevelIDNum or the name of a UDF.
                Dim payrollEmployeeKey As String = CorporateV10.Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)

                If payrollEmployeeKey.Trim.Length = 0 Then
                    MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' ZalnevelSSN is rejected here, before any validation or file output.
                If String.Compare(payrollEmployeeKey, "ZalnevelSSN", True) = 0 Then
                    MessageBox.Show(String.Format("ZalnevelSSN is not a valid 'employeekey' for then PayCor System.{0}Please change to ZalnevelIDNum or a UDF.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If


                Dim zalnevelPersonSsnKeyDict As Dictionary(Of Int32, SSN_Key)

                If String.Compare(payrollEmployeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    ' "ZalnevelIDNum" (trimmed, case-insensitive) builds the dictionary from
                    ' person IDs. Any other value is taken as a UDF name. Either way the
                    ' dictionary is keyed by PersonID, and its Key becomes the employee key in the
                    ' output.
                    If String.Compare(payrollEmployeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(payrollEmployeeKey, timeCardSummary)
                    End If

                    ' Each validator returns True when it recorded errors. haveErrors is only ever
                    ' set, never cleared, so every check still runs and all problems are collected
                    ' before the single decision below.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(payrollEmployeeKey, zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        haveErrors = True
                    End If

                    ' verifyfilepath is optional. Empty skips the SSN and verify-file checks
                    ' entirely. A non-empty path to a missing file aborts at once, without writing
                    ' the errors gathered so far.
                    Dim ssnVerifyPath As String = CorporateV10.Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim()

                    If ssnVerifyPath.Trim.Length > 0 Then
                        If Not IO.File.Exists(ssnVerifyPath) Then
                            MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", ssnVerifyPath, Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict) Then
                            haveErrors = True
                        End If
                        ' Filled from the verify file with the first field of each line as the key
                        ' and the second as the value, then cross-checked against the time cards
                        ' and the person dictionary.
                        Dim importSsnToKeyDict As New Dictionary(Of String, String)
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnToKeyDict, ssnVerifyPath, _payrollErrorDict, payrollEmployeeKey) Then
                            haveErrors = True
                        End If

                        If EtlSharedPayrollClass.ValidateUdfFileData(payrollEmployeeKey, timeCardSummary, importSsnToKeyDict, zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict, "-") Then
                            haveErrors = True
                        End If
                    End If
                Else
                    zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(payrollEmployeeKey, timeCardSummary)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict) Then
                        haveErrors = True
                    End If
                End If

                ' On any error, the error report goes to _extractFilePath in place of payroll
                ' data, and no per-school file is created.
                If haveErrors Then
                    Dim message As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, _extractFilePath)
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, message)
                    Return
                End If
                Call ProcessPayrollFiles(timeCardSummary, zalnevelPersonSsnKeyDict)
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Turns validated summaries into files. Hours are merged per school under the key
        ''' employee|GL account|work area|pay code. Each school's lines are sorted and written to
        ''' their own file, and a combined file with a header per school goes to _extractFilePath.
        ''' </summary>
        Private Sub ProcessPayrollFiles(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Int32, SSN_Key))
            Dim stringBuilder As New StringBuilder(1000000)
            Dim errorList As New List(Of String)
            Dim skipEmployeeDict As Dictionary(Of String, String) = Nothing
            Dim schoolSpecificPayroll As StringBuilder

            'get the skip employee list if necessary
            If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                skipEmployeeDict = _iniDictionary("[EmployeeSkip]")
            End If

            Dim employeeKey As String
            Dim aalPayrollObject As ExecupayPayrollObjectClass
            Dim glAccountNumber As String
            Dim schoolPayrollDict As New Dictionary(Of String, Dictionary(Of String, ExecupayPayrollObjectClass))
            Dim schoolCode As String
            Dim lineKey As String
            'get the school cross ref from the ini file
            Dim schoolXRefDict As Dictionary(Of String, String) = _iniDictionary("[SchoolCrossRef]")

            For Each summaryItem In timeCardSummary
                ' The PersonID lookup throws KeyNotFoundException for a person missing from
                ' zalnevelPersonSsnKeyDict, which stops the whole run.
                If skipEmployeeDict IsNot Nothing AndAlso skipEmployeeDict.ContainsKey(zalnevelPersonSsnKeyDict(summaryItem.PersonID).Key.Trim.ToLower) AndAlso String.Compare(skipEmployeeDict(zalnevelPersonSsnKeyDict(summaryItem.PersonID).Key.Trim.ToLower).Trim, "True", True) = 0 Then
                    Continue For
                End If

                employeeKey = zalnevelPersonSsnKeyDict(summaryItem.PersonID).Key
                schoolCode = _schoolsDict(summaryItem.SchoolID).Code.ToLower

                ' A school missing from the cross reference aborts the run before any file is
                ' written, since every file is saved after this loop.
                Try
                    glAccountNumber = schoolXRefDict(schoolCode)
                Catch ex As KeyNotFoundException
                    Throw New Exception("School code " & _schoolsDict(summaryItem.SchoolID).Code.ToLower & " is not in the configuration file section [SchoolCrossRef].  Please insure that there is a cross reference for every school.")
                Catch ex As Exception
                    Throw
                End Try


                ' Items with no positive straight or overtime hours are dropped.
                If summaryItem.STHours > 0 OrElse summaryItem.OTHours > 0 Then
                    ' Example: key "E1", account "100", work area 3 and pay code 5 give
                    ' "E1|100|3|5". Later items with the same four values add their hours to that
                    ' first object.
                    lineKey = employeeKey & "|" & glAccountNumber & "|" & summaryItem.WorkArea.ToString & "|" & summaryItem.Paycode.ToString

                    aalPayrollObject = New ExecupayPayrollObjectClass(_companyCode, employeeKey, glAccountNumber, summaryItem.WorkArea.ToString, summaryItem.Paycode.ToString, summaryItem.STHours, summaryItem.OTHours, _endDate, False)
                    LoadPayrollDictinary(schoolPayrollDict, schoolCode, lineKey, aalPayrollObject)
                End If
            Next

            errorList.Sort()
            Dim counter As Int32
            ' The combined text lists schools in dictionary enumeration order, not sorted. Each
            ' school's lines are sorted as whole strings by List.Sort's default string comparison.
            For Each schoolPayroll In schoolPayrollDict
                schoolSpecificPayroll = New StringBuilder(70 * schoolPayroll.Value.Count)
                Dim schoolLineSortList As New List(Of String)

                stringBuilder.AppendFormat("Payroll Records for School Code {0}{1}", schoolPayroll.Key, Environment.NewLine)

                For Each kvPair In schoolPayroll.Value
                    schoolLineSortList.Add(kvPair.Value.ToString)
                Next

                schoolLineSortList.Sort()

                For Each sortedLine In schoolLineSortList
                    schoolSpecificPayroll.Append(sortedLine)
                Next

                ' Append puts no separator between lines, so whatever separates records must be in
                ' each object's ToString text. Two line breaks follow each school block.
                stringBuilder.AppendFormat("{0}{1}{1}", schoolSpecificPayroll.ToString, Environment.NewLine)

                ' The lowercased school code prefixes the file name. Folder "C:\Out", code "abc"
                ' and file "pay.csv" give "C:\Out\abcpay.csv".
                Dim schoolFilePath As String = String.Format("{0}\{1}{2}", _folderName, schoolPayroll.Key, _filename)
                FileHelper.SaveDataToFile(schoolSpecificPayroll.ToString, schoolFilePath)
                counter += 1
            Next

            ' The combined file is written after all school files, and counter counts only the
            ' school files.
            FileHelper.SaveDataToFile(stringBuilder.ToString, _extractFilePath)
            MessageBox.Show(String.Format("Results successfully saved to {0} payroll files", counter), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        ''' <summary>
        ''' Reads the verify file into the ByRef dictionary and returns True if any duplicate was
        ''' recorded. Whitespace runs become one space and are not removed. For example "111  22,
        ''' E7" gives SSN "111 22" and ID " E7". Lines with fewer than two comma fields are skipped,
        ''' and fields past the second are ignored.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), ByVal filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), ByVal employeeKey As String) As Boolean
            Dim haveErrors As Boolean
            Dim zalnevelID As String
            Dim ssn As String
            Dim lineFields() As String

            Dim spaceRegEx As New Regex("\s+")
            Dim schoolEmployeeIdList As New List(Of String)
            Using importStreamReader As New System.IO.StreamReader(filePath)
                Try
                    Do While importStreamReader.Peek <> -1
                        Dim spaceTest As String = importStreamReader.ReadLine

                        Dim cleanString As String = spaceRegEx.Replace(spaceTest, " ")


                        lineFields = Split(cleanString, ",")
                        If lineFields.Length > 1 Then
                            ssn = lineFields(0)
                            zalnevelID = lineFields(1)

                            ' A repeated SSN keeps its first mapping and records an error. The SSN
                            ' is used untrimmed, while IDs are compared trimmed.
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                haveErrors = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, zalnevelID, String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn), errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, zalnevelID)
                            End If

                            ' The same ID under two SSNs is also an error. The SSN itself is still
                            ' added above if it was new.
                            If schoolEmployeeIdList.Contains(zalnevelID.Trim) Then
                                haveErrors = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, zalnevelID, String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, zalnevelID), errorDict)
                            Else
                                schoolEmployeeIdList.Add(zalnevelID.Trim)
                            End If

                        End If
                    Loop
                Catch ex As Exception
                    Throw
                Finally
                    importStreamReader.Close()
                End Try
            End Using
            Return haveErrors
        End Function

        ''' <summary>
        ''' Creates a school's inner dictionary on first use. For a repeated key, hours are added
        ''' onto the stored object in place and the new object is discarded, so its other values
        ''' never reach the output.
        ''' </summary>
        Private Sub LoadPayrollDictinary(ByVal schoolTcDictionary As Dictionary(Of String, Dictionary(Of String, ExecupayPayrollObjectClass)), ByVal schoolCode As String, ByVal key As String, ByVal aalpayrollObject As ExecupayPayrollObjectClass)
            If Not schoolTcDictionary.ContainsKey(schoolCode) Then
                schoolTcDictionary.Add(schoolCode, New Dictionary(Of String, ExecupayPayrollObjectClass))
            End If

            If schoolTcDictionary(schoolCode).ContainsKey(key) Then

                schoolTcDictionary(schoolCode)(key).HoursReg += aalpayrollObject.HoursReg
                schoolTcDictionary(schoolCode)(key).HoursOt += aalpayrollObject.HoursOt

            Else
                schoolTcDictionary(schoolCode).Add(key, aalpayrollObject)
            End If
        End Sub

#End Region 'PayCor Business Logic

#Region "General Ledger"

        ''' <summary>
        ''' Writes a CSV of net debits and credits per region, school and account. The rows come
        ''' from a control-break pass over the journal summary list, and the file is saved as GL
        ''' plus the file name.
        ''' </summary>
        Private Sub ProcessGeneralLedger()

            Try
                Dim journalSummaryList As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim rowString As New StringBuilder(1000000)
                Dim journalXRefDict As Dictionary(Of String, String)

                ' The cross reference is used only when present and non-empty. Lookups lowercase
                ' the raw account number, and unmapped numbers are written as they are.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    journalXRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    journalXRefDict = New Dictionary(Of String, String)
                End If

                ' Totals for the current group. An empty glNumber means no group has started, so
                ' the first item never triggers output.
                Dim debitAmount As Decimal = 0.0
                Dim creditAmount As Decimal = 0.0
                Dim regionCode As String = String.Empty
                Dim schoolCode As String = String.Empty
                Dim glNumber As String = String.Empty
                Dim description As String = String.Empty

                Dim readOneRecord As Boolean = False
                rowString.AppendFormat("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{7}", ",", "Region Code", "School Code", "GL Number", "Description", "Debits", "Credits", Environment.NewLine)


                ' Control-break loop: a row is emitted when the account number changes
                ' (case-insensitive) or the region or school changes, so rows for one account must
                ' arrive together. The description comes from the last item of each group.
                For Each journalSummaryItem In journalSummaryList
                    If Not String.IsNullOrEmpty(glNumber) AndAlso (String.Compare(journalSummaryItem.GlAccountNumber, glNumber, True) <> 0 OrElse journalSummaryItem.SchoolCode <> schoolCode OrElse journalSummaryItem.RegionCode <> regionCode) Then
                        ' Mapping is applied only at output, so groups form on raw account
                        ' numbers; two raw numbers that map to the same account still give
                        ' separate rows.
                        If journalXRefDict.ContainsKey(glNumber.ToLower) Then
                            glNumber = journalXRefDict(glNumber.ToLower)
                        End If
                        ' A negative net moves to the other column. Credits netting to -25.50
                        ' become debit 25.50 and credit 0. Only one side is flipped, because
                        ' ElseIf checks credits first.
                        If creditAmount < 0 Then
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = 0.0
                        ElseIf debitAmount < 0 Then
                            creditAmount += Math.Abs(debitAmount)
                            debitAmount = 0.0
                        End If
                        ' Groups that net to zero on both sides are not written.
                        If creditAmount <> 0.0 OrElse debitAmount <> 0.0 Then
                            ' The format pads to 16 integer digits, so 25.5 becomes
                            ' "0000000000000025.50". Only the description passes through CsvField.
                            rowString.AppendFormat("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{7}", ",", regionCode, schoolCode, glNumber, FileHelper.CsvField(description), debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine)
                        End If
                        debitAmount = 0.0
                        creditAmount = 0.0
                    End If

                    glNumber = journalSummaryItem.GlAccountNumber
                    description = journalSummaryItem.GlDescription.Trim
                    regionCode = journalSummaryItem.RegionCode
                    schoolCode = journalSummaryItem.SchoolCode

                    ' An account type of -1 marks a debit; every other value adds to credits.
                    If journalSummaryItem.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitAmount += journalSummaryItem.Amount
                    Else
                        creditAmount += journalSummaryItem.Amount
                    End If
                    readOneRecord = True
                Next

                ' Flushes the last group, which the loop never emits itself. readOneRecord stops
                ' an empty list from producing a blank row, so an empty list gives a header-only
                ' file.
                If readOneRecord Then
                    If journalXRefDict.ContainsKey(glNumber.ToLower) Then
                        glNumber = journalXRefDict(glNumber.ToLower)
                    End If
                    If creditAmount < 0 Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0.0
                    ElseIf debitAmount < 0 Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0.0
                    End If
                    If creditAmount <> 0.0 OrElse debitAmount <> 0.0 Then
                        rowString.AppendFormat("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{7}", ",", regionCode, schoolCode, glNumber, FileHelper.CsvField(description), debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If
                End If

                Dim filePath As String = String.Format("{0}\GL{1}", _folderName, _filename)

                FileHelper.SaveDataToFile(rowString.ToString, filePath)
                ' Saved before the flag is added, so a save that throws leaves _glFileKey
                ' unchanged.
                _glFileKey += 1
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one deposit row per summary item, with no grouping or netting. It applies the
        ''' same account cross-reference rule as the ledger, saves as DR plus the file name and adds
        ''' 2 to _glFileKey.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim journalSummaryList As List(Of GLDepositReportSummaryInfo) = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim rowString As New StringBuilder(1000000)

                Dim journalXRefDict As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    journalXRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    journalXRefDict = New Dictionary(Of String, String)
                End If

                rowString.AppendFormat("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{0}{7}{0}{8}{9}", ",", "Region Code", "School Code", "GL Number", "Description", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)

                Dim mappedGlNumber As String

                For Each journalsummaryItem In journalSummaryList
                    mappedGlNumber = journalsummaryItem.GlAccountNumber
                    If journalXRefDict.ContainsKey(journalsummaryItem.GlAccountNumber.ToLower) Then
                        mappedGlNumber = journalXRefDict(journalsummaryItem.GlAccountNumber.ToLower)
                    End If

                    ' Post date is day, abbreviated month name and four-digit year, with the month
                    ' name following the current culture. Amount and the batch flag use default
                    ' formatting, and only the description goes through CsvField.
                    rowString.AppendFormat("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{0}{7}{0}{8}{9}", ",", journalsummaryItem.RegionCode, journalsummaryItem.SchoolCode, mappedGlNumber, FileHelper.CsvField(journalsummaryItem.Description), journalsummaryItem.PostDate.ToString("dd MMM yyyy"), journalsummaryItem.SchoolDepositNumber, journalsummaryItem.Amount, journalsummaryItem.IsTEBatch, Environment.NewLine)
                Next

                Dim filePath As String = String.Format("{0}\DR{1}", _folderName, _filename)

                FileHelper.SaveDataToFile(rowString.ToString, filePath)
                _glFileKey = _glFileKey + 2
            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region 'General Ledger

    End Class

End Namespace
