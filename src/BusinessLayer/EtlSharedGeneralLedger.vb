' Reads general-ledger summary rows and deposit-report rows for one region and date range, and
' writes each set as comma-separated text with a header row to its own file under folderName. Both
' routines map GL account numbers through the optional "[GLAcctCrossRef]" section of the ini
' dictionary. ProcessGeneralLedger nets adjacent rows into one line per account, while
' ProcessDepositReports writes every record as it comes. In demo mode both cap the number of rows.
' Each routine raises the caller's glFileKey only after its file is saved: by 1 for the ledger and
' by 2 for the deposit report.
Imports System.Text
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer
Public Class EtlSharedGeneralLedger


	''' <summary>
	''' Writes one row per run of consecutive records with the same GL account number, compared
	''' case-insensitively, and the same region and school codes. Only adjacent records are merged,
	''' so an account that appears again later in the collection gets a second row.
	''' </summary>
	Public Shared Sub ProcessGeneralLedger(ByVal regionId As Integer, _
												 ByVal startDate As Date, ByVal endDate As Date, _
												 ByVal iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), _
												 ByVal folderName As String, ByVal fileName As String, _
												 ByRef glFileKey As Integer)

		Try

			Dim glJournalSummaryInfoCollection As List(Of GLJournalSummaryInfo) = _
				Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation( _
					regionId, startDate, endDate)

			' The initial capacity of one million characters is only a starting size; the builder
			' grows past it when needed.
			Dim sbGeneralLedger As New StringBuilder(1000000)

			Dim glAcctCrossRefDict As Dictionary(Of String, String)

			' Lookups use the lower-cased account number, so a key stored with capitals is found
			' only if the section's dictionary compares keys without regard to case.
			If (iniDictionary.ContainsKey("[GLAcctCrossRef]")) AndAlso (iniDictionary("[GLAcctCrossRef]").Count > 0) Then
				glAcctCrossRefDict = iniDictionary("[GLAcctCrossRef]")
			Else
				glAcctCrossRefDict = New Dictionary(Of String, String)
			End If

			' These are Decimal despite the prefix; they hold the signed totals of the run that
			' has not been written yet.
			Dim dblDebits As Decimal = 0.0
			Dim dblCredits As Decimal = 0.0

			' These hold the previous record's values. An empty account number means no run is
			' pending, which is how the first record is recognised.
			Dim strRegionCode As String = String.Empty
			Dim strSchoolCode As String = String.Empty
			Dim strAccountNumber As String = String.Empty
			Dim strDescription As String = String.Empty

			Dim recordsExported As Boolean = False

			Dim recordCounter As Integer

			sbGeneralLedger.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{6}{5}{7}", _
										 "Region Code", "School Code", "GL Number", _
										 "Description", "Debits", "Credits", _
										 ",", Environment.NewLine)

			For Each glRecord As GLJournalSummaryInfo In glJournalSummaryInfoCollection

				If String.IsNullOrEmpty(strAccountNumber) = False Then

					If String.Compare(glRecord.GlAccountNumber, strAccountNumber, True) <> 0 OrElse glRecord.SchoolCode <> strSchoolCode OrElse glRecord.RegionCode <> strRegionCode Then

						If glAcctCrossRefDict.ContainsKey(strAccountNumber.ToLower) Then
							strAccountNumber = glAcctCrossRefDict(strAccountNumber.ToLower)
						End If

						' A negative side is moved to the other side as a positive amount: debits
						' 50 and credits -20 become debits 70 and credits 0.
						If dblCredits < 0 Then
							dblDebits += Math.Abs(dblCredits)
							dblCredits = 0
						ElseIf dblDebits < 0 Then
							dblCredits += Math.Abs(dblDebits)
							dblDebits = 0
						End If

						' Runs are counted even when they total zero. Exit For leaves the third
						' run pending, and the block after the loop still writes it, so demo
						' output holds at most three data rows.
						recordCounter += 1
						If EtlSharedClass.IsDemo AndAlso (recordCounter > 2) Then Exit For

						If (dblCredits <> 0) OrElse (dblDebits <> 0) Then
							' Amounts are zero-padded to at least 16 integer digits, so 1234.5 is
							' written as 0000000000001234.50.
							sbGeneralLedger.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{6}{5}{7}", _
														 strRegionCode, strSchoolCode, strAccountNumber, FileHelper.CsvField(strDescription), _
														 dblDebits.ToString("#0000000000000000.00"), _
														 dblCredits.ToString("#0000000000000000.00"), _
														 ",", Environment.NewLine)
						End If

						dblDebits = 0.0
						dblCredits = 0.0

					End If

				End If

				' The current record starts or extends the pending run. Because the description is
				' reassigned for each record, a row shows the description of the last record in
				' its run.
				strAccountNumber = glRecord.GlAccountNumber
				strDescription = glRecord.GlDescription.Trim
				strRegionCode = glRecord.RegionCode
				strSchoolCode = glRecord.SchoolCode

				' Any type other than Debit counts as a credit, and amounts are added with their
				' sign.
				If glRecord.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
					dblDebits += glRecord.Amount
				Else
					dblCredits += glRecord.Amount
				End If

				recordsExported = True

			Next

			' The loop writes an account only when the account number, school or region changes, so
			' the last account is written here. An empty collection produces a file with only the header.
			If recordsExported Then

				If glAcctCrossRefDict.ContainsKey(strAccountNumber.ToLower) Then
					strAccountNumber = glAcctCrossRefDict(strAccountNumber.ToLower)
				End If

				If dblCredits < 0 Then
					dblDebits += Math.Abs(dblCredits)
					dblCredits = 0
				ElseIf dblDebits < 0 Then
					dblCredits += Math.Abs(dblDebits)
					dblDebits = 0
				End If

				If (dblCredits <> 0) OrElse (dblDebits <> 0) Then
					sbGeneralLedger.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{6}{5}{7}", _
												 strRegionCode, strSchoolCode, strAccountNumber, FileHelper.CsvField(strDescription), _
												 dblDebits.ToString("#0000000000000000.00"), _
												 dblCredits.ToString("#0000000000000000.00"), _
												 ",", Environment.NewLine)
				End If

			End If

			' A folder "out" and file name "x.csv" give "out\GLx.csv".
			Dim strFileName As String = String.Format("{0}\GL{1}", folderName, fileName)

			FileHelper.SaveDataToFile(sbGeneralLedger.ToString, strFileName)

			glFileKey += 1

		Catch ex As Exception
			' Rethrows with the original stack trace, so the counter and file are left as they
			' were at the failure.
			Throw
		Finally
		End Try

	End Sub


	''' <summary>
	''' Writes one row per deposit record, with no grouping or netting, to a file prefixed "DR".
	''' </summary>
	Public Shared Sub ProcessDepositReports(ByVal regionId As Integer, _
												 ByVal startDate As Date, ByVal endDate As Date, _
												 ByVal iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), _
												 ByVal folderName As String, ByVal fileName As String, _
												 ByRef glFileKey As Integer)

		Dim glAccountNumber As String

		Try

			Dim glDepositReportSummaryInfoCollection As List(Of GLDepositReportSummaryInfo) = _
				Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation( _
					regionId, startDate, endDate)

			Dim sbGeneralLedger As New StringBuilder(1000000)

			Dim glAcctCrossRefDict As Dictionary(Of String, String)

			Dim recordCounter As Integer

			If (iniDictionary.ContainsKey("[GLAcctCrossRef]")) AndAlso (iniDictionary("[GLAcctCrossRef]").Count > 0) Then
				glAcctCrossRefDict = iniDictionary("[GLAcctCrossRef]")
			Else
				glAcctCrossRefDict = New Dictionary(Of String, String)
			End If

			sbGeneralLedger.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{8}{7}{9}", _
										 "Region Code", "School Code", "GL Number", _
										 "Description", "Post Date", "Deposit Number", _
										 "Amount", "TE Batch", ",", Environment.NewLine)

			For Each glDepositReportRecord As GLDepositReportSummaryInfo In glDepositReportSummaryInfoCollection

				recordCounter += 1

				' The counter is raised before the check, so demo mode writes at most three data
				' rows.
				If EtlSharedClass.IsDemo And (recordCounter > 3) Then Exit For

				glAccountNumber = glDepositReportRecord.GlAccountNumber

				' When the section has no entry for an account, the raw number is kept.
				If glAcctCrossRefDict.ContainsKey(glDepositReportRecord.GlAccountNumber.ToLower) Then
					glAccountNumber = glAcctCrossRefDict(glDepositReportRecord.GlAccountNumber.ToLower)
				End If

				' The post date uses the current culture's month abbreviation. Amount takes its
				' default formatting, unlike the padded amounts in the GL file.
				sbGeneralLedger.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{8}{7}{9}", _
											 glDepositReportRecord.RegionCode, glDepositReportRecord.SchoolCode, _
											 glAccountNumber, FileHelper.CsvField(glDepositReportRecord.Description), glDepositReportRecord.PostDate.ToString("dd MMM yyyy"), _
											 glDepositReportRecord.SchoolDepositNumber, glDepositReportRecord.Amount, _
											 glDepositReportRecord.IsTEBatch, _
											 ",", Environment.NewLine)

			Next

			Dim strFileName As String = String.Format("{0}\DR{1}", folderName, fileName)

			FileHelper.SaveDataToFile(sbGeneralLedger.ToString, strFileName)

			glFileKey += 2

		Catch ex As Exception
			Throw
		Finally
		End Try

	End Sub


End Class
End Namespace
