' Builds extract files from time-card and deposit data for one region and date range, using a
' nested section-to-key settings dictionary shared with the caller. ProcessExtract chooses a path
' by the target usage. The payroll path loads time-card summaries and validates pay-code mappings,
' employee keys and an optional verify file. It then either writes the collected errors to the
' extract path or writes one file per school plus a combined file. The general-ledger path
' validates the settings each deposit needs, groups deposit lines by company code and offset code,
' writes one CSV per company and a combined file, then moves the region's ledger posting limit
' forward. Fields set in the constructor feed every step, and _extractFilePath is reassigned while
' per-school files are written.
Imports CorporateV10.Data
Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Support
Imports CorporateV10.Data.Collections

Namespace BusinessLayer.Center
    ''' <summary>
    ''' Each instance serves one extract run. ProcessExtract reads the folder, file name, region,
    ''' dates and settings that only the parameterized constructor assigns.
    ''' </summary>
    Friend NotInheritable Class Center8101900097

        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' Selects the branch ProcessExtract runs. Values other than Payroll and General_Ledger
        ''' produce no output.
        ''' </summary>
        Private ReadOnly _targetUsage As UsageContent
        Private ReadOnly _regionId As Integer
        Private ReadOnly _startDate As Date = #1/1/1900#
        ''' <summary>
        ''' Period end used in payroll record keys and, plus one day, as the new ledger posting
        ''' limit.
        ''' </summary>
        Private _endDate As Date = #1/1/1900#
        ''' <summary>
        ''' Path where the combined output or the error report is written. BuildPayrollOutputFile
        ''' points it at each per-school file in turn and then restores it.
        ''' </summary>
        Private _extractFilePath As String = ""
        ''' <summary>
        ''' Created fresh by each ProcessExtract call with room for a million characters. Only the
        ''' general-ledger path fills and saves it.
        ''' </summary>
        Private _outputDataSB As StringBuilder
        ''' <summary>
        ''' Maps a section name, brackets included, to its key/value map. The parameterized
        ''' constructor replaces this initial instance with the caller's dictionary, so both refer
        ''' to one object.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Collects payroll errors by category. It is reset at the start of each payroll run and
        ''' written out only when a check fails.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        ''' <summary>
        ''' Maps a school id to its school record, used for school codes in settings lookups, file
        ''' names and messages. Any id missing here makes the indexer throw.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)
        ''' <summary>
        ''' Two header lines, one per record shape: the four-column employee line and the detail
        ''' line that adds line number, category, code and hours. Only the per-school payroll files
        ''' start with it, not the combined file.
        ''' </summary>
        Private ReadOnly _payrollHeader As String = $"RECTYPE,EMPLOYEE,PEREND,TIMECARD{Environment.NewLine}RECTYPE,EMPLOYEE,PEREND,TIMECARD,LINENUM,CATEGORY,EARNDED,HOURS{Environment.NewLine}"

        ''' <summary>
        ''' Leaves every field at its declared initial value, so ProcessExtract cannot run
        ''' meaningfully on an instance built this way.
        ''' </summary>
        Public Sub New()
            'reserved as Default Constructor
        End Sub

        ''' <summary>
        ''' Trims the folder and file names, builds the default extract path from them, stores the
        ''' remaining arguments and loads the school dictionary once for this instance.
        ''' </summary>
        Public Sub New(ByVal folder As String, ByVal filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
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
                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()

            Catch e As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Allocates a new output buffer on each call, so repeated calls do not accumulate output.
        ''' </summary>
        Public Sub ProcessExtract()
            Try
                _outputDataSB = New StringBuilder(1000000)

                If _targetUsage = UsageContent.Payroll Then
                    ' A fresh error dictionary keeps errors from an earlier payroll run on this
                    ' instance from carrying over.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                    ProcessPayroll()

                ElseIf _targetUsage = UsageContent.General_Ledger Then

                    ' False means validation failed and the errors were already written. In that
                    ' case the combined file is not saved and the posting limit is not moved.
                    If ProcessDepositReports() = False Then
                        Return
                    End If
                    If FileHelper.SaveDataToFile(_outputDataSB.ToString(), _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' Runs whenever deposit processing returned True, including when there were no
                    ' deposits. The new limit is the day after the period end.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)

                End If
            Catch e As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Runs the payroll checks in a fixed order and builds output only when none failed. Each
        ''' check adds to _payrollErrorDict and sets hasPayrollErrors instead of stopping, so one
        ''' run reports every problem found. Only an empty summary, a missing employeekey setting or
        ''' a missing verify file end the run early, with a message box and no file.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)

                'Remove any personIds associated with timecards with skipTransfer flags
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                ' Checked after skip-flagged time cards are removed, so a range whose cards were
                ' all skipped also counts as empty.
                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                '*******************************************************************************************************************************************************
                '**********************************Check for Employee Key fields, errors and afetr validation replace the TimeCardSummary PersonId with the Employee Key
                '*******************************************************************************************************************************************************
                Dim empoyeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                ' The employeekey value also selects the source of employee keys below and appears
                ' in duplicate-key messages.
                If empoyeeKey.Trim().Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                Dim hasPayrollErrors As Boolean
                ' Every item.Paycode must be present here, since the indexer throws on an unknown
                ' id.
                Dim payCodeDictionary As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary()
                Dim payCodeName As String
                Dim payCodeST As String
                Dim payCodeOT As String
                ' A mapping is required only for hour types that are non-zero. A row with 8 ST
                ' hours and 0 OT hours needs only a [PayCodeST] entry.
                For Each item As TCSummaryHoursByPayCodeItem In timeCardSummary
                    payCodeName = payCodeDictionary(item.Paycode).PayCodeName.Trim()
                    ' Settings keys are lower-cased pay-code names. An empty result means the pay
                    ' code has no mapped code for that hour type.
                    payCodeST = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower(), _iniDictionary).Trim()
                    payCodeOT = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower(), _iniDictionary).Trim()


                    'check if the PayCode is found in INI file
                    If item.STHours <> Decimal.Zero And payCodeST.Length = 0 Then
                        'log error
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, item.PersonName, $"Pay Code ST {payCodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        hasPayrollErrors = True
                    End If
                    If item.OTHours <> Decimal.Zero And payCodeOT.Length = 0 Then
                        'log error
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, item.PersonName, $"Pay Code OT {payCodeName} is not in the CorporateV10.txt", _payrollErrorDict)
                        hasPayrollErrors = True
                    End If

                Next
                '****************************************************************************************
                '**********************************Retrieve SSN_Key or replce the array PersonId with the below IF - END IF

                Dim personSsnUdfStructureDict As Dictionary(Of Integer, SSN_Key)
                ' "ZalnevelIDNum" is matched case-insensitively.
                If String.Compare(empoyeeKey.Trim(), "ZalnevelIDNum", True) = 0 Then
                    'This retrieves the SSNKey data from the Zalnevel system
                    personSsnUdfStructureDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                Else
                    'This uses the TC_Pay_Udf Table to retrieve the SSNKey data that was uploaded before the ETL process
                    personSsnUdfStructureDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(empoyeeKey, timeCardSummary)
                End If

                '1) Each person would only have One SSN Key, otherwise, the top most shall be selected.
                '2) Any person without an SSN Key will be identified as an error
                '3) Every SSN Key must be 11 digits beginning and end with a digit, but dashes (-) are allowed in the middle
                '       Replaces the personId in the TimeCardSummary Key with SSN_key AndAlso Validates SSN_Key = SSN_Key
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSchoolSpecificKeyErrors(empoyeeKey, personSsnUdfStructureDict, _schoolsDict, _payrollErrorDict, 1000) Then
                    ' The key map is validated whether or not a verify file is configured.
                    hasPayrollErrors = True
                End If


                '*********************************************************************************************************
                '**********************************Verify process should start from this point 
                '*********************************************************************************************************
                ' NOTE: This will validate against the verify file, if one is indicated by INI_iniDictionary in the Corporate Settings INI file
                Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim()
                ' An empty verifyfilepath setting skips all verify-file checks. A path that is set
                ' but missing aborts the run before any error file is written.
                If verifyFilePath.Trim().Length > 0 Then
                    If IO.File.Exists(verifyFilePath) = False Then
                        MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If

                    'must have the SSN Key present before you can complete this process
                    '1) Each person in the personSSNLKeylStructureDict would only have One SSN Key, otherwise, the top most shall be selected.
                    '2) Any person without an SSN Key will be identified as an error
                    '3) Every SSN Key must be 11 digits beginning and end with a digit, but dashes (-) are allowed in the middle
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfStructureDict, _schoolsDict, _payrollErrorDict) Then
                        hasPayrollErrors = True
                    End If

                    ' The loader below fills this with SSN text mapped to employee key from the
                    ' verify file, and the UDF check compares against it.
                    Dim importSSNToKeyDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
                    If LoadEmployeeKeyPayrollImportSSNToKeyDictionary(importSSNToKeyDictionary, verifyFilePath, _payrollErrorDict, empoyeeKey) Then
                        hasPayrollErrors = True
                    End If

                    'Checks to insure the data element in the UDF matches the value in the verify File
                    If EtlSharedPayrollClass.ValidateUdfFileData(empoyeeKey, timeCardSummary, importSSNToKeyDictionary, personSsnUdfStructureDict, _schoolsDict, _payrollErrorDict, "-") Then
                        hasPayrollErrors = True
                    End If

                End If

                ' Errors go to the default extract path, so a failed run leaves an error report
                ' where the payroll output would have been.
                If hasPayrollErrors Then
                    Dim output As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, output)
                    Return
                End If
                ' The output step indexes the key map by every person id in the summary, so a
                ' person absent from it makes the indexer throw.
                BuildPayrollOutputFile(timeCardSummary, payCodeDictionary, personSsnUdfStructureDict)
            Catch e As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Reads the verify file into importSsnKeyDictionary, keeping the first employee key for
        ''' each SSN, and returns True if any SSN or employee key repeats. Runs of whitespace are
        ''' collapsed to one space and each line is trimmed before splitting. So "S1 &lt;tab&gt; K1
        ''' extra" yields S1 and K1, and the third token is ignored.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSSNToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), ByVal filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
            Dim validationErrors As Boolean
            Dim pattern As String = "\s+"
            Dim rgx As Regex = New Regex(pattern)
            Dim empKeyList As New List(Of String)

            Using sr As New IO.StreamReader(filePath)
                Try
                    While sr.Peek() <> -1
                        Dim line As String = rgx.Replace(sr.ReadLine(), " ").Trim
                        Dim lineItems() As String = Split(line, " ")
                        ' Blank and single-token lines never reach the dictionary or the duplicate
                        ' checks.
                        If lineItems.Length > 1 Then
                            Dim ssn As String = lineItems(0)
                            Dim empKey As String = lineItems(1)
                            ' A repeated SSN keeps its first key and is reported with the SSN and
                            ' the second key.
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                validationErrors = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empKey, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, empKey)
                            End If

                            ' Employee keys are compared after trimming, independently of the SSN
                            ' check, so one line can record two errors.
                            If empKeyList.Contains((empKey.Trim())) Then
                                validationErrors = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empKey, $"{employeeKey} {empKey} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                empKeyList.Add(empKey.Trim())
                            End If

                        End If
                    End While
                Catch e As Exception
                    Throw
                Finally
                    sr.Close()
                End Try
            End Using

            Return validationErrors
        End Function

        ''' <summary>
        ''' Groups the validated summary rows by school and merges hours per employee and mapped
        ''' code. It writes one file per school, each with the header, plus a combined file with a
        ''' banner per school. Schools appear in the order their ids first occur in the summary.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key))
            If timeCardSummary.Count = 0 Then
                Return
            End If

            'Break into schools
            Dim timeCardsSchool As New Dictionary(Of Integer, List(Of TCSummaryHoursByPayCodeItem))
            ' Records school ids in first-seen order, which sets the order of the per-school
            ' output.
            Dim schoolIds As New List(Of Integer)
            For Each item As TCSummaryHoursByPayCodeItem In timeCardSummary
                If timeCardsSchool.ContainsKey(item.SchoolID) Then
                    timeCardsSchool(item.SchoolID).Add(item)
                Else
                    Dim itemList As New List(Of TCSummaryHoursByPayCodeItem)
                    itemList.Add(item)
                    timeCardsSchool.Add(item.SchoolID, itemList)
                    If schoolIds.Contains(item.SchoolID) = False Then
                        schoolIds.Add(item.SchoolID)
                    End If
                End If
            Next

            Dim schoolsPayrollStrings As New Dictionary(Of Integer, StringBuilder)
            ' Both maps stay empty when the settings lack the section, so every employee is kept
            ' and no pay code counts as an accrual.
            Dim employeeSkipDict As New Dictionary(Of String, String)
            Dim accrualsDict As New Dictionary(Of String, String)

            If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                employeeSkipDict = _iniDictionary("[EmployeeSkip]")
            End If

            If _iniDictionary.ContainsKey("[Accruals]") Then
                accrualsDict = _iniDictionary("[Accruals]")
            End If


            For Each schoolid As Integer In schoolIds

                ' Merging is per school: the same employee and code at two schools gives two
                ' separate lines.
                Dim sageItems As New Dictionary(Of String, SagePayrollItem)
                schoolsPayrollStrings.Add(schoolid, New StringBuilder(10000))

                For Each item As TCSummaryHoursByPayCodeItem In timeCardsSchool(schoolid)
                    ' An employee is skipped when [EmployeeSkip] maps the lower-cased employee key
                    ' to "True" in any letter case. The person id must exist in the key map or the
                    ' indexer throws.
                    If employeeSkipDict Is Nothing = False AndAlso employeeSkipDict.ContainsKey(personSsnudfDict(item.PersonId).Key.ToLower()) AndAlso
                            String.Compare(employeeSkipDict(personSsnudfDict(item.PersonId).Key.ToLower()).Trim(), "True", True) = 0 Then
                        Continue For
                    End If

                    Dim payCodeName As String = paycodesDict(item.Paycode).PayCodeName.Trim()
                    Dim isAccural As Boolean
                    ' An accrual needs an [Accruals] entry for the lower-cased pay-code name whose
                    ' value is "true" in any case. The flag is copied onto each new item.
                    If accrualsDict.ContainsKey(payCodeName.ToLower()) AndAlso accrualsDict(payCodeName.ToLower()).ToLower() = "true" Then
                        isAccural = True
                    Else
                        isAccural = False
                    End If
                    Dim payCodeST As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower(), _iniDictionary).Trim()
                    Dim payCodeOT As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower(), _iniDictionary).Trim()
                    Dim dictKey As String
                    If item.STHours > Decimal.Zero Then
                        ' The key starts with the employee header text "1,<employee key>,<period
                        ' end>,<employee key>" and ends with " | <mapped code>", so rows sharing
                        ' employee and code merge. For example, ST rows of 4.5 and 3.5 hours
                        ' mapped to one code give one item of 8 hours. Only positive hours create
                        ' or extend items.
                        dictKey = String.Format("1,{0},{1},{0} | {2}", personSsnudfDict(item.PersonId).Key, _endDate.ToString("yyyMMdd"), payCodeST)
                        If sageItems.ContainsKey(dictKey) Then
                            ' An existing item keeps the accrual flag of the row that created it.
                            sageItems(dictKey).Hours += item.STHours
                        Else
                            Dim newSageItemST As SagePayrollItem = New SagePayrollItem() With {.EmployeeFileNumber = personSsnudfDict(item.PersonId).Key, .Paycode = payCodeST, .Hours = item.STHours, .IsAccural = isAccural}
                            sageItems.Add(dictKey, newSageItemST)
                        End If
                    End If

                    ' OT hours use a key built with the OT code, so they merge with ST hours only
                    ' when both settings map to the same code.
                    If item.OTHours > Decimal.Zero Then
                        dictKey = String.Format("1,{0},{1},{0} | {2}", personSsnudfDict(item.PersonId).Key, _endDate.ToString("yyyMMdd"), payCodeOT)
                        If sageItems.ContainsKey(dictKey) Then
                            sageItems(dictKey).Hours += item.OTHours
                        Else
                            Dim newSageItemOT As SagePayrollItem = New SagePayrollItem() With {.EmployeeFileNumber = personSsnudfDict(item.PersonId).Key, .Paycode = payCodeOT, .Hours = item.OTHours, .IsAccural = isAccural}
                            sageItems.Add(dictKey, newSageItemOT)
                        End If
                    End If


                Next

                Dim sortedKeys As New List(Of String)
                For Each item As KeyValuePair(Of String, SagePayrollItem) In sageItems
                    sortedKeys.Add(item.Key)
                Next
                ' Sorting keeps all keys of one employee together, because the header prefix comes
                ' first, and orders that employee's codes by text.
                sortedKeys.Sort()

                ' Detail line numbers restart at 1000 for each employee and rise by 1000. An
                ' employee with three codes gets 1000, 2000 and 3000.
                Dim lastEmp As Integer = 1000

                Dim lastEmpKey As String = ""
                For Each key As String In sortedKeys
                    ' Cutting before the character that precedes "|" drops the " | code" tail and
                    ' leaves the header text. A new header line is written whenever that text
                    ' changes.
                    If lastEmpKey <> key.Substring(0, key.IndexOf("|", StringComparison.Ordinal) - 1).Trim() Then
                        lastEmpKey = key.Substring(0, key.IndexOf("|", StringComparison.Ordinal) - 1).Trim()
                        lastEmp = 1000
                        schoolsPayrollStrings(schoolid).Append(lastEmpKey & Environment.NewLine)
                    End If
                    ' The item formats its own detail line from the line number and the period
                    ' end.
                    schoolsPayrollStrings(schoolid).Append(sageItems(key).ToString(lastEmp, _endDate) & Environment.NewLine)
                    lastEmp += 1000
                Next

            Next

            Dim finalOutputSB As New StringBuilder(100000)

            'replace each individual school start
            Dim indName As String
            ' Takes everything after the first dot of the output name as the per-school suffix.
            ' "payroll.csv" gives "csv", and a name with no dot is used whole because IndexOf
            ' returns -1.
            Dim path As String = _filename.Substring(_filename.IndexOf(".", StringComparison.Ordinal) + 1)
            For Each item As KeyValuePair(Of Integer, StringBuilder) In schoolsPayrollStrings
                indName = _schoolsDict(item.Key).Code
                ' Each school's file is "<school code>.<suffix>" in the output folder. The field
                ' is reassigned here and reset after the loop.
                _extractFilePath = $"{_folderName}\{indName & "." & path }"
                FileHelper.SaveDataToFile(_payrollHeader & item.Value.ToString(), _extractFilePath)
                finalOutputSB.Append("---------------  " & _schoolsDict(item.Key).SchoolName & " Payroll Information  ---------------" & Environment.NewLine)
                finalOutputSB.Append(item.Value.ToString())
                finalOutputSB.Append(Environment.NewLine & Environment.NewLine & Environment.NewLine)
            Next
            ' Restores the caller's file name so the combined output, and any later use of the
            ' field, point at it.
            _extractFilePath = $"{_folderName}\{_filename}"
            FileHelper.SaveDataToFile(finalOutputSB.ToString(), _extractFilePath)

            MessageBox.Show("Results successfully saved", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End Sub


        ''' <summary>
        ''' Looks up the four settings each deposit needs and collects one message for each missing
        ''' one. If any message exists, it shows a notice, writes the messages to the extract path
        ''' and returns True. Company and bank codes are keyed by lower-cased school code. Offset
        ''' and document-reference codes come from a StartsWith lookup on the lower-cased deposit
        ''' comment.
        ''' </summary>
        Private Function AreThereValidationErrors(glData As List(Of GLDepositReportSummaryInfo)) As Boolean
            Dim errorStringSB As New StringBuilder(5000)
            For Each item As GLDepositReportSummaryInfo In glData
                Dim masCompanyCode As String = INI_SharedFileHander.RetrieveBaseValue($"[MASCompanyCode]", _schoolsDict(item.SchoolID).Code.ToLower(), _iniDictionary).Trim()
                Dim bankCode As String = INI_SharedFileHander.RetrieveBaseValue("[BankCode]", _schoolsDict(item.SchoolID).Code.ToLower(), _iniDictionary).Trim()
                Dim offSetCode As String = INI_SharedFileHander.RetrieveStartsWithBaseValue("[OffSet]", item.Comment.ToLower(), _iniDictionary).Trim()
                Dim docRefCode As String = INI_SharedFileHander.RetrieveStartsWithBaseValue("[DocRef]", item.Comment.ToLower(), _iniDictionary).Trim()

                If (masCompanyCode.Trim().Length = 0) Then
                    errorStringSB.AppendFormat("MAS Company Code Error: Zalnevel School Code {0} is missing from CorporateV10.txt.{1}", _schoolsDict(item.SchoolID).Code.ToLower(), Environment.NewLine)
                End If

                If (bankCode.Trim().Length = 0) Then
                    errorStringSB.AppendFormat("Bank Code Error: Zalnevel School Code {0} is missing from CorporateV10.txt.{1}", _schoolsDict(item.SchoolID).Code.ToLower(), Environment.NewLine)
                End If

                If (offSetCode.Trim().Length = 0) Then
                    errorStringSB.AppendFormat("OffSet Code Error: OffSet Code for '{0}' is missing from CorporateV10.txt.{1}", item.Comment.ToLower(), Environment.NewLine)
                End If

                If (docRefCode.Trim().Length = 0) Then
                    errorStringSB.AppendFormat("DecRef Code Error: DecRef Code for '{0}' is missing from CorporateV10.txt.{1}", item.Comment.ToLower(), Environment.NewLine)
                End If

            Next

            ' Every message is far longer than five characters, so a single missing setting makes
            ' this True.
            If (errorStringSB.ToString().Trim().Length > 5) Then
                MsgBox($"Errors have been discovered which prevent further processing of the Deposit Report Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review", , "Validation Errors")
                FileHelper.SaveDataToFile(errorStringSB.ToString(), _extractFilePath)
                Return True
            Else
                Return False
            End If

        End Function

        Private Function ProcessDepositReports() As Boolean

            Try
                Dim reportData As List(Of GLDepositReportSummaryInfo) = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

                'Check for Validation errors
                If reportData.Count > 0 AndAlso AreThereValidationErrors(reportData) Then
                    Return False
                End If

                Dim schoolDeposits As New Dictionary(Of String, Dictionary(Of String, List(Of String)))
                Dim orderedOffSetCode As New List(Of String)
                Dim masCompanyCode As String
                Dim offSetCode As String
                Dim docRefCode As String
                Dim bankCode As String
                ' The combined file gets this one header line, and each company file below gets
                ' its own copy.
                _outputDataSB.Append($"{"Company Code"},{"OffSet"},{"Doc Refer"},{"Post Date"},{"Date"},{"Account Number"},{"Amount"},{"Bank Code"}{Environment.NewLine}")
                For Each item As GLDepositReportSummaryInfo In reportData

                    ' The company code is lower-cased here, and it serves as both the grouping key
                    ' and part of the per-company file name.
                    masCompanyCode = INI_SharedFileHander.RetrieveBaseValue($"[MASCompanyCode]", _schoolsDict(item.SchoolID).Code.ToLower(), _iniDictionary).Trim().ToLower()
                    offSetCode = INI_SharedFileHander.RetrieveStartsWithBaseValue("[OffSet]", item.Comment.ToLower(), _iniDictionary).Trim()
                    docRefCode = INI_SharedFileHander.RetrieveStartsWithBaseValue("[DocRef]", item.Comment.ToLower(), _iniDictionary).Trim()
                    bankCode = INI_SharedFileHander.RetrieveBaseValue("[BankCode]", _schoolsDict(item.SchoolID).Code.ToLower(), _iniDictionary).Trim()

                    'Collect ordered offset codes
                    If orderedOffSetCode.Contains(offSetCode) = False Then
                        orderedOffSetCode.Add(offSetCode)
                    End If

                    ' The document reference is the configured prefix, a space and the deposit
                    ' number. The post date fills both date columns in invariant month/day/year
                    ' form, and the account number column holds a single space.
                    Dim outputLine = $"{masCompanyCode},{offSetCode},{docRefCode & " " & item.SchoolDepositNumber},{item.PostDate.ToString("MM/d/yyyy", System.Globalization.CultureInfo.InvariantCulture)},{item.PostDate.ToString("MM/d/yyyy", System.Globalization.CultureInfo.InvariantCulture)}, ,{item.Amount},{bankCode}{Environment.NewLine}"
                    ' Lines are grouped by company code and then by offset code, keeping report
                    ' order inside each group.
                    If schoolDeposits.ContainsKey(masCompanyCode) Then
                        If schoolDeposits(masCompanyCode).ContainsKey(offSetCode) Then
                            schoolDeposits(masCompanyCode)(offSetCode).Add(outputLine)
                        Else
                            Dim itemList As New List(Of String)
                            itemList.Add(outputLine)
                            schoolDeposits(masCompanyCode).Add(offSetCode, itemList)
                        End If
                    Else
                        Dim itemList As New List(Of String)
                        itemList.Add(outputLine)
                        Dim offSetDict As New Dictionary(Of String, List(Of String))
                        offSetDict.Add(offSetCode, itemList)
                        schoolDeposits.Add(masCompanyCode, offSetDict)
                    End If


                Next

                orderedOffSetCode.Sort()

                ' Companies are written in the dictionary's enumeration order. Each line goes to
                ' both the company buffer and the combined buffer, so the combined file is ordered
                ' by company, then by offset.
                For Each schoolData As KeyValuePair(Of String, Dictionary(Of String, List(Of String))) In schoolDeposits
                    Dim individualsSchool As New StringBuilder(5000)
                    individualsSchool.Append($"{"Company Code"},{"OffSet"},{"Doc Refer"},{"Post Date"},{"Date"},{"Account Number"},{"Amount"},{"Bank Code"}{Environment.NewLine}")
                    For Each offSet As String In orderedOffSetCode
                        If schoolData.Value.ContainsKey(offSet) Then
                            For Each line As String In schoolData.Value(offSet)
                                _outputDataSB.Append(line)
                                individualsSchool.Append(line)
                            Next
                        End If
                    Next
                    ' Each company's file is named "<lower-cased company code>_MAS.csv" in the
                    ' output folder.
                    Dim individualsFileName = $"{_folderName}\{schoolData.Key}_MAS.csv"
                    FileHelper.SaveDataToFile(individualsSchool.ToString(), individualsFileName)
                Next

                ' True tells ProcessExtract to save the combined buffer and move the posting
                ' limit.
                Return True
            Catch e As Exception
                Throw
            End Try
        End Function

    End Class
End Namespace
