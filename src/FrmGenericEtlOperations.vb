' Runs a Windows Forms screen that gathers an Excel workbook path, a worksheet name, a region and
' a reporting period, then passes them to an extract class picked by an installment key. On load,
' the region list is filled first, and only then is the gate flag set. After that, the INI
' configuration is read into a nested dictionary that supplies each region's saved workbook and
' worksheet and its period rules. Changing the region refreshes those values and rebuilds the
' period list. Start validates the inputs and runs the chosen extractor. If the extractor reports
' completion, the workbook and worksheet are written back to that region's INI section. Each
' period combo item keeps the period start in Value and the period end in Text.
Imports System.Windows.Forms
Imports CorporateV10.BusinessLayer
Imports CorporateV10.BusinessLayer.Center
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support

''' <summary>
''' Holds the form's state between events: the usage passed to every extractor, the in-memory INI
''' contents, and a flag that keeps region-dependent handlers from running too early.
''' </summary>
Friend NotInheritable Class FrmGenericEtlOperations

#Region "Private Data Elements"

    ''' <summary>
    ''' Set once in the constructor; used for the window title and passed unchanged to every
    ''' extractor.
    ''' </summary>
    Private ReadOnly _targetUsage As Support.UsageContent
    ''' <summary>
    ''' Keyed by the section header with its brackets, for example "[OpsRegionXX]", and then by
    ''' lower-case setting name. LoadUserConfig replaces the whole dictionary, SaveUserConfigInfo
    ''' changes it in place, and each extractor receives this same instance.
    ''' </summary>
    Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Stays False until the region combo is filled, so SelectedIndexChanged, which fires when
    ''' SetupCbxRegions sets the first index, does not read the INI data or rebuild periods before
    ''' they are loaded.
    ''' </summary>
    Private _isRegionLoadCompleted As Boolean

#End Region

#Region "Constructor"

    Public Sub New(usage As UsageContent)
        _targetUsage = usage

        InitializeComponent()
        Size = New Size(516, 250)
        'have to set the height when setform help is  used
        Text = Replace(_targetUsage.ToString(), "_", " ")
        LblCenterName.Text = EtlSharedClass.CenterName
    End Sub

#End Region

#Region "Form Level Events"

    ''' <summary>
    ''' Order matters here: regions are filled while the gate flag is False, the flag is then set,
    ''' and LoadUserConfig reads the INI file and fills the per-region fields. Any failure is shown
    ''' to the user and the form is closed.
    ''' </summary>
    Private Sub FrmGenericEtlLoad(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Cursor = Cursors.WaitCursor
            FormHelper.SetupFormHelp(Me)
            SetupCbxRegions()
            _isRegionLoadCompleted = True
            Application.DoEvents()

            ' If no region was added to the combo, SelectedItem is Nothing, and the region lookups
            ' under this call throw. The Catch below reports that and closes the form.
            LoadUserConfig()
        Catch ex As Exception
            Cursor = Cursors.Default
            ExceptionHelper.DisplayException("Loading Error", ex, Name, "Load", "", False)
            Close()

        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Reads the configuration file again once the form is visible, which clears and refills the
    ''' workbook and worksheet boxes. There is no Catch, so the cursor is reset and any exception
    ''' passes on to whatever raised the event.
    ''' </summary>
    Private Sub FrmGenericEtlOperationsShown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            Cursor = Cursors.WaitCursor
            Application.DoEvents()
            LoadUserConfig()
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub


#End Region

