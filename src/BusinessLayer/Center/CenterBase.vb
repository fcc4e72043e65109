' Builds period-end export output for one region over a date range. It writes either a
' tab-separated text file or an Excel worksheet. A constructor stores its arguments and loads the
' school lookup, then ProcessExtract branches on the usage value. Payroll collects time cards,
' validates employee keys and writes the payroll rows, or an error report when validation fails.
' General ledger writes grouped journal totals followed by deposit rows into one file, then
' advances the region's posting lockout date. Operations fills and saves a workbook through the
' parent form, and all text output accumulates in one StringBuilder that ProcessExtract creates
' fresh per run.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports Microsoft.Office.Interop


Namespace BusinessLayer.Center

	''' <summary>
	''' Base for the regional period-end exports. Both constructors run the whole export through
	''' ProcessExtract (unless ExtractOnConstruction is False), so creating an instance writes
	''' files and shows message boxes. _targetUsage picks payroll, general ledger or operations.
	''' Operations needs _parentForm, which only the workbook constructor sets.
	''' </summary>
	Friend MustInherit Class CenterBase

#Region " Property Declarations"

		''' <summary>
		''' Set only by the workbook constructor and passed to the Excel helpers as the sheet to
		''' fill.
		''' </summary>
		Protected _workSheetName As String = ""
		Protected _filename As String
		Protected _folderName As String
		''' <summary>
		''' Full path of the output text file, or of the workbook in operations mode; payroll error
		''' reports also go to this path.
		''' </summary>
		Protected _extractFilePath As String = ""
		Protected _targetUsage As UsageContent
		Protected _outputDataSB As StringBuilder
		''' <summary>
		''' Same default as the constructors' optional dates; both dates bound the data queries, and
		''' the end date also sets the new ledger lockout date.
		''' </summary>
		Protected _startDate As DateTime = #1/1/1900#
		Protected _endDate As DateTime = #1/1/1900#
		Protected _regionId As Integer
		Protected _optionalData As String
		''' <summary>
		''' Settings grouped by bracketed section name such as "[GLAcctCrossRef]", each mapping
		''' setting keys to values; the constructors replace this empty default with the caller's
		''' dictionary.
		''' </summary>
		Protected _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
		Protected _parentForm As FrmGenericEtlOperations
		''' <summary>
		''' Becomes True only after the operations workbook has been saved; no other path sets it.
		''' </summary>
		Protected _opsCompleted As Boolean
		''' <summary>
		''' Created per payroll run in ProcessExtract and filled by the validators, then written out
		''' if any of them reports an error.
		''' </summary>
		Protected _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
		''' <summary>
		''' School lookup by id, loaded by both constructors before the export runs, because payroll
		''' validation and output read school codes from it.
		''' </summary>
		Protected _schoolsDict As Dictionary(Of Integer, School)


#End Region


		Public ReadOnly Property OpsCompleted As Boolean
			Get
				Return _opsCompleted
			End Get
		End Property

		''' <summary>
		''' True: the constructors run ProcessExtract. A subclass whose callers run the export
		''' themselves returns False, so the constructors only store the arguments.
		''' </summary>
		Protected Overridable ReadOnly Property ExtractOnConstruction As Boolean
			Get
				' The constructors call this before a subclass constructor body has run, so an
				' override must not depend on fields the subclass sets itself.
				Return True
			End Get
		End Property


