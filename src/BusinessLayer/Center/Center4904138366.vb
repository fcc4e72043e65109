' Runs one of two export jobs chosen by the constructor: a payroll hours export, or a general
' ledger journal plus a deposit report. The constructor stores the folder, file name, date range,
' region and the sectioned configuration dictionary, then does all the work at once, so creating
' an instance is the whole operation. The payroll path loads time-card summaries and validates
' pay-code settings and employee keys. On any error it writes the collected errors and stops;
' otherwise it groups hours into rows in _outputDataSB and saves them. The ledger path runs
' ProcessGeneralLedger and then ProcessDepositReports, each writing its own prefixed file and
' adding to _glFileKey, whose total picks the closing message.
Option Explicit On
Option Strict On

Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports System.ComponentModel
Imports System.IO
Imports System.Text


Namespace BusinessLayer.Center

  ''' <summary>
  '''   Provides Zalnevel Center to Corporate 3.0.4138366 interface processing for
  '''   Payroll and General Ledger data
  ''' </summary>
  Public Class Center4904138366
    Implements IEtl


    ''' <summary>
    ''' Folder and file name joined with a backslash. Only the payroll output is saved here; the
    ''' ledger and deposit files add a "GL" or "DR" prefix to the file name instead.
    ''' </summary>
    Private ReadOnly _extractFilePath As String
    Private ReadOnly _filename As String
    Private ReadOnly _folderName As String
    Private ReadOnly _regionId As Integer
    ''' <summary>
    ''' The 1/1/1900 default matches the constructor's optional defaults. Both dates are passed
    ''' unchanged to the data loaders, and _endDate is also the date written on every journal line.
    ''' </summary>
    Private ReadOnly _startDate As Date = #01/01/1900#
    Private _endDate As Date = #01/01/1900#
    ''' <summary>
    ''' Configuration sections keyed by their header text with brackets, e.g. "[RevenueTypes]", each
    ''' mapping keys to values. This class lowers pay code names, account numbers and employee keys
    ''' before looking them up, so keys must be stored in lower case to match.
    ''' </summary>
    Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Created only by ProcessPayroll, with room for 1,000,000 characters, and filled only by
    ''' BuildPayrollOutputFile, so it stays Nothing on the ledger path.
    ''' </summary>
    Private _outputDataSB As StringBuilder


    ''' <summary>
    ''' Tally of ledger files written: ProcessGeneralLedger adds 1 and ProcessDepositReports adds 2,
    ''' so 0 to 3 tells which ran to completion. If the ledger step throws, the deposit step never
    ''' runs and the total stays 0.
    ''' </summary>
    Private _glFileKey As Integer

    ''' <summary>
    '''   A class constructor that initiates the creation of an interface file based
    '''   of the observed area specified in the targetUsage parameter
    ''' </summary>
    ''' <param name="folder">Folder where data file is to be output</param>
    ''' <param name="filename">File name of data file</param>
    ''' <param name="targetUsage">Indicates area of observation: payroll or general ledger data</param>
    ''' <param name="regionid">Id of corporate region to be process</param>
    ''' <param name="startDate">Start date of observation</param>
    ''' <param name="endDate">End date of observation</param>
    Sub New(ByVal folder As String, ByVal filename As String,
            targetUsage As UsageContent,
            ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
            Optional ByVal startDate As Date = #01/01/1900#, Optional ByVal endDate As Date = #01/01/1900#,
            Optional regionid As Integer = 0)
      ' The outer catch only rethrows, so every exception except the ArgumentException handled on
      ' the ledger path reaches the caller of New.
      Try
        _folderName = folder.Trim
        _filename = filename.Trim
        _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)
        _startDate = startDate
        _endDate = endDate
        _regionId = regionid
        _iniDictionary = iniDictionary

        ' The selected job runs inside the constructor, so the object is usable only after the
        ' export, its messages and any file writes have finished.
        If targetUsage = UsageContent.Payroll Then
          'validate all payroll data
          ProcessPayroll()
        ElseIf targetUsage = UsageContent.General_Ledger Then
          ' Reset before the two ledger steps so the sum reflects this run only.
          _glFileKey = 0
          Try
            ProcessGeneralLedger()
            ' Runs only when the ledger step returned normally. An ArgumentException there, such
            ' as a missing transaction ID, skips straight to the error message.
            ProcessDepositReports()
            Dim msg As String = "No files have been created"
            ' Example: the ledger file saved (+1) and the deposit report saved (+2) give 3, the
            ' "Both" message.
            If _glFileKey = 1 Then
              msg = "A General Ledger file has been created."
            ElseIf _glFileKey = 2 Then
              msg = "A Deposit Report  file has been created."
            ElseIf _glFileKey = 3 Then
              msg = "Both General Ledger and Deposit Report files have been created."
            End If

            MessageBox.Show(msg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
          Catch ex As ArgumentException
            ' A configuration ArgumentException is shown and swallowed, so the constructor
            ' completes normally; any other exception is rethrown on the next branch.
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
          Catch ex As Exception
            Throw
          End Try

        Else
          ' Any other UsageContent value ends here and passes through the outer catch to the
          ' caller.
          Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
        End If

      Catch ex As Exception
        Throw
      End Try

    End Sub

    ''' <summary>
    ''' The payroll steps run in a fixed order: load and filter time cards, validate the
    ''' configuration, resolve employee keys, validate them, write errors or drop skipped employees,
    ''' then build and save. Each early exit shows a message and saves no extract.
    ''' </summary>
    Private Sub ProcessPayroll()
      Try
        'Start Processing Payroll Data
        _outputDataSB = New StringBuilder(1000000)
        'Setup And validate payroll collections
        Dim payrollErrorDict As Dictionary(Of PayrollError, List(Of String)) =
                                                                            EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
        ' School details are used only as context for the validation calls below.
        Dim schoolColDic As Dictionary(Of Integer, School) = Schools.LoadSchoolDetailsAllSchoolsDictionay

        ' Keyed by pay code id. Both ValidateTypesCostCenter and BuildPayrollOutputFile index it
        ' by each item's Paycode and throw if an id is absent.
        Dim payCodeDct As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary

        'Load and Validate data elements
        'Validate Eetl error file
        Dim errorXmlFilePath As String = String.Format("{0}\{1}", _folderName, _filename)

        ' Summaries for the selected region and date range; every later step works on this same
        ' list.
        Dim tcSummaryHoursByPayCodeItems As BindingList(Of TCSummaryHoursByPayCodeItem) =
                                                                                       TimeCardsPersonsSummaries.
                                                                                       Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(
                                                                                                                                                         _regionId,
                                                                                                                                                         _startDate, _endDate)
        ' Filtering happens before the count check, so a range whose time cards are all skipped by
        ' the configuration reports "No time cards".
        EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(tcSummaryHoursByPayCodeItems, _iniDictionary)

        If tcSummaryHoursByPayCodeItems.Count = 0 Then
          MessageBox.Show("No time cards to process in the selected date range", "No Time Cards",
                          MessageBoxButtons.OK, MessageBoxIcon.Information)
          Exit Sub
        End If

        ' Pay-type and cost-center checks run first, and later checks only set the flag, never
        ' clear it. All errors are therefore gathered into payrollErrorDict before the single stop
        ' at the end.
        Dim payrollErrorDetected As Boolean = ValidateTypesCostCenter(payrollErrorDict, tcSummaryHoursByPayCodeItems,
                                                                      payCodeDct)

        ' The key is read from a section named from the region code. For example, a
        ' PayrollRegionCode of 2 reads "employeekey" under "[PayrollRegion2]". A blank value
        ' aborts the run below.
        Dim employeeKey As String = INI_SharedFileHander.RetrieveBaseValue(
                                                        String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode),
                                                        "employeekey", _iniDictionary)
        'Insure employee file exists
        If (employeeKey.Trim.Length = 0) Then
          ' Aborts before any error file or extract is written.
          MessageBox.Show(
                          String.Format(
                                        "CorporateV10.txt for this region is missing the required 'employeekey'.{0}Please add the required key.",
                                        Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK,
                          MessageBoxIcon.Error)
          Exit Sub
        End If

        ' Maps PersonID to an SSN_Key whose Key becomes the employee number in the output and in
        ' the skip lookup. Every time card's PersonID must be present, or the lookups further down
        ' throw.
        Dim personSsnudfDict As Dictionary(Of Integer, SSN_Key)
        ' "ZalnevelSSN" (any case) keys the export by SSN and uses no verify file. "ZalnevelIDNum"
        ' keys it by person ID. Any other value is treated as a UDF name.
        If String.Compare(employeeKey.Trim, "ZalnevelSSN", True) <> 0 Then
          'Use PersonID to SsnUdfItem Structure dictionary since iniCorporateV10.txt file is not using SSN as the export key value
          '   either uses the Person Id instead of SSN and the employeeKey value
          '   of ZalnevelIDA Or ZalnevelIDNum or a custom value in the Zalnevel SSNUDF File other than ZalnevelSSN
          If String.Compare(employeeKey.Trim, "ZalnevelIDNum", True) = 0 Then
            'Use the Personid to the ssn Key value Structure Dictionary because the key is the person ID of the employee record
            personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(
                                                                                               tcSummaryHoursByPayCodeItems)
          Else
            'This is an UDF value so use the ssn structure dictionary with the pay to key being retrieved from ssn/udf file
            personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey,
                                                                                     tcSummaryHoursByPayCodeItems)
          End If

          'Validate Zalnevel ssn udf dictionary and employee key
          If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(
                                                                                          employeeKey, personSsnudfDict,
                                                                                          schoolColDic, payrollErrorDict,
                                                                                          10) Then
            ' Set only when the key-error check reports True. The last argument, 10, is passed as
            ' given.
            payrollErrorDetected = True
          End If

          'Does not contain ssn structure so load data from verify file
          '   First must match person id to SSN udf value contained on the time card record to the 
          '   person ID to SSN Structure dictionary 
          Dim verifyFilePath As String =
                    INI_SharedFileHander.RetrieveBaseValue(
                                                           String.Format("[PayrollRegion{0}]", EtlSharedPayrollClass.PayrollRegionCode),
                                                           "verifyfilepath", _iniDictionary).Trim
          'Validate Verify File and employeeKey
          If verifyFilePath.Trim.Length > 0 Then
            ' A blank "verifyfilepath" skips the whole verify step. A path that is set but not
            ' found aborts the run.
            If Not File.Exists(verifyFilePath) Then
              MessageBox.Show(
                              String.Format(
                                            "The unable to find verify file {0}.{1}Please insure you have the correct file path for your verify file in the CorporateV10.txt File.",
                                            verifyFilePath,
                                            Environment.NewLine), "Payroll Run Aborted", MessageBoxButtons.OK,
                              MessageBoxIcon.Error)
              ' Leaves without writing the error file, even if errors were already recorded.
              Return

            Else
              'Validate the Zalnevel Person Id to Ssn Dictionary elements for Errors since it contains Ssn data
              If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict,
                                                                                              schoolColDic,
                                                                                              payrollErrorDict) Then
                payrollErrorDetected = True
              End If
              'Verify File exists so load it to dictionary
              Dim importSsnKeyDict As New Dictionary(Of String, String)
              ' The verify file fills importSsnKeyDict. Duplicate SSNs or employee keys in it are
              ' recorded as errors, and the next call checks the time cards against this
              ' dictionary.
              If LoadEmployeeKeyPayrollImportSsnToKeyDictionary(importSsnKeyDict, verifyFilePath, payrollErrorDict,
                                                                employeeKey) Then
                payrollErrorDetected = True
              End If
              'Validate data in udf file with data in time card list
              If EtlSharedPayrollClass.ValidateUdfFileData(employeeKey, tcSummaryHoursByPayCodeItems, importSsnKeyDict,
                                                           personSsnudfDict, schoolColDic, payrollErrorDict, "-") Then
                payrollErrorDetected = True
              End If
            End If

          End If

        Else
          'Contains SSN so create the ssn key structure Dictionary 
          personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(employeeKey,
                                                                                   tcSummaryHoursByPayCodeItems)
          'Validate Zalnevel ssn udf dictionary for errors
          If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(personSsnudfDict,
                                                                                          schoolColDic,
                                                                                          payrollErrorDict) Then
            payrollErrorDetected = True
          End If
        End If

        ' Errors found by any branch stop the run here. They are written through
        ' OutputErrorInformation to errorXmlFilePath, and no extract is saved.
        If payrollErrorDetected Then
          Dim msg As String = String.Format("Errors have been discovered which prevent further processing of the " &
                                            "Payroll Extract File.{0}All error have been written to {1} " &
                                            "for your review", Environment.NewLine, errorXmlFilePath)
          EtlSharedPayrollClass.OutputErrorInformation(payrollErrorDict, errorXmlFilePath, msg)
          Exit Sub
        End If
        ' Optional "[EmployeeSkip]" section. Its keys are compared with the lower-cased employee
        ' key, so entries must be in lower case to take effect.
        Dim skipEmployeeDictionary As Dictionary(Of String, String) = Nothing
        If _iniDictionary.ContainsKey("[EmployeeSkip]") Then
          skipEmployeeDictionary = _iniDictionary("[EmployeeSkip]")
        End If
        'Remove any employees from the time card summary collection that are marked as to be skipped in the ini file
        If skipEmployeeDictionary IsNot Nothing Then
          Dim timeCardSummaryHours As TCSummaryHoursByPayCodeItem
          ' Walking backwards keeps the indexes not yet visited valid while items are removed.
          For tchCtr As Integer = tcSummaryHoursByPayCodeItems.Count - 1 To 0 Step -1
            timeCardSummaryHours = tcSummaryHoursByPayCodeItems(tchCtr)
            ' Skips match on the resolved employee key, not on PersonID. A PersonID missing from
            ' personSsnudfDict throws here.
            If skipEmployeeDictionary.ContainsKey(personSsnudfDict(timeCardSummaryHours.PersonID).Key.ToLower) Then
              tcSummaryHoursByPayCodeItems.Remove(timeCardSummaryHours)
            End If
          Next
        End If
        'Create the Output file Document
        BuildPayrollOutputFile(tcSummaryHoursByPayCodeItems, payCodeDct, personSsnudfDict)


        'Save output file and save to file
        If FileHelper.SaveDataToFile(_outputDataSB.ToString, _extractFilePath) Then

          MessageBox.Show(String.Format("Results successfully saved to {0}", _extractFilePath),
                          "Payroll Process Completed", MessageBoxButtons.OK,
                          MessageBoxIcon.Information)
        End If
      Catch ex As Exception
        Throw
      End Try
    End Sub


    ''' <summary>
    '''   Run a check on the Revenue Type, Pay Type, and Cost Center CrossReference
    '''   table in the CorporateV10.txt file for valid entries
    ''' </summary>
    ''' <param name="payrollErrorDict">Out - Dictionary containing all errors</param>
    ''' <param name="paycodesDict">The dictionary containing the school paycode collection from the Center database</param>
    ''' <param name="tcSummaryHoursByPayCodeItems">
    '''   The collection containing the hours summary by pay code and time card classification
    '''   for the specific school
    ''' </param>
    Private Function ValidateTypesCostCenter(ByRef payrollErrorDict As Dictionary(Of PayrollError, List(Of String)),
                                             ByRef tcSummaryHoursByPayCodeItems As BindingList( _
                                                        Of TCSummaryHoursByPayCodeItem),
                                             ByRef paycodesDict As Dictionary(Of Integer, PayCode)) As Boolean

      Dim tempPayType As String
      Dim tempCostCenter As String
      Dim payrollErrorDetected As Boolean
      ' Holds markers such as "regular|st" and "regular|ot", so each pay code name is checked once
      ' per kind. For example, a second "regular" item with ST hours adds no further errors.
      Dim usedPayCodeList As New List(Of String)
      Dim usedPayCodeString As String

      For Each tchtItem As TCSummaryHoursByPayCodeItem In tcSummaryHoursByPayCodeItems

        ' Each distinct pay code name has its ST and its OT settings validated once each, the first
        ' time an item carries hours of that kind. The lookup throws if an item's pay code is
        ' missing from paycodesDict.
        usedPayCodeString = paycodesDict(tchtItem.Paycode).PayCodeName.ToLower
        'will use paycode as search and pay data
        If Not usedPayCodeList.Contains(usedPayCodeString & "|st") OrElse Not usedPayCodeList.Contains(usedPayCodeString & "|ot") Then
          ' ST settings are checked when STHours is positive, and OT settings when OTHours is
          ' nonzero.
          If tchtItem.STHours > 0 AndAlso Not usedPayCodeList.Contains(usedPayCodeString & "|st") Then
            usedPayCodeList.Add(usedPayCodeString & "|st")
            tempPayType = INI_SharedFileHander.RetrieveBaseValue("[PayCodeSTPayTypes]", usedPayCodeString,
                                                                 _iniDictionary).Trim
            ' A pay type must be 1 to 3 characters after trimming. For example, "REG" passes,
            ' while "" or "REGULAR" records an error.
            If tempPayType.Trim.Length = 0 OrElse tempPayType.Trim.Length > 3 Then

              EtlSharedPayrollClass.RecordPayrollError(
                                                       PayrollError.Issue_Other,
                                                       "ST Pay Type", usedPayCodeString,
                                                       String.Format(
                                                                     "Under  [PayCodeSTPayTypes] in configuration file, {0} is missing or exceeds the field size of three(3).",
                                                                     usedPayCodeString), payrollErrorDict)
              payrollErrorDetected = True
            End If
            tempCostCenter = INI_SharedFileHander.RetrieveBaseValue("[PayCodeSTCostCenters]", usedPayCodeString,
                                                                    _iniDictionary).Trim
            ' A cost center must be 1 to 6 characters after trimming. The same limits apply to the
            ' OT pair below.
            If tempCostCenter.Trim.Length = 0 OrElse tempCostCenter.Trim.Length > 6 Then
              EtlSharedPayrollClass.RecordPayrollError(
                                                       PayrollError.Issue_Other,
                                                       "ST Cost Center", usedPayCodeString,
                                                       String.Format(
                                                                     "Under [PayCodeSTCostCenters] in configuration file, {0} is missing or exceeds the field size of six(6).",
                                                                     usedPayCodeString), payrollErrorDict)
              payrollErrorDetected = True
            End If
          End If
          If tchtItem.OTHours <> 0 AndAlso Not usedPayCodeList.Contains(usedPayCodeString & "|ot") Then
            usedPayCodeList.Add(usedPayCodeString & "|ot")
            tempPayType = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOTPayTypes]", usedPayCodeString,
                                                                 _iniDictionary).Trim
            If tempPayType.Trim.Length = 0 OrElse tempPayType.Trim.Length > 3 Then

              EtlSharedPayrollClass.RecordPayrollError(
                                                       PayrollError.Issue_Other,
                                                       "OT Pay Type", usedPayCodeString,
                                                       String.Format(
                                                                     "Under [PayCodeOTPayTypes] in configuration file, {0} is missing or exceeds the field size of three(3)",
                                                                     usedPayCodeString), payrollErrorDict)
              payrollErrorDetected = True
            End If
            tempCostCenter = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOTCostCenters]", usedPayCodeString,
                                                                    _iniDictionary).Trim
            If tempCostCenter.Trim.Length = 0 OrElse tempCostCenter.Trim.Length > 6 Then
              EtlSharedPayrollClass.RecordPayrollError(
                                                       PayrollError.Issue_Other,
                                                       "OT Cost Center", usedPayCodeString,
                                                       String.Format(
                                                                     "Under [PayCodeOTCostCenters] in configuration file, {0} is missing or exceeds the field size of six(6).",
                                                                     usedPayCodeString), payrollErrorDict)
              payrollErrorDetected = True
            End If
          End If
        End If
      Next

      ' Indexing the section directly throws KeyNotFoundException when "[RevenueTypes]" is absent
      ' from the configuration.
      Dim revtypeDict As Dictionary(Of String, String) = _iniDictionary("[RevenueTypes]")
      'Validate Revenue Types
      For Each kvp As KeyValuePair(Of String, String) In revtypeDict
        ' The length is checked without trimming, so "H" passes while "", " H" or "HR" each record
        ' an error.
        If kvp.Value.Length <> 1 Then
          EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, "Revenue Type", kvp.Key,
                                                   String.Format(
                                                                 "Under [RevenueTypes] in configuration file, value {0} must be a single character.",
                                                                 kvp.Value), payrollErrorDict)
          payrollErrorDetected = True
        End If
      Next
      Return payrollErrorDetected
    End Function

    ''' <summary>
    ''' Reads the verify file line by line into importSsnKeyDictionary, with the SSN as key and the
    ''' employee key as value. Lines with fewer than two comma fields are ignored. Returns True when
    ''' any duplicate SSN or employee key was recorded in errorDict.
    ''' </summary>
    Private Function LoadEmployeeKeyPayrollImportSsnToKeyDictionary(ByRef importSsnKeyDictionary As _
                                                                    Dictionary(Of String, String), ByVal filePath As _
                                                                    String,
                                                                    ByRef errorDict As _
                                                                    Dictionary(Of PayrollError, List(Of String)),
                                                                    ByVal employeeKey As String) As Boolean


      Dim payrollErrorDetected As Boolean
#Region "Load time card extract File into a dictionary"

      ' Collapses each run of whitespace to a single space but does not remove it. For example,
      ' "111-22-3333,\t E01" becomes "111-22-3333, E01", so the value " E01" keeps its leading
      ' space in the dictionary while the duplicate list stores "E01".
      Dim regexObj As New System.Text.RegularExpressions.Regex("\s+")
      'List to allow for checking duplicate Employee Number Key duplicate entries. The import file can never have duplicates
      Dim EmployeeKeyList As New List(Of String)
      Try
        Dim ssn As String
        Dim employeeKeyValue As String
        Dim linedata() As String
        Using importStreamReader = New StreamReader(filePath)
          'Loop thru time card extract line by line
          Do While importStreamReader.Peek() <> -1
            linedata = Split(regexObj.Replace(importStreamReader.ReadLine, " "), ",")
            'Validate that the correct number of elements has been retrieved.  
            If linedata.Length > 1 Then
              'Retrieve data from current time card extract data line
              ssn = linedata(0)
              employeeKeyValue = linedata(1)
              'Add SSN and Pay to key to dictionary 
              If importSsnKeyDictionary.ContainsKey(ssn) Then
                payrollErrorDetected = True
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File,
                                                         ssn, employeeKeyValue,
                                                         String.Format(
                                                                       "The SSN {0} is duplicated in CorporateV10.txt file.",
                                                                       ssn), errorDict)
              Else
                importSsnKeyDictionary.Add(ssn, employeeKeyValue)
              End If

              'Validate tcKey for duplicate employee number entry
              If EmployeeKeyList.Contains(employeeKeyValue.Trim) Then
                payrollErrorDetected = True
                EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Verify_File,
                                                         ssn, employeeKeyValue,
                                                         String.Format("{0} {1} is duplicated in CorporateV10.txt file.",
                                                                       employeeKey, employeeKeyValue), errorDict)
              Else
                'Employee Number not yet processed so add it to the list
                EmployeeKeyList.Add(employeeKeyValue.Trim)
              End If
            End If
          Loop
        End Using

      Catch ex As Exception
        ' I/O failures, such as the file vanishing after the File.Exists check, propagate to
        ' ProcessPayroll and then to the constructor's caller.
        Throw
      End Try
      Return payrollErrorDetected

