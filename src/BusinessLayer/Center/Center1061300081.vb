' Builds extract files for one region over a date range. The output is either a payroll file in an
' ADP general export layout, or a pair of general ledger and deposit report files. Settings come
' from an INI-style dictionary keyed by bracketed section name. All the work runs inside the
' parameterized constructor, which stores the folder, file name, dates and region, loads school
' and region lookups, and then dispatches on the usage content. The payroll path runs every check
' into one error dictionary and then writes either those errors or the ADP text held in
' _outputDataSB. The ledger path writes a grouped journal file and then a deposit file, and
' _glFileKey records which of them finished so the closing message can name them.
Imports System.ComponentModel
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    ''' <summary>
    ''' Class Center1061300081
    '''     One-to-One with usage_content.
    '''     Handles all business logic processing of extract.
    ''' </summary>
    Public Class Center1061300081
        Implements IEtl

        ''' <summary>
        ''' Sum of completed ledger outputs: ProcessGeneralLedger adds 1 and ProcessDepositReports
        ''' adds 2, so the constructor reads 1, 2 or 3 to choose its message.
        ''' </summary>
        Private _glFileKey As Integer
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _extractFilePath As String
        ''' <summary>
        ''' Both dates default to the same sentinel as the constructor's optional parameters and are
        ''' passed unchanged to the time card, journal and deposit queries.
        ''' </summary>
        Private ReadOnly _startDate As DateTime = #1/1/1900#
        Private ReadOnly _endDate As DateTime = #1/1/1900#
        Private ReadOnly _regionId As Integer

        ''' <summary>
        ''' Maps a bracketed section name such as "[ADPFormat]" to that section's key/value pairs;
        ''' the constructor replaces this empty instance with the caller's dictionary, so both refer
        ''' to one object.
        ''' </summary>
        Private _iniDictionary As Generic.Dictionary(Of String, Generic.Dictionary(Of String, String)) = _
                                    New Generic.Dictionary(Of String, Generic.Dictionary(Of String, String))

        ''' <summary>
        ''' Loaded once in the constructor and handed to the ADP output builder; ProcessPayroll
        ''' loads a separate copy for its validation calls.
        ''' </summary>
        Private ReadOnly _schoolsDict As Generic.Dictionary(Of Integer, School)
        ''' <summary>
        ''' Indexed by _regionId to get the region code; the Dictionary indexer throws
        ''' KeyNotFoundException if the region id is not a key.
        ''' </summary>
        Private ReadOnly _regionDict As Generic.Dictionary(Of Integer, RegionBriefInfo)
        ''' <summary>
        ''' Created fresh by ProcessPayroll and filled by BuildPayrollOutputFile, so the builder may
        ''' only run after ProcessPayroll has assigned it.
        ''' </summary>
        Private _outputDataSB As System.Text.StringBuilder
        ''' <summary>
        ''' Leaves every field at its default and runs no extract; only the parameterized
        ''' constructor does any processing.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' This New constructor is called from UI
        ''' </summary>
        ''' <param name="folder"> </param>
        ''' <param name="filename"></param>
        ''' <param name="targetUsage"></param>
        ''' <param name="iniDictionary"></param>
        ''' <param name="startDate"> </param>
        ''' <param name="endDate"></param>
        ''' <param name="regionid"></param>
        Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, _
                       ByRef iniDictionary As Generic.Dictionary(Of String, Generic.Dictionary(Of String, String)), _
                        Optional ByVal startDate As DateTime = #1/1/1900#, _
                        Optional ByVal endDate As DateTime = #1/1/1900#, Optional ByVal regionid As Integer = 0)
            ' Constructing the object with Payroll or General_Ledger writes files and shows
            ' message boxes before the constructor returns.
            Try
                _folderName = folder.Trim()
                _filename = filename.Trim()
                ' Folder and file name are joined with a backslash after trimming; folder "C:\out"
                ' and name "pay.csv" give "C:\out\pay.csv", the path used by both the payroll
                ' extract and its error report.
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
                _startDate = startDate 'Passed in or default to #1/1/1900#
                _endDate = endDate   'Passed in or default to #1/1/1900#
                _regionId = regionid
                _iniDictionary = iniDictionary

                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
                _regionDict = Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()

                ' Only these two usage values are handled; any other throws ArgumentException,
                ' which the Catch passes on to the caller.
                If targetUsage = UsageContent.Payroll Then
                    ProcessPayroll()
                ElseIf targetUsage = UsageContent.General_Ledger Then
                    ' Reset before the two ledger steps, each of which adds its own value once its
                    ' save call returns.
                    _glFileKey = 0
                    ProcessGeneralLedger()
                    ProcessDepositReports()
                    Dim message = "No files have been created"
                    ' Both ledger steps rethrow on failure, so reaching this test means each one
                    ' ran; 3 is the total after both add their part.
                    If _glFileKey = 1 Then
                        'only process GL File 
                        message = "A General Ledger file has been created."
                    ElseIf _glFileKey = 2 Then
                        'only process Deposit R File 
                        message = "A Deposit Report  file has been created."
                    ElseIf _glFileKey = 3 Then
                        'process both GL and DeprositR files
                        message = "Both General Ledger and Deposit Report files have been created."
                    End If
                    MessageBox.Show(message, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
                End If

            Catch ex As Exception
                ' Rethrows the original exception unchanged, keeping its stack trace for the
                ' caller.
                Throw
            End Try
        End Sub

#Region "Payroll"


        ''' <summary>
        ''' Runs the payroll extract: loads time cards, checks configuration and employee keys, then
        ''' either writes the collected errors to the extract path and stops, or removes skipped
        ''' employees and saves the ADP text. A check that shows a message box returns without
        ''' writing any file.
        ''' </summary>
        Private Sub ProcessPayroll()
            ' Set by every check that records into errorDict; checks keep running after a failure
            ' so one error report lists every problem found.
            Dim hasErrors As Boolean

            Try
                ' One million characters is only the starting capacity; the builder grows past it
                ' as needed.
                _outputDataSB = New Text.StringBuilder(1000000)

                ' Collects messages per PayrollError category from all the checks below;
                ' OutputErrorInformation writes them out together.
                Dim errorDict As Dictionary(Of PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
                Dim schoolsDict As Generic.Dictionary(Of Integer, School) = _
                    Schools.LoadSchoolDetailsAllSchoolsDictionay()
                ' Same text as _extractFilePath, so when errors are found the error report lands
                ' where the extract would have gone.
                Dim outputFile As String = String.Format("{0}\{1}", _folderName, _filename)

                ' Summaries for _regionId between _startDate and _endDate; the skip-flag pass then
                ' removes entries from this same list in place.
                Dim timeCardsSummaryList As BindingList(Of TCSummaryHoursByPayCodeItem) = _
                    TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode( _
                        _regionId, _startDate, _endDate)
                'Remove based upon SKIP flags in the INI Dictionary
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardsSummaryList, _iniDictionary)
                ' Tested after skip-flag removal, so a range whose time cards are all skipped
                ' stops here too.
                If timeCardsSummaryList.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                'We need to validate that the AdpExtraHours are valid subCodeIDs
                Dim isAdpExtraHoursValid As Boolean = EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary)
                ' Returns without a message of its own; whatever the validator reports is the only
                ' feedback.
                If isAdpExtraHoursValid = False Then
                    Exit Sub
                End If

                ' Read from the section named for the payroll region code; an empty value aborts
                ' the run with a stop message.
                Dim employeekey As String = INI_SharedFileHander.RetrieveBaseValue(
                    String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _
                    _iniDictionary)
                If employeekey.Trim.Length = 0 Then
                    MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Exit Sub
                End If


                ' Pay code lookup, used only by the output builder.
                Dim paycodesDict As Generic.Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary()
                Dim personSsnudfDict As Generic.Dictionary(Of Integer, SSN_Key)

                ' There are three key modes: ZalnevelSSN, ZalnevelIDNum, or the name of a UDF. Names
                ' are compared ignoring case. Only the two non-SSN modes check the key field and
                ' read the optional verify file.
                If String.Compare(employeekey.Trim, "ZalnevelSSN", True) <> 0 Then
                    ' ZalnevelIDNum has its own loader; any other name is passed to the UDF loader
                    ' as the field name.
                    If String.Compare(employeekey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict( _
                            timeCardsSummaryList)
                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeekey, _
                            timeCardsSummaryList)
                    End If
                    'PersonIDNum in ProcSSN; need to validate that not empty
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeekey, _
                        personSsnudfDict, schoolsDict, errorDict, 6) Then hasErrors = True

                    ' Read from the same payroll-region section as employeekey, then trimmed.
                    Dim verifyfilepath As String = INI_SharedFileHander.RetrieveBaseValue(
                        String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _
                            _iniDictionary).Trim()

                    ' An empty setting skips the duplicate, verify file and missing-data checks
                    ' below, while a path that does not exist aborts the run.
                    If verifyfilepath.Trim.Length > 0 Then
                        If Not IO.File.Exists(verifyfilepath) Then
                            MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", verifyfilepath, Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                            Exit Sub
                        End If
                        'has verifyFilePath
                        'Test for duplicate SSNs/ZalnevelPersonIDs; ; requires personSsnudfDict created from UDFs above.
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, schoolsDict, errorDict) Then hasErrors = True

                        ' Filled by the verify file reader with first-column values as keys and
                        ' second-column values as the import keys.
                        Dim importSsnKeyDictionary As New Generic.Dictionary(Of String, String) 'ImportSsn, ImportKey
                        'Load data from VerifyFile; test for values; make sure in personSsnKeyStructureDict
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDictionary, verifyfilepath, errorDict, employeekey) Then hasErrors = True
                        'Test for missing data in Verify file
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeekey, timeCardsSummaryList, importSsnKeyDictionary, personSsnudfDict, schoolsDict, errorDict, "-") Then
                            hasErrors = True
                        End If
                        'At this point we may have an additional key where person had two UDFs that could equal SSN; need to select valid value
                    End If 'verify file checks
                Else
                    'must be Zalnevelan_ssn
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeekey, _
                        timeCardsSummaryList)
                    ' In SSN mode only the SSN checks run on the map; no verify file is read.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _
                        schoolsDict, errorDict) Then hasErrors = True
                End If

                Dim region As String = _regionDict(_regionId).RegionCode
                ' The section is keyed by the lowercased region code, so region "NE" is looked up
                ' as "ne".
                Dim ADPCompanyCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", _
                    region.ToLower, _iniDictionary).Trim

                ' Only the length is tested: "AB" and "ABC" pass, while an empty value, "A" or
                ' "ABCD" records an Issue_Other error and blocks the run.
                If ADPCompanyCode.Trim.Length = 0 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, region, ADPCompanyCode, String.Format("Required [ADPCompanyCode] for region {0} is missing from CorporateV10.txt file.", region), errorDict)
                    hasErrors = True
                ElseIf ADPCompanyCode.Trim.Length < 2 OrElse ADPCompanyCode.Trim.Length > 3 Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, region, ADPCompanyCode, String.Format("{0} is not a valid company code for region {1} . The [ADPCompanyCode] must be two or three alphanumeric characters in length.", ADPCompanyCode, region), errorDict)
                    hasErrors = True
                End If

                ' Every check above feeds this single gate; when any failed, only the error report
                ' is written.
                If hasErrors Then
                    Dim msg As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, outputFile)
                    EtlSharedPayrollClass.OutputErrorInformation(errorDict, outputFile, msg)
                    Exit Sub
                End If

                'Remove "skipped" employees using keys in [employeeskip] to look up PersonID via the personSsnudfDict
                'this avoids errors if not ssn
                Dim employeeSkipDict As Generic.Dictionary(Of String, String) = Nothing
                ' The [EmployeeSkip] section is optional; its keys are employee key values, not
                ' PersonIDs, so each time card is matched through personSsnudfDict.
                If _iniDictionary.ContainsKey("[EmployeeSkip]") Then _
                    employeeSkipDict = _iniDictionary("[EmployeeSkip]")
                If employeeSkipDict IsNot Nothing Then
                    ' Walks backward so removing an item does not shift items not yet visited.
                    For index As Integer = timeCardsSummaryList.Count - 1 To 0 Step -1
                        Dim tc As TCSummaryHoursByPayCodeItem = timeCardsSummaryList(index)
                        ' Throws KeyNotFoundException if a time card's PersonID has no entry in
                        ' personSsnudfDict.
                        If employeeSkipDict.ContainsKey(personSsnudfDict(tc.PersonID).Key) Then _
                            timeCardsSummaryList.Remove(tc)
                    Next
                End If

                ' Appends the header and employee lines to _outputDataSB; if skip removal emptied
                ' the list, nothing is appended and the saved text is empty.
                BuildPayrollOutputFile(timeCardsSummaryList, paycodesDict, personSsnudfDict, employeekey)

                'Save file
                Dim isSaved As Boolean = FileHelper.SaveDataToFile(_outputDataSB.ToString(), _
                    _extractFilePath)
                ' A false result from the save shows no message.
                If isSaved Then
                    MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath), _
                        "Payroll Process Completed", _
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Tests data for validity. 
        ''' </summary>
        ''' <param name="importSsnKeyDictionary">dictionary to load with data from file</param>
        ''' <param name="filePath">file to load</param>
        ''' <param name="errorDict">loads any issues found with data in file</param>
        ''' <param name="employeeKey">'zalnevelpersonidnum'; 'zalnevelssn'; or udf name</param>
        ''' <returns>True is errors found; false if no errors in file</returns>
        ''' <remarks></remarks>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Generic.Dictionary(Of String, String), _
                                    ByVal filePath As String, _
                                    ByRef errorDict As Generic.Dictionary(Of PayrollError, Generic.List(Of String)), _
                                    ByVal employeeKey As String _
                                    ) As Boolean
            Dim ssn As String
            Dim importKey As String
            Dim sepaators As String()
            Dim hasErrors As Boolean 'initializes to false

            ' Collapses each run of whitespace, tabs included, into one space before splitting, so
            ' "123   ,\tK1" becomes "123 , K1" and then the fields "123 " and " K1".
            Dim rx As New System.Text.RegularExpressions.Regex("\s+") 'regex used to remove multiple spaces in file between values

            Dim keysList As New List(Of String)

            ' Reads one line at a time until Peek reports end of stream; a missing or unreadable
            ' file throws to the caller.
            Using sr As IO.StreamReader = New IO.StreamReader(filePath)
                Try
                    While sr.Peek() <> -1
                        sepaators = Split(rx.Replace(sr.ReadLine(), " "), ",")
                        ' Lines with fewer than two comma-separated fields are skipped without an
                        ' error; fields after the second are ignored.
                        If sepaators.Length > 1 Then
                            ' The first field is kept as it stands after whitespace collapsing, so
                            ' the duplicate test compares it exactly, spaces included.
                            ssn = sepaators(0)
                            importKey = sepaators(1)
                            'Insert in dictionary
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                'Error duplicate Ssn - record in errorDict
                                hasErrors = True
                                ' A repeated first field keeps its first pairing in the dictionary
                                ' and records an Issue_Verify_File error for the later line.
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, importKey, _
                                    String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn), _
                                    errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, importKey)
                            End If
                            ' Second fields are compared trimmed and independently of the SSN
                            ' test, so one line can record two errors; lines "1,K" and "2, K"
                            ' clash on key K.
                            If keysList.Contains(importKey.Trim) Then
                                'Duplicate Key 
                                hasErrors = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, importKey, _
                                    String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, importKey), _
                                    errorDict)
                            Else
                                keysList.Add(importKey.Trim)
                            End If
                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    ' Closes the reader even when a read throws.
                    sr.Close()
                End Try

                ' True if any duplicate was recorded; the dictionary still holds every first-seen
                ' pairing either way.
                Return hasErrors
            End Using
        End Function

        '   ADP General  Export Format
        '   Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept
        '   Temp Dept = AdpExtraHours from UDF value or default if no UDF value
        '   Hours3 as configured
        '   Hours4 as configured
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                           ByRef paycodesDict As Generic.Dictionary(Of Integer, PayCode),
                                           ByRef personSsnudfDict As Generic.Dictionary(Of Integer, SSN_Key),
                                           ByVal employeeKey As String)
            ' Header text, which grows by one pair of columns for each configured Hours3 and
            ' Hours4 slot.
            Dim outputFileString As String

            Dim hours3Count As Integer 'number of Hours3 to include
            Dim hours4Count As Integer 'number of Hours4 to include
            Dim index As Integer

            Dim str As String 'used to retrieve INI value
            ' An empty list appends nothing, not even the header.
            If timeCardSummary.Count = 0 Then
                Exit Sub
            End If

            ' Six fixed columns; with hours3 = 2 and hours4 = 1 the header ends up with 6 + 4 + 2
            ' = 12 columns.
            outputFileString = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"

            'Get Hours3 Value
            str = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
            ' An empty or missing hours3 counts as 0; a non-numeric one throws. Integer.Parse can
            ' still reject numeric forms that IsNumeric accepts, such as decimals.
            If str.Length > 0 AndAlso Not IsNumeric(str) Then
                Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            End If
            If str.Length = 0 Then
                hours3Count = 0
            Else
                hours3Count = Integer.Parse(str)
            End If

            'Get Hours4 Value
            str = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
            ' Same rules as hours3: empty counts as 0, non-numeric throws.
            If str.Length > 0 AndAlso Not IsNumeric(str) Then
                Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
            End If
            If str.Length = 0 Then
                hours4Count = 0
            Else
                hours4Count = Integer.Parse(str)
            End If

            'Loop to add the Hours 3s
            For index = 1 To hours3Count
                ' A count of 0 or below runs no iterations, leaving only the fixed columns.
                outputFileString += ",Hours 3 Code,Hours 3 Amount"
            Next
            'Loop to Add Hours 4s
            For index = 1 To hours4Count
                outputFileString += ",Hours 4 Code,Hours 4 Amount"
            Next

            ' Region code passed to the shared builder; throws if _regionId is not a key.
            Dim region As String = _regionDict(_regionId).RegionCode
            ' The header line goes into the shared builder ahead of any employee lines.
            _outputDataSB.AppendFormat("{0}{1}", outputFileString, Environment.NewLine)

            Dim employeesList As New List(Of String)
            Dim employeeOutputDict As New Generic.Dictionary(Of String, String)

            ' The shared builder fills employeesList with keys and employeeOutputDict with each
            ' key's finished text, which the loop below writes in sorted key order.
            EtlSharedPayrollClass.BuildAdpGeneralOutput(timeCardSummary, _iniDictionary, region, personSsnudfDict,
                                                        paycodesDict, employeesList, employeeOutputDict,
                                                        employeeKey, _schoolsDict, "")
            'Sort List by employee key; note don't use dictionary as there are now duplicate keys
            employeesList.Sort()
            'Write to file 
            For Each key In employeesList
                ' A listed key with no entry in employeeOutputDict is skipped rather than
                ' throwing.
                If employeeOutputDict.ContainsKey(key) Then
                    _outputDataSB.Append(employeeOutputDict(key))
                End If
            Next

        End Sub

