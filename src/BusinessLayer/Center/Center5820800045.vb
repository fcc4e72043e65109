' Runs one export entirely from the constructor, using a folder, a file name, a date range and a
' region. It first loads school and region lookups and then picks a path from the usage value. The
' payroll path loads and filters time cards and checks the employee keys and the INI settings. Any
' errors go to one error file; otherwise the rows are built in _outputDataSB and saved. The
' general ledger path writes a GL summary file and then a deposit file, each adding to _glFileKey
' so the constructor can report which were made. Every step reads the same INI dictionary, keyed
' by bracketed section names such as "[ADPFormat]".
Imports System.ComponentModel
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Public Class Center5820800045

#Region "Class Level Variables"

        ''' <summary>
        ''' Sum of file flags for the general ledger run: ProcessGeneralLedger adds 1 and
        ''' ProcessDepositReports adds 2, so 0 means neither, 1 GL only, 2 deposit only and 3 both.
        ''' </summary>
        Private _glFileKey As Integer
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _extractFilePath As String
        ''' <summary>
        ''' The #1900/1/1# default matches the constructor's optional defaults, so an unset date
        ''' reaches the data loaders as that value.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1900/1/1#
        Private ReadOnly _endDate As Date = #1900/1/1#
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' The constructor replaces this empty initial dictionary with the caller's dictionary, so
        ''' every section lookup below reads the caller's object.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        Private ReadOnly _schoolsDict As Dictionary(Of Integer, School)
        Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
        ''' <summary>
        ''' Only the payroll path uses this buffer; ProcessPayroll creates it before
        ''' BuildPayrollOutputFile appends the header and rows.
        ''' </summary>
        Private _outputDataSB As Text.StringBuilder

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Building an instance runs the whole export and shows message boxes, so it must be
        ''' created where a UI can be shown; folder and filename must not be Nothing because Trim is
        ''' called on them.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                       Optional startDate As Date = #1900/1/1#, Optional endDate As Date = #1900/1/1#, Optional regionid As Integer = 0)

            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                ' The payroll extract and the payroll error file both use this path, so an aborted
                ' run writes its errors where the extract would have gone.
                _extractFilePath = $"{_folderName}\{_filename}"
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                ' This copy is handed to the output builder; ProcessPayroll loads a second copy
                ' for its validation calls.
                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
                _regionDict = Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey

                If targetUsage = UsageContent.Payroll Then
                    ProcessPayroll()

                ElseIf targetUsage = UsageContent.General_Ledger Then
                    ' Reset before both steps so the sum reflects only this run; if
                    ' ProcessGeneralLedger throws, the exception propagates and the deposit step
                    ' does not run.
                    _glFileKey = 0
                    ProcessGeneralLedger()
                    ProcessDepositReports()
                    Dim finalMessage As String = "No files have been created"
                    ' For example, if both steps finish, 1 + 2 = 3 and the combined message is
                    ' shown.
                    If _glFileKey = 1 Then
                        finalMessage = "A General Ledger file has been created."
                    ElseIf _glFileKey = 2 Then
                        finalMessage = "A Deposit Report  file has been created."
                    ElseIf _glFileKey = 3 Then
                        finalMessage = "Both General Ledger and Deposit Report files have been created."
                    End If

                    MessageBox.Show(finalMessage, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Else
                    ' Any other usage value fails here, after the school and region lookups have
                    ' already been loaded.
                    Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
                End If


            Catch ex As Exception
                Throw

            End Try

        End Sub

#End Region

#Region "Payroll Processing"

        ''' <summary>
        ''' Each check that returns early leaves no extract behind, and only the error_found path
        ''' writes an error file. Validation calls all run before error_found is tested, so every
        ''' problem is reported in one file rather than one at a time.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try

                ' The capacity of one million characters is only a starting size; the builder
                ' grows if the output is larger.
                _outputDataSB = New Text.StringBuilder(1000000)

                'initialize error variables and collections
                Dim errorDict As Dictionary(Of PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                Dim schoolsDict As Dictionary(Of Integer, School) = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
                Dim errorPath As String = $"{_folderName}\{_filename}"

                '  Load Validated Time Cards
                Dim timeCardSummaryList As BindingList(Of TCSummaryHoursByPayCodeItem) =
                        Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)

                ' ReMove Tcs with Skip Flags
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummaryList, _iniDictionary)


                ' Tested after skip-flag removal, so a range whose cards are all skipped counts as
                ' empty.
                If timeCardSummaryList.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' The validator returns False to stop the run and shows no message from this
                ' method.
                If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then
                    Return
                End If

                ' The section name is built from the region code; for example, a PayrollRegionCode
                ' of 3 reads "employeekey" from "[PayrollRegion3]".
                Dim mergeField As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                If mergeField.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If


                ' Starts False and becomes True when any validator or company-code check reports a
                ' problem.
                Dim error_found As Boolean
                'get paycodes dictionary
                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary()
                Dim personSsnudfDic As Dictionary(Of Integer, SSN_Key)

                ' A key of ZalnevelSSN needs only the SSN check. ZalnevelIDNum builds the map from
                ' person IDs. Any other value is used as the name of the field that holds each
                ' person's key.
                If String.Compare(mergeField.Trim(), "ZalnevelSSN", True) <> 0 Then
                    ' Both comparisons ignore case, so "zalnevelidnum" selects the person-ID map
                    ' just as "ZalnevelIDNum" does.
                    If String.Compare(mergeField.Trim(), "ZalnevelIDNum", True) = 0 Then
                        personSsnudfDic = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummaryList)
                    Else
                        personSsnudfDic = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(mergeField, timeCardSummaryList)
                    End If


                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(mergeField, personSsnudfDic, schoolsDict, errorDict, 6) Then
                        error_found = True
                    End If

                    ' The verify-file checks run only when this key has a value; otherwise only
                    ' the key-error check above applies.
                    Dim verifyFilePath = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                    If verifyFilePath.Trim.Length > 0 Then

                        ' This abort returns before the error file is written, so errors already
                        ' gathered in errorDict are not saved.
                        If Not IO.File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If

                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDic, schoolsDict, errorDict) Then
                            error_found = True
                        End If

                        ' Filled from the verify file with SSN as key and employee key value as
                        ' value, then used by ValidateUdfFileData.
                        Dim key_udfValue_Dictiondary As Dictionary(Of String, String) = New Dictionary(Of String, String)
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(key_udfValue_Dictiondary, verifyFilePath, errorDict, mergeField) Then
                            error_found = True
                        End If

                        If EtlSharedPayrollClass.ValidateUdfFileData(mergeField, timeCardSummaryList, key_udfValue_Dictiondary, personSsnudfDic, schoolsDict, errorDict, "-") Then
                            error_found = True
                        End If

                    End If
                Else
                    ' For the ZalnevelSSN key only SSN errors are checked; the verify file is not
                    ' read on this branch.
                    personSsnudfDic = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(mergeField, timeCardSummaryList)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDic, schoolsDict, errorDict) Then
                        error_found = True
                    End If
                End If

                ' Item throws if _regionId is not a key in the region dictionary, for example the
                ' default 0 when no region has that ID.
                Dim regionCode As String = _regionDict.Item(_regionId).RegionCode
                ' The key is the lower-cased region code, so region "NE" reads "ne" under
                ' "[ADPCompanyCode]".
                Dim adpCompanyCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, _iniDictionary).Trim

                If adpCompanyCode.Trim.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, regionCode, adpCompanyCode, $"Required [ADPCompanyCode] for region {regionCode} is missing from CorporateV10.txt file.", errorDict)
                    error_found = True
                ElseIf adpCompanyCode.Trim.Length < 2 OrElse adpCompanyCode.Trim.Length > 3 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, regionCode, adpCompanyCode, $"{adpCompanyCode} is not a valid company code for region {regionCode} . The [ADPCompanyCode] must be two or three alphanumeric characters in length.", errorDict)
                    error_found = True
                End If

                ' All recorded errors are written together to errorPath with this message, and no
                ' extract is built.
                If error_found Then
                    Dim msg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}" &
                                        $"All error have been written to {errorPath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(errorDict, errorPath, msg)
                    Return
                End If

                Dim employeeSkipSectionDictionary As Dictionary(Of String, String) = Nothing
                If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                    employeeSkipSectionDictionary = _iniDictionary.Item("[EmployeeSkip]")
                End If


                If employeeSkipSectionDictionary IsNot Nothing Then

                    ' Walks backward so removing an item does not shift the items still to be
                    ' visited.
                    For ndx As Integer = timeCardSummaryList.Count - 1 To 0 Step -1
                        Dim curItem As TCSummaryHoursByPayCodeItem = timeCardSummaryList(ndx)

                        ' Indexes personSsnudfDic by PersonID, which throws if a remaining card's
                        ' person has no entry; the person's Key is matched against the keys of
                        ' "[EmployeeSkip]".
                        If employeeSkipSectionDictionary.ContainsKey(personSsnudfDic(curItem.PersonID).Key) Then
                            timeCardSummaryList.Remove(curItem)
                        End If
                    Next

                End If

                BuildPayrollOutputFile(timeCardSummaryList, paycodesDict, personSsnudfDic, mergeField, _endDate)

                ' The success message appears only when SaveDataToFile returns True.
                If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                Throw

            End Try

        End Sub

        ''' <summary>
        ''' Each line is split on commas after runs of whitespace are collapsed to one space; the
        ''' first field is taken as the SSN and the second as the key value, and lines with fewer
        ''' than two fields are ignored. For "111 , K1" the pieces are "111 " and " K1", stored as
        ''' split, while the duplicate-key list holds the trimmed "K1". A repeated SSN keeps its
        ''' first value and is recorded as an error; a repeated trimmed key is also recorded.
        ''' Returns True if any duplicate was found.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String,
                                                                        ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
            Dim errorFound As Boolean

            Dim fileSpace As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("\s+")
            Dim clinicIdList As New List(Of String)

            Using reader As New IO.StreamReader(filePath)
                Try
                    While reader.Peek <> -1
                        Dim currentPieces() As String = Split(fileSpace.Replace(reader.ReadLine, " "), ",")
                        If currentPieces.Length > 1 Then
                            Dim ssn As String = currentPieces(0)
                            Dim udfField As String = currentPieces(1)

                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                errorFound = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, udfField, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, udfField)
                            End If

                            If clinicIdList.Contains(udfField.Trim) Then
                                errorFound = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, udfField, $"{employeeKey} {udfField} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                clinicIdList.Add(udfField.Trim)
                            End If


                        End If
                    End While
                Catch ex As Exception
                    Throw

                Finally
                    reader.Close()
                End Try
            End Using

            Return errorFound

        End Function

        ''' <summary>
        ''' Writes the header line, then lets the shared ADP builder produce one row string per
        ''' result key, and appends the rows in sorted key order.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                           ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                           employeeKey As String, endDate As Date)

            If timeCardSummary.Count = 0 Then
                Return ' there are no time cards to process
            End If


            ' The seven fixed columns come first; hours3 and hours4 each add pairs of columns
            ' after them.
            Dim baseHeader As String = "Co Code,Batch ID,File #,Temp Dept,Temp Rate,Reg Hours,O/T Hours"

            ' output file section

            ' get ADPFormat [hours3] value This is used for the INI Validation and the Output File Creation
            Dim stringfromINI As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
            ' A missing or blank hours3 gives zero extra column pairs; text that is not numeric
            ' stops the build with an ArgumentException.
            Dim Hours3Count As Integer
            If stringfromINI.Length = 0 Then
                Hours3Count = 0
            ElseIf Not IsNumeric(stringfromINI) Then
                Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            Else
                Hours3Count = Integer.Parse(stringfromINI)
            End If

            ' get ADPFormat [hours4] value This is used for the INI Validation and the Output File Creation
            stringfromINI = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
            Dim Hours4Count As Integer
            If stringfromINI.Length = 0 Then
                Hours4Count = 0
            ElseIf Not IsNumeric(stringfromINI) Then
                Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            Else
                Hours4Count = Integer.Parse(stringfromINI)
            End If

            ' For hours3 = 2 and hours4 = 1 the header gets two "Hours 3" pairs and one "Hours 4"
            ' pair, giving 7 + 4 + 2 = 13 columns.
            For x As Integer = 1 To Hours3Count
                baseHeader &= ",Hours 3 Code,Hours 3 Amount"
            Next

            For x As Integer = 1 To Hours4Count
                baseHeader &= ",Hours 4 Code,Hours 4 Amount"
            Next

            Dim regionCode As String = _regionDict.Item(_regionId).RegionCode
            _outputDataSB.AppendFormat("{0}{1}", baseHeader, Environment.NewLine)

            Dim resultSetKey As New List(Of String)
            Dim resultSet As Dictionary(Of String, String) = New Dictionary(Of String, String)
            ' The builder fills resultSetKey with row keys and resultSet with key-to-row text; the
            ' output depends on both being filled consistently.
            EtlSharedPayrollClass.BuildAdpGeneralOutputAlternativeFieldOrderOneAndEndDate(timeCardSummary, _iniDictionary, regionCode, personSsnudfDict,
                                                                                          paycodesDict, resultSetKey, resultSet, employeeKey, _schoolsDict, endDate, "")

            ' Sorting the keys sets the row order of the file; the default string comparison is
            ' used.
            resultSetKey.Sort()

            For Each curKey As String In resultSetKey
                ' A key with no matching row is skipped rather than throwing.
                If resultSet.ContainsKey(curKey) Then
                    _outputDataSB.Append(resultSet.Item(curKey))
                End If
            Next

        End Sub

