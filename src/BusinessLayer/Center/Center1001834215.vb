' Builds export files for one region and date range, either a payroll extract or a pair of general
' ledger files, with all the work started from the constructor. The constructor stores the folder,
' file name, dates, region and the parsed settings dictionary in fields, then picks a path. The
' payroll path loads time card summaries, checks them against the settings, and writes either an
' error report or the payroll lines to the same output path. The ledger path writes a totalled
' journal file and then a deposit report file. `_glFileKey` collects a flag from each ledger step
' so the closing message can say which files were written.
Imports System.ComponentModel
Imports System.IO
Imports System.Web.UI
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports Microsoft.Office.Interop

Namespace BusinessLayer.Center
Public Class Center1001834215
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' Both dates default to 1 Jan 1900, which is also the constructor's optional default. They
    ''' keep that value only when the parameterless constructor is used.
    ''' </summary>
    Private ReadOnly _startDate As Date = New Date(1900, 1, 1)
    Private ReadOnly _endDate As Date = New Date(1900, 1, 1)
    Private ReadOnly _regionId As Integer
    ''' <summary>
    ''' Maps a section name, brackets included such as "[PayCodeST]", to that section's key/value
    ''' pairs. Lookups in this class pass lower-cased keys, so the settings keys are expected in
    ''' lower case.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Sum of flags from the ledger run: `ProcessGeneralLedger` adds 1 and `ProcessDepositReports`
    ''' adds 2, so 3 means both files were written.
    ''' </summary>
    Private _glFileKey As Integer

    ''' <summary>
    ''' Runs nothing and leaves folder, file name and settings unset. Calling a processing path on
    ''' an instance built this way would have no settings to read.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Performing the whole export is a side effect of construction. Every field must be assigned
    ''' before dispatch because the `Process` methods read the fields, not the parameters. Any usage
    ''' other than Payroll or General_Ledger raises `ArgumentException`, and exceptions from the
    ''' processing methods are rethrown unchanged.
    ''' </summary>
    Public Sub New(folder As String, filename As String, targetUsage As UsageContent,
                   ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                   Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)


        Try
            _folderName = folder.Trim()
            _filename = filename.Trim()
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary

            If targetUsage = UsageContent.Payroll Then
                ProcessPayroll()
            ElseIf targetUsage = UsageContent.General_Ledger Then
                ' Reset before the two ledger steps add their flags. If `ProcessGeneralLedger`
                ' throws, the deposit report is not run and no message is shown.
                _glFileKey = 0
                ProcessGeneralLedger()
                ProcessDepositReports()

                Dim infooMessage As String = "No files have been created"
                If _glFileKey = 1 Then
                    infooMessage = "A General Ledger file has been created."
                ElseIf _glFileKey = 2 Then
                    infooMessage = "A Deposit Report  file has been created."
                ElseIf _glFileKey = 3 Then
                    infooMessage = "Both General Ledger and Deposit Report files have been created."
                End If

                MessageBox.Show(infooMessage, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Order matters: load and filter time cards, require the employee key setting, check every pay
    ''' code and school code, build and check the person key dictionary, and stop with an error
    ''' report if anything failed. Only then are cards split, grouped and written. Message boxes
    ''' report each early stop.
    ''' </summary>
    Private Sub ProcessPayroll()
        Try
            Dim dataToWrite As New Text.StringBuilder(1000000)
            Dim errorDictionary = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
            Dim schoolDetailsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()

            ' The same path receives either the error report or the payroll data, never both.
            Dim outputFile As String = $"{_folderName}\{_filename}"

            Dim timeCardSummary = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)
            ' Skip filtering happens before the empty check, so a range in which every card is
            ' skipped reports "No time cards".
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' The section name is built from the region code. For example, a `PayrollRegionCode`
            ' of 3 reads "employeekey" from "[PayrollRegion3]". A blank value aborts before any
            ' validation.
            Dim employeeIDField As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
            If employeeIDField.Trim.Length = 0 Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim usingUdfData = False

            Dim payCodeDict = Paycodes.LoadPayCodeDictionary()

            Dim missingCodes = False
            ' Every item is checked, and problems are recorded rather than stopping at the first
            ' one, so the report lists all of them. A pay code absent from `payCodeDict` makes the
            ' dictionary indexer throw `KeyNotFoundException`.
            For Each item In timeCardSummary


                Dim codeName = payCodeDict(item.Paycode).PayCodeName.Trim
                Dim stCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", codeName.ToLower, _iniDictionary).Trim
                Dim otCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", codeName.ToLower, _iniDictionary).Trim

                ' A mapping is required only when the item has hours of that kind. For example,
                ' pay code name "Regular" is looked up as "regular" in [PayCodeST]; "R1" passes,
                ' while an empty value or "REG" records an error.
                If item.STHours <> 0 And stCode.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolDetailsDict(item.SchoolID).Code, item.PersonName, $"Pay Code ST {codeName} is not in the CorporateV10.txt", errorDictionary)
                    missingCodes = True
                ElseIf item.STHours <> 0 And stCode.Length > 2 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolDetailsDict(item.SchoolID).Code, item.PersonName, $"Pay Code ST {codeName} is greater than two characters in the CorporateV10.txt", errorDictionary)
                    missingCodes = True
                End If

                If item.OTHours <> 0 And otCode.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolDetailsDict(item.SchoolID).Code, item.PersonName, $"Pay Code OT {codeName} is not in the CorporateV10.txt", errorDictionary)
                    missingCodes = True
                ElseIf item.OTHours <> 0 And otCode.Length > 2 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolDetailsDict(item.SchoolID).Code, item.PersonName, $"Pay Code OT {codeName} is greater than two characters in the CorporateV10.txt", errorDictionary)
                    missingCodes = True
                End If

                ' Translated school codes are needed only when the card's school differs from the
                ' employee's primary school. The limit is six characters instead of two.
                If item.SchoolID <> item.PrimarySchoolID Then

                    Dim schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolDetailsDict(item.SchoolID).Code.ToLower, _iniDictionary).Trim
                    If schoolCode.Trim.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolDetailsDict(item.SchoolID).Code, item.PersonName, $"School Code {schoolDetailsDict(item.SchoolID).Code.ToLower} is not in the CorporateV10.txt", errorDictionary)
                        missingCodes = True
                    ElseIf schoolCode.Trim.Length > 6 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolDetailsDict(item.SchoolID).Code, item.PersonName, $"School Code {schoolDetailsDict(item.SchoolID).Code.ToLower} is greater than six characters in the CorporateV10.txt", errorDictionary)
                        missingCodes = True
                    End If
                End If

            Next

            Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
            ' There are three key modes, compared ignoring case. "ZalnevelSSN" keys by SSN and runs
            ' only SSN checks. "ZalnevelIDNum" keys by person id. Any other value is used as a
            ' field name for LoadPersonIdSsnUdfStructureDict. Both non-SSN modes set usingUdfData.
            If String.Compare(employeeIDField.Trim, "ZalnevelSSN", True) <> 0 Then

                'load person ,ssn & udf dictionary
                If String.Compare(employeeIDField.Trim, "ZalnevelIDNum", True) = 0 Then
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                Else
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeIDField, timeCardSummary)
                End If
                usingUdfData = True

                'if missing information log errors for display eventually
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeIDField, personSsnudfDict, schoolDetailsDict, errorDictionary, 6) Then
                    missingCodes = True
                End If

                ' The verify file is optional: a blank setting skips the duplicate SSN check and
                ' the verify file comparison. A path that does not exist aborts the run without
                ' writing the errors gathered so far.
                Dim payrollVerifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim

                If payrollVerifyFilePath.Trim.Length > 0 Then

                    'payroll verify file
                    If Not File.Exists(payrollVerifyFilePath) Then
                        MessageBox.Show($"The unable to find verify file {payrollVerifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    Else

                        'check for records with the same SSN 
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, schoolDetailsDict, errorDictionary) Then
                            missingCodes = True
                        End If

                        Dim payrollVerifyDictionary As New Dictionary(Of String, String)
                        ' Fills `payrollVerifyDictionary` from the file and returns True if
                        ' duplicates were found. The file is read even when earlier checks have
                        ' already failed.
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(payrollVerifyDictionary, payrollVerifyFilePath, errorDictionary, employeeIDField) Then
                            missingCodes = True
                        End If

                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeIDField, timeCardSummary, payrollVerifyDictionary, personSsnudfDict, schoolDetailsDict, errorDictionary, "-") Then
                            missingCodes = True
                        End If

                    End If

                End If

            Else
                ' In SSN mode the setting value itself is passed as the field name, `usingUdfData`
                ' stays False, and no verify file is read.
                personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeIDField, timeCardSummary)

                'identify records with SSN errors
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, schoolDetailsDict, errorDictionary) Then
                    missingCodes = True
                End If

            End If


            ' Any failed check blocks the whole extract. The error dictionary is written to the
            ' output path in place of payroll data.
            If missingCodes Then
                Dim errorMessage = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {outputFile} for your review"
                EtlSharedPayrollClass.OutputErrorInformation(errorDictionary, outputFile, errorMessage)
                Exit Sub
            End If

            ' Runs only after validation, so every item with ST or OT hours has a translated code.
            ' Employees listed in [EmployeeSkip] were still validated above and can still block
            ' the run.
            timeCardSummary = PreProcessTimeCards(timeCardSummary, payCodeDict, personSsnudfDict, _iniDictionary)

            Dim dataLines As List(Of String)
            dataLines = EtlSharedPayrollClass.BuildPayrollOutputFileForPayChex(timeCardSummary, personSsnudfDict, usingUdfData, _iniDictionary, schoolDetailsDict)

            ' Lines are concatenated as they are; any line breaks must already be in the strings
            ' returned by `BuildPayrollOutputFileForPayChex`.
            For Each item In dataLines
                dataToWrite.AppendFormat("{0}", item)
            Next

            ' The success message appears only when `SaveDataToFile` returns True.
            If FileHelper.SaveDataToFile(dataToWrite.ToString, outputFile) Then
                MessageBox.Show($"Results successfully saved to {outputFile}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Works in two passes. First, each summary row becomes up to two new rows, one for ST and one
    ''' for OT, each carrying its translated code in `SecondaryPayCode`. Second, rows with the same
    ''' key are merged by summing hours. For example, pay codes "regular" and "holiday" that both
    ''' map to ST "01" give person 7, with 8 and 4 ST hours at the same schools, one row of 12 ST
    ''' hours. Skip settings come from `_iniDictionary` and code lookups from the parameter.
    ''' </summary>
    Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, PayCode), personSsnudfDict As Dictionary(Of Integer, SSN_Key), iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim rowsProcessed As Integer
        Dim payCodeSplitTimeCardList As New BindingList(Of TCSummaryHoursByPayCodeItem)

        Dim skipEmployeeDict As Dictionary(Of String, String) = Nothing
        If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
            skipEmployeeDict = _iniDictionary("[EmployeeSkip]")
        End If

        For Each timeCardItem In timeCardSummary

            ' Skips a card only when its person's key is listed in [EmployeeSkip] with the value
            ' "True", compared ignoring case. A `PersonID` missing from `personSsnudfDict` makes
            ' the indexer throw.
            If skipEmployeeDict IsNot Nothing AndAlso skipEmployeeDict.ContainsKey(personSsnudfDict(timeCardItem.PersonID).Key) AndAlso String.Compare(skipEmployeeDict(personSsnudfDict(timeCardItem.PersonID).Key).Trim, "True", True) = 0 Then
                Continue For
            End If

            Dim codeName = paycodesDict(timeCardItem.Paycode).PayCodeName.Trim
            Dim stCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", codeName.ToLower, iniDictionary).Trim
            Dim otCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", codeName.ToLower, iniDictionary).Trim

            'process st paycode
            If timeCardItem.STHours <> 0 Then

                ' New objects are built so the input rows are not changed, and each split row
                ' carries hours of one kind only. A row with zero ST and zero OT hours produces
                ' nothing.
                Dim stItem As New TCSummaryHoursByPayCodeItem
                stItem.DepartmentID = timeCardItem.DepartmentID
                stItem.PersonID = timeCardItem.PersonID
                stItem.Paycode = timeCardItem.Paycode
                stItem.SecondaryPayCode = stCode
                stItem.STHours = timeCardItem.STHours
                stItem.OTHours = 0
                stItem.EmployeeSchoolID = timeCardItem.EmployeeSchoolID
                stItem.PersonName = timeCardItem.PersonName
                stItem.SchoolID = timeCardItem.SchoolID
                stItem.PrimarySchoolID = timeCardItem.PrimarySchoolID
                stItem.WorkArea = timeCardItem.WorkArea

                payCodeSplitTimeCardList.Add(stItem)
            End If

            'process ot paycode
            If timeCardItem.OTHours <> 0 Then

                Dim otItem As New TCSummaryHoursByPayCodeItem
                otItem.DepartmentID = timeCardItem.DepartmentID
                otItem.PersonID = timeCardItem.PersonID
                otItem.Paycode = timeCardItem.Paycode
                otItem.SecondaryPayCode = otCode
                otItem.STHours = 0
                otItem.OTHours = timeCardItem.OTHours
                otItem.EmployeeSchoolID = timeCardItem.EmployeeSchoolID
                otItem.PersonName = timeCardItem.PersonName
                otItem.SchoolID = timeCardItem.SchoolID
                otItem.PrimarySchoolID = timeCardItem.PrimarySchoolID
                otItem.WorkArea = timeCardItem.WorkArea

                payCodeSplitTimeCardList.Add(otItem)
            End If

        Next

        Dim groupedItems As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)

        For Each tcItem In payCodeSplitTimeCardList

            ' In demo mode only the first five split rows are grouped. The count is of split rows,
            ' not of output rows.
            If EtlSharedClass.IsDemo Then
                If rowsProcessed = 5 Then Exit For
            End If

            rowsProcessed += 1

            ' For example, "7_2_2_5_01" is person 7, employee school 2, primary school 2, worked
            ' school 5, code "01". When a pay code's ST and OT codes are the same, the two split
            ' rows share a key and merge into one row carrying both hours.
            Dim itemKey = $"{tcItem.PersonID}_{tcItem.EmployeeSchoolID}_{tcItem.PrimarySchoolID}_{tcItem.SchoolID}_{tcItem.SecondaryPayCode}"
            If groupedItems.ContainsKey(itemKey) Then

                ' The first row stored for a key is updated in place. This is harmless because it
                ' is one of the new split rows, not an input row.
                groupedItems(itemKey).STHours += tcItem.STHours
                groupedItems(itemKey).OTHours += tcItem.OTHours

            Else
                groupedItems.Add(itemKey, tcItem)
            End If


        Next

        Dim resultTimeCards As New BindingList(Of TCSummaryHoursByPayCodeItem)

        For Each timeCardItem In groupedItems
            resultTimeCards.Add(timeCardItem.Value)
        Next

        Return resultTimeCards

    End Function

    ''' <summary>
    ''' Each line has every whitespace run collapsed to one space and is then split on commas. The
    ''' first field becomes the SSN key and the second the employee id. Lines with fewer than two
    ''' fields are ignored. A repeated SSN keeps its first mapping. Employee ids are compared for
    ''' duplicates after trimming, while the stored value is left as read. Returns True when any
    ''' duplicate was recorded.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
        Dim errorsDiscovered As Boolean

        Dim cleanWhiteSpacePattern As New System.Text.RegularExpressions.Regex("\s+")
        Dim duplicateEmployeeIdList As New List(Of String)

        Using reader As New StreamReader(filePath)
            Try
                With reader

                    ' `Peek` returns -1 at end of stream, so the loop reads every line, including
                    ' a last line with no terminator.
                    Do While .Peek <> -1

                        Dim line As String = .ReadLine
                        Dim lineArray = Split(cleanWhiteSpacePattern.Replace(line, " "), ",")

                        If lineArray.Length > 1 Then

                            Dim ssnValue As String = lineArray(0)
                            Dim employeeIdValue As String = lineArray(1)

                            If importSsnKeyDictionary.ContainsKey(ssnValue) Then
                                errorsDiscovered = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssnValue, employeeIdValue, $"The SSN {ssnValue} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssnValue, employeeIdValue)
                            End If

                            If duplicateEmployeeIdList.Contains(employeeIdValue.Trim) Then
                                errorsDiscovered = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssnValue, employeeIdValue, $"{employeeKey} {employeeIdValue} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                duplicateEmployeeIdList.Add(employeeIdValue.Trim)
                            End If

                        End If

                    Loop

                End With
            Catch ex As Exception
                Throw
            Finally
                reader.Close()
            End Try

            ' The flag is returned from inside `Using`, so the reader is disposed after the value
            ' is taken.
            Return errorsDiscovered
        End Using

    End Function


    ''' <summary>
    ''' Control-break totalling: a row is emitted each time the account number, school or region
    ''' changes, so only consecutive items with the same account, school and region are summed. The
    ''' region and school codes written are those of the run.
    ''' </summary>
    Private Sub ProcessGeneralLedger()
        Try
            ' The control break depends on the order of this list: rows with the same account,
            ' school and region that are not adjacent produce separate output rows.
            Dim items As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

            Dim output = New System.Text.StringBuilder(100000)

            Dim crossRefDict As Dictionary(Of String, String)
            ' The cross-reference section is used only when present and non-empty. Otherwise an
            ' empty dictionary means no account is translated.
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                crossRefDict = _iniDictionary.Item("[GLAcctCrossRef]")
            Else
                crossRefDict = New Dictionary(Of String, String)
            End If

            Dim debitsTotal As Decimal
            Dim creditTotal As Decimal
            Dim regionCode As String = String.Empty
            Dim schoolCode As String = String.Empty
            Dim glAcctNumber As String = String.Empty
            Dim hasValues As Boolean
            Dim rowsProcessed As Integer

            ' The header is always written, so an empty result still produces a file containing
            ' only this line.
            output.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)

            For Each item In items
                ' Nothing is flushed for the first item because `glAcctNumber` is still empty.
                ' Accounts compare ignoring case; school and region codes compare exactly. For
                ' example, Debit 100 then Credit 30 on account A, followed by account B, flush
                ' "R1,S1,A,0000000000000100.00,0000000000000030.00".
                If Not String.IsNullOrEmpty(glAcctNumber) AndAlso (Not String.Compare(item.GlAccountNumber, glAcctNumber, True) = 0 OrElse item.SchoolCode <> schoolCode OrElse item.RegionCode <> regionCode) Then

                    rowsProcessed += 1

                    ' Translation happens only at flush time, so grouping always compares the
                    ' untranslated account numbers.
                    If crossRefDict.ContainsKey(glAcctNumber.ToLower) Then
                        glAcctNumber = crossRefDict.Item(glAcctNumber.ToLower)
                    End If
                    ' A negative net moves to the other column. For example, credits of -50 with
                    ' debits of 0 become debits of 50 and credits of 0.
                    If creditTotal < 0 Then
                        debitsTotal += Math.Abs(creditTotal)
                        creditTotal = 0
                    ElseIf debitsTotal < 0 Then
                        creditTotal += Math.Abs(debitsTotal)
                        debitsTotal = 0
                    End If

                    ' In demo mode the loop exits on the fifth flush before that group is written.
                    ' The group's totals stay pending and are written by the block after the loop.
                    If EtlSharedClass.IsDemo Then
                        If rowsProcessed >= 5 Then Exit For
                    End If


                    ' Groups that net to zero in both columns are left out.
                    If creditTotal <> 0 OrElse debitsTotal <> 0 Then

                        output.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, schoolCode, glAcctNumber, debitsTotal.ToString("#0000000000000000.00"), creditTotal.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If

                    ' Totals are cleared only after the flush; the current item, which starts the
                    ' new group, is added below.
                    debitsTotal = 0
                    creditTotal = 0

                End If
                glAcctNumber = item.GlAccountNumber
                regionCode = item.RegionCode
                schoolCode = item.SchoolCode
                ' Any account type other than Debit is totalled as a credit.
                If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then

                    debitsTotal += item.Amount
                Else
                    creditTotal += item.Amount
                End If

                hasValues = True
            Next

            ' Writes the last pending group, which no following item flushes. `hasValues` stays
            ' False when there are no items.
            If hasValues Then

                If crossRefDict.ContainsKey(glAcctNumber.ToLower) Then
                    glAcctNumber = crossRefDict.Item(glAcctNumber.ToLower)
                End If
                If creditTotal < 0 Then
                    debitsTotal += Math.Abs(creditTotal)
                    creditTotal = 0
                ElseIf debitsTotal < 0 Then
                    creditTotal += Math.Abs(debitsTotal)
                    debitsTotal = 0
                End If

                If creditTotal <> 0 OrElse debitsTotal <> 0 Then
                    output.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, schoolCode, glAcctNumber, debitsTotal.ToString("#0000000000000000.00"), creditTotal.ToString("#0000000000000000.00"), Environment.NewLine)
                End If
            End If

            ' The journal and deposit files share the folder and base name, prefixed "GL" and
            ' "DR".
            Dim outpuFilepath = $"{_folderName}\GL{_filename}"

            FileHelper.SaveDataToFile(output.ToString(), outpuFilepath)

            ' The flag is added whenever this point is reached, whatever `SaveDataToFile`
            ' returned.
            _glFileKey += 1
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row per deposit item, with no totalling. Each account is translated through
    ''' [GLAcctCrossRef] on its own row, using the same lower-cased lookup as the journal.
    ''' </summary>
    Private Sub ProcessDepositReports()
        Try
            Dim items As List(Of GLDepositReportSummaryInfo) = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

            Dim output = New System.Text.StringBuilder(100000)

            Dim crossRefDict As Dictionary(Of String, String)
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                crossRefDict = _iniDictionary.Item("[GLAcctCrossRef]")
            Else
                crossRefDict = New Dictionary(Of String, String)
            End If

            Dim rowsProcessed As Integer

            Dim glAcctNumber As String

            output.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)

            For Each item In items

                rowsProcessed += 1

                If crossRefDict.ContainsKey(item.GlAccountNumber.ToLower) Then
                    glAcctNumber = crossRefDict.Item(item.GlAccountNumber.ToLower)
                Else
                    glAcctNumber = item.GlAccountNumber
                End If

                output.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", item.RegionCode, item.SchoolCode, glAcctNumber, item.PostDate.ToString("dd MMM yyyy"), item.SchoolDepositNumber, item.Amount, item.IsTEBatch, Environment.NewLine)

                ' The check comes after the row is appended, so demo mode writes five data rows
                ' here. The journal file stops before writing its fifth.
                If EtlSharedClass.IsDemo Then
                    If rowsProcessed >= 5 Then Exit For
                End If

            Next

            Dim outpuFilepath = $"{_folderName}\DR{_filename}"

            FileHelper.SaveDataToFile(output.ToString(), outpuFilepath)

            ' Adds the deposit report flag, giving 3 when the journal step has already added 1.
            _glFileKey += 2
        Catch ex As Exception
            Throw
        End Try
    End Sub


End Class

End Namespace
