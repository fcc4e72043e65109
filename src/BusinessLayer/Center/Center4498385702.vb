' Exports one region's data for a date range to comma-separated text files, and all of the work
' happens inside the constructor. The usage passed in picks the path. Payroll reads time cards and
' checks pay-code mappings and employee keys against the INI sections and an optional verify file,
' then writes either a punch file or an error report. General ledger writes a GL summary file and
' then a deposit report file, adding to a shared counter that the constructor turns into a closing
' message. Exceptions are rethrown to the caller unchanged.
Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.Data


Namespace BusinessLayer.Center

Friend NotInheritable Class Center4498385702
	Implements IEtl
	''' <summary>
	''' Plain file name: payroll writes it under _folderName as is, while the GL and deposit outputs
	''' prefix it with "GL" and "DR".
	''' </summary>
	Private ReadOnly _filename As String
	Private ReadOnly _folderName As String
	''' <summary>
	''' 1/1/1900 is the value used when no date is given; both dates go straight into the data loads
	''' as the range.
	''' </summary>
	Private ReadOnly _startDate As Date = #1/1/1900#
	Private ReadOnly _endDate As Date = #1/1/1900#
	''' <summary>
	''' Region whose time cards, GL summaries and deposits are loaded; it is 0 when the optional
	''' argument is omitted.
	''' </summary>
	Private ReadOnly _regionId As Integer
	''' <summary>
	''' INI settings, keyed by section name with brackets (for example "[PayCode]"), each holding a
	''' key/value map; lookups in this class use lowercased keys.
	''' </summary>
	Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
	''' <summary>
	''' Tally of GL outputs: the GL summary adds 1 and the deposit report adds 2, so 3 means both
	''' steps ran.
	''' </summary>
	Private _glFileKey As Integer
