Imports CorporateV10.Support.FileHelper
Imports CorporateV10.Support.INI_SharedFileHander
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports CorporateV10.BusinessLayer
Imports System.IO
Imports System.Text
Imports System.ComponentModel
Imports Microsoft.Office.Interop
Imports CorporateV10.Support.SharedClass
Namespace BusinessLayer.Center
    ''' <summary>
    ''' This class creates the Payroll, General Ledger and Operations extract files for this center.
    ''' </summary>
    Friend NotInheritable Class Center652760034
        ''' <summary>
        ''' Only the first constructor sets folderName and filename, which payroll and general
        ''' ledger use. Only the second sets workSheetName and parentForm, which Operations uses.
        ''' </summary>
        Private ReadOnly folderName As String
        Private ReadOnly filename As String
        Private ReadOnly extractFilePath As String
        Private ReadOnly targetUsage As UsageContent
        Private ReadOnly startDate As Date
        Private ReadOnly endDate As Date
        Private ReadOnly regionId As Integer
        Private ReadOnly parentForm As FrmGenericEtlOperations
        Private ReadOnly workSheetName As String
        Private _opsCompleted As Boolean

        ReadOnly iniDictionary As Dictionary(Of String, Dictionary(Of String, String))        ' Holds settings unique to each usage from the CorporateV10.txt file
        ReadOnly schoolsDict As Dictionary(Of Integer, School)

        ' Used to hold PayrollErrors
        Private payrollErrorDict As Dictionary(Of PayrollError, List(Of String))

        Private glFileKey As Integer
        Private schoolCodeMapping As Dictionary(Of Integer, String)

#Region "Constructors"

        Public ReadOnly Property OpsCompleted As Boolean
            Get
                Return _opsCompleted
            End Get
        End Property

        ''' <summary>
        ''' Used by callers that pass a folder and a filename to build the file path from.
        ''' </summary>
        ''' <param name="folder"></param>
        ''' <param name="filename"></param>
        ''' <param name="targetUsage"></param>
        ''' <param name="iniDictionary"></param>
        ''' <param name="startDate"></param>
        ''' <param name="endDate"></param>
        ''' <param name="regionid"></param>
        ''' <remarks></remarks>
        Public Sub New(folder As String, filename As String, ByVal targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional ByVal regionid As Integer = 0)

            Try

                Me.folderName = folder.Trim
                Me.filename = filename.Trim
                extractFilePath = $"{folderName}\{Me.filename}"
                Me.targetUsage = targetUsage
                Me.startDate = startDate
                Me.endDate = endDate
                Me.regionId = regionid
                Me.iniDictionary = iniDictionary
                ' All schools are loaded once per instance. Every SchoolID on a time card is
                ' looked up in this dictionary.
                schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
                schoolCodeMapping = New Dictionary(Of Integer, String)
            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' New with parent form is used by the Operations extract.
        ''' </summary>
        ''' <param name="workBookPath"></param>
        ''' <param name="wkSheetName"></param>
        ''' <param name="tgtUsage"></param>
        ''' <param name="iniDict"></param>
        ''' <param name="prntForm"></param>
        ''' <param name="sDate"></param>
        ''' <param name="eDate"></param>
        ''' <param name="rgnid"></param>
        Public Sub New(workBookPath As String, wkSheetName As String, ByVal tgtUsage As UsageContent, ByRef iniDict As Dictionary(Of String, Dictionary(Of String, String)), ByRef prntForm As FrmGenericEtlOperations, Optional ByVal sDate As Date = #1/1/1900#, Optional ByVal eDate As Date = #1/1/1900#, Optional ByVal rgnid As Integer = 0)

            ' Checked before anything is stored, so an empty path or sheet name fails before the
            ' schools are loaded.
            If String.IsNullOrEmpty(workBookPath) Then Throw New ArgumentException("Work Book Name is required")
            If String.IsNullOrEmpty(wkSheetName) Then Throw New ArgumentException("Work Sheet Name is required")

            Try

                extractFilePath = workBookPath
                workSheetName = wkSheetName
                targetUsage = tgtUsage
                startDate = sDate
                endDate = eDate
                regionId = rgnid
                iniDictionary = iniDict
                parentForm = prntForm
                schoolsDict = Schools.LoadSchoolDetailsAllSchoolsDictionay()
                schoolCodeMapping = New Dictionary(Of Integer, String)

            Catch ex As Exception
                Throw
            End Try

        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Usage values not listed here do nothing, and Accounts_Payable is rejected.
        ''' </summary>
        Public Sub ProcessExtract()
            Select Case targetUsage
                Case UsageContent.Payroll
                    ProcessPayroll()
                Case UsageContent.Accounts_Payable
                    Throw New NotImplementedException("Accounts_Payable")
                Case UsageContent.General_Ledger
                    ProcessGeneralLedger()
                Case UsageContent.Operations
                    ProcessOperations()
            End Select
        End Sub

