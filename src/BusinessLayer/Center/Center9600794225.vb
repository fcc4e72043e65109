' Builds an extract file for one region and date range, either a payroll hours summary or a
' general ledger file that also lists deposits. The constructor stores the target path, the usage,
' the dates, the region and the INI section dictionary, and it loads the school lookup.
' ProcessExtract is the entry point and chooses the branch from the usage. Both branches write
' text into the shared builder _outputDataSb, which ProcessExtract recreates on each call, so the
' private builder methods only work after it. Payroll first checks pay code mappings and person
' keys, and writes the collected errors to the path instead of the extract if any are found. The
' ledger branch writes journal totals and then deposit lines, and then moves the region's posting
' limit forward.
Imports System.Text
Imports CorporateV10.Support
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports CorporateV10.Data

Namespace BusinessLayer.Center
''' <summary>
''' Holds one extract run's settings; output and error state live in mutable fields that are reset
''' when ProcessExtract starts.
''' </summary>
Friend NotInheritable Class Center9600794225


  Private ReadOnly _filename As String
  Private ReadOnly _folderName As String
  Private ReadOnly _extractFilePath As String = ""
  Private ReadOnly _targetUsage As UsageContent
  ''' <summary>
  ''' 1900-01-01 is the default for both dates when the caller passes none.
  ''' </summary>
  Private ReadOnly _startDate As Date = #01/01/1900#
  Private ReadOnly _endDate As Date = #01/01/1900#
  Private ReadOnly _regionId As Integer
  ''' <summary>
  ''' Matches every character except letters, digits, underscore, apostrophe, comma and space;
  ''' payroll names are stripped of these before output.
  ''' </summary>
  Private ReadOnly _regExpression As New Regex("[^a-zA-Z_0-9', ]")
  ''' <summary>
  ''' Stays Nothing until ProcessExtract allocates it; every builder method appends to it.
  ''' </summary>
  Private _outputDataSb As StringBuilder  'no initial size
  ''' <summary>
  ''' Keyed first by the INI section name with its brackets, such as "[PayCodeST]" or
  ''' "[GLAcctCrossRef]", and then by the lowercased entry key.
  ''' </summary>
  Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String))
  ''' <summary>
  ''' Created only for a payroll run; it collects error lines grouped by error kind until they are
  ''' written out.
  ''' </summary>
  Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))
  ''' <summary>
  ''' Keyed by school ID and used to put school codes into payroll error lines; an unknown ID throws
  ''' KeyNotFoundException.
  ''' </summary>
  Private _schoolsDict As Dictionary(Of Integer, School)


  ''' <summary>
  ''' Leaves every field at its declared default, so the INI and school dictionaries are Nothing.
  ''' </summary>
  Public Sub New()

  End Sub
  ''' <summary>
  ''' The INI dictionary reference is stored rather than copied, so the caller and this instance
  ''' share the same sections.
  ''' </summary>
  Public Sub New(folder As String, filename As String, targetUsage As UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                 Optional startDate As DateTime = #01/01/1900#, Optional endDate As DateTime = #01/01/1900#, Optional regionid As Integer = 0)

    Try

      _folderName = folder.Trim
      _filename = filename.Trim

      ' Joins the trimmed folder and file name with a backslash; the folder is expected without a
      ' trailing separator.
      _extractFilePath = $"{_folderName}\{_filename}"

      _folderName = folder.Trim
      _filename = filename.Trim
      _targetUsage = targetUsage
      _startDate = startDate
      _endDate = endDate
      _regionId = regionid
      _iniDictionary = iniDictionary
      ' Loads every school once per instance; payroll validation looks up codes from this
      ' dictionary.
      _schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

    Catch ex As Exception
      ' A bare Throw rethrows the exception with its original stack trace.
      Throw
    End Try

  End Sub
  Public Sub ProcessExtract()

    Try
      ' A fresh builder of 1,000,000 characters' capacity on each run keeps output from an earlier
      ' run out of the new file.
      _outputDataSb = New StringBuilder(1000000)
      If _targetUsage = UsageContent.Payroll Then
        ' The error dictionary is rebuilt on each payroll run, so errors never carry over between
        ' runs.
        _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary
        ProcessPayroll()
      ElseIf _targetUsage = UsageContent.General_Ledger Then
        ProcessGeneralLedger()
        ' A blank line separates the journal section from the deposit section in the same file.
        _outputDataSb.Append(Environment.NewLine)
        ProcessDepositReports()
        If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
          Dim msg As String = $"Results successfully saved to {_extractFilePath}"
          windows.forms.MessageBox.Show(msg, "General Ledger Process Completed", windows.forms.MessageBoxButtons.OK, windows.forms.MessageBoxIcon.Asterisk)
        End If
        ' The posting limit becomes the day after the end date. This runs whether or not the save
        ' succeeded.
        EtlSharedClass.UpdateLedgerPostingLimit(_regionId, DateAdd(DateInterval.Day, 1, _endDate), _iniDictionary)
      End If


    Catch ex As Exception
      Throw
    End Try
  End Sub

  Private Sub ProcessPayroll()

    Try
      Dim timeCardSummary = CorporateV10.Data.Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListEmployeeByDepartment(_regionId, _startDate, _endDate)
      ' INI skip flags are applied before the empty check, so a range that only has skipped cards
      ' reports "No time cards".
      EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(timeCardSummary, _iniDictionary)

      If timeCardSummary.Count = 0 Then
        windows.forms.MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", windows.forms.MessageBoxButtons.OK, windows.forms.MessageBoxIcon.Asterisk)
        Return
      End If

      Dim personIdInfoDict = CorporateV10.Data.Collections.PersonIndentificationCollection.LoadPersonIDInfo
      Dim hasErrors As Boolean = False
      Dim pcName As String
      Dim pcstType As String
      Dim pcotType As String

      For Each tc In timeCardSummary
        If personIdInfoDict.ContainsKey(tc.PersonID) Then
          ' Names become "Last, First"; people missing from the ID lookup keep the name they were
          ' loaded with.
          tc.PersonName = $"{personIdInfoDict(tc.PersonID).LastName}, {personIdInfoDict(tc.PersonID).FirstName}"
        End If
      Next

      Dim paycodesDict = CorporateV10.Data.Collections.Paycodes.LoadPayCodeDictionary

      For Each tc In timeCardSummary
        ' The dictionary indexer throws KeyNotFoundException for an unknown pay code, and the
        ' exception is rethrown to the caller.
        pcName = paycodesDict(tc.Paycode).PayCodeName.Trim
        ' The INI lookup uses the lowercased pay code name; an empty result means the pay code has
        ' no mapping for that hour type.
        pcstType = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", pcName.ToLower, _iniDictionary).Trim
        pcotType = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", pcName.ToLower, _iniDictionary).Trim

        ' A mapping is only required when the card has hours of that type, so a pay code with 0 ST
        ' hours may lack an ST entry.
        If tc.STHours <> 0 And pcstType.Length = 0 Then
          ' Errors are recorded without stopping the loop, so one run reports every unmapped pay
          ' code at once.
          EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Pay Code ST {pcName} is not in the CorporateV10.txt", _payrollErrorDict)
          hasErrors = True
        End If

        If tc.OTHours <> 0 And pcotType.Length = 0 Then
          EtlSharedPayrollClass.RecordPayrollError(PayrollError.Issue_Other, _schoolsDict(tc.SchoolID).Code, tc.PersonName, $"Pay Code OT {pcName} is not in the CorporateV10.txt", _payrollErrorDict)
          hasErrors = True
        End If
      Next

      Dim personSsnudfDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict(timeCardSummary)
      ' A True result means key problems were recorded into _payrollErrorDict alongside the pay
      ' code errors.
      If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors("ZalnevelIDNum", personSsnudfDict, _schoolsDict, _payrollErrorDict, 100) Then
        hasErrors = True
      End If

      ' All checks finish before this point, so the error file lists every problem found and no
      ' extract is written.
      If hasErrors Then
        Dim errMsg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
        EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, _extractFilePath, errMsg)
        Return
      End If

      BuildPayrollOutputFile(timeCardSummary, paycodesDict, personSsnudfDict)

      If FileHelper.SaveDataToFile(_outputDataSb.ToString, _extractFilePath) Then
        Dim msg As String = $"Results successfully saved to {_extractFilePath}"
        windows.forms.MessageBox.Show(msg, "Payroll Process Completed", windows.forms.MessageBoxButtons.OK, windows.forms.MessageBoxIcon.Asterisk)
      End If

    Catch ex As Exception
      Throw
    End Try
  End Sub

  Private Sub BuildPayrollOutputFile(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                     ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                     ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key))

    ' The caller has already returned on an empty list, so here this only covers other callers.
    If timeCardSummary.Count = 0 Then
      windows.forms.MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", windows.forms.MessageBoxButtons.OK, windows.forms.MessageBoxIcon.Asterisk)
      Return
    End If

    Dim pcName As String
    Dim pcstType As String
    Dim pcotType As String
    ' One record per employee key, so hours from several time card lines and pay codes add up on
    ' one output row.
    Dim dominionDict As New Dictionary(Of String, DominionPayRecord)
    ' The header has 15 columns, which matches the 9 record values plus the 6 fixed fields
    ' "0,0,0,,0,0" written on each row.
    _outputDataSb.AppendFormat("Emp Num,Division,Department,Name,H01-HOURS,H02-HOURS,H03-HOURS,H04-HOURS,H22-HOURS,H95-1099,H01-H,H01-H,,Rate,Check{0}", Environment.NewLine)

    For Each tc In timeCardSummary

      pcName = paycodesDict(tc.Paycode).PayCodeName.Trim
      ' The mappings are uppercased here to match the uppercase cases in UpdateDominonPayRecord.
      pcstType = INI_SharedFileHander.RetrieveBaseValue("[PayCodeST]", pcName.ToLower, _iniDictionary).ToUpper.Trim
      pcotType = INI_SharedFileHander.RetrieveBaseValue("[PayCodeOT]", pcName.ToLower, _iniDictionary).ToUpper.Trim

      ' Every person ID on a card must be in the key dictionary, or the indexer throws.
      Dim key As String = personSsnudfDict(tc.PersonID).Key
      ' Keys that start with "s" or "S" are left out of the extract entirely.
      If Not key.ToLower.StartsWith("s") Then
        If Not dominionDict.ContainsKey(key) Then
          Dim dRecord As New DominionPayRecord
          dRecord.EmpNum = key
          ' For example, "O'Neil, Mary-Ann" becomes "O'Neil, MaryAnn", because the hyphen is
          ' stripped and the apostrophe, comma and space are kept.
          dRecord.Name = _regExpression.Replace(tc.PersonName, "")
          dominionDict.Add(key, dRecord)
        End If
        UpdateDominonPayRecord(dominionDict(key), tc, pcstType, pcotType)
      End If
    Next
    Dim keysList As New List(Of String)
    For Each item In dominionDict
      keysList.Add(item.Key)
    Next
    ' Rows come out in the order of the sorted employee keys, using the default string comparer.
    keysList.Sort()
    For Each key In keysList
      If dominionDict.ContainsKey(key) Then
        Dim dRecord = dominionDict(key)
        ' The name is quoted because it contains a comma.
        _outputDataSb.AppendFormat("{0},{1},{2},""{3}"",{4},{5},{6},{7},{8},{9}{10}", dRecord.EmpNum, dRecord.Division, dRecord.Deparment, dRecord.Name, dRecord.H01_Hours, dRecord.H02_Hours,
                                   dRecord.H03_Hours, dRecord.H04_Hours, dRecord.H22_Hours, "0,0,0,,0,0", Environment.NewLine)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Adds the card's ST and OT hours to one of five hour columns based on the mapped code. A code
  ''' outside the five is ignored, so those hours are dropped. For example, ST mapped to H01-HOURS
  ''' and OT to H02-HOURS with 8 ST and 2 OT gives H01 += 8 and H02 += 2. If both map to H01-HOURS,
  ''' that column gets 10.
  ''' </summary>
  Private Sub UpdateDominonPayRecord(ByRef dRecord As DominionPayRecord, ByRef tcRecord As TCSummaryHoursByPayCodeItem, pcst As String, pcot As String)

    If tcRecord.STHours <> 0 Then
      Select Case pcst.Trim.ToUpper
        Case "H01-HOURS"
          dRecord.H01_Hours += tcRecord.STHours
        Case "H02-HOURS"
          dRecord.H02_Hours += tcRecord.STHours
        Case "H03-HOURS"
          dRecord.H03_Hours += tcRecord.STHours
        Case "H04-HOURS"
          dRecord.H04_Hours += tcRecord.STHours
        Case "H22-HOURS"
          dRecord.H22_Hours += tcRecord.STHours
      End Select

    End If

    If tcRecord.OTHours <> 0 Then
      Select Case pcot.Trim.ToUpper
        Case "H01-HOURS"
          dRecord.H01_Hours += tcRecord.OTHours
        Case "H02-HOURS"
          dRecord.H02_Hours += tcRecord.OTHours
        Case "H03-HOURS"
          dRecord.H03_Hours += tcRecord.OTHours
        Case "H04-HOURS"
          dRecord.H04_Hours += tcRecord.OTHours
        Case "H22-HOURS"
          dRecord.H22_Hours += tcRecord.OTHours
      End Select
    End If

  End Sub

  ''' <summary>
  ''' Totals debits and credits for each run of consecutive journal items that share a
  ''' region.school.account key and writes one tab-separated line per run.
  ''' </summary>
  Private Sub ProcessGeneralLedger()
    Try
      Dim gljSummaryInfoList = CorporateV10.Data.Collections.GLJournalSummaryInfoCollection.GetGLJournalSummaryInformation(_regionId, _startDate, _endDate)

      Dim accountNumber As String
      Dim previousAccountKey = ""
      Dim crossRef As Dictionary(Of String, String)
      ' The cross-reference section is optional; an empty dictionary means no account is renamed.
      If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
        crossRef = _iniDictionary("[GLAcctCrossRef]")
      Else
        crossRef = New Dictionary(Of String, String)
      End If

      Dim debits As Decimal = 0
      Dim credits As Decimal = 0
      Dim regionCode = String.Empty
      Dim schoolCode = String.Empty
      Dim previousGlAccountNumber = String.Empty
      ' Marks that at least one item was read, so the last group is flushed after the loop.
      Dim writeDefault = False

      _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                 "Region Code",
                                 "School Code",
                                 "GL Number",
                                 "Debits",
                                 "Credits",
                                 Environment.NewLine,
                                 vbTab)

      For Each item In gljSummaryInfoList
        accountNumber = String.Format("{0}.{1}.{2}", item.RegionCode, item.SchoolCode, item.GlAccountNumber)
        ' Totals are written when the region.school.account number changes (case-insensitive),
        ' so the list must arrive grouped by account. Consecutive items with the same account but
        ' different region or school codes are written on separate lines.
        If Not String.IsNullOrEmpty(previousGlAccountNumber) AndAlso String.Compare(accountNumber, previousAccountKey, True) <> 0 Then
          ' write record GL account records when account changes
          If crossRef.ContainsKey(previousAccountKey.ToLower) Then
            ' The cross-reference maps the lowercased region.school.account key to the value
            ' written in the GL Number column.
            previousAccountKey = crossRef(previousAccountKey.ToLower)
          End If

          ' Only one side is adjusted, and the amount is added to it. For example, debits 0 and
          ' credits -50 become debits 50 and credits 0.
          If credits < 0 Then
            ' credits should never be a negative value. If we have one adjust the debit amount
            debits += Math.Abs(credits)
            credits = 0
          ElseIf debits < 0 Then
            ' debits should never be a negative value. If we have one adjust the credit amount
            credits += Math.Abs(debits)
            debits = 0
          End If

          ' A group that nets to zero on both sides produces no line.
          If credits <> 0 OrElse debits <> 0 Then
            ' The format gives at least 16 zero-padded integer digits and two decimals, so 125.5
            ' prints as 0000000000000125.50.
            _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                       regionCode,
                                       schoolCode,
                                       previousAccountKey,
                                       debits.ToString("#0000000000000000.00"),
                                       credits.ToString("#0000000000000000.00"),
                                       Environment.NewLine,
                                       vbTab)
          End If

          ' Totals are reset so the next group starts from zero.
          debits = 0
          credits = 0

        End If

        ' The group key and codes are carried into the next iteration and used when the account
        ' changes or after the loop ends.
        previousAccountKey = accountNumber
        previousGlAccountNumber = item.GlAccountNumber
        regionCode = item.RegionCode
        schoolCode = item.SchoolCode

        ' Any account type other than Debit adds to credits.
        If item.GlaccountType = Data.GLAccount.GLAccountTypeEnum.Debit Then ' debit
          debits += item.Amount
        Else
          credits += item.Amount
        End If
        writeDefault = True
      Next

      ' Writes the final group using the same cross-reference, sign adjustment and zero rules as
      ' inside the loop.
      If writeDefault Then
        If crossRef.ContainsKey(previousAccountKey.ToLower) Then
          previousAccountKey = crossRef(previousAccountKey.ToLower)
        End If

        If credits < 0 Then
          ' credits should never be a negative value. If we have one adjust the debit amount
          debits += Math.Abs(credits)
          credits = 0
        ElseIf debits < 0 Then
          ' debits should never be a negative value. If we have one adjust the credit amount
          credits += Math.Abs(debits)
          debits = 0
        End If

        If credits <> 0 OrElse debits <> 0 Then
          _outputDataSb.AppendFormat("{0}{6}{1}{6}{2}{6}{3}{6}{4}{5}",
                                     regionCode,
                                     schoolCode,
                                     previousAccountKey,
                                     debits.ToString("#0000000000000000.00"),
                                     credits.ToString("#0000000000000000.00"),
                                     Environment.NewLine,
                                     vbTab)
        End If
      End If

    Catch ex As Exception
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Writes one line per deposit item with no totals, after the journal section in the same
  ''' builder.
  ''' </summary>
  Private Sub ProcessDepositReports()

    Try
      Dim dpSummaryInfoList = CorporateV10.Data.Collections.GLDepositReportSummaryInfoCollection.GetGLDepositReportSummaryInformation(_regionId, _startDate, _endDate)

      Dim accountNumber As String

      Dim crossRef As Dictionary(Of String, String)
      If _iniDictionary.ContainsKey("[GLAcctCrossRef]") AndAlso _iniDictionary("[GLAcctCrossRef]").Count > 0 Then
        crossRef = _iniDictionary("[GLAcctCrossRef]")
      Else
        crossRef = New Dictionary(Of String, String)
      End If

      _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}",
                                "Region Code",
                                "School Code",
                                "GL Number",
                                "Post Date",
                                "Deposit Number",
                                "Amount",
                                "TE Batch",
                                Environment.NewLine,
                                vbTab)
      For Each item In dpSummaryInfoList

        accountNumber = String.Format("{0}.{1}.{2}", item.RegionCode, item.SchoolCode, item.GlAccountNumber)

        ' Deposit accounts use the same cross-reference lookup as the journal lines.
        If crossRef.ContainsKey(accountNumber.ToLower) Then
          accountNumber = crossRef(accountNumber.ToLower)
        End If

        ' The post date is written with a two-digit day, the abbreviated month name in the current
        ' culture, and a four-digit year.
        _outputDataSb.AppendFormat("{0}{8}{1}{8}{2}{8}{3}{8}{4}{8}{5}{8}{6}{7}",
                                  item.RegionCode,
                                  item.SchoolCode,
                                  accountNumber,
                                  item.PostDate.ToString("dd MMM yyyy"),
                                  item.SchoolDepositNumber,
                                  item.Amount,
                                  item.IsTEBatch,
                                  Environment.NewLine,
                                  vbTab)
      Next
    Catch ex As Exception
      Throw
    End Try

  End Sub

End Class
End Namespace