#Region "Control Events"

    Private Sub BtnExitClick(sender As Object, e As EventArgs) Handles BtnExit.Click
        Close()
    End Sub

    ''' <summary>
    ''' Both inputs are checked after trimming, so a value of only spaces counts as empty.
    ''' Exceptions from the extract, including those that pass through its Finally, end up in the
    ''' Catch here.
    ''' </summary>
    Private Sub BtnStartClick(sender As Object, e As EventArgs) Handles BtnStart.Click
        Try

            If TB_WorkBookPath.Text.Trim().Length = 0 Then
                TB_WorkBookPath.Focus()
                MessageBox.Show("Workbook Path is a required field.  Please enter a workbook path.",
                                "Workbook Path Required ", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Return
            End If

            If TB_WorkSheet.Text.Trim().Length = 0 Then
                TB_WorkSheet.Focus()
                MessageBox.Show("Worksheet name is a required field.  Please enter the worksheet name.",
                                "Worksheet Name Required ", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Return
            End If
            ExecuteExtract()
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Name, "BtnStart_Click", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the selected region's saved workbook and worksheet and rebuilds its period list.
    ''' Both calls do nothing until the load sequence has set the gate flag.
    ''' </summary>
    Private Sub CbxRegionsSelectedIndexChanged(sender As Object, e As EventArgs) Handles Cbx_Regions.SelectedIndexChanged
        Try
            Cursor = Cursors.WaitCursor
            Application.DoEvents()
            UpdateScreenOnRegionChange()
            SetupCbsPeriodEndingDate()
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Name, "CbxRegionsSelectedIndexChanged", "", False)
        Finally
            Cursor = Cursors.Default
            Application.DoEvents()
        End Try
    End Sub

    Private Sub BtnFoldersClick(sender As Object, e As EventArgs) Handles BtnFolders.Click
        Try
            Using xFld = New OpenFileDialog()
                ' The box normally holds a full file path, and that path is given to the dialog as
                ' the starting directory. When the box is blank, the dialog starts at the root of
                ' drive C.
                If TB_WorkBookPath.Text.Trim().Length > 0 Then
                    xFld.InitialDirectory = TB_WorkBookPath.Text.Trim()
                Else
                    xFld.InitialDirectory = "C:\"
                End If

                xFld.Title = "Select Extract Excel Workbook"
                xFld.DefaultExt = "xls"
                xFld.Filter = "Excel Workbook(*.xls)|*.xls|Excel Workbook2007(*.xlsx)|*.xlsx"

                ' On Cancel the current path stays as it was; otherwise the box gets the full path
                ' of the chosen file.
                If xFld.ShowDialog = Windows.Forms.DialogResult.Cancel Then Exit Sub

                TB_WorkBookPath.Text = xFld.FileName
            End Using
        Catch ex As Exception
            ExceptionHelper.DisplayException("Excel Workbook Selection Error", ex, Name, "BtnFolders_Click", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Locks the inputs, resolves the region and period, picks an extractor by installment key, and
    ''' saves the inputs if the extract completed. There is no Catch here, so errors pass through
    ''' the Finally, which unlocks the form, and then reach BtnStartClick.
    ''' </summary>
    Private Sub ExecuteExtract()
        Try
            ' These controls are disabled so the region, period and inputs cannot change while the
            ' extract reads them.
            BtnExit.Enabled = False
            BtnStart.Enabled = False
            Cbx_PeriodEndingDate.Enabled = False
            Cbx_Regions.Enabled = False
            TB_WorkSheet.Enabled = False
            BtnFolders.Enabled = False

            ' Value is the region dictionary key stored by SetupCbxRegions, and it is used again
            ' here to look up the numeric region id.
            Dim regionCode As String = DirectCast(Cbx_Regions.SelectedItem, ComboBoxItem).Value

            Dim regionId As Integer = EtlSharedClass.RegionInfoDictionaryByCode(regionCode).RegionId
            Dim opsCompleted = False
            Cursor = Cursors.WaitCursor
            Application.DoEvents()

            ' Value holds the period start and Text holds the period end, both in "dd MMM yyyy"
            ' form. Each extractor receives them as DateTime.Parse(Value) for the start and
            ' DateTime.Parse(Text) for the end.
            Dim periodCbxItem = DirectCast(Cbx_PeriodEndingDate.SelectedItem, ComboBoxItem)
            EtlSharedClass.CniOppsExcelFolderPath = TB_WorkBookPath.Text.Trim()

            ' The shared installment key is the default. A non-demo run with an [Options] opsname
            ' entry uses that entry instead.
            Dim installmentKey = EtlSharedClass.InstallmentKey
            If Not EtlSharedClass.IsDemo AndAlso _iniDictionary.ContainsKey("[Options]") _
                AndAlso _iniDictionary("[Options]").ContainsKey("opsname") Then
                ' Only allow overwrite of place name for prod version of this module.
                installmentKey = _iniDictionary("[Options]")("opsname").ToLower
            End If

            ' Any key that is not listed, including "default", goes to CenterStandard. Each listed
            ' center key builds its own class with the same eight arguments, calls ProcessExtract,
            ' and then reads OpsCompleted.
            Select Case installmentKey
                Case "default"
                    Dim defaultOpts As New CenterStandard(TB_WorkBookPath.Text.Trim(),
                                                          TB_WorkSheet.Text.Trim(), _targetUsage,
                                                          _iniDictionary, Me,
                                                          DateTime.Parse(periodCbxItem.Value),
                                                          DateTime.Parse(periodCbxItem.Text),
                                                          regionId)
                    opsCompleted = defaultOpts.OpsCompleted

                Case "100-550-0053"
                    Dim oppExtract1005500053 As New Center1005500053(TB_WorkBookPath.Text.Trim(),
                                                                     TB_WorkSheet.Text.Trim(), _targetUsage,
                                                                     _iniDictionary, Me,
                                                                     DateTime.Parse(periodCbxItem.Value),
                                                                     DateTime.Parse(periodCbxItem.Text),
                                                                     regionId)
                    oppExtract1005500053.ProcessExtract()
                    opsCompleted = oppExtract1005500053.OpsCompleted
                Case "107-690-0047"
                    Dim oppExtract1076900047 As New Center1076900047(TB_WorkBookPath.Text.Trim(),
                                                                     TB_WorkSheet.Text.Trim(), _targetUsage,
                                                                     _iniDictionary, Me,
                                                                     DateTime.Parse(periodCbxItem.Value),
                                                                     DateTime.Parse(periodCbxItem.Text),
                                                                     regionId)
                    oppExtract1076900047.ProcessExtract()
                    opsCompleted = oppExtract1076900047.OpsCompleted

                Case "129-690-0079"
                    Dim oppExtract1296900079 As New Center1296900079(TB_WorkBookPath.Text.Trim(),
                                                                     TB_WorkSheet.Text.Trim(), _targetUsage,
                                                                     _iniDictionary, Me,
                                                                     DateTime.Parse(periodCbxItem.Value),
                                                                     DateTime.Parse(periodCbxItem.Text),
                                                                     regionId)
                    oppExtract1296900079.ProcessExtract()
                    opsCompleted = oppExtract1296900079.OpsCompleted

                Case "152-970-0032"
                    Dim oppExtract1529700032 As New Center1529700032_NonFlsa(TB_WorkBookPath.Text.Trim(),
                                                                     TB_WorkSheet.Text.Trim(), _targetUsage,
                                                                     _iniDictionary, Me,
                                                                     DateTime.Parse(periodCbxItem.Value),
                                                                     DateTime.Parse(periodCbxItem.Text),
                                                                     regionId)
                    EtlSharedClass.CniOppsExcelFolderPath = TB_WorkBookPath.Text.Trim()
                    oppExtract1529700032.ProcessExtract()
                    opsCompleted = oppExtract1529700032.OpsCompleted

                Case "108-590-0053"
                    Dim oppExtract1085900053 As New Center1085900053(TB_WorkBookPath.Text.Trim(),
                                                                     TB_WorkSheet.Text.Trim(), _targetUsage,
                                                                     _iniDictionary, Me,
                                                                     DateTime.Parse(periodCbxItem.Value),
                                                                     DateTime.Parse(periodCbxItem.Text),
                                                                     regionId)
                    oppExtract1085900053.ProcessExtract()
                    opsCompleted = oppExtract1085900053.OpsCompleted

                Case "697-926-8170"
                    Dim oppExtract6979268170 As New Center6979268170(TB_WorkBookPath.Text.Trim(),
                                                                     TB_WorkSheet.Text.Trim(), _targetUsage,
                                                                     _iniDictionary, Me,
                                                                     DateTime.Parse(periodCbxItem.Value),
                                                                     DateTime.Parse(periodCbxItem.Text),
                                                                     regionId)
                    oppExtract6979268170.ProcessExtract()
                    opsCompleted = oppExtract6979268170.OpsCompleted

                Case "652-760-0034"
                    Dim oppExtract652760034 As New Center652760034(TB_WorkBookPath.Text.Trim(),
                                                                                     TB_WorkSheet.Text.Trim(), _targetUsage,
                                                                                     _iniDictionary, Me,
                                                                                     DateTime.Parse(periodCbxItem.Value),
                                                                                     DateTime.Parse(periodCbxItem.Text),
                                                                                     regionId)
                    oppExtract652760034.ProcessExtract()
                    opsCompleted = oppExtract652760034.OpsCompleted

                Case "618-031-3785"
                    ' This key and the next one are built as CenterStandard, like the default
                    ' branch, and their OpsCompleted is read directly with no ProcessExtract call
                    ' in between.
                    Dim oppExtract618031 As New CenterStandard(TB_WorkBookPath.Text.Trim(),
                                                                     TB_WorkSheet.Text.Trim(), _targetUsage,
                                                                     _iniDictionary, Me,
                                                                     DateTime.Parse(periodCbxItem.Value),
                                                                     DateTime.Parse(periodCbxItem.Text),
                                                                     regionId)
                    opsCompleted = oppExtract618031.OpsCompleted

                Case "813-410-3307"
                    Dim xtractOpts As New CenterStandard(TB_WorkBookPath.Text.Trim(),
                                                         TB_WorkSheet.Text.Trim(), _targetUsage,
                                                         _iniDictionary, Me,
                                                         DateTime.Parse(periodCbxItem.Value),
                                                         DateTime.Parse(periodCbxItem.Text),
                                                         regionId)
                    opsCompleted = xtractOpts.OpsCompleted

                Case Else
                    Dim centerDefaultOpts As New CenterStandard(TB_WorkBookPath.Text.Trim(),
                                                                TB_WorkSheet.Text.Trim(), _targetUsage,
                                                                _iniDictionary, Me,
                                                                DateTime.Parse(periodCbxItem.Value),
                                                                DateTime.Parse(periodCbxItem.Text),
                                                                regionId)
                    opsCompleted = centerDefaultOpts.OpsCompleted
            End Select
            ' Saving depends on the extractor's OpsCompleted, so a run that does not report
            ' completion leaves the stored workbook and worksheet unchanged.
            If opsCompleted Then
                LblProgress.Text = "Saving Configuration"
                SaveUserConfigInfo()
            End If
            PB_Ops.Value = 100
            Cursor = Cursors.Default
            Application.DoEvents()
        Finally
            ' Runs on success and on error alike, so the progress bar is always hidden and reset
            ' and every control locked at the start is enabled again.
            PB_Ops.Visible = False
            PB_Ops.Value = 0
            BtnExit.Enabled = True
            BtnStart.Enabled = True
            Cbx_PeriodEndingDate.Enabled = True
            Cbx_Regions.Enabled = True
            TB_WorkSheet.Enabled = True
            BtnFolders.Enabled = True
            BtnExit.Focus()
            LblProgress.Text = ""
            Cursor = Cursors.Default
            Application.DoEvents()
        End Try
    End Sub

