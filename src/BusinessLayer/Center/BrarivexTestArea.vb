' Builds payroll or general ledger extract files for one region and date range from time card,
' journal and deposit summaries, using a sectioned configuration dictionary supplied to the
' constructor. ProcessExtract is the entry point. For payroll it validates every time card
' summary, then splits and merges the hours, then writes fixed-width lines to folder\filename. If
' validation finds any error, it writes an error report to that same path instead. For general
' ledger it writes a grouped journal CSV prefixed "GL" and a deposit CSV prefixed "DR", and
' _glFileKey records which of the two were saved. Every step reads the fields set in the
' constructor.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Support


Namespace BusinessLayer.Center
''' <summary>
''' Holds the settings for one extract run. It has no public state, so callers only construct it and
''' call ProcessExtract.
''' </summary>
Public Class BrarivexTestArea

    ' ReSharper disable RedundantDefaultMemberInitializer
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' #1/1/1900# is the default when the caller gives no date. It is passed unchanged to the data
    ''' loaders, so any filtering meaning it has is decided there.
    ''' </summary>
    Private ReadOnly _startDate As Date = #1/1/1900#
    Private ReadOnly _endDate As Date = #1/1/1900#
    Private ReadOnly _regionId As Integer
    Private ReadOnly _targetUsage As UsageContent
    ' ReSharper restore RedundantDefaultMemberInitializer
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Holds a sum of flags: ProcessGeneralLedger adds 1 and ProcessDepositReports adds 2. A value
    ''' of 3 therefore means both files were saved.
    ''' </summary>
    Private _glFileKey As Integer

    ''' <summary>
    ''' Only stores values. Trim is called on folder and filename, so a Nothing argument raises
    ''' NullReferenceException here, and the Catch rethrows it unchanged.
    ''' </summary>
    Public Sub New(ByVal folder As String, ByVal filename As String,
                   ByVal targetUsage As UsageContent,
                   ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                   Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#,
                   Optional ByVal regionid As Integer = 0)
        Try
            _folderName = folder.Trim()
            _filename = filename.Trim()
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary
            _targetUsage = targetUsage
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches on the usage given at construction. Any usage other than Payroll or
    ''' General_Ledger raises ArgumentException before any data is loaded.
    ''' </summary>
    Public Sub ProcessExtract()
        Try
            If _targetUsage = UsageContent.Payroll Then
                ProcessPayroll()
            ElseIf _targetUsage = UsageContent.General_Ledger Then
                ' Resetting keeps the sum to at most 3 on each run. Calling ProcessExtract twice
                ' on one instance without this reset would give 6, which matches no message below.
                _glFileKey = 0 ' Reset File key

                ProcessGeneralLedger()
                ProcessDepositReports()
                Dim message As String = "No files have been created"
                ' Maps the flag sum to a message: 1 is the journal file only, 2 is the deposit
                ' file only, and 3 is both. Any other value keeps the default "No files" text.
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
    ''' Runs the payroll path in a fixed order: load, remove skipped cards, check the required
    ''' employee key, validate codes per card, build and validate person keys, and optionally
    ''' cross-check a verify file. Problems are collected in errorDict rather than stopping at the
    ''' first one, so the report lists them all. Only a clean run reaches PreProcessTimeCards and
    ''' the line builder.
    ''' </summary>
    Private Sub ProcessPayroll()
        Try
            Dim output As New StringBuilder(1000000)
            Dim errorDict As Dictionary(Of PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
            Dim schoolsDict As Dictionary(Of Integer, School) = CorporateV10.Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
            ' The same path receives either the extract or the error report, so a failed run
            ' replaces any earlier extract of the same name.
            Dim outputFilePath As String = String.Format("{0}\{1}", _folderName, _filename)
            Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = CorporateV10.Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)
            ' Skip flags are applied before the empty check, so a range whose cards are all
            ' skipped is reported as having no time cards.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' The section name includes the region code, for example code 3 reads section
            ' "[PayrollRegion3]". An empty or blank employeekey aborts the run before any
            ' validation.
            Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)
            If employeeKey.Trim().Length = 0 Then
                MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Dim hasErrors As Boolean = False
            Dim personSsnKeyDict As Dictionary(Of Integer, SSN_Key)
            Dim paycodesDict As Dictionary(Of Integer, PayCode) = CorporateV10.Data.Collections.Paycodes.LoadPayCodeDictionary()

            ' A card whose pay code is absent from paycodesDict, or whose school is absent from
            ' schoolsDict, raises KeyNotFoundException and ends the run through the rethrow.
            For Each item As TCSummaryHoursByPayCodeItem In timeCardSummary
                Dim payCodeName As String = paycodesDict(item.Paycode).PayCodeName.Trim()
                ' ST and OT codes are looked up by the lowercased pay code name. They must be one
                ' or two characters because the output line gives the code a two-character field.
                Dim stCode As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower(), _iniDictionary).Trim()
                Dim otCode As String = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower(), _iniDictionary).Trim()

                If item.STHours <> 0 And stCode.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(item.SchoolID).Code, item.PersonName, String.Format("Pay Code ST {0} is not in the CorporateV10.txt", payCodeName), errorDict)
                    hasErrors = True
                ElseIf item.STHours <> 0 And stCode.Length > 2 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(item.SchoolID).Code, item.PersonName, String.Format("Pay Code ST {0} is greater than two characters in the CorporateV10.txt", payCodeName), errorDict)
                    hasErrors = True
                End If

                If item.OTHours <> 0 And otCode.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(item.SchoolID).Code, item.PersonName, String.Format("Pay Code OT {0} is not in the CorporateV10.txt", payCodeName), errorDict)
                    hasErrors = True
                ElseIf item.OTHours <> 0 And otCode.Length > 2 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(item.SchoolID).Code, item.PersonName, String.Format("Pay Code OT {0} is greater than two characters in the CorporateV10.txt", payCodeName), errorDict)
                    hasErrors = True
                End If

                ' A school code is needed only when the card's school differs from the person's
                ' primary school. The six-character limit matches the six-character school field
                ' of the output line.
                If item.SchoolID <> item.PrimarySchoolID Then
                    Dim schoolCode As String = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower(), _iniDictionary).Trim()
                    If schoolCode.Trim().Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(item.SchoolID).Code, item.PersonName, String.Format("School Code {0} is not in the CorporateV10.txt", schoolsDict(item.SchoolID).Code.ToLower()), errorDict)
                        hasErrors = True
                    ElseIf schoolCode.Trim().Length > 6 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolsDict(item.SchoolID).Code, item.PersonName, String.Format("School Code {0} is greater than six characters in the CorporateV10.txt", schoolsDict(item.SchoolID).Code.ToLower()), errorDict)
                        hasErrors = True
                    End If
                End If
            Next

            ' Comparison is case-insensitive. "ZalnevelIDNum" keys by person ID, and any other
            ' value except "ZalnevelSSN" is passed as the key name for loading per-person key data.
            If String.Compare(employeeKey.Trim(), "ZalnevelSSN", True) <> 0 Then
                If String.Compare(employeeKey.Trim(), "ZalnevelIDNum", True) = 0 Then
                    ' With ZalnevelIDNum the person ID itself serves as the key. Any other name is
                    ' read as a per-person key value through LoadPersonIdSsnUdfStructureDict.
                    personSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                Else
                    personSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                End If

                ' A True result only marks the run as failed. The details are added to errorDict
                ' by the called method.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnKeyDict, schoolsDict, errorDict, 6) Then
                    hasErrors = True
                End If

                ' The verify file is optional. When no path is configured, the SSN checks and the
                ' file cross-check below are skipped entirely.
                Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim()
                If verifyFilePath.Trim().Length > 0 Then
                    ' A configured path that does not exist aborts the run at once with a message.
                    ' No error report is written.
                    If Not File.Exists(verifyFilePath) Then
                        MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", verifyFilePath, Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If

                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnKeyDict, schoolsDict, errorDict) Then
                        hasErrors = True
                    End If

                    Dim importSsnKeyDictionary As New Dictionary(Of String, String)
                    ' Fills importSsnKeyDictionary with SSN to key pairs from the verify file. It
                    ' returns True if any SSN or key appears more than once.
                    If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDictionary, verifyFilePath, errorDict, employeeKey) Then
                        hasErrors = True
                    End If

                    If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, importSsnKeyDictionary, personSsnKeyDict, schoolsDict, errorDict, "-") Then
                        hasErrors = True
                    End If
                End If
            Else
                MessageBox.Show("ZalnevelSSN is not an option for the employeekey for PayChex.", "Incorrect Employee Key in Configuration", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' Any recorded error blocks the extract completely. The error dictionary is written to
            ' outputFilePath in place of the payroll lines.
            If hasErrors Then
                Dim errorMessage As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, outputFilePath)
                EtlSharedPayrollClass.OutputErrorInformation(errorDict, outputFilePath, errorMessage)
                Return
            End If

            ' personSsnKeyDict is always assigned by this point, because the ZalnevelSSN branch
            ' returns.
            timeCardSummary = PreProcessTimeCards(timeCardSummary, paycodesDict, personSsnKeyDict, _iniDictionary)
            ' Passes useUdf True, so every line starts with the person's Key value and the
            ' straight time line carries the person's name.
            Dim outputLines As List(Of String) = BuildPayrollOutputFileForPayChex(timeCardSummary, personSsnKeyDict, True, _iniDictionary, schoolsDict)

            ' Each line already ends with Environment.NewLine, so lines are appended with no
            ' separator.
            For Each line As String In outputLines
                output.AppendFormat("{0}", line)
            Next

            ' The success message appears only when SaveDataToFile returns True.
            If FileHelper.SaveDataToFile(output.ToString(), outputFilePath) Then
                MessageBox.Show(String.Format("Results successfully saved to {0}", outputFilePath), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Turns each summary item into separate straight time and overtime items, each tagged with its
    ''' mapped secondary code. It drops persons flagged in [EmployeeSkip], then merges items that
    ''' share person, schools and secondary code. For example, 8 ST hours on one pay code and 4 ST
    ''' hours on another pay code that both map to code "01" become one item of 12 hours.
    ''' </summary>
    Private Function PreProcessTimeCards(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                         ByVal paycodesDict As Dictionary(Of Integer, PayCode),
                                         ByVal personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                         ByVal iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim recordCount As Integer = 0
        Dim payCodeName As String
        Dim stCode As String
        Dim otCode As String
        Dim splitList As New BindingList(Of TCSummaryHoursByPayCodeItem)
        ' [EmployeeSkip] is keyed by the person's Key value, not by the person ID. A person is
        ' skipped only when the value reads "True", compared case-insensitively.
        Dim employeeSkip As Dictionary(Of String, String) = Nothing
        If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
            employeeSkip = _iniDictionary("[EmployeeSkip]")
        End If

        For Each item As TCSummaryHoursByPayCodeItem In timeCardSummary
            If employeeSkip IsNot Nothing Then
                ' Every card's PersonID must be in personSsnudfDict, or this lookup raises
                ' KeyNotFoundException.
                If employeeSkip.ContainsKey(personSsnudfDict(item.PersonID).Key) Then
                    If String.Compare(employeeSkip(personSsnudfDict(item.PersonID).Key).Trim(), "True", True) = 0 Then
                        Continue For
                    End If
                End If
            End If

            payCodeName = paycodesDict(item.Paycode).PayCodeName.Trim()
            stCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower(), iniDictionary).Trim()
            otCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower(), iniDictionary).Trim()

            ' Zero hours produce no item. An item with both ST and OT hours yields two items, each
            ' with the other hour type set to zero.
            If item.STHours <> 0 Then
                Dim stItem As New TCSummaryHoursByPayCodeItem()
                stItem.DepartmentID = item.DepartmentID
                stItem.PersonID = item.PersonID
                stItem.Paycode = item.Paycode
                stItem.SecondaryPayCode = stCode
                stItem.STHours = item.STHours
                stItem.OTHours = 0D
                stItem.EmployeeSchoolID = item.EmployeeSchoolID
                stItem.PersonName = item.PersonName
                stItem.SchoolID = item.SchoolID
                stItem.PrimarySchoolID = item.PrimarySchoolID
                stItem.WorkArea = item.WorkArea
                splitList.Add(stItem)
            End If

            If item.OTHours <> 0 Then
                Dim otItem As New TCSummaryHoursByPayCodeItem()
                otItem.DepartmentID = item.DepartmentID
                otItem.PersonID = item.PersonID
                otItem.Paycode = item.Paycode
                otItem.SecondaryPayCode = otCode
                otItem.STHours = 0D
                otItem.OTHours = item.OTHours
                otItem.EmployeeSchoolID = item.EmployeeSchoolID
                otItem.PersonName = item.PersonName
                otItem.SchoolID = item.SchoolID
                otItem.PrimarySchoolID = item.PrimarySchoolID
                otItem.WorkArea = item.WorkArea
                splitList.Add(otItem)
            End If
        Next

        ' The merge key leaves out DepartmentID, WorkArea and Paycode. A merged item keeps these
        ' values from the first item added with that key. That first item is one of the new split
        ' items, so the caller's list is not changed.
        Dim combinedDict As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
        Dim key As String

        For Each item As TCSummaryHoursByPayCodeItem In splitList
            ' In demo mode the loop stops after five split items, so at most five, and possibly
            ' fewer, merged items come out.
            If EtlSharedClass.IsDemo AndAlso recordCount = 5 Then
                Exit For
            End If
            recordCount += 1

            key = String.Format("{0}_{1}_{2}_{3}_{4}", item.PersonID, item.EmployeeSchoolID, item.PrimarySchoolID, item.SchoolID, item.SecondaryPayCode)
            If combinedDict.ContainsKey(key) Then
                combinedDict(key).STHours += item.STHours
                combinedDict(key).OTHours += item.OTHours
            Else
                combinedDict.Add(key, item)
            End If
        Next

        Dim result As New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each pair As KeyValuePair(Of String, TCSummaryHoursByPayCodeItem) In combinedDict
            result.Add(pair.Value)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds one fixed-width line per positive hour type. The fields are: 6 for key or SSN, 25 for
    ''' name, 6 for school code, then 12, 1 and 1 with "E" last, 2 for secondary code, 9 blank, and
    ''' 8 for hours ending in a newline. Positive widths right-align the value. For example, 12.5
    ''' hours is formatted by FormatNumber as "12.50" and padded to "   12.50".
    ''' </summary>
    Public Shared Function BuildPayrollOutputFileForPayChex(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                                            ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                                            ByVal useUdf As Boolean,
                                                            ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                            ByVal schoolsDict As Dictionary(Of Integer, School)) As List(Of String)
        Dim lines As New List(Of String)

        For Each item As TCSummaryHoursByPayCodeItem In timeCardSummary
            ' Caps the name at 25 characters for Substring. Commas are replaced by spaces, which
            ' keeps the length, so the cap stays valid.
            Dim nameLength As Integer = item.PersonName.Length
            If nameLength > 25 Then
                nameLength = 25
            End If

            ' In the Key branch only the straight time line carries the name, and the overtime
            ' line leaves the name field blank. Items with zero or negative hours produce no line.
            If useUdf Then
                If item.STHours > 0 Then
                    lines.Add(String.Format("{0,6}{1,25}{2,6}{3,12}{4,1}{5,1}{6,2}{7,9}{8,8}{9}",
                                            personSsnudfDict(item.PersonID).Key,
                                            item.PersonName.Replace(",", " ").Substring(0, nameLength),
                                            IIf(item.PrimarySchoolID = item.SchoolID, "", INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower(), iniDictionary).Trim()),
                                            "", "", "E", item.SecondaryPayCode, "",
                                            FormatNumber(item.STHours, 2),
                                            Environment.NewLine))
                End If
                If item.OTHours > 0 Then
                    lines.Add(String.Format("{0,6}{1,25}{2,6}{3,12}{4,1}{5,1}{6,2}{7,9}{8,8}{9}",
                                            personSsnudfDict(item.PersonID).Key,
                                            "",
                                            IIf(item.PrimarySchoolID = item.SchoolID, "", INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower(), iniDictionary).Trim()),
                                            "", "", "E", item.SecondaryPayCode, "",
                                            FormatNumber(item.OTHours, 2),
                                            Environment.NewLine))
                End If
            Else
                ' This branch uses the SSN instead of the Key and left-aligns the first and third
                ' fields with negative widths. It never writes a name.
                If item.STHours > 0 Then
                    lines.Add(String.Format("{0,-6}{1,25}{2,-6}{3,12}{4,1}{5,1}{6,2}{7,9}{8,8}{9}",
                                            personSsnudfDict(item.PersonID).SSN,
                                            "",
                                            IIf(item.PrimarySchoolID = item.SchoolID, "", INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower(), iniDictionary).Trim()),
                                            "", "", "E", item.SecondaryPayCode, "",
                                            FormatNumber(item.STHours, 2),
                                            Environment.NewLine))
                End If
                If item.OTHours > 0 Then
                    lines.Add(String.Format("{0,-6}{1,25}{2,-6}{3,12}{4,1}{5,1}{6,2}{7,9}{8,8}{9}",
                                            personSsnudfDict(item.PersonID).SSN,
                                            "",
                                            IIf(item.PrimarySchoolID = item.SchoolID, "", INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower(), iniDictionary).Trim()),
                                            "", "", "E", item.SecondaryPayCode, "",
                                            FormatNumber(item.OTHours, 2),
                                            Environment.NewLine))
                End If
            End If
        Next

        ' Sorts whole lines as strings. The padded key field comes first, so lines for one person
        ' end up next to each other.
        lines.Sort()
        Return lines
    End Function

    ''' <summary>
    ''' Reads the verify file line by line. It collapses each run of whitespace into one space,
    ''' splits on commas, and takes field 0 as the SSN and field 1 as the key. Lines with fewer than
    ''' two fields are ignored. For example, "A,   K7" gives SSN "A" and key " K7". The dictionary
    ''' stores " K7" untrimmed, while duplicate keys are checked on the trimmed "K7".
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                                                                    ByVal filePath As String,
                                                                    ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                                    ByVal employeeKey As String) As Boolean
        Dim hasErrors As Boolean = False
        Dim ssn As String
        Dim keyValue As String
        Dim fields As String()
        Dim whitespace As New Regex("\s+")
        Dim keyList As New List(Of String)

        Using reader As New StreamReader(filePath)
            Try
                ' Peek returns -1 at end of stream, which ends the loop.
                While reader.Peek() <> -1
                    fields = Split(whitespace.Replace(reader.ReadLine(), " "), ",")
                    If fields.Length > 1 Then
                        ssn = fields(0)
                        keyValue = fields(1)

                        ' A repeated SSN is recorded as an error and its first key is kept. The
                        ' key duplicate check below still runs for that line.
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            hasErrors = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, keyValue, String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn), errorDict)
                        Else
                            importSsnKeyDictionary.Add(ssn, keyValue)
                        End If

                        If keyList.Contains(keyValue.Trim()) Then
                            hasErrors = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, keyValue, String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, keyValue), errorDict)
                        Else
                            keyList.Add(keyValue.Trim())
                        End If
                    End If
                End While
            Catch ex As Exception
                Throw
            Finally
                reader.Close()
            End Try

            ' The result is True if any duplicate SSN or key was found. The dictionary is filled
            ' in either case.
            Return hasErrors
        End Using
    End Function

    ''' <summary>
    ''' Writes the journal CSV. It has one header row, then one row per run of consecutive items
    ''' that share account number, region code and school code. Each row holds the debit and credit
    ''' totals for that run, after the totals are netted.
    ''' </summary>
    Private Sub ProcessGeneralLedger()
        Try
            Dim journalSummary As List(Of GLJournalSummaryInfo) = CorporateV10.Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
            Dim output As New StringBuilder(100000)
            Dim acctCrossRef As Dictionary(Of String, String)
            ' A missing or empty [GLAcctCrossRef] section leaves account numbers unchanged.
            ' Lookups use the lowercased account number.
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                acctCrossRef = _iniDictionary("[GLAcctCrossRef]")
            Else
                acctCrossRef = New Dictionary(Of String, String)
            End If

            Dim debits As Decimal = 0D
            Dim credits As Decimal = 0D
            Dim regionCode As String = String.Empty
            Dim schoolCode As String = String.Empty
            Dim glNumber As String = String.Empty
            Dim description As String = String.Empty
            Dim hasData As Boolean = False
            Dim recordCount As Integer = 0

            output.AppendFormat("{0},{1},{2},{3},{4},{5}{6}", "Region Code", "School Code", "GL Number", "Description", "Debits", "Credits", Environment.NewLine)

            ' This is a control break on the GL account number, compared case-insensitively, and on
            ' the region and school codes. Rows must arrive grouped by account, or one account prints
            ' as several lines. Description comes from the last row of each group.
            For Each item As GLJournalSummaryInfo In journalSummary
                ' On the first item glNumber is still empty, so no group is flushed. Every later
                ' change of key writes out the totals collected so far.
                If Not String.IsNullOrEmpty(glNumber) AndAlso (String.Compare(item.GlAccountNumber, glNumber, True) <> 0 OrElse item.SchoolCode <> schoolCode OrElse item.RegionCode <> regionCode) Then
                    recordCount += 1
                    ' The cross reference is applied only to the number written out. glNumber is
                    ' reassigned from the current item just below.
                    If acctCrossRef.ContainsKey(glNumber.ToLower()) Then
                        glNumber = acctCrossRef(glNumber.ToLower())
                    End If

                    ' A negative credit total is added to the debit value and credits become zero,
                    ' and the reverse for negative debits. Example: credits of -250 give debits
                    ' 250 and credits 0.
                    If credits < 0 Then
                        debits += Math.Abs(credits)
                        credits = 0D
                    ElseIf debits < 0 Then
                        credits += Math.Abs(debits)
                        debits = 0D
                    End If

                    ' The demo check runs after counting and before writing, so in demo mode the
                    ' loop exits as the fifth group is reached, without writing it.
                    If EtlSharedClass.IsDemo AndAlso recordCount >= 5 Then
                        Exit For
                    End If

                    ' Groups whose totals are both zero after netting are left out of the file.
                    If credits <> 0 OrElse debits <> 0 Then
                        ' Amounts use at least sixteen integer digits with zero padding and two
                        ' decimals. For example, 1234.5 is written as "0000000000001234.50".
                        output.AppendFormat("{0},{1},{2},{3},{4},{5}{6}", regionCode, schoolCode, glNumber, FileHelper.CsvField(description), debits.ToString("#0000000000000000.00"), credits.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If

                    ' Totals are cleared so the current item starts the next group.
                    debits = 0D
                    credits = 0D
                End If

                glNumber = item.GlAccountNumber
                description = item.GlDescription
                regionCode = item.RegionCode
                schoolCode = item.SchoolCode
                ' Any account type other than Debit adds to credits.
                If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                    debits += item.Amount
                Else
                    credits += item.Amount
                End If
                hasData = True
            Next

            ' Flushes the last group, which the loop never reaches. It applies the same cross
            ' reference, netting and zero-skip rules, but no demo limit.
            If hasData Then
                If acctCrossRef.ContainsKey(glNumber.ToLower()) Then
                    glNumber = acctCrossRef(glNumber.ToLower())
                End If

                If credits < 0 Then
                    debits += Math.Abs(credits)
                    credits = 0D
                ElseIf debits < 0 Then
                    credits += Math.Abs(debits)
                    debits = 0D
                End If

                If credits <> 0 OrElse debits <> 0 Then
                    output.AppendFormat("{0},{1},{2},{3},{4},{5}{6}", regionCode, schoolCode, glNumber, FileHelper.CsvField(description), debits.ToString("#0000000000000000.00"), credits.ToString("#0000000000000000.00"), Environment.NewLine)
                End If
            End If

            ' The file is saved even when only the header was written. The flag therefore rises by
            ' 1 whenever no exception occurs.
            Dim outputFilePath As String = String.Format("{0}\GL{1}", _folderName, _filename)
            FileHelper.SaveDataToFile(output.ToString(), outputFilePath)
            _glFileKey += 1

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes one CSV row per deposit summary item with no grouping or netting, mapping account
    ''' numbers through [GLAcctCrossRef] in the same way as the journal file.
    ''' </summary>
    Private Sub ProcessDepositReports()
        Try
            Dim depositSummary As List(Of GLDepositReportSummaryInfo) = CorporateV10.Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
            Dim glNumber As String
            Dim output As New StringBuilder(100000)
            Dim acctCrossRef As Dictionary(Of String, String)
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                acctCrossRef = _iniDictionary("[GLAcctCrossRef]")
            Else
                acctCrossRef = New Dictionary(Of String, String)
            End If

            Dim recordCount As Integer = 0

            output.AppendFormat("{0},{1},{2},{3},{4},{5},{6},{7}{8}", "Region Code", "School Code", "GL Number", "Description", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)

            For Each item As GLDepositReportSummaryInfo In depositSummary
                recordCount += 1
                If acctCrossRef.ContainsKey(item.GlAccountNumber.ToLower()) Then
                    glNumber = acctCrossRef(item.GlAccountNumber.ToLower())
                Else
                    glNumber = item.GlAccountNumber
                End If

                ' Only the description is quoted, when it needs it. The date uses "dd MMM yyyy" with
                ' the current culture's month abbreviations.
                output.AppendFormat("{0},{1},{2},{3},{4},{5},{6},{7}{8}", item.RegionCode, item.SchoolCode, glNumber, FileHelper.CsvField(item.Description), item.PostDate.ToString("dd MMM yyyy"), item.SchoolDepositNumber, item.Amount, item.IsTEBatch, Environment.NewLine)

                ' The row is appended before this check, so demo mode writes exactly five rows
                ' when at least five exist.
                If EtlSharedClass.IsDemo AndAlso recordCount >= 5 Then
                    Exit For
                End If
            Next

            ' Uses the "DR" prefix on the same base file name as the journal file. Adding 2 lets
            ' ProcessExtract tell this file apart from the journal file.
            Dim outputFilePath As String = String.Format("{0}\DR{1}", _folderName, _filename)
            FileHelper.SaveDataToFile(output.ToString(), outputFilePath)
            _glFileKey += 2

        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
End Namespace
