' Builds payroll or general ledger extract files for one region and date range, reading its
' settings from an INI-style dictionary of sections. ProcessExtract is the entry point. For
' payroll it loads time-card summaries and runs every validation step while collecting problems in
' a shared error dictionary. It then writes either that error report or sorted CSV pay lines,
' after splitting and merging the hours. For general ledger it writes a grouped GL summary file
' and then a deposit report file, both into the constructor's folder, and reports the outcome in
' message boxes.
Imports System.ComponentModel
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports CorporateV10.BusinessLayer.Center
Imports CorporateV10.Support
Imports CorporateV10.Data

Namespace BusinessLayer.Center
Public Class Center1401100041
	''' <summary>
	''' Starts at zero for each general ledger run. The GL step adds 1 and the deposit step adds 2,
	''' so the total tells which files were written: 3 means both.
	''' </summary>
	Private _glFileKey As Integer
	Private ReadOnly _filename As String
	Private ReadOnly _folderName As String
	Private ReadOnly _extractFilePath As String = ""
	Private ReadOnly _targetUsage As UsageContent
	Private ReadOnly _startDate As Date = New Date(1900, 1, 1)
	Private ReadOnly _endDate As Date = New Date(1900, 1, 1)
	Private ReadOnly _regionId As Integer
	''' <summary>
	''' Holds payroll output only. It is created in ProcessPayroll before BuildPayrollOutputFile
	''' appends to it. The GL and deposit steps use their own local builders.
	''' </summary>
	Private _outputDataSb As StringBuilder
	Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

	''' <summary>
	''' Created fresh by ProcessExtract for each payroll run. Every validation step adds to it, so
	''' one report can list all problems found.
	''' </summary>
	Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
	''' <summary>
	''' Loaded once at construction. Used to turn a SchoolID into the school code written in payroll
	''' error entries; an ID missing from it raises KeyNotFoundException.
	''' </summary>
	Private _schoolsDict As Dictionary(Of Integer, School)


	''' <summary>
	''' The payroll extract path joins folder and file name with a backslash. For example, folder
	''' "C:\out " and file "pay.csv" give "C:\out\pay.csv" after trimming. An omitted regionid
	''' becomes 0, and the settings dictionary is kept by reference, not copied.
	''' </summary>
	Public Sub New(folder As String, filename As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = Nothing)
		Try
			_folderName = folder.Trim
			_filename = filename.Trim
			_extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
			_folderName = folder.Trim
			_filename = filename.Trim
			_targetUsage = targetUsage
			_startDate = startDate
			_endDate = endDate
			_regionId = regionid
			_iniDictionary = iniDictionary
			_schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()

		Catch ex As Exception
			Throw
		End Try

	End Sub

	''' <summary>
	''' Chooses the work by usage. Any usage other than Payroll or General_Ledger throws
	''' ArgumentException before anything is read or written.
	''' </summary>
	Public Sub ProcessExtract()
		Try
			If _targetUsage = Support.UsageContent.Payroll Then
				_payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
				ProcessPayroll()
			ElseIf _targetUsage = Support.UsageContent.General_Ledger Then
				_glFileKey = 0
				Try
					' Runs in this order. If the GL step throws, the deposit report is never built
					' and _glFileKey keeps whatever was already added.
					ProcessGeneralLedger()
					ProcessDepositReports()

					Dim message As String = "No files have been created"
					Select Case _glFileKey
						Case 1
							message = "General Ledger file was created."
						Case 2
							message = "Deposit Report  file was created."
						Case 3
							message = "Both General Ledger and Deposit Report files were created."
					End Select
					MessageBox.Show(message, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

				Catch ex As ArgumentException
					MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
					Exit Sub
				Catch ex As Exception
					Throw
				End Try
			Else
				Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
			End If

		Catch ex As Exception
			Throw
		End Try
	End Sub


	''' <summary>
	''' Runs all checks first and only then decides whether to write pay lines. Any failed check
	''' clears printThisJob, which sends the collected errors to the extract path instead of payroll
	''' data. A blank employee key or a missing verify file aborts at once with no file written.
	''' </summary>
	Private Sub ProcessPayroll()
		Try
			Dim timecardSummary = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByTCEntry(_regionId, _startDate, _endDate)
			' Runs before the count check, so the empty-range message reflects what remains after
			' this call.
			EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timecardSummary, _iniDictionary)

			If timecardSummary.Count = 0 Then
				MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
				Exit Sub
			End If

			_outputDataSb = New StringBuilder(100000)
			Dim printThisJob As Boolean = True
			' employeekey selects the key mode. "ZalnevelSSN" writes SSNs. "ZalnevelIDNum" or any
			' other value writes SSN_Key.Key. A blank value aborts before anything is written.
			Dim employeeKeyItemType = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)

			If employeeKeyItemType.Trim.Length = 0 Then
				MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
				Exit Sub
			End If
			' Set only in the non-SSN branch. BuildPayrollOutputFile then writes SSN_Key.Key
			' instead of the SSN.
			Dim usingUdfField As Boolean = False
			Dim persIdSsnUdfStructure As Dictionary(Of Integer, SSN_Key)
			Dim paycodesDict As Dictionary(Of Integer, PayCode) = Data.Collections.Paycodes.LoadPayCodeDictionary()

			If String.Compare(employeeKeyItemType.Trim, "ZalnevelSSN", True) = 0 Then
				persIdSsnUdfStructure = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyItemType, timecardSummary)

				If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(persIdSsnUdfStructure, _schoolsDict, _payrollErrorDict) Then
					printThisJob = False
				End If
			Else
				If String.Compare(employeeKeyItemType.Trim, "ZalnevelIDNum", True) = 0 Then
					persIdSsnUdfStructure = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timecardSummary)
				Else
					persIdSsnUdfStructure = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKeyItemType, timecardSummary)
				End If
				usingUdfField = True

				If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyItemType, persIdSsnUdfStructure, _schoolsDict, _payrollErrorDict, 1000) Then
					printThisJob = False
				End If

				'Retrieve VerifyFilePath
				Dim verifyFilePath = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim

				' The verify-file checks run only when verifyfilepath is non-blank; with no path,
				' the key-mode checks above are the only validation.
				If verifyFilePath.Trim.Length > 0 Then
					If Not System.IO.File.Exists(verifyFilePath) Then
						MessageBox.Show($"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
						Exit Sub
					End If

					If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(persIdSsnUdfStructure, _schoolsDict, _payrollErrorDict) Then
						printThisJob = False
					End If
					Dim importSsnToEmpKeyDict As New Dictionary(Of String, String)

					' Returns True when the verify file contains a duplicate SSN or a duplicate
					' employee key. The duplicates are already recorded in _payrollErrorDict.
					If LoadEmployeeKeyPayrollImportSSNToKeyDictionary(importSsnToEmpKeyDict, verifyFilePath, _payrollErrorDict, employeeKeyItemType) Then
						printThisJob = False
					End If
					If EtlSharedPayrollClass.ValidateUdfFileData(employeeKeyItemType, timecardSummary, importSsnToEmpKeyDict, persIdSsnUdfStructure, _schoolsDict, _payrollErrorDict, "-") Then
						printThisJob = False
					End If
				End If
			End If
			Dim payCodeName As String, payCodeBase As String, overtimeBase As String
			' Each pay code used must map to a code of one or two characters in both [PayCodeST]
			' and [PayCodeOT]. The ST map is checked only when the row has ST hours, and the OT
			' map only when it has OT hours. A row whose Paycode is missing from paycodesDict
			' raises KeyNotFoundException.
			For Each item In timecardSummary
				payCodeName = paycodesDict(item.Paycode).PayCodeName.Trim
				payCodeBase = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, _iniDictionary).Trim
				overtimeBase = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, _iniDictionary).Trim

				If item.STHours <> 0 And payCodeBase.Length = 0 Then
					EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, item.PersonName, String.Format("Pay Code ST {0} is not in the CorporateV10.txt", payCodeName), _payrollErrorDict)
					printThisJob = False
				End If
				If item.STHours <> 0 And payCodeBase.Length > 2 Then
					EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, item.PersonName, String.Format("Pay Code ST {0} is greater than two characters in the  CorporateV10.txt", payCodeName), _payrollErrorDict)
					printThisJob = False
				End If
				If item.OTHours <> 0 And overtimeBase.Length = 0 Then
					EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, item.PersonName, String.Format("Pay Code OT {0} is not in the CorporateV10.txt", payCodeName), _payrollErrorDict)
					printThisJob = False
				End If
				If item.OTHours <> 0 And overtimeBase.Length > 2 Then
					EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(item.SchoolID).Code, item.PersonName, String.Format("Pay Code OT {0} is greater than two characters in the  CorporateV10.txt", payCodeName), _payrollErrorDict)
					printThisJob = False
				End If
			Next

			Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()

			If printThisJob = False Then
				Dim errorMessage As String =
					$"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
				EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorMessage)
				Exit Sub
			End If

			' Replaces the list with split-and-merged rows, so the output builder never sees the
			' raw summaries.
			timecardSummary = PreProcessTimeCards(timecardSummary, paycodesDict, persIdSsnUdfStructure, _iniDictionary)
			BuildPayrollOutputFile(timecardSummary, persIdSsnUdfStructure, usingUdfField)
			If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
				MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
			End If

		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Works in two passes. The first turns each summary row into up to two rows, one carrying only
	''' ST hours with the ST code and one carrying only OT hours with the OT code, and drops
	''' employees flagged True under [EmployeeSkip]. The second merges rows that share person and
	''' secondary code. A PersonID missing from personSsnudfDict raises KeyNotFoundException once a
	''' skip section exists.
	''' </summary>
	Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, PayCode), personSsnudfDict As Dictionary(Of Integer, SSN_Key), iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) As BindingList(Of TCSummaryHoursByPayCodeItem)
		Dim newTcSummaryHours As New BindingList(Of TCSummaryHoursByPayCodeItem)
		'Codes are set up in an INI File in the ST code portion - 2 characters for st and 2 for ot
		Dim payCodeName As String, stCode As String, otCode As String
		Dim employeeSkipDict As Dictionary(Of String, String) = Nothing
		If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
			employeeSkipDict = _iniDictionary("[EmployeeSkip]")
		End If

		For Each item In timeCardSummary
			If employeeSkipDict IsNot Nothing Then
				' The skip list is keyed by the employee key value, not by PersonID, and only the
				' value "True" (any case, trimmed) skips the employee.
				If employeeSkipDict.ContainsKey(personSsnudfDict(item.PersonID).Key) Then
					If String.Compare(employeeSkipDict(personSsnudfDict(item.PersonID).Key).Trim, "True", True) = 0 Then
						Continue For
					End If
				End If
			End If
			payCodeName = paycodesDict(item.Paycode).PayCodeName.Trim
			stCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, iniDictionary).Trim
			otCode = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, iniDictionary).Trim
			' Rows with zero hours on one side produce nothing for that side, so a row with both
			' hours zero disappears entirely.
			If item.STHours <> 0 Then
				Dim newTCSummaryItem As New TCSummaryHoursByPayCodeItem
				newTCSummaryItem.DepartmentID = item.DepartmentID
				newTCSummaryItem.PersonID = item.PersonID
				newTCSummaryItem.Paycode = item.Paycode
				newTCSummaryItem.SecondaryPayCode = stCode
				newTCSummaryItem.STHours = item.STHours
				newTCSummaryItem.OTHours = 0
				newTCSummaryItem.EmployeeSchoolID = item.EmployeeSchoolID
				newTCSummaryItem.PersonName = item.PersonName
				newTCSummaryItem.SchoolID = item.SchoolID
				newTCSummaryItem.PrimarySchoolID = item.PrimarySchoolID
				newTCSummaryItem.WorkArea = item.WorkArea
				newTcSummaryHours.Add(newTCSummaryItem)
			End If

			If item.OTHours <> 0 Then
				Dim newTCSummaryItem As New TCSummaryHoursByPayCodeItem
				newTCSummaryItem.DepartmentID = item.DepartmentID
				newTCSummaryItem.PersonID = item.PersonID
				newTCSummaryItem.Paycode = item.Paycode
				newTCSummaryItem.SecondaryPayCode = otCode
				newTCSummaryItem.STHours = 0
				newTCSummaryItem.OTHours = item.OTHours
				newTCSummaryItem.EmployeeSchoolID = item.EmployeeSchoolID
				newTCSummaryItem.PersonName = item.PersonName
				newTCSummaryItem.SchoolID = item.SchoolID
				newTCSummaryItem.PrimarySchoolID = item.PrimarySchoolID
				newTCSummaryItem.WorkArea = item.WorkArea
				newTcSummaryHours.Add(newTCSummaryItem)
			End If
		Next

		Dim purgeNonBaseCreditHours As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
		Dim lineItemCount As Integer
		For Each item In newTcSummaryHours
			' In demo mode only the first five split rows are merged and returned; the rest are
			' dropped.
			If EtlSharedClass.IsDemo AndAlso lineItemCount = 5 Then Exit For
			lineItemCount += 1

			' For example, ST rows for person 42 under code "RG" from two different pay codes both
			' get key "42_RG". The second row's hours are added onto the first row object, giving
			' one output row.
			Dim uniqueKey As String = $"{item.PersonID}_{item.SecondaryPayCode}"

			If purgeNonBaseCreditHours.ContainsKey(uniqueKey) Then
				purgeNonBaseCreditHours(uniqueKey).STHours += item.STHours
				purgeNonBaseCreditHours(uniqueKey).OTHours += item.OTHours
			Else
				purgeNonBaseCreditHours.Add(uniqueKey, item)
			End If
		Next

		Dim purgedNonBaseHours As New BindingList(Of TCSummaryHoursByPayCodeItem)
		' The dictionary yields each person and code pair once, keeping the first row added as the
		' one that holds the merged hours.
		For Each item In purgeNonBaseCreditHours
			purgedNonBaseHours.Add(item.Value)
		Next

		Return purgedNonBaseHours
	End Function

	''' <summary>
	''' Writes one CSV line per non-zero hours value, with the employee key first, "E" in the sixth
	''' field, the secondary code in the seventh and hours to four decimals in the ninth. For
	''' example, key "A1", code "RG" and 7.5 hours start the line with "A1,,,,,E,RG,,7.5000". A
	''' merged row holding both ST and OT hours gives two lines under the same code.
	''' </summary>
	Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef personSsnUdfDict As Dictionary(Of Integer, SSN_Key), useUdf As Boolean)
		Dim empKey As String
		'Create a list of the string to be output to the file organized by employeekey
		Dim datalinesList As New List(Of String)
		Dim stringLine As String
		Dim personSsnKey As SSN_Key

		For Each item In timeCardSummary
			If useUdf Then
				personSsnKey = personSsnUdfDict(item.PersonID)
				empKey = personSsnKey.Key
			Else
				personSsnKey = personSsnUdfDict(item.PersonID)
				empKey = personSsnKey.SSN
			End If

			If item.STHours <> 0 Then
				stringLine = $"{empKey},,,,,E,{item.SecondaryPayCode},,{FormatNumber(item.STHours, 4)},,,,,,,,,,,,,,,,,,,,{Environment.NewLine}"
				datalinesList.Add(stringLine)
			End If
			If item.OTHours <> 0 Then
				stringLine = $"{empKey},,,,,E,{item.SecondaryPayCode},,{FormatNumber(item.OTHours, 4)},,,,,,,,,,,,,,,,,,,,{Environment.NewLine}"
				datalinesList.Add(stringLine)
			End If
		Next

		' Sorting whole lines as strings groups each employee's lines together; keys compare as
		' text, so "1000" sorts before "200".
		datalinesList.Sort()
		For Each item In datalinesList
			_outputDataSb.Append(item)
		Next
	End Sub

	''' <summary>
	''' Reads the verify file as SSN and employee-key pairs from the first two comma-separated
	''' fields. Lines with fewer than two fields are skipped. A repeated SSN keeps its first
	''' mapping, and a repeated trimmed key is recorded too. Returns True if any duplicate was
	''' found, otherwise False.
	''' </summary>
	Private Function LoadEmployeeKeyPayrollImportSSNToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
		Dim ssn As String, empKey As String, linefields() As String
		Dim stripLeadingSpaces As New Regex("\s+")
		Dim empNumberList As New List(Of String)

		Using sr As New StreamReader(filePath)
			Try
				Do While sr.Peek <> -1
					' Every run of whitespace anywhere in the line becomes one space before
					' splitting, so fields can keep a leading or trailing space. Only the employee
					' key is trimmed before the duplicate check.
					linefields = Split(stripLeadingSpaces.Replace(sr.ReadLine, " "), ",")
					'Must have both fields present - the ssn and the item#
					If linefields.Length > 1 Then
						ssn = linefields(0)
						empKey = linefields(1)

						If importSsnKeyDictionary.ContainsKey(ssn) Then
							LoadEmployeeKeyPayrollImportSSNToKeyDictionary = True
							EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empKey, $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
						Else
							importSsnKeyDictionary.Add(ssn, empKey)
						End If
						If empNumberList.Contains(empKey.Trim) Then
							LoadEmployeeKeyPayrollImportSSNToKeyDictionary = True
							EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, empKey, $"{employeeKey} {empKey} is duplicated in CorporateV10.txt file.", errorDict)
						Else
							empNumberList.Add(empKey.Trim)
						End If
					End If
				Loop
			Catch ex As Exception
				Throw
			Finally
				sr.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' Sums debits and credits per group of consecutive rows with the same account, school and
	''' region, then writes one CSV line per group with a non-zero total. The last group is written
	''' after the loop. The account number is replaced through [GLAcctCrossRef] when a lowercased
	''' match exists. The file is saved as "GL" followed by the constructor file name in the same
	''' folder.
	''' </summary>
	Private Sub ProcessGeneralLedger()
		Try
			Dim glJournalSummaryInformation = Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

			Dim outputDataSb As New StringBuilder(1000000)

			Dim glAcctCrossRefDict As Dictionary(Of String, String)
			' An absent or empty cross-reference section becomes an empty dictionary, so the
			' lookups below always find nothing rather than failing.
			If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
				glAcctCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
			Else
				glAcctCrossRefDict = New Dictionary(Of String, String)
			End If

			'Declare variables needed for each distinct group of items
			Dim debits As Decimal = 0
			Dim credits As Decimal = 0
			Dim regionCode As String = String.Empty
			Dim schoolCode As String = String.Empty
			Dim glAcctNum As String = String.Empty
			Dim glAcctDesc As String = String.Empty
			Dim dataRecordsWritten As Boolean = False

			outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{6}{5}{7}", "Region Code", "School Code", "GL Number",
												"Description", "Debits", "Credits", ",", Environment.NewLine)

			'Now create an output line item for each gl Account in the list
			For Each lineItem As CorporateV10.Data.GLJournalSummaryInfo In glJournalSummaryInformation

				' Look for a change in GL Account Number
				If Not String.IsNullOrEmpty(glAcctNum) Then

					' Control break on the GL account, school and region. Rows must arrive ordered by
					' GL account so that each account's rows are adjacent. An account whose rows are
					' split apart is written as two lines. The compare ignores case, so accounts
					' differing only in case form one group.
					If String.Compare(lineItem.GlAccountNumber, glAcctNum, True) <> 0 OrElse lineItem.SchoolCode <> schoolCode OrElse lineItem.RegionCode <> regionCode Then

						'Check to see if cross reference value is available, and if so replace the accounting number
						If glAcctCrossRefDict.ContainsKey(glAcctNum.ToLower) Then
							' Cross-reference keys are lowercase account numbers. For example,
							' "AB-100" is looked up as "ab-100" and replaced by its mapped value
							' in the output only.
							glAcctNum = glAcctCrossRefDict(glAcctNum.ToLower)
						End If

						' break in group so grab prior group values and save line data
						'In the Corporate databasse, credit values are postive, debits have negative numbers
						'To avoid operator errors, change the sign when debit credit values appropriately

						If credits < 0 Then
							' A negative credit total moves to debits as a positive amount. For
							' example, credits -250.00 becomes debits 250.00 and credits 0. The
							' ElseIf does the reverse for a negative debit total.
							debits += Math.Abs(credits)
							credits = 0
						ElseIf debits < 0 Then
							credits += Math.Abs(debits)
							debits = 0
						End If

						If credits <> 0 OrElse debits <> 0 Then
							' Amounts are zero-padded to 16 integer digits, so 250.5 becomes
							' "0000000000000250.50". Region code and school code are those of the group;
							' description comes from its last row.
							outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{6}{5}{7}", regionCode, schoolCode, glAcctNum, FileHelper.CsvField(glAcctDesc),
													debits.ToString("#0000000000000000.00"),
													credits.ToString("#0000000000000000.00"), ",", Environment.NewLine)

						End If

						'zero out all the values in preparation for the next group
						debits = 0
						credits = 0
					End If
				End If

				'Now collection the values of the current group
				glAcctNum = lineItem.GlAccountNumber
				glAcctDesc = lineItem.GlDescription.Trim
				regionCode = lineItem.RegionCode
				schoolCode = lineItem.SchoolCode

				' Any account type other than Debit is added to credits.
				If lineItem.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
					debits += lineItem.Amount
				Else
					credits += lineItem.Amount
				End If
				' Stays False when the query returns no rows, so only the header line is written.
				dataRecordsWritten = True
			Next

			'Need to pick up the last credit debit values not output in foor loop.
			If dataRecordsWritten Then

				If glAcctCrossRefDict.ContainsKey(glAcctNum.ToLower) Then
					glAcctNum = glAcctCrossRefDict(glAcctNum.ToLower)
				End If

				If credits < 0 Then
					debits += Math.Abs(credits)
					credits = 0
				ElseIf debits < 0 Then
					credits += Math.Abs(debits)
					debits = 0
				End If

				If credits <> 0 OrElse debits <> 0 Then
					outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{6}{5}{7}", regionCode, schoolCode, glAcctNum, FileHelper.CsvField(glAcctDesc), debits.ToString("#0000000000000000.00"), credits.ToString("#0000000000000000.00"), ",", Environment.NewLine)

				End If
			End If
			Dim fileNameWithPath As String = $"{_folderName}\GL{_filename}"
			FileHelper.SaveDataToFile(outputDataSb.ToString, fileNameWithPath)
			' Runs only after the save call returns without an exception, whatever value that call
			' returns.
			_glFileKey += 1

		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Writes one CSV line per deposit row, with no grouping or sign handling. The account number
	''' is cross-referenced like the GL file. Post date is written as day, abbreviated month name
	''' and four-digit year, while amount and the TE batch flag use their default text form. The
	''' file is saved as "DR" followed by the constructor file name.
	''' </summary>
	Private Sub ProcessDepositReports()
		Try
			Dim glDepositReportSummaryInformation = CorporateV10.Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

			Dim outputDataSb As New StringBuilder(1000000)

			Dim glAcctCrossRefDict As Dictionary(Of String, String)
			If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
				glAcctCrossRefDict = _iniDictionary("[GLAcctCrossRef]")
			Else
				glAcctCrossRefDict = New Dictionary(Of String, String)
			End If

			outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{8}{7}{9}", "Region Code", "School Code", "GL Number", "Description", "Post Date", "Deposit Number", "Amount", "TE Batch", ",", Environment.NewLine)

			Dim glNumber As String
			'Now create an output line item for each location in the list
			For Each lineItem As CorporateV10.Data.GLDepositReportSummaryInfo In glDepositReportSummaryInformation

				glNumber = lineItem.GlAccountNumber

				If glAcctCrossRefDict.ContainsKey(lineItem.GlAccountNumber.ToLower) Then
					glNumber = glAcctCrossRefDict(lineItem.GlAccountNumber.ToLower)
				End If

				outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{8}{7}{9}", lineItem.RegionCode, lineItem.SchoolCode, glNumber, FileHelper.CsvField(lineItem.Description), lineItem.PostDate.ToString("dd MMM yyyy"), lineItem.SchoolDepositNumber, lineItem.Amount, lineItem.IsTEBatch, ",", Environment.NewLine)

			Next

			Dim fileNameWithPath As String = $"{_folderName}\DR{_filename}"
			FileHelper.SaveDataToFile(outputDataSb.ToString, fileNameWithPath)
			' Adds 2 so that ProcessExtract can tell the deposit report apart from the GL file's
			' 1.
			_glFileKey += 2

		Catch ex As Exception
			Throw
		End Try
	End Sub

End Class
End Namespace
