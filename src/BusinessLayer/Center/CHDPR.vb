' Builds a payroll extract file for one region from summarized time-card hours. The constructor
' stores the paths, the date range and the ini settings, and loads school and region lookups.
' ProcessExtract sets up the output buffer and error dictionary before dispatching, so it must run
' before any other member. ProcessPayroll loads and filters the time cards, checks the ini
' settings and resolves each person's employee key, collecting every validation failure in
' _payrollErrorDict. If any failure was found it writes the errors to the extract path instead of
' the data; otherwise BuildPayrollOutputFile fills _outputDataSB, which is then saved to that same
' path.
Imports System.ComponentModel
Imports System.IO
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
''' <summary>
''' Holds the state for one extract run; each instance writes its result to a single path,
''' _extractFilePath.
''' </summary>
Friend NotInheritable Class CHDPR

    ReadOnly _filename As String
    ReadOnly _folderName As String
    ''' <summary>
    ''' Joined in the constructor as folder, backslash, filename, both trimmed; it receives either
    ''' the extract data or the error report.
    ''' </summary>
    ReadOnly _extractFilePath As String = ""
    ReadOnly _targetUsage As UsageContent

    ReadOnly _regionId As Integer
    ReadOnly _regionDict As Dictionary(Of Integer, RegionBriefInfo)

    ReadOnly _startDate As DateTime = #01/01/1900#
    ''' <summary>
    ''' Together with _startDate, bounds the time cards loaded in ProcessPayroll; both default to
    ''' the same sentinel date when not supplied.
    ''' </summary>
    Private _endDate As DateTime = #01/01/1900#

    ''' <summary>
    ''' Created in ProcessExtract, so building output before that call would hit a null reference.
    ''' </summary>
    Private _outputDataSB As Text.StringBuilder
    ''' <summary>
    ''' Keyed by section header including brackets, e.g. "[PayrollRegion...]", then by setting name;
    ''' the caller's dictionary object is shared, not copied.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))


    ''' <summary>
    ''' Created only for the Payroll usage; every validator appends to it so that all errors can be
    ''' reported together.
    ''' </summary>
    Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))

    Private _schoolsDict As Dictionary(Of Integer, School)

    Public Sub New(ByVal folder As String,
                   ByVal filename As String,
                   ByVal targetUsage As UsageContent,
                   ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                   Optional ByVal startDate As DateTime = #01/01/1900#,
                   Optional ByVal endDate As DateTime = #01/01/1900#,
                   Optional ByVal regionid As Integer = Nothing)
        Try
            _folderName = folder.Trim
            _filename = filename.Trim
            _extractFilePath = $"{_folderName}\{_filename}"
            _targetUsage = targetUsage
            _startDate = startDate
            _endDate = endDate
            ' An omitted regionid arrives as Nothing, which for Integer is 0.
            _regionId = regionid

            _iniDictionary = iniDictionary
            ' School and region lookups are loaded once here and later used to resolve each time
            ' card's region code and for validation.
            _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
            _regionDict = Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub ProcessExtract()

        Try
            ' The initial capacity only presizes the buffer; output may grow beyond it.
            _outputDataSB = New Text.StringBuilder(1000000)

            ' Only the Payroll usage does any work; any other value leaves the buffer empty and
            ' writes no file.
            Select Case _targetUsage
                Case UsageContent.Payroll
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary

                    ProcessPayroll()
            End Select


        Catch ex As Exception
            Throw
        End Try

    End Sub

    Private Sub ProcessPayroll()

        Try
            'load dictionaries
            Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem)
            ' Loaded for the stored region and date range; ini skip flags then remove entries
            ' before the empty check.
            timeCardSummary = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)

            'remove skip flags in ini file for tc
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

            'empty dataset?
            If timeCardSummary.Count = 0 Then
                MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Check for region missing hours3 and hours4
            If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then
                Exit Sub
            End If

            ' get payroll employee Key type
            Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
            ' Checks run in a fixed order and each failure exits without writing any file: no time
            ' cards, invalid extra-hours settings, then a blank employeekey.
            If employeeKey.Trim.Length = 0 Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                Exit Sub
            End If


            'load payrollcodes dict
            Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary()

            'load and verify person ssn data
            Dim hasErrors As Boolean = False
            Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
            ' The comparison is trimmed and case-insensitive. "zalnevelssn" needs no verify file,
            ' "zalnevelidnum" maps person IDs, and any other value is passed on to the UDF loader.
            If employeeKey.Trim.ToLower <> "zalnevelssn" Then

                If employeeKey.Trim.ToLower = "zalnevelidnum" Then
                    ' load "down mapped dictionary
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                Else
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)
                End If

                ' validate ssnKey
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) Then
                    hasErrors = True
                End If

                ' get verfiy file from ini
                Dim verifyFile As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary)
                verifyFile = verifyFile.Trim

                ' verify file is present in system
                If verifyFile.Trim.Length > 0 Then

                    ' test path exists
                    If Not File.Exists(verifyFile) Then
                        MessageBox.Show($"The unable to find verify file {verifyFile}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                        Exit Sub
                    Else
                        If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                            hasErrors = True
                        End If
                        ' load ssn importSSNKeyDictionary is a dictionary where
                        ' the key = SSN and th value = Employeenum
                        Dim importSSNKeyDictionary = New Dictionary(Of String, String)
                        ' Fills importSSNKeyDictionary from the verify file and reports duplicate
                        ' SSNs or duplicate key values as errors.
                        If LoadEmployeeKeyPayrollImportSSNToKeyDictionary(importSSNKeyDictionary, verifyFile, _payrollErrorDict, employeeKey) Then
                            hasErrors = True
                        End If


                        ' Cross-checks the time cards and resolved keys against the pairs read
                        ' from the verify file.
                        If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardSummary, importSSNKeyDictionary, personSsnudfDict, _schoolsDict, _payrollErrorDict, "-") Then
                            hasErrors = True
                        End If

                    End If
                End If
            Else 'employeekey exists and is zalnevelssn. -- no "down" mapping required
                ' With "zalnevelssn" the key is the SSN itself, so only the SSN check runs and no
                ' verify file is read.
                personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardSummary)

                ' validate ssnKey
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) Then
                    hasErrors = True
                End If

            End If

            ' *********************************************************
            ' Done loading and validating input information

            ' we have errors -- write all catched errors into error
            ' file and abort
            If hasErrors Then

                Dim messageStr As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                ' Error output goes to the same path the extract would have used, so a failed run
                ' leaves an error report where the data file would be.
                EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, messageStr)
                Exit Sub
            Else
                BuildPayrollOutputFile(timeCardSummary, paycodesDict, personSsnudfDict, employeeKey)
            End If

            ' save data to file
            If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then
                MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads a verify file whose lines hold an SSN and a key value separated by whitespace, e.g.
    ''' "123456789  E100" gives SSN "123456789" and key "E100". Lines with fewer than two items are
    ''' skipped, and items after the second are ignored. Returns True if any SSN or key value
    ''' appears more than once.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                                                                    filePath As String,
                                                       ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                       employeeKey As String) As Boolean
        Dim hasErrors As Boolean

        Dim regEx1 As New Text.RegularExpressions.Regex("\s+")

        Dim verifyIdList As New List(Of String)
        Using sr As New StreamReader(filePath)
            Dim line As String = ""
            Dim ssn As String
            Dim keyValue As String

            Dim lineItems As String()

            Try
                While sr.Peek <> -1
                    ' Runs of spaces or tabs collapse to one space first, so "AAA<tab><tab>BBB"
                    ' splits into exactly two items. Leading whitespace is trimmed first.
                    line = regEx1.Replace(sr.ReadLine, " ").Trim
                    lineItems = Split(line, " ")

                    If lineItems.Length > 1 Then
                        ssn = lineItems(0)
                        keyValue = lineItems(1)

                        ' The first line for an SSN wins; later duplicates are only recorded as
                        ' errors.
                        If importSsnKeyDictionary.ContainsKey(ssn) Then
                            hasErrors = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, keyValue, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            importSsnKeyDictionary.Add(ssn, keyValue)
                        End If

                        ' Key values are compared trimmed, so "E100" and "E100 " count as the same
                        ' key.
                        If verifyIdList.Contains(keyValue.Trim) Then
                            hasErrors = True
                            EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, keyValue, $"{employeeKey} {keyValue} is duplicated in CorporateV10.txt file.", errorDict)
                        Else
                            verifyIdList.Add(keyValue.Trim)
                        End If
                    End If

                End While
            Catch ex As Exception
                Throw
            Finally
                sr.Close()
            End Try
        End Using

        Return hasErrors
    End Function

    ''' <summary>
    ''' Writes a header line, then one block per employee in sorted name-key order; the per-employee
    ''' text comes from the shared output builder.
    ''' </summary>
    Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                       ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                       ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                       employeeKey As String)

        If timeCardSummary.Count = 0 Then Exit Sub

        ' Throws KeyNotFoundException if the ini has no extra-hours section.
        Dim localDictionary As Dictionary(Of String, String) = _iniDictionary("[ADPExtraHours]")


        ' put dominion headers here
        Dim detailHeaderLine As String = "EMPLOYEE NUMBER,LAST NAME,FIRST NAME,DEPARTMENT NAME,REG HRS,OVT HRS"

        ' get numbers of hour3s
        Dim hours3Count As Integer
        Dim hours4Count As Integer
        ' A missing or blank hours3 counts as 0; any other non-numeric value throws here.
        Dim value As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
        ' IsNumeric accepts forms such as "2.5" that Integer.Parse then rejects, so such a value
        ' throws a FormatException instead of the ArgumentException.
        If value.Length > 0 AndAlso Not IsNumeric(value) Then
            Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
        Else
            If value.Length = 0 Then
                hours3Count = 0
            Else
                hours3Count = Integer.Parse(value)
            End If
        End If


        ' get numbers of hours4
        value = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
        If value.Length > 0 AndAlso Not IsNumeric(value) Then
            Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
        Else
            If value.Length = 0 Then
                hours4Count = 0
            Else
                hours4Count = Integer.Parse(value)
            End If
        End If

        Dim hour3Dictionary As New Dictionary(Of String, String)
        Dim hour4Dictionary As New Dictionary(Of String, String)

        ' Each extra-hours value must have the form "group/index/label" with at least three parts,
        ' e.g. "3/2/HOL HRS" maps index "2" to "HOL HRS" for group 3; fewer parts throw, and a
        ' repeated index in one group throws on Add.
        Dim tmpList1(3) As String
        For Each pair In localDictionary
            tmpList1 = pair.Value.Split("/")
            If tmpList1(0) = "3" Then
                hour3Dictionary.Add(tmpList1(1), tmpList1(2))
            End If
            If tmpList1(0) = "4" Then
                hour4Dictionary.Add(tmpList1(1), tmpList1(2))
            End If
        Next

        ' build hours3 ot portion of details line
        For i As Integer = 1 To hours3Count
            detailHeaderLine &= "," & hour3Dictionary(CStr(i))
        Next


        ' build hours4 ot portion of details line
        For i As Integer = 1 To hours4Count
            detailHeaderLine &= "," & hour4Dictionary(CStr(i))
        Next

        detailHeaderLine &= ",APN PAY,B PAY"

        ' get region code of first school represented in data
        Dim regionCode As String = _regionDict(_schoolsDict(timeCardSummary(0).PrimarySchoolID).RegionId).RegionCode

        ' output to the _outputDataSB
        _outputDataSB.AppendFormat("{0}{1}", detailHeaderLine, Environment.NewLine)

        Dim employeeNameSortKeyList As New List(Of String)
        Dim employeeNameSortKeyToEarningCodesDict As New Dictionary(Of String, String)
        ' Fills employeeNameSortKeyList and employeeNameSortKeyToEarningCodesDict, which are then
        ' used to write the rows in sorted order.
        EtlSharedPayrollClass.BuildDominionGeneralOutput(timeCardSummary, _iniDictionary, regionCode, personSsnudfDict, paycodesDict, employeeNameSortKeyList, employeeNameSortKeyToEarningCodesDict, employeeKey, _schoolsDict, "")

        ' output data based on sorted keys
        employeeNameSortKeyList.Sort()

        For Each sortKey In employeeNameSortKeyList
            ' A sort key with no matching entry is skipped, so it produces no output row.
            If employeeNameSortKeyToEarningCodesDict.ContainsKey(sortKey) Then
                _outputDataSB.Append(employeeNameSortKeyToEarningCodesDict(sortKey))
            End If
        Next
    End Sub

End Class
End Namespace
