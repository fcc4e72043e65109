' Builds a comma-separated payroll extract for one region and date range, and does all of its work
' as soon as the parameterized constructor runs. ProcessPayroll reads three payroll keys and an
' employee key setting from the parsed configuration dictionary. It then loads and filters time
' card summaries and validates the chosen employee identifier, and either writes an error report
' or goes on. PreProcessTimeCards splits each summary into straight-time and overtime cards and
' merges cards that share a person and rate. BuildPayrollOutputFile turns the merged cards into
' sorted record lines that go under a fixed header.
Option Compare Binary
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports CorporateV10.Support.FileHelper

Namespace BusinessLayer.Center

    ''' <summary>
    ''' Has no public members, so a caller gets its effect only by constructing it, which writes the
    ''' file or shows a message.
    ''' </summary>
    Friend NotInheritable Class Center5560800060

        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _regionId As Integer

        ''' <summary>
        ''' Both dates default to 1/1/1900 when the caller omits them, and they bound the time card
        ''' query.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        ''' <summary>
        ''' The end date is also stamped as the DATE column of every output record.
        ''' </summary>
        Private _endDate As Date = #1/1/1900#

        ''' <summary>
        ''' Maps a section name, including its brackets such as "[PayrollKeys]", to that section's
        ''' key/value pairs.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' These three are set in ProcessPayroll and read by BuildPayrollOutputFile, so they stay
        ''' Nothing until the configuration check has passed.
        ''' </summary>
        Private _hrsNo As String
        Private _glKey As String
        Private _glObj As String

#Region "Public Properties"

#End Region

#Region " Contructors "

        ''' <summary>
        ''' Parameterless Constructor
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Parameterized Constructor
        ''' </summary>
        Public Sub New(ByVal folder As String, ByVal filename As String, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                       Optional ByVal startDate As Date = #1/1/1900#,
                       Optional ByVal endDate As Date = #1/1/1900#,
                       Optional ByVal regionid As Integer = 0)
            ' The whole payroll run happens inside the constructor, so a finished New means the
            ' run either wrote a file, wrote an error report, or stopped after showing a message.
            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                _folderName = folder.Trim
                _filename = filename.Trim
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary

                'Process The file
                ProcessPayroll()

            Catch ex As Exception
                ' A bare Throw rethrows the exception with its original stack trace to whoever
                ' called New.
                Throw
            End Try
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Puts together the start of the first column in the output file, header record and main body
        ''' </summary>
        Private Sub ProcessPayroll()
            Try
                ' Preallocates about a million characters so that large extracts rarely need the
                ' buffer to grow.
                Dim sb As New Text.StringBuilder(1000000)
                Dim hasErrors As Boolean = False

                ' Collects validation failures by error type, and the error writer later reads it
                ' if any check fails.
                Dim payrollErrors As Dictionary(Of PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
                ' The school details are passed only to the validators.
                Dim schoollist As Dictionary(Of Integer, School) = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

                ' The same path receives either the payroll file or, when validation fails, the
                ' error report.
                Dim outputFileDetail As String = $"{_folderName}\{_filename}"

                'Read config variables
                _hrsNo = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "hrs-no", _iniDictionary).Trim
                ' A blank value for any of the three payroll keys stops the run before any time
                ' cards are loaded.
                If _hrsNo.Trim.Length = 0 Then
                    MessageBox.Show($"Missing the [PayrollKeys] for hrs-no.{Environment.NewLine}{Environment.NewLine}Please insure the Configuration file contains values under [Payroll Keys] for hrs-no, glkey and  globj are required.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                _glKey = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "glkey", _iniDictionary).Trim
                If _glKey.Trim.Length = 0 Then
                    MessageBox.Show($"Missing the [PayrollKeys] for glkey.{Environment.NewLine}{Environment.NewLine}Please insure the Configuration file contains values under [Payroll Keys] for hrs-no, glkey and  globj are required.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                _glObj = INI_SharedFileHander.RetrieveBaseValue("[PayrollKeys]", "globj", _iniDictionary).Trim
                If _glObj.Trim.Length = 0 Then
                    MessageBox.Show($"Missing the [PayrollKeys] for globj.{Environment.NewLine}{Environment.NewLine}Please insure the Configuration file contains values under [Payroll Keys] for hrs-no, glkey and  globj are required.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                'Retrieve the timecard list
                Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)

                'always salaried time cards are not processed during creation of the payroll file, these were processed in the previous week 
                'ini should be chage to matchthe file name of the file created for employees with this status
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)
                ' Checked after the skip-flag filter, so a range whose cards were all removed also
                ' ends here.
                If timeCardSummary.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                'Determine employeekey to use > ZalnevelSSN, ZalnevelIDNum, or UDF
                Dim employeeValue = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
                If employeeValue.Trim.Length = 0 Then
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                ' Stays False only for ZalnevelSSN, and it decides whether output lines start with
                ' the Key field or the SSN field.
                Dim useIdNum As Boolean = False
                Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
                ' The comparison ignores case. Any value other than ZalnevelSSN or ZalnevelIDNum is
                ' passed on as a UDF name.
                If String.Compare(employeeValue.Trim, "ZalnevelSSN", True) <> 0 Then
                    If String.Compare(employeeValue.Trim, "ZalnevelIDNum", True) = 0 Then
                        'PersonId, SSN
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
                    Else
                        'PersonId, SSN, UDF
                        personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeValue, timeCardSummary)
                    End If
                    ' Both the IDNum and UDF branches write the Key field of SSN_Key to the
                    ' output; only the ZalnevelSSN branch writes the SSN.
                    useIdNum = True
                    ' Key validation runs for both the IDNum and UDF branches, and any failure
                    ' marks the run as failed rather than stopping at once.
                    Dim employeekeyErrorDetected As Boolean = EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeValue, personSsnudfDict, schoollist, payrollErrors, 6)
                    If employeekeyErrorDetected Then
                        hasErrors = True
                    End If
                Else
                    'PersonId, SSN, UDF
                    personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeValue, timeCardSummary)
                    ' In SSN mode the SSNs are checked instead of the keys.
                    Dim ssnErrorDetected As Boolean = EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, schoollist, payrollErrors)
                    If ssnErrorDetected Then
                        hasErrors = True
                    End If
                End If

                ' Any validation error stops the run before the time cards are shaped or any
                ' payroll lines are written.
                If hasErrors Then
                    Dim errMsg As String =
                        $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {outputFileDetail} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(payrollErrors, outputFileDetail, errMsg)
                    Exit Sub
                End If

                ' This runs only after validation because PreProcessTimeCards indexes
                ' personSsnudfDict by every person ID in the summary.
                Dim TimeCardsList As BindingList(Of TimeCardClass5560800060) = PreProcessTimeCards(timeCardSummary, personSsnudfDict)

                'Process the payroll output file
                Dim payrollRecordLinesList As List(Of String) = BuildPayrollOutputFile(TimeCardsList, personSsnudfDict, useIdNum)

                'First Line in the output file
                sb.AppendFormat("EMP-ID,DATE,HRS,HRS-NO,RT,RT-OVR,REC-TYPE,GLKEY,GLOBJ,USER-PART10{0}", Environment.NewLine)

                'Add each output record to the file text
                For Each txtline As String In payrollRecordLinesList
                    ' Each record already ends with a newline, so the lines are appended with no
                    ' separator.
                    sb.AppendFormat("{0}", txtline)
                Next

                'Write the file 
                If SaveDataToFile(sb.ToString, outputFileDetail) Then
                    MessageBox.Show($"Results successfully saved to {outputFileDetail}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Holds one pay line for one person at one rate, and its hours grow as matching cards are
        ''' merged into it.
        ''' </summary>
        Private Class TimeCardClass5560800060
            Public Property PersonId() As Integer
            Public Property Rate() As Decimal
            Public Property Hours() As Decimal

            Public Sub New(ByVal personId As Integer, ByVal rate As Decimal, ByVal hours As Decimal)
                Me.PersonId = personId
                Me.Rate = rate
                Me.Hours = hours
            End Sub

            ''' <summary>
            ''' The key text uses the rate's default string form, which is the same for all cards in
            ''' a run, so equal rates always produce equal keys.
            ''' </summary>
            Public Overrides Function ToString() As String
                ' Gives the merge key. For example, person 42 at rate 15.5 for 8 hours gives
                ' "42_15.5".
                Return Me.PersonId.ToString & "_" & Me.Rate
            End Function
        End Class

        ''' <summary>
        ''' The useUdf argument receives useIdNum, so True selects the Key column and False selects
        ''' the SSN column.
        ''' </summary>
        Private Function BuildPayrollOutputFile(ByRef timeCards As BindingList(Of TimeCardClass5560800060),
                                                ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                                useUdf As Boolean) As List(Of String)
            Dim records As New List(Of String)

            ' Every PersonId must be present in personSsnudfDict, otherwise the dictionary lookup
            ' throws KeyNotFoundException.
            For Each timecard As TimeCardClass5560800060 In timeCards

                If useUdf Then
                    ' Cards with zero hours are dropped. The date uses invariant MM/dd/yyyy, and
                    ' hours and rate are formatted to two decimals, so 16 hours at 15.5 comes out
                    ' as 16.00 and 15.50.
                    If timecard.Hours <> 0 Then records.Add($"{personSsnudfDict(timecard.PersonId).Key},{_endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)},{FormatNumber(timecard.Hours, 2)},{_hrsNo},{FormatNumber(timecard.Rate, 2)},Y,PM,{_glKey},{_glObj},00{Environment.NewLine}")
                Else
                    If timecard.Hours <> 0 Then records.Add($"{personSsnudfDict(timecard.PersonId).SSN},{_endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)},{FormatNumber(timecard.Hours, 2)},{_hrsNo},{FormatNumber(timecard.Rate, 2)},Y,PM,{_glKey},{_glObj},00{Environment.NewLine}")
                End If
            Next
            ' Sorts whole lines as strings, so records come out grouped by their leading employee
            ' identifier.
            records.Sort()
            Return records
        End Function

        Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                             personSsnudfDict As Dictionary(Of Integer, SSN_Key)) As BindingList(Of TimeCardClass5560800060)
            Dim holdTimeCards As New BindingList(Of TimeCardClass5560800060)
            Dim timeCard As TimeCardClass5560800060
            ' Stays Nothing when the configuration has no [EmployeeSkip] section, and then no
            ' employee is skipped here.
            Dim skipEmployeeList As Dictionary(Of String, String) = Nothing

            'Set a dictionary for employees to skip
            If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
                ' Entries are keyed by the employee Key field and skip only when the trimmed value
                ' matches "True", ignoring case, so "False" or any other text keeps the employee.
                skipEmployeeList = _iniDictionary("[EmployeeSkip]")
            End If

            'Convert the time cards into a more managable list with everything combined
            For Each timeCardItem As TCSummaryHoursByPayCodeItem In timeCardSummary
                'Skip employees based on the personal number in the skip dictionary, this is diffrent the the EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni routine
                If Not skipEmployeeList Is Nothing AndAlso skipEmployeeList.ContainsKey(personSsnudfDict(timeCardItem.PersonID).Key) AndAlso String.Compare(skipEmployeeList(personSsnudfDict(timeCardItem.PersonID).Key).Trim, "True", True) = 0 Then
                    Continue For
                End If

                'Convert straight time
                If timeCardItem.STHours <> 0 Then
                    ' One summary item can give up to two cards: one for straight time at the
                    ' straight rate and one for overtime at the overtime rate.
                    timeCard = New TimeCardClass5560800060(timeCardItem.PersonID, timeCardItem.Strate, timeCardItem.STHours)
                    holdTimeCards.Add(timeCard)
                End If
                'OT Time
                If timeCardItem.OTHours <> 0 Then
                    timeCard = New TimeCardClass5560800060(timeCardItem.PersonID, timeCardItem.Otrate, timeCardItem.OTHours)
                    holdTimeCards.Add(timeCard)
                End If
            Next

            Dim holdDict As New Dictionary(Of String, TimeCardClass5560800060)
            Dim demoCount As Integer

            'Combine the rates into a dictionary for totals
            For Each timeCardItem As TimeCardClass5560800060 In holdTimeCards
                ' In demo mode only the first five split cards are merged, so the result has at
                ' most five entries and fewer when some of them share a key.
                If EtlSharedClass.IsDemo Then
                    Const max As Integer = 5
                    If demoCount = max Then
                        Exit For
                    End If
                End If
                ' The counter goes up for every card, but it is compared only in demo mode.
                demoCount += 1

                ' Cards for the same person at the same rate share a key, so straight time and
                ' overtime merge whenever the two rates are equal.
                Dim compositeKey As String = timeCardItem.ToString()

                If holdDict.ContainsKey(compositeKey) Then
                    ' The first card stored under a key is the one that gets updated. For example,
                    ' two 8-hour cards for person 42 at 15.5 become one card of 16 hours, and the
                    ' key stays "42_15.5".
                    holdDict(compositeKey).Hours += timeCardItem.Hours
                Else
                    ' The first card for a key is stored as the object itself, so later additions
                    ' change that card's Hours.
                    holdDict.Add(compositeKey, timeCardItem)
                End If
            Next

            'Convert back to a BindingList
            Dim retList As New BindingList(Of TimeCardClass5560800060)
            ' The list follows the dictionary's enumeration order, and BuildPayrollOutputFile
            ' sorts the final lines anyway.
            For Each item As KeyValuePair(Of String, TimeCardClass5560800060) In holdDict
                retList.Add(item.Value)
            Next

            Return retList
        End Function
#End Region

    End Class

End Namespace
