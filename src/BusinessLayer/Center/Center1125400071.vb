' Builds a comma-separated payroll extract for one region and date range and saves it to
' folder\filename. ProcessExtract picks the path by target usage, and only payroll does any work.
' ProcessPayroll loads the time card summaries, a person-to-key dictionary and the pay code
' dictionary. It then validates them against the settings dictionary, which also stamps the mapped
' ST/OT codes onto each card, then sums the cards into entries and formats and saves them. If
' validation finds errors, an error report goes to the same path instead. The settings, the
' schools loaded at construction and the error dictionary are shared by all steps.
Imports System.ComponentModel

Namespace BusinessLayer.Center
Public Class Center1125400071
#Region " Private Properties "

	Private ReadOnly folderName As String
	Private ReadOnly filename As String
	''' <summary>
	''' Built from the trimmed folder and file name joined by a backslash. It receives either the
	''' extract or, after failed validation, the error report.
	''' </summary>
	Private ReadOnly extractFilePath As String
	Private ReadOnly targetUsage As Support.UsageContent
	Private ReadOnly startDate As Date
	Private ReadOnly endDate As Date
	Private ReadOnly regionId As Integer
	''' <summary>
	''' Nested settings lookups, read through RetrieveBaseValue with bracketed section names such as
	''' "[SchoolCode]" and lowercased keys.
	''' </summary>
	Private ReadOnly iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
	''' <summary>
	''' Keyed by school ID. Every lookup indexes it directly with item.SchoolID.
	''' </summary>
	Private ReadOnly schoolsDict As Dictionary(Of Integer, Data.School)

	''' <summary>
	''' Replaced with a fresh dictionary at the start of each validation run, so errors never carry
	''' over between runs.
	''' </summary>
	Private payrollErrorDict As Dictionary(Of Support.PayrollError, List(Of String))

#End Region

#Region " Constructors "


	''' <summary>
	''' The dates default to 1/1/1900 and regionid to 0, since Nothing for an Integer is 0. The
	''' settings dictionary is stored by reference, so later changes the caller makes to it are seen
	''' here.
	''' </summary>
	Public Sub New(folder As String, filename As String, targetUsage As CorporateV10.Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
				   Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = Nothing)

		Try
			folderName = folder.Trim
			Me.filename = filename.Trim
			extractFilePath = $"{folderName}\{Me.filename}"

			Me.targetUsage = targetUsage
			Me.startDate = startDate
			Me.endDate = endDate
			Me.regionId = regionid
			Me.iniDictionary = iniDictionary

			' All schools are loaded once here, and every later school lookup uses this snapshot.
			schoolsDict = Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()

		Catch ex As Exception
			Throw
		End Try
	End Sub

#End Region

#Region " Public Methods "

	Public Sub ProcessExtract()

		' There is no Case Else, so a usage value not listed here returns without doing anything.
		Select Case targetUsage

			Case Support.UsageContent.Payroll
				ProcessPayroll()

			Case Support.UsageContent.Accounts_Payable

				Throw New NotImplementedException("Accounts_Payable")

			Case Support.UsageContent.General_Ledger

				Throw New NotImplementedException("General_Ledger")

			Case Support.UsageContent.Operations

				Throw New NotImplementedException("Operations")

		End Select

	End Sub

#End Region

