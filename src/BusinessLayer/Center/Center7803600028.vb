' Runs one of two extracts as soon as the object is constructed: a payroll export of time-card
' hours, or a general ledger file followed by a deposit report file, all written as
' comma-separated text into the given folder. Settings come from the sectioned ini dictionary
' passed in, read by bracketed section name and lower-cased key. The payroll path loads time cards
' for the region and date range, checks each school's company code, file name and batch, resolves
' and validates an employee key per person, and then either writes an error report or builds one
' output file per company prefix. The ledger path writes the GL file and then the deposit file,
' and each success adds to a shared counter so the constructor can report which files were made.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.BusinessLayer.Payroll.ADP
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
''' <summary>
''' All extraction is driven from the second constructor, which picks the payroll or ledger path
''' from the usage value and runs it to completion before returning; the parameterless constructor
''' leaves every field unset.
''' </summary>
Public Class Center7803600028
    Implements IEtl

#Region "Private Variables"

    ''' <summary>
    ''' Trimmed folder; every output file, error report and GL or DR file is written inside it.
    ''' </summary>
    Private ReadOnly _filename As String
    ''' <summary>
    ''' Trimmed file name; payroll uses it as the error report name, and the ledger path prefixes it
    ''' with "GL" or "DR" to name its two files.
    ''' </summary>
    Private ReadOnly _folderName As String
    ''' <summary>
    ''' Both dates stay 1/1/1900 when the caller passes none; together with the region id they bound
    ''' the time card, journal and deposit queries.
    ''' </summary>
    Private ReadOnly _startDate As Date = #1/1/1900#
    Private ReadOnly _endDate As Date = #1/1/1900#
    Private ReadOnly _regionId As Integer
    Private ReadOnly _extractFilePath As String = ""
    ''' <summary>
    ''' Maps a bracketed section name such as "[ADPBatch]" to that section's key/value pairs; every
    ''' lookup in this class passes keys in lower case.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Sum of the ledger files written in this run: the GL step adds 1 and the deposit step adds 2,
    ''' so 3 means both were saved.
    ''' </summary>
    Private _glFileKey As Integer
    Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
    Private _outputDataSB As StringBuilder

#End Region

#Region "Dictionaries"

    ''' <summary>
    ''' Region info keyed by region id, loaded only on the payroll path, where the output builder
    ''' reads the region code through it.
    ''' </summary>
    Private ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)
    Private _schoolsDict As Dictionary(Of Integer, School)

#End Region


#Region "Constructors"

    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    ''' <remarks></remarks> 
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Stores the arguments and immediately runs the chosen extract, so constructing the object
    ''' queries data, writes files and shows message boxes. Any usage other than payroll or general
    ''' ledger throws ArgumentException, and exceptions from either path reach the caller unchanged.
    ''' </summary>
    Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
        Try
            _folderName = folder.Trim
            _filename = filename.Trim
            _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
            _startDate = startDate
            _endDate = endDate
            _regionId = regionid
            _iniDictionary = iniDictionary

            If targetUsage = UsageContent.Payroll Then
                _schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

                ' The region dictionary has to be filled before ProcessPayroll runs, since
                ' BuildPayrollOutputFile looks up the region code through it.
                _regionDict = Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey
                _outputDataSB = New StringBuilder(1000000)
                _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                ProcessPayroll()
            ElseIf targetUsage = UsageContent.General_Ledger Then
                _glFileKey = 0
                ' If the GL step throws, the exception leaves the constructor, so the deposit step
                ' does not run and no completion message appears.
                ProcessGeneralLedger()
                ProcessDepositReports()
                Dim msg As String = "No files have been created"
                ' The key is the sum of the bits added by each step: 1 for the GL file alone, 2
                ' for the deposit file alone, 3 for both; any other value keeps the default text.
                If _glFileKey = 1 Then
                    msg = "A General Ledger file has been created."
                ElseIf _glFileKey = 2 Then
                    msg = "A Deposit Report  file has been created."
                ElseIf _glFileKey = 3 Then
                    msg = "Both General Ledger and Deposit Report files have been created."
                End If

                MessageBox.Show(msg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Else
                Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "Payroll"
#Region "Process Payroll"

    ''' <summary>
    ''' Validates everything first and builds output only when nothing failed. Missing per-school
    ''' settings, key errors and verify-file errors are collected into one error dictionary so a
    ''' single report lists them all, while a missing employeekey, a missing verify file or failed
    ''' extra-hours validation stops the run at once.
    ''' </summary>
    Public Sub ProcessPayroll()
        Try
            Dim errorDict As Dictionary(Of PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()
            Dim exportSchoolsDict As Dictionary(Of Integer, School) = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
            Dim completeFilePath As String = String.Format("{0}\{1}", _folderName, _filename)
            Dim errorsDiscovered As Boolean
            ' Time cards come summarized per employee, primary school and work code for the region
            ' and date range; entries whose skip flags are set in the ini dictionary are removed
            ' before any count or check.
            Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

            ' With nothing to export the run ends with a message only, writing neither an output
            ' file nor an error report.
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Return
            End If

            Dim exportSchools As New List(Of Integer)
            Dim adpCompanyCode As String
            ' Each primary school is checked once. A missing setting is recorded and flagged
            ' instead of aborting, so every gap shows up in the same report.
            For Each Item As TCSummaryHoursByPayCodeItem In timeCardSummary
                If Not exportSchools.Contains(Item.PrimarySchoolID) Then
                    exportSchools.Add(Item.PrimarySchoolID)
                    ' The company code is found under the school's lower-cased code in
                    ' [ADPCompanyCode]; the file name and batch are then read under that
                    ' lower-cased company code.
                    adpCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", exportSchoolsDict(Item.PrimarySchoolID).Code.ToLower, _iniDictionary).Trim
                    If adpCompanyCode.Trim.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, exportSchoolsDict(Item.PrimarySchoolID).SchoolName, "Missing ADP Company Code", String.Format("The ADPCompanyCode for  {0} is missing in CorporateV10.txt file.", exportSchoolsDict(Item.PrimarySchoolID).Code), errorDict)
                        errorsDiscovered = True
                    Else
                        Dim adpFileName As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFileName]", adpCompanyCode.ToLower, _iniDictionary).Trim
                        If adpFileName.Trim.Length = 0 Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, exportSchoolsDict(Item.PrimarySchoolID).SchoolName, "Missing ADP file name", String.Format("The ADPFileName for  ADP Company Code {0} is missing in CorporateV10.txt file.", adpCompanyCode), errorDict)
                            errorsDiscovered = True
                        End If
                        Dim adpBatch As String = INI_SharedFileHander.RetrieveBaseValue("[ADPBatch]", adpCompanyCode.ToLower, _iniDictionary).Trim
                        If adpBatch.Trim.Length = 0 Then
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, exportSchoolsDict(Item.PrimarySchoolID).SchoolName, "Missing ADP Batch", String.Format("The ADP Batch for  ADP Company Code {0} is missing in CorporateV10.txt file.", adpCompanyCode), errorDict)
                            errorsDiscovered = True
                        End If
                    End If

                End If
            Next

            ' A False result ends the run here without writing the error report, even when errors
            ' were already collected above.
            If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then
                Exit Sub
            End If

            ' The employeekey setting is read from the [PayrollRegionN] section, where N is the
            ' shared payroll region code; it selects the key mode below.
            Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)
            If employeeKey.Trim.Length = 0 Then
                MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If


            Dim paycodes As Dictionary(Of Integer, PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary
            ''' Load Person Ssn Udf Dictionary
            ''' We need to default it to the Person table if the key is not populated
            Dim personSsnudf As Dictionary(Of Integer, SSN_Key)
            ' There are three employee key modes, matched case-insensitively. ZalnevelSSN checks
            ' only SSN errors and never reads the verify file. ZalnevelIDNum builds keys from the
            ' person id. Any other value names the UDF that holds the key.
            If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
                If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
                    personSsnudf = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                Else
                    personSsnudf = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                End If
                ' Both non-SSN modes check key errors whether or not a verify file is configured.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnudf, exportSchoolsDict, errorDict, 6) Then
                    errorsDiscovered = True
                End If

                '' This is the first place where we need the verify file.
                Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim
                ' With no verify file path set, all verify-file checks are skipped; a path that is
                ' set but does not exist aborts the run with a message.
                If verifyFilePath.Trim.Length > 0 Then
                    If Not File.Exists(verifyFilePath) Then
                        MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", verifyFilePath, Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If

                    '' Check for duplicate ssn and udf values, or ssn values in the personSsnudf dictionary equal to "0"
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudf, exportSchoolsDict, errorDict) Then
                        errorsDiscovered = True
                    End If

                    Dim payrollSsnToEmployeeNumDict As New Dictionary(Of String, String)
                    ' The verify file's SSN-to-key pairs are loaded and duplicates flagged;
                    ' ValidateUdfFileData then compares those pairs with the time cards and the
                    ' resolved person keys.
                    If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(payrollSsnToEmployeeNumDict, verifyFilePath, errorDict, employeeKey) Then
                        errorsDiscovered = True
                    End If
                    If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, payrollSsnToEmployeeNumDict, personSsnudf, exportSchoolsDict, errorDict, "-") Then
                        errorsDiscovered = True
                    End If
                End If
            Else
                ' In SSN mode the same loader is called with the employeekey value, and only the
                ' SSN checks run.
                personSsnudf = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudf, exportSchoolsDict, errorDict) Then
                    errorsDiscovered = True
                End If
            End If


            ' Every check has run by here, so the report written to folder\filename holds all
            ' errors found; no payroll file is produced when any exist.
            If errorsDiscovered Then
                Dim errorString = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, completeFilePath)
                EtlSharedPayrollClass.OutputErrorInformation(errorDict, completeFilePath, errorString)
                Exit Sub
            End If


            '' Check for Employeekey information in the [EmployeeSkip] section of CorporateV10.txt file.
            '' if the Ssn, ZalnevelPersonId or the employee Udf value is in the [EmployeeSkip] section 
            '' of CorporateV10.txt file we will not be sending the information to ADP.
            '' ie. L67890=88888886
            Dim employeeSkipDict As Dictionary(Of String, String) = Nothing
            If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                employeeSkipDict = _iniDictionary("[EmployeeSkip]")
            End If

            If employeeSkipDict IsNot Nothing Then
                '' Go through the Time Card summaries
                For itemIndex = timeCardSummary.Count - 1 To 0 Step -1
                    Dim Item = timeCardSummary(itemIndex)
                    '' test if the personId is in the employeeSkip dictionary
                    If employeeSkipDict.ContainsKey(personSsnudf(Item.PersonID).Key.ToLower) Then
                        '' The person is in the employee skip file, remove the person from the time card data.
                        timeCardSummary.Remove(Item)
                    End If
                Next
            End If

            ' Only time cards that passed validation and were not skipped reach the output
            ' builder.
            BuildPayrollOutputFile(timeCardSummary, paycodes, personSsnudf, exportSchoolsDict, employeeKey)


        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads the verify file into an SSN-to-key dictionary and returns True if any SSN or key
    ''' repeats. Runs of whitespace become one space before the comma split, so "123  45 , K9"
    ''' yields SSN "123 45 " and key " K9"; lines with fewer than two fields are ignored. For a
    ''' repeated SSN the first key is kept, and keys are compared after trimming.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), ByVal filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
        Dim validationErrors As Boolean
        Dim r As New Regex("\s+")
        Dim RecordSW As New List(Of String)
        Using sr As New StreamReader(filePath)
            Try
                While sr.Peek <> -1
                    Dim employeeInfo() As String = Split(r.Replace(sr.ReadLine, " "), ",")
                    If employeeInfo.Length > 1 Then
                        Dim ssn As String = employeeInfo(0)
                        Dim key As String = employeeInfo(1)
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            validationErrors = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, key, String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn), errorDict)
                        Else
                            importSsnKeyDictionary.Add(ssn, key)
                        End If
                        If RecordSW.Contains(key.Trim) Then
                            validationErrors = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, key, String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, key), errorDict)
                        Else
                            RecordSW.Add(key.Trim)
                        End If
                    End If
                End While
            Catch ex As Exception
                Throw
            Finally
                sr.Close()
            End Try
        End Using
        LoadEmployeeKeyPayrollImportSsnToKeyDictionary = validationErrors
    End Function
