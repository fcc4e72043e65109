' Builds a region's extract file for one of two uses chosen at construction. For payroll, it loads
' time-card summaries for the date range and checks pay-code export keys, the employee key and
' person identification numbers. It then either writes every collected error to the extract path,
' or sums hours per employee and export key into quoted comma-separated rows. For general ledger,
' it writes tab-separated debit and credit totals per region.school.account, a blank line, then
' one line per deposit item. It saves the text and moves the ledger posting limit to the day after
' the end date. All output collects in one StringBuilder that ProcessExtract creates, so the
' private process methods rely on running after it; the ini dictionary supplies export keys, skip
' flags and account cross-references.
Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Friend NotInheritable Class Center7912600041
        Private ReadOnly _regionId As Integer
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Joined path of folder and file; it receives the finished extract, or the error report
        ''' when payroll validation fails.
        ''' </summary>
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent

        ''' <summary>
        ''' Both dates default to 1/1/1900. The end date is also the date written on every payroll
        ''' row, and the day after it becomes the new ledger posting limit.
        ''' </summary>
        Private ReadOnly _startDate As Date = New DateTime(1900, 1, 1)
        Private _endDate As Date = New DateTime(1900, 1, 1)
        ''' <summary>
        ''' Created in ProcessExtract with room for one million characters; each section appends to
        ''' it and it is saved once.
        ''' </summary>
        Private _outputDataSb As StringBuilder
        ''' <summary>
        ''' Ini sections keyed by their bracketed name, such as "[PayCodeST]" or "[GLAcctCrossRef]",
        ''' each mapping a key to its value.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Payroll errors grouped by category; it is only created for payroll runs.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Schools by ID, used to turn SchoolID and PrimarySchoolID into school codes; an ID
        ''' missing from it makes the indexer throw KeyNotFoundException.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)


        ''' <summary>
        ''' Leaves the paths, target usage, ini dictionary and school lookup unset.
        ''' </summary>
        Public Sub New()

        End Sub


        ''' <summary>
        ''' Trims both names and joins them with a backslash, so " C:\Out " and "pr.csv " give
        ''' "C:\Out\pr.csv". Only the reference of iniDictionary is stored, so the caller and this
        ''' instance share one dictionary object.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As DateTime = #1/1/1900#, Optional endDate As DateTime = #1/1/1900#, Optional regionid As Integer = Nothing)
            Try
                _folderName = folder.Trim()
                _filename = filename.Trim()
                _extractFilePath = $"{_folderName}\{_filename}"

                _folderName = folder.Trim()
                _filename = filename.Trim()
                _targetUsage = targetUsage

                _startDate = startDate
                _endDate = endDate

                _regionId = regionid
                _iniDictionary = iniDictionary

                ' Reads all schools once per instance; the payroll and ledger paths then use this
                ' lookup.
                _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()

            Catch ex As Exception
                Throw
            End Try
        End Sub


        Public Sub ProcessExtract()
            Try
                ' A fresh buffer on each call, so running ProcessExtract twice does not repeat
                ' earlier output.
                _outputDataSb = New StringBuilder(1000000)

                If _targetUsage = UsageContent.Payroll Then
                    ' Each payroll run starts with an empty error dictionary, which the validation
                    ' helpers and the identification check fill.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ProcessGeneralLedger()
                    ' A blank line separates the ledger section from the deposit section in the
                    ' one file.
                    _outputDataSb.Append(Environment.NewLine)
                    ProcessDepositReports()
                    If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' Runs after the save attempt whether or not the save returned True, setting
                    ' the limit one day past the end date.
                    Call EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(Microsoft.VisualBasic.DateInterval.Day, 1, _endDate), _iniDictionary)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Steps run in a fixed order: drop flagged cards, check pay codes, resolve employee keys,
        ''' check identification numbers, and only then build rows. Each check runs to completion
        ''' before the stop flag is tested, so one error report lists every problem found.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByWorkArea(_regionId, _startDate, _endDate)

                ' Flagged cards are removed before the empty check, so a range where every card is
                ' flagged reports that there are no time cards.
                Call EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                '- read ini for key for person ID 1, -- employeekey=ssn
                Dim keyName As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                ' A blank employee key stops the run before any file is written.
                If keyName.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' Any error found below raises this flag, not only missing key entries; once it is
                ' set, no payroll rows are built.
                Dim personSsnudfDictNotFound As Boolean
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
                ' Chooses whether rows are grouped by the Key field (True) or the SSN field
                ' (False) in BuildPayrollOutputFile.
                Dim useUdf As Boolean = False

                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary
                ' A missing export key counts only when the card has hours of that kind. For
                ' example, ST 8 and OT 0 with no OT key passes. A pay code or school ID absent
                ' from its dictionary throws instead of being recorded.
                For Each timecardsItem In timeCardSummary
                    ' missing paycodes
                    Dim paycodeName As String = paycodesDict(timecardsItem.Paycode).PayCodeName.Trim
                    Dim stPayCodeExportKey As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName.ToLower, _iniDictionary).Trim
                    Dim otPayCodeExportKey As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName.ToLower, _iniDictionary).Trim
                    If timecardsItem.STHours <> 0 And stPayCodeExportKey.Length = 0 Then
                        Call EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                                                      _schoolsDict(timecardsItem.SchoolID).Code,
                                                                      timecardsItem.PersonName,
                                                                      $"Pay Code ST {paycodeName} is not in the CorporateV10.txt",
                                                                      _payrollErrorDict)
                        personSsnudfDictNotFound = True
                    End If
                    If timecardsItem.OTHours <> 0 And otPayCodeExportKey.Length = 0 Then
                        Call EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other,
                                                                      _schoolsDict(timecardsItem.SchoolID).Code,
                                                                      timecardsItem.PersonName,
                                                                      $"Pay Code OT {paycodeName} is not in the CorporateV10.txt",
                                                                      _payrollErrorDict)
                        personSsnudfDictNotFound = True
                    End If
                Next

                ' The employeekey value is matched case-insensitively. ZalnevelSSN uses the SSN
                ' lookup. ZalnevelIDNum uses the person-ID lookup. Any other value is treated as a
                ' UDF name. Both non-SSN paths set useUdf.
                If String.Compare(keyName.Trim, "ZalnevelSSN", True) <> 0 Then
                    ' udf-based
                    If String.Compare(keyName.Trim, "ZalnevelIDNum", True) = 0 Then

                        ' For ZalnevelIDNum the person ID itself supplies the key structure; for
                        ' any other non-SSN name the UDF of that name is read.
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)

                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(keyName, timeCardSummary)
                    End If

                    useUdf = True
                    ' The Boolean result only raises the stop flag; it does not end the run here.
                    Dim udfErrorsExist As Boolean = EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(keyName, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000)
                    If udfErrorsExist Then
                        personSsnudfDictNotFound = True
                    End If
                Else
                    ' ZalnevelSSN
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(keyName, timeCardSummary)

                    ' The SSN branch loads through the same loader as the UDF path, but validates
                    ' SSNs rather than keys and leaves useUdf False.
                    Dim ssnErrorsExist As Boolean = EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict)
                    If ssnErrorsExist Then
                        personSsnudfDictNotFound = True
                    End If
                End If

                ' lookup person identification number for each employee
                Dim personIdInfoDict As Dictionary(Of Integer, PersonIDInfo) = Collections.PersonIndentificationCollection.LoadPersonIDInfo
                ' Every card's person needs a non-blank identification number because it fills a
                ' column of each output row. Both kinds of problem go under Issue_Other, and that
                ' list is created on first use.
                For Each timecardsItem In timeCardSummary
                    If personIdInfoDict.ContainsKey(timecardsItem.PersonID) Then
                        If personIdInfoDict(timecardsItem.PersonID).IdentificationNumber.Trim.Length = 0 Then
                            If _payrollErrorDict.ContainsKey(PayrollError.Issue_Other) Then
                                _payrollErrorDict(PayrollError.Issue_Other).Add($"Missing Person Identification Number for {personIdInfoDict(timecardsItem.PersonID).LastName}, {personIdInfoDict(timecardsItem.PersonID).FirstName}")
                            Else
                                Dim newList As New List(Of String)
                                newList.Add($"Missing Person Identification Number for {personIdInfoDict(timecardsItem.PersonID).LastName}, {personIdInfoDict(timecardsItem.PersonID).FirstName}")
                                _payrollErrorDict.Add(PayrollError.Issue_Other, newList)
                            End If
                            personSsnudfDictNotFound = True
                        End If
                    Else
                        If _payrollErrorDict.ContainsKey(PayrollError.Issue_Other) Then
                            _payrollErrorDict(PayrollError.Issue_Other).Add($"Missing unable to locate person information {timecardsItem.PersonName}, Time Card PersonID {timecardsItem.PersonID.ToString}")
                        Else
                            Dim newList As New List(Of String)
                            newList.Add($"Missing unable to locate person information {timecardsItem.PersonName}, Time Card PersonID {timecardsItem.PersonID.ToString}")
                            _payrollErrorDict.Add(PayrollError.Issue_Other, newList)
                        End If
                        personSsnudfDictNotFound = True
                    End If
                Next

                ' When any error was found, the error report goes to the extract path in place of
                ' the extract, and the method returns without building rows.
                If personSsnudfDictNotFound Then
                    Dim customMessage As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"

                    Call EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, customMessage)
                    Exit Sub
                End If

                ' Reached only when every check passed, so each card's person ID exists in
                ' personSsnudfDict and personIdInfoDict.
                Call BuildPayrollOutputFile(timeCardSummary, paycodesDict, personSsnudfDict, useUdf, personIdInfoDict)

                ' write out results
                If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Hours are summed per "identifier exportkey" string, so cards that share a person and an
        ''' export key become one output row. In UDF and ZalnevelIDNum mode the identifier is the Key
        ''' field; in ZalnevelSSN mode it is the SSN field. The first output column is always Key.
        ''' Entries must exist in personSsnudfDict for every time card, or the indexer throws.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                           ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                           ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                           useUdf As Boolean,
                                           personIdInfoDict As Dictionary(Of Integer, PersonIDInfo)
                                           )
            ' The caller already returned on an empty list, so this only matters for other
            ' callers.
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' build detail dictionary
            Dim timeCardDetailDict As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
            Dim detailKey As String
            ' The dictionary stores the time card objects themselves, so summed hours accumulate
            ' on the first card seen for a key. For example, cards A (ST 4) and B (ST 3) sharing
            ' "123 REG" leave A.STHours at 7 and give one row. A card with both ST and OT hours is
            ' stored under two keys as the same object.
            For Each timecardsItem In timeCardSummary
                Dim paycodeName As String = paycodesDict(timecardsItem.Paycode).PayCodeName.Trim
                Dim stPayCodeExportKey As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName.ToLower, _iniDictionary).Trim
                Dim otPayCodeExportKey As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName.ToLower, _iniDictionary).Trim

                If useUdf Then
                    If timecardsItem.STHours <> 0 Then
                        detailKey = $"{personSsnudfDict(timecardsItem.PersonID).Key} {stPayCodeExportKey}"
                        If timeCardDetailDict.ContainsKey(detailKey) Then
                            timeCardDetailDict(detailKey).STHours += timecardsItem.STHours
                        Else
                            timeCardDetailDict.Add(detailKey, timecardsItem)
                        End If
                    End If

                    If timecardsItem.OTHours <> 0 Then
                        detailKey = $"{personSsnudfDict(timecardsItem.PersonID).Key} {otPayCodeExportKey}"
                        If timeCardDetailDict.ContainsKey(detailKey) Then
                            timeCardDetailDict(detailKey).OTHours += timecardsItem.OTHours
                        Else
                            timeCardDetailDict.Add(detailKey, timecardsItem)
                        End If
                    End If
                Else
                    If timecardsItem.STHours <> 0 Then
                        detailKey = $"{personSsnudfDict(timecardsItem.PersonID).SSN} {stPayCodeExportKey}"
                        If timeCardDetailDict.ContainsKey(detailKey) Then
                            timeCardDetailDict(detailKey).STHours += timecardsItem.STHours
                        Else
                            timeCardDetailDict.Add(detailKey, timecardsItem)
                        End If
                    End If

                    If timecardsItem.OTHours <> 0 Then
                        detailKey = $"{personSsnudfDict(timecardsItem.PersonID).SSN} {otPayCodeExportKey}"
                        If timeCardDetailDict.ContainsKey(detailKey) Then
                            timeCardDetailDict(detailKey).OTHours += timecardsItem.OTHours
                        Else
                            timeCardDetailDict.Add(detailKey, timecardsItem)
                        End If
                    End If
                End If
            Next

            ' build sorted list of keys
            Dim sortedKeyList As New List(Of String)
            For Each detailItem In timeCardDetailDict
                sortedKeyList.Add(detailItem.Key)
            Next
            ' Rows come out ordered by identifier and then export key, using the default string
            ' comparison.
            sortedKeyList.Sort()

            ' output results
            For Each detailItem In sortedKeyList
                If timeCardDetailDict.ContainsKey(detailItem) Then
                    Dim newtimecardsItem As TCSummaryHoursByPayCodeItem = timeCardDetailDict(detailItem)
                    ' The school code column comes from the stored card's PrimarySchoolID, while
                    ' the error messages above use SchoolID.
                    Dim resultSchoolCode As String = _schoolsDict(newtimecardsItem.PrimarySchoolID).Code
                    Dim paycodeName As String = paycodesDict(newtimecardsItem.Paycode).PayCodeName.Trim
                    Dim stPayCodeExportKey As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", paycodeName.ToLower, _iniDictionary).Trim
                    Dim otPayCodeExportKey As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", paycodeName.ToLower, _iniDictionary).Trim

                    ' The last space-separated token of the key is its export key. If it matches
                    ' the card's ST export key, ignoring case, the row carries ST hours; any other
                    ' token gives an OT row. For example, "123 REG" with ST key "reg" gives an ST
                    ' row.
                    Dim detailKeySplit() As String = Split(detailItem, " ")
                    If String.Compare(detailKeySplit(detailKeySplit.Length - 1).Trim, stPayCodeExportKey, True) = 0 Then
                        ' Fields: key, last name and first name with commas removed,
                        ' identification number, an empty column, end date in invariant
                        ' MM/dd/yyyy, export key, hours to two decimals, a run of empty columns,
                        ' then school code, each field quoted.
                        _outputDataSb.AppendFormat("""{0}"",""{1}"",""{2}"",""{3}"","""",""{4}"",""{5}"",""{6}"","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""",""{7}""{8}",
                                                   personSsnudfDict(newtimecardsItem.PersonID).Key,
                                                   Replace(personIdInfoDict(newtimecardsItem.PersonID).LastName, ",", ""),
                                                   Replace(personIdInfoDict(newtimecardsItem.PersonID).FirstName, ",", ""),
                                                   personIdInfoDict(newtimecardsItem.PersonID).IdentificationNumber,
                                                   _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture),
                                                   stPayCodeExportKey,
                                                   FormatNumber(newtimecardsItem.STHours, 2),
                                                   resultSchoolCode,
                                                   Environment.NewLine
                                                  )
                    Else
                        ' Same layout as the ST row, using the OT export key and OT hours.
                        _outputDataSb.AppendFormat("""{0}"",""{1}"",""{2}"",""{3}"","""",""{4}"",""{5}"",""{6}"","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""","""",""{7}""{8}",
                                                   personSsnudfDict(newtimecardsItem.PersonID).Key,
                                                   Replace(personIdInfoDict(newtimecardsItem.PersonID).LastName, ",", ""),
                                                   Replace(personIdInfoDict(newtimecardsItem.PersonID).FirstName, ",", ""),
                                                   personIdInfoDict(newtimecardsItem.PersonID).IdentificationNumber,
                                                   _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture),
                                                   otPayCodeExportKey,
                                                   FormatNumber(newtimecardsItem.OTHours, 2),
                                                   resultSchoolCode,
                                                   Environment.NewLine
                                                  )
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Writes one row per run of consecutive summary items sharing region.school.account. Items
        ''' whose account type is Debit add to debits; every other type adds to credits.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                Dim glJournalSummaryInfo As List(Of GLJournalSummaryInfo) = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim lastGlNumber As String = ""
                Dim glNumber As String
                Dim glAcctCrossRefDict As Dictionary(Of String, String)
                Dim debitTotal As Decimal = 0
                Dim creditTotal As Decimal = 0
                Dim lastRegionCode As String = String.Empty
                Dim lastSchoolCode As String = String.Empty
                Dim lastGlAccountNumber As String = String.Empty
                Dim recordWritten As Boolean = False

                ' The cross-reference section is used only when it exists and has entries;
                ' otherwise an empty map leaves every account number unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAcctCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glAcctCrossRefDict = New Dictionary(Of String, String)
                End If

                ' output header
                _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, vbTab)

                For Each glJournalSummaryInfoItem In glJournalSummaryInfo
                    ' Built before the flush check so it can be compared with the previous item's
                    ' number.
                    glNumber = $"{glJournalSummaryInfoItem.RegionCode}.{glJournalSummaryInfoItem.SchoolCode}.{glJournalSummaryInfoItem.GlAccountNumber}"

                    ' Totals are flushed when the region.school.account number changes, compared
                    ' case-insensitively. Rows must arrive grouped by account number. A change of
                    ' region or school also starts a new row, so the codes written are those of
                    ' the run.
                    If Not String.IsNullOrEmpty(lastGlAccountNumber) AndAlso
                        String.Compare(glNumber, lastGlNumber, True) <> 0 Then

                        ' The lookup uses the lowercased region.school.account string, and a match
                        ' replaces only the GL Number column; the region and school columns keep
                        ' their codes.
                        If glAcctCrossRefDict.ContainsKey(lastGlNumber.ToLower) Then
                            lastGlNumber = glAcctCrossRefDict.Item(lastGlNumber.ToLower)
                        End If

                        ' A negative side is moved to the other side as a positive amount. For
                        ' example, debit 100 and credit -30 become debit 130 and credit 0. Only
                        ' one side is moved per row.
                        If creditTotal < 0 Then
                            debitTotal += Math.Abs(creditTotal)
                            creditTotal = 0
                        ElseIf debitTotal < 0 Then
                            creditTotal += Math.Abs(debitTotal)
                            debitTotal = 0
                        End If

                        ' Runs that net to zero on both sides write no row.
                        If creditTotal <> 0 OrElse debitTotal <> 0 Then
                            ' Amounts are padded to sixteen integer digits, so 130 prints as
                            ' 0000000000000130.00.
                            _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                                       lastRegionCode, lastSchoolCode, lastGlNumber, debitTotal.ToString("#0000000000000000.00"), creditTotal.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                        End If

                        debitTotal = 0
                        creditTotal = 0
                    End If

                    lastGlNumber = glNumber
                    ' Stays empty until the first item is read, which keeps the first item from
                    ' flushing an empty run.
                    lastGlAccountNumber = glJournalSummaryInfoItem.GlAccountNumber
                    lastRegionCode = glJournalSummaryInfoItem.RegionCode
                    lastSchoolCode = glJournalSummaryInfoItem.SchoolCode

                    If glJournalSummaryInfoItem.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitTotal += glJournalSummaryInfoItem.Amount
                    Else
                        creditTotal += glJournalSummaryInfoItem.Amount
                    End If
                    recordWritten = True
                Next

                ' Flushes the last run, which the loop never reaches; with no items, only the
                ' header is written.
                If recordWritten Then
                    If glAcctCrossRefDict.ContainsKey(lastGlNumber.ToLower) Then
                        lastGlNumber = glAcctCrossRefDict.Item(lastGlNumber.ToLower)
                    End If

                    If creditTotal < 0 Then
                        debitTotal += Math.Abs(creditTotal)
                        creditTotal = 0
                    ElseIf debitTotal < 0 Then
                        creditTotal += Math.Abs(debitTotal)
                        debitTotal = 0
                    End If

                    If creditTotal <> 0 OrElse debitTotal <> 0 Then
                        _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                                   lastRegionCode, lastSchoolCode, lastGlNumber, debitTotal.ToString("#0000000000000000.00"), creditTotal.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
                    End If
                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Writes one tab-separated line per deposit summary item with no totals, using the same
        ''' lowercased cross-reference lookup for the GL Number column.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim glDepositSummaryInfo As List(Of GLDepositReportSummaryInfo) = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

                Dim glAcctCrossRefDict As Dictionary(Of String, String)
                Dim glNumber As String
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAcctCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glAcctCrossRefDict = New Dictionary(Of String, String)
                End If

                ' output header
                _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine, vbTab)

                For Each glDepositSummaryInfoItem In glDepositSummaryInfo
                    glNumber = $"{glDepositSummaryInfoItem.RegionCode}.{glDepositSummaryInfoItem.SchoolCode}.{glDepositSummaryInfoItem.GlAccountNumber}"
                    ' Region and school columns keep the item's own codes even when the account
                    ' number is replaced.
                    If glAcctCrossRefDict.ContainsKey(glNumber.ToLower) Then
                        glNumber = glAcctCrossRefDict.Item(glNumber.ToLower)
                    End If

                    ' The post date uses "dd MMM yyyy" with the current culture's month names; the
                    ' amount and TE batch flag use default formatting.
                    _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}",
                                               glDepositSummaryInfoItem.RegionCode, glDepositSummaryInfoItem.SchoolCode,
                                               glNumber,
                                               glDepositSummaryInfoItem.PostDate.ToString("dd MMM yyyy"), glDepositSummaryInfoItem.SchoolDepositNumber, glDepositSummaryInfoItem.Amount, glDepositSummaryInfoItem.IsTEBatch, Environment.NewLine, vbTab)
                Next

            Catch ex As Exception
                Throw
            End Try

        End Sub


    End Class
End Namespace