#End Region

    End Function

    ''' <summary>
    ''' CreateStandardOutputFile creates a universal file for final processing
    ''' </summary>
    ''' <param name="timeCardSummary">Binding collection of employee data to be processed</param>
    ''' <param name="paycodesDict">Dictionary of paycodes</param>
    ''' <param name="personSsnudfDict">Dictionary of personsId to Ssn/udf information</param>
    Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                       ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                       ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key))
      ' Groups ST and OT hours into rows keyed by employee key, pay type and cost center, then
      ' writes a header and the rows in sorted key order into _outputDataSB.
      Dim payType As String      'Revenue Type 
      Dim costCenter As String   'Is Schools Seven15 name
      Dim dollarMultiple As String

      Dim paycodeText As String     'Paycode name in native format
      Dim dataKey As String

      ' Without items, not even the header is written.
      If timeCardSummary.Count = 0 Then
        Return
      End If


      'Dictionary contains the whole file data 
      Dim dataDictionary As New Dictionary(Of String, AcsType)
      'List contains a sorted ST/OT pay data
      Dim datalist As New List(Of String)

      For Each tchtItem As TCSummaryHoursByPayCodeItem In timeCardSummary
        paycodeText = paycodesDict(tchtItem.Paycode).PayCodeName.ToLower

        If tchtItem.STHours > 0 Then 'Standard time
          payType = INI_SharedFileHander.RetrieveBaseValue("[PayCodeSTPayTypes]", paycodeText, _iniDictionary).Trim
          costCenter = INI_SharedFileHander.RetrieveBaseValue("[PayCodeSTCostCenters]", paycodeText,
                                                              _iniDictionary).Trim
          ' The revenue type comes from "[RevenueTypes]" by pay code name. A blank value defaults
          ' to "H" for ST here and to "O" for OT below.
          dollarMultiple =
            INI_SharedFileHander.RetrieveBaseValue("[RevenueTypes]", paycodeText, _iniDictionary).Trim
          If dollarMultiple = "" Then
            dollarMultiple = "H"
          End If
          ' Example: two ST items for employee "E01" with 8 and 4 hours that map to the same pay
          ' type and cost center become one row of 12.00. An OT mapping with the same pair merges
          ' into that row too and keeps the first row's revenue type.
          dataKey = String.Concat(personSsnudfDict(tchtItem.PersonID).Key, "|", payType, "|", costCenter)

          If dataDictionary.ContainsKey(dataKey) Then

            dataDictionary(dataKey).Hours += tchtItem.STHours
          Else
            Dim datarow As New AcsType(personSsnudfDict(tchtItem.PersonID).Key, payType, tchtItem.STHours,
                                       costCenter, dollarMultiple)
            dataDictionary.Add(dataKey, datarow)
            datalist.Add(dataKey)
          End If
        End If
        ' OT rows are built only for positive OTHours.
        If tchtItem.OTHours > 0 Then
          payType = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOTPayTypes]", paycodeText, _iniDictionary).Trim
          costCenter = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOTCostCenters]", paycodeText,
                                                              _iniDictionary).Trim
          dollarMultiple =
            INI_SharedFileHander.RetrieveBaseValue("[RevenueTypes]", paycodeText, _iniDictionary).Trim
          If dollarMultiple = "" Then
            dollarMultiple = "O"
          End If
          dataKey = String.Concat(personSsnudfDict(tchtItem.PersonID).Key, "|", payType, "|", costCenter)

          If dataDictionary.ContainsKey(dataKey) Then
            dataDictionary(dataKey).Hours += tchtItem.OTHours
          Else
            Dim datarow As New AcsType(personSsnudfDict(tchtItem.PersonID).Key, payType, tchtItem.OTHours,
                                       costCenter, dollarMultiple)
            dataDictionary.Add(dataKey, datarow)
            datalist.Add(dataKey)
          End If
        End If
      Next
      _outputDataSB.AppendFormat("{0}{1}", _
                                 "Employee Number,Pay Type,Hours,Rate,Cost Center,Revenue Type",
                                 Environment.NewLine)
      ' Default string sort of "key|payType|costCenter", so rows are grouped by employee key, then
      ' pay type, then cost center.
      datalist.Sort()
      For Each dtakey As String In datalist
        If dataDictionary.ContainsKey(dtakey) Then
          ' Append takes the AcsType object and uses its ToString, which already ends each row
          ' with a newline.
          _outputDataSB.Append(dataDictionary(dtakey))
        End If
      Next
    End Sub

    ''' <summary>
    ''' Sums the journal entries into one debit and credit line per run of entries with the same
    ''' account. A new line starts whenever the account differs from the previous entry, so only
    ''' adjacent entries are combined.
    ''' </summary>
    Private Sub ProcessGeneralLedger()
      Try
        Dim entryList As List(Of GLJournalSummaryInfo) = GLJournalSummaryInfoCollection.
                                                         GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

        Dim journalReportSB As New StringBuilder(100000)
        Dim xRefDict As Dictionary(Of String, String)

        ' Optional "[GLAcctCrossRef]" section mapping lower-cased account numbers to output
        ' account numbers. An empty or absent section means accounts are written as stored.
        If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
          xRefDict = _iniDictionary("[GLAcctCrossRef]")
        Else
          xRefDict = New Dictionary(Of String, String)
        End If

        Dim transactionID As String = INI_SharedFileHander. _
                                      RetrieveBaseValue("[TransactionID]", "id", _iniDictionary)

        ' Raised before any line is built. The constructor shows the message, and neither the GL
        ' file nor the deposit report is written.
        If String.IsNullOrEmpty(transactionID) Then
          Throw New ArgumentException(String.Format("Missing Transaction ID.{0}{0}Transaction ID is " &
                                                    "a user defined field that should be in configuration file under " &
                                                    "[TransactionID] and formated as 'id=XXX' where XXX is the desired" &
                                                    " transaction id number. {0}Example:{0}   [TransactionID]" &
                                                    "{0}  id=101", Environment.NewLine))
        End If

        Dim debits As Decimal = 0
        Dim credits As Decimal = 0
        Dim glAcctNum As String = String.Empty
        Dim dataHasRecord As Boolean = False

        journalReportSB.AppendFormat("{0},{1},{2},{3},{4}{5}", "tranid", "date", "account number", "debits", _
                                     "credits", Environment.NewLine)

        For Each glItem As GLJournalSummaryInfo In entryList

          ' The previous account's totals are flushed when the account changes, compared
          ' case-insensitively. The first entry finds glAcctNum empty, so nothing is flushed.
          If Not String.IsNullOrEmpty(glAcctNum) AndAlso String.Compare(glItem.GlAccountNumber, glAcctNum, True) <> 0 Then

            ' The cross-reference is applied only when flushing, and glAcctNum is overwritten with
            ' the new entry's account just below.
            If xRefDict.ContainsKey(glAcctNum.ToLower) Then
              glAcctNum = xRefDict(glAcctNum.ToLower)
            End If
            ' Nets a negative side into the other side. For example, debits 100 and credits -30
            ' become debits 130 and credits 0; debits -20 and credits 50 become credits 70 and
            ' debits 0.
            If credits < 0 Then
              debits += Math.Abs(credits)
              credits = 0
            ElseIf debits < 0 Then
              credits += Math.Abs(debits)
              debits = 0
            End If

            ' Accounts whose totals net to zero on both sides produce no line.
            If credits <> 0 OrElse debits <> 0 Then
              ' The date is always _endDate as MM/dd/yyyy in the invariant culture. Amounts use
              ' "#0.00", so 0.5 is written "0.50".
              journalReportSB.AppendFormat("{0},{1},{2},{3},{4}{5}", _
                                           transactionID, _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), _
                                           glAcctNum, debits.ToString("#0.00"), credits.ToString("#0.00"), _
                                           Environment.NewLine)
            End If
            debits = 0
            credits = 0

          End If

          glAcctNum = glItem.GlAccountNumber
          ' Debit-type entries add to debits, and every other type adds to credits, each with the
          ' amount's stored sign.
          If glItem.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then
            debits += glItem.Amount
          Else
            credits += glItem.Amount
          End If
          dataHasRecord = True
        Next

        ' The last account is never flushed inside the loop, so it is written here by the same
        ' cross-reference, netting and zero rules.
        If dataHasRecord Then
          If xRefDict.ContainsKey(glAcctNum.ToLower) Then
            glAcctNum = xRefDict(glAcctNum.ToLower)
          End If
          If credits < 0 Then
            debits += Math.Abs(credits)
            credits = 0
          ElseIf debits < 0 Then
            credits += Math.Abs(debits)
            debits = 0
          End If

          If credits <> 0 OrElse debits <> 0 Then
            journalReportSB.AppendFormat("{0},{1},{2},{3},{4}{5}", _
                                         transactionID, _endDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), _
                                         glAcctNum, debits.ToString("#0.00"), credits.ToString("#0.00"), _
                                         Environment.NewLine)
          End If
        End If

        ' The file name gets a "GL" prefix, e.g. "export.csv" becomes "GLexport.csv" in the same
        ' folder.
        Dim filepath As String = String.Format("{0}\GL{1}", _folderName, _filename)

        FileHelper.SaveDataToFile(journalReportSB.ToString, filepath)
        ' Counted whenever no exception occurred; the Boolean from SaveDataToFile is not
        ' consulted.
        _glFileKey += 1
      Catch ex As Exception
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' Writes one line per deposit entry, with no totals, after translating the account through the
    ''' same cross-reference section.
    ''' </summary>
    Private Sub ProcessDepositReports()
      Try
        'Retrieve Data

        Dim entryList As List(Of GLDepositReportSummaryInfo) = _
          GLDepositReportSummaryInfoCollection.
          GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

        Dim glAcctNum As String
        Dim journalReportSB As New StringBuilder(100000)
        Dim xRefDict As Dictionary(Of String, String)

        If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
          xRefDict = _iniDictionary("[GLAcctCrossRef]")
        Else
          xRefDict = New Dictionary(Of String, String)
        End If
        Dim itemCount As Integer = 0
        ' Seven columns, matching the seven values written for each entry.
        journalReportSB.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}", "Region Code", "School Code", "GL Number", _
                                     "Post Date", "Deposit Number", "Amount", "TE Batch", Environment.NewLine)
        For Each glItem As GLDepositReportSummaryInfo In entryList
          itemCount += 1
          ' Looks up the lower-cased account and falls back to the stored number when it has no
          ' mapping.
          If xRefDict.ContainsKey(glItem.GlAccountNumber.ToLower) Then
            glAcctNum = xRefDict(glItem.GlAccountNumber.ToLower)
          Else
            glAcctNum = glItem.GlAccountNumber
          End If
          journalReportSB.AppendFormat("{0},{1},{2},{3},{4},{5},{6}{7}",
                                       glItem.RegionCode,
                                       glItem.SchoolCode,
                                       glAcctNum,
                                       glItem.PostDate.ToString("dd MMM yyyy"),
                                       glItem.SchoolDepositNumber,
                                       glItem.Amount,
                                       glItem.IsTEBatch,
                                       Environment.NewLine)
          ' In demo mode the count is raised before this check, so exactly five entries are
          ' written.
          If EtlSharedClass.IsDemo AndAlso itemCount >= 5 Then
            Exit For
          End If
        Next
        ' The file name gets a "DR" prefix beside the GL file.
        Dim filepath As String = String.Format("{0}\DR{1}", _folderName, _filename)

        FileHelper.SaveDataToFile(journalReportSB.ToString, filepath)
        _glFileKey += 2
      Catch ex As Exception
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' One payroll output row; ToString gives it as a line under the six-column header (no rate).
    ''' </summary>
    Private NotInheritable Class AcsType
      Private ReadOnly _employeeKey As String
      Private ReadOnly _payType As String
      Private ReadOnly _costCenter As String
      Private ReadOnly _revenueType As String

      ''' <summary>
      ''' Settable so BuildPayrollOutputFile can add hours to a row that already exists; the other
      ''' fields are fixed at construction.
      ''' </summary>
      Public Property Hours As Decimal

      Public Sub New(employeeKey As String, payType As String, hours As Decimal, costCenter As String, revenueType As String)
        _employeeKey = employeeKey
        _payType = payType
        Me.Hours = hours
        _costCenter = costCenter
        _revenueType = revenueType
      End Sub

      Public Overrides Function ToString() As String
        ' Example: key "E01", pay type "R1", 12.5 hours, cost center "CC1" and revenue type "H"
        ' give "E01,R1,12.50,,CC1,H" and a newline, with the empty field under Rate.
        Return String.Format("{0},{1},{2},,{3},{4}{5}", _employeeKey, _payType, Hours.ToString("#0.00"), _costCenter,
                             _revenueType, Environment.NewLine)
      End Function
    End Class

  End Class

End Namespace
