' Builds two comma-separated extract files for one region and date range: a netted general ledger
' summary and a per-record deposit report. ProcessExtract runs the ledger step and then the
' deposit step. Each step adds its own value to _glFileKey (1 and 2), and the sum chooses the
' completion message. Both steps translate account numbers through the "[GLAcctCrossRef]" section
' of the shared settings dictionary, using lowercased keys. The ledger step also moves the posting
' limit forward once its file is saved.
Imports System.Text
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    Public Class Center1041000042

#Region "Constructor"

        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        ''' <summary>
        ''' The 1900 initialisers on the dates and the dictionary are always replaced by the
        ''' constructor, so the constructor's arguments decide these values.
        ''' </summary>
        Private ReadOnly _startDate As Date = New Date(1900, 1, 1)
        Private ReadOnly _endDate As Date = New Date(1900, 1, 1)
        Private ReadOnly _regionId As Integer
        Private ReadOnly _description As String

        ''' <summary>
        ''' Bit-style result flag: 1 means the ledger file was written and 2 means the deposit file
        ''' was written, so 3 means both.
        ''' </summary>
        Private _glFileKey As Integer

        Private ReadOnly _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' The settings dictionary is kept by reference, so sections read later reflect whatever
        ''' the caller holds at that time. Passing a null folder or filename makes Trim throw, and
        ''' the exception is rethrown.
        ''' </summary>
        Public Sub New(folder As String, filename As String, description As String, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
            Try
                _description = description
                _folderName = folder.Trim()
                _filename = filename.Trim()
                _startDate = startDate
                _endDate = endDate
                _regionId = regionid
                _iniDictionary = iniDictionary
            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

#Region "Public Methods"

        Public Sub ProcessExtract()
            Try
                ' Resetting here lets the same instance be run again without counting files from
                ' an earlier run.
                _glFileKey = 0
                ProcessGeneralLedger()
                ProcessDepositReports()
                Dim msg As String = "No files have been created"
                If _glFileKey = 1 Then
                    msg = "A General Ledger file has been created."
                ElseIf _glFileKey = 2 Then
                    msg = "A Deposit Report  file has been created."
                ElseIf _glFileKey = 3 Then
                    msg = "Both General Ledger and Deposit Report files have been created."
                End If
                MessageBox.Show(msg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch argEx As ArgumentException
                MessageBox.Show(argEx.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

#Region "Private methods"

        Private Sub ProcessGeneralLedger()
            Try
                ' Records are grouped in the order they are returned, so that order decides which
                ' rows merge.
                Dim allData As List(Of Data.GLJournalSummaryInfo) = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
                ' Finished lines keyed by school code, so output can be regrouped and sorted by
                ' school before writing.
                Dim returnList As New Dictionary(Of String, List(Of String))
                Dim schoolCodes As New List(Of String)
                Dim sb As New StringBuilder(100000)
                ' Holds the raw account number of the group being built, and is swapped for its
                ' cross-reference value only when the group closes.
                Dim glAccountNumberForCredits As String = ""


                Dim currentDictionary As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    currentDictionary = _iniDictionary("[GLAcctCrossRef]")
                Else
                    currentDictionary = New Dictionary(Of String, String)
                End If

                Dim debit As Decimal = 0
                Dim credit As Decimal = 0

                Dim schoolCode As String = String.Empty
                Dim tmpGlNumber As String = String.Empty
                Dim hasRecords As Boolean = False
                Dim cntr As Integer = 0

                sb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Account", "SubAcct", "Ref", "Date", "Description", "Debits", "Credits", Environment.NewLine)

                ' Consecutive records with the same account number, compared case-insensitively,
                ' and the same school code form one group. The input must therefore arrive ordered
                ' by account, or one account yields several lines.
                For Each gl In allData
                    ' The empty check skips the first record, which has no open group to close. A
                    ' record with an empty account number leaves tmpGlNumber empty, so the next
                    ' record joins its totals without closing a group.
                    If String.IsNullOrEmpty(tmpGlNumber) = False AndAlso (String.Compare(gl.GlAccountNumber, tmpGlNumber, True) <> 0 OrElse gl.SchoolCode <> schoolCode) Then
                        ' Counts every closed group, including groups whose totals are zero and
                        ' are not written.
                        cntr += 1
                        'record is completed - add it to the list - but only if credits or debits have a dollar amount
                        If currentDictionary.ContainsKey(glAccountNumberForCredits.ToLower()) Then
                            glAccountNumberForCredits = currentDictionary.Item(glAccountNumberForCredits.ToLower())
                        End If

                        'Change so before writing the record all credits are positive and debits negative
                        If credit < 0 Then
                            debit += Math.Abs(credit)
                            credit = 0
                        ElseIf debit < 0 Then
                            credit += Math.Abs(debit)
                            debit = 0
                        End If

                        ' The demo stops on closing the fifth group, before that group is written.
                        ' The block after the loop then writes it, because its totals are still
                        ' held, so a demo run yields at most five lines.
                        If EtlSharedClass.IsDemo AndAlso cntr >= 5 Then Exit For
                        If credit <> 0 OrElse debit <> 0 Then
                            If schoolCodes.Contains(schoolCode) = False Then
                                schoolCodes.Add(schoolCode)
                            End If


                            ' IIf returns Object, hence the ToString. The "#0.00" format always
                            ' gives two decimals, e.g. 1234.5 becomes "1234.50", and a zero side
                            ' becomes an empty column.
                            Dim cAmount As String = IIf(credit <> 0, credit.ToString("#0.00"), "").ToString()
                            Dim dAmount As String = IIf(debit <> 0, debit.ToString("#0.00"), "").ToString()
                            If returnList.ContainsKey(schoolCode) = True Then
                                ' The Debits column receives the debit total and the Credits
                                ' column the credit total. Every line is dated with the range end
                                ' date in the current culture's short format.
                                returnList.Item(schoolCode).Add(String.Format("{0},{1},{2},{3},{4},{5},{6}{7}", glAccountNumberForCredits, schoolCode, "", _endDate.ToShortDateString, _description, dAmount, cAmount, Environment.NewLine))
                            Else
                                Dim strList As New List(Of String)
                                strList.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}{7}", glAccountNumberForCredits, schoolCode, "", _endDate.ToShortDateString, _description, dAmount, cAmount, Environment.NewLine))
                                returnList.Add(schoolCode, strList)
                            End If
                        End If

                        ' Clears the totals so the record that triggered the close starts a fresh
                        ' group.
                        debit = 0.0
                        credit = 0.0
                    End If

                    glAccountNumberForCredits = gl.GlAccountNumber 'replaced gl.Name by Account number
                    tmpGlNumber = gl.GlAccountNumber
                    ' A group is filed under the school code of its records.
                    schoolCode = gl.SchoolCode

                    ' Type -1 marks a debit; every other type adds to credits.
                    If gl.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debit += gl.Amount
                    Else
                        credit += gl.Amount
                    End If
                    hasRecords = True
                Next

                ' Writes the final group, which the loop never closes itself; this also covers the
                ' group held after a demo exit. The steps repeat the close logic above, so changes
                ' there must be made in both places.
                If hasRecords = True Then
                    'record is completed - add it to the list - but only if credits or debits have a dollar amount
                    If currentDictionary.ContainsKey(glAccountNumberForCredits.ToLower()) Then
                        glAccountNumberForCredits = currentDictionary.Item(glAccountNumberForCredits.ToLower())
                    End If

                    'Change so before writing the record all credits are positive and debits negative
                    If credit < 0 Then
                        debit += Math.Abs(credit)
                        credit = 0
                    ElseIf debit < 0 Then
                        credit += Math.Abs(debit)
                        debit = 0
                    End If
                    If credit <> 0 OrElse debit <> 0 Then
                        If schoolCodes.Contains(schoolCode) = False Then
                            schoolCodes.Add(schoolCode)
                        End If


                        Dim cAmount As String = IIf(credit <> 0, credit.ToString("#0.00"), "").ToString()
                        Dim dAmount As String = IIf(debit <> 0, debit.ToString("#0.00"), "").ToString()
                        If returnList.ContainsKey(schoolCode) = True Then
                            returnList.Item(schoolCode).Add(String.Format("{0},{1},{2},{3},{4},{5},{6}{7}", glAccountNumberForCredits, schoolCode, "", _endDate.ToShortDateString, _description, dAmount, cAmount, Environment.NewLine))
                        Else
                            Dim strList As New List(Of String)
                            strList.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}{7}", glAccountNumberForCredits, schoolCode, "", _endDate.ToShortDateString, _description, dAmount, cAmount, Environment.NewLine))
                            returnList.Add(schoolCode, strList)
                        End If
                    End If

                End If

                '-----------------------------------------------------------------------------------------------
                schoolCodes.Sort()
                ' Schools are output in ascending order. Within a school, whole lines are sorted
                ' as text, and since each line starts with the account, "1000" sorts before "200".
                For Each sc In schoolCodes
                    ' Every code in schoolCodes was added together with its returnList entry, so
                    ' this check always passes here.
                    If returnList.ContainsKey(sc) Then
                        returnList(sc).Sort()

                        For Each item In returnList(sc)
                            sb.Append(item)
                        Next
                    End If
                Next
                '-----------------------------------------------------------------------------------------------
                Dim tmpstr = String.Format("{0}\GL{1}", _folderName, _filename)
                ' The file is saved even when no records were found, in which case it holds only
                ' the header row.
                FileHelper.SaveDataToFile(sb.ToString(), tmpstr)
                ' The posting limit moves to the day after the end date, and only after the save
                ' succeeds, so a failed save leaves the limit unchanged.
                EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
                _glFileKey += 1
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes one line per returned record in its original order, with no grouping, netting or
        ''' sorting.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try
                Dim allData As List(Of Data.GLDepositReportSummaryInfo) = Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
                Dim sb As New StringBuilder(100000)


                Dim dictionaryToUse As Dictionary(Of String, String)
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    dictionaryToUse = _iniDictionary("[GLAcctCrossRef]")
                Else
                    dictionaryToUse = New Dictionary(Of String, String)
                End If

                Dim glAccountNumberForCredits As String

                sb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)

                For Each gl In allData
                    ' Uses the same lowercased cross-reference lookup as the ledger step, falling
                    ' back to the raw account number.
                    If dictionaryToUse.ContainsKey(gl.GlAccountNumber.ToLower()) Then
                        glAccountNumberForCredits = dictionaryToUse.Item(gl.GlAccountNumber.ToLower())
                    Else
                        glAccountNumberForCredits = gl.GlAccountNumber
                    End If

                    ' The post date uses the current culture's month abbreviation, and the amount
                    ' uses its default text form, so the decimal count is not fixed here.
                    sb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", gl.RegionCode, gl.SchoolCode, glAccountNumberForCredits, gl.PostDate.ToString("dd MMM yyyy"), gl.SchoolDepositNumber, gl.Amount, gl.IsTEBatch, Environment.NewLine)

                Next
                Dim tmpstr = String.Format("{0}\DR{1}", _folderName, _filename)
                FileHelper.SaveDataToFile(sb.ToString(), tmpstr)

                ' Added after the ledger step's 1, so a full run ends with 3.
                _glFileKey += 2
            Catch ex As Exception
                Throw
            End Try
        End Sub

#End Region

    End Class
End Namespace
