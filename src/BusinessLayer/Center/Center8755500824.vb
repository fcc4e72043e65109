' Builds a payroll export text file from summarized time cards for one region and date range.
' ProcessPayroll loads the time card summaries, checks the paycode and school mappings in the ini
' dictionary, loads a person-to-key dictionary chosen by the region's employeekey setting, and can
' cross-check those keys against a verify file. Any recorded error ends the run after the errors
' and the output path are passed to OutputErrorInformation, so no payroll data is written. On a
' clean run, PreProcessTimeCards splits each card into ST and OT rows and merges them by key, and
' the rows are then joined and saved to the same path. Option Compare Text makes string = and
' Select Case comparisons in this file case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports CorporateV10.Support.Logging
Imports CorporateV10.BusinessLayer.EtlSharedPayrollClass
Imports CorporateV10.BusinessLayer.EtlSharedClass

Namespace BusinessLayer.Center

    ''' <summary>
    ''' Handles one payroll run. The constructor fixes the folder, file name, date range, region and
    ''' ini settings, and ProcessPayroll then does the whole extract using that state.
    ''' </summary>
    Public Class Center8755500824
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' The 1/1/1900 initializer is always overwritten by the constructor, whose optional
        ''' parameters default to the same date.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private ReadOnly _endDate As Date = #1/1/1900#
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' This holds the caller's dictionary object itself, so later reads see any changes the
        ''' caller makes to it.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        Private _glFileKey As Integer

        ''' <summary>
        ''' The Trim calls throw a NullReferenceException if folder or filename is Nothing. All
        ''' fields are set before the usage check, but a failed check still throws, so the instance
        ''' is never returned.
        ''' </summary>
        Public Sub New(folder As String,
                       filename As String,
                       targetUsage As UsageContent,
                       ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                Optional startDate As Date = #1/1/1900#,
                Optional endDate As Date = #1/1/1900#,
                       Optional regionid As Integer = 0)

            _folderName = folder.Trim
            _filename = filename.Trim
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary

            ' Only Payroll usage is accepted. Any other UsageContent fails construction with an
            ' ArgumentException.
            If targetUsage <> UsageContent.Payroll Then
                Throw New ArgumentException("Usage Content must be for Payroll")
            End If

        End Sub

        ''' <summary>
        ''' Runs validation in full before any output. Every card is checked and all problems are
        ''' gathered in errorDict, so one run reports every error rather than stopping at the first.
        ''' A missing setting, a missing verify file or an empty card list shows a message box and
        ''' returns without writing a file.
        ''' </summary>
        Public Sub ProcessPayroll()
            Try
                ' Create general output file StringBuilder
                Dim payrollStringBuilder As New StringBuilder(1000000)

                ' Errors from every check below are collected here, grouped by PayrollError
                ' category, for one report at the end.
                Dim errorDict As Dictionary(Of PayrollError, List(Of String)) =
                        CreateNewPayrollErrorDictionary()

                ' Load Schools
                Dim schoolDict As Dictionary(Of Integer, School) = Schools.LoadSchoolDetailsAllSchoolsDictionay()

                ' The same path receives either the error report or the payroll output, never both
                ' in one run.
                Dim errorFilePath As String = $"{_folderName}\{_filename}"

                ' Load timecard summary list  -- this was already done on the form as well
                Dim timeCardSummaryItems =
                        TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(
                            _regionId,
                            _startDate, _endDate)

                ' Skip filtering runs before the emptiness check, so the check below tests the
                ' list as it stands after this call.
                RemoveTimeCardsWithSkipFlagsInIni(timeCardSummaryItems, _iniDictionary)

                ' An empty result only shows an informational message. No file is created or
                ' overwritten.
                If timeCardSummaryItems.Count = 0 Then
                    ' Nothing to output as the result set is empty
                    MessageBox.Show("No time cards to process in the selected date range",
                                    "No Time Cards",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' The section name depends on PayrollRegionCode. The value chosen here later
                ' decides, in the Select Case, which person-key source is loaded.
                Dim personKeyUdfNumber =
                        INI_SharedFileHander.RetrieveBaseValue(
                            $"[PayrollRegion{PayrollRegionCode}]",
                            "employeekey",
                            _iniDictionary)

                ' A blank employeekey stops the run before any card is validated.
                If personKeyUdfNumber.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.",
                                    "Payroll Run Aborted",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' Set to True in every branch except ZalnevelSSN, whether or not a verify file
                ' path is configured, and passed on to the output builder.
                Dim verifyFileUsed = False

                ' Set flag to false before performing the SSN and/or SSN-key validation tests
                Dim errorsDiscovered = False
                'Load Paycode dictionary before we  validate Paycodes
                Dim paycodesDict As Dictionary(Of Integer, PayCode) = PayCodes.LoadPayCodeDictionary()
                ' paycodesDict(timeCardItem.Paycode) throws KeyNotFoundException if a card's
                ' paycode is not in the dictionary. Lookups into the ini sections use the
                ' lowercased, trimmed paycode name as the key.
                For Each timeCardItem In timeCardSummaryItems
                    Dim shortPaycodeName As String =
                            paycodesDict(timeCardItem.Paycode).PayCodeName.Trim
                    Dim paycodeStForPaycode As String =
                            INI_SharedFileHander.RetrieveBaseValue(
                                "[PayCodeST]",
                                shortPaycodeName.ToLower,
                                _iniDictionary).
                            Trim
                    Dim paycodeOtForPaycode As String =
                            INI_SharedFileHander.RetrieveBaseValue(
                                "[PayCodeOT]",
                                shortPaycodeName.ToLower,
                                _iniDictionary).Trim
                    ' An ST mapping is only required when the card has ST hours. Example: a
                    ' paycode named REG with 7.5 ST hours passes if [PayCodeST] maps reg to a one-
                    ' or two-character value such as R, but fails if the value is empty or longer
                    ' than two characters.
                    If timeCardItem.STHours <> 0 And
                        paycodeStForPaycode.Length = 0 Then
                        RecordPayrollError(PayrollError.Issue_Other,
                                           schoolDict(timeCardItem.SchoolID).Code,
                                           timeCardItem.PersonName,
                                           $"Pay Code ST {shortPaycodeName} is not in the CorporateV10.txt",
                                           errorDict)
                        errorsDiscovered = True
                    Else
                        ' Reached only when a mapping exists or there are no ST hours, so the
                        ' length limit is tested only on a non-empty mapped value.
                        If timeCardItem.STHours <> 0 And
                            paycodeStForPaycode.Length > 2 Then
                            RecordPayrollError(PayrollError.Issue_Other,
                                           schoolDict(timeCardItem.SchoolID).Code,
                                           timeCardItem.PersonName,
                                           $"Pay Code ST {shortPaycodeName} is greater than two characters in the CorporateV10.txt",
                                           errorDict)
                            errorsDiscovered = True
                        End If
                    End If
                    ' Same rule as for ST, applied to OT hours and the [PayCodeOT] section.
                    If timeCardItem.OTHours <> 0 And
                        paycodeOtForPaycode.Length = 0 Then
                        RecordPayrollError(PayrollError.Issue_Other,
                                           schoolDict(timeCardItem.SchoolID).Code,
                                           timeCardItem.PersonName,
                                           $"Pay Code OT {shortPaycodeName} is not in the CorporateV10.txt",
                                           errorDict)
                        errorsDiscovered = True
                    Else
                        If timeCardItem.OTHours <> 0 And
                            paycodeOtForPaycode.Length > 2 Then
                            RecordPayrollError(PayrollError.Issue_Other,
                                           schoolDict(timeCardItem.SchoolID).Code,
                                           timeCardItem.PersonName,
                                           $"Pay Code OT {shortPaycodeName} is greater than two characters in the CorporateV10.txt",
                                           errorDict)
                            errorsDiscovered = True
                        End If
                    End If

                    ' A school mapping is only needed when the card's school differs from the
                    ' person's primary school. The mapped code must be non-empty and at most six
                    ' characters.
                    If timeCardItem.SchoolID <> timeCardItem.PrimarySchoolID Then
                        Dim SchoolCode As String =
                                INI_SharedFileHander.RetrieveBaseValue(
                                    "[SchoolCode]",
                                    schoolDict(timeCardItem.SchoolID).Code.
                                        ToLower,
                                    _iniDictionary).Trim
                        If SchoolCode.Trim.Length = 0 Then
                            RecordPayrollError(PayrollError.Issue_Other,
                                               schoolDict(timeCardItem.SchoolID).Code,
                                               timeCardItem.PersonName,
                                               $"School Code {schoolDict(timeCardItem.SchoolID).Code.ToLower} is not in the CorporateV10.txt",
                                               errorDict)
                            errorsDiscovered = True
                        Else
                            If SchoolCode.Trim.Length > 6 Then
                                RecordPayrollError(PayrollError.Issue_Other,
                                               schoolDict(timeCardItem.SchoolID).Code,
                                               timeCardItem.PersonName,
                                               $"School Code {schoolDict(timeCardItem.SchoolID).Code.ToLower} is greater than six characters in the CorporateV10.txt",
                                               errorDict)
                                errorsDiscovered = True
                            End If
                        End If
                    End If
                Next

                ' Every branch of the Select Case below assigns this dictionary.
                ' PreProcessTimeCards later indexes it by PersonID.
                Dim personSsnudfdict As Dictionary(Of Integer, SSN_Key)
                ' With Option Compare Text, Select Case and = compare strings without regard to
                ' case, so "zalnevelssn" also matches.
                Select Case personKeyUdfNumber.Trim
                    ' The ZalnevelSSN branch only checks the loaded SSN values. It reads no verify
                    ' file and leaves verifyFileUsed False.
                    Case "ZalnevelSSN"
                        ' Load the Dictionary for SSN NO UDF
                        personSsnudfdict = LoadPersonIdSsnUdfStructureDict(personKeyUdfNumber, timeCardSummaryItems)

                        If ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfdict, schoolDict,
                                                                                  errorDict) _
                            Then errorsDiscovered = True

                    Case Else
                        ' Any other employeekey value is treated as a UDF identifier and passed to
                        ' LoadPersonIdSsnUdfStructureDict.
                        If personKeyUdfNumber.Trim = "ZalnevelIDNum" Then
                            ' since ID_num is not in PX_person_udf as a column we must use the PX_person dictionary and load it in a unique way
                            personSsnudfdict = LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummaryItems)
                        Else
                            ' Load the Dictionary from the employee key UDF
                            personSsnudfdict = LoadPersonIdSsnUdfStructureDict(personKeyUdfNumber, timeCardSummaryItems)
                        End If
                        verifyFileUsed = True

                        ' Key errors are checked for every non-ZalnevelSSN source, whether or not
                        ' a verify file is configured.
                        If ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(personKeyUdfNumber,
                    personSsnudfdict, schoolDict, errorDict, 6) Then errorsDiscovered = True

                        ' if a verify file is present then populate our cache and perform the verification process
                        Dim verifyFilePath As String =
                                INI_SharedFileHander.RetrieveBaseValue(
                                    $"[PayrollRegion{PayrollRegionCode}]",
                                    "verifyfilepath",
                                    _iniDictionary).
                            Trim
                        ' The verify step is optional. It runs only when verifyfilepath is set,
                        ' and a path that does not exist aborts the run without reporting the
                        ' other errors gathered so far.
                        If verifyFilePath.Trim.Length > 0 Then
                            ' the key placement Dictionary
                            If Not IO.File.Exists(verifyFilePath) Then
                                ' The file path in CorporateV10.txt seems to be invalid
                                MessageBox.Show(
                                    $"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.",
                                    "Payroll Run Aborted",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Error)
                                Exit Sub
                            End If
                            ' In the key branches, SSN checks run only when a verify file is used,
                            ' because the file is matched by SSN.
                            If ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfdict, schoolDict,
                                                                                      errorDict) _
                                Then errorsDiscovered = True

                            ' Filled by LoadEmployeeKeyPayrollImportSsnToKeyDictionary below and
                            ' then compared with the keys on file by ValidateUdfFileData.
                            Dim employeeKeyPayrollImportSsnToKeyDictionary As New Dictionary(Of String, String)
                            ' Import Ssn to Key Dictionary from Payroll Import File provided by the customer
                            If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(
                            employeeKeyPayrollImportSsnToKeyDictionary, verifyFilePath,
                            errorDict, personKeyUdfNumber) Then errorsDiscovered = True

                            ' True then the data on file matches the data in Payroll import check showing the Key for each SSN (Person)
                            If ValidateUdfFileData(personKeyUdfNumber, timeCardSummaryItems,
                                           employeeKeyPayrollImportSsnToKeyDictionary,
                                           personSsnudfdict, schoolDict, errorDict, "-") _
                                Then errorsDiscovered = True
                        End If

                End Select

                ' Any error from any check blocks the payroll file completely. There is no partial
                ' output.
                If errorsDiscovered = True Then
                    Dim displayStr As String =
                            $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {errorFilePath} for your review"
                    OutputErrorInformation(errorDict, errorFilePath, displayStr)
                    Exit Sub
                End If

                ' Runs only after validation has passed, so the paycode and person lookups inside
                ' it work on data that has already been checked.
                timeCardSummaryItems =
                        PreProcessTimeCards(timeCardSummaryItems, paycodesDict, personSsnudfdict, _iniDictionary)

                ' copy the needed data into the filedetailitem for each record
                Dim allfileDetailItems As List(Of String) =
                BuildPayrollOutputFileForPayChex(timeCardSummaryItems,
                                                 personSsnudfdict, verifyFileUsed, _iniDictionary, schoolDict)

                ' Loop through time card summary collection to create the Labor Transaction Item records
                For Each fileDetailItem In allfileDetailItems
                    ' Each item is appended as-is with no separator, so any line breaks between
                    ' records must already be in the strings that BuildPayrollOutputFileForPayChex
                    ' returns.
                    payrollStringBuilder.AppendFormat("{0}", fileDetailItem)
                Next

                ' Sve the Results to the selected file name
                If FileHelper.SaveDataToFile(payrollStringBuilder.ToString, errorFilePath) Then
                    ' added here as it would stop processing when msgbox came first
                    MessageBox.Show($"Results successfully saved to {errorFilePath}", "Payroll Process Completed",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)

                End If
            Catch ex As Exception
                ' A bare Throw rethrows the exception with its original stack trace.
                Throw ' handled by caller
            End Try

        End Sub

        ''' <summary>
        ''' Works in two passes. The first pass drops skipped employees and splits each card into
        ''' separate ST and OT copies, each tagged with its mapped paycode. The second pass merges
        ''' the copies that share person, schools and mapped paycode. Input items are never
        ''' modified, because the first pass works only on new copies.
        ''' </summary>
        Private Function PreProcessTimeCards(
                timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                paycodesDict As Dictionary(Of Integer, PayCode),
                personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) _
            As BindingList(Of TCSummaryHoursByPayCodeItem)

            ' now split the time card into an ST and an OT entry if needed. 
            Dim preProcessedTimeCardSummary As New BindingList(Of TCSummaryHoursByPayCodeItem)
            ' The [EmployeeSkip] section is optional. When it is absent, no employee is skipped.
            Dim employeeSkipDict As Dictionary(Of String, String) = Nothing
            If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                employeeSkipDict = _iniDictionary.Item("[EmployeeSkip]")
            End If

            For Each summaryItem As TCSummaryHoursByPayCodeItem In timeCardSummary
                ' Skip entries are keyed by the person's key from personSsnudfDict, not by
                ' PersonID. A PersonID missing from that dictionary throws KeyNotFoundException
                ' here.
                If employeeSkipDict IsNot Nothing Then
                    ' Only skip if directive is to skip
                    If employeeSkipDict.ContainsKey(personSsnudfDict(summaryItem.PersonID).Key) Then
                        ' Only skip if value is "true".  Anything else is a record in the ini
                        ' for documentation purposes
                        If String.Compare(employeeSkipDict(personSsnudfDict(summaryItem.PersonID).Key).Trim, "True",
                                          True) = 0 Then
                            ' Only a trimmed value of True, in any letter case, skips the card.
                            ' Other values are ignored.
                            Continue For
                        End If
                    End If

                End If
                '  When replacing want to use the PayCodeST and PayCodeOT and not the original paycode so they 
                ' do not roll up together
                Dim shortPaycodeName As String = paycodesDict(summaryItem.Paycode).PayCodeName.Trim
                ' The mapped codes replace the original paycode for grouping, so ST and OT hours
                ' from the same paycode stay apart when merged below.
                Dim paycodeST As String =
                        INI_SharedFileHander.RetrieveBaseValue(
                            "[PayCodeST]",
                            shortPaycodeName.ToLower,
                            iniDictionary).Trim
                Dim paycodeOt As String =
                        INI_SharedFileHander.RetrieveBaseValue(
                            "[PayCodeOT]",
                            shortPaycodeName.ToLower,
                            iniDictionary).Trim
                ' Example: a card with 8 ST and 2 OT hours becomes two rows, one with 8 ST hours
                ' and the ST code, the other with 2 OT hours and the OT code. A card with zero
                ' hours in both produces no row.
                If summaryItem.STHours <> 0 Then
                    Dim newSummaryItem As New TCSummaryHoursByPayCodeItem
                    newSummaryItem.DepartmentID = summaryItem.DepartmentID
                    newSummaryItem.PersonID = summaryItem.PersonID
                    newSummaryItem.Paycode = summaryItem.Paycode
                    newSummaryItem.SecondaryPayCode = paycodeST
                    newSummaryItem.STHours = summaryItem.STHours
                    newSummaryItem.OTHours = 0
                    newSummaryItem.EmployeeSchoolID = summaryItem.EmployeeSchoolID
                    newSummaryItem.PersonName = summaryItem.PersonName
                    newSummaryItem.SchoolID = summaryItem.SchoolID
                    newSummaryItem.PrimarySchoolID = summaryItem.PrimarySchoolID
                    newSummaryItem.WorkArea = summaryItem.WorkArea
                    preProcessedTimeCardSummary.Add(newSummaryItem)
                End If
                If summaryItem.OTHours <> 0 Then
                    Dim newSummaryItem As New TCSummaryHoursByPayCodeItem
                    newSummaryItem.DepartmentID = summaryItem.DepartmentID
                    newSummaryItem.PersonID = summaryItem.PersonID
                    newSummaryItem.Paycode = summaryItem.Paycode
                    newSummaryItem.SecondaryPayCode = paycodeOt
                    newSummaryItem.STHours = 0
                    newSummaryItem.OTHours = summaryItem.OTHours
                    newSummaryItem.EmployeeSchoolID = summaryItem.EmployeeSchoolID
                    newSummaryItem.PersonName = summaryItem.PersonName
                    newSummaryItem.SchoolID = summaryItem.SchoolID
                    newSummaryItem.PrimarySchoolID = summaryItem.PrimarySchoolID
                    newSummaryItem.WorkArea = summaryItem.WorkArea
                    preProcessedTimeCardSummary.Add(newSummaryItem)
                End If
            Next
            ' The merge key is a string, so cards that differ only in their original paycode but
            ' map to the same code combine into one row.
            Dim newDict As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)

            Dim rowCount As Integer
            For Each timeCardSummaryItem As TCSummaryHoursByPayCodeItem In preProcessedTimeCardSummary
                ' In demo mode, only the first five split rows are merged, so the result may
                ' contain fewer than five rows.
                If IsDemo Then
                    If rowCount = 5 Then Exit For
                End If
                rowCount += 1
                ' Example key: PersonID 12, EmployeeSchoolID 3, PrimarySchoolID 3, SchoolID 5 and
                ' mapped code R give 12_3_3_5_R.
                Dim newKey As String = $"{timeCardSummaryItem.PersonID}_" +
                                       $"{timeCardSummaryItem.EmployeeSchoolID}_" +
                                       $"{timeCardSummaryItem.PrimarySchoolID}_" +
                                       $"{timeCardSummaryItem.SchoolID}_{timeCardSummaryItem.SecondaryPayCode}"
                If newDict.ContainsKey(newKey) Then
                    ' Hours are added onto the first row stored under the key. That row is a copy
                    ' made above, so the caller's items are left unchanged.
                    newDict(newKey).STHours += timeCardSummaryItem.STHours
                    newDict(newKey).OTHours += timeCardSummaryItem.OTHours
                Else
                    newDict.Add(newKey, timeCardSummaryItem)
                End If
            Next
            Dim newTimeCardSummary As New BindingList(Of TCSummaryHoursByPayCodeItem)
            'Build new binding list

            For Each item As KeyValuePair(Of String, TCSummaryHoursByPayCodeItem) In newDict
                newTimeCardSummary.Add(item.Value)
            Next
            Return newTimeCardSummary
        End Function

        ''' <summary>
        ''' Reads the verify file, filling importSsnKeyDictionary with SSN-to-key pairs and
        ''' recording every duplicate SSN or duplicate key in errorDict. Returns True if any
        ''' duplicate was found. Lines with fewer than two comma-separated fields are skipped, and
        ''' any fields after the second are ignored.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(
                ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                ByVal filePath As String,
                ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                employeeKey As String) As Boolean
            ' this file has our original clean sation id and the key used for the new id path
            Dim regexObj As New Regex("\s+")
            ' Duplicates are flagged but reading continues, so every duplicate in the file is
            ' reported.
            Dim errorsDiscovered = False
            ' Tracks the trimmed keys seen so far so that a key shared by two SSNs can be caught.
            Dim pKeyCheck As New List(Of String)
            Using fileObject As New StreamReader(filePath) ' open and close 

                Try
                    ' Peek returns -1 at end of file, so the loop reads line by line to the end.
                    While fileObject.Peek <> -1
                        ' Each run of whitespace becomes one space before the split. Example:
                        ' 111-22-3333 ,   A7 gives the fields 111-22-3333 with a trailing space
                        ' and A7 with a leading space.
                        Dim strData() As String = Split(regexObj.Replace(fileObject.ReadLine(), " "), ",")
                        If strData.Length > 1 Then ' it was just easier to use the spacing method
                            Dim oSsn As String = strData(0)
                            Dim pKey As String = strData(1)
                            ' The SSN is used untrimmed as the dictionary key. Dictionary uses its
                            ' default case-sensitive comparer, so Option Compare Text does not
                            ' apply here. The first entry for an SSN is kept.
                            If importSsnKeyDictionary.ContainsKey(oSsn) Then
                                errorsDiscovered = True
                                RecordPayrollError(PayrollError.Issue_Verify_File, oSsn, pKey,
                                                   $"The SSN {oSsn} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                importSsnKeyDictionary.Add(oSsn, pKey)
                            End If
                            ' Duplicate keys are compared after trimming, using the list's default
                            ' case-sensitive string equality.
                            If pKeyCheck.Contains(pKey.Trim) Then
                                errorsDiscovered = True
                                RecordPayrollError(PayrollError.Issue_Verify_File, oSsn, pKey,
                                                   $"{employeeKey} {pKey} is duplicated in CorporateV10.txt file.",
                                                   errorDict)
                            Else
                                pKeyCheck.Add(pKey.Trim)
                            End If
                        End If
                    End While
                Catch ex As Exception
                    ' Read errors are rethrown unchanged, and the Using block still closes the
                    ' reader.
                    Throw

                Finally
                    fileObject.Close()

                End Try
            End Using
            ' True means at least one duplicate was recorded, which ProcessPayroll treats as a
            ' blocking error.
            Return errorsDiscovered
        End Function

    End Class

End Namespace