#End Region

#Region "Helper Methods"


    ''' <summary>
    ''' The text boxes are cleared first so that a region without saved values shows blanks instead
    ''' of values left over from an earlier region.
    ''' </summary>
    Private Sub LoadUserConfig()
        TB_WorkSheet.Text = ""
        TB_WorkBookPath.Text = ""
        ' Replaces the dictionary as a whole, so any edits made in memory and not yet written are
        ' dropped in favour of the file's contents.
        _iniDictionary = INI_SharedFileHander.LoadINIDictionary(EtlSharedClass.ConfigurationFilePath)

        UpdateScreenOnRegionChange()

        SetupCbsPeriodEndingDate()
    End Sub

    ''' <summary>
    ''' Updates the selected region's workbookname and worksheetname in the INI data and writes the
    ''' file only if something changed. A new section is created when the region has none yet.
    ''' </summary>
    Private Sub SaveUserConfigInfo()
        Dim regionCode As String = DirectCast(Cbx_Regions.SelectedItem, ComboBoxItem).Value
        Dim regionOppsHeader As String = $"[OpsRegion{regionCode}]"
        Dim needToWriteIniFile As Boolean

        If _iniDictionary.ContainsKey(regionOppsHeader) Then
            If _iniDictionary(regionOppsHeader).ContainsKey("workbookname") Then
                ' The comparison is trimmed and ignores case, so a stored path of
                ' "C:\Data\Ops.xls" and a typed "c:\data\ops.xls" count as equal and nothing is
                ' written.
                If String.Compare(_iniDictionary(regionOppsHeader)("workbookname").Trim(),
                                  TB_WorkBookPath.Text.Trim(), ignoreCase:= True) <> 0 Then
                    _iniDictionary(regionOppsHeader)("workbookname") = TB_WorkBookPath.Text.Trim()
                    needToWriteIniFile = True
                End If
            Else
                _iniDictionary(regionOppsHeader).Add("workbookname", TB_WorkBookPath.Text.Trim())
                needToWriteIniFile = True
            End If


            If _iniDictionary(regionOppsHeader).ContainsKey("worksheetname") Then

                If String.Compare(_iniDictionary(regionOppsHeader)("worksheetname").Trim(),
                                  TB_WorkSheet.Text.Trim(), ignoreCase:= True) <> 0 Then
                    _iniDictionary(regionOppsHeader)("worksheetname") = TB_WorkSheet.Text.Trim()
                    needToWriteIniFile = True
                End If
            Else
                _iniDictionary(regionOppsHeader).Add("worksheetname", TB_WorkSheet.Text.Trim())
                needToWriteIniFile = True
            End If
        Else
            ' A region with no section yet gets one holding both settings, and this always
            ' triggers a write.
            _iniDictionary.Add(regionOppsHeader, New Dictionary(Of String, String))
            _iniDictionary(regionOppsHeader).Add("workbookname", TB_WorkBookPath.Text.Trim())
            _iniDictionary(regionOppsHeader).Add("worksheetname", TB_WorkSheet.Text.Trim())
            needToWriteIniFile = True
        End If

        ' With no change the file is not touched, so a repeat run with the same inputs leaves it
        ' as it was.
        If needToWriteIniFile Then
            INI_SharedFileHander.WriteINIDictionary(EtlSharedClass.ConfigurationFilePath, _iniDictionary)
        End If
    End Sub

    ''' <summary>
    ''' Fills the workbook and worksheet boxes from the selected region's section. It returns early
    ''' until the load sequence has set the gate flag.
    ''' </summary>
    Private Sub UpdateScreenOnRegionChange()
        If Not _isRegionLoadCompleted Then Return

        Dim regionCode As String = DirectCast(Cbx_Regions.SelectedItem, ComboBoxItem).Value
        Dim regionOppsHeader As String = $"[OpsRegion{regionCode}]"

        TB_WorkSheet.Text = ""
        TB_WorkBookPath.Text = ""

        TB_WorkBookPath.Text = INI_SharedFileHander.RetrieveBaseValue(regionOppsHeader, "workbookname", _
                                                                      _iniDictionary)
        TB_WorkSheet.Text = INI_SharedFileHander.RetrieveBaseValue(regionOppsHeader, "worksheetname", _
                                                                   _iniDictionary)

    End Sub

    ''' <summary>
    ''' Lists every region except the one whose key is "sys" in any case. If a license filter
    ''' applies, only regions whose lower-cased code appears in the restricted list are listed.
    ''' </summary>
    Private Sub SetupCbxRegions()
        ' The filter applies only when a license is required and the restricted list is non-empty.
        ' A missing or empty list shows every region.
        Dim regionFilterRequired = Regions.LicenseRequired
        If Regions.RestrictedRegionsList Is Nothing OrElse Regions.RestrictedRegionsList.Count = 0 Then
            regionFilterRequired = False
        End If

        For Each kvp In EtlSharedClass.RegionInfoDictionaryByCode
            If String.Compare(kvp.Key, "sys", ignoreCase:= True) = 0 Then Continue For

            ' The filter checks the region's RegionCode, but the item stores the dictionary key as
            ' its Value, and that key is what the later lookups use.
            If Not regionFilterRequired OrElse Regions.RestrictedRegionsList.Contains(kvp.Value.RegionCode.ToLower) Then

                Cbx_Regions.Items.Add(New ComboBoxItem(kvp.Value.RegionName, kvp.Key))
            End If
        Next

        ' Setting the index raises SelectedIndexChanged, but during Load the gate flag is still
        ' False, so the handler's calls return at once.
        If Cbx_Regions.Items.Count > 0 Then Cbx_Regions.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Rebuilds the period combo from the region's period type. DAILY, MONTHLY and WEEKLY always
    ''' yield items; DEFINED can yield none, and in that case Start is disabled.
    ''' </summary>
    Public Sub SetupCbsPeriodEndingDate()
        Try
            If Not _isRegionLoadCompleted Then Return

            Cursor = Cursors.WaitCursor
            Dim item As ComboBoxItem
            Dim defaultCutOffdate As Date
            Dim currentDate As Date
            Dim currentCutOffDateFromIni As String
            Dim strPeriod As String
            Const DEFAULT_WEEK_LENGTH = 7
            Dim weeklyLength As Integer = DEFAULT_WEEK_LENGTH
            Dim currentWeekDuration As String
            Dim regionCode As String = DirectCast(Cbx_Regions.SelectedItem, ComboBoxItem).Value
            Dim regionOppsHeader As String = $"[OpsRegion{regionCode}]"
            ' The region's own section and the [OpsRegionMaster] section are both passed to the
            ' lookup. The result is upper-cased, so "weekly" in the file matches the upper-case
            ' cases below.
            strPeriod =
                INI_SharedFileHander.RetrieveHierarchicalValue(regionOppsHeader, "[OpsRegionMaster]", "period", 
                _iniDictionary).ToUpper
            ' If no period type is configured, monthly periods are used.
            If strPeriod.Length = 0 Then
                strPeriod = "MONTHLY"
            End If
            ' The duration setting is used only for weekly periods. A blank value keeps seven
            ' days, and a value that is not numeric makes Integer.Parse throw.
            If String.Compare(strPeriod, "WEEKLY", False) = 0 Then
                currentWeekDuration =
                    INI_SharedFileHander.RetrieveHierarchicalValue(regionOppsHeader, "[OpsRegionMaster]", "duration", 
                                                                   _iniDictionary)
                If currentWeekDuration.Trim.Length > 0 Then
                    weeklyLength = Integer.Parse(currentWeekDuration)
                End If
            End If
            Cbx_PeriodEndingDate.Items.Clear()
            Cbx_PeriodEndingDate.SelectedText = ""
            Select Case strPeriod.ToUpper
                Case "DAILY"
                    Dim index = 0
                    Dim nowIndex = 0
                    ' Starts ten days back and adds one day before each of the 16 passes. That
                    ' gives single-day periods from nine days before today through six days after,
                    ' with today at index 9 selected.
                    defaultCutOffdate = DateAdd(DateInterval.Day,
                                                -10, Now.Date)
                    Dim i As Integer = 0
                    Do
                        defaultCutOffdate = DateAdd(DateInterval.Day,  1, defaultCutOffdate)
                        currentDate = defaultCutOffdate
                        item = New ComboBoxItem(defaultCutOffdate.ToString("dd MMM yyyy"),
                                                currentDate.ToString("dd MMM yyyy"))
                        Cbx_PeriodEndingDate.Items.Add(item)
                        If defaultCutOffdate.Date = Now.Date Then
                            nowIndex = index
                        End If
                        index += 1
                        i += 1
                    Loop While i <= 15
                    Cbx_PeriodEndingDate.SelectedIndex = nowIndex

                Case "MONTHLY"
                    ' DateSerial moves a month of zero or below into the previous year, so this is
                    ' always the first day of the month three months back.
                    defaultCutOffdate = DateSerial(Year(Now), Month(Now) - 3, 1)
                    ' Each pass stores the first and last day of one month, then moves to the
                    ' first day of the next. If today is in May, the items are February through
                    ' June.
                    For i As Integer = 1 To 5
                        currentDate = defaultCutOffdate
                        defaultCutOffdate = DateAdd(DateInterval.Month, 1, defaultCutOffdate)
                        defaultCutOffdate = DateAdd("d", -1, defaultCutOffdate)

                        item = New ComboBoxItem(defaultCutOffdate.ToString("dd MMM yyyy"),
                                                currentDate.ToString("dd MMM yyyy"))
                        Cbx_PeriodEndingDate.Items.Add(item)
                        defaultCutOffdate = DateAdd("d", 1, defaultCutOffdate)
                    Next
                    ' Index 2 is the month before the current one, which is April in the May
                    ' example.
                    Cbx_PeriodEndingDate.SelectedIndex = 2

                Case "WEEKLY"
                    currentCutOffDateFromIni =
                        INI_SharedFileHander.RetrieveHierarchicalValue(regionOppsHeader, "[OpsRegionMaster]",
                                                                       "weekstarts", _iniDictionary)
                    ' A configured weekstarts date anchors the weeks; otherwise the built-in
                    ' anchor date is used.
                    If Not String.IsNullOrEmpty(currentCutOffDateFromIni) AndAlso
                       currentCutOffDateFromIni.Trim.Length > 0 Then
                        defaultCutOffdate = Date.Parse(currentCutOffDateFromIni)
                    Else
                        defaultCutOffdate = New Date(2008, 1, 7)
                    End If

                    ' One day before a week start is a period end. The loop then steps by the
                    ' period length until it reaches the first period end on or after today.
                    defaultCutOffdate = DateAdd(DateInterval.Day, -1, defaultCutOffdate)
                    While defaultCutOffdate < Today
                        defaultCutOffdate = DateAdd(DateInterval.Day, weeklyLength, defaultCutOffdate)
                    End While
                    ' Steps back four periods so that the five items cover three past periods, the
                    ' current one and the next. With seven days and the first end three days
                    ' ahead, the ends fall 18 and 11 days before today, 4 days before, 3 days
                    ' after and 10 days after.
                    defaultCutOffdate = DateAdd(DateInterval.Day, weeklyLength*-4, defaultCutOffdate)

                    For i As Integer = 1 To 5
                        currentDate = DateAdd(DateInterval.Day, 1, defaultCutOffdate)
                        defaultCutOffdate = DateAdd(DateInterval.Day, weeklyLength, defaultCutOffdate)
                        item = New ComboBoxItem(defaultCutOffdate.ToString("dd MMM yyyy"),
                                                currentDate.ToString("dd MMM yyyy"))

                        Cbx_PeriodEndingDate.Items.Add(item)
                    Next
                    ' Index 2 is the most recent period that ended before today, which in the
                    ' example above is the one ending four days ago.
                    Cbx_PeriodEndingDate.SelectedIndex = 2

                Case "DEFINED"
                    ' This placeholder end date makes the first pass's start fall in 1900, which
                    ' marks it for skipping.
                    defaultCutOffdate = New Date(1900, 1, 2)
                    For i As Integer = 1 To 99
                        currentDate = DateAdd(DateInterval.Day, 1, defaultCutOffdate)
                        currentCutOffDateFromIni =
                            INI_SharedFileHander.RetrieveHierarchicalValue(regionOppsHeader, "[OpsRegionMaster]",
                                                                           $"periodends{i:00}", _iniDictionary)
                        ' periodends01, periodends02 and so on are read in order until the first
                        ' blank entry, with at most 99 entries.
                        If currentCutOffDateFromIni.Trim.Length = 0 Then Exit For
                        defaultCutOffdate = Date.Parse(currentCutOffDateFromIni)
                        ' The first entry only sets the end before the first listed period, so N
                        ' entries give N - 1 periods. Entries A, B and C give A+1 to B and B+1 to
                        ' C.
                        If currentDate.Year = 1900 Then Continue For
                        item = New ComboBoxItem(defaultCutOffdate.ToString("dd MMM yyyy"),
                                                currentDate.ToString("dd MMM yyyy"))
                        Cbx_PeriodEndingDate.Items.Add(item)
                    Next

                    ' If there is only one entry, or none, the list stays empty and the check
                    ' below disables Start.
                    If Cbx_PeriodEndingDate.Items.Count > 0 Then
                        Cbx_PeriodEndingDate.SelectedIndex = Cbx_PeriodEndingDate.Items.Count - 1
                        For i As Integer = 0 To Cbx_PeriodEndingDate.Items.Count - 1
                            item = DirectCast(Cbx_PeriodEndingDate.Items(i), ComboBoxItem)
                            ' This selects the period just before the first one that ends after
                            ' today. If every period has ended, the last one stays selected.
                            If Date.Parse(item.Text) > Today Then
                                Cbx_PeriodEndingDate.SelectedIndex = i - 1
                                Exit For
                            End If
                        Next
                    Else
                        Cbx_PeriodEndingDate.Text = ""
                    End If
                    ' Falls back to the first item when the first period is still open.
                    If Cbx_PeriodEndingDate.SelectedIndex = -1 AndAlso Cbx_PeriodEndingDate.Items.Count > 0 Then Cbx_PeriodEndingDate.SelectedIndex = 0
                ' The thrown error passes out through the Finally to the calling handler. During
                ' Load, that handler closes the form.
                Case Else
                    Throw New ArgumentException(
                        $"CorporateV10.txt is missing period of Weekly, Monthly or Defined for section {regionOppsHeader}.")
            End Select

            ' The check only applies while the combo is enabled. When it finds no items it
            ' disables Start and returns; otherwise it enables Start again.
            If Cbx_PeriodEndingDate.Items.Count = 0 And
               Cbx_PeriodEndingDate.Enabled Then
                Cursor = Cursors.Default
                MessageBox.Show("CorporateV10.txt is missing the periods for this defined date set. ", "Missing Defined Periods",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                BtnStart.Enabled = False
                Return
            Else
                BtnStart.Enabled = True
            End If
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub


    ''' <summary>
    ''' Lets the user enter a custom start and end date; the default list is rebuilt if the dialog
    ''' is not accepted.
    ''' </summary>
    Private Sub BtnDate_Click(sender As Object, e As EventArgs) Handles BtnDate.Click

        Using datePrompt As New FrmDateRange
            Dim selectedItem = DirectCast(Cbx_PeriodEndingDate.SelectedItem, ComboBoxItem)

            If selectedItem IsNot Nothing Then
                ' The dialog starts with the selected period: its Value as the start and its Text
                ' as the end.
                datePrompt.DTPStart.Value = Date.Parse(selectedItem.Value)
                datePrompt.DTPEnd.Value = Date.Parse(selectedItem.Text)
            End If

            ' Only a Yes result is taken as acceptance. The list is then replaced with a single
            ' item that keeps the same layout, end in Text and start in Value.
            If datePrompt.ShowDialog(Me) = DialogResult.Yes Then
                Cbx_PeriodEndingDate.Items.Clear()
                Dim item = New ComboBoxItem(datePrompt.DTPEnd.Value.ToString("dd MMM yyyy"),
                                            datePrompt.DTPStart.Value.ToString("dd MMM yyyy"))
                Cbx_PeriodEndingDate.Items.Add(item)
                Cbx_PeriodEndingDate.SelectedIndex = 0
            Else
                ' Any other result rebuilds the configured list, which drops an earlier custom
                ' range.
                SetupCbsPeriodEndingDate()
            End If
        End Using

    End Sub

#End Region
End Class
