' Builds comma-separated extract files for one region and date range, either a payroll summary or
' a general ledger file plus a deposit report file. ProcessExtract picks the path from the usage
' value given to the constructor. The payroll path loads time card summaries, drops those matched
' by INI skip flags, sums hours per school and employee into ZenletoPayrollItem rows, then writes
' them sorted under a header. The ledger path runs ProcessGeneralLedger and then
' ProcessDepositReports; each writes its own file and adds a distinct amount to _glFileKey. The
' INI dictionary is keyed by bracketed section names and supplies paycode groupings and a GL
' account cross-reference.
Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Public Class Center5092671438

        ''' <summary>
        ''' One output row per school and employee, holding hours summed over every matching time
        ''' card summary.
        ''' </summary>
        Private Class ZenletoPayrollItem

            Public Property EmployeeId As Integer
            Public Property EmployeeName As String
            Public Property SchoolCode As String
            Public Property RegularHours As Decimal
            Public Property OvertimeHours As Decimal

            Public Property SickHours As Decimal
            Public Property VacationHours As Decimal
            Public Property HolidayHours As Decimal

            ''' <summary>
            ''' Shadows, not Overrides: the call in PreProcessZenleto uses this version only
            ''' because the variable is typed as ZenletoPayrollItem. Field order must match the
            ''' header written in BuildPayrollOutputFile.
            ''' </summary>
            Public Shadows Function ToString() As String
                ' EmployeeId is not written. Each line ends with a newline, so the strings can be
                ' sorted as whole lines and appended directly.
                Return $"{SchoolCode},{EmployeeName},{RegularHours},{OvertimeHours},{SickHours},{VacationHours},{HolidayHours}{Environment.NewLine}"
            End Function

        End Class

        ReadOnly _filename As String
        ReadOnly _folderName As String
        ''' <summary>
        ''' Built once in the constructor from the trimmed folder and file name, joined with a
        ''' backslash.
        ''' </summary>
        ReadOnly _extractFilePath As String

        ReadOnly _startDate As Date = #1/1/1900#
        ReadOnly _endDate As Date = #1/1/1900#

        ReadOnly _regionId As Integer

        ReadOnly _targetUsage As UsageContent

        ''' <summary>
        ''' The same dictionary object the caller passed, not a copy, keyed by section names that
        ''' include the square brackets.
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Set to 0 before the ledger path. The general ledger step adds 1 and the deposit step
        ''' adds 2, so the total tells which files were written.
        ''' </summary>
        Private _glFileKey As Integer

        ''' <summary>
        ''' Only stores trimmed values. A folder or file name of Nothing makes Trim throw before any
        ''' field is set.
        ''' </summary>
        Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Try
                '' Properties
                _folderName = folder.Trim
                _filename = filename.Trim
                _extractFilePath = $"{_folderName}\{_filename}"

                _startDate = startDate
                _endDate = endDate

                _regionId = regionid

                _iniDictionary = iniDictionary

                _targetUsage = targetUsage

            Catch ex As Exception
                Throw
            End Try
        End Sub


        Public Sub ProcessExtract()
            Try
                If _targetUsage = UsageContent.Payroll Then
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ' Reset so the message reflects only the files written by this call.
                    _glFileKey = 0
                    Try
                        ProcessGeneralLedger()
                        ProcessDepositReports()

                        ' Maps the key total: 0 means neither file, 1 the ledger file only, 2 the
                        ' deposit file only, and 3 both.
                        Dim message = "No General Ledger or Deposit Report records for requested period."
                        If _glFileKey = 1 Then
                            message = "A General Ledger file has been created."
                        ElseIf _glFileKey = 2 Then
                            message = "A Deposit Report  file has been created."
                        ElseIf _glFileKey = 3 Then
                            message = "General Ledger file and Deposit Report file have been created."
                        End If

                        MessageBox.Show(message, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Catch ex As ArgumentException
                        MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    Catch ex As Exception
                        Throw
                    End Try
                Else
                    ' This is outside the inner Try, so no message box appears and the outer Catch
                    ' passes it on to the caller.
                    Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        Private Sub ProcessPayroll()
            Try
                '' Load some general items
                Dim allSchoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
                Dim paycodesDict = Paycodes.LoadPayCodeDictionary()

                '' Load the timecard summaries by paycodes
                Dim summaryByPaycode = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)

                '' Remove any TC from processing determined by the skip flags
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(summaryByPaycode, _iniDictionary)

                If (summaryByPaycode.Count = 0) Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                '' Process the data and save the extractfile
                If FileHelper.SaveDataToFile(BuildPayrollOutputFile(summaryByPaycode, paycodesDict, allSchoolsDict).ToString, _extractFilePath) Then
                    MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reserves about 150 characters per summary row. The header columns must stay in the same
        ''' order as ZenletoPayrollItem.ToString.
        ''' </summary>
        Private Function BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), schoolsDict As Dictionary(Of Integer, School)) As StringBuilder
            '' Init StringBuilder to specified length
            Dim outputDataSb As New StringBuilder(150 * timeCardSummary.Count)

            '' Add the Header line
            outputDataSb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "SchoolCode", "EmployeeName", "ST HRS", "OT Hrs", "Sick Hours", "Vacation Hours", "Holiday Hours", Environment.NewLine)

            PreProcessZenleto(timeCardSummary, paycodesDict, schoolsDict, outputDataSb)

            Return outputDataSb
        End Function

        Private Sub PreProcessZenleto(tcSummaryHoursByPayCodeItems As BindingList(Of TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, PayCode), schoolsDict As Dictionary(Of Integer, School), outputDataSb As StringBuilder)
            '' First combine the dictionary by sumarizing hours by person
            Dim zenletoPayrollDict As New Dictionary(Of String, ZenletoPayrollItem)

            '' Build the object by combining data
            Dim schoolCode As String
            Dim regularHours As Decimal
            Dim overtimeHours As Decimal
            Dim sickHours As Decimal
            Dim vacationHours As Decimal
            Dim holidayHours As Decimal


            '' Pull in Paycodes
            Dim sickHoursDict As Dictionary(Of String, String) = _iniDictionary("[SickHours]")
            Dim vacationHoursDict As Dictionary(Of String, String) = _iniDictionary("[VacationHours]")
            Dim holidayHoursDict As Dictionary(Of String, String) = _iniDictionary("[HolidayHours]")

            For Each tcSummary In tcSummaryHoursByPayCodeItems

                '' Zero out the values
                sickHours = 0
                vacationHours = 0
                holidayHours = 0
                regularHours = 0
                overtimeHours = 0

                ' The paycode name is lowercased before lookup. Matching the INI sections
                ' therefore depends on their keys being lowercase or on those dictionaries'
                ' comparer.
                Dim payCodeName = paycodesDict(tcSummary.Paycode).PayCodeName.ToLower


                '' Get the Employee School
                schoolCode = schoolsDict(tcSummary.SchoolID).Code

                '' Test for slot
                If sickHoursDict.ContainsKey(payCodeName) Then
                    sickHours = tcSummary.STHours + tcSummary.OTHours
                ElseIf vacationHoursDict.ContainsKey(payCodeName) Then
                    vacationHours = tcSummary.STHours + tcSummary.OTHours
                ElseIf holidayHoursDict.ContainsKey(payCodeName) Then
                    holidayHours = tcSummary.STHours + tcSummary.OTHours
                Else
                    regularHours = tcSummary.STHours
                    overtimeHours = tcSummary.OTHours
                End If


                ' The key joins the SchoolID and EmployeeSchoolID, for example "12|345". The same
                ' employee at two schools therefore yields two output lines.
                If zenletoPayrollDict.ContainsKey(tcSummary.SchoolID & "|" & tcSummary.EmployeeSchoolID) Then
                    With zenletoPayrollDict(tcSummary.SchoolID & "|" & tcSummary.EmployeeSchoolID)
                        .SickHours += sickHours
                        .HolidayHours += holidayHours
                        .VacationHours += vacationHours
                        .RegularHours += regularHours
                        .OvertimeHours += overtimeHours
                    End With
                Else
                    '' Get the person
                    Dim names = Split(tcSummary.PersonName, ",")
                    Dim newZenletoPayrollItem As New ZenletoPayrollItem With {.EmployeeId = tcSummary.EmployeeSchoolID, .EmployeeName = names(1).Trim & " " & names(0).Trim, .SchoolCode = schoolCode,
                        .SickHours = sickHours, .HolidayHours = holidayHours, .VacationHours = vacationHours, .RegularHours = regularHours, .OvertimeHours = overtimeHours}

                    zenletoPayrollDict.Add(tcSummary.SchoolID & "|" & tcSummary.EmployeeSchoolID, newZenletoPayrollItem)
                End If
            Next

            '' Get the strings
            Dim dataList = New List(Of String)
            For Each item In zenletoPayrollDict
                ' item.Value is typed ZenletoPayrollItem, so the shadowing ToString that formats
                ' the CSV line is the one called.
                dataList.Add(item.Value.ToString)
            Next

            ' Sorting whole lines orders output by school code, then name, using the default
            ' string comparer. The header is already in the builder, so it stays first.
            dataList.Sort()

            For Each item In dataList
                outputDataSb.Append(item)
            Next
        End Sub


        ''' <summary>
        ''' Groups consecutive journal summary rows into one debit and credit line per region,
        ''' school and account, then writes them to a file prefixed "GL".
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                '' Load the data needed for the output
                Dim glSummaryList = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                If glSummaryList Is Nothing OrElse glSummaryList.Count = 0 Then
                    ' Returns before writing a file or adding to _glFileKey.
                    Return
                End If

                '' Build the output file data
                Dim outputDataSb As New StringBuilder

                ' Holds the account as written to output, possibly replaced by the
                ' cross-reference. lastGlAcctNumberDirect keeps the raw value for the break test.
                Dim lastGlAcctNumber As String = ""

                '' Build an Gl Account Dictionary
                Dim glAccounts As Dictionary(Of String, String)
                ' A missing or empty cross-reference section falls back to an empty dictionary, so
                ' raw account numbers are written unchanged.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAccounts = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glAccounts = New Dictionary(Of String, String)
                End If

                '' Initialize totals
                Dim debitAmount As Decimal = 0.0
                Dim creditAmount As Decimal = 0.0

                Dim lastRegioncode = String.Empty
                Dim lastSchoolCode = String.Empty
                Dim lastGlAcctNumberDirect = String.Empty

                Dim rowsProcessed As Boolean = False
                Dim iRowsExported As Integer = 0

                '' Add the Header Line
                outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, ",")

                For Each gljDetail In glSummaryList
                    ' Control break on the raw account number, compared case-insensitively, or on
                    ' a change of school or region, so rows must arrive grouped by GL account; an
                    ' account that reappears later starts a new output row.
                    If String.IsNullOrEmpty(lastGlAcctNumberDirect) = False AndAlso (String.Compare(gljDetail.GlAccountNumber, lastGlAcctNumberDirect, True) <> 0 OrElse gljDetail.SchoolCode <> lastSchoolCode OrElse gljDetail.RegionCode <> lastRegioncode) Then

                        ' Counts closed groups, including ones later skipped for a zero balance.
                        iRowsExported += 1

                        '' Process Totals
                        If glAccounts.ContainsKey(lastGlAcctNumber.ToLower) Then
                            lastGlAcctNumber = glAccounts(lastGlAcctNumber.ToLower)
                        End If

                        ' Nets a negative side onto the other. Debit 100 and credit -30 become
                        ' debit 130 and credit 0. Debit -50 and credit 20 become credit 70 and
                        ' debit 0. If both are negative, only the credit branch runs.
                        If creditAmount < 0 Then
                            debitAmount += Math.Abs(creditAmount)
                            creditAmount = 0.0
                        ElseIf debitAmount < 0 Then
                            creditAmount += Math.Abs(debitAmount)
                            debitAmount = 0.0
                        End If

                        ' The demo exit happens while the fifth group is closing. That group is
                        ' then written by the block after the loop, so demo output holds at most
                        ' five data rows.
                        If EtlSharedClass.IsDemo AndAlso iRowsExported >= 5 Then Exit For

                        ' Groups that net to zero on both sides produce no line. The format pads
                        ' to 16 integer digits with two decimals, so 130.5 becomes
                        ' "0000000000000130.50".
                        If creditAmount <> 0 OrElse debitAmount <> 0 Then
                            outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", lastRegioncode, lastSchoolCode, lastGlAcctNumber, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine, ",")
                        End If

                        '' Reset the to zero
                        debitAmount = 0.0
                        creditAmount = 0.0
                    End If

                    '' Process the detail
                    lastGlAcctNumber = gljDetail.GlAccountNumber

                    '' Used for Comparison
                    lastGlAcctNumberDirect = gljDetail.GlAccountNumber
                    lastRegioncode = gljDetail.RegionCode
                    lastSchoolCode = gljDetail.SchoolCode

                    ' Any account type other than Debit adds to the credit total.
                    If gljDetail.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitAmount += gljDetail.Amount
                    Else
                        creditAmount += gljDetail.Amount
                    End If

                    rowsProcessed = True
                Next

                '' Assume there was at least 1 row processed on the Data
                If rowsProcessed Then
                    '' Process totals
                    If glAccounts.ContainsKey(lastGlAcctNumber.ToLower) Then
                        lastGlAcctNumber = glAccounts(lastGlAcctNumber.ToLower)
                    End If
                    If creditAmount < 0 Then
                        debitAmount += Math.Abs(creditAmount)
                        creditAmount = 0.0
                    ElseIf debitAmount < 0 Then
                        creditAmount += Math.Abs(debitAmount)
                        debitAmount = 0.0
                    End If

                    '' Save the last record
                    If creditAmount <> 0 OrElse debitAmount <> 0 Then
                        outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", lastRegioncode, lastSchoolCode, lastGlAcctNumber, debitAmount.ToString("#0000000000000000.00"), creditAmount.ToString("#0000000000000000.00"), Environment.NewLine, ",")
                    End If
                End If

                Dim glFilePath = $"{_folderName}\GL{_filename}"
                ' The file is saved with the header even when every group nets to zero, and the
                ' key is incremented whatever SaveDataToFile returns.
                FileHelper.SaveDataToFile(outputDataSb.ToString, glFilePath)

                _glFileKey += 1
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one line per deposit summary row, with no grouping, to a file prefixed "DR".
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                '' Load the data needed for the output
                Dim drSummaryList = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                If drSummaryList Is Nothing OrElse drSummaryList.Count = 0 Then
                    Return
                End If

                '' Build the output file data
                Dim outputDataSb As New StringBuilder(100000)

                Dim newGlAcct As String

                '' Build an Gl Account Dictionary
                Dim glAccounts As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAccounts = _iniDictionary("[GLAcctCrossRef]")
                Else
                    glAccounts = New Dictionary(Of String, String)
                End If

                '' Add the Header Line
                outputDataSb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)

                For Each drDetail In drSummaryList

                    ' The cross-reference is looked up by the lowercased raw account number. An
                    ' account without an entry is written as it stands.
                    If glAccounts.ContainsKey(drDetail.GlAccountNumber.ToLower) Then
                        newGlAcct = glAccounts(drDetail.GlAccountNumber.ToLower)
                    Else
                        newGlAcct = drDetail.GlAccountNumber
                    End If

                    ' The post date uses "dd MMM yyyy", so the month abbreviation follows the
                    ' current culture. Amount and IsTEBatch use default ToString formatting.
                    outputDataSb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", drDetail.RegionCode, drDetail.SchoolCode, newGlAcct, drDetail.PostDate.ToString("dd MMM yyyy"), drDetail.SchoolDepositNumber, drDetail.Amount, drDetail.IsTEBatch, Environment.NewLine)

                Next

                Dim drFilePath = $"{_folderName}\DR{_filename}"
                FileHelper.SaveDataToFile(outputDataSb.ToString, drFilePath)

                ' Adds 2 so that, with the ledger step's 1, ProcessExtract can tell which of the
                ' two files exist.
                _glFileKey += 2
            Catch ex As Exception
                Throw
            End Try
        End Sub
    End Class

End Namespace