#End Region

#Region "Payroll Methods"

        ''' <summary>
        ''' Get time card data from the Zalnevel database, validate it, pre-process it, and make payroll file
        ''' </summary>
        Private Sub ProcessPayroll()

            ' Get time card data from the Zalnevel database.
            Dim timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(regionId, startDate, endDate)
            ' Nothing or an empty list ends the run with a message and no files.
            If timeCardSummary Is Nothing OrElse timeCardSummary.Count = 0 Then
                MessageBox.Show($"No time cards to process in the selected date range.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key) = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
            Dim payCodesDict As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary

            ' Make sure all settings are in CorporateV10.txt and all data is valid which will be used in the file exports.
            If ValidateSettingsAndData(timeCardSummary, zalnevelPersonSsnKeyDict, payCodesDict) Then
                ' Pre-process the time card data
                Dim preProcessedTimeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem) = PreProcessTimeCards(timeCardSummary, payCodesDict, Me.iniDictionary)

                ' Make the payroll file in Custom format.
                Dim dictOfPayrollData As Dictionary(Of Integer, StringBuilder) = MakeCustomFormatPayrollData(preProcessedTimeCardSummary, zalnevelPersonSsnKeyDict)

                ' Save the payroll file to disk.
                Dim fileLocation As String = String.Empty
                Dim errorWritingFile As Boolean = False
                ' One file per school that has at least one record after consolidation. A failed
                ' write is reported but does not stop the remaining schools.
                For Each schoolId As Integer In dictOfPayrollData.Keys

                    ' The mapped code, looked up by the lowercased Zalnevel school code, was
                    ' confirmed non-empty during validation.
                    Dim schoolCode As String = RetrieveBaseValue("[SchoolCode]", schoolsDict(schoolId).Code.ToLower, iniDictionary).Trim
                    ' The per-school path puts the mapped school code in front of the file name.
                    ' Folder out with file pr.csv and code abc gives out\abc_pr.csv. This depends
                    ' on extractFilePath being built from folder and filename, which only the
                    ' first constructor does.
                    Dim fileAndPath As String = extractFilePath.Replace($"\{filename}", $"\{schoolCode}_{filename}")

                    If SaveDataToFile(dictOfPayrollData(schoolId).ToString, fileAndPath) Then
                        fileLocation += $"File Written:{Environment.NewLine}{fileAndPath}{Environment.NewLine}"
                    Else
                        fileLocation += $"File Failed to Write:{Environment.NewLine}{fileAndPath}{Environment.NewLine}"
                        errorWritingFile = True
                    End If

                Next

                If errorWritingFile Then
                    MessageBox.Show(fileLocation, "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show(fileLocation, "Payroll File", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            End If

        End Sub

        ''' <summary>
        ''' Validate that all settings are in CorporateV10.txt and all data is valid which will be used in the file exports.
        ''' </summary>
        ''' <param name="timeCardSummary">All time card data from the Zalnevel database</param>
        ''' <param name="zalnevelPersonSsnKeyDict">Employee data from the Zalnevel Person table</param>
        ''' <param name="payCodesDict">PayCode data from the Zalnevel PayCodes table</param>
        ''' <returns>True if no errors were dected. False if any errors were found with missing settings or invalid data.</returns>
        Private Function ValidateSettingsAndData(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key), payCodesDict As Dictionary(Of Integer, PayCode)) As Boolean

            Dim errorsWerePostedInTheDictionary As Boolean = False

            ' Used to hold PayrollErrors
            payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary()

            ' Make sure no time cards that need to be skipped do not get processed and all settings in the CorporateV10.txt file exist, and all data is valid which will be used in the file exports.
            EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, Me.iniDictionary)
            ' Rechecked after the skip removal. An empty list here means every time card had a pay
            ' code flagged to skip.
            If timeCardSummary.Count = 0 Then
                MessageBox.Show($"No time cards to process after removing PayCodes to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            ' Mark time card records for employee skips
            EtlSharedPayrollClass.MarkRecordsForEmployeeSkip(timeCardSummary, zalnevelPersonSsnKeyDict, Me.iniDictionary)
            ' Employee skips only mark records, so the list is scanned for at least one unmarked
            ' record.
            Dim containsNonSkipRecord As Boolean = False
            For Each tc As TCSummaryHoursByPayCodeItem In timeCardSummary
                If tc.EmployeeSkip = False Then
                    containsNonSkipRecord = True
                    Exit For
                End If
            Next
            If containsNonSkipRecord = False Then
                MessageBox.Show($"No time cards to process after removing Employees to skip.", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            ' Check that all settings are in CorporateV10.txt file for this region.
            Dim employeeKeyName As String = RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", Me.iniDictionary)
            Dim validKeyNames As New List(Of String)({"zalnevelidnum"})
            ' Only ZalnevelIDNum, in any letter case, is accepted as the employee key. A blank or
            ' other value stops the run before any data check.
            If employeeKeyName.Trim.Length = 0 OrElse Not validKeyNames.Contains(employeeKeyName.ToLower) Then
                MessageBox.Show($"CorporateV10.txt for this region is missing the required ""employeekey=ZalnevelIDNum"" setting.{Environment.NewLine}Please add the required setting.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            ' Validate Schools.
            For Each tc As TCSummaryHoursByPayCodeItem In timeCardSummary
                If RetrieveBaseValue("[SchoolCode]", schoolsDict(tc.SchoolID).Code.ToLower, Me.iniDictionary).Trim = String.Empty Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing School Code", "", "School Code: " & schoolsDict(tc.SchoolID).Code & ", is in use in Time Cards but not mapped in the [SchoolCode] section of CorporateV10.txt.", payrollErrorDict)
                    errorsWerePostedInTheDictionary = True
                End If
            Next

            ' Validate PayCodes.
            For Each tc As TCSummaryHoursByPayCodeItem In timeCardSummary
                If Not payCodesDict.ContainsKey(tc.Paycode) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing PayCode", "", "PayCodeID: " & tc.Paycode & ", is in use in Time Cards but not found in current Zalnevel PayCode collection.", payrollErrorDict)
                    errorsWerePostedInTheDictionary = True
                Else
                    Dim name As String = payCodesDict(tc.Paycode).PayCodeName.ToLower
                    Dim newCodeST As String = RetrieveBaseValue("[PayCodeST]", name, Me.iniDictionary).Trim
                    Dim newCodeOT As String = RetrieveBaseValue("[PayCodeOT]", name, Me.iniDictionary).Trim

                    ' Both ST and OT mappings are required for every pay code in use, even when
                    ' its cards carry only one kind of hours.
                    If String.IsNullOrEmpty(newCodeST) Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing PayCode Mapping ST", "", "PayCode: " & name & ", is in use in Time Cards but not mapped in the [PayCodeST] section of CorporateV10.txt.", payrollErrorDict)
                        errorsWerePostedInTheDictionary = True
                    End If
                    If String.IsNullOrEmpty(newCodeOT) Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing PayCode Mapping OT", "", "PayCode: " & name & ", is in use in Time Cards but not mapped in the [PayCodeOT] section of CorporateV10.txt.", payrollErrorDict)
                        errorsWerePostedInTheDictionary = True
                    End If
                End If
            Next

            ' Validate Employee key dictionary
            If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKeyName, zalnevelPersonSsnKeyDict, schoolsDict, payrollErrorDict, 6) Then
                errorsWerePostedInTheDictionary = True
            End If

            ' Validate Employees.
            For Each tc As TCSummaryHoursByPayCodeItem In timeCardSummary
                If Not zalnevelPersonSsnKeyDict.ContainsKey(tc.PersonID) Then
                    EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Missing Employee", schoolsDict(tc.SchoolID).SchoolName, "Employee: " & tc.PersonName & ", is in use in Time Cards but not found in current Zalnevel Person Ssn Key Dictionary.", payrollErrorDict)
                    errorsWerePostedInTheDictionary = True
                Else
                    If String.IsNullOrEmpty(zalnevelPersonSsnKeyDict(tc.PersonID).Key) Then
                        EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Invalid EmployeeID IDNumber", schoolsDict(tc.SchoolID).SchoolName, "Employee: " & tc.PersonName.Trim & ", is in use in Time Cards but does not have a valid Employee Identification Number.", payrollErrorDict)
                        errorsWerePostedInTheDictionary = True
                    End If
                End If
            Next

            ' If errors posted to the dictionary, output them to the error log and exit dictionary.
            If errorsWerePostedInTheDictionary Then
                Dim fileLocationMessage As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {extractFilePath} for your review"
                EtlSharedPayrollClass.OutputErrorInformation(payrollErrorDict, Me.extractFilePath, fileLocationMessage)
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Split StraightTime and Overtime hours into separate records and add the SecondaryPayCode, and consolidate like records by
        ''' PersonID, EmployeeSchoolID, SchoolID, SecondaryPayCode, HoursType
        ''' </summary>
        ''' <param name="timeCardSummary">Time Card data retrieved from Zalnevel</param>
        ''' <param name="paycodesDict">PayCode data from the Zalnevel Paycodes table</param>
        ''' <param name="iniDict">Data from the CorporateV10.in file</param>
        ''' <returns>Pre-processed time card data</returns>
        Private Function PreProcessTimeCards(timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), paycodesDict As Dictionary(Of Integer, PayCode), iniDict As Dictionary(Of String, Dictionary(Of String, String))) As BindingList(Of TCSummaryHoursByPayCodeItem)

            ' Pre-process the time card data
            Dim payCodeName As String
            Dim newCodeST As String
            Dim newCodeOT As String

            ' Add secondary pay codes and separate Standard Time (ST) and Overtime (OT) records
            Dim tmpPreProcessedTimeCardSummary As New BindingList(Of TCSummaryHoursByPayCodeItem)
            Dim personIdentificationInfo As Dictionary(Of Integer, PersonIDInfo) = PersonIndentificationCollection.LoadPersonIDInfo
            For Each tc As TCSummaryHoursByPayCodeItem In timeCardSummary
                ' Records marked for employee skip are dropped here rather than earlier, so they
                ' have already been through every validation check.
                If tc.EmployeeSkip = False Then
                    ' This lookup assumes every pay code was confirmed by ValidateSettingsAndData,
                    ' so this method must only run after that returned True.
                    payCodeName = paycodesDict(tc.Paycode).PayCodeName.Trim
                    newCodeST = RetrieveBaseValue("[PayCodeST]", payCodeName.ToLower, iniDict).Trim
                    newCodeOT = RetrieveBaseValue("[PayCodeOT]", payCodeName.ToLower, iniDict).Trim

                    ' Get Last Name prefix and First Initial
                    Dim fnli As String = tc.PersonID.ToString
                    If personIdentificationInfo.ContainsKey(tc.PersonID) Then
                        ' Takes three letters of the last name and the first initial, upper-cased:
                        ' Lee, Max gives LEEM. Without identification info the person ID is kept
                        ' instead.
                        fnli = $"{Left(personIdentificationInfo(tc.PersonID).LastName, 3).ToUpper}{Left(personIdentificationInfo(tc.PersonID).FirstName, 1).ToUpper}"
                    End If

                    ' Create Standard Time Record
                    If tc.STHours > 0 Then
                        Dim newTcRecord As New TCSummaryHoursByPayCodeItem
                        newTcRecord.DepartmentID = tc.DepartmentID
                        newTcRecord.PersonID = tc.PersonID
                        newTcRecord.Paycode = tc.Paycode
                        newTcRecord.SecondaryPayCode = newCodeST
                        newTcRecord.STHours = tc.STHours
                        newTcRecord.OTHours = 0D
                        newTcRecord.EmployeeSchoolID = tc.EmployeeSchoolID
                        newTcRecord.PersonName = fnli
                        newTcRecord.SchoolID = tc.SchoolID
                        newTcRecord.PrimarySchoolID = tc.PrimarySchoolID
                        newTcRecord.WorkArea = tc.WorkArea
                        newTcRecord.HoursType = "Standard"
                        tmpPreProcessedTimeCardSummary.Add(newTcRecord)
                    End If

                    ' Create Overtime Record
                    If tc.OTHours > 0 Then
                        Dim newTcRecord As New TCSummaryHoursByPayCodeItem
                        newTcRecord.DepartmentID = tc.DepartmentID
                        newTcRecord.PersonID = tc.PersonID
                        newTcRecord.Paycode = tc.Paycode
                        newTcRecord.SecondaryPayCode = newCodeOT
                        newTcRecord.STHours = 0D
                        newTcRecord.OTHours = tc.OTHours
                        newTcRecord.EmployeeSchoolID = tc.EmployeeSchoolID
                        newTcRecord.PersonName = fnli
                        newTcRecord.SchoolID = tc.SchoolID
                        newTcRecord.PrimarySchoolID = tc.PrimarySchoolID
                        newTcRecord.WorkArea = tc.WorkArea
                        newTcRecord.HoursType = "Overtime"
                        tmpPreProcessedTimeCardSummary.Add(newTcRecord)
                    End If

                End If
            Next

            ' Consolidate like records.
            Dim tmpDictionary As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
            For Each tc As TCSummaryHoursByPayCodeItem In tmpPreProcessedTimeCardSummary
                ' Consolidation key. Example: person 12, employee school 3, school 3, secondary
                ' code REG, standard time gives "12_3_3_REG_Standard". Cards whose different
                ' Zalnevel pay codes map to the same secondary code merge into one record. That
                ' record keeps the department, work area and Zalnevel pay code of the first card
                ' seen.
                Dim key As String = $"{tc.PersonID}_{tc.EmployeeSchoolID}_{tc.SchoolID}_{tc.SecondaryPayCode}_{tc.HoursType}"
                If Not tmpDictionary.ContainsKey(key) Then
                    tmpDictionary.Add(key, tc)
                Else
                    ' The first record stored for a key is the one changed. It was created in this
                    ' method, so the input time cards keep their hours. Example: 8 and 6 standard
                    ' hours under one key give one record of 14.
                    tmpDictionary(key).STHours += tc.STHours
                    tmpDictionary(key).OTHours += tc.OTHours
                End If
            Next
            Dim preProcessedTimeCardSummary As New BindingList(Of TCSummaryHoursByPayCodeItem)
            For Each kvp As KeyValuePair(Of String, TCSummaryHoursByPayCodeItem) In tmpDictionary
                preProcessedTimeCardSummary.Add(kvp.Value)
            Next

            Return preProcessedTimeCardSummary

        End Function

        ''' <summary>
        ''' Create a dictionary, keyed by SchoolId, of string builders containing CSV data to be written to a file.
        ''' </summary>
        ''' <param name="records">Time Card data after pre-processing</param>
        ''' <param name="zalnevelPersonSsnKeyDict">Employee data from the Zalnevel Persons table</param>
        ''' <returns>Dictionary of String Builders containing CSV data to be written to a file, keyed by SchoolId</returns>
        Private Function MakeCustomFormatPayrollData(records As BindingList(Of TCSummaryHoursByPayCodeItem), zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key)) As Dictionary(Of Integer, StringBuilder)

            Dim lineFormat As String = "{0},{1},{2},{3},{4},{5}" & Environment.NewLine
            Dim dict As New Dictionary(Of Integer, StringBuilder)

            For Each tc As TCSummaryHoursByPayCodeItem In records

                ' One builder per school, created with the header row when the school is first
                ' seen, so every file begins with the header.
                If Not dict.ContainsKey(tc.SchoolID) Then
                    dict.Add(tc.SchoolID, New StringBuilder(1000000))
                    dict(tc.SchoolID).AppendFormat(lineFormat, "CompanyCode", "EmployeeID", "PayGroup", "Pay", "Units", "Hours")
                End If

                If tc.STHours > 0 Then
                    ' Units and Hours both carry the hours; CompanyCode and PayGroup stay empty.
                    ' The key lookup relies on the employee check in ValidateSettingsAndData.
                    dict(tc.SchoolID).AppendFormat(lineFormat, String.Empty, zalnevelPersonSsnKeyDict(tc.PersonID).Key, String.Empty, tc.SecondaryPayCode, tc.STHours, tc.STHours)
                End If

                If tc.OTHours > 0 Then
                    dict(tc.SchoolID).AppendFormat(lineFormat, String.Empty, zalnevelPersonSsnKeyDict(tc.PersonID).Key, String.Empty, tc.SecondaryPayCode, tc.OTHours, tc.OTHours)
                End If

            Next

            Return dict

        End Function