#Region " constructors and destructors "

	''' <summary>
	''' Leaves every field at its default and runs no processing.
	''' </summary>
	Public Sub New()
	End Sub


	''' <summary>
	''' Stores the arguments and then runs the chosen export at once, so constructing the object is
	''' the whole job; trimming folder or filename throws if either is Nothing.
	''' </summary>
	Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional ByVal regionid As Integer = 0)
		Try
			_folderName = folder.Trim
			_filename = filename.Trim
			_startDate = startDate
			_endDate = endDate
			_regionId = regionid
			' Keeps the caller's dictionary object itself, so later lookups see whatever that
			' object holds.
			_iniDictionary = iniDictionary

			If targetUsage = Support.UsageContent.Payroll Then
				ProcessPayroll()
			ElseIf targetUsage = Support.UsageContent.General_Ledger Then
				' Reset before the two GL steps; if ProcessGeneralLedger throws, the deposit
				' report never runs and no message is shown.
				_glFileKey = 0
				ProcessGeneralLedger()
				ProcessDepositReports()
				Dim message As String = "No files have been created"
				' Example: both steps finish, so 0 + 1 + 2 = 3, which selects the "Both" message.
				If _glFileKey = 1 Then
					message = "A General Ledger file has been created."
				ElseIf _glFileKey = 2 Then
					message = "A Deposit Report  file has been created."
				ElseIf _glFileKey = 3 Then
					message = "Both General Ledger and Deposit Report files have been created."
				End If
				MessageBox.Show(message, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Else
				Throw New ArgumentException("Usage Content must be for Payroll ")
			End If

		Catch ex As Exception
			Throw
		End Try
	End Sub

#End Region

#Region "Payroll"
	''' <summary>
	''' Runs every check that can fail before any payroll data is written; a failure either stops
	''' with a message box or sends the collected errors to the output path instead of the punch
	''' file.
	''' </summary>
	Private Sub ProcessPayroll()
		Dim errorDict As Dictionary(Of Support.PayrollError, List(Of String)) = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
		Try
			Dim schoolDict As Dictionary(Of Integer, School) = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay
			Dim outputFileName As String = String.Format("{0}\{1}", _folderName, _filename)
			' Time cards for the region and date range; the "0" and 0 arguments are passed as
			' given.
			Dim timeCards As BindingList(Of Data.TimeCardRawDataItem) = Data.Collections.TimeCardRawDataItems.LoadTCRawDataByRegionID(_regionId, "0", _startDate, _endDate, 0)
			' Cards the INI marks to skip are removed before the empty check, so a range holding
			' only skipped cards reports "No time cards".
			EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCards, _iniDictionary)

			If timeCards.Count = 0 Then
				MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
				Exit Sub
			End If

			' employeekey comes from the section "[PayrollRegion<code>]" and names the field used
			' to identify each employee in the output.
			Dim employeeKey = Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "employeekey", _iniDictionary)
			If employeeKey.Trim.Length = 0 Then
				MessageBox.Show(String.Format("CorporateV10.txt for this region is missing the required 'employeekey'.{0} Please set 'employeekey' to ZalnevelIDNum or a UDF.", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
				Exit Sub
			End If
			' An SSN cannot serve as the employee key; only ZalnevelIDNum or a UDF name is
			' accepted.
			If employeeKey.ToLower.Trim = "zalnevelssn" Then
				MessageBox.Show(String.Format("CorporateV10.txt  'employeekey' cannot be ZalnevelSSN.{0}Please set 'employeekey' to ZalnevelIDNum or a UDF .", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
				Exit Sub
			End If

			Dim paycodeDict As Dictionary(Of Integer, Data.PayCode) = Collections.Paycodes.LoadPayCodeDictionary
			Dim hasErrors As Boolean

			' Indexing paycodeDict or schoolDict throws if a card's pay code or school is absent.
			' Only cards with nonzero STHours need a [PayCode] mapping; a zero-hour card with an
			' unmapped code passes here and is later written with the labor account "//////".
			For Each item In timeCards
				Dim paycodeName As String = paycodeDict(item.PayCodeID).PayCodeName.Trim
				Dim paycodeIniValue As String = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCode]", paycodeName.ToLower, _iniDictionary).Trim
				If item.STHours <> 0 AndAlso paycodeIniValue.Length = 0 Then
					EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, schoolDict(item.SchoolID).Code, item.EmployeeName, String.Format("Pay Code {0} is not in the CorporateV10.txt", paycodeName), errorDict)
					hasErrors = True
				End If
			Next


			' Maps PersonID to the identifier written to the file, built from the time cards for
			' ZalnevelIDNum; any other name is treated as a UDF name.
			Dim personSsnKeyDict As Dictionary(Of Integer, Data.SSN_Key)
			Dim useUDF As Boolean
			If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) = 0 Then
				MessageBox.Show(String.Format("CorporateV10.txt  'employeekey' cannot be ZalnevelSSN.{0}Please set 'employeekey' to ZalnevelIDNum or a UDF .", Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
				Exit Sub
			ElseIf String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
				personSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCards)
			Else
				personSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCards)
			End If
			' Set whenever this point is reached, so BuildPayrollOutputFile takes its first
			' formatting branch on every run from here.
			useUDF = True

			Dim verifyDict As New Dictionary(Of String, String)
			' Each validator returns True when it recorded at least one error; errors collect in
			' errorDict and checking continues, so all problems are reported together.
			If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnKeyDict, schoolDict, errorDict, 1000) Then hasErrors = True
			Dim verifyFilePath As String = Support.INI_SharedFileHander.RetrieveBaseValue(String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode), "verifyfilepath", _iniDictionary).Trim
			' The verify-file checks run only when verifyfilepath is set, and a set path that does
			' not exist aborts the run.
			If verifyFilePath.Trim.Length > 0 Then
				If Not IO.File.Exists(verifyFilePath) Then
					MessageBox.Show(String.Format("The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", verifyFilePath, Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
					Exit Sub
				Else
					If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnKeyDict, schoolDict, errorDict) Then hasErrors = True
					' Fills verifyDict from the file, which ValidateUdfFileData then reads, so
					' these two calls must stay in this order.
					If (LoadEmployeeKeyPayrollImportSsnToKeyDictionary(verifyDict, verifyFilePath, errorDict, employeeKey)) Then hasErrors = True
					If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCards, verifyDict, personSsnKeyDict, schoolDict, errorDict, "-") Then hasErrors = True
				End If
			End If

			' The error report is given the same path the punch file would use.
			If hasErrors Then
				Dim message As String = String.Format("Errors have been discovered which prevent further processing of the Payroll Extract File.{0}All error have been written to {1} for your review", Environment.NewLine, outputFileName)
				EtlSharedPayrollClass.OutputErrorInformation(errorDict, outputFileName, message)
				Exit Sub
			End If

			Dim result As StringBuilder = BuildPayrollOutputFile(timeCards, paycodeDict, personSsnKeyDict, useUDF)
			Dim filename As String = IO.Path.Combine(_folderName, _filename)
			' A success message appears only when the save reports success; nothing is shown
			' otherwise.
			Dim success As Boolean = Support.FileHelper.SaveDataToFile(result.ToString, filename)
			If success Then
				MessageBox.Show(String.Format("Results successfully saved to {0}", filename), "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
			End If

		Catch
			Throw
		End Try
	End Sub
	''' <summary>
	''' Builds the payroll output file content from the time cards
	''' </summary>
	Private Function BuildPayrollOutputFile(ByRef rawHours As BindingList(Of Data.TimeCardRawDataItem), ByRef paycodesDict As Dictionary(Of Integer, Data.PayCode), ByRef personSsnUdfDict As Dictionary(Of Integer, SSN_Key), useUdf As Boolean) As StringBuilder

		Dim outputFile As New StringBuilder(1000000)
		'Add Header Row
		outputFile.AppendFormat("{0}{1}", "PERSONNUM,DATE,TIME,LABORACCOUNT", Environment.NewLine)
		' Groups cards by employee key; sortedKeys records each key once, on first sight, so the
		' keys can be sorted while each group keeps its cards in input order.
		Dim sortList As New Dictionary(Of String, List(Of TimeCardRawDataItem))
		Dim sortedKeys As New List(Of String)
		Dim hoursReportIniValue As Dictionary(Of String, String) = Nothing

		If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
			hoursReportIniValue = _iniDictionary("[EmployeeSkip]")
		End If
		' Employees whose key, trimmed and lowercased, maps to "True" (any case) in [EmployeeSkip]
		' are left out; indexing personSsnUdfDict throws if a card's PersonID has no entry.
		For Each TC As TimeCardRawDataItem In rawHours
			If hoursReportIniValue IsNot Nothing Then
				If hoursReportIniValue.ContainsKey(personSsnUdfDict(TC.PersonID).Key.Trim.ToLower) AndAlso String.Compare(hoursReportIniValue(personSsnUdfDict(TC.PersonID).Key.Trim.ToLower).Trim, "True", True) = 0 Then
					Continue For
				End If
			End If
			Dim keyToUse As String = personSsnUdfDict(TC.PersonID).Key
			If sortList.ContainsKey(keyToUse) Then
				sortList(keyToUse).Add(TC)
			Else
				Dim newList As New List(Of TimeCardRawDataItem)
				newList.Add(TC)
				sortList.Add(keyToUse, newList)
				sortedKeys.Add(keyToUse)
			End If
		Next
		' Default string sort, so keys order as text rather than numerically: "100" comes before
		' "99".
		sortedKeys.Sort()
		For Each key In sortedKeys
			Dim item As List(Of TimeCardRawDataItem) = sortList(key)
			' Each card gives two rows: the punch-in row carries the labor account and the
			' punch-out row leaves it empty. Example: key 123 with a pay code mapped to "reg"
			' gives "123,<date>,08:00,/REG/////" and then "123,<date>,16:30,".
			For Each TC In item
				Dim paycodeCode As String = paycodesDict(TC.PayCodeID).PayCodeName.Trim
				Dim paycodeIniValue As String = Support.INI_SharedFileHander.RetrieveBaseValue("[PayCode]", paycodeCode.ToLower, _iniDictionary).ToUpper.Trim
				'get the identifier for the record(s)
				Dim keyToUse As String = personSsnUdfDict(TC.PersonID).Key

				' The branches differ only by a trailing space after the labor account on the
				' punch-in row; ToShortDateString follows the current culture, while times use
				' 24-hour HH:mm.
				If useUdf Then
					outputFile.AppendFormat("{0},{1},{2},{3}{4}", keyToUse, TC.PunchInDateTimeRound.ToShortDateString, TC.PunchInDateTimeRound.ToString("HH:mm"), $"/{paycodeIniValue}/////", Environment.NewLine)
					outputFile.AppendFormat("{0},{1},{2},{3}{4}", keyToUse, TC.PunchOutDateTimeRound.ToShortDateString, TC.PunchOutDateTimeRound.ToString("HH:mm"), "", Environment.NewLine)
				Else
					outputFile.AppendFormat("{0},{1},{2},{3}{4}", keyToUse, TC.PunchInDateTimeRound.ToShortDateString, TC.PunchInDateTimeRound.ToString("HH:mm"), $"/{paycodeIniValue}///// ", Environment.NewLine)
					outputFile.AppendFormat("{0},{1},{2},{3}{4}", keyToUse, TC.PunchOutDateTimeRound.ToShortDateString, TC.PunchOutDateTimeRound.ToString("HH:mm"), "", Environment.NewLine)
				End If
			Next
		Next

		Return outputFile
	End Function
	''' <summary>
	''' Loads an SSN, KeyValue Dictionary Used for Payroll Employer Specific Import Files (This is where the ['EmployeeKey'].Key values come from in Payroll
	''' </summary>
	Public Shared Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of Support.PayrollError, List(Of String)), employeeKey As String) As Boolean

		' Returns True if any SSN or key repeats in the verify file; importSsnKeyDictionary
		' receives SSN to key for the first occurrence of each SSN.
		Dim errorFound As Boolean = False
		Dim multipleSpacesRegex As New Text.RegularExpressions.Regex("\s+")
		Dim keyList As New List(Of String)

		Using file As New IO.StreamReader(filePath)

			Try

				'loop through every line in file, no detailed sorting here, just build from TopX section info

				While file.Peek <> -1
					' Whitespace runs collapse to one space before splitting, so a field keeps at
					' most one leading or trailing space; the SSN is used untrimmed, and the key
					' is trimmed only for the duplicate check.
					Dim line As String = multipleSpacesRegex.Replace(file.ReadLine, " ")
					Dim items As String() = Split(line, ",")

					' Lines with fewer than two comma-separated fields are skipped silently, and
					' fields after the second are ignored.
					If items.Length > 1 Then
						Dim ssn As String = items(0)
						Dim key As String = items(1)
						If importSsnKeyDictionary.ContainsKey(ssn) Then
							errorFound = True
							EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, key, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
						Else
							importSsnKeyDictionary.Add(ssn, key)
						End If
						' The key check runs even on a line whose SSN was a duplicate, so one line
						' can record two errors.
						If keyList.Contains(key.Trim) Then
							errorFound = True
							EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Verify_File, ssn, key, $"{employeeKey} {key} is duplicated in CorporateV10.txt file.", errorDict)
						Else
							keyList.Add(key.Trim)
						End If
					End If
				End While

			Catch ex As Exception
				Throw
			Finally
				file.Close()
			End Try
		End Using

		Return errorFound

	End Function