#End Region

#Region "General Ledger Functions"
        ''' <summary>
        ''' Totals journal records into one row per run of matching account, school and region. It
        ''' maps account numbers through [GLAcctCrossRef] when present and saves the rows beside the
        ''' extract with a "GL" prefix.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                Dim glJournalRecords As List(Of GLJournalSummaryInfo) =
                        CorporateV10.Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation( _
                                                                                    _regionId,
                                                                                    _startDate,
                                                                                    _endDate)

                Dim glOutputbuilder As New Text.StringBuilder(100000)
                Dim crossRefDictionary As Generic.Dictionary(Of String, String)

                ' The cross-reference section is optional; a missing or empty section gives an
                ' empty dictionary, so the lookups below miss and account numbers pass through as
                ' they are.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    crossRefDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    crossRefDictionary = New Generic.Dictionary(Of String, String)
                End If

                Dim debitAmount As Decimal = 0D
                Dim creditAmount As Decimal = 0D
                Dim regionCode As String = String.Empty
                Dim schoolCode As String = String.Empty
                Dim glNumber As String = String.Empty
                Dim processedRecord As Boolean = False
                Dim recordCount As Integer = 0

                'Output Data as a Comma Delimited File
                glOutputbuilder.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", _
                                           "Credits", Environment.NewLine)
                ' Records must arrive ordered by GL account number: totals are flushed whenever
                ' the account (case-insensitive), school or region changes, so an account that
                ' reappears later in the list produces a second output row. Region and school
                ' codes are those of the group.
                For Each glRecord As GLJournalSummaryInfo In glJournalRecords
                    ' The group-break test is skipped while glNumber is still empty, which keeps
                    ' the first record from flushing an empty group.
                    If Not String.IsNullOrEmpty(glNumber) _
                        AndAlso (String.Compare(glRecord.GlAccountNumber, glNumber, True) <> 0 OrElse glRecord.SchoolCode <> schoolCode OrElse glRecord.RegionCode <> regionCode) Then
                        recordCount += 1
                        ' Lookup uses the lowercased account number; a match replaces the number
                        ' written in the row.
                        If crossRefDictionary.ContainsKey(glNumber.ToLower) Then
                            glNumber = crossRefDictionary(glNumber.ToLower)
                        End If
                        ' A negative total moves to the other column as a positive amount: debits
                        ' 100 with credits -30 become debits 130 and credits 0, and debits -50
                        ' with credits 20 become credits 70 and debits 0. Credits are tested
                        ' first, so only one side is adjusted.
                        If creditAmount < 0D Then
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = 0D
                        ElseIf debitAmount < 0D Then
                            creditAmount += Math.Abs(debitAmount)
                            debitAmount = 0D
                        End If

                        ' In demo mode the loop exits at the fifth group break before writing that
                        ' group; the block after the loop then writes it, so at most five group
                        ' rows appear.
                        If EtlSharedClass.IsDemo AndAlso recordCount >= 5 Then Exit For
                        ' Groups whose totals are both zero after netting are left out. Amounts
                        ' get at least 16 zero-padded integer digits and two decimals, so 130
                        ' becomes 0000000000000130.00.
                        If creditAmount <> 0D OrElse debitAmount <> 0D Then
                            'write data
                            glOutputbuilder.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, schoolCode, glNumber, _
                                                       debitAmount.ToString("#0000000000000000.00"), _
                                                       creditAmount.ToString("#0000000000000000.00"), Environment.NewLine)
                        End If
                        ' Resets the totals so the next group starts from zero.
                        creditAmount = 0D
                        debitAmount = 0D

                    End If
                    ' The current record now defines the open group; its amount is added below,
                    ' after any flush.
                    glNumber = glRecord.GlAccountNumber
                    regionCode = glRecord.RegionCode
                    schoolCode = glRecord.SchoolCode

                    'Accumulate all debits and credits for the GL Number
                    If glRecord.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        'Debit
                        debitAmount += glRecord.Amount
                    Else
                        'Credit
                        creditAmount += glRecord.Amount
                    End If
                    ' Marks that at least one record was seen, which the final flush after the
                    ' loop depends on.
                    processedRecord = True
                Next glRecord
                ' Flushes the last group, which the loop never reaches because no later group
                ' break follows it. processedRecord stays false when there are no records, so
                ' only the header is saved.
                If processedRecord Then
                    If crossRefDictionary.ContainsKey(glNumber.ToLower) Then
                        glNumber = crossRefDictionary(glNumber.ToLower)
                    End If
                    If creditAmount < 0D Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0D
                    ElseIf debitAmount < 0D Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0D
                    End If
                    If creditAmount <> 0D OrElse debitAmount <> 0D Then
                        'write data
                        glOutputbuilder.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, schoolCode, glNumber, _
                                                   debitAmount.ToString("#0000000000000000.00"), _
                                                   creditAmount.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If
                End If

                ' With folder "C:\out" and name "pay.csv" this writes "C:\out\GLpay.csv"; a
                ' header-only file is saved when no rows qualify.
                Dim glFilePath As String = String.Format("{0}\GL{1}", _folderName, _filename)
                FileHelper.SaveDataToFile(glOutputbuilder.ToString(), glFilePath)
                ' Added whatever the save call returns, since its result is not checked.
                _glFileKey += 1
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one row per deposit record, without grouping or netting, to a "DR"-prefixed file
        ''' beside the extract. Account numbers go through the same cross-reference section.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim glDepositRecords As List(Of GLDepositReportSummaryInfo) =
                        CorporateV10.Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation( _
                                                                                    _regionId,
                                                                                    _startDate,
                                                                                    _endDate)

                Dim glOutputbuilder As New Text.StringBuilder(100000)
                Dim crossRefDictionary As Generic.Dictionary(Of String, String)

                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    crossRefDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    crossRefDictionary = New Generic.Dictionary(Of String, String)
                End If

                Dim glNumber As String
                Dim recordCount As Integer = 0

                'Output Data as a Comma Delimited File
                glOutputbuilder.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", _
                                             "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)

                For Each glDepositRpt As GLDepositReportSummaryInfo In glDepositRecords
                    recordCount += 1

                    ' Lowercased lookup as in ProcessGeneralLedger; unmatched numbers are written
                    ' as they are.
                    If crossRefDictionary.ContainsKey(glDepositRpt.GlAccountNumber.ToLower) Then
                        glNumber = crossRefDictionary(glDepositRpt.GlAccountNumber.ToLower)
                    Else
                        glNumber = glDepositRpt.GlAccountNumber
                    End If

                    ' Post date is written as two-digit day, abbreviated month name and four-digit
                    ' year; the amount and TE batch flag use their default text form.
                    glOutputbuilder.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", glDepositRpt.RegionCode, _
                                                       glDepositRpt.SchoolCode, glNumber, _
                                                       glDepositRpt.PostDate.ToString("dd MMM yyyy"), _
                                                       glDepositRpt.SchoolDepositNumber, glDepositRpt.Amount, _
                                                       glDepositRpt.IsTEBatch, Environment.NewLine)

                    ' The demo test follows the append, so demo output stops after five data rows.
                    If EtlSharedClass.IsDemo AndAlso recordCount >= 5 Then Exit For
                Next glDepositRpt

                ' Saved even when there are no records, leaving only the header line.
                Dim glFilePath As String = String.Format("{0}\DR{1}", _folderName, _filename)
                FileHelper.SaveDataToFile(glOutputbuilder.ToString(), glFilePath)
                ' Adds 2 so the constructor's total can tell this file apart from the ledger
                ' file's 1.
                _glFileKey += 2
            Catch ex As Exception
                Throw
            End Try
        End Sub
#End Region
    End Class
End Namespace
