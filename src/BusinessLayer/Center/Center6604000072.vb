' Turns time-card and ledger data for one region and date range into export text files. The caller
' constructs the class with a folder, a file name, a target usage and a section-keyed INI
' dictionary, then calls ProcessExtract. For payroll, ProcessPayroll validates pay codes and
' employee keys, writes any errors through the shared payroll error output, and otherwise lets
' BuildPayrollOutputFile fill the shared StringBuilder with fixed-width lines. For general ledger,
' ProcessGeneralLedger and then ProcessDepositReports each refill that same buffer, and each
' result is saved to its own derived file. Message boxes report every abort and every success.
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports System.ComponentModel
Imports System.IO
Imports System.Text

Namespace BusinessLayer.Center

    ''' <summary>
    ''' Holds the settings of one extract run in read-only fields. One StringBuilder is shared by
    ''' the builder methods and rebuilt by ProcessExtract before each file is produced.
    ''' </summary>
    Friend NotInheritable Class Center6604000072

        ''' <summary>
        ''' Folder and file name joined with a backslash. Payroll writes to this path, either the
        ''' extract itself or the error output, and the general ledger file names are derived from
        ''' it.
        ''' </summary>
        Private ReadOnly _extractFilePath As String
        ''' <summary>
        ''' Region passed to every data load and to the ledger posting-limit update. It defaults to
        ''' 0 when the constructor argument is left out.
        ''' </summary>
        Private ReadOnly _regionId As Integer
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' Start of the inclusive range passed to the loaders. The 1/1/1900 default marks a date
        ''' the caller did not supply.
        ''' </summary>
        Private ReadOnly _startDate As DateTime = #1/1/1900#
        ''' <summary>
        ''' End of the range. It also supplies the yyyyMMdd stamp on payroll and ledger lines, and
        ''' the day after it becomes the new ledger posting limit.
        ''' </summary>
        Private _endDate As DateTime = #1/1/1900#
        ''' <summary>
        ''' Output buffer. ProcessExtract replaces it before each file, so the builder methods only
        ''' append and never clear it.
        ''' </summary>
        Private _outputDataSb As StringBuilder
        ''' <summary>
        ''' INI contents keyed by bracketed section name, such as "[PayCodeST]", and then by a
        ''' lower-cased key. Every code lookup in this class reads from it.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' Dictionary containing all Payroll Errors
        ''' </summary>
        ''' <remarks>Key = <see cref="Support.PayrollError">Support.PayrollError</see></remarks>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))

        ''' <summary>
        ''' All schools keyed by school ID, loaded once in the constructor. Indexing it with an ID
        ''' that is not present throws KeyNotFoundException.
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)

        ''' <summary>
        ''' Work areas by ID. It is loaded only when the region's "useworkarea" setting is "true",
        ''' and is read only under that same condition.
        ''' </summary>
        Private _workareaDict As Dictionary(Of Integer, WorkArea)

#Region "Constructors"

        ''' <summary>
        ''' Leaves every field unset, including the school dictionary and the INI dictionary that
        ''' the processing methods index into.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Trims the folder and file name and stores the caller's INI dictionary itself, not a
        ''' copy. It also loads the school lookup up front, so a failure in that load surfaces here
        ''' rather than during processing.
        ''' </summary>
        Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As DateTime = #1/1/1900#, Optional ByVal endDate As DateTime = #1/1/1900#, Optional ByVal regionid As Integer = 0)
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
                _targetUsage = targetUsage
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary

                _schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay

            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

#Region "General"

        ''' <summary>
        ''' Runs the extract chosen by the target usage; any other usage does nothing. Payroll does
        ''' its own saving and reporting. General ledger saves two files and updates the posting
        ''' limit only after both saves succeed.
        ''' </summary>
        Public Sub ProcessExtract()

            Try
                ' A fresh buffer with a large initial capacity, so lines from an earlier run are
                ' never carried into this one.
                _outputDataSb = New StringBuilder(1000000)

                Dim strGeneralMessage As String = "Results successfully saved to "

                If _targetUsage = UsageContent.Payroll Then
                    ' The error dictionary is created only on the payroll path, and the payroll
                    ' methods record every problem they find into it.
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary

                    ProcessPayroll()

                ElseIf _targetUsage = UsageContent.General_Ledger Then

                    ' Ledger lines are appended to _outputDataSb here and saved just below.
                    ProcessGeneralLedger()

                    ' Takes the folder by removing the file name from the full path. Then it
                    ' inserts "_GL" before each dot in the name, or appends it when there is no
                    ' dot. For example, "extract.txt" becomes "extract_GL.txt" and "extract"
                    ' becomes "extract_GL".
                    Dim extractFolder = Path.GetFullPath(_extractFilePath).Replace(_filename, "")
                    Dim fullPathGlExtract = extractFolder & If(_filename.Contains("."), _filename.Replace(".", "_GL."), _filename & "_GL")

                    ' A failed save stops the run before the deposit report is built and before
                    ' the posting limit is updated.
                    If Not FileHelper.SaveDataToFile(_outputDataSb.ToString, fullPathGlExtract) Then
                        MessageBox.Show(String.Format("Attempt to save file to {0} has failed.", fullPathGlExtract), "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If

                    ' The success message gathers both paths and is shown only once, after the
                    ' second save succeeds.
                    strGeneralMessage &= String.Format("{0} and ", fullPathGlExtract)

                    'Clear out data to prep for Deposit Reports
                    _outputDataSb = New StringBuilder(1000000)

                    ' Deposit lines go into the freshly emptied buffer, so the "_DR" file holds
                    ' none of the ledger lines.
                    ProcessDepositReports()

                    ' Same naming rule with "_DR", so "extract.txt" becomes "extract_DR.txt".
                    fullPathGlExtract = extractFolder & If(_filename.Contains("."), _filename.Replace(".", "_DR."), _filename & "_DR")

                    If Not FileHelper.SaveDataToFile(_outputDataSb.ToString, fullPathGlExtract) Then
                        MessageBox.Show(String.Format("Attempt to save file to {0} has failed.", fullPathGlExtract), "General Ledger Process Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If

                    strGeneralMessage &= fullPathGlExtract

                    MessageBox.Show(strGeneralMessage, "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    ' Moves the posting limit to the day after the range end. An end date of 3/31
                    ' stores 4/1. This runs only when both files were written.
                    EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

#Region "Specific Center Procedures"

        ''' <summary>
        ''' Loads summarized time cards and checks that every non-zero ST and OT pay code maps to a
        ''' code of one or two characters. It then resolves each person's output identifier by the
        ''' configured key type and, when set, checks the external verify file. If any error was
        ''' recorded, it writes the errors to the extract path and stops; otherwise it builds and
        ''' saves the extract.
        ''' </summary>
        Private Sub ProcessPayroll()

            Try
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = CorporateV10.Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(_regionId, _startDate, _endDate)
                ' Rows flagged in the INI are removed before the empty check, so a range whose
                ' cards are all skipped reports that there are no time cards.
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' The region's "employeekey" setting selects how people are identified in the
                ' output. An empty value stops the run.
                Dim keyType As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)

                'ABORTS if Key is Null or Empty
                If keyType.Trim.Length = 0 Then

                    Dim strMessage As String = String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.", Environment.NewLine)
                    MessageBox.Show(strMessage, "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub

                End If

                ' Indexing this with a pay code that is not present throws KeyNotFoundException,
                ' in this loop and in BuildPayrollOutputFile.
                Dim payCodeDict As Dictionary(Of Integer, Data.PayCode) = Paycodes.LoadPayCodeDictionary

                'SETS missing paycodes
                Dim iniPayCodeName As String
                Dim iniPayCodeST As String
                Dim iniPayCodeOT As String
                ' Error flag shared by every check below. Once any check sets it to True,
                ' processing stops at the next flag check.
                Dim missingPayCodeSt As Boolean

                ' Pay codes are looked up by the lower-cased pay code name. ST and OT are checked
                ' separately, and only for non-zero hours: a row with 0 OT hours needs no OT code.
                ' A mapped code such as "REG" (three characters) is reported as too long.
                For Each summary In timeCardSummary

                    iniPayCodeName = payCodeDict(summary.Paycode).PayCodeName.Trim

                    iniPayCodeST = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", iniPayCodeName.ToLower, _iniDictionary).Trim
                    iniPayCodeOT = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", iniPayCodeName.ToLower, _iniDictionary).Trim

                    If Not (summary.STHours = 0) And iniPayCodeST.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(summary.SchoolID).Code, summary.PersonName, String.Format("Pay Code ST {0} is not in the CorporateV10.txt", iniPayCodeName), _payrollErrorDict)
                        missingPayCodeSt = True
                    ElseIf Not (summary.STHours = 0) And iniPayCodeST.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(summary.SchoolID).Code, summary.PersonName, String.Format("Pay Code ST {0} is greater than two characters in the CorporateV10.txt", iniPayCodeName), _payrollErrorDict)
                        missingPayCodeSt = True
                    End If

                    If Not (summary.OTHours = 0) And iniPayCodeOT.Length = 0 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(summary.SchoolID).Code, summary.PersonName, String.Format("Pay Code OT {0} is not in the CorporateV10.txt", iniPayCodeName), _payrollErrorDict)
                        missingPayCodeSt = True
                    ElseIf Not (summary.OTHours = 0) And iniPayCodeOT.Length > 2 Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(summary.SchoolID).Code, summary.PersonName, String.Format("Pay Code OT {0} is greater than two characters in the CorporateV10.txt", iniPayCodeName), _payrollErrorDict)
                        missingPayCodeSt = True
                    End If
                Next

                'GET person/ssn/udf details
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
                Dim useUdf As Boolean = False

                ' Pay code errors stop the run before any key or verify checks, so only these
                ' errors are written out.
                If missingPayCodeSt Then

                    Dim strMessage As String = String.Format("Errors have been discovered which prevent further processing of Time Card from Zalnevel due to missing Pay Code Information.{0}All error have been written to {1} for your review", Environment.NewLine, _extractFilePath)
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, strMessage)
                    Exit Sub

                ElseIf String.Compare(keyType.Trim, "ZalnevelSSN", True) <> 0 Then

                    If String.Compare(keyType.Trim, "ZalnevelIDNum", True) = 0 Then
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(keyType, timeCardSummary)
                    End If

                    'EXTRACTED from time cards SSN format matching DataBase SSN field so there is no need for this check.
                    ' However, every effort must be made to insure that the extracted SSNs appear as they were when there were entered 
                    '      (See notes in LoadPersonIdSsnUdfStructureDict, there must be brought in as nvarchar).
                    '        Occaisionally a user may enter an invalid SSN format such as 99-999999 which results in the wrong result from Excel.
                    useUdf = True

                    ' Reports problems with the loaded key values, and a True return marks the run
                    ' as failed. The 1000 is passed through unchanged.
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(keyType, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                        missingPayCodeSt = True
                    End If

                    ' The verify file is optional. When a path is configured the file must exist,
                    ' or the run stops at once without writing the error file.
                    Dim verifyPath As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim
                    If verifyPath.Trim.Length > 0 Then

                        If Not File.Exists(verifyPath) Then
                            Dim strMessage = String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", verifyPath, Environment.NewLine)
                            MessageBox.Show(strMessage, "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If

                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                            missingPayCodeSt = True
                        End If

                        'Load external file information 
                        Dim importSsnKeyDictionary As New Dictionary(Of String, String)

                        ' Duplicate SSNs or IDs in the verify file count as errors, and so does
                        ' any mismatch found by ValidateUdfFileData against the loaded keys.
                        If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDictionary, verifyPath, _payrollErrorDict, keyType) Then
                            missingPayCodeSt = True
                        End If

                        'VERIFY correct Zalnevel data based upon external file information 
                        If EtlSharedPayrollClass.ValidateUdfFileData(keyType, timeCardSummary, importSsnKeyDictionary, personSsnudfDict, _schoolsDict, _payrollErrorDict, "none") Then
                            missingPayCodeSt = True
                        End If
                    End If
                Else
                    ' The SSN key type reads SSNs instead, leaves useUdf False, and skips the
                    ' verify file.
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(keyType, timeCardSummary)
                    If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                        missingPayCodeSt = True
                    End If
                End If

                ' Key and verify errors are all gathered before this single stop. The user
                ' therefore sees every problem in one error file instead of only the first one.
                If missingPayCodeSt Then
                    Dim strMessage As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, _extractFilePath)
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, strMessage)
                    Exit Sub
                End If

                ' Reached only with no recorded errors. The builder fills _outputDataSb, and the
                ' save below writes it over the extract path.
                BuildPayrollOutputFile(timeCardSummary, payCodeDict, personSsnudfDict, useUdf)

                If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
                    MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reads an external two-column file into an SSN-to-ID map. It returns True if any SSN or
        ''' ID appears more than once. A duplicate SSN keeps its first ID, and every duplicate is
        ''' recorded in errorDict under the verify-file category.
        ''' </summary>
        Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), ByVal filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), ByVal employeeKey As String) As Boolean
            Dim errorEncountered As Boolean

            Dim re As New System.Text.RegularExpressions.Regex("\s+")
            Dim strSsn As String
            Dim strSystemId As String
            Dim lineSo As String()

            Dim importFileList As New List(Of String)

            Using importStreamReader As New StreamReader(filePath)
                Try
                    ' Peek returns -1 at end of stream, so reading continues until the file has
                    ' been read to its end.
                    While importStreamReader.Peek <> -1
                        ' Whitespace runs collapse to one space before splitting. Tab-separated
                        ' "A1" and "K42" become ["A1", "K42"]. Tokens after the second are
                        ' ignored, and lines with fewer than two tokens are skipped. Leading
                        ' whitespace is trimmed first.
                        lineSo = Split(re.Replace(importStreamReader.ReadLine, " ").Trim, " ")
                        If lineSo.Length >= 2 Then
                            strSsn = lineSo(0)
                            strSystemId = lineSo(1)

                            If importSsnKeyDictionary.ContainsKey(strSsn) Then
                                errorEncountered = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, strSsn, strSystemId, String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", strSsn), errorDict)
                            Else
                                importSsnKeyDictionary.Add(strSsn, strSystemId)
                            End If

                            ' A separate list of IDs catches one ID given for two SSNs, which the
                            ' SSN-keyed dictionary cannot detect.
                            If importFileList.Contains(strSystemId.Trim) Then
                                errorEncountered = True
                                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, strSsn, strSystemId, String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, strSystemId), errorDict)
                            Else : importFileList.Add(strSystemId.Trim)
                            End If
                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    importStreamReader.Close()
                End Try
            End Using
            Return errorEncountered
        End Function

        ''' <summary>
        ''' Adds together rows that share the same person identifier, location and pay code. Each
        ''' key is written as one fixed-width line, in sorted key order. Hours are added onto the
        ''' first row stored under each key, so that row's fields (school, work area, pay code,
        ''' person) supply the other values on the line.
        ''' </summary>
        Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByVal useUdf As Boolean)

            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim strPayCodeName As String
            Dim strCodeST As String
            Dim strCodeOT As String
            Dim strCompanyCode As String
            Dim strLocationCode As String

            Dim timeCardSummaryDict As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
            Dim timeCardSummaryKey As String

            ' Compared without case, so "TRUE" also switches the location code to the work area
            ' name.
            Dim WorkAreaBreakoutInst As String = INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "useworkarea", _iniDictionary).Trim
            If String.Compare(WorkAreaBreakoutInst, "true", True) = 0 Then
                _workareaDict = WorkAreas.GetWorkAreaDictionary
            End If


            ' AGGREGATE similar time cards
            For Each tcSummaryItem In timeCardSummary

                strPayCodeName = paycodesDict(tcSummaryItem.Paycode).PayCodeName.Trim
                strCodeST = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", strPayCodeName.ToLower, _iniDictionary).Trim
                strCodeOT = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", strPayCodeName.ToLower, _iniDictionary).Trim
                ' A school with no mapped company code throws ArgumentException, which ends the
                ' whole payroll run.
                strCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", _schoolsDict(tcSummaryItem.SchoolID).Code.ToLower, _iniDictionary).Trim

                If strCompanyCode.Trim.Length = 0 Then
                    Throw New ArgumentException(String.Format("Missing Company Code for school {0} ", _schoolsDict(tcSummaryItem.SchoolID).Code.ToLower))
                End If

                If String.Compare(WorkAreaBreakoutInst, "true", True) = 0 Then
                    ' Uses the first three characters of the work area name; a shorter name is
                    ' used whole.
                    strLocationCode = Strings.Left(_workareaDict(tcSummaryItem.WorkArea).WorkAreaName, 3)
                Else
                    ' Looks for a mapped school code first and falls back to the school's own code
                    ' when no mapping exists.
                    strLocationCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(tcSummaryItem.SchoolID).Code.ToLower, _iniDictionary).Trim
                    If strLocationCode.Trim.Length = 0 Then
                        strLocationCode = _schoolsDict(tcSummaryItem.SchoolID).Code
                    End If
                End If

                ' useUdf only chooses the identifier in the key, Key or SSN. In both branches the
                ' key is "id location code", and OT keys add " OT".
                If useUdf Then
                    If Not (tcSummaryItem.STHours = 0) Then

                        ' For example, a person keyed "123" at location "MAI" with ST code "R"
                        ' gives "123 MAI R". A second row with the same three values adds its ST
                        ' hours to the first.
                        timeCardSummaryKey = String.Format("{0} {1} {2}", personSsnudfDict(tcSummaryItem.PersonID).Key, strLocationCode, strCodeST)
                        If timeCardSummaryDict.ContainsKey(timeCardSummaryKey) Then
                            timeCardSummaryDict(timeCardSummaryKey).STHours += tcSummaryItem.STHours
                        Else
                            timeCardSummaryDict.Add(timeCardSummaryKey, tcSummaryItem)
                        End If
                    End If

                    If Not (tcSummaryItem.OTHours = 0) Then
                        ' With OT code "O" the same row also gives "123 MAI O OT". The ST and OT
                        ' keys never clash, so both kinds of hours are kept apart even when both
                        ' codes are the same.
                        timeCardSummaryKey = String.Format("{0} {1} {2} OT", personSsnudfDict(tcSummaryItem.PersonID).Key, strLocationCode, strCodeOT)
                        If timeCardSummaryDict.ContainsKey(timeCardSummaryKey) Then
                            timeCardSummaryDict(timeCardSummaryKey).OTHours += tcSummaryItem.OTHours
                        Else
                            timeCardSummaryDict.Add(timeCardSummaryKey, tcSummaryItem)
                        End If
                    End If
                Else
                    If Not (tcSummaryItem.STHours = 0) Then

                        timeCardSummaryKey = String.Format("{0} {1} {2}", personSsnudfDict(tcSummaryItem.PersonID).SSN, strLocationCode, strCodeST)
                        If timeCardSummaryDict.ContainsKey(timeCardSummaryKey) Then
                            timeCardSummaryDict(timeCardSummaryKey).STHours += tcSummaryItem.STHours
                        Else
                            timeCardSummaryDict.Add(timeCardSummaryKey, tcSummaryItem)
                        End If
                    End If

                    If Not (tcSummaryItem.OTHours = 0) Then
                        timeCardSummaryKey = String.Format("{0} {1} {2} OT", personSsnudfDict(tcSummaryItem.PersonID).SSN, strLocationCode, strCodeOT)
                        If timeCardSummaryDict.ContainsKey(timeCardSummaryKey) Then
                            timeCardSummaryDict(timeCardSummaryKey).OTHours += tcSummaryItem.OTHours
                        Else
                            timeCardSummaryDict.Add(timeCardSummaryKey, tcSummaryItem)
                        End If
                    End If
                End If

            Next

            Dim timeCardSummaryListSorted As New List(Of String)
            For Each tcsummary In timeCardSummaryDict
                timeCardSummaryListSorted.Add(tcsummary.Key)
            Next

            ' The default string sort orders lines by identifier, then location, then code, so
            ' each person's lines sit together in the file.
            timeCardSummaryListSorted.Sort()

            Dim tcSummaryItem_S As TCSummaryHoursByPayCodeItem

            ' LOAD extract file
            For Each strKey In timeCardSummaryListSorted
                If timeCardSummaryDict.ContainsKey(strKey) Then
                    tcSummaryItem_S = timeCardSummaryDict(strKey)
                    ' Company and location codes are looked up again for the stored row. The same
                    ' INI values therefore drive both the key and the printed line.
                    strPayCodeName = paycodesDict(tcSummaryItem_S.Paycode).PayCodeName.Trim
                    ' Codes are recomputed from the stored row; OT keys end with " OT".
                    strCodeST = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", strPayCodeName.ToLower, _iniDictionary).Trim
                    strCodeOT = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", strPayCodeName.ToLower, _iniDictionary).Trim
                    strCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", _schoolsDict(tcSummaryItem_S.SchoolID).Code.ToLower, _iniDictionary).Trim

                    If strCompanyCode.Trim.Length = 0 Then
                        Throw New ArgumentException(String.Format("Missing Company Code for school {0} ", _schoolsDict(tcSummaryItem_S.SchoolID).Code.ToLower))
                    End If

                    If String.Compare(WorkAreaBreakoutInst, "true", True) = 0 Then
                        strLocationCode = Strings.Left(_workareaDict(tcSummaryItem_S.WorkArea).WorkAreaName, 3)
                    Else
                        strLocationCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", _schoolsDict(tcSummaryItem_S.SchoolID).Code.ToLower, _iniDictionary).Trim
                        If strLocationCode.Trim.Length = 0 Then
                            strLocationCode = _schoolsDict(tcSummaryItem_S.SchoolID).Code
                        End If
                    End If

                    ' OT keys end with " OT", so a key that does not and whose last token is the ST
                    ' code carries ST hours.
                    If Not strKey.EndsWith($" {strCodeOT} OT") AndAlso String.Compare(strKey.Substring(strKey.LastIndexOf(" "c) + 1), strCodeST, True) = 0 Then
                        ' Fixed-width layout: the record ID is padded to 7, the company code to 5,
                        ' then the 8-digit date, and the identifier is right-aligned in 30. Next
                        ' come four spaces (argument 8 is a single space, used twice), the code
                        ' padded to 2, and hours as 15 characters, e.g. 8.5 gives
                        ' "000000000008.50". Last are "#", "0" right-aligned in 22, five spaces,
                        ' and the location padded to 28.
                        _outputDataSb.AppendFormat("{0,-7}{1,-5}{2,8}{3,30}{8,4}{4,-2}{5}{6,1}{7,22}{8,5}{9,-28}{10}", "01C901", strCompanyCode,
                                 _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"),
                                 IIf(useUdf, personSsnudfDict(tcSummaryItem_S.PersonID).Key, personSsnudfDict(tcSummaryItem_S.PersonID).SSN), strCodeST, tcSummaryItem_S.STHours.ToString("000000000000.00"),
                                 "#", "0", " ", strLocationCode, Environment.NewLine)
                    Else
                        ' Same layout carrying OT hours and the OT code. Keys that fail the ST
                        ' test come here.
                        _outputDataSb.AppendFormat("{0,-7}{1,-5}{2,8}{3,30}{8,4}{4,-2}{5}{6,1}{7,22}{8,5}{9,-28}{10}", "01C901", strCompanyCode,
                                 _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"),
                                 IIf(useUdf, personSsnudfDict(tcSummaryItem_S.PersonID).Key, personSsnudfDict(tcSummaryItem_S.PersonID).SSN), strCodeOT, tcSummaryItem_S.OTHours.ToString("000000000000.00"), "#", "0", " ", strLocationCode, Environment.NewLine)
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Adds together consecutive summary rows that share the same formatted account number. A
        ''' line is written each time the account changes, and once more after the loop for the last
        ''' group. The same account appearing in two separate runs of rows therefore gives two
        ''' lines.
        ''' </summary>
        Private Sub ProcessGeneralLedger()

            Try
                ' Account type -1 marks a credit account. Any other value is treated as a debit
                ' account.
                Const CINT_CREDIT As Integer = -1
                Const CINT_NEGATIVE_ONE As Integer = -1
                Dim GLAcountNumber As String

                Dim summary As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

                Dim accountCrossReferenceDictionary As Dictionary(Of String, String)

                ' A missing or empty cross-reference section becomes an empty map, so lookups
                ' simply find nothing and the original account number is kept.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    accountCrossReferenceDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    accountCrossReferenceDictionary = New Dictionary(Of String, String)
                End If

                Dim decTotalCredit As Decimal = 0
                Dim decTotalDebit As Decimal = 0

                Dim previousGlAccount As String = String.Empty
                Dim hasPreviousGlAccountDatarecord As Boolean = False

                Dim previousGlAccountGlAccountType As Integer
                Dim previousGlDescription As String = String.Empty

                Dim strCompanyNumber As String = String.Empty
                Dim strCompanyCode As String = String.Empty
                Dim strLocationCode As String = String.Empty

                For Each entryItem In summary

                    ' Company number and company code are required for every row and throw
                    ' ArgumentException if missing. The location code falls back to the school
                    ' code.
                    strCompanyNumber = INI_SharedFileHander.RetrieveBaseValue("[CompanyNumber]", entryItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If strCompanyNumber.Trim.Length = 0 Then
                        Throw New ArgumentException(String.Format("Missing Company Number for school {0} ", entryItem.SchoolCode))
                    End If

                    strCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", entryItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If strCompanyCode.Trim.Length = 0 Then
                        Throw New ArgumentException(String.Format("Missing Company Code for school {0} ", entryItem.SchoolCode))
                    End If

                    strLocationCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", entryItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If strLocationCode.Trim.Length = 0 Then
                        strLocationCode = entryItem.SchoolCode
                    End If

                    ' The account number used for grouping is "number-account-location". For
                    ' example, company number 10, account 4000 and location MAI give
                    ' "10-4000-MAI".
                    GLAcountNumber = String.Format("{0}-{1}-{2}", strCompanyNumber, entryItem.GlAccountNumber, strLocationCode)

                    ' The comparison is case-sensitive. The first row never flushes, because
                    ' previousGlAccount starts empty.
                    If Not String.IsNullOrEmpty(previousGlAccount) AndAlso String.Compare(GLAcountNumber, previousGlAccount, False) <> 0 Then

                        ' The cross-reference replaces the finished group's number when its
                        ' lower-cased form is mapped. Grouping still compares the unmapped
                        ' numbers.
                        If accountCrossReferenceDictionary.ContainsKey(previousGlAccount.ToLower) Then
                            previousGlAccount = accountCrossReferenceDictionary(previousGlAccount.ToLower)
                        End If

                        ' A negative total moves to the other side as a positive amount. Debits of
                        ' -20 with no credits become credits of 20 and debits of 0.
                        If decTotalDebit < 0 Then
                            decTotalCredit += Math.Abs(decTotalDebit)
                            decTotalDebit = 0
                        ElseIf decTotalCredit < 0 Then
                            decTotalDebit += Math.Abs(decTotalCredit)
                            decTotalCredit = 0
                        End If

                        Dim amount As Decimal
                        ' For a credit account with credits of 100, amount is -100. The flip below
                        ' makes it 100, written as "100.00". For a debit account with debits of
                        ' 50, amount is 50, which flips to -50.
                        If previousGlAccountGlAccountType = CINT_CREDIT Then
                            If decTotalCredit > 0 Then
                                amount = decTotalCredit * CINT_NEGATIVE_ONE
                            Else
                                amount = decTotalDebit
                            End If
                        ElseIf decTotalDebit > 0 Then
                            amount = decTotalDebit
                        Else
                            amount = decTotalCredit * CINT_NEGATIVE_ONE
                        End If

                        amount *= CINT_NEGATIVE_ONE

                        ' A group whose debits and credits both end at zero writes no line.
                        If decTotalDebit <> 0 OrElse decTotalCredit <> 0 Then
                            ' Tab-separated fields: company code, end date as yyyyMMdd, account,
                            ' amount, description, a fixed source label, then a newline.
                            _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{6}", strCompanyCode,
                                                   _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"),
                                                   previousGlAccount,
                                                   amount.ToString("#0.00"),
                                                   previousGlDescription,
                                                   "Zalnevel",
                                                   Environment.NewLine,
                                                   vbTab)
                        End If

                        ' Both totals are reset only when a group is flushed. Rows of the same
                        ' account therefore keep adding into the running totals.
                        decTotalCredit = 0
                        decTotalDebit = 0

                    End If

                    ' The type and description kept for the group come from its last row, and they
                    ' are the ones printed when the group is flushed.
                    previousGlAccountGlAccountType = entryItem.GlaccountType
                    previousGlAccount = GLAcountNumber
                    previousGlDescription = entryItem.GlDescription

                    If entryItem.GlaccountType = CINT_CREDIT Then
                        decTotalCredit += entryItem.Amount
                    Else
                        decTotalDebit += entryItem.Amount
                    End If

                    hasPreviousGlAccountDatarecord = True

                Next

                ' Flushes the final group with the same steps as the loop. This block is skipped
                ' when the summary is empty, so an empty range produces an empty ledger file.
                If hasPreviousGlAccountDatarecord Then
                    If accountCrossReferenceDictionary.ContainsKey(previousGlAccount.ToLower) Then
                        previousGlAccount = accountCrossReferenceDictionary(previousGlAccount.ToLower)
                    End If

                    If decTotalDebit < 0 Then
                        decTotalCredit += Math.Abs(decTotalDebit)
                        decTotalDebit = 0
                    ElseIf decTotalCredit < 0 Then
                        decTotalDebit += Math.Abs(decTotalCredit)
                        decTotalCredit = 0
                    End If

                    Dim amount As Decimal
                    If previousGlAccountGlAccountType = CINT_CREDIT Then
                        ' if the account is a credit, then result will be either negative if there is a credit amount, or positive if there is a debit
                        If decTotalCredit > 0 Then
                            amount = decTotalCredit * CINT_NEGATIVE_ONE
                        Else
                            amount = decTotalDebit
                        End If
                    ElseIf decTotalDebit > 0 Then
                        amount = decTotalDebit
                    Else
                        amount = decTotalCredit * CINT_NEGATIVE_ONE
                    End If

                    amount *= CINT_NEGATIVE_ONE

                    If decTotalDebit <> 0 OrElse decTotalCredit <> 0 Then
                        _outputDataSb.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{6}", strCompanyCode,
                                               _endDate.Year.ToString("0000") & _endDate.Month.ToString("00") & _endDate.Day.ToString("00"),
                                                   previousGlAccount,
                                                   amount.ToString("#0.00"),
                                               previousGlDescription,
                                               "Zalnevel",
                                               Environment.NewLine,
                                               vbTab)
                    End If

                End If
            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Writes one tab-separated line per deposit summary row, numbered from 1. The account
        ''' number is mapped the same way as the ledger lines. Each row needs a checkbook mapping,
        ''' or the whole deposit report fails.
        ''' </summary>
        Private Sub ProcessDepositReports()

            Try
                Dim summary As List(Of GLDepositReportSummaryInfo) = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim strGlAccountNumber As String

                Dim strLocationCode As String
                Dim accountCrossReferenceDictionary As Dictionary(Of String, String)

                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    accountCrossReferenceDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    accountCrossReferenceDictionary = New Dictionary(Of String, String)
                End If

                Dim checkbookCrossReferenceDictionary As Dictionary(Of String, String)

                ' Checkbook mappings are keyed by "description|company code" in lower case. A
                ' missing or empty section makes every row fail below.
                If _iniDictionary.ContainsKey("[CheckBookCrossRef]") AndAlso _iniDictionary("[CheckBookCrossRef]").Count > 0 Then
                    checkbookCrossReferenceDictionary = _iniDictionary("[CheckBookCrossRef]")
                Else
                    checkbookCrossReferenceDictionary = New Dictionary(Of String, String)
                End If

                Dim lineCounter As Integer = 1

                Dim strCompanyNumber As String = String.Empty
                Dim strCompanyCode As String = String.Empty
                Dim strCheckbook As String = String.Empty

                For Each entryItem In summary

                    strCompanyNumber = INI_SharedFileHander.RetrieveBaseValue("[CompanyNumber]", entryItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If strCompanyNumber.Trim.Length = 0 Then
                        Throw New ArgumentException(String.Format("Missing Company Number for school {0} ", entryItem.SchoolCode))
                    End If

                    strCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[CompanyCode]", entryItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If strCompanyCode.Trim.Length = 0 Then
                        Throw New ArgumentException(String.Format("Missing Company Code for school {0} ", entryItem.SchoolCode))
                    End If

                    strLocationCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", entryItem.SchoolCode.ToLower, _iniDictionary).Trim
                    If strLocationCode.Trim.Length = 0 Then
                        strLocationCode = entryItem.SchoolCode
                    End If

                    strGlAccountNumber = String.Format("{0}-{1}-{2}", strCompanyNumber, entryItem.GlAccountNumber, strLocationCode)

                    ' The account number is cross-referenced for each row, since no grouping takes
                    ' place here.
                    If accountCrossReferenceDictionary.ContainsKey(strGlAccountNumber.ToLower) Then
                        strGlAccountNumber = accountCrossReferenceDictionary(strGlAccountNumber.ToLower)
                    End If

                    ' For example, description "Bank A" with company code "C1" is looked up as
                    ' "bank a|c1". If no mapping is found, ArgumentException is thrown.
                    strCheckbook = String.Format("{0}|{1}", entryItem.Description, strCompanyCode)
                    If checkbookCrossReferenceDictionary.ContainsKey(strCheckbook.ToLower) Then
                        strCheckbook = checkbookCrossReferenceDictionary(strCheckbook.ToLower)
                    Else
                        Throw New ArgumentException(String.Format("Missing [CheckBookCrossRef] for {0} in CorporateV10.Txt.  Please correct and try again.", strCheckbook))
                    End If

                    ' Fields: company code, line number, a fixed action text, and an increase
                    ' adjustment for amounts of zero or more (a decrease otherwise). Then come the
                    ' checkbook, comment, post date as yyyyMMdd, the unformatted amount,
                    ' "location-deposit number" and the account number.
                    _outputDataSb.AppendFormat("{0}{11}{1}{11}{2}{11}{3}{11}{4}{11}{5}{11}{6}{11}{7}{11}{8}{11}{9}{10}", strCompanyCode,
                                               lineCounter,
                                               "Enter Transaction",
                                               IIf(entryItem.Amount >= 0, "Increase Adjustment", "Decrease Adjustment"),
                                               strCheckbook,
                                               entryItem.Comment,
                                               entryItem.PostDate.Year.ToString("0000") & entryItem.PostDate.Month.ToString("00") & entryItem.PostDate.Day.ToString("00"),
                                               entryItem.Amount,
                                               String.Format("{0}-{1}", strLocationCode, entryItem.SchoolDepositNumber),
                                               strGlAccountNumber,
                                               Environment.NewLine,
                                               vbTab)

                    ' The counter increases only after a line is written, so the numbers run 1, 2,
                    ' 3 with no gaps.
                    lineCounter += 1
                Next
            Catch ex As Exception
                Throw
            End Try

        End Sub

#End Region

    End Class

End Namespace