#End Region

#Region "GeneralLedger Methods"

        Private Sub ProcessGeneralLedger()

            Try

                Dim journalItems As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(Me.regionId, Me.startDate, Me.endDate)

                'Create a String Builder to store data
                Dim sb As New StringBuilder(100000)

                ' Create GL Accounts Cross Reference Dictionary
                Dim glAccountsXReferenceDictionary As Dictionary(Of String, String)

                ' A missing or empty [GLAcctCrossRef] section leaves account numbers unchanged.
                ' Lookups use the lowercased account number.
                If iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAccountsXReferenceDictionary = iniDictionary("[GLAcctCrossRef]")
                Else
                    glAccountsXReferenceDictionary = New Dictionary(Of String, String)
                End If

                'Get GL Items
                Dim debits As Decimal = 0D
                Dim credits As Decimal = 0D
                Dim currentRegionCode As String = String.Empty
                Dim currentSchoolCode As String = String.Empty
                Dim currentGlNumber As String = String.Empty
                Dim dataAdded As Boolean = False
                Dim recordsWritten As Integer = 0

                ' Add Header
                sb.AppendFormat("{0},{1},{2},{3},{4}{5}", "Region Code", "School Code", "GL Number", "Debits", "Credits", Environment.NewLine)

                ' Add non-deposit
                For Each ji As GLJournalSummaryInfo In journalItems

                    ' Check if GL Account Number Break has occurred
                    If Not String.IsNullOrEmpty(currentGlNumber) Then
                        ' Control break on the GL account number, compared without regard to case.
                        ' Rows for one account must arrive next to each other, or the account gets
                        ' one output line per run of rows. A change of region or school code also
                        ' closes the run, so each line carries its own codes.
                        If String.Compare(ji.GlAccountNumber, currentGlNumber, True) <> 0 OrElse ji.SchoolCode <> currentSchoolCode OrElse ji.RegionCode <> currentRegionCode Then

                            recordsWritten += 1

                            'Convert GL Number
                            If glAccountsXReferenceDictionary.ContainsKey(currentGlNumber.ToLower) Then
                                currentGlNumber = glAccountsXReferenceDictionary(currentGlNumber.ToLower)
                            End If

                            ' Validate values are compatible
                            If credits < 0 Then
                                debits += System.Math.Abs(credits)
                                credits = 0
                            ElseIf debits < 0 Then
                                credits += System.Math.Abs(debits)
                                debits = 0
                            End If

                            'Validate that debits or credits still exist.
                            If Not EtlSharedClass.IsDemo OrElse recordsWritten < 5 Then
                                If credits <> 0 OrElse debits <> 0 Then
                                    ' The format pads the integer part to at least sixteen digits
                                    ' with two decimals, so 1234.5 becomes 0000000000001234.50.
                                    ' Accounts whose totals net to zero are left out.
                                    sb.AppendFormat("{0},{1},{2},{3},{4}{5}", currentRegionCode, currentSchoolCode, currentGlNumber, debits.ToString("#0000000000000000.00"), credits.ToString("#0000000000000000.00"), Environment.NewLine)
                                End If
                            Else
                                Exit For
                            End If

                            'Reset debits/credits
                            debits = 0
                            credits = 0

                        End If
                    End If

                    currentGlNumber = ji.GlAccountNumber
                    currentRegionCode = ji.RegionCode
                    currentSchoolCode = ji.SchoolCode

                    ' Only an account type of -1 adds to debits; every other type adds to credits.
                    If ji.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
                        debits += ji.Amount
                    Else
                        credits += ji.Amount
                    End If

                    ' Set once a row has been accumulated. With no journal rows the file holds
                    ' only the header.
                    dataAdded = True

                Next

                ' Take care of last record
                If dataAdded Then

                    'Convert GL Number
                    If glAccountsXReferenceDictionary.ContainsKey(currentGlNumber.ToLower) Then
                        currentGlNumber = glAccountsXReferenceDictionary(currentGlNumber.ToLower)
                    End If

                    ' Validate values are compatible
                    If credits < 0 Then
                        debits += System.Math.Abs(credits)
                        credits = 0
                    ElseIf debits < 0 Then
                        credits += System.Math.Abs(debits)
                        debits = 0
                    End If

                    'Validate that debits or credits still exist.
                    If credits <> 0 OrElse debits <> 0 Then
                        sb.AppendFormat("{0},{1},{2},{3},{4}{5}", currentRegionCode, currentSchoolCode, currentGlNumber, debits.ToString("#0000000000000000.00"), credits.ToString("#0000000000000000.00"), Environment.NewLine)
                    End If
                End If

                ' Write the file to disk
                Dim filenameAndPath As String = $"{folderName}\GL{filename}"
                SaveDataToFile(sb.ToString, filenameAndPath)
                glFileKey += 1

            Catch ex As Exception
                Throw
            End Try

        End Sub

        Private Sub ProcessDepositReports()

            Try

                Dim journalItems As List(Of GLDepositReportSummaryInfo) = GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(Me.regionId, Me.startDate, Me.endDate)

                'Create a String Builder to store data
                Dim sb As New StringBuilder(100000)

                ' Create GL Accounts Cross Reference Dictionary
                Dim glAccountsXReferenceDictionary As Dictionary(Of String, String)

                Dim convertedGlNumber As String
                If iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso iniDictionary("[GLAcctCrossRef]").Count > 0 Then
                    glAccountsXReferenceDictionary = iniDictionary("[GLAcctCrossRef]")
                Else
                    glAccountsXReferenceDictionary = New Dictionary(Of String, String)
                End If

                'Counter used by demo version
                Dim recordsWritten As Integer = 0

                ' Add Header
                sb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)

                ' Add non-deposit
                For Each ji As GLDepositReportSummaryInfo In journalItems

                    ' One line per deposit row with no consolidation. The GL number is translated
                    ' through the same cross-reference section.
                    recordsWritten += 1

                    'Convert GL Number
                    If glAccountsXReferenceDictionary.ContainsKey(ji.GlAccountNumber.ToLower) Then
                        convertedGlNumber = glAccountsXReferenceDictionary(ji.GlAccountNumber.ToLower)
                    Else
                        convertedGlNumber = ji.GlAccountNumber
                    End If

                    ' Post date is written as two-digit day, abbreviated month name and four-digit
                    ' year. Amount and batch flag are written unformatted.
                    sb.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", ji.RegionCode, ji.SchoolCode, convertedGlNumber, ji.PostDate.ToString("dd MMM yyyy"), ji.SchoolDepositNumber, ji.Amount, ji.IsTEBatch, Environment.NewLine)

                    'If we are in demo mode then just take 5 records.
                    If EtlSharedClass.IsDemo AndAlso recordsWritten >= 5 Then Exit For

                Next

                ' Write the file to disk
                Dim filenameAndPath As String = $"{folderName}\DR{filename}"
                SaveDataToFile(sb.ToString, filenameAndPath)
                glFileKey += 2

            Catch ex As Exception
                Throw
            End Try

        End Sub

