' Builds two CSV exports for one region and date range as soon as the object is constructed: a
' general ledger file that nets journal summary amounts into one line per GL account, and a
' deposit report file with one line per deposit summary row. The constructor stores the folder,
' file name, INI sections, dates and region, then runs ProcessGeneralLedger before
' ProcessDepositReports. Both methods map account numbers through the same [GLAcctCrossRef] INI
' section. Each adds its own value to _glFileKey after saving, and the constructor turns that sum
' into a completion message. Any failure is rethrown, so the message appears only when both steps
' finish.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports CorporateV10.BusinessLayer.Interfaces
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Namespace BusinessLayer.Center
    ''' <summary>
    ''' GL file export is created by selecting items from the GL_JOURNAL_SUMMARY and GL_DEPOSITREPORT_SUMMARY tables from Central.
    ''' The GL_JOURNAL_SUMMARY table contains cost information posted by users in GL_JOURNAL under the Accounting module. 
    ''' The inclusive dates along with the post date determine what records are exported.
    ''' The GL_DEPOSITREPORT_SUMMARY table contains transactional Enterprise information for schools. The inclusive date range
    ''' along with the processing date of the deposit report determine what records are exported.
    ''' </summary>
    Friend NotInheritable Class Center7575095244
        Implements IEtl

        Private ReadOnly _regionId As Integer
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' INI contents keyed by bracketed section name, then by entry key; only [GLAcctCrossRef]
        ''' is read, and it is looked up with lowercased account numbers.
        ''' </summary>
        Private ReadOnly _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
        ''' <summary>
        ''' The 1/1/1900 defaults are always replaced in the constructor, whose optional date
        ''' parameters default to the same value.
        ''' </summary>
        Private ReadOnly _startDate As Date = #1/1/1900#
        Private _endDate As Date = #1/1/1900#
        ''' <summary>
        ''' Sum of completed exports: the GL step adds 1 and the deposit step adds 2, so 3 means
        ''' both files were saved.
        ''' </summary>
        Private _glFileKey As Integer
        ''' <summary>
        ''' Appended directly to unmapped GL accounts before dashes become commas, so it adds more
        ''' CSV fields; for example 4000-10 becomes 4000,10YOUTH,1,NA.
        ''' </summary>
        Private Const GL_ACCOUNT_END As String = "YOUTH,1,NA"
        ''' <summary>
        ''' Dash-separated suffix added to every deposit report GL number, mapped or not, so the
        ''' account stays in a single CSV column.
        ''' </summary>
        Private Const DR_GL_ACCOUNT_END As String = "YOUTH-1-NA"
        Sub New(folder As String,
                filename As String,
                ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                Optional startDate As Date = #1/1/1900#,
                Optional endDate As Date = #1/1/1900#,
                Optional regionid As Integer = 0)
            Try
                ' Trim is called on both arguments, so a Nothing folder or filename throws here
                ' before anything is exported.
                _folderName = folder.Trim
                _filename = filename.Trim
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
                _glFileKey = 0
                ' The GL file is written first; if it throws, the deposit report is never
                ' attempted.
                ProcessGeneralLedger()
                ProcessDepositReports()

                Dim msg = "No files have been created"
                If _glFileKey = 1 Then
                    msg = "A General Ledger file has been created."
                ElseIf _glFileKey = 2 Then
                    msg = "A Deposit Report  file has been created."
                ElseIf _glFileKey = 3 Then
                    msg = "Both General Ledger and Deposit Report files have been created."
                End If
                MessageBox.Show(msg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                ' Rethrowing keeps the original stack trace, and no message box is shown after a
                ' failure.
                Throw
            End Try

        End Sub
        'This procedure creates a GL(csv) file that exports data from GL_JOURNAL_SUMMARY.
        'The lines are sorted by GL Account Number.

        'F1=GL Acct Number
        'F2=Source File Name
        'F3=Date Function
        'F4=ENDDATE
        'F5=Amount
        'F6=MONTH
        Private Sub ProcessGeneralLedger()
            Try
                ' A line is written each time the account number differs from the previous record,
                ' so there is one line per account only when the collection returns each account's
                ' records together.
                Dim arGlSummary As List(Of GLJournalSummaryInfo) = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId,
                                                                                                                                            _startDate,
                                                                                                                                            _endDate)
                Dim arLines As New List(Of String)
                Dim s As New StringBuilder(100000)
                Dim GlAccount As String
                Const fieldSeparator As String = ","
                'Load the mapped GL AccountNunbers from the INI file
                'change the dash on the acct to a comma otherwise it is a minus sign.
                Dim glAcctMap = If(_iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0,
                                   _iniDictionary("[GLAcctCrossRef]"),
                                   New Dictionary(Of String, String))
                ' Running totals for the current account, reset after each line is written.
                Dim creditTotal As Decimal = 0
                Dim debitTotal As Decimal = 0
                Dim glaccount_prev As String = String.Empty
                ' Type of the last record read for the current account; it decides which side of
                ' the totals becomes the net.
                Dim GlAccountTypePrev As Integer
                Dim net As Decimal
                ' Set once any record is read, so an empty result skips the trailing line but
                ' still saves an empty file.
                Dim firstRow As Boolean = False

                For Each rec As GLJournalSummaryInfo In arGlSummary
                    GlAccount = rec.GlAccountNumber
                    ' An empty previous account means this is the first record, so there is no
                    ' finished group to write yet.
                    If Not String.IsNullOrEmpty(glaccount_prev) Then
                        If String.Compare(GlAccount, glaccount_prev) <> 0 Then
                            'Write out summary carried forward
                            'Find the mapped GL AccountNunber from the INI file
                            If glAcctMap.ContainsKey(glaccount_prev.ToLower) Then
                                glaccount_prev = glAcctMap(glaccount_prev.ToLower)
                            Else
                                glaccount_prev &= GL_ACCOUNT_END
                                glaccount_prev = glaccount_prev.Replace("-", fieldSeparator)
                            End If
                            ' A negative side is moved to the other side as a positive amount; for
                            ' example credit -30 and debit 100 become credit 0 and debit 130.
                            If creditTotal < 0 Then
                                debitTotal += Math.Abs(creditTotal)
                                creditTotal = 0
                            ElseIf debitTotal < 0 Then
                                creditTotal += Math.Abs(debitTotal)
                                debitTotal = 0
                            End If
                            ' Only one side feeds the net. For type -1 a positive debit is
                            ' negated, otherwise credit is used; for other types a positive credit
                            ' is used, otherwise the negated debit. For example, type 1 with
                            ' credit 150 and debit 40 gives 150, then -150.00 after the flip
                            ' below.
                            If GlAccountTypePrev = -1 Then
                                If debitTotal > 0 Then
                                    net = debitTotal * -1
                                Else
                                    net = creditTotal
                                End If
                            Else
                                If creditTotal > 0 Then
                                    net = creditTotal
                                Else
                                    net = debitTotal * -1
                                End If
                            End If
                            net = net * -1
                            ' An account whose totals are both zero produces no line.
                            If creditTotal <> 0 OrElse debitTotal <> 0 Then
                                ' Columns are account, fixed source name, today's date, end date,
                                ' net with two decimals and end month; each entry carries its own
                                ' newline so the sorted list can be appended directly.
                                arLines.Add(String.Format("{0},{1},{2},{3},{4},{5}{6}",
                                                          glaccount_prev,
                                                          "Zalnevel Receipts",
                                                          Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture),
                                                          _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture),
                                                          net.ToString("#0.00"),
                                                          _endDate.Month,
                                                          System.Environment.NewLine))
                            End If
                            'Reset Totals, set previous 
                            debitTotal = 0
                            creditTotal = 0
                        End If
                    End If
                    ' Updated after the break check so the line just written described the
                    ' finished group, not this record.
                    GlAccountTypePrev = rec.GlaccountType
                    glaccount_prev = GlAccount
                    ' Amounts are added as stored; only the record's type picks the side, and a
                    ' negative amount is corrected at write time.
                    If rec.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debitTotal += rec.Amount
                    Else
                        creditTotal += rec.Amount
                    End If
                    firstRow = True

                Next
                'Write out last summary
                If firstRow Then
                    'Find the mapped GL AccountNunber from the INI file
                    If glAcctMap.ContainsKey(glaccount_prev.ToLower) Then
                        glaccount_prev = glAcctMap(glaccount_prev.ToLower)
                    Else
                        glaccount_prev &= GL_ACCOUNT_END
                        glaccount_prev = glaccount_prev.Replace("-", fieldSeparator)
                    End If
                    If creditTotal < 0 Then
                        debitTotal += Math.Abs(creditTotal)
                        creditTotal = 0
                    ElseIf debitTotal < 0 Then
                        creditTotal += Math.Abs(debitTotal)
                        debitTotal = 0
                    End If
                    If GlAccountTypePrev = -1 Then
                        If debitTotal > 0 Then
                            net = debitTotal * -1
                        Else
                            net = creditTotal
                        End If
                    Else
                        If creditTotal > 0 Then
                            net = creditTotal
                        Else
                            net = debitTotal * -1
                        End If
                    End If
                    net = net * -1
                    If creditTotal <> 0 OrElse debitTotal <> 0 Then
                        arLines.Add(String.Format("{0},{1},{2},{3},{4},{5}{6}",
                                          glaccount_prev,
                                          "Zalnevel Receipts",
                                          Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture),
                                          _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture),
                                          net.ToString("#0.00"),
                                          _endDate.Month,
                                          System.Environment.NewLine))
                    End If
                End If
                ' Sorting whole lines orders them by their leading account text using the default
                ' string comparer.
                arLines.Sort()
                For Each str As String In arLines
                    s.Append(str)
                Next
                ' The GL prefix is added to the given file name inside the target folder; the
                ' deposit report uses DR the same way.
                Dim DestinationPath = $"{_folderName}\GL{_filename}"
                FileHelper.SaveDataToFile(s.ToString, DestinationPath)
                ' Reached only after the file is saved, since any error is rethrown above.
                _glFileKey += 1
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Creates a Deposit Report CSV file that exports data from GL_DEPOSITREPORT_SUMMARY.
        '''  </summary>
        Private Sub ProcessDepositReports()
            Try
                ' Every row is written on its own, with no grouping or netting, unlike the GL
                ' export.
                Dim arGlSummary As List(Of GLDepositReportSummaryInfo) = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim s As New StringBuilder(100000)
                Dim GlAccount As String
                'Load the mapped GL AccountNunbers from the INI file
                Dim glAcctMap = If(_iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0,
                                   _iniDictionary("[GLAcctCrossRef]"),
                                   New Dictionary(Of String, String))
                Dim n As Integer = 0

                ' Header row naming the seven columns, written even when there are no records.
                s.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}",
                               "Region Code", 'F1
                               "School Code", 'F2
                               "GL Number", 'F3
                               "Post Date", 'F4
                               "Deposit Number", 'F5
                               "Amount", 'F6
                               "TE Batch", 'F7
                               System.Environment.NewLine)
                For Each rec As GLDepositReportSummaryInfo In arGlSummary
                    n += 1
                    ' The mapped value replaces the account number, but the suffix is appended in
                    ' both cases and dashes are left unchanged.
                    If glAcctMap.ContainsKey(rec.GlAccountNumber.ToLower) Then
                        GlAccount = glAcctMap(rec.GlAccountNumber.ToLower)
                    Else
                        GlAccount = rec.GlAccountNumber
                    End If
                    s.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}",
                                   rec.RegionCode, 'F1
                                   rec.SchoolCode, 'F2
                                   GlAccount & DR_GL_ACCOUNT_END, 'F3  
                                   rec.PostDate.ToString("dd MMM yyyy"), 'F4  
                                   rec.SchoolDepositNumber, 'F5
                                   rec.Amount,  'F6
                                   rec.IsTEBatch, 'F7
                                   System.Environment.NewLine)
                    ' n is incremented before this check, so demo mode writes the header plus five
                    ' data rows.
                    If EtlSharedClass.IsDemo AndAlso n >= 5 Then Exit For 'Keep demo data size more manageable.
                Next
                Dim DestinationPath = $"{_folderName}\DR{_filename}"
                FileHelper.SaveDataToFile(s.ToString, DestinationPath)

                ' Adds 2 so that a total of 3 shows both exports completed.
                _glFileKey += 2
            Catch ex As Exception
                Throw
            End Try
        End Sub


    End Class

End Namespace
