Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
	''' <summary>
	''' All work happens in the full constructor: creating an instance writes the GL file, then the
	''' deposit report, and shows a message.
	''' </summary>
	Friend NotInheritable Class Center2685205385
		Implements IEtl

#Region "Constructor and associated variables"


		''' <summary>
		''' The full file name and path of the requested extract file (General Ledger or Payroll)
		''' </summary>
		Private ReadOnly _filename As String
		Private ReadOnly _folderName As String
		''' <summary>
		''' The start date selected for which to process.
		''' </summary>
		Private ReadOnly _startDate As DateTime = New DateTime(1900, 1, 1)
		''' <summary>
		''' The end date selected for which to process.
		''' </summary>
		Private _endDate As DateTime = New DateTime(1900, 1, 1)
		''' <summary>
		''' The region ID for the Region for which to process.
		''' </summary>
		Private ReadOnly _regionId As Integer
		''' <summary>
		''' A Dictionary object containing the key/value pairs for the entier ini file.
		''' The Key for the dictionary is the Section name OR Section name and Parameter Key separated by a comma.
		''' The value for the section level entry is a dictionary of Parameter key/value pairs
		''' The value for the parameter key entry is the parameter value
		''' </summary>
		Private ReadOnly _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))

		''' <summary>
		''' Used to track which type of files wer created for the GL extract.  
		''' Value = 0 means no files were created.
		''' Value = 1 means only the GL file was created.
		''' Value = 2 means only the Deposit Report file was created.
		''' Value = 3 means both files were created.
		''' </summary>
		Private _glFileKey As Integer

		''' <summary>
		''' Does no processing and leaves the fields at their defaults.
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		''' Constructor used to create instance of extract file for a General LEdger and Deposit Report file
		''' </summary>
		Sub New(ByVal folder As String,
		        ByVal filename As String,
				ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
		        Optional ByVal startDate As DateTime = #1/1/1900#,
		        Optional ByVal endDate As DateTime = #1/1/1900#,
		        Optional ByVal regionid As Integer = 0)

			Try
                _folderName = folder.Trim
                _filename = filename.Trim

			    _folderName = folder.Trim
			    _filename = filename.Trim

			    _startDate = startDate
			    _endDate = endDate
			    _regionId = regionid
				_iniDictionary = iniDictionary

                ' ProcessGeneralLedger adds 1 and ProcessDepositReports adds 2. An exception in
                ' the first stops the second and skips the message.
                _glFileKey = 0
				ProcessGeneralLedger()
				ProcessDepositReports()

				' Each method adds its value whenever it returns, so when both return the total is
				' 3 (1 + 2).
				Dim msg As String = "No files have been created"
				If _glFileKey = 1 Then
					msg = "A General Ledger file has been created."
				ElseIf _glFileKey = 2 Then
					msg = "A Deposit Report  file has been created."
				ElseIf _glFileKey = 3 Then
					msg = "Both General Ledger and Deposit Report files have been created."
				End If
				MessageBox.Show(msg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Catch ex As Exception
				Throw
			End Try
		End Sub

        ''' <summary>
        ''' Totals amounts per run of consecutive rows sharing a trimmed account number, maps each
        ''' total through [GLAcctCrossRef], and sums totals that map to the same account. For a run
        ''' of one type the result is the debit total, or the credit total negated: debit rows 100
        ''' and 50 give 150, credit rows 80 give -80, and credit rows -20 give 20.
        ''' </summary>
        Private Sub ProcessGeneralLedger()
            Try
                'This 'helper' Dictionary object is used to intialize the NON-admit Cash details to their Zalnevel Account Numbers
                'NOTE: We Need to consolodate all of the individual products into a total based on ther sane mapped Zalnevel 
                '	Account Number.

                Dim braviviaGL As New Dictionary(Of String, BraviviaGlItem)

                Dim list As List(Of GLJournalSummaryInfo) = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(Me._regionId, Me._startDate, Me._endDate)

                'Create a Dictionary of Cross Reference Zalnevel GL Account numbers and Bravivia GL account numbers.
                Dim AcctXref As Dictionary(Of String, String)

                ' Account numbers are lowercased before each lookup in this section, and an
                ' account with no entry keeps its own number.
                If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    AcctXref = _iniDictionary("[GLAcctCrossRef]")
                Else
                    AcctXref = New Dictionary(Of String, String)
                End If


                Dim Debit As Decimal = 0.00D
                Dim Credit As Decimal = 0.00D
                Dim AcctNbr As String = String.Empty
                Dim AcctChnc As Boolean = False
                Dim outBal As Decimal

                Dim jeType As Integer

                Dim acctNum As String


                For Each item As Data.GLJournalSummaryInfo In list

                    acctNum = item.GlAccountNumber.Trim


                    ' The first row has no previous account, so nothing is flushed. Account
                    ' numbers compare case-sensitively.
                    If Not String.IsNullOrEmpty(AcctNbr) Then
                        If String.Compare(acctNum, AcctNbr, False) <> 0 Then
                            'Zalnevel Acct No has changed and previous is to be recorded in the List
                            If AcctXref.ContainsKey(AcctNbr.ToLower) Then
                                AcctNbr = AcctXref(AcctNbr.ToLower)
                            End If

                            If Credit < 0 Then

                                Debit += Math.Abs(Credit)
                                Credit = 0.00D
                            ElseIf Debit < 0 Then

                                Credit += Math.Abs(Debit)
                                Debit = 0.00D

                            End If

                            ' jeType is the type of the last row in the run, so it alone picks the
                            ' sign logic.
                            If jeType = -1 Then
                                'Reverse the zalnevel value as the Debit processing needs to be reversed to a Credit processing
                                If Debit > 0 Then
                                    outBal = Debit * -1.00D
                                Else
                                    outBal = Credit
                                End If


                            Else

                                If Credit > 0 Then
                                    outBal = Credit
                                Else
                                    outBal = Debit * -1.00D
                                End If

                            End If

                            ' After this negation a debit total comes out positive and a credit
                            ' total negative.
                            outBal = outBal * -1.00D

                            'Before writing the output line, check to see whether the account is redundant n the dictionary list.
                            'If the current output account number has already been added, get it and add the current to the account before updating the dictionary list.
                            If outBal <> 0.00D Then
                                If braviviaGL.ContainsKey(AcctNbr) Then
                                    'get the existing obkect and add to its amount then update the dictionary list.
                                    braviviaGL(AcctNbr).Amount += outBal

                                Else
                                    'Create a new dictionary Item and add to the Dictionary
                                    Dim glLine As New BraviviaGlItem(AcctNbr, outBal)

                                    braviviaGL.Add(AcctNbr, glLine)

                                End If
                            End If

                            ' Reset so the next run starts from zero; the current row is then
                            ' added below.
                            Debit = 0.00D
                            Credit = 0.00D


                        End If
                    End If

                    jeType = item.GlaccountType
                    AcctNbr = String.Format("{0}", item.GlAccountNumber.Trim)

                    If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        Debit = Debit + item.Amount
                    Else
                        Credit = Credit + item.Amount

                    End If
                    ' This stays False only for an empty list. In that case no final flush happens
                    ' and the GL file is written empty.
                    AcctChnc = True

                Next


                ' Flushes the last run, which the loop never reaches. These steps must stay the
                ' same as the ones inside the loop.
                If AcctChnc Then

                    If AcctXref.ContainsKey(AcctNbr.ToLower) Then
                        AcctNbr = AcctXref(AcctNbr.ToLower)

                    End If

                    If Credit < 0 Then

                        Debit += Math.Abs(Credit)
                        Credit = 0.00D


                    ElseIf Debit < 0 Then

                        Credit += Math.Abs(Debit)
                        Debit = 0.00D

                    End If
                    'Make logic work With both
                    If jeType = -1 Then
                        'Reverse the zalnevel value as the Debit processing needs to be reversed to a Credit processing
                        If Debit > 0 Then
                            outBal = Debit * -1.00D
                        Else
                            outBal = Credit
                        End If

                    Else

                        If Credit > 0 Then
                            outBal = Credit
                        Else
                            outBal = Debit * -1.00D

                        End If

                    End If

                    outBal = outBal * -1.00D

                    'Check that there is an amount (output balance) to add, that the account Number is found in the gl content,
                    ' and if so, get its Content line objct to update the amount.  If he account is NOT found in the GL content,
                    ' Create a new GL Content object for teh Account Number and add to the content.
                    If outBal <> 0.00D Then
                        If braviviaGL.ContainsKey(AcctNbr) Then
                            'get the existing obkect and add to its amount then update the dictionary list.
                            braviviaGL(AcctNbr).Amount += outBal

                        Else
                            'Create a new dictionary Item and add to the Dictionary
                            Dim glLine As New BraviviaGlItem(AcctNbr, outBal)

                            braviviaGL.Add(AcctNbr, glLine)

                        End If
                    End If


                End If

                Dim msgData As New List(Of String)
                For Each gl As KeyValuePair(Of String, BraviviaGlItem) In braviviaGL
                    ' Each line is end date, mapped account and amount. "#0.00" has no grouping,
                    ' so 1234.5 prints as 1234.50 and -80 as -80.00. The short date follows the
                    ' current culture.
                    msgData.Add($"{Me._endDate.ToShortDateString},{gl.Key},{gl.Value.Amount.ToString("#0.00")}")
                Next

                ' Every line starts with the same date, so this sorts by account text.
                msgData.Sort()

                Dim sb As New Text.StringBuilder(msgData.Count * 150)
                For Each d As String In msgData
                    sb.AppendFormat(d & Environment.NewLine)

                Next

                ' Save the GL content to file
                Dim fnGLFile As String = $"{_folderName}\GL{_filename}"
                ' The GL file is the given name prefixed with GL in the same folder. The key is
                ' raised whatever the save returns.
                FileHelper.SaveDataToFile(sb.ToString, fnGLFile)

                Me._glFileKey += 1

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Writes a header row and one row per deposit item, mapping the account through
        ''' [GLAcctCrossRef] like the GL file.
        ''' </summary>
        Private Sub ProcessDepositReports()
            Try

                Dim list As List(Of GLDepositReportSummaryInfo) = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(Me._regionId, Me._startDate, Me._endDate)

                Dim sbData As New Text.StringBuilder(100000)

                Dim AcctXref As Dictionary(Of String, String)
                Dim actNbr As String

				If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
					AcctXref = _iniDictionary("[GLAcctCrossRef]")
                Else
                    AcctXref = New Dictionary(Of String, String)
                End If

                Dim n As Integer = 0

                sbData.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)
                For Each depositItem As GLDepositReportSummaryInfo In list

                    n += 1
                    ' Here the account number is lowercased but not trimmed before the lookup.
                    If AcctXref.ContainsKey(depositItem.GlAccountNumber.ToLower) Then
                        actNbr = AcctXref(depositItem.GlAccountNumber.ToLower)
                    Else
                        actNbr = depositItem.GlAccountNumber
                    End If

                    ' The post date uses the current culture's month abbreviation. Amount and
                    ' IsTEBatch use their default text forms, so the flag prints as True or False.
                    sbData.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}",
                                        depositItem.RegionCode,
                                        depositItem.SchoolCode,
                                        actNbr,
                                        depositItem.PostDate.ToString("dd MMM yyyy"),
                                        depositItem.SchoolDepositNumber,
                                        depositItem.Amount,
                                        depositItem.IsTEBatch,
                                        Environment.NewLine)

                    ' In demo mode only the first five deposit rows are written; n counts rows
                    ' already appended.
                    If EtlSharedClass.IsDemo Then
                        If n >= 5 Then
                            Exit For
                        End If
                    End If

                Next

                ' Prefixed DR, so it sits beside the GL file under the same base name.
                Dim fnDepositReportFile As String = $"{_folderName}\DR{_filename}"

                FileHelper.SaveDataToFile(sbData.ToString, fnDepositReportFile)

                Me._glFileKey += 2

            Catch ex As Exception
                Throw
            End Try

        End Sub


#End Region


#Region "Public Classes"

        ''' <summary>
        ''' Amount is settable so totals mapped to the same account accumulate in place. Account
        ''' matches the dictionary key it is stored under.
        ''' </summary>
        Public Class BraviviaGlItem

            Public Property Account As String
            Public Property Amount As Decimal

            Public Sub New()
            End Sub

            Public Sub New(acct As String, amt As Decimal)
                Account = acct
                Amount = amt
            End Sub

        End Class

#End Region

	End Class

End Namespace