#End Region

#Region "Operations Methods"

        Private Sub ProcessOperations()

            'Validate that the file exists
            Try
                ' The workbook is checked before any form control is disabled or Excel is started,
                ' so a missing file leaves the form as it was.
                If Not File.Exists(extractFilePath) Then
                    Throw New ArgumentException($"Excel Workbook {extractFilePath} does not exist.")
                End If
            Catch ex As Exception
                MessageBox.Show($"{ex.Message}", "Excel Workbook Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            ' Configure the Progress Bar
            parentForm.PB_Ops.Visible = True
            parentForm.PB_Ops.Value = 0
            parentForm.BtnExit.Enabled = False
            parentForm.BtnStart.Enabled = False
            parentForm.Cbx_PeriodEndingDate.Enabled = False
            parentForm.Cbx_Regions.Enabled = False

            ' Create Excel object references
            Dim oExcel As Excel.Application = Nothing
            Dim oWorkbook As Excel.Workbook = Nothing
            Dim oWorkSheet As Excel.Worksheet = Nothing

            ' Open the Excel workbook
            Dim excelFileOpened As Boolean = EtlSharedOpsClass.OpenExcelWorkSheet(oExcel, oWorkbook, oWorkSheet, extractFilePath, workSheetName)

            'Points where we can stop b/c we know file is corrupt.
            If excelFileOpened = False Then Exit Sub
            parentForm.PB_Ops.Value = 5

            ' Check that Excel did not open the file in Read Only mode
            ' If Read Only then inform the user why and cleanup variables. 
            If oWorkbook.ReadOnly Then
                parentForm.Cursor = Cursors.Default
                MessageBox.Show($"Unable to continue since this Excel Workbook is currently in a Read Only state.{Environment.NewLine}This indicates the file is currently in use or has had the Read Only File Attribute set.{Environment.NewLine}", "Read Only Excel Workbook", MessageBoxButtons.OK, MessageBoxIcon.Error)
                EtlSharedClass.CleanupExcelComObjectAfterError(oExcel, oWorkbook, oWorkSheet)
                Exit Sub
            End If

            ' If we get to this point then the workbook is not read only...
            Try
                Dim opsDictionary As New Dictionary(Of String, Dictionary(Of String, String))

                'Update the progress bar
                parentForm.LblProgress.Text = "Validating "
                ' The work runs on the UI thread. DoEvents processes pending messages so the label
                ' repaints before the data load.
                Application.DoEvents()

                'Retrieve all Operations data and then load the Workbook
                GetOperationData(opsDictionary)

                'Load the Excel work sheet.
                EtlSharedOpsClass.LoadExcelSheet(oWorkSheet, opsDictionary, Me.regionId, Me.parentForm)

            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error Loading Operations Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                EtlSharedClass.CleanupExcelComObjectAfterError(oExcel, oWorkbook, oWorkSheet)
                Exit Sub
            End Try

            ' Save the file at this point...
            Call EtlSharedOpsClass.SaveExcelWorkSheet(oExcel, oWorkbook, oWorkSheet, extractFilePath)
            ' Set only after the save call. Every earlier exit leaves OpsCompleted False.
            _opsCompleted = True

        End Sub

        Private Sub GetOperationData(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))

            Try

                'Update the progress bar
                parentForm.LblProgress.Text = "Validating"
                Application.DoEvents()

                ' Retrieve basic Operations data
                EtlSharedOpsClass.InitializeOperationsSharedDictionaries()
                EtlSharedOpsClass.LoadSchoolsAndRegionsRows(opsDictionary, Me.startDate, Me.endDate)
                EtlSharedOpsClass.LoadOperationGenericData(opsDictionary, Me.iniDictionary, Me.regionId, Me.startDate, Me.endDate, EtlSharedClass.UserId, Me.parentForm)

            Catch ex As Exception
                ' The original exception is replaced by one carrying only its message, which the
                ' caller shows in its error box.
                Throw New Exception($"Error gathering Generic Operations Data.{Environment.NewLine}Error message: {ex.Message}")
            End Try

        End Sub

#End Region

    End Class
End Namespace
