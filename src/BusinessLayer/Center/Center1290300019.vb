Imports CorporateV10.Data.Collections
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports CorporateV10.Support.FileHelper
Imports System.ComponentModel
Imports System.Text
Imports System.Windows.Forms
Imports CorporateV10.Support.INI_SharedFileHander
Imports CorporateV10.Support.INI_SharedStringHelperFunctions
Imports CorporateV10.Data.Collections.EmployeeKeyCollection
Imports CorporateV10.Data.Collections.PersonIdSsnUdfCollection
Imports CorporateV10.Data.Collections.Paycodes
Imports CorporateV10.Data.Collections.TimeCardsPersonsSummaries
Imports CorporateV10.Support.PayrollError
Imports CorporateV10.Data.Collections.GLJournalSummaryInfoCollection
Imports CorporateV10.Data.Collections.GLDepositReportSummaryInfoCollection
Imports CorporateV10.Support.INI_SharedIniFormating


Namespace BusinessLayer.Center
    ''' <summary>
    ''' Exports either a payroll import file or GL and deposit CSV files. All of the work runs from
    ''' the constructor.
    ''' </summary>
    Public Class Center1290300019
        Implements IEtl

        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private ReadOnly _endDate As Date = #1/1/1900#
        Private ReadOnly _regionId As Integer

        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        Private _glFileKey As Integer


        ''' <summary>
        ''' Does no work. Exporting happens only through the other constructor.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Runs the export for targetUsage at once. Any usage other than Payroll or General_Ledger
        ''' throws ArgumentException.
        ''' </summary>
        Public Sub New(ByVal folder As String, filename As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal Optional startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional ByVal regionid As Integer = 0)

            Try
                ' Save the path and filename
                _folderName = folder.Trim()
                _filename = filename.Trim()

                _startDate = startDate
                _endDate = endDate
                _regionId = regionid

                _iniDictionary = iniDictionary

                If (targetUsage = Support.UsageContent.Payroll) Then
                    ProcessPayroll()
                ElseIf (targetUsage = Support.UsageContent.General_Ledger) Then

                    ' ProcessGeneralLedger adds 1 and ProcessDepositReports adds 2, so the sum
                    ' tells which files were saved: 1 for GL only, 2 for deposits only, 3 for
                    ' both. It must be reset here before either call.
                    _glFileKey = 0
                    ProcessGeneralLedger()
                    ProcessDepositReports()
                    Dim glDrMessage = "No files have been created"

                    If (_glFileKey = 1) Then
                        glDrMessage = "A General Ledger file has been created."
                    ElseIf (_glFileKey = 2) Then
                        glDrMessage = "A Deposit Report  file has been created."
                    ElseIf (_glFileKey = 3) Then
                        glDrMessage = "Both General Ledger and Deposit Report files have been created."
                    End If
                    MessageBox.Show(glDrMessage, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Else
                    Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
                End If
            Catch ex As Exception
                Throw
            End Try

        End Sub


#Region " Payroll "


        ''' <summary>
        ''' Prepare and load the Employee adn TimeCards to be exported
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ProcessPayroll()

            Try
                Dim sb As New StringBuilder(1000000)

                Dim payrollErrors = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary

                Dim schoolsDictionary = CorporateV10.Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()

                Dim txtFileSaveLocation = $"{_folderName}\{_filename}"
                Dim timeCardSummary = Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)

                ' Skipped cards are removed before the empty check, so a range in which every card
                ' is skipped reports that there are no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                If (timeCardSummary.Count = 0) Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' Retrieve the keyID type and validate that a key type exists in the ini
                Dim employeeKeyId = RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)

                ' The run stops before any validation, so no error report file is written for a
                ' missing key.
                If employeeKeyId.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub

                End If

                Dim fileHasBeenVerified = False

                ' Review all paycodes that exist in the time card prior to extraction and collect all error information
                ' including those paycode that do not have pay code translations in the CorporateV10.txt files
                Dim paycodesDict = LoadPayCodeDictionary()
                Dim hasPayrollError As Boolean = False

                ' First Validate all items required by the ini are present
                For Each tc In timeCardSummary

                    ' A pay code or school ID that is absent from these dictionaries throws
                    ' KeyNotFoundException instead of being recorded as a payroll error.
                    Dim payCodeName = paycodesDict(tc.Paycode).PayCodeName.Trim()
                    ' These lookups must stay identical to those in PreProcessTimeCards. That way
                    ' every hour type that passes here has a secondary code when the cards are
                    ' collapsed.
                    Dim secondaryPayCodeST = RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower(), _iniDictionary).Trim
                    Dim secondaryPayCodeOT = RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower(), _iniDictionary).Trim

                    ' A mapping is required only for hour types the card actually uses. A pay code
                    ' with no OT hours needs no [PayCodeOT] entry.
                    If (tc.STHours <> 0) And (secondaryPayCodeST.Length = 0) Then
                        ' We have Hours in the time Card but no Secondary PayCode 
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDictionary(tc.SchoolID).Code, tc.PersonName, $"Pay Code ST {payCodeName} is not in the CorporateV10.txt", payrollErrors)
                        hasPayrollError = True
                    End If

                    If (tc.OTHours <> 0) And (secondaryPayCodeOT.Length = 0) Then
                        ' We have Hours in the time Card but no Secondary PayCode 
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDictionary(tc.SchoolID).Code, tc.PersonName, $"Pay Code OT {payCodeName} is not in the CorporateV10.txt", payrollErrors)
                        hasPayrollError = True
                    End If
                Next

                Dim personIdSsnUdfDictionary As Dictionary(Of Integer, SSN_Key)

                ' The employee key picks the identifier. ZalnevelSSN uses the stored SSN and never
                ' reads a verify file. ZalnevelIDNum builds the key from the person ID. Any other
                ' value is treated as the name of the field that holds the key.
                If (String.Compare(employeeKeyId.Trim(), "ZalnevelSSN", True) <> 0) Then
                    If (String.Compare(employeeKeyId.Trim(), "ZalnevelIDNum", True) = 0) Then
                        personIdSsnUdfDictionary = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personIdSsnUdfDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyId, timeCardSummary)
                    End If

                    ' This flag is passed to BuildPayrollOutputFileForPayChex as useUdf: True writes
                    ' the key value, False (ZalnevelSSN) the SSN. It is set in both non-SSN
                    ' branches whether or not a verify file is configured.
                    fileHasBeenVerified = True


                    If (EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyId, personIdSsnUdfDictionary, schoolsDictionary, payrollErrors, 6)) Then
                        ' Found an error
                        hasPayrollError = True
                    End If


                    Dim verifyFilePath = RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                    ' The verify file is optional. If a path is configured but the file is
                    ' missing, the run stops with a message and no error report is written, even
                    ' for errors already recorded.
                    If (verifyFilePath.Trim.Length > 0) Then
                        ' Ensure the file exists
                        If Not System.IO.File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        Else
                            If (EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnUdfDictionary, schoolsDictionary, payrollErrors)) Then
                                ' Found SSN Error in Database
                                hasPayrollError = True
                            End If

                            ' Load the file contents
                            Dim employeeKeyPayrollImportSsnToKeyDictionary As New Dictionary(Of String, String)
                            If (LoadEmployeeKeyPayrollImportSsnToKeyDictionary(employeeKeyPayrollImportSsnToKeyDictionary, verifyFilePath, payrollErrors, employeeKeyId)) Then
                                ' Found Duplicates in Verify File
                                hasPayrollError = True
                            End If

                            If (EtlSharedPayrollClass.ValidateUdfFileData(employeeKeyId, timeCardSummary, employeeKeyPayrollImportSsnToKeyDictionary, personIdSsnUdfDictionary, schoolsDictionary, payrollErrors, "-")) Then
                                ' Found Missing SSN Key from Database but listed in Verify File
                                hasPayrollError = True
                            End If
                        End If
                    End If
                Else
                    ' Retrieve the SSN from the personSsn value
                    personIdSsnUdfDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyId, timeCardSummary)

                    If (EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnUdfDictionary, schoolsDictionary, payrollErrors)) Then
                        ' Found SSN Error in Database
                        hasPayrollError = True
                    End If
                End If


                ' All checks run before this point, so the report lists every problem in one pass.
                ' The report goes to the same path the export would have used.
                If (hasPayrollError) Then
                    ' An error occurred terminate the run
                    Dim msg = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {txtFileSaveLocation} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(payrollErrors, txtFileSaveLocation, msg)
                    Exit Sub
                End If

                ' Preprocess time cards to collapse secondary codes and remove excluded time cards
                timeCardSummary = PreProcessTimeCards(timeCardSummary, paycodesDict, personIdSsnUdfDictionary, _iniDictionary)

                ' We know we do not have an error condition, now perform the main extract based upon the target scheme of the client
                Dim content = BuildPayrollOutputFileForPayChex(timeCardSummary, personIdSsnUdfDictionary, fileHasBeenVerified, _iniDictionary, schoolsDictionary)
                ' Each line already ends with a newline, so the lines are joined without a
                ' separator.
                For Each recordLevel1 In content
                    sb.AppendFormat("{0}", recordLevel1)

                Next
                ' The success message appears only when SaveDataToFile returns True.
                If (SaveDataToFile(sb.ToString, txtFileSaveLocation)) Then
                    MessageBox.Show($"Results successfully saved to {txtFileSaveLocation}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub


        ''' <summary>
        ''' Collapse time cards based up the [PayCodexx] secondaryPayCode
        ''' </summary>
        ''' <param name="timeCardSummary">The full Time Card Summary</param>
        ''' <param name="paycodesDict">The Paycode Dcitionary</param>
        ''' <param name="personSsnudfDict">The Ability to look up the SSN for a person</param>
        ''' <param name="iniDictionary">The CorporateV10.txt data file</param>
        ''' <returns></returns>
        Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, PayCode), personSsnudfDict As Dictionary(Of Integer, SSN_Key), iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) As BindingList(Of TCSummaryHoursByPayCodeItem)

            ' This function performs the following operations based upon the ini file
            '   Removing all employees who should be entirely skipped
            '   Combining all ST or OT hour codes with the same secondaryPayCode into one item
            Dim preProcessedTimeCards = New BindingList(Of TCSummaryHoursByPayCodeItem)
            Dim targetDictionary As Dictionary(Of String, String) = Nothing

            ' The skip list is keyed by the employee key, not the person ID. A person is skipped
            ' only when the value is "True" (case-insensitive).
            If (_iniDictionary.ContainsKey("[EmployeeSkip]")) Then
                targetDictionary = _iniDictionary("[EmployeeSkip]")
            End If

            ' Lets Remove all employee with the [EmployeeSkip] tag = true
            For Each tc In timeCardSummary

                If (targetDictionary IsNot Nothing) Then
                    If (targetDictionary.ContainsKey(personSsnudfDict(tc.PersonID).Key)) Then
                        If (String.Compare(targetDictionary(personSsnudfDict(tc.PersonID).Key).Trim(), "True", True) = 0) Then
                            Continue For
                        End If
                    End If
                End If
                ' Get the Parent PayCode name
                Dim payCodeName = paycodesDict(tc.Paycode).PayCodeName.Trim()
                Dim secondaryPayCodeST = RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower(), iniDictionary).Trim
                Dim secondaryPayCodeOT = RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower(), iniDictionary).Trim

                ' Add each hour type and secondary paycode into the preprocessed array
                If (tc.STHours <> 0) Then
                    Dim item = New TCSummaryHoursByPayCodeItem
                    item.DepartmentID = tc.DepartmentID
                    item.PersonID = tc.PersonID
                    item.Paycode = tc.Paycode
                    item.SecondaryPayCode = secondaryPayCodeST
                    item.STHours = tc.STHours
                    item.OTHours = Nothing
                    item.EmployeeSchoolID = tc.EmployeeSchoolID
                    item.PersonName = tc.PersonName
                    item.SchoolID = tc.SchoolID
                    item.PrimarySchoolID = tc.PrimarySchoolID
                    item.WorkArea = tc.WorkArea
                    preProcessedTimeCards.Add(item)
                End If

                If (tc.OTHours <> 0) Then
                    Dim item = New TCSummaryHoursByPayCodeItem
                    item.DepartmentID = tc.DepartmentID
                    item.PersonID = tc.PersonID
                    item.Paycode = tc.Paycode
                    item.SecondaryPayCode = secondaryPayCodeOT
                    item.STHours = Nothing
                    item.OTHours = tc.OTHours
                    item.EmployeeSchoolID = tc.EmployeeSchoolID
                    item.PersonName = tc.PersonName
                    item.SchoolID = tc.SchoolID
                    item.PrimarySchoolID = tc.PrimarySchoolID
                    item.WorkArea = tc.WorkArea
                    preProcessedTimeCards.Add(item)
                End If

            Next

            Dim groupedTimeCards = New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
            Dim totalCount As Integer

            ' Consolidate the Hours by Person and secondaryPayCodeCode
            For Each tc In preProcessedTimeCards
                ' In demo mode only the first five split items are consolidated.
                If (EtlSharedClass.IsDemo = True) Then
                    If (totalCount = 5) Then Exit For
                End If
                totalCount += 1


                ' The key joins person and secondary code, so pay codes that map to the same
                ' secondary code merge. For example, person 12 with 30 ST hours on one pay code
                ' and 5 ST hours on another, both mapped to "R", becomes one item "12_R" with 35
                ' ST hours. An ST and an OT item that share a secondary code also merge into one
                ' item holding both hour types.
                Dim key = $"{tc.PersonID}_{tc.SecondaryPayCode}"
                If (groupedTimeCards.ContainsKey(key)) Then
                    groupedTimeCards(key).STHours += tc.STHours
                    groupedTimeCards(key).OTHours += tc.OTHours
                Else
                    ' The first item for a key is stored and later summed into in place. Every
                    ' item here was created in this function, so the caller's time cards are not
                    ' changed.
                    groupedTimeCards.Add(key, tc)
                End If

            Next

            ' Reconvert the dictionary of Keyed value to a BindingList
            Dim timeCardsPostPreprocessing = New BindingList(Of TCSummaryHoursByPayCodeItem)
            ' Turns the grouped items back into a list. Their order does not matter because the
            ' output lines are sorted later.
            For Each tc In groupedTimeCards
                timeCardsPostPreprocessing.Add(tc.Value)
            Next

            Return timeCardsPostPreprocessing
        End Function


        ''' <summary>
        ''' Build the PayChex time cards based upon the Time Cards SSN of the employee
        ''' </summary>
        ''' <param name="timeCardSummary"></param>
        ''' <param name="personSsnudfDict"></param>
        ''' <param name="useUdf"></param>
        ''' <returns></returns>
        Public Shared Function BuildPayrollOutputFileForPayChex(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), useUdf As Boolean, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), schoolsDict As Dictionary(Of Integer, School)) As List(Of String)

            Dim extractText As New List(Of String)

            For Each tc In timeCardSummary

                ' Only non-zero hour types produce a line. Each line has the form
                ' "key","E","code",hours, with the hours at two decimals. For example, key A17,
                ' code R and 7.5 hours give "A17","E","R",7.50.
                Dim employeeId = If(useUdf, personSsnudfDict(tc.PersonID).Key, personSsnudfDict(tc.PersonID).SSN)
                If (tc.STHours <> 0) Then
                    extractText.Add($"""{employeeId}"",""E"",""{tc.SecondaryPayCode}"",{FormatNumber(tc.STHours, 2)}{Environment.NewLine}")
                End If
                If (tc.OTHours <> 0) Then
                    extractText.Add($"""{employeeId}"",""E"",""{tc.SecondaryPayCode}"",{FormatNumber(tc.OTHours, 2)}{Environment.NewLine}")
                End If

            Next

            ' Every line starts with the employee key, so sorting the whole lines groups each
            ' employee's entries together. This also makes the output order independent of
            ' dictionary enumeration order.
            extractText.Sort()
            Return extractText

        End Function
        ''' <summary>
        ''' Fills importSsnKeyDictionary with the first occurrence of each SSN. Returns True if any
        ''' SSN or employee key repeats, and records one error per repeat.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean

            ' Create a regular expression that compresses whitespaces to a single space
            Dim errorsFound As Boolean
            Dim regexReplaceWhiteSpaces As New Text.RegularExpressions.Regex("\s+")

            Dim storedEmployeeKeys = New List(Of String)
            ' Read the ImportFile
            Using sr As IO.StreamReader = New IO.StreamReader(filePath)

                Try
                    ' Process the Import File
                    While sr.Peek() <> -1
                        ' Runs of whitespace become a single space but are not removed. For
                        ' example, "A ,  K9" splits into "A " and " K9". The SSN is compared
                        ' untrimmed and the key is compared trimmed.
                        Dim processText = Split(regexReplaceWhiteSpaces.Replace(sr.ReadLine(), " "), ",")

                        ' Lines with fewer than two comma-separated fields are skipped without an
                        ' error.
                        If (processText.Length > 1) Then
                            ' We know we have data to process
                            Dim ssn As String = processText(0)
                            Dim employeeLookupValue As String = processText(1)

                            If (importSsnKeyDictionary.ContainsKey(ssn)) Then
                                errorsFound = True
                                ' Duplication Error
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeLookupValue, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, employeeLookupValue)
                            End If

                            If (storedEmployeeKeys.Contains(employeeLookupValue.Trim)) Then
                                errorsFound = True
                                ' Duplication Error
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeLookupValue, $"{employeeKey} {employeeLookupValue} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                storedEmployeeKeys.Add(employeeLookupValue.Trim)
                            End If

                        End If
                    End While
                Catch e As Exception
                    Throw
                Finally
                    sr.Close()
                End Try
            End Using
            Return errorsFound
        End Function


