' Exports payroll and general ledger data for one region and date range to fixed-width and
' comma-separated text files. The exports are driven by a settings dictionary that maps each
' section to its key/value pairs. All work happens inside the parameterized constructor, which
' picks the payroll path or the ledger path from the requested usage. The payroll path loads
' time-card summaries and checks settings, employee keys and an optional verify file, collecting
' every data problem into one error dictionary. It then either writes those errors out or builds
' the extract through PreProcessTimeCards and the nested DalvaroStatePayrollObject, which buckets
' hours into fourteen daily slots. The ledger path writes a merged GL summary file and then a
' deposit report file, each adding to a shared counter that selects the closing message box.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center
''' <summary>
''' Implements IEtl; the fields are set only in the constructor, which both configures and runs the
''' export, and every processing method is private.
''' </summary>
Public Class Center4401295702
    Implements IEtl
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    Private ReadOnly _startDate As Date = #1/1/1900#
    Private ReadOnly _endDate As Date = #1/1/1900#
    Private ReadOnly _regionId As Integer
    ''' <summary>
    ''' Sections are keyed by bracketed names such as "[PayCode]", "[PayrollKeys]",
    ''' "[GLAcctCrossRef]" and "[EmployeeSkip]"; the constructor replaces this default with the
    ''' caller's dictionary object, so both refer to the same instance.
    ''' </summary>
    Private _iniDictionary As New System.Collections.Generic.Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Sum of completion flags for the ledger path: ProcessGeneralLedger adds 1 and
    ''' ProcessDepositReports adds 2, so 3 means both steps reached their end and 0 means neither
    ''' did.
    ''' </summary>
    Private _glFileKey As Integer

    ''' <summary>
    ''' Leaves every field at its default and performs no export.
    ''' </summary>
    Public Sub New()
        'default
    End Sub

    ''' <summary>
    ''' Stores the settings and immediately runs the chosen export. The optional dates and region
    ''' feed the data loads, and any usage other than Payroll or General_Ledger raises
    ''' ArgumentException; exceptions from the processing methods reach the caller unchanged.
    ''' </summary>
    Public Sub New(folder As String,
                   filename As String,
                   targetUsage As Support.UsageContent,
                   ByRef iniDictionary As Generic.Dictionary(Of String, Generic.Dictionary(Of String, String)),
                   Optional startDate As DateTime = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
        Try
            _folderName = folder.Trim
            _filename = filename.Trim
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary

            If targetUsage = Support.UsageContent.Payroll Then
                ProcessPayroll()
            ElseIf targetUsage = Support.UsageContent.General_Ledger Then
                _glFileKey = 0
                ' The ledger file is written before the deposit report; if the first step throws,
                ' the second never runs and no completion message is shown.
                ProcessGeneralLedger()
                ProcessDepositReports()
                ' Each _glFileKey sum selects one message, e.g. 1 + 2 = 3 selects the message
                ' naming both files.
                Dim message = "No files have been created"
                If _glFileKey = 1 Then
                    message = "A General Ledger file has been created."
                ElseIf _glFileKey = 2 Then
                    message = "A Deposit Report  file has been created."
                ElseIf _glFileKey = 3 Then
                    message = "Both General Ledger and Deposit Report files have been created."
                End If

                MessageBox.Show(message, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Runs the payroll extract in stages. Settings checks abort at once with a message box, while
    ''' data checks only set errorFound, so every data problem is gathered before the run stops.
    ''' When errorFound is set, the collected errors are written to the export path in place of the
    ''' extract; otherwise the rows from PreProcessTimeCards are saved there.
    ''' </summary>
    Private Sub ProcessPayroll()
        Try
            Dim sb As New StringBuilder(1000000)
            Dim validationErrors = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
            Dim schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay
            ' The same path receives either the extract or the error listing, never both.
            Dim exportFilename = $"{_folderName}\{_filename}"


            Dim timeCardSummary = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByTCEntry(_regionId, _startDate, _endDate)
            ' Skip filtering happens before the empty check, so a range whose cards are all
            ' flagged to skip is reported as having no time cards.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else

                ' employeekey decides how each person's key is built below: ZalnevelIDNum, or
                ' otherwise the name of a UDF.
                Dim employeeKey = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                If employeeKey.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine} Please set 'employeekey' to ZalnevelIDNum or a UDF.", "Payroll Run Aborted",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return

                End If

                ' Compared trimmed and lowercased, so any casing of ZalnevelSSN is refused.
                If employeeKey.ToLower.Trim = "zalnevelssn" Then
                    MessageBox.Show($"CorporateV10.txt  'employeekey' cannot be ZalnevelSSN.{Environment.NewLine}Please set 'employeekey' to ZalnevelIDNum or a UDF .", "Payroll Run Aborted",
                                             MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                Dim paycodeDict = Paycodes.LoadPayCodeDictionary
                Dim errorFound As Boolean

                ' PayrollKeys are checked before the per-card loop, so a bad configuration stops
                ' the run before any per-person errors are recorded.
                If Not ValidatePayrollKeys() Then Return
                ' Every card's pay code must map through [PayCode] to an earning code of one to
                ' three characters, the width of the earning code column. Failures are recorded
                ' per card, so a pay code shared by several cards yields several entries.
                For Each timeCard In timeCardSummary
                    Dim zalnevelPaycodeName = paycodeDict(timeCard.Paycode).PayCodeName.Trim
                    Dim rendaDexEarningCode = INI_SharedFileHander.RetrieveBaseValue("[PayCode]", zalnevelPaycodeName.ToLower, _iniDictionary).Trim
                    If rendaDexEarningCode.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(timeCard.SchoolID).Code, timeCard.PersonName, $"A RendaDex Earning code for Zalnevel Pay Code {zalnevelPaycodeName} is not in the CorporateV10.txt", validationErrors)
                        errorFound = True
                    ElseIf rendaDexEarningCode.Length > 3 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(timeCard.SchoolID).Code, timeCard.PersonName,
                                                                 $"The CorporateV10.txt indicates Zalnevel Pay Code {zalnevelPaycodeName} is to be converted toRendaDex earning code of  {rendaDexEarningCode}. This is invalid as RendaDex earning codes have a maximum size of 3.", validationErrors)
                        errorFound = True
                    End If
                Next

                ' Maps each person ID to its SSN_Key, whose Key holds the "WID,EmployRcd" text
                ' that PreProcessTimeCards splits and groups by.
                Dim personIdSsnudfDict As System.Collections.Generic.Dictionary(Of Integer, SSN_Key)
                If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                    If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personIdSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personIdSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)

                    End If
                    ' Returns True when any key is blank, malformed, oversized or shared by more
                    ' than one person.
                    If ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personIdSsnudfDict, schoolsDict, validationErrors) Then
                        errorFound = True
                    End If
                    ' The verify file is optional: an empty verifyfilepath skips the SSN checks
                    ' and the comparison with the file, while a path to a missing file aborts the
                    ' run.
                    Dim employeeDataFilePath = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim

                    If employeeDataFilePath.Trim.Length > 0 Then
                        If Not File.Exists(employeeDataFilePath) Then
                            MessageBox.Show($"The unable to find verify file {employeeDataFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted",
                                             MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If

                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personIdSsnudfDict, schoolsDict, validationErrors) Then
                            errorFound = True
                        End If
                        ' Filled from the verify file with SSN to employee key pairs, then
                        ' compared with the people on the time cards by ValidateUdfFileData.
                        Dim importSsnEmployeeKeyDictionary = New Dictionary(Of String, String)
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnEmployeeKeyDictionary, employeeDataFilePath, validationErrors, employeeKey) Then
                            errorFound = True
                        End If

                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, importSsnEmployeeKeyDictionary, personIdSsnudfDict, schoolsDict, validationErrors, "-") Then
                            errorFound = True
                        End If
                    End If
                Else
                    MessageBox.Show($"CorporateV10.txt  'employeekey' cannot be ZalnevelSSN.{Environment.NewLine}Please set 'employeekey' to ZalnevelIDNum or a UDF .", "Payroll Run Aborted",
                                             MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return


                End If

                ' Errors go to exportFilename, so no extract is produced in the same run.
                If errorFound Then
                    Dim msg = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}" &
                              $"All error have been written to {exportFilename} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(validationErrors, exportFilename, msg)
                    Exit Sub
                End If

                Dim csvList = PreProcessTimeCards(timeCardSummary, paycodeDict, personIdSsnudfDict)
                ' Each row already ends with Environment.NewLine, including the header placed
                ' first, so rows are appended without separators.
                For Each csvRow In csvList
                    sb.AppendFormat("{0}", csvRow)
                Next

                ' The success message appears only when SaveDataToFile returns True; a False
                ' result passes without a message here.
                If FileHelper.SaveDataToFile(sb.ToString, exportFilename) Then
                    MessageBox.Show($"Results successfully saved to {exportFilename}", "Payroll Process Completed",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)

                End If


            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Checks the five [PayrollKeys] values against the widths they fill in the export (3, 3, 50,
    ''' 10 and 3 characters). Every failure is gathered into one message box, and the function
    ''' returns False if any check failed. For example, a 51-character 'source' and an empty
    ''' 'departmentid' produce two lines in one dialog.
    ''' </summary>
    Private Function ValidatePayrollKeys() As Boolean
        Try
            Dim errorMessage As String = ""
            Dim universityConstant = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "university constant", _iniDictionary).Trim
            If universityConstant.Trim.Length = 0 OrElse universityConstant.Trim.Length > 3 Then
                errorMessage += "The [PayrollKeys] 'university constant' is required and has a maximum size of 3." & Environment.NewLine
            End If


            Dim recordTypeConstant = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "record type constant", _iniDictionary).Trim
            If recordTypeConstant.Trim.Length = 0 OrElse recordTypeConstant.Trim.Length > 3 Then
                errorMessage += "The [PayrollKeys] 'record type constant' is required and has a maximum size of 3." & Environment.NewLine
            End If

            Dim source = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "source", _iniDictionary).Trim
            If source.Trim.Length = 0 OrElse source.Trim.Length > 50 Then
                errorMessage += "The [PayrollKeys] 'source' is required and has a maximum size of 50." & Environment.NewLine
            End If

            Dim departmentId = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "departmentid", _iniDictionary).Trim
            If departmentId.Trim.Length = 0 OrElse departmentId.Trim.Length > 10 Then
                errorMessage += "The [PayrollKeys] 'departmentID ' is required and has a maximum size of 10." & Environment.NewLine
            End If


            Dim dataRecordTypeConstant = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "data record type", _iniDictionary).Trim
            If dataRecordTypeConstant.Trim.Length = 0 OrElse dataRecordTypeConstant.Trim.Length > 3 Then
                errorMessage += "The [PayrollKeys] 'data record type' is required and has a maximum size of 3." & Environment.NewLine
            End If



            ' Each failure appends a full sentence, so a trimmed length above 1 means at least one
            ' check failed.
            If errorMessage.Trim.Length > 1 Then
                errorMessage += Environment.NewLine & "Please adjust the Configuration to fix these issues."
                MessageBox.Show(errorMessage, "Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the fixed-width extract lines. It creates one DalvaroStatePayrollObject per distinct
    ''' employee key and earning code, holding that pair's hours summed per day, and adds a header
    ''' line that counts groups and distinct WIDs. Rows are sorted as strings, and the header is
    ''' inserted first only after sorting.
    ''' </summary>
    Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                           paycodesDict As Dictionary(Of Integer, PayCode), personSsnudfDict As Dictionary(Of Integer, SSN_Key)) As List(Of String)
        Dim dalvaroStateGroupdict As New Dictionary(Of String, DalvaroStatePayrollObject)
        Dim universityConstant = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "university constant", _iniDictionary).Trim
        Dim recordTypeConstant = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "record type constant", _iniDictionary).Trim
        Dim defaultDepartmentId = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "departmentid", _iniDictionary).Trim
        Dim source = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "source", _iniDictionary).Trim
        Dim dataRecordTypeConstant = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "data record type", _iniDictionary).Trim
        Dim empSkipDict As Dictionary(Of String, String) = Nothing
        Dim wid As String, erc As String, earningCode As String
        Dim empRecordCodeList As New List(Of String)

        ' [EmployeeSkip] is optional; when it is present, entries whose value is "True" in any
        ' case exclude that employee key.
        If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
            empSkipDict = _iniDictionary("[EmployeeSkip]")
        End If

        Dim numberProcessed As Integer
        For Each tcSummary In timeCardSummary
            If empSkipDict IsNot Nothing Then
                ' The lookup uses the person's whole key, so a skip entry has to name the full
                ' "WID,EmployRcd" text.
                If empSkipDict.ContainsKey(personSsnudfDict(tcSummary.PersonID).Key) AndAlso String.Compare(empSkipDict(personSsnudfDict(tcSummary.PersonID).Key).Trim, "True", True) = 0 Then
                    Continue For
                End If
            End If

            earningCode = INI_SharedFileHander.RetrieveBaseValue("[PayCode]", paycodesDict(tcSummary.Paycode).PayCodeName.Trim.ToLower, _iniDictionary)

            ' Indexing both parts relies on
            ' ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors. That check has already
            ' rejected keys without exactly one comma, because any error stops the run before this
            ' method.
            Dim widErc = Split(personSsnudfDict(tcSummary.PersonID).Key, ",", True)
            ' The Split above receives True as its Limit argument, which converts to -1 and so
            ' returns every part.
            wid = widErc(0).Trim
            erc = widErc(1).Trim
            ' Only distinct WIDs are gathered, so one WID with two employment records counts once
            ' in the header's second count.
            If Not empRecordCodeList.Contains(wid) Then
                empRecordCodeList.Add(wid)
            End If

            ' For example, key "123456789,01" with earning code "REG" gives "123456789,01-REG",
            ' and cards for that person and code on different days add into the same object.
            Dim groupKey = personSsnudfDict(tcSummary.PersonID).Key & "-" & earningCode
            If dalvaroStateGroupdict.ContainsKey(groupKey) Then
                ' Straight-time and overtime hours are summed into the slot for the card's date.
                dalvaroStateGroupdict(groupKey).UpdateTimeCard(tcSummary.TCDate.Date, tcSummary.STHours + tcSummary.OTHours)
                Continue For
            End If

            Dim payroll = New DalvaroStatePayrollObject(defaultDepartmentId, _startDate, _endDate, wid, erc, dataRecordTypeConstant, earningCode)
            payroll.UpdateTimeCard(tcSummary.TCDate.Date, tcSummary.STHours + tcSummary.OTHours)
            dalvaroStateGroupdict.Add(groupKey, payroll)
            ' numberProcessed counts groups, i.e. output rows, not time cards; skipped employees
            ' add nothing.
            numberProcessed += 1
        Next

        Dim csvList As New List(Of String)
        For Each kvp In dalvaroStateGroupdict
            csvList.Add(kvp.Value.ToString & Environment.NewLine)
        Next
        ' Department and ending date are the same on every row, so the string sort in practice
        ' orders rows by the padded WID column, then by the later columns.
        csvList.Sort()
        ' Header layout: university constant right-aligned in 3, 31 spaces, record type in 3, then
        ' row count and distinct WID count each right-aligned in 8. Source follows, left-aligned
        ' in 50, then the current time as yyyy-MM-ddHHmm, which is exactly 14 characters. With 12
        ' rows and 10 WIDs, the counts print as six spaces then "12" and six spaces then "10".
        csvList.Insert(0, $"{universityConstant,3}{" ",31}{recordTypeConstant,3}{numberProcessed,8}{empRecordCodeList.Count,8}{source,-50}{Now.ToString("yyyy-MM-ddHHmm"),14}{System.Environment.NewLine}")
        Return csvList

    End Function

    ''' <summary>
    ''' Reads the verify file line by line, collapsing whitespace and splitting on commas. Lines
    ''' with at least two fields supply an SSN (first) and an employee key (second); shorter lines
    ''' are ignored. The first occurrence of an SSN is kept and later ones are recorded as errors,
    ''' while employee keys are checked for repeats separately. Returns True when any duplicate was
    ''' found.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As System.Collections.Generic.Dictionary(Of String, String), filePath As String,
                                                             ByRef errorDict As System.Collections.Generic.Dictionary(Of PayrollError, System.Collections.Generic.List(Of String)),
                                                             employeeKey As String) As Boolean
        Dim rgx As New Regex("\s+")
        Dim allEmployeeKeys As New List(Of String)
        Using sr As New StreamReader(filePath)
            Dim line As String
            Dim lineValues() As String
            Dim errorFound As Boolean
            Dim ssn As String, employeeId As String
            Try
                Do While sr.Peek() <> -1
                    ' Collapsing keeps one space where there were several, e.g. "12   34" becomes
                    ' "12 34"; the SSN field is then used without trimming.
                    line = rgx.Replace(sr.ReadLine, " ")
                    lineValues = Split(line, ",", True)

                    If lineValues.Length > 1 Then
                        ssn = lineValues(0)
                        employeeId = lineValues(1)
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            errorFound = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeId, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)

                        Else
                            importSsnKeyDictionary.Add(ssn, employeeId)
                        End If

                        ' Employee keys are compared trimmed, so "A1" and " A1" count as
                        ' duplicates, while the dictionary above stores the untrimmed value.
                        If allEmployeeKeys.Contains(employeeId.Trim) Then
                            errorFound = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeId, $"{employeeKey} {employeeId} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            allEmployeeKeys.Add(employeeId.Trim)
                        End If
                    End If
                Loop
            Catch e As Exception
                Throw
            Finally
                sr.Close()
            End Try
            Return errorFound
        End Using

    End Function

    ''' <summary>
    ''' Checks that every person's key is a "WID,EmployRcd" pair. The key must be non-blank, contain
    ''' a comma and split into exactly two parts, with a WID of at most nine characters and an
    ''' employment record of one to three characters. Each person gets at most one structural error,
    ''' because each failure moves on to the next person. Valid keys are then checked for sharing;
    ''' returns True when any error was recorded.
    ''' </summary>
    Private Function ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey As String, personIdSsnudfStructureDict As Dictionary(Of Integer, SSN_Key),
                                                           ByRef schoolsDict As Dictionary(Of Integer, School),
                                                           ByRef errorDict As System.Collections.Generic.Dictionary(Of PayrollError, System.Collections.Generic.List(Of String))) As Boolean
        Dim processedKeys As New List(Of String)
        Dim errorFound As Boolean
        Dim widDuplicates As New Dictionary(Of String, List(Of SSN_Key))
        Dim duplicateList As List(Of SSN_Key)
        Dim widErc() As String


        For Each keyValuePair In personIdSsnudfStructureDict
            If keyValuePair.Value.Key.Trim.Length = 0 Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(keyValuePair.Value.SchoolId).Code, keyValuePair.Value.Name, $"The required Zalnevel ID Number is Blank", errorDict)
                errorFound = True
                Continue For
            End If

            If keyValuePair.Value.Key.IndexOf(",", StringComparison.Ordinal) = -1 Then
                ' An entry must be a comma delimited value of WID & EmployRcd, e.g. "123456789,01"
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(keyValuePair.Value.SchoolId).Code, keyValuePair.Value.Name, $"The required Zalnevel ID Number {keyValuePair.Value.Key.Trim} is not valid.  Zalnevel Id Number field must be a comma separated combination the WID, Employee Record Number.  For example 123456789,105", errorDict)
                errorFound = True
                Continue For
            End If

            widErc = Split(keyValuePair.Value.Key, ",", True)
            ' A key with two commas splits into three parts and fails here; "1234567890,01" passes
            ' this test but fails the next one for its ten-character WID.
            If widErc.Length <> 2 Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(keyValuePair.Value.SchoolId).Code, keyValuePair.Value.Name, $"The required ZalnevelIDNumber {keyValuePair.Value.Key.Trim} is not valid.  Zalnevel Id Number field must be a comma separated combination the WID,Employee Record Number.  For example 123456789,105. ", errorDict)
                errorFound = True
                Continue For
            ElseIf widErc(0).Trim.Length > 9 Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(keyValuePair.Value.SchoolId).Code, keyValuePair.Value.Name, $"The required Zalnevel ID Number {keyValuePair.Value.Key.Trim} is not valid.  The WID part has maximum size is 9 digits.", errorDict)
                errorFound = True
                Continue For
            ElseIf widErc(1).Trim.Length = 0 OrElse widErc(1).Trim.Length > 3 Then
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(keyValuePair.Value.SchoolId).Code, keyValuePair.Value.Name, $"The required Zalnevel ID Number {keyValuePair.Value.Key.Trim} is not valid.  The Employee Record Number part has maximum size is 3 digits.", errorDict)
                errorFound = True
                Continue For
            ElseIf processedKeys.Contains(keyValuePair.Value.Key.Trim) Then
                widDuplicates(keyValuePair.Value.Key.Trim).Add(keyValuePair.Value)
                errorFound = True
            Else
                processedKeys.Add(keyValuePair.Value.Key.Trim)
                duplicateList = New List(Of SSN_Key) From {
                    keyValuePair.Value
                }
                widDuplicates.Add(keyValuePair.Value.Key.Trim, duplicateList)

            End If
        Next

        Dim duplicate As KeyValuePair(Of String, List(Of SSN_Key))
        ' Every member of a shared key's list is reported, the first holder included, so three
        ' people sharing one key yield three errors.
        For Each duplicate In widDuplicates
            If duplicate.Value.Count > 1 Then
                For Each duplicateTimecard In duplicate.Value
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(duplicateTimecard.SchoolId).Code, duplicateTimecard.Name, $"{String.Format("Duplicate Zalnevel " & employeeKey & " {0}", duplicateTimecard.Key.Trim)}", errorDict)
                    errorFound = True
                Next
            End If
        Next
        Return errorFound
    End Function

    ''' <summary>
    ''' Writes a CSV of debit and credit totals per GL account, school and region. Account numbers
    ''' are mapped through [GLAcctCrossRef] when the lowercased number is listed there. A group is
    ''' flushed when the next record differs, or after the loop for the last group. Before writing,
    ''' a negative total on one side is moved to the other as a positive amount, and groups with
    ''' both totals at zero are left out.
    ''' </summary>
    Private Sub ProcessGeneralLedger()
        Try
            Dim glSummaryRecords = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
            Dim glSb As New StringBuilder(100000)

            Dim iniDictionary As Dictionary(Of String, String)
            ' A missing or empty [GLAcctCrossRef] section is replaced by an empty dictionary, so
            ' account numbers pass through unchanged.
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                iniDictionary = _iniDictionary("[GLAcctCrossRef]")
            Else
                iniDictionary = New Dictionary(Of String, String)
            End If

            Dim rendaDexDebits As Decimal = 0D
            Dim rendaDexCredits As Decimal = 0D
            Dim rendadexRegionCode As String = String.Empty
            Dim klStateSchoolCode As String = String.Empty
            Dim rendadexGLNumber As String = String.Empty
            Dim firstSetOfGLAccountInfo As Boolean = False
            Dim summaryCount As Integer = 0

            glSb.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)
            ' Consecutive records are merged while the GL account number (compared
            ' case-insensitively), region and school codes stay the same. This relies on the
            ' records arriving grouped by account. Region and school codes are those of each run.
            For Each glSummary In glSummaryRecords
                ' The IsNullOrEmpty test prevents a flush before the first record has been read,
                ' when nothing has accumulated yet.
                If Not String.IsNullOrEmpty(rendadexGLNumber) AndAlso
                              (String.Compare(glSummary.GlAccountNumber, rendadexGLNumber, True) <> 0 OrElse glSummary.SchoolCode <> klStateSchoolCode OrElse glSummary.RegionCode <> rendadexRegionCode) Then
                    summaryCount += 1
                    If iniDictionary.ContainsKey(rendadexGLNumber.ToLower) Then
                        rendadexGLNumber = iniDictionary(rendadexGLNumber.ToLower)
                    End If
                    ' For example, debits 100 and credits -30 become debits 130 and credits 0;
                    ' only one side is adjusted per group, with credits checked first.
                    If rendaDexCredits < 0 Then
                        rendaDexDebits += Math.Abs(rendaDexCredits)
                        rendaDexCredits = 0D
                    ElseIf rendaDexDebits < 0 Then
                        rendaDexCredits += Math.Abs(rendaDexDebits)
                        rendaDexDebits = 0D

                    End If
                    ' In demo mode the loop ends at the fifth flush, before that row is written.
                    ' The block after the loop then writes the group still held, so at most five
                    ' rows follow the header.
                    If EtlSharedClass.IsDemo AndAlso summaryCount >= 5 Then Exit For
                    If rendaDexCredits <> 0D OrElse rendaDexDebits <> 0D Then
                        ' Amounts use "#0000000000000000.00", which pads to sixteen integer
                        ' digits, e.g. 12.5 prints as 0000000000000012.50.
                        glSb.AppendFormat("{0},{1},{2},{3},{4}{5}", rendadexRegionCode, klStateSchoolCode, rendadexGLNumber,
                                    rendaDexDebits.ToString("#0000000000000000.00"), rendaDexCredits.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If
                    rendaDexDebits = 0D
                    rendaDexCredits = 0D
                End If

                ' The current record becomes the group being accumulated, whether or not a flush
                ' just happened.
                rendadexGLNumber = glSummary.GlAccountNumber
                rendadexRegionCode = glSummary.RegionCode
                klStateSchoolCode = glSummary.SchoolCode
                ' Any account type other than Debit is added to the credit total.
                If glSummary.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                    rendaDexDebits += glSummary.Amount
                Else
                    rendaDexCredits += glSummary.Amount
                End If
                firstSetOfGLAccountInfo = True
            Next

            ' Set only when at least one record was read, so an empty result writes just the
            ' header line.
            If firstSetOfGLAccountInfo Then
                ' Save last account
                If iniDictionary.ContainsKey(rendadexGLNumber.ToLower) Then
                    rendadexGLNumber = iniDictionary(rendadexGLNumber.ToLower)
                End If
                If rendaDexCredits < 0 Then
                    rendaDexDebits += Math.Abs(rendaDexCredits)
                    rendaDexCredits = 0D
                ElseIf rendaDexDebits < 0 Then
                    rendaDexCredits += Math.Abs(rendaDexDebits)
                    rendaDexDebits = 0D
                End If
                If rendaDexCredits <> 0D OrElse rendaDexDebits <> 0D Then
                    glSb.AppendFormat("{0},{1},{2},{3},{4}{5}", rendadexRegionCode, klStateSchoolCode, rendadexGLNumber,
                                    rendaDexDebits.ToString("#0000000000000000.00"), rendaDexCredits.ToString("#0000000000000000.00"), Environment.NewLine)
                End If
            End If

            ' The GL file is the target file name prefixed with "GL" in the same folder;
            ' _glFileKey increases after the save call whatever that call returns.
            Dim glExportfilename = String.Format("{0}\GL{1}", _folderName, _filename)
            FileHelper.SaveDataToFile(glSb.ToString, glExportfilename)
            _glFileKey += 1

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes one CSV row per deposit report record with no merging, mapping each GL account number
    ''' through [GLAcctCrossRef] in the same way as the ledger summary. The post date is written as
    ''' dd MMM yyyy, and the amount and TE batch flag use their default text.
    ''' </summary>
    Private Sub ProcessDepositReports()
        Try
            Dim depositReportRecords = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
            Dim drSb As New StringBuilder(100000)
            Dim glNumber As String

            Dim iniDictionary As Dictionary(Of String, String)
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                iniDictionary = _iniDictionary("[GLAcctCrossRef]")
            Else
                iniDictionary = New Dictionary(Of String, String)
            End If
            Dim summaryCount As Integer = 0
            drSb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)
            For Each depositReportRecord In depositReportRecords
                summaryCount += 1
                If iniDictionary.ContainsKey(depositReportRecord.GlAccountNumber.ToLower) Then
                    glNumber = iniDictionary(depositReportRecord.GlAccountNumber.ToLower)
                Else
                    glNumber = depositReportRecord.GlAccountNumber
                End If
                drSb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", depositReportRecord.RegionCode, depositReportRecord.SchoolCode, glNumber,
                            depositReportRecord.PostDate.ToString("dd MMM yyyy"),
                            depositReportRecord.SchoolDepositNumber, depositReportRecord.Amount, depositReportRecord.IsTEBatch, Environment.NewLine)
                ' The row is appended before the demo test, so demo mode writes exactly five rows
                ' when five or more records exist.
                If EtlSharedClass.IsDemo AndAlso summaryCount >= 5 Then Exit For
            Next

            ' Same folder and file name as the ledger export, prefixed with "DR"; adding 2 keeps
            ' the two steps distinguishable in _glFileKey.
            Dim depositReportExportFilename = String.Format("{0}\DR{1}", _folderName, _filename)

            FileHelper.SaveDataToFile(drSb.ToString, depositReportExportFilename)
            _glFileKey += 2

        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' One extract row: one employee record and earning code, with hours for fourteen consecutive
    ''' days beginning at the run's start date. DaysIndexDates maps each of those dates to a slot
    ''' index, and DaysByIndex holds the hours per slot.
    ''' </summary>
    Public Class DalvaroStatePayrollObject
        Public Property DepartmentId As String
        Public Property EndingDate As Date
        Public Property Wid As String
        Public Property EmployRcdNumber As String
        Public Property RecordType As String
        Public Property EarningCode As String
        Public Property DaysByIndex As Dictionary(Of Integer, Decimal)
        Public Property DaysIndexDates As Dictionary(Of Date, Integer)

        ''' <summary>
        ''' startDate fixes slot 0 and is not stored; endingDate is stored only for the row text,
        ''' and every slot starts at zero hours.
        ''' </summary>
        Public Sub New(departmentId As String, startDate As DateTime, endingDate As DateTime, wid As String,
                       employRcdNumber As String, recordType As String, earningCode As String)
            Me.DepartmentId = departmentId
            Me.EndingDate = endingDate
            Me.Wid = wid
            Me.EmployRcdNumber = employRcdNumber
            Me.RecordType = recordType
            Me.EarningCode = earningCode

            DaysIndexDates = New Dictionary(Of Date, Integer)
            For idx = 0 To 13
                ' For example, a card dated three days after startDate maps to slot 3; dates are
                ' stored without their time part, matching the TCDate.Date values passed in.
                DaysIndexDates.Add(DateAdd(DateInterval.Day, idx, startDate).Date, idx)
            Next
            DaysByIndex = New Dictionary(Of Integer, Decimal)
            For idx = 0 To 13
                DaysByIndex.Add(idx, 0D)
            Next

        End Sub

        Public Overrides Function ToString() As String
            ' Fixed-width layout: department ID right-aligned in 10, ending date as yyyy-MM-dd,
            ' two spaces, WID in 9, then employment record, record type and earning code in 3
            ' each. After 25 spaces come the fourteen day slots, each formatted to two decimals
            ' and right-aligned in 6, so 8 hours shows as two spaces then "8.00".
            Return $"{DepartmentId,10}{EndingDate.ToString("yyyy-MM-dd"),10}  {Wid,9}{EmployRcdNumber,3}{RecordType,3}{EarningCode,3}{" ",25}{FormatNumber(DaysByIndex(0), 2),6}{FormatNumber(DaysByIndex(1), 2),6}{FormatNumber(DaysByIndex(2), 2),6}{FormatNumber(DaysByIndex(3), 2),6}{FormatNumber(DaysByIndex(4), 2),6}{FormatNumber(DaysByIndex(5), 2),6}{FormatNumber(DaysByIndex(6), 2),6}{FormatNumber(DaysByIndex(7), 2),6}{FormatNumber(DaysByIndex(8), 2),6}{FormatNumber(DaysByIndex(9), 2),6}{FormatNumber(DaysByIndex(10), 2),6}{FormatNumber(DaysByIndex(11), 2),6}{FormatNumber(DaysByIndex(12), 2),6}{FormatNumber(DaysByIndex(13), 2),6}"
        End Function

        ''' <summary>
        ''' A date outside the fourteen slots is not a key of DaysIndexDates, so the lookup throws
        ''' KeyNotFoundException; callers must pass date-only values within that range.
        ''' </summary>
        Public Sub UpdateTimeCard(workDate As Date, hours As Decimal)
            Dim ndx = DaysIndexDates(workDate)
            DaysByIndex(ndx) += hours
        End Sub

    End Class

End Class
End Namespace