#Region " Private Methods "

	''' <summary>
	''' The order matters. Validation must run before PreProcessTimeCards, because it removes
	''' skipped pay codes, marks skipped employees and writes SecondaryPayCode/SecondaryPayCodeOt
	''' onto each card. The grouping keys and output lines depend on those values.
	''' </summary>
	Private Sub ProcessPayroll()

		Dim timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem)
		Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, Data.SSN_Key)
		Dim paycodesDict As Dictionary(Of Integer, Data.PayCode)

		'The person ID is the zalnevel on the timecard
		timeCardSummary = Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByPayCode(regionId, startDate, endDate)

		If timeCardSummary Is Nothing OrElse timeCardSummary.Count = 0 Then
			MessageBox.Show("No time cards to process in the selected date range.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Return
		End If

		' Built from the full summary list, before validation removes any cards.
		zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
		paycodesDict = Data.Collections.Paycodes.LoadPayCodeDictionary()

		If Not ValidateSettingsAndData(timeCardSummary, zalnevelPersonSsnKeyDict, paycodesDict) Then
			Return
		End If

		Dim preProcessedTimeCards As BindingList(Of Data.TCSummaryHoursByPayCodeItem) = PreProcessTimeCards(timeCardSummary)

		Dim extractFile As Text.StringBuilder = MakeCustomFormatPayrollData(preProcessedTimeCards, zalnevelPersonSsnKeyDict)

		' The save result is only reported to the user; nothing else depends on it.
		If Support.FileHelper.SaveDataToFile(extractFile.ToString, extractFilePath) Then
			MessageBox.Show($"File Written:{Environment.NewLine}{extractFilePath}", "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Information)
		Else
			MessageBox.Show($"File Failed to Write:{Environment.NewLine}{extractFilePath}", "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End If

	End Sub

	''' <summary>
	''' Stops early, with a message box and no error file, when no cards remain or the employeekey
	''' setting is invalid. Otherwise it keeps checking every card and collects all errors before
	''' deciding. It changes the list passed in.
	''' </summary>
	Private Function ValidateSettingsAndData(timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem),
										 zalnevelPersonSsnKeyDict As Dictionary(Of Integer, Data.SSN_Key),
										 paycodesDict As Dictionary(Of Integer, Data.PayCode)) As Boolean

		payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()

		Dim errorDetected As Boolean = False

		' The count is checked right after, so the caller's list is expected to shrink in place.
		EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, iniDictionary)

		If timeCardSummary.Count = 0 Then

			MessageBox.Show("No time cards to process after removing PayCodes to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Return False
		End If

		' Skipped employees are only flagged, not removed. They still go through the pay code, key
		' and school checks below and are filtered out only when the file is formatted.
		EtlSharedPayrollClass.MarkRecordsForEmployeeSkip(timeCardSummary, zalnevelPersonSsnKeyDict, iniDictionary)

		Dim testForTcRecords As Boolean = False
		For Each item In timeCardSummary
			If item.EmployeeSkip = False Then
				testForTcRecords = True
				Exit For
			End If
		Next

		If testForTcRecords = False Then

			MessageBox.Show("No time cards to process after removing Employees to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Return False
		End If

		Dim employeeKeyStructure As String
		Dim validSsnKeyStructureList As List(Of String)

		' The section name comes from the region code, so a code of 5 reads "[PayrollRegion5]".
		employeeKeyStructure = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", iniDictionary)
		validSsnKeyStructureList = New List(Of String) From {
			"zalnevelidnum"
		}

		' The setting is lowercased before the check, so ZalnevelIDNum in any letter case is
		' accepted. It is the only accepted key structure.
		If employeeKeyStructure.Trim.Length = 0 OrElse Not validSsnKeyStructureList.Contains(employeeKeyStructure.ToLower) Then
			MessageBox.Show($"CorporateV10.txt for this region is missing the required ""employeekey=ZalnevelIDNum"" setting.{Environment.NewLine}Please add the required setting.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return False
		End If

		Dim secondaryPayCodeSt As String
		Dim secondaryPayCodeOt As String

		' Each card gets up to two mapping errors, one for ST and one for OT. A card whose pay
		' code ID is unknown records one error and skips mapping. Mapped codes must be one to
		' three characters, so "REG" passes and "REGL" fails.
		For Each item In timeCardSummary

			If Not paycodesDict.ContainsKey(item.Paycode) Then
				EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing PayCode", "", "PayCodeID: " & item.Paycode & ", is in use in Time Cards but not found in current Zalnevel PayCode collection.", payrollErrorDict)
				errorDetected = True
				Continue For
			End If

			Dim payCodeName As String = paycodesDict.Item(item.Paycode).PayCodeName.ToLower

			secondaryPayCodeSt = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayCodeST]", payCodeName, iniDictionary).Trim
			secondaryPayCodeOt = Support.INI_SharedFileHander.RetrieveBaseValue($"[PayCodeOT]", payCodeName, iniDictionary).Trim

			If String.IsNullOrEmpty(secondaryPayCodeSt) Then
				EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing PayCode Mapping ST", "", "PayCode: " & payCodeName & ", is in use in Time Cards but not mapped to a PayCodeST in the CorporateV10.txt file.", payrollErrorDict)
				errorDetected = True
			ElseIf secondaryPayCodeSt.Length > 3 Then
				EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "PayCode Format Validation", "", $"Mapped PayCode: {secondaryPayCodeSt} is greater than three characters in length, must be three or fewer characters.", payrollErrorDict)
				errorDetected = True
			End If

			If String.IsNullOrEmpty(secondaryPayCodeOt) Then
				EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing PayCode Mapping OT", "", "PayCode: " & payCodeName & ", is in use in Time Cards but not mapped to a PayCodeOT in the CorporateV10.txt file.", payrollErrorDict)
				errorDetected = True
			ElseIf secondaryPayCodeOt.Length > 3 Then
				EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "PayCode Format Validation", "", $"Mapped PayCode: {secondaryPayCodeOt} is greater than three characters in length, must be three or fewer characters.", payrollErrorDict)
				errorDetected = True
			End If

			'save the mapped paycode
			item.SecondaryPayCode = secondaryPayCodeSt
			' Mapped codes are stored even when too long. The errorDetected flag already blocks
			' the extract in that case.
			item.SecondaryPayCodeOt = secondaryPayCodeOt

		Next

		'have to stop if there are key errors as it affects the preprocessing of the time cards to a payroll basis
		If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyStructure, zalnevelPersonSsnKeyDict, schoolsDict, payrollErrorDict, 9) Then
			errorDetected = True
		End If

		Dim schoolCode As String

		For Each item In timeCardSummary

			' A missing person still goes through the school code check below, so one card can
			' report several errors.
			If Not zalnevelPersonSsnKeyDict.ContainsKey(item.PersonID) Then
				EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing Employee", "0", "Employee: " & item.PersonName & ", is in use in Time Cards but not found in current Zalnevel Person Ssn Key Dictionary.", payrollErrorDict)
				errorDetected = True

			Else
				Dim keyNum As String = zalnevelPersonSsnKeyDict.Item(item.PersonID).Key
				Dim keyNumInt As Integer
				' The key must parse as an Integer. "004512" passes, while "A4512" or "3000000000"
				' fails.
				If Not Integer.TryParse(keyNum, keyNumInt) Then
					EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Invalid EmployeeID IDNumber", schoolsDict(item.SchoolID).SchoolName, "Employee: " & item.PersonName.Trim & ", is in use in Time Cards but does not have a valid Employee Identification Number.", payrollErrorDict)
					errorDetected = True
				End If
			End If

			'validate the School Code Mapping
			'the File Specific sections
			schoolCode = Support.INI_SharedFileHander.RetrieveBaseValue($"[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower, iniDictionary).Trim

			' The school's code is lowercased to find its mapping. The mapped value must be 1 to
			' 22 characters after trimming.
			If String.IsNullOrEmpty(schoolCode) Then
				EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "Missing School Code", "", "School: " & schoolsDict(item.SchoolID).Code & ", is in use in Time Cards but is not mapped to a SchoolCode in the CorporateV10.txt file..", payrollErrorDict)
				errorDetected = True

			ElseIf schoolCode.Length > 22 Then
				EtlSharedPayrollClass.RecordPayrollError(Support.PayrollError.Issue_Other, "School Code Format Validation", "", $"Mapped School Code: {schoolCode} is greater than 22 characters in length, must be 22 or fewer characters.", payrollErrorDict)
				errorDetected = True
			End If
		Next

		' The error report is written to the extract path, so no payroll data is saved in this
		' run.
		If errorDetected Then
			'can not continue processing since there are records with errors
			Dim header As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {extractFilePath} for your review"
			EtlSharedPayrollClass.OutputErrorInformation(payrollErrorDict, extractFilePath, header)
			Return False
		End If

		Return True

	End Function

	''' <summary>
	''' Each line holds the quoted name, employee key, mapped code, school code and hours. The name
	''' is wrapped in double quotes so a comma inside it does not split the field. Entries from
	''' PreProcessTimeCards carry either ST or OT hours, never both, so each entry yields at most
	''' one line.
	''' </summary>
	Private Function MakeCustomFormatPayrollData(records As BindingList(Of Data.TCSummaryHoursByPayCodeItem), zalnevelPersonSsnKeyDict As Dictionary(Of Integer, Data.SSN_Key)) As Text.StringBuilder
		Dim formatString As String = "{0},{1},{2},{3},{4}" & Environment.NewLine

		' This only preallocates about a million characters; the builder grows if more are needed.
		Dim extractFile As New Text.StringBuilder(1000000)

		Dim schoolCode As String

		'has custom header
		If Support.INI_SharedFileHander.RetrieveBaseValue("[Options]", "includeheader", iniDictionary).ToLower.Trim.Equals("true") Then
			extractFile.AppendFormat(formatString, "Name", "ID", "PayCode", "LocCode", "Hours")
		End If

		For Each item In records

			If item.EmployeeSkip Then Continue For

			' The mapping was checked during validation, so it is non-empty and at most 22
			' characters here.
			schoolCode = Support.INI_SharedFileHander.RetrieveBaseValue($"[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower, iniDictionary).Trim

			If item.STHours > 0 Then
				extractFile.AppendFormat(formatString, """" & item.PersonName.Trim & """", zalnevelPersonSsnKeyDict.Item(item.PersonID).Key.Trim, item.SecondaryPayCode, schoolCode, item.STHours)
			End If

			If item.OTHours > 0 Then
				extractFile.AppendFormat(formatString, """" & item.PersonName.Trim & """", zalnevelPersonSsnKeyDict.Item(item.PersonID).Key.Trim, item.SecondaryPayCodeOt, schoolCode, item.OTHours)
			End If

		Next

		Return extractFile
	End Function

#Region " Pre Processing "

	''' <summary>
	''' Returns new items and leaves the input cards unchanged. Cards with zero ST and zero OT hours
	''' produce no entry at all.
	''' </summary>
	Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem)) As BindingList(Of Data.TCSummaryHoursByPayCodeItem)

		Dim summarizedPersonPayroll As New Dictionary(Of String, Data.TCSummaryHoursByPayCodeItem)

		Dim keyString As String
		For Each item In timeCardSummary

			If item.STHours > 0 Then

				' ST and OT hours go into separate entries keyed by employee school, work school,
				' person and mapped code, so cards with the same key are summed. For example, two cards for
				' person 12 at school 3 mapped to REG with 4 and 3.5 ST hours become one REG entry
				' of 7.5 hours.
				keyString = $"{item.EmployeeSchoolID}-{item.SchoolID}-{item.PersonID}-ST-{item.SecondaryPayCode}"

				If summarizedPersonPayroll.ContainsKey(keyString) Then
					'do math
					With summarizedPersonPayroll(keyString)
						.STHours += item.STHours
					End With
				Else
					'add item
					'don't forget to set for ST vs. OT
					Dim newItem As New Data.TCSummaryHoursByPayCodeItem

					With newItem
						.PersonID = item.PersonID
						.SecondaryPayCode = item.SecondaryPayCode
						' ST entries get an empty OT code and zero OT hours, so formatting emits
						' only their ST line.
						.SecondaryPayCodeOt = ""
						.STHours = item.STHours
						.OTHours = 0
						.EmployeeSchoolID = item.EmployeeSchoolID
						' The skip flag and the other copied fields come from the first card with
						' this key; later cards only add hours.
						.EmployeeSkip = item.EmployeeSkip
						.SchoolID = item.SchoolID
						.PersonName = item.PersonName
						.Paycode = item.Paycode
					End With

					summarizedPersonPayroll.Add(keyString, newItem)
				End If
			End If

			If item.OTHours > 0 Then

				' The "-OT-" part keeps OT entries separate from ST entries, even when both map to
				' the same code.
				keyString = $"{item.EmployeeSchoolID}-{item.SchoolID}-{item.PersonID}-OT-{item.SecondaryPayCodeOt}"
				If summarizedPersonPayroll.ContainsKey(keyString) Then
					'do math
					With summarizedPersonPayroll(keyString)
						.OTHours += item.OTHours
					End With
				Else
					'add item
					Dim newItem As New Data.TCSummaryHoursByPayCodeItem

					With newItem
						.PersonID = item.PersonID
						.SecondaryPayCode = ""
						.SecondaryPayCodeOt = item.SecondaryPayCodeOt
						.STHours = 0
						.OTHours = item.OTHours
						.EmployeeSchoolID = item.EmployeeSchoolID
						.EmployeeSkip = item.EmployeeSkip
						.SchoolID = item.SchoolID
						.PersonName = item.PersonName
						.Paycode = item.Paycode
					End With

					summarizedPersonPayroll.Add(keyString, newItem)
				End If
			End If
		Next

		' The caller receives this list of summed entries, not the original cards.
		Dim newBindingList As New BindingList(Of Data.TCSummaryHoursByPayCodeItem)

		For Each item In summarizedPersonPayroll
			newBindingList.Add(item.Value)
		Next

		Return newBindingList
	End Function

#End Region

#End Region

End Class
End Namespace