#End Region
    ''' <summary>
    ''' Builds and saves one CSV file per company prefix. The shared builder fills paycodeList with
    ''' record keys and hours3Udf4xPaycodeMappedCodeDict with each key's line text, which still
    ''' holds the "@@" batch placeholder; returns at once when there are no time cards.
    ''' </summary>
    Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByRef schoolsDict As Dictionary(Of Integer, School), employeeKey As String)
        If timeCardSummary.Count = 0 Then
            Return
        Else
            Dim outputDataSummarySB As New StringBuilder(1000000)
            '' Region Code
            Dim regionCode As String = _regionDict(schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode
            outputDataSummarySB.AppendLine("Pay Record Summary for Region " & regionCode)
            '' Build Header
            Dim numOfHrs3 As Integer
            Dim numOfHrs4 As Integer
            ' Six base columns; the Hours 3 and Hours 4 code and amount pairs configured under
            ' [ADPFormat] are appended after them.
            Dim ADPHeader As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept"
            Dim strAdpFormat As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
            ' Hours3 and Hours4 set how many code and amount column pairs follow the six base
            ' columns. For example, hours3=2 and hours4=1 give 6 + 4 + 2 = 12 columns. A
            ' non-numeric value throws; an absent or empty value gives no columns.
            If strAdpFormat.Length > 0 AndAlso Not IsNumeric(strAdpFormat) Then
                Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
            Else
                If strAdpFormat.Length = 0 Then
                    numOfHrs3 = 0
                Else
                    numOfHrs3 = Integer.Parse(strAdpFormat)
                End If
                strAdpFormat = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
                If strAdpFormat.Length > 0 AndAlso Not IsNumeric(strAdpFormat) Then
                    Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
                Else
                    If strAdpFormat.Length = 0 Then
                        numOfHrs4 = 0
                    Else
                        numOfHrs4 = Integer.Parse(strAdpFormat)
                    End If
                End If
            End If

            For indexer As Integer = 1 To numOfHrs3
                ADPHeader = ADPHeader & ",Hours 3 Code,Hours 3 Amount"
            Next
            For indexer As Integer = 1 To numOfHrs4
                ADPHeader = ADPHeader & ",Hours 4 Code,Hours 4 Amount"
            Next
            ' The header carries its own line break, while record lines are later appended with no
            ' separator between them.
            ADPHeader = ADPHeader & Environment.NewLine

            '' build regular Data
            Dim paycodeList As List(Of String) = New List(Of String)
            Dim hours3Udf4xPaycodeMappedCodeDict As New Dictionary(Of String, String)
            ' Placeholder written into each record where the batch belongs; it is swapped for the
            ' file's own batch when that file is built.
            Dim ADPSortWithLeadingValue = "@@"
            EtlSharedPayrollClass.BuildApdGeneralOutputFileBySchool(timeCardSummary, _iniDictionary, regionCode, personSsnudfDict, paycodesDict, paycodeList, hours3Udf4xPaycodeMappedCodeDict, employeeKey, schoolsDict, ADPSortWithLeadingValue)

            '' Sort to use ADP with leading numbers
            paycodeList.Sort()


            ' Record keys begin with a two- or three-character alphanumeric prefix and an
            ' underscore, and the prefix without the underscore picks the file. For example
            ' "AB1_0042" matches "AB1_" and goes into group "AB1".
            Dim ADPSchoolRegex = New Regex("^[0-9a-zA-Z]{2,3}_")
            Dim csvExtractFilesByFileName As New Dictionary(Of String, Dictionary(Of String, String))
            ' Create A Dictionary with key = ADPFileName, and a value of a List of paycodes
            Dim fileNameAdpSchoolString As String
            For Each rd As String In paycodeList

                fileNameAdpSchoolString = ADPSchoolRegex.Match(rd).Value.TrimEnd("_"c)
                If csvExtractFilesByFileName.ContainsKey(fileNameAdpSchoolString) Then
                    csvExtractFilesByFileName(fileNameAdpSchoolString).Add(rd, hours3Udf4xPaycodeMappedCodeDict(rd))
                Else
                    Dim recArray As New Dictionary(Of String, String)
                    csvExtractFilesByFileName.Add(fileNameAdpSchoolString, recArray)
                    csvExtractFilesByFileName(fileNameAdpSchoolString).Add(rd, hours3Udf4xPaycodeMappedCodeDict(rd))
                End If
            Next

            '' Build File and Save
            Dim fileNameAdpSchoolSorted As New Dictionary(Of String, List(Of String)) '' Saving {FileName, data, ...
            Dim fileNameAdpSchoolsSB As StringBuilder
            Dim fileName As String
            Dim completePath As String
            Dim ADPBatch As String
            ' Each group becomes one file; its batch and file name are read from [ADPBatch] and
            ' [ADPFileName] under the lower-cased prefix, the same sections checked earlier by
            ' company code.
            For Each kvp As KeyValuePair(Of String, Dictionary(Of String, String)) In csvExtractFilesByFileName

                ADPBatch = INI_SharedFileHander.RetrieveBaseValue("[ADPBatch]", kvp.Key.ToLower, _iniDictionary).Trim

                Dim fileNameAdpSchool = New List(Of String)
                Dim str As String
                For Each item As KeyValuePair(Of String, String) In kvp.Value
                    ' The batch is substituted before sorting so lines order by their final text,
                    ' and the header is inserted only after the sort so it stays first.
                    str = item.Value.Replace("@@", ADPBatch)
                    fileNameAdpSchool.Add(str)
                Next
                '' Sort with out leading codes
                fileNameAdpSchool.Sort()
                '' Insert heading on the first element
                fileNameAdpSchool.Insert(0, ADPHeader)

                fileNameAdpSchoolsSB = New StringBuilder(100000)
                For Each str2 As String In fileNameAdpSchool
                    fileNameAdpSchoolsSB.Append(str2)
                Next

                fileNameAdpSchoolSorted.Add(kvp.Key, fileNameAdpSchool)

                fileName = INI_SharedFileHander.RetrieveBaseValue("[ADPFileName]", kvp.Key.ToLower, _iniDictionary).Trim
                ' Either form of the folder, with or without a trailing backslash, yields a single
                ' separator in the path.
                If _folderName.Trim.EndsWith("\") Then
                    completePath = _folderName & fileName
                Else
                    completePath = String.Format("{0}\{1}", _folderName, fileName)
                End If

                FileHelper.SaveDataToFile(fileNameAdpSchoolsSB.ToString, completePath)

            Next

            ' Shown once, after every group's file has been saved.
            MessageBox.Show("Results successfully saved", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
#End Region

#Region "GeneralLedger"
    ''' <summary>
    ''' Writes one line per run of journal rows sharing a GL account number, compared
    ''' case-insensitively, so rows must arrive grouped by account; an account that reappears later
    ''' starts a new line. Each line takes the region and school of the last row in its run, and the
    ''' account is swapped for its [GLAcctCrossRef] entry when one exists.
    ''' </summary>
    Private Sub ProcessGeneralLedger()
        Try
            Dim glData As List(Of GLJournalSummaryInfo) = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

            '' we need to summarize by account number
            Dim OutputDataSB As New StringBuilder(100000)
            Dim glAcctCrossRefDic As Dictionary(Of String, String)
            ' The cross-reference section is optional; without it, account numbers are written as
            ' they come.
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                glAcctCrossRefDic = _iniDictionary("[GLAcctCrossRef]")
            Else
                glAcctCrossRefDic = New Dictionary(Of String, String)
            End If
            Dim DebitTotal As Decimal = 0
            Dim CreditTotal As Decimal = 0
            Dim RegionCode As String = String.Empty
            Dim SchoolCode As String = String.Empty
            Dim GlAccountNumber As String = String.Empty
            Dim hasPendingGroup As Boolean = False
            Dim count As Integer = 0
            OutputDataSB.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)

            For Each rd As GLJournalSummaryInfo In glData
                ' A change of account closes the previous run; the first row only starts a run
                ' because no account is held yet.
                If Not String.IsNullOrEmpty(GlAccountNumber) AndAlso String.Compare(rd.GlAccountNumber, GlAccountNumber, True) <> 0 Then
                    count += 1

                    If glAcctCrossRefDic.ContainsKey(GlAccountNumber.ToLower) Then
                        GlAccountNumber = glAcctCrossRefDic(GlAccountNumber.ToLower)
                    End If

                    ' A negative side is moved to the other side as a positive amount: debits 100
                    ' with credits -30 become debits 130 and credits 0.
                    If CreditTotal < 0 Then
                        DebitTotal += Math.Abs(CreditTotal)
                        CreditTotal = 0
                    ElseIf DebitTotal < 0 Then
                        CreditTotal += Math.Abs(DebitTotal)
                        DebitTotal = 0
                    End If
                    ' In demo mode the loop stops at the fifth account change; the run then
                    ' pending is written by the trailing block below, so at most five lines
                    ' appear.
                    If EtlSharedClass.IsDemo AndAlso count >= 5 Then
                        Exit For
                    End If

                    ' A run that nets to zero on both sides produces no line.
                    If CreditTotal <> 0 OrElse DebitTotal <> 0 Then
                        ' Amounts keep at least sixteen integer digits and two decimals, so 130.5
                        ' is written as 0000000000000130.50.
                        OutputDataSB.AppendFormat("{0},{1},{2},{3},{4}{5}", RegionCode, SchoolCode, GlAccountNumber, DebitTotal.ToString("#0000000000000000.00"), CreditTotal.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If
                    DebitTotal = 0
                    CreditTotal = 0

                End If
                GlAccountNumber = rd.GlAccountNumber
                RegionCode = rd.RegionCode
                SchoolCode = rd.SchoolCode
                If rd.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then

                    DebitTotal += rd.Amount
                Else
                    CreditTotal += rd.Amount

                End If
                hasPendingGroup = True
            Next
            ' The loop writes a run only when the next one begins, so the last run is flushed here
            ' with the same mapping and netting.
            If hasPendingGroup Then
                If glAcctCrossRefDic.ContainsKey(GlAccountNumber.ToLower) Then
                    GlAccountNumber = glAcctCrossRefDic(GlAccountNumber.ToLower)
                End If
                If CreditTotal < 0 Then
                    DebitTotal += Math.Abs(CreditTotal)
                    CreditTotal = 0
                ElseIf DebitTotal < 0 Then
                    CreditTotal += Math.Abs(DebitTotal)
                    DebitTotal = 0
                End If

                If CreditTotal <> 0 OrElse DebitTotal <> 0 Then
                    OutputDataSB.AppendFormat("{0},{1},{2},{3},{4}{5}", RegionCode, SchoolCode, GlAccountNumber, DebitTotal.ToString("#0000000000000000.00"), CreditTotal.ToString("#0000000000000000.00"), Environment.NewLine)
                End If
            End If
            Dim strFile As String = String.Format("{0}\GL{1}", _folderName, _filename)

            FileHelper.SaveDataToFile(OutputDataSB.ToString, strFile)
            ' Adds the GL bit only after the file is saved; an exception skips it.
            _glFileKey += 1
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Writes one line per deposit row with no summarizing, swapping the account for its
    ''' [GLAcctCrossRef] entry when present; in demo mode the loop stops after the fifth row is
    ''' written.
    ''' </summary>
    Private Sub ProcessDepositReports()
        Try
            Dim drData As List(Of GLDepositReportSummaryInfo) = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

            Dim OutputDataSB As New StringBuilder(100000)

            '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<>>>>>>>>>>>>>>>>>>>>>>>>>>
            '' Note: For the ini file we need the dictionary key to be all lower case
            '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<>>>>>>>>>>>>>>>>>>>>>>>>>>
            Dim glAcctCrossRefDic As Dictionary(Of String, String)
            If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                glAcctCrossRefDic = _iniDictionary("[GLAcctCrossRef]")
            Else
                glAcctCrossRefDic = New Dictionary(Of String, String)
            End If

            Dim GlAccountNumber As String
            Dim count As Integer = 0
            OutputDataSB.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)

            For Each rd As GLDepositReportSummaryInfo In drData
                count += 1
                If glAcctCrossRefDic.ContainsKey(rd.GlAccountNumber.ToLower) Then
                    GlAccountNumber = glAcctCrossRefDic(rd.GlAccountNumber.ToLower)
                Else
                    GlAccountNumber = rd.GlAccountNumber
                End If

                ' The post date is written as a two-digit day, abbreviated month name and
                ' four-digit year.
                OutputDataSB.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", rd.RegionCode, rd.SchoolCode, GlAccountNumber, rd.PostDate.ToString("dd MMM yyyy"), rd.SchoolDepositNumber, rd.Amount, rd.IsTEBatch, Environment.NewLine)

                If EtlSharedClass.IsDemo AndAlso count >= 5 Then
                    Exit For
                End If

            Next
            Dim strFile As String = String.Format("{0}\DR{1}", _folderName, _filename)

            FileHelper.SaveDataToFile(OutputDataSB.ToString, strFile)

            ' Adds the deposit bit, so after both steps succeed the constructor sees 3.
            _glFileKey += 2
        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

End Class
End Namespace