#End Region

#Region "General Ledger Processing"

        ''' <summary>
        ''' Totals debits and credits per account group, maps account numbers through
        ''' "[GLAcctCrossRef]", nets negative totals onto the other side, and saves the result under
        ''' a "GL" prefix.
        ''' </summary>
        Private Sub ProcessGeneralLedger()

            Try

                Dim glJournalList As List(Of GLJournalSummaryInfo) = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim outputSb As New Text.StringBuilder(100000)
                Dim iniCrossRefDict As Dictionary(Of String, String)

                ' An empty section is treated like a missing one; lookups use the lower-cased
                ' account number.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                    iniCrossRefDict = _iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    iniCrossRefDict = New Dictionary(Of String, String)
                End If

                Dim accountTotalDebits As Decimal = 0D
                Dim accountTotalCredits As Decimal = 0D
                Dim regionCode As String = String.Empty
                Dim schoolCode As String = String.Empty
                Dim glAccountNumber As String = String.Empty
                ' Stays False for an empty list, so no trailing group is written after the loop.
                Dim recordFound As Boolean
                ' Counts completed groups, including groups that net to zero and are not written.
                Dim records As Integer = 0

                outputSb.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)

                ' This is a control break on the account number, compared without regard to case,
                ' and on the region and school. Only consecutive items with the same number, region
                ' and school are totalled together, so the list order decides the grouping.
                For Each curItem As GLJournalSummaryInfo In glJournalList

                    ' The buffered group is written when the account number, region or school
                    ' changes. The last group is written after the loop.
                    If Not String.IsNullOrEmpty(glAccountNumber) AndAlso (String.Compare(curItem.GlAccountNumber, glAccountNumber, True) <> 0 OrElse curItem.SchoolCode <> schoolCode OrElse curItem.RegionCode <> regionCode) Then

                        'write output record
                        records += 1
                        ' The cross-reference replaces only the number being written;
                        ' glAccountNumber is then reset from the current item.
                        If iniCrossRefDict.ContainsKey(glAccountNumber.ToLower) Then
                            glAccountNumber = iniCrossRefDict.Item(glAccountNumber.ToLower)
                        End If


                        ' A negative side is moved to the other side: debits 100 and credits -30
                        ' become debits 130 and credits 0; debits -20 and credits 50 become debits
                        ' 0 and credits 70.
                        If accountTotalCredits < 0D Then
                            accountTotalDebits += Math.Abs(accountTotalCredits)
                            accountTotalCredits = 0D
                        ElseIf accountTotalDebits < 0D Then
                            accountTotalCredits += Math.Abs(accountTotalDebits)
                            accountTotalDebits = 0D
                        End If

                        ' In demo mode the fifth group is left buffered when the loop exits, and
                        ' the block after the loop writes it, so at most five groups appear.
                        If EtlSharedClass.IsDemo AndAlso records >= 5 Then
                            Exit For
                        End If

                        ' Groups whose debits and credits are both zero produce no line.
                        If accountTotalCredits <> 0D OrElse accountTotalDebits <> 0D Then
                            ' The format gives at least sixteen integer digits and two decimals,
                            ' so 1234.5 is written as "0000000000001234.50".
                            outputSb.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, schoolCode, glAccountNumber, accountTotalDebits.ToString("#0000000000000000.00"),
                                                  accountTotalCredits.ToString("#0000000000000000.00"), Environment.NewLine)
                        End If


                        accountTotalDebits = 0D
                        accountTotalCredits = 0D

                    End If

                    glAccountNumber = curItem.GlAccountNumber
                    regionCode = curItem.RegionCode
                    schoolCode = curItem.SchoolCode

                    ' Only the Debit type goes to debits; any other account type is added to
                    ' credits.
                    If curItem.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        ' -1 = Debit
                        accountTotalDebits += curItem.Amount
                    Else
                        ' 1 = Credit
                        accountTotalCredits += curItem.Amount

                    End If

                    recordFound = True

                Next

                If recordFound Then

                    ' Writes the last buffered group, applying the same cross-reference and
                    ' netting as inside the loop.
                    If iniCrossRefDict.ContainsKey(glAccountNumber.ToLower) Then
                        glAccountNumber = iniCrossRefDict.Item(glAccountNumber.ToLower)
                    End If

                    If accountTotalCredits < 0D Then
                        accountTotalDebits += Math.Abs(accountTotalCredits)
                        accountTotalCredits = 0D
                    ElseIf accountTotalDebits < 0D Then
                        accountTotalCredits += Math.Abs(accountTotalDebits)
                        accountTotalDebits = 0D
                    End If

                    If accountTotalCredits <> 0D OrElse accountTotalDebits <> 0D Then
                        outputSb.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, schoolCode, glAccountNumber, accountTotalDebits.ToString("#0000000000000000.00"),
                                              accountTotalCredits.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If
                End If

                ' The GL file name is the extract name with a "GL" prefix, so "Jan.csv" becomes
                ' "GLJan.csv".
                Dim fileNamePath As String = $"{_folderName}\GL{_filename}"

                FileHelper.SaveDataToFile(outputSb.ToString, fileNamePath)
                ' Added after the save call without checking its result, and even when only the
                ' header was written.
                _glFileKey += 1

            Catch ex As Exception
                Throw

            End Try

        End Sub

#End Region

#Region "Deposit Processing"

        ''' <summary>
        ''' Writes one line per deposit summary item with no grouping, maps account numbers through
        ''' "[GLAcctCrossRef]" as the GL step does, and saves under a "DR" prefix.
        ''' </summary>
        Private Sub ProcessDepositReports()

            Try

                Dim DepositReportList As List(Of GLDepositReportSummaryInfo) = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim outputSb As New Text.StringBuilder(100000)
                Dim iniCrossRefDict As Dictionary(Of String, String)
                Dim tempGlNumber As String

                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                    iniCrossRefDict = _iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    iniCrossRefDict = New Dictionary(Of String, String)
                End If

                Dim records As Integer = 0

                outputSb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)

                For Each curItem As GLDepositReportSummaryInfo In DepositReportList

                    ' Counted before the row is written and tested after, so demo mode writes
                    ' exactly five rows when at least five exist.
                    records += 1
                    If iniCrossRefDict.ContainsKey(curItem.GlAccountNumber.ToLower) Then
                        tempGlNumber = iniCrossRefDict.Item(curItem.GlAccountNumber.ToLower)
                    Else
                        tempGlNumber = curItem.GlAccountNumber
                    End If

                    ' The post date uses the "dd MMM yyyy" pattern, and Amount and IsTEBatch use
                    ' their default text, so a Boolean is written as "True" or "False".
                    outputSb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", curItem.RegionCode, curItem.SchoolCode, tempGlNumber, curItem.PostDate.ToString("dd MMM yyyy"), curItem.SchoolDepositNumber,
                                          curItem.Amount, curItem.IsTEBatch, Environment.NewLine)

                    If EtlSharedClass.IsDemo AndAlso records >= 5 Then
                        Exit For
                    End If
                Next
                ' For an extract named "Jan.csv" the deposit file is "DRJan.csv".
                Dim fileNamePath As String = $"{_folderName}\DR{_filename}"

                FileHelper.SaveDataToFile(outputSb.ToString, fileNamePath)
                ' Adds the deposit flag of 2 whether or not the save succeeded.
                _glFileKey += 2

            Catch ex As Exception
                Throw

            End Try

        End Sub

#End Region

    End Class
End Namespace
