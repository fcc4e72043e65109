' Builds either payroll extract files or general ledger and deposit report files for one region
' and date range, driven by settings sections in the INI dictionary passed to the constructor. The
' constructor fixes the output folder and file name, the dates, the region and a school lookup,
' and ProcessExtract then picks a path by the requested usage. The payroll path loads time card
' summaries and checks pay code mappings, employee keys and an optional verify file, collecting
' every problem in _payrollErrorDict. It then writes either an error report or one CSV per school
' plus a combined summary. The ledger path writes the GL journal file first and the deposit report
' second, recording in _glFileKey which files were written so one completion message can describe
' both.
Imports CorporateV10.BusinessLayer.Schools.ZalnevelV11
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Namespace BusinessLayer.Center
    ''' <summary>
    ''' Each instance is set up for one extract. All settings are read-only after construction, and
    ''' ProcessExtract is the only public member apart from the constructor.
    ''' </summary>
    Public Class Center1158100086

#Region "Properties & Constructor"
        ''' <summary>
        ''' Built as a sum: ProcessGeneralLedger adds 1 and ProcessDepositReports adds 2. A value of
        ''' 3 means both files were written, and ProcessExtract maps the value to its message.
        ''' </summary>
        Private _glFileKey As Integer
        ''' <summary>
        ''' _extractFilePath is folder\filename. It is the target for the payroll summary or the
        ''' payroll error report. The other outputs go in the same folder under prefixed names: a
        ''' school code for each per-school file, "GL" for the journal and "DR" for the deposit
        ''' report.
        ''' </summary>
        Private ReadOnly _filename As String,
                _folderName As String,
                _extractFilePath As String = "",
                _targetUsage As UsageContent
        ''' <summary>
        ''' When callers omit the dates they stay 1/1/1900, and they are passed unchanged to the
        ''' data loaders.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private ReadOnly _endDate As Date = #1/1/1900#
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' Column order matches HRSPayrollObject.ToString. It is written at the top of each
        ''' per-school payroll file only when the [IncludeHeader] header setting is "true".
        ''' </summary>
        Private ReadOnly _header As String = "EEID,LASTNAME,FIRSTNAME,PAYCODE,HOURS/UNITS" & Environment.NewLine
        ''' <summary>
        ''' Maps a section name, brackets included, to that section's key/value pairs. The
        ''' constructor replaces this empty instance with the caller's dictionary, so both refer to
        ''' the same object.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Created fresh in ProcessExtract before every payroll run. Each validation step appends
        ''' to it, and OutputErrorInformation writes it out when any error was found.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Loaded once at construction and keyed by SchoolID. It supplies the school code used in
        ''' error records and in payroll file names.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)
        ''' <summary>
        ''' A Nothing folder or filename fails at Trim, and the Catch rethrows that exception
        ''' unchanged to the caller.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)

            Try
                ' set report folder and filename
                _folderName = folder.Trim()
                _filename = filename.Trim()
                _extractFilePath = $"{_folderName}\{_filename}"

                ' set report folder and filename
                _folderName = folder.Trim()
                _filename = filename.Trim()
                ' set Date range
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary

                ' Loading every school here means a failure of that lookup surfaces from New,
                ' before any extract is attempted.
                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()

            Catch ex As Exception
                Throw
            End Try

        End Sub

#End Region

