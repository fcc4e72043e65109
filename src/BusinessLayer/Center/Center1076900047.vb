Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports Microsoft.Office.Interop

Namespace BusinessLayer.Center

    Friend NotInheritable Class Center1076900047
        Private ReadOnly _workSheetName As String = ""
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent
        Private ReadOnly _parentForm As FrmGenericEtlOperations
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private ReadOnly _regionId as Integer
        Private _outputDataSB As StringBuilder
        Private _endDate As Date = #1/1/1900#

        ''' <summary>
        ''' The constructors replace this with the caller's dictionary, so both refer to the same
        ''' instance.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        Private _opsCompleted as Boolean
        ' ** Payroll Variables
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
        Private _schoolsDict As Dictionary(Of Integer, School)

        ''' <summary>
        ''' True only when ProcessOperations reached the save call. Every earlier return leaves it
        ''' False, and the payroll and general ledger paths never set it.
        ''' </summary>
        Public ReadOnly Property OpsCompleted As Boolean
            Get
                Return _opsCompleted
            End Get
        End Property

        ''' <summary>
        ''' Leaves every setting at its default and loads no schools.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Handles all Corporate Report Requests that will create a file or files
        ''' </summary>
        ''' <param name="folder"></param>
        ''' <param name="filename"></param>
        ''' <param name="targetUsage"></param>
        ''' <remark>Handles Payroll and RescueTime</remark>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid as Integer = 0)
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                ' Joined with a single backslash, so "Exports" and "pay.csv" give
                ' "Exports\pay.csv".
                _extractFilePath = $"{_folderName}\{_filename}"
                _folderName = folder.Trim
                _filename = filename.Trim
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionId
                _iniDictionary = iniDictionary

                ' Every SchoolID met later is looked up in this dictionary; a school missing from
                ' it raises KeyNotFoundException.
                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
            Catch ex As Exception
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Handles all Corporate Report Requests that will update an Excel Workbook
        ''' </summary>
        ''' <param name="workBookPath"></param>
        ''' <param name="workSheetName"></param>
        ''' <param name="targetUsage"></param>
        ''' <remark>Handles Operations</remark>
        Public Sub New(workBookPath As String, workSheetName As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef parentForm As FrmGenericEtlOperations, Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid as Integer = 0)
            ' Checked before any field is set, so an empty path or sheet name fails before the
            ' school dictionary is loaded.
            If String.IsNullOrEmpty(workBookPath) Then Throw New ArgumentException("Work Book Name is required")
            If String.IsNullOrEmpty(workSheetName) Then Throw New ArgumentException("Work Sheet Name is required")
            Try
                _extractFilePath = workBookPath
                _workSheetName = workSheetName
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionId
                _iniDictionary = iniDictionary
                _parentForm = parentForm

                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Main Process Handler - Determines Usage type and directs to appropriate handler
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ProcessExtract()
            Try

                ' Output buffer shared by the payroll and general ledger paths. It is recreated on
                ' every run, so repeated calls do not append to the previous result; the
                ' operations path writes to Excel instead.
                _outputDataSB = New StringBuilder(1000000)
                ' Any other usage value falls through and does nothing.
                If _targetUsage = UsageContent.Payroll Then
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                    ProcessPayroll()

                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ' False means validation failed and its message was already shown. Returning
                    ' here leaves the posting limit unchanged.
                    If Not ProcessGeneralLedger() Then
                        Return
                    End If

                    ' The posting limit below moves to one day after _endDate whether or not this
                    ' save reports success. Only a False from ProcessGeneralLedger skips both
                    ' steps.
                    If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                        MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                    ' Upate the Limit Date
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)

                ElseIf _targetUsage = UsageContent.Operations Then
                    ProcessOperations()

                End If
            Catch
                Throw
            End Try
        End Sub


#Region "Payroll"


        ''' <summary>
        ''' Validation problems are collected rather than stopping at the first, so one run writes
        ''' every error to _extractFilePath, and the payroll file is built only when none occurred.
        ''' Missing configuration or a missing verify file aborts at once with a message and no
        ''' file.
        ''' </summary>
        Private Sub ProcessPayroll()
            Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem)
            Dim iniEmployeeKey As String
            Dim payrollErrorHasOccured As Boolean
            Dim personSsnUdfDict As Dictionary(Of Integer, SSN_Key)
            Dim payCodeDictionary As Dictionary(Of Integer, PayCode)
            Dim payCodeTextValue As String
            Dim st As String
            Dim ot As String
            Dim payrollVerifyFileSsnToKeyDictionary As Dictionary(Of String, String)
            Dim verifyFilePath As String
            Try
                ' Load all time cards for the pay period
                timeCardSummary = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)

                ' Remove any Time Cards that have been flagged not to process in the DE Form
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                ' Check to insure we have time cards to process
                If timeCardSummary.Count = 0 Then
                    ' Skip flags are removed first, so a period whose cards are all skipped also
                    ' ends here.
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If


                ' CorporateV10.txt 
                ' Determine key to be used for Employee Validation - Default is ZalnevelSSN
                iniEmployeeKey = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _IniDictionary)
                ' Abort if no employeekey entry in CorporateV10.txt
                If iniEmployeeKey.Trim.Length = 0 Then
                    ' Checked before any validation; an empty value aborts with no output file.
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' Load Paycode Dictionary 
                payCodeDictionary = Paycodes.LoadPayCodeDictionary

                ' Navigation is different depending on the type of KEY the client is using for SSN
                ' 01: ZalnevelSSN  is from Incident ID
                ' 02: ZalnevelIDNum is from Incident ID
                ' Other: All other code entries refer to a UDF Key Code from the Incident Table
                If String.Compare(iniEmployeeKey.Trim, "ZalnevelSSN", True) = 0 Then
                    ' With ZalnevelSSN only the SSNs are validated; key validation and the verify
                    ' file are not used on this path.
                    personSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(iniEmployeeKey, timeCardSummary)

                    ' Validates the retrieved SSN from Incident DB element for valid SSN values
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfDict, _schoolsDict, _payrollErrorDict) Then
                        payrollErrorHasOccured = True
                    End If
                Else
                    If String.Compare(iniEmployeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personSsnUdfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(iniEmployeeKey, timeCardSummary)
                    End If

                    ' Validate the PersonId, SSN and Employee Key from Incident Table
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(iniEmployeeKey, personSsnUdfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        payrollErrorHasOccured = True
                    End If

                    ' Look for a VerifyFilePath in the CorporateV10.txt
                    verifyFilePath = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _IniDictionary).Trim
                    ' If the verifyFilePath contains a path, then it has to exist or its considered a fatal error - return
                    If verifyFilePath.Trim.Length > 0 Then
                        If Not File.Exists(verifyFilePath) Then
                            MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End If

                        ' Validate that those SSN found in Data TimeCards are valid SSN's
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnUdfDict, _schoolsDict, _payrollErrorDict) Then
                            payrollErrorHasOccured = True
                        End If

                        ' Load variable with data from the Zalnevel Verify File
                        payrollVerifyFileSsnToKeyDictionary = New Dictionary(Of String, String)
                        ' A True result only sets the error flag; processing continues so later
                        ' checks still record their own errors.
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(payrollVerifyFileSsnToKeyDictionary, verifyFilePath, _payrollErrorDict, iniEmployeeKey) Then
                            payrollErrorHasOccured = True
                        End If

                        ' Validate UDF data in Incident table vs UDF file
                        If EtlSharedPayrollClass.ValidateUdfFileData(iniEmployeeKey, timeCardSummary, payrollVerifyFileSsnToKeyDictionary, personSsnUdfDict, _schoolsDict, _PayrollErrorDict, "-") Then
                            PayrollErrorHasOccured = True
                        End If
                    End If
                End If


                ' Validates that all codes in the Data table exist as Paycodes
                For Each timeCard As TCSummaryHoursByPayCodeItem In timeCardSummary
                    ' Assumes every time-card pay code is in payCodeDictionary; a missing one
                    ' raises KeyNotFoundException.
                    payCodeTextValue = payCodeDictionary(timeCard.PayCode).PayCodeName.Trim
                    ' Looked up by the lower-cased, trimmed pay code name.
                    st = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeTextValue.ToLower, _IniDictionary).Trim
                    ot = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeTextValue.ToLower, _IniDictionary).Trim

                    ' A mapping is required only for a side that has hours, so a card with 8 ST
                    ' and 0 OT hours needs only the [PayCodeST] entry.
                    If timeCard.STHours <> 0 And st.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCard.SchoolID).Code, timeCard.PersonName, $"Pay Code ST {payCodeTextValue} is not in the CorporateV10.txt", _payrollErrorDict)
                        payrollErrorHasOccured = True
                    End If
                    If timeCard.OTHours <> 0 And ot.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(timeCard.SchoolID).Code, timeCard.PersonName, $"Pay Code OT {payCodeTextValue} is not in the CorporateV10.txt", _payrollErrorDict)
                        payrollErrorHasOccured = True
                    End If
                Next

                ' If any errors occured above - Write the errors and stop processing
                If payrollErrorHasOccured Then
                    ' The error list goes to the same path as the payroll file, so that path holds
                    ' either the import or the errors, never both.
                    Dim message As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, message)
                    Return
                End If

                ' No errors occured - Build the directory
                BuildPayrollOutputFile(timeCardSummary, payCodeDictionary, personSsnUdfDict)

                ' Save the payroll extract file to disk
                If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Loads a dictionary with the Key from the verifyFile and SSN Value of that key - Also handles duplicate Key/Value entries in file
        ''' </summary>
        ''' <param name="ImportSsnKeyDictionary">Empty Dictionary</param>
        ''' <param name="filePath">Full File Path to the Verify File</param>
        ''' <param name="errorDict">Error Dictionary for Tracking Errors</param>
        ''' <param name="employeeKey">Type of EmployeeKey being used</param>
        ''' <returns>Boolean - True/False - True if errors have occured</returns>
        ''' <remark>Raises and Error if file cannot be found</remark>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef ImportSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
            Dim PayrollErrorHasOccured As Boolean
            Dim myRegEx As New Regex("\s+")
            Dim verifyFileArray() As String
            Dim empKeyList As New List(Of String)
            Dim SSN As String
            Dim key As String

            Using sr As StreamReader = New StreamReader(filePath)
                Try
                    While sr.Peek <> -1
                        ' Runs of spaces or tabs collapse to one space before splitting, so fields
                        ' are found by position. Leading whitespace is trimmed, so the SSN is
                        ' always the first field.
                        verifyFileArray = Split(myRegEx.Replace(sr.ReadLine, " ").Trim, " ")
                        ' Lines with fewer than two fields, including blank lines, are ignored,
                        ' and fields after the second are ignored too.
                        If verifyFileArray.Length > 1 Then
                            SSN = verifyFileArray(0)
                            Key = verifyFileArray(1)

                            ' On a duplicate SSN the first key is kept and the duplicate is
                            ' recorded. Keys are compared after trimming and, like SSNs,
                            ' case-sensitively.
                            If ImportSsnKeyDictionary.ContainsKey(SSN) Then
                                PayrollErrorHasOccured = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, SSN, key, $"The SSN {SSN} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                ImportSsnKeyDictionary.Add(SSN, key)
                            End If

                            If empKeyList.Contains(key.Trim) Then
                                PayrollErrorHasOccured = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, SSN, key, $"{employeeKey} {key} is duplicated in CorporateV10.txt file.", errorDict)
                            Else
                                empKeyList.Add(key.Trim)
                            End If
                        End If
                    End While
                Catch
                    Throw
                Finally
                    sr.Close()
                End Try
            End Using
            ' True if any duplicate was found. The dictionary still holds the first entry for each
            ' SSN.
            Return PayrollErrorHasOccured

        End Function

        ''' <summary>
        ''' Handles the reading, manipulation and output of payroll data
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnUdfDict As Dictionary(Of Integer, SSN_Key))

            ' used to build the payroll data file to output
            Dim outputdata As List(Of String)
            ' used to collecdt period hours by School/SSN/Paycode
            Dim payrollDict As Dictionary(Of String, PayComPayrollItem)
            ' Payroll Data Variables
            Dim payCode As String
            Dim st As String
            Dim ot As String
            Dim school As String
            Dim payrollItem As PayComPayrollItem
            Dim employeeNode As Dictionary(Of String, String)

            ' Exit routine if there are not time cards
            If timeCardSummary.Count = 0 Then Return

            Try
                ' Create the list that will be used to output the data
                outputdata = New List(Of String)
                ' Create PayrollDictionary to Add Data for each person/etc. to
                payrollDict = New Dictionary(Of String, PayComPayrollItem)

                ' Load the Employee Skip Dictionary
                employeeNode = Nothing

                If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                    employeeNode = _iniDictionary.Item("[EmployeeSkip]")
                End If

                ' A person is skipped when their employee key is listed in [EmployeeSkip] with the
                ' value "True" in any case; any other value is processed. Every PersonID on a card
                ' must be in personSsnUdfDict, or the lookup throws.
                For Each item As TCSummaryHoursByPayCodeItem In timeCardSummary

                    ' Check for employee Skip
                    If employeeNode IsNot Nothing AndAlso
                            employeeNode.ContainsKey(personSsnUdfDict(item.PersonID).Key) AndAlso
                            String.Compare(employeeNode(personSsnUdfDict(item.PersonID).Key).Trim, "True", True) = 0 Then
                        ' Employee is not to process - Skip
                        Continue For
                    End If

                    ' Get the Short PayCode Name to use as a Key for the Paycode.ini File
                    payCode = paycodesDict(item.PayCode).PayCodeName.Trim
                    ' Load the ST and OT Payroll Paycode values for use
                    st = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCode.ToLower, _IniDictionary).Trim
                    ot = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCode.ToLower, _IniDictionary).Trim

                    ' Load the School from the corresponding INI File based on Primary Employee School
                    If item.PrimarySchoolID = item.SchoolID Then
                        school = INI_SharedFileHander.RetrieveBaseValue("[PayrollSchoolCode]", _schoolsDict(item.PrimarySchoolID).Code.ToLower, _iniDictionary).Trim
                        ' An unmapped school throws and aborts the whole file, unlike the
                        ' validation errors in ProcessPayroll, which are collected and written
                        ' out.
                        If school = "" Then Throw New ArgumentException("School Code " & _schoolsDict(item.PrimarySchoolID).Code.ToLower & " is not in the [PayrollSchoolCode] section of the Corporate Organizer Configuration File.")
                    Else
                        school = INI_SharedFileHander.RetrieveBaseValue("[PayrollSchoolCode]", _schoolsDict(item.SchoolID).Code.ToLower, _iniDictionary).Trim
                        If school = "" Then Throw New ArgumentException("School Code " & _schoolsDict(item.SchoolID).Code.ToLower & " is not in the [PayrollSchoolCode] section of the Corporate Organizer Configuration File.")
                    End If

                    ' Add to the payrollDictionary - Does not exist or add to currenct hours
                    If item.STHours <> 0 Then AddToPayrollDictionary(payrollDict, personSsnUdfDict(item.PersonID).Key, school, st, item.STHours)
                    ' ST and OT hours land under separate keys only because their payroll codes
                    ' differ. If both sections map a pay code to the same value, or several pay
                    ' codes map to one value, their hours sum into one row.
                    If item.OTHours <> 0 Then AddToPayrollDictionary(payrollDict, personSsnUdfDict(item.PersonID).Key, school, ot, item.OTHours)
                Next

                ' Build the list from the dictionary
                For Each item As KeyValuePair(Of String, PayComPayrollItem) In payrollDict
                    payrollItem = item.Value
                    ' Eleven comma-separated fields, with blanks in fixed positions and a trailing
                    ' comma, e.g. "A1,N01,<end date>,,,REG,,,,7.5,". Each row already ends with a
                    ' newline.
                    outputdata.Add($"{payrollItem.EmployeeId},{payrollItem.School},{payrollItem.PayrollDate},,,{payrollItem.Paycode},,,,{payrollItem.Hours},{Environment.NewLine}")
                Next
                ' Dictionary enumeration order is not defined, so sorting the finished rows fixes
                ' the output order. Rows sort by employee key first because it leads each line.
                outputdata.Sort()
                ' Load the Output String Builder with output list data
                For Each row As String In outputdata
                    ' Each row is passed as an argument rather than as the format string, so
                    ' braces in the data are not parsed.
                    _outputDataSB.AppendFormat("{0}", row)
                Next

            Catch
                Throw
            End Try
        End Sub

        Private Sub AddToPayrollDictionary(ByRef payrollDict As Dictionary(Of String, PayComPayrollItem), employeeId As String, school As String, paycode As String, hours As Decimal)
            Dim payrollKey As String
            Dim payrollItem As PayComPayrollItem

            ' Hours are totalled per employee key, payroll school and payroll pay code. For
            ' example, "A1|N01|REG" receiving 4 and then 3.5 hours holds 7.5.
            payrollKey = $"{employeeId}|{school}|{paycode}"
            ' Create new entry or update Hours for existing key
            If payrollDict.ContainsKey(payrollKey) Then
                payrollDict(payrollKey).Hours += hours
            Else
                ' PayrollDate is set once from _endDate, so every row carries the period end date
                ' as MM/dd/yyyy.
                payrollItem = New PayComPayrollItem With {.EmployeeId = employeeId, .School = school, .PayrollDate = _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), .Paycode = paycode, .Hours = hours}
                payrollDict.Add(payrollKey, payrollItem)
            End If
        End Sub