#End Region

#Region " General Ledger and Deposit Reports "

        ' Process the GL File
        Private Sub ProcessGeneralLedger()

            Try

                Dim glJournalSummary = GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim sbGlFile = New StringBuilder(100000)
                Dim sbGlReference As Dictionary(Of String, String)

                ' Determine if there is a [GLAcctCrossRef] section && then if there are any GL associations
                If (_iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0) Then
                    sbGlReference = _iniDictionary("[GLAcctCrossRef]")
                Else
                    sbGlReference = New Dictionary(Of String, String)
                End If

                ' Nothing on a Decimal is 0, so both totals start at zero and are reset to zero
                ' after each group.
                Dim debitAmount As Decimal = Nothing
                Dim creditAmount As Decimal = Nothing

                Dim currentRegion As String = String.Empty
                Dim currentSchool As String = String.Empty
                Dim currentGlCode As String = String.Empty

                ' With no records only the header is written, but the file is still saved and
                ' still counts toward _glFileKey.
                Dim hasData As Boolean = False

                Dim totalCount As Integer = 0
                sbGlFile.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)
                ' Grouping relies on glJournalSummary arriving ordered by GL account. A row is
                ' written each time the account, school or region changes, so an account that
                ' appears in two separate runs produces two rows. Region and school are those of
                ' each group.
                For Each record In glJournalSummary

                    ' Place code in here to compress and convert G/L Code before saved
                    If (Not String.IsNullOrEmpty(currentGlCode)) AndAlso (String.Compare(record.GlAccountNumber, currentGlCode, True) <> 0 OrElse record.SchoolCode <> currentSchool OrElse record.RegionCode <> currentRegion) Then
                        ' We have a new glAccount, push the old info out
                        totalCount += 1
                        ' Cross-reference keys are matched in lower case, and the replacement
                        ' value is used as it stands.
                        If (sbGlReference.ContainsKey(currentGlCode.ToLower)) Then
                            currentGlCode = sbGlReference(currentGlCode.ToLower)
                        End If

                        ' A negative net total is moved to the other column as a positive value.
                        ' For example, debits 0 and credits -50 are written as debit 50 and credit
                        ' 0.
                        If (creditAmount < 0) Then
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = Nothing
                        ElseIf (debitAmount < 0) Then
                            creditAmount += Math.Abs(debitAmount)
                            debitAmount = Nothing
                        End If

                        ' This check comes before the row is written, so the group that reaches
                        ' the count is not written inside the loop.
                        If (EtlSharedClass.IsDemo AndAlso totalCount >= 5) Then
                            Exit For
                        End If

                        ' Skip empty records
                        If (creditAmount <> 0 OrElse debitAmount <> 0) Then
                            ' The format zero-pads to 16 integer digits and always shows two
                            ' decimals. For example, 1234.5 becomes 0000000000001234.50.
                            sbGlFile.AppendFormat("{0},{1},{2},{3},{4}{5}", currentRegion, currentSchool, currentGlCode, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine)
                        End If
                        debitAmount = Nothing
                        creditAmount = Nothing
                    End If

                    currentGlCode = record.GlAccountNumber
                    currentRegion = record.RegionCode
                    currentSchool = record.SchoolCode

                    ' collapse each debit or credit into a single glAccount amount
                    If (record.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit) Then
                        debitAmount += record.Amount
                    Else
                        creditAmount += record.Amount
                    End If
                    hasData = True
                Next

                ' Save last value if data was recieved
                If (hasData) Then
                    ' Push out the last record 

                    If (sbGlReference.ContainsKey(currentGlCode.ToLower)) Then
                        currentGlCode = sbGlReference(currentGlCode.ToLower)
                    End If

                    If (creditAmount < 0) Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = Nothing
                    ElseIf (debitAmount < 0) Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = Nothing
                    End If

                    ' Skip empty records
                    If (creditAmount <> 0 OrElse debitAmount <> 0) Then
                        sbGlFile.AppendFormat("{0},{1},{2},{3},{4}{5}", currentRegion, currentSchool, currentGlCode, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If
                End If

                ' GL and deposit files share _filename, with a "GL" or "DR" prefix, in the same
                ' folder.
                Dim savePath = $"{_folderName}\GL{_filename}"
                SaveDataToFile(sbGlFile.ToString(), savePath)
                _glFileKey += 1


            Catch ex As Exception
                Throw
            End Try

        End Sub

        Private Sub ProcessDepositReports()

            Try
                Dim depositInfo = GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim sbGlFile = New StringBuilder(100000)

                Dim glReplacement As String

                ' create a reference file
                Dim sbGlReference As Dictionary(Of String, String)

                If (_iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0) Then
                    sbGlReference = _iniDictionary("[GLAcctCrossRef]")
                Else
                    sbGlReference = New Dictionary(Of String, String)
                End If

                Dim totalCount As Integer = 0
                sbGlFile.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)
                For Each deposit In depositInfo
                    totalCount += 1

                    ' Just override the associated glCode
                    If (sbGlReference.ContainsKey(deposit.GlAccountNumber.ToLower())) Then
                        glReplacement = sbGlReference(deposit.GlAccountNumber.ToLower())
                    Else
                        glReplacement = deposit.GlAccountNumber
                    End If

                    ' The post date uses the current culture's month abbreviation. Amount and
                    ' IsTEBatch use their default string forms.
                    sbGlFile.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", deposit.RegionCode, deposit.SchoolCode, glReplacement, deposit.PostDate.ToString("dd MMM yyyy"), deposit.SchoolDepositNumber, deposit.Amount, deposit.IsTEBatch, Environment.NewLine)
                    ' The check comes after the append, so demo mode writes at most five deposit
                    ' rows.
                    If (EtlSharedClass.IsDemo = True) Then
                        If (totalCount >= 5) Then Exit For
                    End If

                Next
                Dim savePath = $"{_folderName}\DR{_filename}"
                SaveDataToFile(sbGlFile.ToString(), savePath)
                _glFileKey += 2

            Catch ex As Exception
                Throw
            End Try

        End Sub
#End Region

    End Class


End Namespace