#Region "PayCor Extract"
        ''' <summary>
        ''' Represents one output line: an employee's total for one output pay code at one school.
        ''' Hours stays writable so that repeated rows can be summed into the first object stored.
        ''' </summary>
        Private Class HRSPayrollObject
            Implements IComparable(Of HRSPayrollObject)

            Private Property EmployeeId As String
            Private Property LastName As String
            Private Property FirstName As String
            Private Property PayCode As String

            Public Property Hours As Decimal

            Public Sub New(employeeId As String, lastName As String, firstName As String, paycode As String, hours As Decimal)
                Me.EmployeeId = employeeId
                Me.LastName = lastName
                Me.FirstName = firstName
                Me.PayCode = paycode
                Me.Hours = hours
            End Sub

            ''' <summary>
            ''' The fields are joined as-is, in the same order as _header. The trailing newline lets
            ''' callers append lines back to back.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return $"{EmployeeId},{LastName},{FirstName},{PayCode},{Hours}{Environment.NewLine}"
            End Function

            ''' <summary>
            ''' Orders by the whole rendered line, so the employee id text decides first, then last
            ''' name, and so on.
            ''' </summary>
            Public Function CompareTo(other As HRSPayrollObject) As Integer Implements IComparable(Of HRSPayrollObject).CompareTo
                Return String.Compare(Me.ToString(), other.ToString())
            End Function
        End Class

#End Region

#Region "Methods"
        ''' <summary>
        ''' The single entry point. It chooses the payroll or ledger path from _targetUsage and
        ''' rethrows any other failure to the caller.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                ' see what is being requested and finish processing here
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ProcessPayroll()

                ElseIf _targetUsage = UsageContent.General_Ledger Then

                    ' The key is reset so the message reflects only the files written in this run.
                    _glFileKey = 0

                    ' ProcessGeneralLedger runs first. An ArgumentException from it stops
                    ' ProcessDepositReports from running and is shown to the user instead of being
                    ' thrown.
                    Try
                        ProcessGeneralLedger()
                        ProcessDepositReports()
                        Dim msg As String = "No files have been created"
                        If _glFileKey = 1 Then
                            msg = "General Ledger file was created."
                        ElseIf _glFileKey = 2 Then
                            msg = "Deposit Report  file was created."
                        ElseIf _glFileKey = 3 Then
                            msg = "Both General Ledger and Deposit Report files were created."
                        End If
                        MessageBox.Show(msg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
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
#Region "Process Payroll"

        ''' <summary>
        ''' Runs every check before writing anything, so a single error report can list all problems
        ''' at once. Only if no check failed does it call ProcessPayrollFiles.
        ''' </summary>
        Private Sub ProcessPayroll()

            Try
                Dim timeCardSummary = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId,
                                                                                                              _startDate,
                                                                                                              _endDate)


                ' Skipped cards are removed before the empty check, so a range where every card is
                ' skipped is reported as having no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards",
                                    MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Return
                End If

                'Get employee key for this kindergarten
                Dim empKey = INI_SharedFileHander.RetrieveBaseValue(
                    $"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                ' The employee key setting is read from the region's own section, whose name is
                ' built from PayrollRegionCode. Without it no output can be keyed, so the run
                ' stops with no error file.
                If empKey.Trim.Length = 0 Then
                    MessageBox.Show(
                        $"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.",
                        "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                ElseIf String.Compare(empKey.Trim(), "ZalnevelSSN", True) = 0 Then
                    MessageBox.Show(
                        $"ZalnevelSSN is not a valid 'employeekey' for then PayCor System.{Environment.NewLine}Please change to ZalnevelIDNum or a UDF.",
                        "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' This local copy serves the pay code checks below; the later steps use
                ' _schoolsDict.
                Dim schoolsDict As Dictionary(Of Integer, School) = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary()

                ' 1. check for pay code errors
                Dim datatErrors As Boolean = False

                Dim payCodeName As String
                Dim stPayCode As String
                Dim otPayCode As String
                ' For each summary row, the pay code name is looked up and then mapped through
                ' [STPayCode] and [OTPayCode] using its lower-case form. A missing mapping counts
                ' as an error only when that side has nonzero hours. For example, a row with 8 ST
                ' hours and 0 OT hours needs only an ST mapping. A Paycode or SchoolID missing
                ' from its dictionary throws KeyNotFoundException instead of recording an error.
                For Each timefard As TCSummaryHoursByPayCodeItem In timeCardSummary

                    payCodeName = paycodesDict(timefard.Paycode).PayCodeName.Trim()
                    stPayCode = INI_SharedFileHander.RetrieveBaseValue("[STPayCode]", payCodeName.ToLower(), _iniDictionary).Trim()
                    otPayCode = INI_SharedFileHander.RetrieveBaseValue("[OTPayCode]", payCodeName.ToLower(), _iniDictionary).Trim()

                    If timefard.STHours <> 0 And stPayCode.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(timefard.SchoolID).Code,
                                                                 timefard.PersonName,
                                                                 $"Pay Code ST {payCodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        datatErrors = True
                    End If
                    If timefard.OTHours <> 0 And otPayCode.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(timefard.SchoolID).Code,
                                                                 timefard.PersonName,
                                                                 $"Pay Code OT {payCodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        datatErrors = True
                    End If
                Next


                ' 2. Load PersonID - SSN – Key data
                Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key)
                If String.Compare(empKey.Trim(), "ZalnevelSSN", True) <> 0 Then

                    ' "ZalnevelIDNum" builds keys from person ids. Any other value is passed on as
                    ' the name of the field to read keys from.
                    If String.Compare(empKey.Trim(), "ZalnevelIDNum", True) = 0 Then

                        zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else

                        zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(empKey, timeCardSummary)
                    End If
                    ' A True result means key problems were recorded in _payrollErrorDict.
                    ' Processing goes on so that later checks are recorded too.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(empKey, zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        datatErrors = True
                    End If

                    ' The verify file is optional. If a path is configured but the file does not
                    ' exist, the run stops at once and no error report is written.
                    Dim verifyFilePath = INI_SharedFileHander.RetrieveBaseValue(
                        $"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim()
                    If verifyFilePath.Trim.Length > 0 Then
                        If Not IO.File.Exists(verifyFilePath) Then
                            MessageBox.Show(
                                $"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.",
                                "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If

                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(
                            zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict) Then
                            datatErrors = True
                        End If

                        ' Filled by LoadEmployeeKeyPayrollImportSsnToKeyDictionary from the verify
                        ' file, then compared against the time cards and person keys by
                        ' ValidateUdfFileData.
                        Dim employeeKeyImportSsnToKeyDict As Dictionary(Of String, String) = New Dictionary(Of String, String)
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(employeeKeyImportSsnToKeyDict, verifyFilePath, _payrollErrorDict, empKey) Then
                            datatErrors = True
                        End If

                        If EtlSharedPayrollClass.ValidateUdfFileData(empKey, timeCardSummary, employeeKeyImportSsnToKeyDict, zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict, "-") Then
                            datatErrors = True
                        End If
                    End If

                Else
                    zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(empKey, timeCardSummary)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(
                        zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict) Then
                        datatErrors = True
                    End If

                End If

                ' If any check failed, only the error report is written to _extractFilePath, and
                ' no payroll files are produced.
                If datatErrors Then

                    Dim msg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, msg)

                Else
                    ProcessPayrollFiles(timeCardSummary, zalnevelPersonSsnKeyDict, paycodesDict)


                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Groups hours by school code, then by "employeeKey|outputPayCode", summing duplicates. It
        ''' then writes one CSV per school and a combined summary to _extractFilePath. It relies on
        ''' ProcessPayroll having confirmed a mapping for every nonzero ST or OT pay code.
        ''' </summary>
        Private Sub ProcessPayrollFiles(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                        zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key),
                                        paycodesDict As Dictionary(Of Integer, PayCode))

            Dim payrollSummary As New Text.StringBuilder(1000000)
            Dim tcDetailData As New List(Of String)
            Const STPayCode As String = "[STPayCode]",
                 OTPayCode As String = "[OTPayCode]",
                 EmployeeSkip As String = "[EmployeeSkip]"

            Dim employeeSkipDict As Dictionary(Of String, String) = Nothing
            ' These indexers require both sections to exist in the INI dictionary, or
            ' KeyNotFoundException is thrown. [EmployeeSkip] is optional.
            Dim stCodesDict As Dictionary(Of String, String) = _iniDictionary(STPayCode)
            Dim otCodesDict As Dictionary(Of String, String) = _iniDictionary(OTPayCode)

            If _iniDictionary.ContainsKey(EmployeeSkip) Then employeeSkipDict = _iniDictionary(EmployeeSkip)

            'Align Paycodes with Kinder Pay Objects
            Dim schoolCode As String
            Dim employeeNumber As String
            Dim hrsVariable As HRSPayrollObject
            Dim lastName As String
            Dim firstName As String
            Dim payCode As String
            Dim payrollKey As String

            Dim payrollHrsObjectDict As Dictionary(Of String, Dictionary(Of String, HRSPayrollObject)) = New Dictionary(Of String, Dictionary(Of String, HRSPayrollObject))
            Dim dayFileCount As Integer
            ' Lower-cased before the comparison below, so "True" and "TRUE" both turn the header
            ' on.
            Dim includeHeader As String = INI_SharedFileHander.RetrieveBaseValue("[IncludeHeader]", "header", _iniDictionary).ToLower()

            For Each timeCard As TCSummaryHoursByPayCodeItem In timeCardSummary

                ' see if this employee needs to be skipped.
                If employeeSkipDict IsNot Nothing _
                    AndAlso employeeSkipDict.ContainsKey(zalnevelPersonSsnKeyDict(timeCard.PersonID).Key.Trim.ToLower()) _
                    AndAlso String.Compare(employeeSkipDict(zalnevelPersonSsnKeyDict(timeCard.PersonID).Key.Trim.ToLower()).Trim(), "True", ignoreCase:=True) = 0 Then

                    Continue For
                Else
                    schoolCode = _schoolsDict(timeCard.SchoolID).Code
                    employeeNumber = zalnevelPersonSsnKeyDict(timeCard.PersonID).Key

                    ' PersonName must be "Last, First". A name with no comma leaves only one
                    ' element, and reading name(1) then throws.
                    Dim name = Split(timeCard.PersonName, ",")
                    lastName = name(0).Trim()
                    firstName = name(1).Trim
                    ' Nonzero hours are written, matching the check above, so negative
                    ' adjustments are included.
                    If timeCard.STHours <> 0 Then

                        ' The key joins the employee and the output code. Two rows for employee
                        ' 123 that both map to "REG", with 4 and 3.5 hours, become one line of 7.5
                        ' hours, even if they came from different source pay codes.
                        payCode = stCodesDict(paycodesDict(timeCard.Paycode).PayCodeName.Trim().ToLower)
                        payrollKey = $"{employeeNumber}|{payCode}"
                        hrsVariable = New HRSPayrollObject(employeeNumber, lastName, firstName, payCode, timeCard.STHours)
                        LoadPayrollDictinary(payrollHrsObjectDict, schoolCode, payrollKey, hrsVariable)

                    End If
                    If timeCard.OTHours <> 0 Then

                        payCode = otCodesDict(paycodesDict(timeCard.Paycode).PayCodeName.Trim().ToLower)
                        payrollKey = $"{employeeNumber}|{payCode}"
                        hrsVariable = New HRSPayrollObject(employeeNumber, lastName, firstName, payCode, timeCard.OTHours)
                        LoadPayrollDictinary(payrollHrsObjectDict, schoolCode, payrollKey, hrsVariable)
                    End If

                End If

            Next
            tcDetailData.Sort()
            For Each tcKeyData As KeyValuePair(Of String, Dictionary(Of String, HRSPayrollObject)) In payrollHrsObjectDict
                ' Capacity is only an estimate of about 70 characters per line and does not limit
                ' the content.
                Dim tcData As New Text.StringBuilder(70 * tcKeyData.Value.Count)
                Dim tcSchoolData As New List(Of String)
                payrollSummary.AppendFormat("Payroll Records for School Code {0}{1}", tcKeyData.Key, Environment.NewLine)

                'create return data
                For Each tc As KeyValuePair(Of String, HRSPayrollObject) In tcKeyData.Value
                    ' Each school's lines are sorted as strings, so the order follows employee key
                    ' text rather than numeric value.
                    tcSchoolData.Add(tc.Value.ToString)
                Next
                tcSchoolData.Sort()
                If includeHeader = "true" Then

                    tcData.Append(_header)
                End If
                For Each schoolTc As String In tcSchoolData
                    tcData.Append(schoolTc)
                Next
                ' Each school block in the summary is a heading line, the same text as that
                ' school's file, and two extra line breaks as a separator.
                payrollSummary.AppendFormat("{0}{1}{1}", tcData.ToString(), Environment.NewLine)

                ' The school code is put directly in front of the file name. School "ABC" with
                ' file name "pay.csv" gives folder\ABCpay.csv.
                Dim fileName = $"{_folderName}\{tcKeyData.Key}{_filename}"
                Support.FileHelper.SaveDataToFile(tcData.ToString(), fileName)
                ' Counts only the per-school files; the summary file written next is not included
                ' in the number shown.
                dayFileCount += 1
            Next

            ' Total file
            Support.FileHelper.SaveDataToFile(payrollSummary.ToString, _extractFilePath)

            MessageBox.Show($"Results successfully saved to {dayFileCount} payroll files", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        End Sub

        ''' <summary>
        ''' Reads the verify file line by line. Runs of whitespace become one space, and the line is
        ''' split on commas. Field 0 is the dictionary key and field 1 is its value. Any repeat of
        ''' either is recorded as an error and makes the function return True. Lines with fewer than
        ''' two fields, such as blank lines, are ignored. For example, "123,  E77" becomes "123,
        ''' E77". The dictionary stores " E77" untrimmed, while the duplicate check compares "E77",
        ''' case-sensitively.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
            ' Nothing assigned to a Boolean result is False, so the function returns False unless
            ' a duplicate is found.
            LoadEmployeeKeyPayrollImportSsnToKeyDictionary = Nothing
            Dim empId As String
            Dim lastName As String
            Dim arr() As String
            Dim rx As New Regex("\s+")
            Dim employeeKeyCheckList As List(Of String) = New List(Of String)
            Using sr As New IO.StreamReader(filePath)
                Try
                    While sr.Peek <> -1


                        arr = Split(rx.Replace(sr.ReadLine(), " "), ",")
                        If arr.Length > 1 Then
                            empId = arr(0)
                            lastName = arr(1)
                            If Not importSsnKeyDictionary.ContainsKey(empId) Then
                                importSsnKeyDictionary.Add(empId, lastName)
                            Else
                                LoadEmployeeKeyPayrollImportSsnToKeyDictionary = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, empId, lastName, $"The SSN {empId} is duplicated in CorporateV10.txt file.", errorDict)
                            End If
                            If employeeKeyCheckList.Contains(lastName.Trim()) Then
                                LoadEmployeeKeyPayrollImportSsnToKeyDictionary = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, empId, lastName, $"{employeeKey} {lastName} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                employeeKeyCheckList.Add(lastName.Trim())
                            End If
                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    sr.Close()
                End Try

            End Using
            Return LoadEmployeeKeyPayrollImportSsnToKeyDictionary
        End Function

        ''' <summary>
        ''' Creates a school's bucket the first time its code is seen. For a repeated key, only the
        ''' hours are added to the stored object, so the names from the first row are kept and the
        ''' new object is discarded.
        ''' </summary>
        Private Sub LoadPayrollDictinary(schoolTcDictionary As Dictionary(Of String, Dictionary(Of String, HRSPayrollObject)), schoolCode As String, key As String, hrsPayrollObject As HRSPayrollObject)

            If Not schoolTcDictionary.ContainsKey(schoolCode) Then
                schoolTcDictionary.Add(schoolCode, New Dictionary(Of String, HRSPayrollObject))
            End If
            If schoolTcDictionary(schoolCode).ContainsKey(key) Then
                schoolTcDictionary(schoolCode)(key).Hours += hrsPayrollObject.Hours
            Else
                schoolTcDictionary(schoolCode).Add(key, hrsPayrollObject)
            End If

        End Sub

#End Region
#Region "ProcessGeneralLedger"

        ''' <summary>
        ''' Writes one CSV line per run of rows with the same account, school and region, giving the
        ''' net debit and credit. The file is always saved and counted, so with no rows it still
        ''' holds the header line, and the message still reports a GL file.
        ''' </summary>
        Private Sub ProcessGeneralLedger()

            Try
                Dim gLJournalSummaryData As List(Of GLJournalSummaryInfo) = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim gLJournalSummaryText As New Text.StringBuilder(1000000)

                Dim crossRefDictionary As Dictionary(Of String, String)
                ' The cross-reference section is optional. Its keys are lower-case source account
                ' numbers, and its values replace the account only on output lines.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    crossRefDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    crossRefDictionary = New Dictionary(Of String, String)
                End If

                Dim debitAmount As Decimal = 0.00
                Dim creditAmount As Decimal = 0.00
                Dim lastRegionCode As String = String.Empty
                Dim lastSchoolCode As String = String.Empty
                Dim lastGlAccount As String = String.Empty
                Dim lastDescription As String = String.Empty
                Dim rowProcessed As Boolean = False


                gLJournalSummaryText.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{6}{5}{7}", "Region Code", "School Code", "GL Number", "Description", "Debits", "Credits", ",", Environment.NewLine)
                For Each row As GLJournalSummaryInfo In gLJournalSummaryData
                    ' Rows are grouped by runs of the same GL account, compared ignoring case, region
                    ' and school, so the data must arrive ordered by account. A change of account,
                    ' school or region writes out the totals of the run before it. Description comes
                    ' from the last row of that run.
                    If Not String.IsNullOrEmpty(lastGlAccount) AndAlso (String.Compare(row.GlAccountNumber, lastGlAccount, ignoreCase:=True) <> 0 OrElse row.SchoolCode <> lastSchoolCode OrElse row.RegionCode <> lastRegionCode) Then
                        ' The cross-reference is applied only when a run is written. Grouping
                        ' compares the raw account numbers from the data.
                        If crossRefDictionary.ContainsKey(lastGlAccount.ToLower()) Then lastGlAccount = crossRefDictionary(lastGlAccount.ToLower())

                        ' A negative total is moved to the other side as a positive amount. For
                        ' example, debits of 100 with credits of -30 are written as debit 130 and
                        ' credit 0.
                        If creditAmount < 0 Then
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = 0.00
                        ElseIf debitAmount < 0 Then
                            creditAmount += Math.Abs(debitAmount)
                            debitAmount = 0.00
                        End If
                        ' Runs whose totals net to zero on both sides are left out of the file.
                        If creditAmount <> 0 OrElse debitAmount <> 0 Then
                            ' The format pads to 16 digits before the decimal point, so 130 is
                            ' written as 0000000000000130.00. Only the description is passed
                            ' through CsvField.
                            gLJournalSummaryText.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{6}{5}{7}", lastRegionCode, lastSchoolCode, lastGlAccount, FileHelper.CsvField(lastDescription), debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), ",", Environment.NewLine)

                        End If
                        debitAmount = 0.00
                        creditAmount = 0.00
                    End If

                    lastGlAccount = row.GlAccountNumber
                    lastDescription = row.GlDescription.Trim
                    lastRegionCode = row.RegionCode
                    lastSchoolCode = row.SchoolCode

                    If row.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitAmount += row.Amount
                    Else
                        creditAmount += row.Amount
                    End If
                    rowProcessed = True
                Next
                ' The loop writes a run only when the next run begins, so the last run is written
                ' here. rowProcessed prevents a line being written when there was no data.
                If rowProcessed Then
                    If crossRefDictionary.ContainsKey(lastGlAccount.ToLower()) Then
                        lastGlAccount = crossRefDictionary(lastGlAccount.ToLower())
                    End If
                    If creditAmount < 0 Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0.00
                    ElseIf debitAmount < 0 Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0.00
                    End If

                    If creditAmount <> 0 OrElse debitAmount <> 0 Then
                        gLJournalSummaryText.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{6}{5}{7}", lastRegionCode, lastSchoolCode, lastGlAccount, FileHelper.CsvField(lastDescription), debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), ",", Environment.NewLine)

                    End If
                End If

                Dim fileName = $"{_folderName}\GL{_filename}"
                FileHelper.SaveDataToFile(gLJournalSummaryText.ToString(), fileName)
                _glFileKey += 1

            Catch ex As Exception
                Throw
            End Try

        End Sub
        ''' <summary>
        ''' Writes one line per deposit row without grouping. Cross-referencing works the same way
        ''' as in the GL file.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim gLDepositReportSummaryData As List(Of GLDepositReportSummaryInfo) = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

                Dim gLDepositReportSummaryText As New Text.StringBuilder(1000000)
                Dim crossRefDictionary As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    crossRefDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    crossRefDictionary = New Dictionary(Of String, String)
                End If
                Dim crossRefGlAccount As String

                gLDepositReportSummaryText.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{8}{7}{9}", "Region Code", "School Code", "GL Number", "Description", "Post Date", "Deposit Number", "Amount", "TE Batch", ",", Environment.NewLine)
                For Each row As GLDepositReportSummaryInfo In gLDepositReportSummaryData
                    crossRefGlAccount = row.GlAccountNumber
                    If crossRefDictionary.ContainsKey(row.GlAccountNumber.ToLower()) Then crossRefGlAccount = crossRefDictionary(row.GlAccountNumber.ToLower())
                    ' Post dates are written as a two-digit day, an abbreviated month name and a
                    ' four-digit year. Only the description goes through CsvField.
                    gLDepositReportSummaryText.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{8}{7}{9}", row.RegionCode, row.SchoolCode, crossRefGlAccount, FileHelper.CsvField(row.Description), row.PostDate.ToString("dd MMM yyyy"), row.SchoolDepositNumber, row.Amount, row.IsTEBatch, ",", Environment.NewLine)
                Next

                Dim fileName = $"{_folderName}\DR{_filename}"
                FileHelper.SaveDataToFile(gLDepositReportSummaryText.ToString(), fileName)
                ' Adding 2 rather than 1 keeps the deposit file distinguishable from the GL file
                ' in the completion message.
                _glFileKey += 2

            Catch ex As Exception
                Throw
            End Try
        End Sub
#End Region
#End Region
    End Class
End Namespace
