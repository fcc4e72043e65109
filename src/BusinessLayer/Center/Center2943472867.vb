Imports System.Text
Imports System.IO
Imports System.ComponentModel
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    ''' <summary>
    ''' Builds either a payroll extract or a General Ledger CSV plus a deposit report CSV for one
    ''' region and date range. All of the work runs inside the parameterized constructor, chosen by
    ''' the usage value. Results reach the user through message boxes and files rather than return
    ''' values. The fields keep the constructor arguments so the private routines can read them.
    ''' </summary>
    Friend NotInheritable Class Center2943472867
        Implements IEtl
        ''' <summary>
        ''' Base output name; the payroll routine writes to it directly inside the folder, while the
        ''' GL and deposit routines prefix it with "GL" and "DR".
        ''' </summary>
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' These defaults match the optional constructor parameters, and the parameterless
        ''' constructor leaves them unchanged.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private ReadOnly _endDate As Date = #1/1/1900#
        Private ReadOnly _regionId As Integer

        ''' <summary>
        ''' INI sections keyed by their bracketed name (for example "[PayCodeST]"), each mapping
        ''' lowercased keys to values. The payroll constructor replaces this empty instance with the
        ''' caller's dictionary, so every lookup reads the caller's data.
        ''' </summary>
        Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Sum of completion flags: the GL routine adds 1 and the deposit routine adds 2. So 3
        ''' means both files were saved, 1 means GL only, and 2 means deposit only.
        ''' </summary>
        Private _glFileKey As Integer

        ''' <summary>
        ''' Performs no processing and leaves every field at its declared default, including an
        ''' empty INI dictionary.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Payroll Constructor
        ''' </summary>
        Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional ByVal regionid As Integer = 0)
            Try
                ' Trim is called directly on folder and filename, so passing Nothing for either
                ' raises an exception before any data is read.
                _folderName = folder.Trim
                _filename = filename.Trim
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary

                ' The usage value picks the work. Payroll writes one extract, General_Ledger
                ' writes two files, and any other value is rejected before any file is touched.
                If targetUsage = Support.UsageContent.Payroll Then
                    ProcessPayroll()
                ElseIf targetUsage = Support.UsageContent.General_Ledger Then
                    ' Reset before the two GL-side routines add their flags, so the message below
                    ' reflects only this run.
                    _glFileKey = 0
                    ProcessGeneralLedger()
                    ProcessDepositReports()
                    Dim message As String = "No files have been created"
                    ' Picks the message from the flag sum. The deposit routine runs right after
                    ' the GL routine and both rethrow their exceptions, so reaching this point
                    ' normally gives 3.
                    If _glFileKey = 1 Then
                        message = "A General Ledger file has been created."
                    ElseIf _glFileKey = 2 Then
                        message = "A Deposit Report  file has been created."
                    ElseIf _glFileKey = 3 Then
                        message = "Both General Ledger and Deposit Report files have been created."
                    End If

                    MessageBox.Show(message, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    Throw New ArgumentException("Usage Content must be for Payroll ")
                End If
            Catch ex As Exception
                ' Rethrows unchanged so callers see the original exception and stack.
                Throw
            End Try
        End Sub

#Region " Payroll "
        Private Sub ProcessPayroll()
            Try
                ' The capacity only presizes the buffer; the extract can grow past one million
                ' characters.
                Dim outputFile As New StringBuilder(1000000)
                Dim payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                Dim schoolDictionary As Dictionary(Of Integer, Data.School) = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
                ' The same path receives either the error report or the finished extract, never
                ' both in one run.
                Dim statusOutputFileName As String = $"{_folderName}\{_filename}"
                Dim timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem)
                ' Hours summarised per person and pay code for the region and date range. The
                ' checks and the output below all work from this list.
                timeCardSummary = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)
                ' Skip-flagged cards are removed before the empty check, so a range holding only
                ' skipped cards still shows the "No Time Cards" message.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                If timeCardSummary.Count = 0 Then
                    ' no data
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' Pick up data that is going to be useful to us
                Dim employeeKeyCode As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                If employeeKeyCode.Trim().Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                Dim usingUdfForImport As Boolean = False

                '' basic data checks
                Dim hasDataErrors As Boolean = False
                ' Maps pay code ids to their records. Every Paycode in the summary must be
                ' present, because the validation loop indexes it directly and would throw on a
                ' missing id.
                Dim paycodesDictionary As Dictionary(Of Integer, Data.PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary()

                ' Validation pass: every item is checked and every problem is recorded, so one run
                ' reports all issues at once instead of stopping at the first. Each SchoolID must
                ' exist in schoolDictionary, or the lookup throws.
                For Each summaryItem As Data.TCSummaryHoursByPayCodeItem In timeCardSummary
                    Dim iniPayCodeKey As String = paycodesDictionary(summaryItem.Paycode).PayCodeName.Trim
                    Dim stOutputCode As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", iniPayCodeKey.ToLower, _iniDictionary).Trim
                    Dim otOutputCode As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", iniPayCodeKey.ToLower, _iniDictionary).Trim
                    ' A code is required only when the matching hours are nonzero. One or two
                    ' characters are accepted; for example, a three-letter code for an item with
                    ' ST hours is recorded as too long.
                    If ((summaryItem.STHours <> 0) And (stOutputCode.Length = 0)) Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, schoolDictionary(summaryItem.SchoolID).Code, summaryItem.PersonName, $"Pay Code ST {iniPayCodeKey} is not in the CorporateV10.txt", payrollErrorDict)
                        hasDataErrors = True
                    ElseIf ((summaryItem.STHours <> 0) And (stOutputCode.Length > 2)) Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, schoolDictionary(summaryItem.SchoolID).Code, summaryItem.PersonName, $"Pay Code ST {iniPayCodeKey} is greater than two characters in the CorporateV10.txt", payrollErrorDict)
                        hasDataErrors = True
                    End If
                    ' Same rule as the ST check above, applied to overtime hours and the
                    ' [PayCodeOT] section.
                    If ((summaryItem.OTHours <> 0) And (otOutputCode.Length = 0)) Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, schoolDictionary(summaryItem.SchoolID).Code, summaryItem.PersonName, $"Pay Code OT {iniPayCodeKey} is not in the CorporateV10.txt", payrollErrorDict)
                        hasDataErrors = True
                    ElseIf ((summaryItem.OTHours <> 0) And (otOutputCode.Length > 2)) Then
                        EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, schoolDictionary(summaryItem.SchoolID).Code, summaryItem.PersonName, $"Pay Code OT {iniPayCodeKey} is greater than two characters in the CorporateV10.txt", payrollErrorDict)
                        hasDataErrors = True
                    End If
                    ' A school code mapping is needed only when the worked school differs from the
                    ' primary school. The mapped value may be one to six characters long.
                    If (summaryItem.SchoolID <> summaryItem.PrimarySchoolID) Then
                        Dim schoolCodeForOutput As String = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolDictionary(summaryItem.SchoolID).Code.ToLower(), _iniDictionary).Trim()
                        If (schoolCodeForOutput.Trim().Length = 0) Then
                            EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, schoolDictionary(summaryItem.SchoolID).Code, summaryItem.PersonName, $"School Code {schoolDictionary(summaryItem.SchoolID).Code.ToLower()} is not in the CorporateV10.txt", payrollErrorDict)
                            hasDataErrors = True
                        ElseIf (schoolCodeForOutput.Trim().Length > 6) Then
                            EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, schoolDictionary(summaryItem.SchoolID).Code, summaryItem.PersonName, $"School Code {schoolDictionary(summaryItem.SchoolID).Code.ToLower()} is greater than six characters in the CorporateV10.txt", payrollErrorDict)
                            hasDataErrors = True
                        End If
                    End If
                Next

                ' do we process UDF data
                Dim personSsnUdfDictionary As Dictionary(Of Integer, Data.SSN_Key)
                ' The comparison ignores case. For "ZalnevelSSN" the else branch loads the
                ' structure from employeeKeyCode and checks only SSN errors, leaving
                ' usingUdfForImport False. Any other key takes this branch.
                If (String.Compare(employeeKeyCode.Trim(), "ZalnevelSSN", True) <> 0) Then

                    ' ok gonna need a person id to ssn and UDF structure
                    ' let's pick that kind of thing up first
                    If (String.Compare(employeeKeyCode.Trim(), "ZalnevelIDNum", True) = 0) Then
                        personSsnUdfDictionary = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personSsnUdfDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyCode, timeCardSummary)
                    End If


                    ' Add this udf set to our out put file
                    usingUdfForImport = True
                    ' A True result means key errors were recorded in payrollErrorDict.
                    If (EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyCode, personSsnUdfDictionary, schoolDictionary, payrollErrorDict, 6)) Then
                        hasDataErrors = True
                    End If

                    ' do we have a verify import file
                    Dim verifyfilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
                    ' The verify file is optional. A blank verifyfilepath skips the SSN check, the
                    ' verify-file load and the UDF file comparison entirely.
                    If (verifyfilePath.Trim().Length > 0) Then
                        ' check that file exists
                        If (Not File.Exists(verifyfilePath)) Then
                            MessageBox.Show($"The unable to find verify file {verifyfilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If

                        If (EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfDictionary, schoolDictionary, payrollErrorDict)) Then
                            hasDataErrors = True
                        End If

                        ' load the file into a dictionary
                        Dim ssnToEmployeeNumDict As New Dictionary(Of String, String)
                        ' Fills ssnToEmployeeNumDict from the verify file. It returns True when
                        ' the file holds duplicate SSNs or duplicate employee keys.
                        If (Me.LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ssnToEmployeeNumDict, verifyfilePath, payrollErrorDict, employeeKeyCode)) Then
                            hasDataErrors = True
                        End If

                        ' Compares the verify-file pairs with the loaded structures. The "-"
                        ' argument is passed through to the shared validator.
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKeyCode, timeCardSummary, ssnToEmployeeNumDict, personSsnUdfDictionary, schoolDictionary, payrollErrorDict, "-") Then
                            hasDataErrors = True
                        End If

                    End If

                Else
                    personSsnUdfDictionary = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyCode, timeCardSummary)

                    ' Perform validation tests on the data
                    If (EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfDictionary, schoolDictionary, payrollErrorDict)) Then
                        hasDataErrors = True
                    End If
                End If

                ' Any recorded error replaces the extract with an error report at the same path
                ' and stops here, so a partly valid extract is never written.
                If (hasDataErrors) Then
                    ' output the data errors to the file
                    Dim errorSummary As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {statusOutputFileName} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(payrollErrorDict, statusOutputFileName, errorSummary)
                    Return
                End If

                ' OK if we are still here shall we get down
                timeCardSummary = PreProcessTimeCards(timeCardSummary, paycodesDictionary, personSsnUdfDictionary, _iniDictionary)

                ' The shared builder turns the rows into output lines. usingUdfForImport tells it
                ' whether the UDF key structure applies.
                Dim list As List(Of String) = EtlSharedPayrollClass.BuildPayrollOutputFileForPayChex(timeCardSummary, personSsnUdfDictionary, usingUdfForImport, _iniDictionary, schoolDictionary)
                ' Lines are joined with no separator added here, so any line breaks must already
                ' be part of the lines.
                For Each line In list
                    outputFile.AppendFormat("{0}", line)
                Next

                ' Save the file
                If FileHelper.SaveDataToFile(outputFile.ToString, statusOutputFileName) Then
                    MessageBox.Show($"Results successfully saved to {statusOutputFileName}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Turns each summary into at most one ST row and one OT row, each tagged with its output
        ''' code in SecondaryPayCode, then merges rows that share person, schools and output code.
        ''' Example: 6 ST and 2 OT hours on one item give two rows, one with 6 ST and one with 2 OT.
        ''' </summary>
        Private Function PreProcessTimeCards(ByVal timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByVal paycodesDict As Dictionary(Of Integer, Data.PayCode), ByVal personSsnudfDict As Dictionary(Of Integer, Data.SSN_Key), ByVal iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) As BindingList(Of Data.TCSummaryHoursByPayCodeItem)
            Dim result As New BindingList(Of Data.TCSummaryHoursByPayCodeItem)
            Dim skipDictionary As Dictionary(Of String, String) = Nothing

            ' The skip section is optional. A person is excluded when [EmployeeSkip] holds their
            ' lowercased SSN_Key.Key with the value "True" in any case. When the section exists,
            ' every PersonID must be in personSsnudfDict, or the lookup throws.
            If (_iniDictionary.ContainsKey("[EmployeeSkip]")) Then
                skipDictionary = _iniDictionary("[EmployeeSkip]")
            End If


            ' loop through and create 
            '   ST timecard
            '   OT timecards
            For Each tcItem In timeCardSummary
                ' do we skip this guy
                If (Not skipDictionary Is Nothing AndAlso skipDictionary.ContainsKey(personSsnudfDict(tcItem.PersonID).Key.ToLower()) AndAlso String.Compare(skipDictionary(personSsnudfDict(tcItem.PersonID).Key.ToLower()).Trim(), "True", True) = 0) Then
                    ' we exclude this guy
                    Continue For
                End If

                ' actual pay code
                Dim iniPayCodeKey As String = paycodesDict(tcItem.Paycode).PayCodeName.Trim

                ' derive ST and OT out codes
                Dim stOutputCode As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", iniPayCodeKey.ToLower, iniDictionary).Trim
                ' The codes are looked up again here. The validation pass already guaranteed a
                ' nonblank code wherever the matching hours are nonzero.
                Dim otOutputCode As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", iniPayCodeKey.ToLower, iniDictionary).Trim

                ' do we have ST hours
                If (tcItem.STHours <> 0) Then
                    ' The ST row copies every identifying field but zeroes OT hours, so ST and OT
                    ' hours never share a row before merging.
                    Dim stTc As New Data.TCSummaryHoursByPayCodeItem
                    stTc.DepartmentID = tcItem.DepartmentID
                    stTc.PersonID = tcItem.PersonID
                    stTc.Paycode = tcItem.Paycode
                    ' The output code, not the source pay code, becomes part of the merge key
                    ' below. This is what lets different source codes combine.
                    stTc.SecondaryPayCode = stOutputCode
                    stTc.STHours = tcItem.STHours
                    stTc.OTHours = 0
                    stTc.EmployeeSchoolID = tcItem.EmployeeSchoolID
                    stTc.PersonName = tcItem.PersonName
                    stTc.SchoolID = tcItem.SchoolID
                    stTc.PrimarySchoolID = tcItem.PrimarySchoolID
                    stTc.WorkArea = tcItem.WorkArea
                    result.Add(stTc)
                End If

                ' OT 
                If (tcItem.OTHours <> 0) Then
                    ' Mirror of the ST copy, carrying only OT hours and the OT output code.
                    Dim otTc As New Data.TCSummaryHoursByPayCodeItem
                    otTc.DepartmentID = tcItem.DepartmentID
                    otTc.PersonID = tcItem.PersonID
                    otTc.Paycode = tcItem.Paycode
                    otTc.SecondaryPayCode = otOutputCode
                    otTc.STHours = 0
                    otTc.OTHours = tcItem.OTHours
                    otTc.EmployeeSchoolID = tcItem.EmployeeSchoolID
                    otTc.PersonName = tcItem.PersonName
                    otTc.SchoolID = tcItem.SchoolID
                    otTc.PrimarySchoolID = tcItem.PrimarySchoolID
                    otTc.WorkArea = tcItem.WorkArea
                    result.Add(otTc)
                End If
            Next

            ' Now search for any multiple occurrences in the same day
            ' if so combine the ST and OT hours and delete the extra entry
            ' This can happen when there are multiple composite pay codes
            ' that both maybe translated to a common matching pay code.
            ' Common example is Clock In Ticket can be of two types
            ' ClockInPH and ClockInPR.  However both may translate to 
            ' HK01.
            Dim dict As New Dictionary(Of String, Data.TCSummaryHoursByPayCodeItem)
            ' Counts entries looked at so demo mode can stop early.
            Dim count As Integer

            For Each tcItem In result
                ' In demo mode the loop stops after five entries, so the merged result holds at
                ' most five rows.
                If EtlSharedClass.IsDemo AndAlso count = 5 Then Exit For
                count += 1

                ' Example: two rows for the same person and schools whose pay codes both map to
                ' HK01 get the same key, so 4 ST and 3 ST hours merge into one row with 7 ST
                ' hours.
                Dim key As String = $"{tcItem.PersonID}_{tcItem.EmployeeSchoolID}_{tcItem.PrimarySchoolID}_{tcItem.SchoolID}_{tcItem.SecondaryPayCode}"

                ' The first row seen for a key is stored and kept. Later rows with that key only
                ' add their hours to it.
                If (dict.ContainsKey(key)) Then
                    ' Add Hours to Existing Entry
                    dict(key).STHours += tcItem.STHours
                    ' Hours are added to the stored object itself, which is also the instance held
                    ' in result.
                    dict(key).OTHours += tcItem.OTHours
                Else
                    ' Add a new entry
                    dict.Add(key, tcItem)
                End If
            Next

            ' Extract the compressed time cards to a final result
            Dim finalResult As New BindingList(Of Data.TCSummaryHoursByPayCodeItem)

            ' The merged rows are copied into a new BindingList, which is returned in place of the
            ' unmerged list.
            For Each kvp As KeyValuePair(Of String, Data.TCSummaryHoursByPayCodeItem) In dict
                finalResult.Add(kvp.Value)
            Next

            Return finalResult
        End Function

        ''' <summary>
        ''' Reads "ssn,employeeId" lines from the verify file into importSsnKeyDictionary. The first
        ''' value seen for a duplicate SSN is kept, and each duplicate SSN or employee key is
        ''' recorded. Returns True if any duplicate was found.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), ByVal filePath As String, ByRef errorDict As Dictionary(Of Support.PayrollError, List(Of String)), ByVal employeeKey As String) As Boolean
            Dim dataErrors As Boolean
            Dim importSsnKeyList As New List(Of String)

            ' better safe than sorry, with possible key stored as string.
            ' let's rip out all the extra spaces first
            Dim regexForLotsOfSpace As New System.Text.RegularExpressions.Regex("\s+")

            ' Using disposes the reader even if reading or error recording throws.
            Using reader As New StreamReader(filePath)
                Try
                    ' Peek returns -1 at end of stream, so the loop reads every line once.
                    Do While reader.Peek <> -1
                        ' Runs of whitespace collapse to one space before splitting on commas. For
                        ' example "123  45,   E9" becomes fields "123 45" and " E9"; the fields
                        ' themselves are not trimmed.
                        Dim values = Split(regexForLotsOfSpace.Replace(reader.ReadLine(), " "), ",")

                        ' Lines with fewer than two fields, such as blank lines, are ignored.
                        ' Fields beyond the second are unused.
                        If values.Length > 1 Then
                            Dim ssn As String = values(0)
                            Dim employeeId As String = values(1)
                            If (importSsnKeyDictionary.ContainsKey(ssn)) Then
                                dataErrors = True
                                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, employeeId, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, employeeId)
                            End If

                            ' Employee ids are compared after trimming, so " E9" and "E9" count as
                            ' duplicates. The dictionary value keeps the untrimmed form.
                            If (importSsnKeyList.Contains(employeeId.Trim())) Then
                                dataErrors = True
                                EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, employeeId, $"{employeeKey} {employeeId} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyList.Add(employeeId.Trim())
                            End If
                        End If
                    Loop

                Catch ex As Exception
                    Throw

                Finally
                    reader.Close()
                End Try
            End Using

            ' Stays False unless at least one duplicate was seen.
            Return dataErrors
        End Function

#End Region

#Region " General Ledger / Deposit Report "

        ''' <summary>
        ''' Sums GL amounts into one CSV row per run of consecutive entries sharing region, school
        ''' and account. Debits and credits are kept apart, and the account is remapped through
        ''' [GLAcctCrossRef] when a mapping exists.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                Dim list As List(Of Data.GLJournalSummaryInfo) = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim sb As New StringBuilder(100000)
                Dim crossReferenceDictionary As Dictionary(Of String, String)

                ' The cross-reference is used only when the section exists and has entries.
                ' Otherwise an empty map makes every lookup fall through.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    crossReferenceDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    crossReferenceDictionary = New Dictionary(Of String, String)
                End If

                Dim debitAmount As Decimal = 0
                Dim creditAmount As Decimal = 0
                Dim regionCode As String = String.Empty
                Dim schoolCode As String = String.Empty
                Dim glAccountNumber As String = String.Empty
                ' hasRows marks that at least one entry was read, so the last pending group gets
                ' flushed after the loop.
                Dim hasRows As Boolean = False
                Dim rowCount As Integer = 0

                sb.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)
                ' Grouping merges only adjacent rows. The account comparison ignores case, while
                ' school and region compare exactly. Entries for one key separated by other keys
                ' produce separate output rows.
                For Each glos As Data.GLJournalSummaryInfo In list
                    ' If glAccountNumber has not been set change in this record to so indicate that we are moving to another glAccountNumber, school or region
                    If (Not String.IsNullOrEmpty(glAccountNumber) AndAlso (String.Compare(glos.GlAccountNumber, glAccountNumber, True) <> 0 OrElse glos.SchoolCode <> schoolCode OrElse glos.RegionCode <> regionCode)) Then
                        ' Reached when the current entry starts a new group, so the totals held
                        ' now belong to the previous group.
                        rowCount += 1
                        ' Remapping happens after the change test, so group boundaries follow the
                        ' raw account numbers. Keys are looked up in lowercase.
                        If (crossReferenceDictionary.ContainsKey(glAccountNumber.ToLower)) Then
                            glAccountNumber = crossReferenceDictionary(glAccountNumber.ToLower)
                        End If

                        ' A negative total moves to the other column. For example, debit 100 and
                        ' credit -30 become debit 130 and credit 0; debit -20 and credit 50 become
                        ' debit 0 and credit 70.
                        If (creditAmount < 0) Then
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = 0
                        ElseIf (debitAmount < 0) Then
                            creditAmount += Math.Abs(debitAmount)
                            debitAmount = 0
                        End If

                        ' In demo mode the loop exits on the fifth break before writing. The fifth
                        ' group's totals are still held and are written by the trailing block.
                        If (EtlSharedClass.IsDemo AndAlso rowCount >= 5) Then Exit For
                        ' Groups that net to zero in both columns are left out. The format
                        ' zero-pads sixteen integer digits, so 1234.5 prints as
                        ' 0000000000001234.50.
                        If (creditAmount <> 0 OrElse debitAmount <> 0) Then sb.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, schoolCode, glAccountNumber, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine)
                        debitAmount = 0
                        creditAmount = 0
                    End If

                    ' The current entry becomes the pending group, and its amount is added below.
                    glAccountNumber = glos.GlAccountNumber
                    regionCode = glos.RegionCode
                    schoolCode = glos.SchoolCode

                    If (glos.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit) Then
                        debitAmount += glos.Amount
                    Else
                        creditAmount += glos.Amount
                    End If
                    hasRows = True
                Next

                ' The last group never meets a break inside the loop, so it is written here. An
                ' empty list writes only the header.
                If (hasRows) Then
                    If (crossReferenceDictionary.ContainsKey(glAccountNumber.ToLower)) Then
                        glAccountNumber = crossReferenceDictionary(glAccountNumber.ToLower)
                    End If

                    If (creditAmount < 0) Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0
                    ElseIf (debitAmount < 0) Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0
                    End If

                    If (creditAmount <> 0 OrElse debitAmount <> 0) Then sb.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, schoolCode, glAccountNumber, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine)
                End If

                ' The save result is not checked, and the flag is added whether or not the save
                ' succeeded.
                Dim fileName As String = $"{_folderName}\GL{_filename}"
                FileHelper.SaveDataToFile(sb.ToString, fileName)
                _glFileKey += 1
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one CSV row per deposit summary entry, remapping account numbers through
        ''' [GLAcctCrossRef] the same way as the GL file, then adds 2 to _glFileKey.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim list As List(Of Data.GLDepositReportSummaryInfo) = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim sb As New StringBuilder(100000)
                Dim crossReferenceDictionary As Dictionary(Of String, String)
                Dim accountNumber As String

                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    crossReferenceDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    crossReferenceDictionary = New Dictionary(Of String, String)
                End If

                Dim rowCount As Integer = 0

                sb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)
                For Each drsi As Data.GLDepositReportSummaryInfo In list
                    ' The count rises before the row is written, so demo mode still outputs five
                    ' rows before stopping.
                    rowCount += 1
                    If (crossReferenceDictionary.ContainsKey(drsi.GlAccountNumber.ToLower)) Then
                        accountNumber = crossReferenceDictionary(drsi.GlAccountNumber.ToLower)
                    Else
                        accountNumber = drsi.GlAccountNumber
                    End If
                    ' Amount and the batch value are written with default formatting. The post
                    ' date uses a day, abbreviated month and four-digit year.
                    sb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", drsi.RegionCode, drsi.SchoolCode, accountNumber, drsi.PostDate.ToString("dd MMM yyyy"), drsi.SchoolDepositNumber, drsi.Amount, drsi.IsTEBatch, Environment.NewLine)
                    If (EtlSharedClass.IsDemo AndAlso rowCount >= 5) Then Exit For
                Next

                Dim fileName As String = $"{_folderName}\DR{_filename}"
                FileHelper.SaveDataToFile(sb.ToString, fileName)
                ' Added after the save regardless of its result, marking the deposit file in the
                ' flag sum.
                _glFileKey += 2
            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

    End Class

End Namespace