#Region " Generic Constructor"


		''' <summary>
		''' Sets nothing and runs no export; a caller using it must fill the fields before calling
		''' any Process method.
		''' </summary>
		Public Sub New()
		End Sub

		Public Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As UsageContent,
		               ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As DateTime = #1/1/1900#,
		               Optional ByVal endDate As DateTime = #1/1/1900#, Optional ByVal regionid As Integer = 0, Optional ByVal optionalData As String = Nothing)

			Try
				'--- Validate Input Parameters
				_folderName = folder.Trim().TrimEnd("\"c) & "\"
				_filename = filename.Trim()
				' The folder is trimmed and given exactly one trailing backslash before combining,
				' so "C:\Out" and "C:\Out\\" both become "C:\Out\", and file "a.txt" gives
				' "C:\Out\a.txt".
				_extractFilePath = IO.Path.Combine(_folderName, _filename)

				' The stored folder is then reset to the plain trimmed text; only _extractFilePath
				' keeps the combined form. A Nothing folder or file name throws at the first Trim.
				_folderName = folder.Trim()
				_filename = filename.Trim()
				_targetUsage = targetUsage
				_startDate = startDate
				_endDate = endDate
				_regionId = regionid
				_optionalData = optionalData
				_iniDictionary = iniDictionary

				_schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()

				' Runs the whole export inside the constructor, so any exception from it surfaces
				' from New and no instance is returned.
				If ExtractOnConstruction Then ProcessExtract()

			Catch ex As Exception
				' A bare Throw rethrows with the original stack trace; the empty Finally adds no
				' cleanup.
				Throw

			Finally

			End Try

		End Sub

		Public Sub New(ByVal workBookPath As String, ByVal workSheetName As String, ByVal targetUsage As UsageContent,
							 ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef parentForm As FrmGenericEtlOperations,
							 Optional ByVal startDate As DateTime = #1/1/1900#, Optional ByVal endDate As DateTime = #1/1/1900#, Optional ByVal regionid As Integer = 0)

			' Both checks run before any field is set, and Nothing and "" are rejected alike. This
			' constructor leaves _folderName, _filename and _optionalData unset.
			If String.IsNullOrEmpty(workBookPath) Then
				Throw New ArgumentException("Work Book Name is required")
			End If

			If String.IsNullOrEmpty(workSheetName) Then
				Throw New ArgumentException("Work Sheet Name is required")
			End If


			Try
				_extractFilePath = workBookPath
				_workSheetName = workSheetName
				_targetUsage = targetUsage
				_startDate = startDate
				_endDate = endDate
				_regionId = regionid
				_iniDictionary = iniDictionary

				' Only this constructor sets the form, which ProcessOperations dereferences for
				' its progress bar, label and buttons.
				_parentForm = parentForm

				_schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()

				If ExtractOnConstruction Then ProcessExtract()

			Catch ex As Exception

				Throw

			Finally

			End Try

		End Sub

		Protected Overridable Sub ProcessExtract()
			Try

				' A new builder per call means a second ProcessExtract on the same instance does
				' not append to earlier output.
				_outputDataSB = New StringBuilder(1000000)
				If _targetUsage = UsageContent.Payroll Then
					' Usage values other than the three tested fall through and produce nothing.
					_payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
					ProcessPayroll()

				ElseIf _targetUsage = UsageContent.General_Ledger Then
					ProcessGeneralLedger()
					' Ledger totals and deposit rows share the builder, so the file holds two
					' tab-separated sections, each with its own header, divided by a blank line.
					_outputDataSB.Append(Environment.NewLine)
					ProcessDepositReports()
					If FileHelper.SaveDataToFile(_outputDataSB.ToString(), _extractFilePath) Then

						MessageBox.Show($"Results successfully saved to {_extractFilePath}", "General Ledger Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
					End If

					'----  Now we need to update the General Ledger posting Lockout Date for this region.
					Dim newLockoutDate As DateTime
					' The lockout moves to the day after the period end, so an end date of 31
					' March gives 1 April. It is updated whether or not SaveDataToFile returned
					' True.
					newLockoutDate = DateAdd(DateInterval.Day, 1, _endDate)
					EtlSharedClass.UpdateLedgerPostingLimit(_regionId, newLockoutDate, _iniDictionary)

				ElseIf _targetUsage = UsageContent.Operations Then
					ProcessOperations()
				End If
			Catch ex As Exception
				Throw
			End Try
		End Sub

		Protected Overridable Sub ProcessPayroll()
			Try
				Dim td = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)
				' Cards are filtered against the INI skip settings before the empty check, so a
				' range whose cards are all skipped also ends here.
				EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(td, _iniDictionary)

				'---- If no time cards to process, leave.
				If td.Count = 0 Then
					MessageBox.Show($"No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
					' Returning here leaves the output file unwritten.
					Return
				End If

				' The section name is built from the region code, so a code of 7 reads employeekey
				' from "[PayrollRegion7]".
				Dim employeeKey = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
				' A blank setting falls back to ZalnevelSSN, which uses the SSN column and needs no
				' verify file.
				If employeeKey.Trim.Length = 0 Then
					employeeKey = "ZalnevelSSN"
				End If

				Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
				Dim isImportFileBeingUsed As Boolean = False
				' Each validator returns True when it records an error. This flag only goes from
				' False to True, so later checks still run and all errors are collected before the
				' decision.
				Dim exitBuildPayrollFile As Boolean = False

				Dim paycodeDict = Paycodes.LoadPayCodeDictionary()
				Dim departmentsDict = Departments.LoadDepartmentDictionary()

				' The match is case-insensitive. ZalnevelIDNum maps person id to SSN; any other
				' name is read as a UDF name.
				If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
					If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
						'----  Build New Dictionary that Connects Zalnevel PersonId to SSN
						personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(td)
					Else
						'----- Build New Dictionary based on Zalnevel PersonId to Zalnevel UDF
						personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, td)
					End If

					' Makes BuildPayrollOutputFile write the Key field instead of the SSN field on
					' every row.
					isImportFileBeingUsed = True
					'----  Must Do This Here While We can Do Batch Checking on the PersonIDs and SchoolIds
					'      Later We Cannot Do this since we have different school that for the same PersonId being used on the different SK_ID
					If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnudfDict, _schoolsDict, _payrollErrorDict, 1000) = True Then
						exitBuildPayrollFile = True
					End If

					Dim verifyFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim()
					' With no verify file path configured, only the key check above runs for a
					' non-SSN key.
					If verifyFilePath.Trim.Length > 0 Then
						'--------  Error: The unable to find verify file C:EtlFilesA49_ZalnevelIDNum.txt. 
						'    	    Please insure you have the correct file path for your verify file 
						'	          in the Corporate.ini File. "
						If Not IO.File.Exists(verifyFilePath) Then
							Dim errMsg = $"The unable to find verify file {verifyFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File."
							MessageBox.Show(errMsg, "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
							' This abort shows a message but writes no error report, unlike the
							' flag path below.
							Return
						End If

						If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) = True Then
							exitBuildPayrollFile = True
						End If

						Dim importSsnKeyDict As New Dictionary(Of String, String)
						' Fills importSsnKeyDict from the verify file and returns True when any
						' duplicate is found.
						If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDict, verifyFilePath, _payrollErrorDict, employeeKey) = True Then
							exitBuildPayrollFile = True
						End If

						If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, td, importSsnKeyDict, personSsnudfDict, _schoolsDict, _payrollErrorDict, "-") = True Then
							exitBuildPayrollFile = True
						End If

					End If

				Else  '==== Employee Key is ZalnevelSSN
					'---- Load ssn dictionary with No File
					personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, td)
					If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, _schoolsDict, _payrollErrorDict) = True Then
						exitBuildPayrollFile = True
					End If

				End If

				If exitBuildPayrollFile Then
					Dim errorTitle = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}" &
													$"All error have been written to {_extractFilePath} for your review"

					' The error report goes to the same path the payroll data would have used.
					EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errorTitle)

					Return
				End If

				' Reached only when no validation step set the flag.
				BuildPayrollOutputFile(td, departmentsDict, paycodeDict, personSsnudfDict, isImportFileBeingUsed)
				If FileHelper.SaveDataToFile(_outputDataSB.ToString(), _extractFilePath) Then

					MessageBox.Show($"Results successfully saved to {_extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
				End If

			Catch ex As Exception
				Throw
			End Try
		End Sub

		Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), ByVal filePath As String,
																																 ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
																																 ByVal employeeKey As String) As Boolean
			Dim exitProcess As Boolean = False
			' Matches any run of whitespace, tabs included.
			Dim textLineRegExpr As New Regex("\s+")

			'----- Look for Duplicate Import File Data
			Dim tmpEmployeeKeys As New List(Of String)
			Using inFile As New IO.StreamReader(filePath)
				Try

					While inFile.Peek <> -1
						' Runs of whitespace become one space before splitting. "123 AB7" gives
						' ssn "123" and key "AB7". Fields past the second are ignored. Leading
						' whitespace is trimmed first.
						Dim lineContent As String() = Split(textLineRegExpr.Replace(inFile.ReadLine(), " ").Trim, " ")
						' Lines with fewer than two fields, including blank ones, are skipped
						' without an error.
						If lineContent.Length > 1 Then
							Dim ssn = lineContent(0)
							Dim employeeKeyUdf = lineContent(1)

							' On a duplicate SSN the first key is kept and the duplicate is only
							' recorded.
							If importSsnKeyDictionary.ContainsKey(ssn) Then
								exitProcess = True
								EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeKeyUdf,
																												 $"The SSN {ssn} is duplicated in CorporateV10.txt file.", errorDict)
							Else
								Call importSsnKeyDictionary.Add(ssn, employeeKeyUdf)
							End If

							' Keys are compared after Trim but otherwise exactly, so "ab7" and
							' "AB7" count as different keys.
							If tmpEmployeeKeys.Contains(employeeKeyUdf.Trim()) Then
								exitProcess = True
								EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssn, employeeKeyUdf,
																												 $"{employeeKey} {employeeKeyUdf} is duplicated in CorporateV10.txt file.", errorDict)
							Else
								Call tmpEmployeeKeys.Add(employeeKeyUdf.Trim())
							End If
						End If

					End While

				Catch ex As Exception
					Throw

				Finally
					inFile.Close()
				End Try
			End Using

			' True means at least one duplicate SSN or key was recorded.
			Return exitProcess

		End Function

		Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef deptsDict As Dictionary(Of Integer, Department),
																			 ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
																			 ByVal useUdf As Boolean)
			Dim payrollDetailCounter As Integer = 0
			' Header and rows share one format: placeholders 0 to 6 are the columns, 7 is the tab
			' separator and 8 the line end.
			_outputDataSB.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}", "Employee Key", "Employee Name", "SchoolCode", "Pay Code", "Department", "ST HRS", "OT Hrs", vbTab,
																Environment.NewLine)
			For Each item As TCSummaryHoursByPayCodeItem In timeCardSummary
				payrollDetailCounter += 1
				' Each dictionary is indexed directly, so a person, school, pay code or department
				' id missing from its dictionary throws KeyNotFoundException.
				If useUdf Then
					' Hours are written with four decimals, so 7.5 becomes "7.5000".
					_outputDataSB.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}",
																		 personSsnudfDict(item.PersonID).Key, item.PersonName, _schoolsDict(item.SchoolID).Code,
																		 paycodesDict(item.Paycode).PayCodeName, deptsDict(item.DepartmentID).DepartmentName,
																		 FormatNumber(item.STHours, 4), FormatNumber(item.OTHours, 4), vbTab, Environment.NewLine)
				Else
					_outputDataSB.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}",
																			personSsnudfDict(item.PersonID).SSN, item.PersonName, _schoolsDict(item.SchoolID).Code,
																			paycodesDict(item.Paycode).PayCodeName, deptsDict(item.DepartmentID).DepartmentName,
																			FormatNumber(item.STHours, 4), FormatNumber(item.OTHours, 4), vbTab, Environment.NewLine)
				End If

				' In demo mode the check follows the append, so at most three rows are written.
				If EtlSharedClass.IsDemo AndAlso payrollDetailCounter >= 3 Then
					Exit For
				End If
			Next
		End Sub

		Protected Overridable Sub ProcessGeneralLedger()
			Try
				Dim glz = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

				Dim glAccount As String
				Dim priorGlAcct As String = ""
				Dim glAcctCrossRef As Dictionary(Of String, String)
				' An absent or empty cross-reference section yields an empty map, so labels pass
				' through unchanged.
				If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
					glAcctCrossRef = _iniDictionary("[GLAcctCrossRef]")
				Else
					glAcctCrossRef = New Dictionary(Of String, String)
				End If
				Dim totalDebit As Decimal = 0
				Dim totalCredit As Decimal = 0
				Dim priorRegCode As String = String.Empty
				Dim PriorSchCode As String = String.Empty
				Dim priorGlAccNum As String = String.Empty
				Dim saveEntry As Boolean = False
				Dim glAccountCounter As Integer = 0

				_outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine, vbTab)
				For Each glAcctSummary In glz
					glAccount = $"{glAcctSummary.RegionCode}.{glAcctSummary.SchoolCode}.{glAcctSummary.GlAccountNumber}"
					' This is a control break. A group ends when the region.school.account label
					' changes, compared case-insensitively. Rows for one label must be contiguous,
					' and the region and school written are those of the group.
					If Not String.IsNullOrEmpty(priorGlAccNum) AndAlso String.Compare(glAccount, priorGlAcct, True) <> 0 Then
						glAccountCounter += 1
						'--- Write Data to File (cnt = 1)
						If glAcctCrossRef.ContainsKey(priorGlAcct.ToLower()) Then
							priorGlAcct = glAcctCrossRef(priorGlAcct.ToLower())
						End If

						' Only one side is adjusted per group: debit 100 and credit -30 become
						' debit 130 and credit 0, and a negative debit moves to credit the same
						' way.
						If totalCredit < Decimal.Zero Then
							totalDebit += Math.Abs(totalCredit)
							totalCredit = Decimal.Zero
						ElseIf totalDebit < Decimal.Zero Then
							totalCredit += Math.Abs(totalDebit)
							totalDebit = Decimal.Zero
						End If

						'----  Debug Logic to limit output file record to 5
						If EtlSharedClass.IsDemo AndAlso glAccountCounter >= 5 Then
							' Leaving here skips writing the fifth completed group, but saveEntry
							' is already True, so the block after the loop writes it, giving five
							' groups in all.
							Exit For
						End If

						' Groups that net to zero on both sides are left out.
						If totalCredit <> 0 OrElse totalDebit <> 0 Then
							' The format pads to at least sixteen integer digits with two
							' decimals, so 12.5 becomes "0000000000000012.50".
							_outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", priorRegCode, PriorSchCode, priorGlAcct, totalDebit.ToString("#0000000000000000.00"),
																				 totalCredit.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
						End If

						totalDebit = Decimal.Zero
						totalCredit = Decimal.Zero

					End If

					' These prior values describe the group being accumulated; they are written
					' when the next label differs or after the loop ends.
					priorGlAcct = glAccount
					priorGlAccNum = glAcctSummary.GlAccountNumber
					priorRegCode = glAcctSummary.RegionCode
					PriorSchCode = glAcctSummary.SchoolCode
					' Any account type other than Debit adds to the credit total.
					If glAcctSummary.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
						totalDebit += glAcctSummary.Amount
					Else
						totalCredit += glAcctSummary.Amount
					End If
					saveEntry = True
				Next

				'----  We need to write the last record of data to the file
				If saveEntry Then
					If glAcctCrossRef.ContainsKey(priorGlAcct.ToLower()) Then
						priorGlAcct = glAcctCrossRef(priorGlAcct.ToLower())
					End If

					If totalCredit < Decimal.Zero Then
						totalDebit += Math.Abs(totalCredit)
						totalCredit = Decimal.Zero
					ElseIf totalDebit < Decimal.Zero Then
						totalCredit += Math.Abs(totalDebit)
						totalDebit = Decimal.Zero
					End If

					If totalCredit <> 0 OrElse totalDebit <> 0 Then
						_outputDataSB.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}", priorRegCode, PriorSchCode, priorGlAcct, totalDebit.ToString("#0000000000000000.00"),
																			 totalCredit.ToString("#0000000000000000.00"), Environment.NewLine, vbTab)
					End If
				End If

			Catch ex As Exception
				Throw
			End Try
		End Sub

		Protected Overridable Sub ProcessDepositReports()
			Try
				' Unlike the ledger, each deposit is written as its own row with no grouping or
				' netting.
				Dim deps = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
				Dim glAccount As String
				Dim glAcctCrossRef As Dictionary(Of String, String)
				If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
					glAcctCrossRef = _iniDictionary("[GLAcctCrossRef]")
				Else
					glAcctCrossRef = New Dictionary(Of String, String)
				End If

				Dim depositCounter As Integer = 0
				_outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount",
																	 "TE Batch", Environment.NewLine, vbTab)
				For Each depSummary In deps
					depositCounter += 1
					glAccount = $"{depSummary.RegionCode}.{depSummary.SchoolCode}.{depSummary.GlAccountNumber}"
					' Same lowercased cross-reference lookup as the ledger, replacing the full
					' label.
					If glAcctCrossRef.ContainsKey(glAccount.ToLower) Then
						glAccount = glAcctCrossRef(glAccount.ToLower())
					End If

					' Post dates use a two-digit day, abbreviated month name and four-digit year;
					' Amount and IsTEBatch use their default text form.
					_outputDataSB.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}", depSummary.RegionCode, depSummary.SchoolCode, glAccount,
																		 depSummary.PostDate.ToString("dd MMM yyyy"),
																		 depSummary.SchoolDepositNumber, depSummary.Amount, depSummary.IsTEBatch, Environment.NewLine, vbTab)

					'----  Debug Logic to limit output file record to 5
					If EtlSharedClass.IsDemo AndAlso depositCounter >= 5 Then
						' Checked after the append, so at most five deposit rows are written.
						Exit For
					End If
				Next

			Catch ex As Exception
				Throw
			End Try
		End Sub

		Private Sub ProcessOperations()

			Dim excelApp As Excel.Application = Nothing
			Dim workBook As Excel.Workbook = Nothing
			Dim workSheet As Excel.Worksheet = Nothing

			'---- Validate that excel workbook exists or exit
			Try
				' The Throw only feeds the local Catch, which turns a missing workbook into a
				' message box and a return.
				If Not IO.File.Exists(_extractFilePath) Then
					Throw New ArgumentException($"Excel Workbook {_extractFilePath} does not exist.")
				End If
			Catch ex As Exception
				MessageBox.Show($"{ex.Message}", "Excel Workbook Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
				Exit Sub
			End Try

			_parentForm.PB_Ops.Visible = True
			_parentForm.PB_Ops.Value = 0
			_parentForm.BtnExit.Enabled = False
			_parentForm.BtnStart.Enabled = False
			_parentForm.Cbx_PeriodEndingDate.Enabled = False
			_parentForm.Cbx_Regions.Enabled = False

			' When opening fails nothing more happens here and OpsCompleted stays False.
			If EtlSharedOpsClass.OpenExcelWorkSheet(excelApp, workBook, workSheet, _extractFilePath, _workSheetName) Then
				_parentForm.PB_Ops.Value = 5
				If workBook.ReadOnly Then
					_parentForm.Cursor = Cursors.Default
					MessageBox.Show($"Unable to continue since this Excel Workbook is currently in a Read Only state.{Environment.NewLine}This indicates the file is currently in use or has had the Read Only File Attribute set.{Environment.NewLine}", "Read Only Excel Workbook",
												 MessageBoxButtons.OK, MessageBoxIcon.Error)
					' On each early exit after a successful open, the COM objects go through the
					' shared cleanup.
					EtlSharedClass.CleanupExcelComObjectAfterError(excelApp, workBook, workSheet)
					Return
				End If

				Try
					Dim opsDict As New Dictionary(Of String, Dictionary(Of String, String))
					_parentForm.LblProgress.Text = "Validating "
					' DoEvents lets the form repaint the label before the long load blocks the UI
					' thread.
					Application.DoEvents()
					GetOperationData(opsDict)
					' GetOperationData must fill opsDict first; LoadExcelSheet then writes it into
					' the sheet and reports progress through the form.
					EtlSharedOpsClass.LoadExcelSheet(workSheet, opsDict, _regionId, _parentForm)

				Catch ex As Exception
					MessageBox.Show(ex.Message, "Error Loading Operations Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
					EtlSharedClass.CleanupExcelComObjectAfterError(excelApp, workBook, workSheet)
					Exit Sub
				End Try

				' Saving runs outside the Try, so its exceptions go to the caller rather than to
				' the message box above.
				EtlSharedOpsClass.SaveExcelWorkSheet(excelApp, workBook, workSheet, _extractFilePath)

				_opsCompleted = True

			End If
		End Sub

		Private Sub GetOperationData(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
			Try
				_parentForm.LblProgress.Text = "Validating"
				Application.DoEvents()

				' The shared dictionaries are reset before both loads, which fill opsDictionary in
				' order: school and region rows first, then the generic lists.
				EtlSharedOpsClass.InitializeOperationsSharedDictionaries()

				'----- Sheet 1 -  Name=Schools  =>  Operations Tab, Salary/Hourly, School Tab, Invoices Tab, Sheet 1 - Expenses
				EtlSharedOpsClass.LoadSchoolsAndRegionsRows(opsDictionary, _startDate, _endDate)

				'---- Sheets 2 - 4 - Names:  EmployeesList, InsuranceList and ProductList
				EtlSharedOpsClass.LoadOperationGenericData(opsDictionary, _iniDictionary, _regionId, _startDate, _endDate, EtlSharedClass.UserId, _parentForm)

			Catch ex As Exception
				' Only the original message is carried into the new exception, which
				' ProcessOperations then shows.
				Throw New Exception($"Error gathering Generic Operations Data.{Environment.NewLine}Error message: {ex.Message}")
			End Try
		End Sub

#End Region

	End Class
End Namespace