#End Region

#Region "General Ledger"
	''' <summary>
	''' Nets journal lines into one row per region, school and GL account through a control break,
	''' mapping account numbers through [GLAcctCrossRef] as each row is written.
	''' </summary>
	Private Sub ProcessGeneralLedger()
		Try
			Dim summaryCollection As List(Of Data.GLJournalSummaryInfo) = Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
			Dim targetString As New Text.StringBuilder(100000)
			Dim crossrefsIniValues As Dictionary(Of String, String)
			' A missing or empty cross-reference section becomes an empty map, so account numbers
			' pass through unchanged.
			If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
				crossrefsIniValues = _iniDictionary("[GLAcctCrossRef]")
			Else
				crossrefsIniValues = New Dictionary(Of String, String)
			End If
			Dim debitTotal As Decimal = 0
			Dim creditTotal As Decimal = 0
			Dim prevRegionCode As String = String.Empty
			Dim prevSchoolCode As String = String.Empty
			Dim prevGLNumber As String = String.Empty
			Dim hasData As Boolean = False
			Dim gLCounter As Integer = 0
			'print column headers
			targetString.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)

			For Each item In summaryCollection
				' Control break: rows must arrive grouped by GL account, compared without regard
				' to case, or one account is split across several output rows. A change of region
				' or school also closes a group.
				If Not String.IsNullOrEmpty(prevGLNumber) AndAlso (String.Compare(item.GlAccountNumber, prevGLNumber, True) <> 0 OrElse item.SchoolCode <> prevSchoolCode OrElse item.RegionCode <> prevRegionCode) Then
					gLCounter += 1
					If crossrefsIniValues.ContainsKey(prevGLNumber.ToLower) Then
						prevGLNumber = crossrefsIniValues(prevGLNumber.ToLower)
					End If
					' A negative net moves to the other column as a positive value and is added to
					' it; credits of -50 give Debits 50 and Credits 0.
					If creditTotal < 0 Then
						debitTotal += Math.Abs(creditTotal)
						creditTotal = 0
					ElseIf debitTotal < 0 Then
						creditTotal += Math.Abs(debitTotal)
						debitTotal = 0
					End If
					' In demo mode the loop leaves at the fifth group break without writing that
					' group; it is still pending, so the block after the loop writes it, giving at
					' most five data rows.
					If EtlSharedClass.IsDemo AndAlso gLCounter >= 5 Then Exit For
					' Groups that net to zero in both columns are dropped. Amounts are zero-padded
					' to 16 integer digits, so 100 becomes 0000000000000100.00.
					If creditTotal <> 0 OrElse debitTotal <> 0 Then
						targetString.AppendFormat("{0},{1},{2},{3},{4}{5}", prevRegionCode, prevSchoolCode, prevGLNumber, debitTotal.ToString("#0000000000000000.00"), creditTotal.ToString("#0000000000000000.00"), Environment.NewLine)
					End If
					creditTotal = 0
					debitTotal = 0
				End If

				' The current row starts or continues a group; the totals belong to prevGLNumber
				' until the next break.
				prevGLNumber = item.GlAccountNumber
				prevRegionCode = item.RegionCode
				prevSchoolCode = item.SchoolCode
				If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
					debitTotal += item.Amount
				Else
					creditTotal += item.Amount
				End If
				hasData = True
			Next
			' Flushes the last group, which no later row closes; for an empty collection hasData
			' stays False and the file holds only the header.
			If hasData Then
				If crossrefsIniValues.ContainsKey(prevGLNumber.ToLower) Then
					prevGLNumber = crossrefsIniValues(prevGLNumber.ToLower)
				End If

				If creditTotal < 0 Then
					debitTotal += Math.Abs(creditTotal)
					creditTotal = 0
				ElseIf debitTotal < 0 Then
					creditTotal += Math.Abs(debitTotal)
					debitTotal = 0
				End If
				If creditTotal <> 0 OrElse debitTotal <> 0 Then
					targetString.AppendFormat("{0},{1},{2},{3},{4}{5}", prevRegionCode, prevSchoolCode, prevGLNumber, debitTotal.ToString("#0000000000000000.00"), creditTotal.ToString("#0000000000000000.00"), Environment.NewLine)
				End If
			End If
			Dim targetFilePath As String = String.Format("{0}\GL{1}", _folderName, _filename)
			Support.FileHelper.SaveDataToFile(targetString.ToString, targetFilePath)
			_glFileKey += 1
		Catch
			Throw
		End Try
	End Sub
	''' <summary>
	''' Writes one deposit row per summary item, with no grouping, to "DR" plus the file name.
	''' </summary>
	Private Sub ProcessDepositReports()
		Try
			Dim summaryCollection As List(Of Data.GLDepositReportSummaryInfo) = Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
			Dim gL_Acct As String
			Dim targetString As New Text.StringBuilder(100000)
			Dim crossrefsIniValues As Dictionary(Of String, String)
			If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
				crossrefsIniValues = _iniDictionary("[GLAcctCrossRef]")
			Else
				crossrefsIniValues = New Dictionary(Of String, String)
			End If
			Dim gLCounter As Integer = 0
			'print column headers
			targetString.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)
			For Each item In summaryCollection
				gLCounter += 1
				' Cross-reference lookup by lowercased account number; accounts without a mapping
				' are written as they are.
				If crossrefsIniValues.ContainsKey(item.GlAccountNumber.ToLower) Then
					gL_Acct = crossrefsIniValues(item.GlAccountNumber.ToLower)
				Else
					gL_Acct = item.GlAccountNumber
				End If

				' The post date uses "dd MMM yyyy" with the current culture's month abbreviation;
				' Amount and IsTEBatch use their default string forms.
				targetString.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", item.RegionCode, item.SchoolCode, gL_Acct, item.PostDate.ToString("dd MMM yyyy"), item.SchoolDepositNumber, item.Amount, item.IsTEBatch, Environment.NewLine)
				' Checked after the append, so demo mode writes five rows before stopping.
				If EtlSharedClass.IsDemo AndAlso gLCounter >= 5 Then Exit For
			Next

			Dim targetFilePath As String = String.Format("{0}\DR{1}", _folderName, _filename)
			Support.FileHelper.SaveDataToFile(targetString.ToString, targetFilePath)

			' Added once the save call returns, whatever that call's result.
			_glFileKey += 2
		Catch
			Throw
		End Try
	End Sub
#End Region

End Class
End Namespace
