Imports System.Text
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports CorporateV10.Data.Collections
Imports System.IO

Namespace BusinessLayer.Center
	Public Class Center8852926458
		Implements IEtl

#Region " Private Members "
		Private ReadOnly _filename As String
		Private ReadOnly _folderName As String
		Private ReadOnly _startDate As Date = #1/1/1900#
		Private ReadOnly _endDate As Date = #1/1/1900#
		Private ReadOnly _regionId As Integer 'Allows subdivision by region

		Private _glFileKey As Integer

		Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
		Private _outputDataSb As StringBuilder

#End Region '/Private Members

#Region "Constructors"

		''' <summary>
		''' CenterCommaSeparatedText Constructor. Saves new files with comma separated text
		''' </summary>
		''' <param name="folder">Folder in which to save the files</param>
		''' <param name="filename">Name of the file to save</param>
		''' <param name="targetUsage">Marker for how the data will be used</param>
		''' <param name="iniDictionary">A sorted List of sections containing a sorted Dictionary of key/pair values</param>
		''' <param name="startDate">Beginning date range</param>
		''' <param name="endDate">Ending date range</param>
		''' <param name="regionid">Region identifier to filter schools, if needed</param>
		''' <remarks>This routine requires a valid file name. Developer must assure a valid file name is passed to routine</remarks>
		Public Sub New(folder As String, filename As String, targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)
			Try
				_folderName = folder.Trim
				_filename = filename.Trim
				_startDate = startDate
				_endDate = endDate
				_regionId = regionid
				_iniDictionary = iniDictionary

				' All work happens inside the constructor; the instance holds no result worth
				' keeping afterwards.
				If targetUsage = UsageContent.Payroll Then
					ProcessPayroll()
				ElseIf targetUsage = UsageContent.General_Ledger Then
					_glFileKey = 0
					ProcessGeneralLedger()
					ProcessDepositReports()
					Dim message As String = "No files have been created"
					If _glFileKey = 1 Then
						message = "A General Ledger file has been created."
					ElseIf _glFileKey = 2 Then
						message = "A Deposit Report  file has been created."
					ElseIf _glFileKey = 3 Then
						message = "Both General Ledger and Deposit Report files have been created."
					End If
					MessageBox.Show(message, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
				Else
					Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
				End If
			Catch ex As Exception
				Throw
			End Try
		End Sub

		Private Sub ProcessPayroll()
			Try
				'Initialize output data
				_outputDataSb = New StringBuilder(1000000)

				'Retrieve the batch id for the ADP run
				Dim batchId As String = INI_SharedFileHander.RetrieveBaseValue("[ADPBatch]", "batch", _iniDictionary)
				' The batch ID is required before anything is read, because every output row
				' carries it.
				If batchId.Trim.Trim.Length = 0 Then
					MessageBox.Show("Missing batch=XXX under [ADPBatch] in configuration file.", "Missing Batch ID", MessageBoxButtons.OK, MessageBoxIcon.Information)
					Exit Sub
				End If

				' Generate a new payroll error dictionary
				Dim errorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()

				' Grab the list of schools
				Dim schoolDict As Dictionary(Of Integer, School) = Schools.LoadSchoolDetailsAllSchoolsDictionay

				'Save Payroll Import file
				Dim payrollErroredFileName As String = $"{_folderName}\{_filename}"

				' Retrieve the time cards for the dates range and region (0 = All Regions)
				Dim timeCardsSummariesList As BindingList(Of TCSummaryHoursByPayCodeItem) = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(_regionId, _startDate, _endDate)

				' Remove any time cards in the collection we are to skip either because they are legacy time cards or have an OT|LEG flag. Flags are set in the [SkipWorkCode] section of the INI file.
				Call EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardsSummariesList, _iniDictionary)
				' If there are no time card skip processing
				If timeCardsSummariesList.Count = 0 Then
					MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
					Exit Sub
				End If

				' Verify each entry in the [ADPExtraHours] INI section of our INI file
				If Not EtlSharedPayrollClass.ValidateAdpExtraHours(_iniDictionary) Then
					Exit Sub
				End If

				'Retrieve the employee key for this region
				Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)
				If employeeKey.Trim.Length = 0 Then
					Dim msg As String = $"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key."
					MessageBox.Show(msg, "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
					Exit Sub
				End If

				'Get collection of paycodes
				Dim paycodesDict As Dictionary(Of Integer, PayCode) = CorporateV10.Data.Collections.Paycodes.LoadPayCodeDictionary

				Dim quitProcessing As Boolean
				' Get Dictionary associating PersonID with Payroll identifier stored in Zalnevel used for employee key (SSN number, employee ID number or a user defined field)
				Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
				' If key is not SSN load and validate it
				If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then

					' Zalnevel is using ID number for the employee key field.
					If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
						personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardsSummariesList)
						' Zalnevel is using a User Defined Field for the employee key field.
					Else
						personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardsSummariesList)
					End If

					' Check for errors in the personSsnUdfDict. Right now we are just checking for duplicate keys.
					Dim isErrorsDetectedInZalnevelSSNKey As Boolean = ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey, personSsnudfDict, schoolDict, errorDict)
					If isErrorsDetectedInZalnevelSSNKey Then
						quitProcessing = True
					End If

					' Check for LocalSourceValidFilePath in INI file. If it is there use it to create a dictionary associating SSN with EmplKey. Both should be unique.
					Dim localSourceValidFilePath As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "verifyfilepath", _iniDictionary).Trim
					' The verify file is only consulted when the employee key is not ZalnevelSSN.
					If localSourceValidFilePath.Trim.Length > 0 Then

						' Throw an error if we cant find the file listed in the INI.
						If Not File.Exists(localSourceValidFilePath) Then
							Dim msg As String = $"The unable to find verify file {localSourceValidFilePath}.{Environment.NewLine}Please insure you have the correct file path for your verify file in the CorporateV10.txt File."
							MessageBox.Show(msg, "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
							Exit Sub
						End If

						' Check for errors in the personSsnUdfDict. Right now we are just checking for duplicate keys.
						Dim abortDueToKeyErrors As Boolean = EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, schoolDict, errorDict)
						If abortDueToKeyErrors Then
							quitProcessing = True
						End If

						' Load and Validate Import Verify File.
						Dim importSsnKeyDict = New Dictionary(Of String, String)
						' Load this with our Ssn to Key (EmployeeId for example)
						Dim isErrorInImportVerifyFileEncountered As Boolean = LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDict, localSourceValidFilePath, errorDict, employeeKey)
						If isErrorInImportVerifyFileEncountered Then
							quitProcessing = True
						End If
						' Validate our SSN to Key Dictionary with the data from the Zalnevel file.
						Dim isProblemEncounteredWithUdfFileData As Boolean = EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, timeCardsSummariesList, importSsnKeyDict, personSsnudfDict, schoolDict, errorDict, "-")
						If isProblemEncounteredWithUdfFileData Then
							quitProcessing = True
						End If

					End If

					' For SSN check for an indication of a bad d/b setup
				Else
					personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey, timeCardsSummariesList)
					Dim abortDueToKeyErrors As Boolean
					abortDueToKeyErrors = EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict, schoolDict, errorDict)
					If abortDueToKeyErrors Then
						quitProcessing = True
					End If
				End If

				' Make sure we have company codes loaded for all identified schools
				For Each item In timeCardsSummariesList
					' Grab the company code for school we are checking.
					Dim companyCode As String = schoolDict(item.PrimarySchoolID).Code
					' One error is recorded per time card, so a missing company code can appear
					' many times in the report.
					Dim companyName As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", companyCode.ToLower, _iniDictionary)
					If companyName.Trim.Trim.Length = 0 Then
						Dim msg As String = $"Required [ADPCompanyCode] for school code {companyCode} is missing from CorporateV10.txt file."
						EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, schoolDict(item.PrimarySchoolID).SchoolName, "Unknown Company", msg, errorDict)
						quitProcessing = True
					End If
				Next

				'Quit output of file
				If quitProcessing Then
					' The error report goes to the same path the combined payroll file uses on a
					' successful run.
					Dim msg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {payrollErroredFileName} for your review"
					Call EtlSharedPayrollClass.OutputErrorInformation(errorDict, payrollErroredFileName, msg)
					Exit Sub
				End If

				' Check for skip person in INI file
				Dim employeeSkipList As Dictionary(Of String, String) = Nothing
				If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
					employeeSkipList = _iniDictionary.Item("[EmployeeSkip]")
				End If
				' If we have any employees to skip
				If employeeSkipList IsNot Nothing Then
					' Iterate through finding any time cards for those people to skip and remove them
					For cardPosition As Integer = timeCardsSummariesList.Count - 1 To 0 Step -1
						Dim card = timeCardsSummariesList.Item(cardPosition)
						Dim personInfo = personSsnudfDict(card.PersonID)
						' The lookup uses the lowercased key, matching how the other INI lookups
						' in this class are done.
						If employeeSkipList.ContainsKey(personInfo.Key.ToLower) Then
							timeCardsSummariesList.Remove(card)
						End If
					Next
				End If

				'Build and save the payroll file
				BuildPayrollOutputFile(timeCardsSummariesList, paycodesDict, personSsnudfDict, schoolDict)

			Catch ex As Exception
				Throw
			End Try
		End Sub

		''' <summary>
		''' A routine for validating person id to Ssn key are loaded for each school. This includes Zalnevel SSN keys as well as User defined fields. Will check for duplicate keys.
		''' </summary>
		''' <param name="personIdSsnudfStructureDict">The Dictionary to be validated</param>
		''' <param name="employeeKey">key being used for</param>
		''' <param name="schoolsDict">Our active school list</param>  
		''' <param name="errorDict">Used for reporting errors</param> 
		''' <returns>Boolean Returns True if it encountered any errors</returns>
		Private Function ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey As String, personIdSsnudfStructureDict As Dictionary(Of Integer, SSN_Key), ByRef schoolsDict As Dictionary(Of Integer, School), ByRef errorDict As Dictionary(Of PayrollError, List(Of String))) As Boolean
			' Returns True when any key is blank, lacks the "company code|adp number" form, has
			' too long an ADP part, or is shared by more than one person. Every problem found is
			' recorded in errorDict.
			Dim problemEncounteredWithZalnevelData As Boolean
			Dim processedZalnevelSsn As New List(Of String)
			Dim duplicateIndexer As New Dictionary(Of String, List(Of SSN_Key))
			Dim duplicateZalnevelSsnList As List(Of SSN_Key)

			Dim splitList As String()
			' The ADP number part after "|" is limited to 6 characters after trimming. Its digits
			' are not checked.
			Dim maxAdp1DigitNumber As Integer = 6
			For Each employeeRecord In personIdSsnudfStructureDict
				'Get ssn key to work with
				Dim personInfo As SSN_Key = employeeRecord.Value

				' The blank test comes first in the chain below, so an empty key is reported as
				' blank rather than as unformatted.
				splitList = Split(personInfo.Key.Trim, "|")

				personInfo = employeeRecord.Value

				If personInfo.Key.Trim.Length = 0 Then
					EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(personInfo.SchoolId).Code, personInfo.Name, $"Zalnevel {employeeKey} is Blank", errorDict)
					problemEncounteredWithZalnevelData = True

					'New formatting, 1 digit = Company code in Zalnevel, 1 digit + adp number = ADPID
				ElseIf splitList.Length = 1 Then
					EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(personInfo.SchoolId).Code, personInfo.Name, $"Zalnevel {employeeKey} {personInfo.Key.Trim} is not properly formatted (company code|adp number)", errorDict)
					problemEncounteredWithZalnevelData = True
				ElseIf splitList(1).Trim.Length > maxAdp1DigitNumber Then
					EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(personInfo.SchoolId).Code, personInfo.Name, $"The ADP Number part of the Zalnevel {employeeKey} {personInfo.Key.Trim} is {splitList(1).Trim}. {splitList(1).Trim} is greater then the maximum allowed size of {maxAdp1DigitNumber} digits", errorDict)
					problemEncounteredWithZalnevelData = True

					' Check for duplicate data
				Else
					' Keys are compared trimmed and case-sensitive. The first holder of a key is
					' stored with it, so when a duplicate appears, every holder, including the
					' first, is reported below. Example: two people with "1|123" give two error
					' lines.
					If processedZalnevelSsn.Contains(personInfo.Key.Trim) Then
						duplicateIndexer.Item(personInfo.Key.Trim).Add(employeeRecord.Value)
						problemEncounteredWithZalnevelData = True
					Else
						processedZalnevelSsn.Add(personInfo.Key.Trim)
						duplicateZalnevelSsnList = New List(Of SSN_Key)
						duplicateZalnevelSsnList.Add(employeeRecord.Value)
						duplicateIndexer.Add(personInfo.Key.Trim, duplicateZalnevelSsnList)
					End If
				End If
			Next

			For Each duplicateRecord In duplicateIndexer
				If duplicateRecord.Value.Count > 1 Then
					For Each zalnevelSsnItem In duplicateRecord.Value
						EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(zalnevelSsnItem.SchoolId).Code, zalnevelSsnItem.Name, $"{String.Format("Duplicate Zalnevel " & employeeKey & " {0}", zalnevelSsnItem.Key.Trim)}", errorDict)
						problemEncounteredWithZalnevelData = True
					Next
				End If
			Next

			Return problemEncounteredWithZalnevelData

		End Function

		''' <summary>
		''' Loads the verify file as SSN to employee key pairs into importSsnKeyDictionary. Returns
		''' True if any SSN or employee key repeats; the first pair seen for an SSN is kept.
		''' </summary>
		Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As Dictionary(Of String, String), filePath As String, ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), employeeKey As String) As Boolean
			Dim problemEncounteredWithFile As Boolean
			Dim ssnTxt As String
			Dim employeeKeyString As String
			Dim separatorComma As String = ","
			Dim content As String

			Dim processedNewId As New List(Of String)
			Dim regex As Regex = New Regex("\s+")
			Using importFileReader As StreamReader = New StreamReader(filePath)
				Try
					Do While importFileReader.Peek <> -1
						' Runs of whitespace are collapsed to one space, but fields are not
						' trimmed, so the SSN dictionary key keeps any surrounding space. The
						' employee key duplicate check trims.
						content = regex.Replace(importFileReader.ReadLine, " ")

						Dim record As String() = Split(content, separatorComma)
						' Lines with fewer than two comma fields are ignored, and fields after the
						' second are unused.
						If record.Length > 1 Then
							ssnTxt = record(0)
							employeeKeyString = record(1)
							If importSsnKeyDictionary.ContainsKey(ssnTxt) Then
								problemEncounteredWithFile = True
								EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssnTxt, employeeKeyString, $"The SSN {ssnTxt} is duplicated in CorporateV10.txt file.", errorDict)
							Else
								importSsnKeyDictionary.Add(ssnTxt, employeeKeyString)
							End If


							If processedNewId.Contains(employeeKeyString.Trim) Then
								problemEncounteredWithFile = True
								EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File, ssnTxt, employeeKeyString, $"{employeeKey} {employeeKeyString} is duplicated in CorporateV10.txt file.", errorDict)
							Else
								processedNewId.Add(employeeKeyString.Trim)
							End If

						End If
					Loop
				Catch ex As Exception
					Throw
				Finally
					importFileReader.Close()
				End Try
			End Using

			Return problemEncounteredWithFile
		End Function

#Region "Payroll Export building subs"

		''' <summary>
		''' Process the payroll format
		''' </summary>
		''' <param name="timeCardSummary">A collection of time card data</param>
		''' <param name="paycodesDict">A Dictionary containing paycode items</param>
		''' <param name="personSsnudfDict">Dictionary of person id to Ssn_Key Processes</param>
		''' <param name="schoolsDict">Dictionary of Schools</param>
		''' <remarks>This is just a conditional selctor based upon the format code.</remarks>
		Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), schoolsDict As Dictionary(Of Integer, School))
			'If query result is empty
			If timeCardSummary.Count = 0 Then
				Exit Sub
			End If

			'Create the string to contain the lines of text know as records
			Dim lineContent As StringBuilder

			'Declare the ADP standard export line of text with column headers
			Dim headerRecord As String = "Co Code,Batch ID,File #,Reg Hours,O/T Hours"
			Dim hours3 As Integer
			Dim hours4 As Integer

			'If a padding value was specified, set the quantity
			Dim tempHours3 As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", _iniDictionary).Trim
			If tempHours3.Length = 0 Then
				hours3 = 0
			ElseIf Not IsNumeric(tempHours3) Then
				Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
			Else
				hours3 = Integer.Parse(tempHours3)
			End If

			'If a padding value was specified, set the quantity
			Dim tempHours4 As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", _iniDictionary).Trim
			If tempHours4.Length = 0 Then
				hours4 = 0
			ElseIf Not IsNumeric(tempHours4) Then
				Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
			Else
				hours4 = Integer.Parse(tempHours4)
			End If

			' Each Hours 3 and Hours 4 slot adds a code/amount column pair. Example: hours3=2 and
			' hours4=1 append six columns. BuildApdGeneralOutputFileBySchool parses the same INI
			' values to size each row, so both parses must agree or rows and header differ in
			' column count.
			For i As Integer = 1 To hours3
				headerRecord += ",Hours 3 Code,Hours 3 Amount"
			Next
			For i As Integer = 1 To hours4
				headerRecord += ",Hours 4 Code,Hours 4 Amount"
			Next

			'Save record to our global StringBuilder
			_outputDataSb.AppendFormat("{0}{1}", headerRecord, Environment.NewLine)

			'Create School List
			Dim companyCodeList As New List(Of String)
			Dim dataByCompany As New Dictionary(Of String, String)

			' First Pass - create list of companies and build the record
			Call BuildApdGeneralOutputFileBySchool(timeCardSummary, _iniDictionary, personSsnudfDict, paycodesDict, companyCodeList, dataByCompany, schoolsDict, "@@")

			' Sort the list of company code with the underscore entries at the begging of the list
			companyCodeList.Sort()

			' We extract the prefix from each COMPANY_XXXXXX
			Dim prefixRegex As Regex = New Regex("^[0-9a-zA-Z]*_")

			' Create a dictionary of company code prefixes that each point to a dictionary of COMPANY_XXXXXX
			Dim templateDict As New Dictionary(Of String, Dictionary(Of String, String))

			' Iterate through the list of sorted company codes
			For Each entry In companyCodeList

				' Extract the prefix
				Dim prefix As String = prefixRegex.Match(entry).Value.TrimEnd("_"c)

				' Check to see if we have this prefix in the template dictionary. If so add this code and data.
				If templateDict.ContainsKey(prefix) Then
					templateDict(prefix).Add(entry, dataByCompany(entry))
					' If not add the prefix to the template dictionary and add this code and data
				Else
					Dim newDict As New Dictionary(Of String, String)
					templateDict.Add(prefix, newDict)
					templateDict(prefix).Add(entry, dataByCompany(entry))
				End If
			Next

			Dim resultsDataSb As New StringBuilder(100000)
			' Cycle through the prefixes in the template Dictionary 
			For Each template In templateDict

				' Fetch the batch number from the ini file
				Dim batchNumber As String = INI_SharedFileHander.RetrieveBaseValue("[ADPBatch]", "batch", _iniDictionary).Trim

				'Declare the StringBuilder
				lineContent = New StringBuilder(100000)

				'Save record to our prefix StringBuilder
				lineContent.AppendFormat("{0}{1}", headerRecord, Environment.NewLine)

				' Add our prefix entries to the grand total
				resultsDataSb.AppendFormat("{1}---------- Payroll for school {0} ----------{1}", template.Key, Environment.NewLine)
				resultsDataSb.AppendFormat("{0}{1}", headerRecord, Environment.NewLine)

				' Switch from tracking to a list for sorting
				Dim dataList As New List(Of String)
				' Load an unsorted list
				For Each item In template.Value
					' The "@@" marker written into the Batch ID column during the first pass is
					' replaced here by the [ADPBatch] batch value. Any row built without that
					' marker would keep whatever batch text it was given.
					dataList.Add(item.Value.Replace("@@", batchNumber))
				Next
				' Rows start with company code, batch and File #, so within a company they end up
				' ordered by ADP number as text, e.g. "10" before "9".
				dataList.Sort()

				' Cycle through the data and export it.
				For Each item In dataList
					'Add record to our prefix StringBuilder, include batch file name in output
					lineContent.Append(item)

					' Add our entries to the grand total
					resultsDataSb.Append(item)
				Next

				Dim filePath As String = $"{_folderName}\{template.Key + _filename}"
				'Save the file
				FileHelper.SaveDataToFile(lineContent.ToString, filePath)

			Next

			' The combined file uses _filename unchanged, while each company file at the line
			' above is the company prefix followed by _filename. Example: "ABC" + "payroll.csv"
			' gives "ABCpayroll.csv".
			Dim gTotalFilePath As String = $"{_folderName}\{_filename}"
			'Save the file
			FileHelper.SaveDataToFile(resultsDataSb.ToString, gTotalFilePath)

			MessageBox.Show("Results successfully saved", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
		End Sub

		Private Sub BuildApdGeneralOutputFileBySchool(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByRef paycodesDict As Dictionary(Of Integer, PayCode), ByRef outputList As List(Of String), ByRef outputDict As Dictionary(Of String, String), schoolsDict As Dictionary(Of Integer, School), Optional specialBatch As String = "")

			Try
				Dim companyName As String
				Dim hours3 As Integer
				Dim hours4 As Integer

				' Load extra hour codes from the INI file.
				Dim extraHoursDict As Dictionary(Of String, String) = iniDictionary.Item("[ADPExtraHours]")

				Dim tempHours3 As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", iniDictionary).Trim
				' If we don't have a value just set hours3 to zero
				If tempHours3.Length = 0 Then
					hours3 = 0
					' Throw an error if hours3 isnt numeric
				ElseIf Not IsNumeric(tempHours3) Then
					Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
				Else
					hours3 = Integer.Parse(tempHours3)
				End If

				' Get the number of blank extra fields for Hours 4 entries
				Dim tempHours4 As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", iniDictionary).Trim
				' If we don't have a value just set hours4 to zero
				If tempHours4.Length = 0 Then
					hours4 = 0
					' Throw an error if hours4 isnt numeric
				ElseIf Not IsNumeric(tempHours4) Then
					Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
				Else
					hours4 = Integer.Parse(tempHours4)
				End If

				Dim adpSchoolDictionary As New Dictionary(Of String, AdpRecord)
				' Iterate through the time card summaries and build a list of school/employee combinations
				For Each timeCard In timeCardSummary
					companyName = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", schoolsDict(timeCard.PrimarySchoolID).Code.ToLower, iniDictionary).Trim
					' The key begins with the company name, so sorting the keys groups rows by
					' company. The prefix regex later takes everything before the first "_" as the
					' company. Example: "ABC_Jane Doe_42_7" gives prefix "ABC". Including PersonID
					' and PrimarySchoolID means one person at one primary school yields a single
					' output row, however many pay code summaries they have.
					Dim compositeKey As String = $"{companyName}_{timeCard.PersonName}_{timeCard.PersonID}_{timeCard.PrimarySchoolID}"

					If adpSchoolDictionary.ContainsKey(compositeKey) Then
						EtlSharedPayrollClass.FillAdpHours(timeCard, extraHoursDict, adpSchoolDictionary(compositeKey), paycodesDict, iniDictionary)
					Else
						adpSchoolDictionary.Add(compositeKey, BuildNewADPRecord(hours3, hours4, companyName, personSsnudfDict, timeCard))
						EtlSharedPayrollClass.FillAdpHours(timeCard, extraHoursDict, adpSchoolDictionary(compositeKey), paycodesDict, iniDictionary)
					End If
				Next

				' Loop through the organized output structure
				For Each person In adpSchoolDictionary
					Dim adpRecord As AdpRecord = person.Value

					' Declare variables for additional hours now
					Dim addtionalHours As String = ""
					For Each hours In person.Value.HoursDict
						' Skip standard hours
						If String.Compare(hours.Key, "ST", True) = 0 OrElse String.Compare(hours.Key, "OT", True) = 0 Then
							Continue For
						End If
						' If we have a blank code for an Hours3 or Hours4 entry
						If String.Compare(hours.Value.Code, "none", True) = 0 Then
							' Add two commas to represent any blank Hours3 or Hours4 fields 
							addtionalHours += ",,"
						Else
							' Amounts use "#0.00", e.g. 7.5 becomes "7.50" and 0.25 becomes
							' "0.25".
							addtionalHours += $",{hours.Value.Code},{hours.Value.Amount:#0.00}"
						End If
					Next

					' Now add the standard ADP hours and company name plus any 3 hours and 4 hour entries
					Dim tempString As String = $"{adpRecord.Company},{specialBatch},{adpRecord.EmplAdp},{adpRecord.HoursDict("ST").Amount.ToString("#0.00")},{adpRecord.HoursDict("OT").Amount.ToString("#0.00")}{addtionalHours}{Environment.NewLine}"

					Dim compositeKey As String = person.Key

					outputDict.Add(compositeKey, tempString)
					outputList.Add(compositeKey)

				Next
			Catch ex As Exception
				Throw
			End Try
		End Sub

		''' <summary>
		''' Every record starts with ST and OT at zero plus one "none" slot per Hours3/Hours4 count.
		''' FillAdpHours then adds into these slots.
		''' </summary>
		Private Function BuildNewADPRecord(hours3 As Integer, hours4 As Integer, companyName As String, ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), ByRef timeCardInfo As TCSummaryHoursByPayCodeItem) As AdpRecord
			' Starting pay hours layout
			Dim tempHours As New Dictionary(Of String, AdpHoursRecord)

			' Initialize standard hours
			tempHours.Add("ST", New AdpHoursRecord("ST", 0))
			tempHours.Add("OT", New AdpHoursRecord("OT", 0))

			' Create the data for any hours 3 fields
			For i = 1 To hours3
				tempHours.Add($"Hours3{i}", New AdpHoursRecord("none", 0))
			Next

			' Create the data for any hours 4 fields
			For i = 1 To hours4
				tempHours.Add($"Hours4{i}", New AdpHoursRecord("none", 0))
			Next
			' Create an array to grab ADP#
			Dim splitListTemp As String() = Split(personSsnudfDict(timeCardInfo.PersonID).Key, "|")

			' The File # column is the text after the first "|" in the person's key. The key must
			' therefore contain a "|"; ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors
			' rejects keys without one whenever that check has run.
			Return New AdpRecord(companyName, splitListTemp(1), timeCardInfo.PrimarySchoolID, timeCardInfo.SchoolID, tempHours)
		End Function

#End Region '/Payroll Export building subs

#End Region '/Constructors

#Region "Export to General Journal"

		Private Sub ProcessGeneralLedger()
			Try
				Dim result As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)
				Dim lineContent As New StringBuilder(100000)

				Dim glNumberCrosRef As Dictionary(Of String, String) = If(_iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0, _iniDictionary("[GLAcctCrossRef]"), New Dictionary(Of String, String))

				Dim accumulatedDebit As Decimal
				Dim accumulatedCredit As Decimal
				Dim regionCode As String = String.Empty
				Dim school As String = String.Empty
				Dim glNumber As String = String.Empty
				Dim wasRecordAdded As Boolean

				lineContent.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)

				For Each entry In result
					'On a break record, save
					If Not String.IsNullOrEmpty(glNumber) AndAlso (String.Compare(entry.GlAccountNumber, glNumber, True) <> 0 OrElse String.Compare(entry.SchoolCode, school, True) <> 0 OrElse String.Compare(entry.RegionCode, regionCode, True) <> 0) Then
						' The cross-reference is looked up by lowercased account number and
						' changes only the number written to the file.
						If glNumberCrosRef.ContainsKey(glNumber.ToLower) Then
							glNumber = glNumberCrosRef.Item(glNumber.ToLower)
						End If
						' A negative total is moved to the opposite column as a positive amount.
						' Example: credit -25.00 becomes debit 25.00, credit 0.
						If accumulatedCredit < 0 Then
							accumulatedDebit += Math.Abs(accumulatedCredit)
							accumulatedCredit = 0
						ElseIf accumulatedDebit < 0 Then
							accumulatedCredit += Math.Abs(accumulatedDebit)
							accumulatedDebit = 0
						End If
						' Groups that total zero on both sides are not written.
						If accumulatedCredit <> 0 OrElse accumulatedDebit <> 0 Then
							' The format pads to 16 integer digits, e.g. 1234.5 becomes
							' "0000000000001234.50".
							lineContent.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, school, glNumber, accumulatedDebit.ToString("#0000000000000000.00"), accumulatedCredit.ToString("#0000000000000000.00"), Environment.NewLine)
						End If
						accumulatedDebit = 0
						accumulatedCredit = 0
					End If

					glNumber = entry.GlAccountNumber
					regionCode = entry.RegionCode
					school = entry.SchoolCode
					' A GlaccountType of -1 counts as a debit; any other value counts as a credit.
					If entry.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
						accumulatedDebit = accumulatedDebit + entry.Amount
					Else
						accumulatedCredit = accumulatedCredit + entry.Amount
					End If
					wasRecordAdded = True
				Next

				' The last group never meets a break, so it is flushed here. With no entries, only
				' the header is written.
				If wasRecordAdded Then
					If glNumberCrosRef.ContainsKey(glNumber.ToLower) Then
						glNumber = glNumberCrosRef.Item(glNumber.ToLower)
					End If
					If accumulatedCredit < 0 Then
						accumulatedDebit += Math.Abs(accumulatedCredit)
						accumulatedCredit = 0
					ElseIf accumulatedDebit < 0 Then
						accumulatedCredit += Math.Abs(accumulatedDebit)
						accumulatedDebit = 0
					End If
					If accumulatedCredit <> 0 OrElse accumulatedDebit <> 0 Then
						lineContent.AppendFormat("{0},{1},{2},{3},{4}{5}", regionCode, school, glNumber, accumulatedDebit.ToString("#0000000000000000.00"), accumulatedCredit.ToString("#0000000000000000.00"), Environment.NewLine)
					End If
				End If

				'Save the file 
				Dim filePath As String = $"{_folderName}\GL{_filename}"
				FileHelper.SaveDataToFile(lineContent.ToString, filePath)

				' _glFileKey adds 1 here and 2 for deposit reports, so 3 means both files were
				' written. An exception in either leaves the constructor before any message is
				' shown.
				_glFileKey += 1
			Catch ex As Exception
				Throw
			End Try
		End Sub

		Private Sub ProcessDepositReports()
			Try
				Dim result As List(Of GLDepositReportSummaryInfo) = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)
				Dim lineContent As New StringBuilder(100000)

				Dim glNumberCrosRef As Dictionary(Of String, String) = If(_iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0, _iniDictionary("[GLAcctCrossRef]"), New Dictionary(Of String, String))

				Dim glNumber As String

				lineContent.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)

				For Each entry In result
					If glNumberCrosRef.ContainsKey(entry.GlAccountNumber.ToLower) Then
						glNumber = glNumberCrosRef.Item(entry.GlAccountNumber.ToLower)
					Else
						glNumber = entry.GlAccountNumber
					End If

					' The "MMM" month name follows the current culture. Amount uses default
					' formatting, unlike the padded GL columns.
					lineContent.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", entry.RegionCode, entry.SchoolCode, glNumber, entry.PostDate.ToString("dd MMM yyyy"), entry.SchoolDepositNumber, entry.Amount, entry.IsTEBatch, Environment.NewLine)
				Next

				'Save the file 
				Dim filePath As String = $"{_folderName}\DR{_filename}"
				FileHelper.SaveDataToFile(lineContent.ToString, filePath)

				_glFileKey += 2
			Catch ex As Exception
				Throw
			End Try
		End Sub

#End Region '/Export to General Journal

	End Class

End Namespace