#End Region

#Region "General Ledger"


        ''' <summary>
        ''' Rewrites RegionCode and SchoolCode on each entry in place wherever [RegionCode] or
        ''' [SchoolCode] has a mapping, even when other entries turn out to be unmapped. If any code
        ''' is unmapped, shows one message listing every unmapped code and returns False.
        ''' </summary>
        Private Function ValidateSchoolRegionCode(ByRef gLData As List(Of GLJournalSummaryInfo)) As Boolean
            Dim regionCode As String
            Dim schoolCode As String
            Dim missingSchools As New List(Of String)
            Dim missingRegions As New List(Of String)
            Dim errorMessage As String = ""

            ' Validate School Codes
            For Each entry As GLJournalSummaryInfo In gLData
                '
                ' RegionCode 
                '
                regionCode = INI_SharedFileHander.RetrieveBaseValue("[RegionCode]", entry.RegionCode.ToLower, _iniDictionary).Trim
                ' Check for valid region code
                If regionCode.Trim.Length = 0 Then
                    ' Region Code is not in CorporateV10.txt - Record it
                    If Not missingRegions.Contains(entry._regionCode) Then
                        ' Listed once by its original code, however many entries share it.
                        missingRegions.Add(entry._regionCode)
                    End If
                Else
                    ' Region Code is in CorporateV10.txt - Update it
                    entry._regionCode = regionCode
                End If
                '
                ' SchoolCode 
                '
                schoolCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", entry.SchoolCode.ToLower, _iniDictionary).Trim
                ' Check for valid school code
                If schoolCode.Trim.Length = 0 Then
                    ' School Code is not in CorporateV10.txt - Record it
                    If Not missingSchools.Contains(entry._schoolCode) Then
                        missingSchools.Add(entry._schoolCode)
                    End If
                Else
                    ' School Code is in CorporateV10.txt - Update it
                    entry._schoolCode = schoolCode
                End If
            Next

            ' Create error message for RegionCodes
            For Each item As String In missingRegions
                errorMessage &= $"Missing [RegionCode] for {item} in CorporateV10.txt{Environment.NewLine}"
            Next
            ' Create Error message for SchoolCodes
            For Each item As String In missingSchools
                errorMessage &= $"Missing [SchoolCode] for {item} in CorporateV10.txt{Environment.NewLine}"
            Next

            ' Each appended line is longer than ten characters, so this passes only when no region
            ' or school code was missing.
            If errorMessage.Length <= 10 Then
                Return True
            End If

            MessageBox.Show(errorMessage, "Missing Information", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False

        End Function
        ''' <summary>
        ''' Control-break over the summary rows. Consecutive rows whose keys match
        ''' case-insensitively are summed, and one line is written each time the key changes and
        ''' once after the last row. Rows with the same key that are not adjacent produce separate
        ''' lines, so the collection is assumed to be ordered by account, region and school.
        ''' </summary>
        Private Function ProcessGeneralLedger() As Boolean
            Try
                Dim generalLedgerInfo As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                Dim key As String
                Dim accountDictionary As Dictionary(Of String, String)
                Dim debitAmount As Decimal = 0.0D
                Dim creditAmount As Decimal = 0.0D
                Dim previousKey As String = String.Empty
                Dim hasGLData As Boolean = False

                ' An absent or empty [GLAcctCrossRef] section means no key is remapped.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary.Item("[GLAcctCrossRef]").Count > 0 Then
                    accountDictionary = _iniDictionary.Item("[GLAcctCrossRef]")
                Else
                    accountDictionary = New Dictionary(Of String, String)
                End If

                ' Validate that all School Codes are in CorporateV10.txt
                If Not ValidateSchoolRegionCode(generalLedgerInfo) Then Return False

                ' Loop through collection
                For Each item As GLJournalSummaryInfo In generalLedgerInfo
                    ' Build Key message that if it breaks we'll need to do something
                    key = $"{item.GlAccountNumber}{item.RegionCode}{item.SchoolCode}"

                    ' An empty previousKey means no group is pending, so the first row only starts
                    ' accumulating.
                    If Not String.IsNullOrEmpty(previousKey) AndAlso
                        String.Compare(key, previousKey, True) <> 0 Then

                        ' Change the account number if it is in the INI file
                        If accountDictionary.ContainsKey(previousKey.ToLower) Then
                            previousKey = accountDictionary.Item(previousKey.ToLower)
                        End If

                        ' If CreditAmount Negative, then Debit
                        If creditAmount < 0 Then
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = 0.0D
                        ElseIf debitAmount < 0 Then
                            ' If DebitAmount Negative, then Credit
                            creditAmount += Math.Abs(debitAmount)
                            debitAmount = 0.0D
                        End If

                        ' we have a netted cost correction if $0 amounts
                        If creditAmount <> 0.0D OrElse debitAmount <> 0.0D Then
                            ' Write the existing amount
                            _outputDataSB.AppendFormat("{0}{4}{1}{4}{2}{4}{3}{5}",
                                        FormatDateTime(_endDate, DateFormat.ShortDate),
                                        previousKey,
                                        debitAmount.ToString("#0.00"),
                                        creditAmount.ToString("#0.00"),
                                        vbTab,
                                        Environment.NewLine)
                        End If

                        ' Reset the values
                        debitAmount = 0.0D
                        creditAmount = 0.0D
                    End If

                    ' Updating values
                    previousKey = key

                    ' Account Number or School Changed
                    If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        ' Debit rows add to the debit side; every other GL type adds to the
                        ' credit side.
                        debitAmount += item.Amount
                    Else
                        creditAmount += item.Amount
                    End If

                    ' Reset flag as there is data to process - Triggered by being in the foreach
                    hasGLData = True

                Next

                ' Flushes the last group with the same rules as the key-change block above, so the
                ' two blocks have to be kept in step.
                If hasGLData Then
                    ' Change the account number if it is in the INI file
                    If accountDictionary.ContainsKey(previousKey.ToLower) Then
                        previousKey = accountDictionary.Item(previousKey.ToLower)
                    End If

                    ' Flip the values
                    If creditAmount < 0 Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0.0D
                    ElseIf debitAmount < 0 Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0.0D
                    End If

                    ' we have a netted cost correction if $0 amounts
                    If creditAmount <> 0.0D OrElse debitAmount <> 0.0D Then
                        _outputDataSB.AppendFormat("{0}{4}{1}{4}{2}{4}{3}{5}",
                                    FormatDateTime(_endDate, DateFormat.ShortDate),
                                    previousKey,
                                    debitAmount.ToString("#0.00"),
                                    creditAmount.ToString("#0.00"),
                                    vbTab,
                                    Environment.NewLine)
                    End If

                End If


            Catch
                Throw
            End Try

            ' Also reached when there were no rows, so ProcessExtract still goes on to save the
            ' output and advance the posting limit.
            Return True
        End Function

#End Region

#Region "Operations"

        Private Sub ProcessOperations()

            ' Excel Object References
            Dim xlApp As Excel.Application = Nothing
            Dim xlWorkbook As Excel.Workbook = Nothing
            Dim xlworksheet As Excel.Worksheet = Nothing
            Dim operationsDictionary As Dictionary(Of String, Dictionary(Of String, String))


            ' Verify the existance of the Excel Workbook Path
            Try
                ' The throw inside the Try only routes the message to the box below. A missing
                ' workbook returns before any form control is disabled.
                If Not File.Exists(_extractFilePath) Then Throw New ArgumentException($"Excel Workbook {_extractFilePath} does not exist.")
            Catch ex As Exception
                MessageBox.Show($"{ex.Message}", "Excel Workbook Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try

            ' Do not Allow Form to Exit while Processing is working
            _parentForm.PB_Ops.Visible = True
            ' These controls stay disabled on every return path of this method, whether it
            ' succeeds or fails; restoring them is left to the caller. Disabling them matters
            ' because Application.DoEvents below processes pending clicks while the work runs on
            ' the UI thread.
            _parentForm.PB_Ops.Value = 0
            _parentForm.BtnExit.Enabled = False
            _parentForm.BtnStart.Enabled = False
            _parentForm.Cbx_PeriodEndingDate.Enabled = False
            _parentForm.Cbx_Regions.Enabled = False


            ' Open Microsoft Excel and get reference to the workbook and worksheet
            If Not EtlSharedOpsClass.OpenExcelWorkSheet(xlApp, xlWorkbook, xlworksheet, _extractFilePath, _workSheetName) Then Return
            _parentForm.PB_Ops.Value = 5
            ' Validate that the Excel Workbook is NOT Read Only
            If xlWorkbook.ReadOnly Then
                ' Can not run extract - Excel File is either read only in a folder with Read Only rights or is open by another process.
                _parentForm.Cursor = Cursors.Default
                MessageBox.Show($"Unable to continue since this Excel Workbook is currently in a Read Only state.{Environment.NewLine}" &
                    $"This indicates the file is currently in use or has had the Read Only File Attribute set.{Environment.NewLine}",
                    "Read Only Excel Workbook", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Called on each error path once the workbook is open, with the same three
                ' references.
                EtlSharedClass.CleanupExcelComObjectAfterError(xlApp, xlWorkbook, xlworksheet)
                Return
            End If

            ' Continue if the Work Sheet exists
            ' Load the Dictionary for the Operations Extract
            Try
                operationsDictionary = New Dictionary(Of String, Dictionary(Of String, String))
                _parentForm.LblProgress.Text = "Validating "
                Application.DoEvents()

                ' ** Load the Generic Section of the Operations Data
                GetOperationData(operationsDictionary)

                ' Populate the Excel Worksheet
                EtlSharedOpsClass.LoadExcelSheet(xlworksheet, operationsDictionary, _regionId, _parentForm)

            Catch ex As Exception
                ' Close the Active xlWorkSheet  
                MessageBox.Show(ex.Message, "Error Loading Operations Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                EtlSharedClass.CleanupExcelComObjectAfterError(xlApp, xlWorkbook, xlworksheet)
                Return
            End Try

            ' Save and Cleanup Excel objects         
            EtlSharedOpsClass.SaveExcelWorkSheet(xlApp, xlWorkbook, xlworksheet, _extractFilePath)
            ' Mark as completed if got past point of fails
            _opsCompleted = True

        End Sub

        ''' <summary>
        ''' Collects all the Operations Extract Data
        ''' </summary>
        ''' <param name="opsDictionary">Dictionary(Of String, Dictionary(Of String, String)) - Operations Data to process</param>
        ''' <remark>Raises and Error if Error Occures</remark>
        Private Sub GetOperationData(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
            Try
                _parentForm.LblProgress.Text = "Validating"
                Application.DoEvents()

                ' Loads the Dictionary with the Generic Section of the Operations Extract
                EtlSharedOpsClass.InitializeOperationsSharedDictionaries()
                EtlSharedOpsClass.LoadSchoolsAndRegionsRows(opsDictionary, _startDate, _endDate)

                ' loads the opsDictionary with data from ini records
                ' Validates ini data and changes key data from Codes to Names
                ' REMOVES ALL DATA FOR SCHOOL SKIP
                EtlSharedOpsClass.LoadOperationGenericData(opsDictionary, _iniDictionary, _regionId, _startDate, _endDate, EtlSharedClass.UserId, _parentForm)

            Catch ex As Exception
                ' Only the message of the original exception is carried over; ProcessOperations
                ' shows it in its message box and then cleans up the Excel objects.
                Throw New Exception($"Error gathering Generic Operations Data.{Environment.NewLine}Error message: {ex.Message}")
            End Try

        End Sub

#End Region

    End Class

End Namespace
