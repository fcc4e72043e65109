Imports System.IO
Imports System.Text
Imports System.ComponentModel
Imports CorporateV10.Support
Imports CorporateV10.Data

Namespace BusinessLayer.Center
    ''' <summary>
    ''' Builds payroll, GL journal and deposit export files for one region and date range, using
    ''' settings from the INI dictionary.
    ''' </summary>
    Friend NotInheritable Class Center4489862269
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _targetUsage As Support.UsageContent
        Private ReadOnly _regionId As Integer
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private _endDate As Date = #1/1/1900#
        Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
        Private _payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))
        Private _schoolsDict As Dictionary(Of Integer, School)
        Private _workareaDict As Dictionary(Of Integer, WorkArea)
        Private _outputDataSB As StringBuilder

        Public Sub New()

        End Sub

        Public Sub New(ByVal folder As String, ByVal filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                ' Any folder or file name given here becomes the extract path. Payroll writes to
                ' it directly, and both payroll error reports name it. The general-ledger files
                ' are derived from it.
                _extractFilePath = $"{_folderName}\{_filename}"
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                ' School details are loaded once here. Payroll looks up school codes by SchoolID
                ' throughout the run.
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

            Catch ex As Exception
                Throw
            End Try
        End Sub
        Public Sub ProcessExtract()
            Try
                ' This is only an initial capacity; the builder grows as needed.
                _outputDataSB = New StringBuilder(1000000)

                Dim exportConfirmationMessage As String = "Results successfully saved to "

                ' Only Payroll and General_Ledger do anything. Payroll saves its own file. Any
                ' other usage returns without output.
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' GetFullPath resolves a relative folder against the current directory. The
                    ' file name is then removed to leave the folder part.
                    Dim basePath As String = IO.Path.GetFullPath(_extractFilePath).Replace(_filename, "")

                    ' Every dot in the name becomes "_GL.", so "export.txt" becomes
                    ' "export_GL.txt"; a name with no dot gets the suffix at the end.
                    Dim filePath As String = basePath & If(_filename.Contains("."), _filename.Replace(".", "_GL."), _filename & "_GL")
                    If Not FileHelper.SaveDataToFile(_outputDataSB.ToString, filePath) Then
                        MessageBox.Show($"Attempt to save file to {filePath} has failed.", "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' Returning here skips the deposit file and leaves the ledger posting
                        ' limit unchanged. A failed save can be rerun for the same range.
                        Return
                    End If
                    exportConfirmationMessage &= $"{filePath} and "

                    ' A fresh builder keeps journal lines out of the deposit file.
                    _outputDataSB = New StringBuilder(1000000)
                    ProcessDepositReports()
                    filePath = basePath & If(_filename.Contains("."), _filename.Replace(".", "_DR."), _filename & "_DR")
                    If Not FileHelper.SaveDataToFile(_outputDataSB.ToString, filePath) Then
                        MessageBox.Show($"Attempt to save file to {filePath} has failed.", "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If
                    exportConfirmationMessage &= filePath

                    ' This is reached only after both files are saved. The posting limit is then
                    ' set to the day after the end date, so an end date on the last day of a month
                    ' posts the first of the next month.
                    MessageBox.Show(exportConfirmationMessage, "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    ' Post to the ~.INI file
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub
        ''' <summary>
        ''' Builds the GL journal file. Summary rows are combined into one line per company number,
        ''' account and school, with debit and credit types netted.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                Dim timeCardsSummarized As List(Of GLJournalSummaryInfo) = CorporateV10.Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim glAcctCrossRefDict As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAcctCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glAcctCrossRefDict = New Dictionary(Of String, String)
                End If
                Dim debitAmt As Decimal = 0
                Dim creditAmt As Decimal = 0
                Dim lastGlAcct As String = String.Empty
                Dim rowFound As Boolean = False
                Dim gltype As Integer
                Dim amt As Decimal
                Dim description As String = String.Empty
                Dim companyCode As String = String.Empty
                Dim lastCompanyCode As String = String.Empty

                ' Rows are merged only while consecutive rows share the same key, so rows must
                ' arrive ordered by that key. A key that reappears later produces a second journal
                ' line.
                For Each glEntry In timeCardsSummarized
                    Dim companyNumber As String = INI_SharedFileHander.RetrieveBaseValue("[CompanyNumber]", glEntry.SchoolCode.ToLower, _iniDictionary).Trim
                    If companyNumber.Trim.Length = 0 Then
                        ' A missing company number aborts the whole run before any file is saved,
                        ' and the posting limit is not advanced.
                        Throw New ArgumentException($"Missing Company Number for school {glEntry.SchoolCode} ")
                    End If
                    companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", glEntry.SchoolCode.ToLower, _iniDictionary).Trim
                    If companyCode.Trim.Length = 0 Then
                        Throw New ArgumentException($"Missing Company Code for school {glEntry.SchoolCode} ")
                    End If

                    Dim schoolCode As String = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", glEntry.SchoolCode.ToLower, _iniDictionary).Trim
                    If schoolCode.Trim.Length = 0 Then
                        ' A blank [SchoolCode] entry falls back to the database school code.
                        schoolCode = glEntry.SchoolCode
                    End If
                    ' For example, company number 12, account 4000 and school ABC give
                    ' "12-4000-ABC". The cross-reference lookup uses "12-4000-abc".
                    Dim keyTemp As String = $"{companyNumber}-{glEntry.GlAccountNumber}-{schoolCode}"

                    ' The comparison is case-sensitive, so keys differing only in case form
                    ' separate groups. The cross-reference lookup lowercases keys, so both groups
                    ' can still map to the same account.
                    If Not String.IsNullOrEmpty(lastGlAcct) AndAlso String.Compare(keyTemp, lastGlAcct, False) <> 0 Then

                        If glAcctCrossRefDict.ContainsKey(lastGlAcct.ToLower) Then
                            ' The cross-reference is optional. An account key without an entry is
                            ' written as built.
                            lastGlAcct = glAcctCrossRefDict(lastGlAcct.ToLower)
                        End If
                        ' if the value is negative, need to reverse sides
                        ' Is the Debit side negative
                        If debitAmt < 0 Then
                            ' A negative total is moved to the opposite side as a positive amount,
                            ' so at most one side stays non-zero for the sign logic below.
                            creditAmt += System.Math.Abs(debitAmt)
                            debitAmt = 0
                        ElseIf creditAmt < 0 Then
                            debitAmt += Math.Abs(creditAmt)
                            creditAmt = 0
                        End If
                        ' The result is that debits are written negative and credits positive. A
                        ' credit-type group totalling 150 is written as 150. A debit group of 200
                        ' is written as -200. A debit group of -50 is flipped to credit 50 and
                        ' written as 50.
                        If gltype = -1 Then
                            If creditAmt > 0 Then
                                amt = creditAmt * -1
                            Else
                                amt = debitAmt
                            End If
                        Else
                            If debitAmt > 0 Then
                                amt = debitAmt
                            Else
                                amt = creditAmt * -1
                            End If
                        End If
                        ' The final negation sets the output sign convention. Removing it inverts
                        ' every journal amount.
                        amt *= -1
                        ' Groups that net to zero produce no journal line.
                        If debitAmt <> 0 OrElse creditAmt <> 0 Then
                            ' Fields are tab-separated: company code, end date as yyyyMMdd,
                            ' account, amount with two decimals, description, and the literal
                            ' "Zalnevel".
                            _outputDataSB.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{6}", lastCompanyCode, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), lastGlAcct, amt.ToString("#0.00"), description, "Zalnevel", Environment.NewLine, vbTab)
                        End If

                        debitAmt = 0
                        creditAmt = 0
                    End If

                    gltype = glEntry.GlaccountType
                    ' This resets the key to the raw company-account-school value, replacing any
                    ' cross-referenced account set above. Grouping therefore always compares
                    ' untranslated keys.
                    lastGlAcct = keyTemp
                    lastCompanyCode = companyCode
                    description = glEntry.GlDescription
                    If glEntry.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        creditAmt += glEntry.Amount
                    Else
                        debitAmt += glEntry.Amount
                    End If

                    rowFound = True
                Next glEntry

                ' The loop writes a group only when the key changes, so the last group is written
                ' here. An empty result writes nothing, and an empty GL file is still saved.
                If rowFound Then
                    If glAcctCrossRefDict.ContainsKey(lastGlAcct.ToLower) Then
                        lastGlAcct = glAcctCrossRefDict(lastGlAcct.ToLower)
                    End If
                    ' if the value is negative, need to reverse sides
                    ' Is the Debit side negative
                    If debitAmt < 0 Then
                        creditAmt += Math.Abs(debitAmt)
                        debitAmt = 0
                    ElseIf creditAmt < 0 Then
                        debitAmt += Math.Abs(creditAmt)
                        creditAmt = 0
                    End If
                    If gltype = -1 Then
                        If creditAmt > 0 Then
                            amt = creditAmt * -1
                        Else
                            amt = debitAmt
                        End If
                    Else
                        If debitAmt > 0 Then
                            amt = debitAmt
                        Else
                            amt = creditAmt * -1
                        End If
                    End If
                    amt *= -1
                    If debitAmt <> 0 OrElse creditAmt <> 0 Then
                        _outputDataSB.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{6}", companyCode, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), lastGlAcct, amt.ToString("#0.00"), description, "Zalnevel", Environment.NewLine, vbTab)
                    End If

                End If


            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Builds the deposit file with one line per summary row and no grouping.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim timeCardsSummarized As List(Of GLDepositReportSummaryInfo) = CorporateV10.Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim glAcctCrossRefDict As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAcctCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glAcctCrossRefDict = New Dictionary(Of String, String)
                End If
                Dim chekbookCrossRefDict As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[CheckBookCrossRef]") AndAlso _iniDictionary("[CheckBookCrossRef]").Count > 0 Then
                    chekbookCrossRefDict = _iniDictionary("[CheckBookCrossRef]")
                Else
                    chekbookCrossRefDict = New Dictionary(Of String, String)
                End If
                ' The sequence number starts at 1 and counts written rows within this file.
                Dim rowCount As Integer = 1

                For Each entry In timeCardsSummarized
                    Dim companyNumber As String = INI_SharedFileHander.RetrieveBaseValue("[CompanyNumber]", entry.SchoolCode.ToLower, _iniDictionary).Trim
                    If companyNumber.Trim.Length = 0 Then
                        Throw New ArgumentException($"Missing Company Number for school {entry.SchoolCode} ")
                    End If

                    Dim companyCode As String = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", entry.SchoolCode.ToLower, _iniDictionary).Trim
                    If companyCode.Trim.Length = 0 Then
                        Throw New ArgumentException($"Missing Company Code for school {entry.SchoolCode} ")
                    End If

                    Dim schoolCode As String = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", entry.SchoolCode.ToLower, _iniDictionary).Trim
                    If schoolCode.Trim.Length = 0 Then
                        schoolCode = entry.SchoolCode
                    End If

                    Dim accountKey As String = $"{companyNumber}-{entry.GlAccountNumber}-{schoolCode}"
                    If glAcctCrossRefDict.ContainsKey(accountKey.ToLower) Then
                        accountKey = glAcctCrossRefDict(accountKey.ToLower)
                    End If

                    Dim checkBookCrossRef As String = $"{entry.Description}|{companyCode}"
                    If chekbookCrossRefDict.ContainsKey(checkBookCrossRef.ToLower) Then
                        checkBookCrossRef = chekbookCrossRefDict(checkBookCrossRef.ToLower)
                    Else
                        ' A checkbook cross-reference is required for every row, unlike the GL
                        ' account cross-reference. The key is the lowercased "description|company
                        ' code".
                        Throw New ArgumentException($"Missing [CheckBookCrossRef] for {checkBookCrossRef} in CorporateV10.Txt.  Please correct and try again.")
                    End If

                    ' There are ten tab-separated fields. A zero amount is written as "Increase
                    ' Adjustment". The amount uses default decimal formatting, not the two-decimal
                    ' format of the journal.
                    _outputDataSB.AppendFormat("{0}{11}{1}{11}{2}{11}{3}{11}{4}{11}{5}{11}{6}{11}{7}{11}{8}{11}{9}{10}", companyCode, rowCount, "Enter Transaction", IIf(entry.Amount >= 0, "Increase Adjustment", "Decrease Adjustment"), checkBookCrossRef, entry.Comment, entry.PostDate.Year.ToString("0000") & entry.PostDate.Month.ToString("00") & entry.PostDate.Day.ToString("00"), entry.Amount, $"{schoolCode}-{entry.SchoolDepositNumber}", accountKey, Environment.NewLine, vbTab)

                    rowCount += 1
                Next entry

            Catch ex As Exception
                Throw
            End Try
        End Sub

#Region "Building of Payroll Extract File"

        ''' <summary>
        ''' Every check below only records errors and sets skipFile, so a single run reports all
        ''' problems. Only the employee key check and a missing verify file abort immediately.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = CorporateV10.Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)
                ' Skip-flagged cards are removed before the empty check, so a range holding only
                ' skipped cards reports no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
                ' are there any Time cards in the specified date range
                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' Validate Protected Data from exported records.

                ' Check Employee Key required fields are supplied in CorporateV10.Txt.
                Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                ' A blank employee key stops the run before any pay code checks are made.
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' We will need the Pay Codes for not only the Codes, but the name and what state of OT the Code is
                Dim paycodeDict As Dictionary(Of Integer, PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary

                ' It is possible for a school to have a Paycode that is not Included in our Corporate.Txt for its region.
                Dim skipFile As Boolean = False
                For Each timeCardSummaryRow In timeCardSummary
                    ' Every pay code on a time card must exist in the pay code dictionary, or the
                    ' lookup throws KeyNotFoundException.
                    Dim checkPaycode As String = paycodeDict(timeCardSummaryRow.Paycode).PayCodeName.Trim
                    Dim checkPaycodeAsST As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", checkPaycode.ToLower, _iniDictionary).Trim
                    Dim checkPaycodeAsOT As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", checkPaycode.ToLower, _iniDictionary).Trim
                    ' is the paycode in the .INI either as ST or OT
                    If timeCardSummaryRow.STHours <> 0 And checkPaycodeAsST.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummaryRow.SchoolID).Code, timeCardSummaryRow.PersonName, $"Pay Code ST {checkPaycode} is not in the CorporateV10.txt", _payrollErrorDict)
                        skipFile = True
                    ElseIf timeCardSummaryRow.STHours <> 0 And checkPaycodeAsST.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummaryRow.SchoolID).Code, timeCardSummaryRow.PersonName, $"Pay Code ST {checkPaycode} is greater than two characters in the CorporateV10.txt", _payrollErrorDict)
                        skipFile = True
                    End If

                    ' is the paycode in the .INI either as ST or OT
                    If timeCardSummaryRow.OTHours <> 0 And checkPaycodeAsOT.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummaryRow.SchoolID).Code, timeCardSummaryRow.PersonName, $"Pay Code OT {checkPaycode} is not in the CorporateV10.txt", _payrollErrorDict)
                        skipFile = True
                    ElseIf timeCardSummaryRow.OTHours <> 0 And checkPaycodeAsOT.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCardSummaryRow.SchoolID).Code, timeCardSummaryRow.PersonName, $"Pay Code OT {checkPaycode} is greater than two characters in the CorporateV10.txt", _payrollErrorDict)
                        skipFile = True
                    End If
                Next
                Dim verifyFilePathProvided As Boolean = False
                Dim personIdSsnKeyDict As Dictionary(Of Integer, SSN_Key)
                ' Pay code errors stop processing before any employee key or SSN checks run.
                If skipFile Then
                    Dim message As String = $"Errors have been discovered which prevent further processing of Time Card from Zalnevel due to missing Pay Code Information.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, message)
                    Exit Sub
                ElseIf String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    ' If employee key is not "ZalnevelSSN" check for the presence of both the VerifyFilePath and the UDF field identified in the employee key.
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        ' Initilize the PersonIdSsnudfDict directly form the TC_Person database table if the employee key is IDNum.
                        personIdSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        ' Initilize the PersonIdSsnudfDict directly form the TC_PersonUdf table if the employee key is UDF.
                        personIdSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                    End If
                    ' This is set for every key other than ZalnevelSSN, even without a verify file
                    ' path. Output records then carry the key instead of the SSN.
                    verifyFilePathProvided = True
                    ' Because the VerifyFilePath has been provided, verify that the employee key SSN and the SSN from Zalnevel match. This also dilineates missing UDF. UdfKey, and VerifyKey information
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personIdSsnKeyDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        skipFile = True
                    End If

                    ' verifying the UDF file path has been provided
                    Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                    ' A blank verify path skips the verify-file checks entirely. A path that is
                    ' set but missing aborts the run.
                    If verifyFilePath.Trim.Length > 0 Then
                        ' Verify the Verify file exists
                        If Not File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If


                        ' Validate the Zalnevel Data inportant proir to comparison to the Verify File Data
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnKeyDict, _schoolsDict, _payrollErrorDict) Then
                            skipFile = True
                        End If

                        ' Load the EmployeeKey Verfify File Data
                        Dim employeeKeyPayrollImportSsnToKeyDictionary As New Dictionary(Of String, String) ' Key is the SSN and Value is the Key
                        ' Load any npt validated data in the data file
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(employeeKeyPayrollImportSsnToKeyDictionary, verifyFilePath, _payrollErrorDict, employeeKey) Then
                            skipFile = True
                        End If

                        ' Validate date is the strucrure precedint importand Exporrt
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, employeeKeyPayrollImportSsnToKeyDictionary, personIdSsnKeyDict, _schoolsDict, _payrollErrorDict, "none") Then
                            skipFile = True
                        End If
                    End If

                Else
                    ' When the Employee Key is ZalnevelSSN, load the ssnUdf Dictionary directly form the TC_SSN table
                    personIdSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)

                    ' Validate the data in the Zalnevel Data structure
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnKeyDict, _schoolsDict, _payrollErrorDict) Then
                        skipFile = True
                    End If
                End If

                ' If any errors in data, write errors to screen and exit.
                If skipFile Then
                    ' The error list is sent to the extract path, where the payroll file would
                    ' otherwise be written.
                    Dim message As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, message)

                    Exit Sub
                End If

                ' Export file now
                BuildPayrollOutputFile(timeCardSummary, paycodeDict, personIdSsnKeyDict, verifyFilePathProvided)

                If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reads the verify file into SSN-to-key pairs. Returns True when any SSN or key appears
        ''' twice. The first occurrence of a duplicate SSN is kept.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), ByVal filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), ByVal employeeKey As String) As Boolean
            Dim errorInData As Boolean
            Dim reg As New System.Text.RegularExpressions.Regex("\s+")
            Dim employeeKeyImportData As String
            Dim employeeId As String
            Dim employeeIdList As New List(Of String)
            Using sr As New StreamReader(filePath)
                Try
                    While sr.Peek <> -1
                        ' Runs of whitespace collapse to one space and the line is trimmed
                        ' before splitting, so " 123 ABC" gives "123", "ABC".
                        Dim lineText() As String = Split(reg.Replace(sr.ReadLine, " ").Trim, " ")
                        ' Lines with fewer than two tokens are ignored. Tokens after the second
                        ' are dropped.
                        If lineText.Length >= 2 Then
                            employeeId = lineText(0)
                            employeeKeyImportData = lineText(1)


                            If importSsnKeyDictionary.ContainsKey(employeeId) Then ' Test for the presence of duplicate employee Id keys in the Verify File data
                                errorInData = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, employeeId, employeeKeyImportData, $"The SSN {employeeId} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(employeeId, employeeKeyImportData)
                            End If


                            ' The key is checked for duplicates on its own, so one line can record
                            ' both a duplicate-SSN and a duplicate-key error.
                            If employeeIdList.Contains(employeeKeyImportData.Trim) Then ' Test for the presence of duplicate employee keys in the Verify File data
                                errorInData = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, employeeId, employeeKeyImportData, $"{employeeKey} {employeeKeyImportData} is duplicated in CorporateV10.txt file.", errorDict)

                            Else ' add the employee Id to the EmployeeId list for
                                employeeIdList.Add(employeeKeyImportData.Trim)
                            End If

                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    sr.Close()
                End Try
            End Using
            Return errorInData
        End Function
        ''' <summary>
        ''' Build the output file for the Zalnevel records
        ''' </summary>
        ''' <param name="timeCardSummary"></param>
        ''' <param name="paycodesDict"></param>
        ''' <param name="personSsnudfDict"></param>
        ''' <param name="useUdf"></param>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByVal useUdf As Boolean)
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' The 2 primary variable for if the year of the pay code is "ST" or OT"
            Dim paycodeName As String
            Dim paycodeInSt As String
            Dim paycodeInOt As String
            Dim companyCode As String
            Dim schoolCode As String
            Dim combinedKeyToStoreIn As String
            Dim timeCardSummaryCombinedRecordsDictionary As New Dictionary(Of String, TCSummaryHoursByPayCodeItem) ' Created by for combining records as necessary
            Dim useWorkArea As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "useworkarea", _iniDictionary).Trim
            ' The "true" comparison ignores case. Any other value, including blank, uses the
            ' [SchoolCode] mapping.
            If String.Compare(useWorkArea, "true", True) = 0 Then
                _workareaDict = CorporateV10.Data.Collections.WorkAreas.GetWorkAreaDictionary
            End If

            ' create the combined list to put into a list in to finaly be sorted in to the output file in order
            For Each timeCardSummaryRow In timeCardSummary
                paycodeName = paycodesDict(timeCardSummaryRow.Paycode).PayCodeName.Trim
                ' Determining pay codes associated key
                paycodeInSt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName.ToLower, _iniDictionary).Trim
                paycodeInOt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName.ToLower, _iniDictionary).Trim
                ' Get what the specific associated company code is for file output
                companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", _schoolsDict(timeCardSummaryRow.SchoolID).Code.ToLower, _iniDictionary).Trim
                ' If the companyCode is undefined, then terminate the process and obviously update the CorporateV10.txt
                If companyCode.Trim.Length = 0 Then
                    Throw New ArgumentException($"Missing Company Code for school {_schoolsDict(timeCardSummaryRow.SchoolID).Code.ToLower} ")
                End If
                If String.Compare(useWorkArea, "true", True) = 0 Then
                    ' Work area names must have at least three characters, or Substring throws.
                    schoolCode = Strings.Left(_workareaDict(timeCardSummaryRow.WorkArea).WorkAreaName, 3)
                Else
                    ' Get what the specific associated school code is for file output
                    schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(timeCardSummaryRow.SchoolID).Code.ToLower, _iniDictionary).Trim
                    ' If the schoolCode is blank, we use the school code from the database
                    If schoolCode.Trim.Length = 0 Then
                        schoolCode = _schoolsDict(timeCardSummaryRow.SchoolID).Code
                    End If
                End If

                ' Rows are combined per employee ID, school code and pay code. ST and OT hours of
                ' one row can go to two different combined entries.
                If useUdf Then
                    If timeCardSummaryRow.STHours <> 0 Then
                        ' Create the combined key for the security of having none duplicated keys to put this record in to, combined with SSN, Company, School, and the St Pay Code
                        combinedKeyToStoreIn = $"{personSsnudfDict(timeCardSummaryRow.PersonID).Key} {schoolCode} {paycodeInSt}"
                        ' if the Combined key exist, then add St Hours with the combined records, else if the combined key does not exist add it with the St record
                        If timeCardSummaryCombinedRecordsDictionary.ContainsKey(combinedKeyToStoreIn) Then
                            timeCardSummaryCombinedRecordsDictionary(combinedKeyToStoreIn).STHours += timeCardSummaryRow.STHours
                        Else
                            timeCardSummaryCombinedRecordsDictionary.Add(combinedKeyToStoreIn, timeCardSummaryRow)
                        End If
                    End If

                    If timeCardSummaryRow.OTHours <> 0 Then
                        ' Create the combined key for the security of having none duplicated keys to put this record in to, combined with SSN, Company, School, and the ot Pay Code
                        combinedKeyToStoreIn = $"{personSsnudfDict(timeCardSummaryRow.PersonID).Key} {schoolCode} {paycodeInOt}"
                        ' if the Combined key exist, then add ot Hours with the combined records, else if the combined key does not exist add it with the Ot record
                        If timeCardSummaryCombinedRecordsDictionary.ContainsKey(combinedKeyToStoreIn) Then
                            timeCardSummaryCombinedRecordsDictionary(combinedKeyToStoreIn).OTHours += timeCardSummaryRow.OTHours
                        Else
                            timeCardSummaryCombinedRecordsDictionary.Add(combinedKeyToStoreIn, timeCardSummaryRow)
                        End If
                    End If
                Else
                    If timeCardSummaryRow.STHours <> 0 Then
                        ' Create the combined key for the security of having none duplicated keys to put this record in to, combined with SSN, Company, School, and the St Pay Code
                        combinedKeyToStoreIn = $"{personSsnudfDict(timeCardSummaryRow.PersonID).SSN} {schoolCode} {paycodeInSt}"
                        ' if the Combined key exist, then add St Hours with the combined records, else if the combined key does not exist add it with the St record
                        If timeCardSummaryCombinedRecordsDictionary.ContainsKey(combinedKeyToStoreIn) Then
                            timeCardSummaryCombinedRecordsDictionary(combinedKeyToStoreIn).STHours += timeCardSummaryRow.STHours
                        Else
                            timeCardSummaryCombinedRecordsDictionary.Add(combinedKeyToStoreIn, timeCardSummaryRow)
                        End If
                    End If

                    If timeCardSummaryRow.OTHours <> 0 Then
                        ' Create the combined key for the security of having none duplicated keys to put this record in to, combined with SSN, Company, School, and the ot Pay Code
                        combinedKeyToStoreIn = $"{personSsnudfDict(timeCardSummaryRow.PersonID).SSN} {schoolCode} {paycodeInOt}"
                        ' if the Combined key exist, then add ot Hours with the combined records, else if the combined key does not exist add it with the Ot record
                        If timeCardSummaryCombinedRecordsDictionary.ContainsKey(combinedKeyToStoreIn) Then
                            timeCardSummaryCombinedRecordsDictionary(combinedKeyToStoreIn).OTHours += timeCardSummaryRow.OTHours
                        Else
                            timeCardSummaryCombinedRecordsDictionary.Add(combinedKeyToStoreIn, timeCardSummaryRow)
                        End If
                    End If
                End If
            Next

            ' declare a list of the type "String" in order to sort it for proper order in file export
            Dim combinedKeysList As New List(Of String)

            ' for each KVP in the combined dictionary add it to the list of string to be sorted
            For Each kvp In timeCardSummaryCombinedRecordsDictionary
                combinedKeysList.Add(kvp.Key)
            Next
            ' sort the list
            combinedKeysList.Sort()
            ' Each payroll record is fixed width. The fields are: "01C901" left-aligned in 7,
            ' company code left-aligned in 5, the end date as eight digits, the employee ID
            ' right-aligned in 30, 4 spaces, the pay code left-aligned in 2, hours in 15, "#", "0"
            ' right-aligned in 22, 5 spaces, and the school code left-aligned in 28. That totals
            ' 127 characters before the newline. Alignment pads but never truncates, so an
            ' overlong value shifts every later column.
            Dim combinedTimeCardRow As TCSummaryHoursByPayCodeItem

            ' for each entry in the sorted by SSN, Company Code, then school code
            For Each combinedKeyString In combinedKeysList
                ' if the combined record exists for this key
                If timeCardSummaryCombinedRecordsDictionary.ContainsKey(combinedKeyString) Then
                    ' fetch the record with the corresponding key and the set the variable to the record
                    combinedTimeCardRow = timeCardSummaryCombinedRecordsDictionary(combinedKeyString)
                    ' Pay code, company and school are recomputed from the stored row. The third
                    ' space-separated token of the key decides between the ST and OT line, so IDs
                    ' and school codes must not contain spaces.
                    paycodeName = paycodesDict(combinedTimeCardRow.Paycode).PayCodeName.Trim
                    ' Determining pay codes associated key
                    paycodeInSt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName.ToLower, _iniDictionary).Trim
                    paycodeInOt = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName.ToLower, _iniDictionary).Trim
                    ' Get what the specific associated company code is for file output
                    companyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", _schoolsDict(combinedTimeCardRow.SchoolID).Code.ToLower, _iniDictionary).Trim
                    ' If the companyCode is undefined, then terminate the process and obviously update the CorporateV10.txt
                    If companyCode.Trim.Length = 0 Then
                        Throw New ArgumentException($"Missing Company Code for school {_schoolsDict(combinedTimeCardRow.SchoolID).Code.ToLower} ")
                    End If
                    If String.Compare(useWorkArea, "true", True) = 0 Then
                        schoolCode = Strings.Left(_workareaDict(combinedTimeCardRow.WorkArea).WorkAreaName, 3)
                    Else
                        ' Get what the specific associated school code is for file output
                        schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(combinedTimeCardRow.SchoolID).Code.ToLower, _iniDictionary).Trim
                        ' If the schoolCode is blank, we use the school code from the database
                        If schoolCode.Trim.Length = 0 Then
                            schoolCode = _schoolsDict(combinedTimeCardRow.SchoolID).Code
                        End If
                    End If
                    ' If this line (one row for the St pay code in an SSN and a Company Code) contains the St Pay code Do this
                    If String.Compare(combinedKeyString.Substring(combinedKeyString.LastIndexOf(" "c) + 1).Trim, paycodeInSt, True) = 0 Then
                        ' if the paycode belongs to "St" 
                        _outputDataSB.AppendFormat("{0,-7}{1,-5}{2,8}{3,30}{8,4}{4,-2}{5}{6,1}{7,22}{8,5}{9,-28}{10}", "01C901", companyCode, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), IIf(useUdf, personSsnudfDict(combinedTimeCardRow.PersonID).Key, personSsnudfDict(combinedTimeCardRow.PersonID).SSN), paycodeInSt, combinedTimeCardRow.STHours.ToString("000000000000.00"), "#", "0", " ", schoolCode, Environment.NewLine)
                    Else
                        ' if the paycode belongs to "ot" 
                        _outputDataSB.AppendFormat("{0,-7}{1,-5}{2,8}{3,30}{8,4}{4,-2}{5}{6,1}{7,22}{8,5}{9,-28}{10}", "01C901", companyCode, _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"), IIf(useUdf, personSsnudfDict(combinedTimeCardRow.PersonID).Key, personSsnudfDict(combinedTimeCardRow.PersonID).SSN), paycodeInOt, combinedTimeCardRow.OTHours.ToString("000000000000.00"), "#", "0", " ", schoolCode, Environment.NewLine)
                    End If
                End If
            Next
        End Sub


#End Region

    End Class

End Namespace
