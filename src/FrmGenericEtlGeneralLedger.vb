' Runs a general ledger extract for one region and pay period, then stores the chosen output
' folder, filename and optional value for each region in the shared INI configuration. On load it
' fills the region list, reads the configuration into iniDictionary, restores the region's saved
' values and builds the period list from that region's period settings. Start checks the inputs
' and picks an extractor class by the installation key or by an [Options] glname override. It
' passes the extractor the folder, filename, INI data, period start and end dates and region id,
' and after a successful run writes changed settings back. The isRegionLoadCompleted flag keeps
' the region-change work idle until the configuration has been read.
Imports System.IO
Imports CorporateV10.BusinessLayer
Imports CorporateV10.BusinessLayer.Center
Imports CorporateV10.Support

Friend NotInheritable Class FrmGenericEtlGeneralLedger

    ''' <summary>
    ''' Usage given by the caller. It sets the window title and is passed to most extractor
    ''' constructors.
    ''' </summary>
    Private ReadOnly targetUsage As UsageContent
    ''' <summary>
    ''' The whole configuration as a map from section name to key/value pairs. Section names keep
    ''' their brackets, as in [Options] and [GLRegion&lt;code&gt;]. LoadUserConfig replaces this
    ''' instance, SaveUserConfigInfo edits it in place and writes it back, and each extractor
    ''' receives this same object.
    ''' </summary>
    Private iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Stays False while SetupCbxRegions selects the first region, so the SelectedIndexChanged work
    ''' is skipped until the Load handler sets it. By then LoadUserConfig can read the region's
    ''' settings from iniDictionary.
    ''' </summary>
    Private isRegionLoadCompleted As Boolean

    ''' <summary>
    ''' The usage is stored before InitializeComponent. Size, title and center label are set after
    ''' it, so they override the designer values.
    ''' </summary>
    Public Sub New(ByVal usage As UsageContent)
        targetUsage = usage

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Size = New Size(516, 290)
        ' The title is the usage text with underscores shown as spaces, so a value whose text is
        ' A_B shows as A B.
        Me.Text = Replace(targetUsage.ToString(), "_", " ")
        LblCenterName.Text = EtlSharedClass.CenterName
    End Sub

#Region " Form Events "

    ''' <summary>
    ''' The order matters. Regions are listed while the flag is still False, so selecting the first
    ''' region does no work. The flag is then set, and LoadUserConfig reads the INI data and fills
    ''' the fields and periods for that region.
    ''' </summary>
    Private Sub FrmGenericEtlLoad(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            Me.Cursor = Cursors.WaitCursor
            ' Help setup runs first. If it throws, the catch below reports the error and closes
            ' the form before any region is listed.
            Call FormHelper.SetupFormHelp(Me)

            SetupCbxRegions()
            isRegionLoadCompleted = True
            ' Processes pending window messages after the region list is filled and before the
            ' configuration file is read.
            Application.DoEvents()

            LoadUserConfig()

        Catch ex As Exception
            ' The cursor is reset before the error dialog appears, so the message is not shown
            ' under the wait cursor. The Finally block resets it again.
            Me.Cursor = Cursors.Default
            ExceptionHelper.DisplayException("Loading Error", ex, Me.Name, "Load", "", False)
            ' A failed load closes the form, so the user never reaches Start with a half-filled
            ' screen.
            Me.Close()
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub BtnExitClick(sender As Object, e As EventArgs) Handles BtnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The checks run in order: optional value, then folder, then filename. The first failure shows
    ''' a message, focuses the related control and returns before any control is disabled or any
    ''' extract starts.
    ''' </summary>
    Private Sub BtnStartClick(sender As Object, e As EventArgs) Handles BtnStart.Click

        Try

            ' Applies only when the optional row is visible. LoadUserConfig keeps it visible for
            ' three installation keys and hides it for every other key.
            If TBOptionalValue.Visible And TBOptionalValue.Text.Trim().Length = 0 Then
                ' The caption is used as the field name, so a caption of Reference Number produces
                ' "Reference Number is required."
                MessageBox.Show(String.Format("{0} is required. Please enter the {0} value.", LblOptionalCaption.Text.Trim()), String.Format("Missing {0}", LblOptionalCaption.Text.Trim()), MessageBoxButtons.OK, MessageBoxIcon.Error)
                TBOptionalValue.Focus()
                Exit Sub
            End If

            If TBOutputFolder.Text.Trim().Length = 0 Then
                MessageBox.Show("Output Folder is required. Please enter the Output Folder.", "Missing Folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Focus goes to the browse button, not to the folder text box.
                BtnFolders.Focus()
                Exit Sub
            End If

            ' The key that hides the filename box and fills it with "NA" is exempt. For every
            ' other key an empty filename stops the run.
            If TBFilename.Text.Trim().Length = 0 AndAlso String.Compare(EtlSharedClass.InstallmentKey, "152-970-0032", False) <> 0 Then
                MessageBox.Show("Filename is required. Please enter the output filename.", "Missing Filename", MessageBoxButtons.OK, MessageBoxIcon.Error)
                TBFilename.Focus()
                Exit Sub
            End If

            ' ExecuteExtract has no Catch of its own. Any exception it raises, including a failed
            ' date parse or region lookup, ends up in this handler's Catch.
            ExecuteExtract()

        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, "BtnStart_Click", "", False)

        End Try

    End Sub


    ''' <summary>
    ''' Lets the user pick the output folder. A cancelled dialog leaves the text box unchanged.
    ''' </summary>
    Private Sub BtnFoldersClick(sender As Object, e As EventArgs) Handles BtnFolders.Click
        Try

            Using dialog = New FolderBrowserDialog()

                ' The dialog opens at the current folder when one is typed or restored. Otherwise
                ' it starts at My Computer.
                If TBOutputFolder.Text.Trim().Length <> 0 Then
                    dialog.SelectedPath = TBOutputFolder.Text.Trim()
                Else
                    dialog.RootFolder = Environment.SpecialFolder.MyComputer
                End If


                dialog.Description = "Select Extract Output Folder"
                dialog.ShowNewFolderButton = True

                ' Any result other than Cancel is accepted as a selection.
                If dialog.ShowDialog() <> DialogResult.Cancel Then
                    ' A trailing backslash is removed because later code builds paths as
                    ' folder\filename. A drive root C:\ is stored as C:, which still joins to
                    ' C:\name.
                    If dialog.SelectedPath.EndsWith("\") Then
                        TBOutputFolder.Text = dialog.SelectedPath.TrimEnd("\"c)
                    Else
                        TBOutputFolder.Text = dialog.SelectedPath
                    End If
                End If
            End Using

        Catch ex As Exception
            ExceptionHelper.DisplayException("Folder Selection Error", ex, Me.Name, "BtnFolders_Click", "", False)
        End Try

    End Sub


    ''' <summary>
    ''' Changing region first reloads that region's saved folder, filename and optional value, then
    ''' rebuilds the period list from its settings. Both calls return at once while
    ''' isRegionLoadCompleted is False.
    ''' </summary>
    Private Sub CbxRegionsSelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxRegions.SelectedIndexChanged
        Try
            UpdateScreenOnRegionChange()
            SetupCbsPeriodEndingDate()
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, "CbxRegionsSelectedIndexChanged", "", False)
        End Try
    End Sub

#End Region

#Region " Start Extract "

    ''' <summary>
    ''' Runs one extract. It locks the inputs, validates the filename by installation key and
    ''' chooses the extractor by the possibly overridden key. It then saves settings only if the
    ''' chosen branch completes without an exception.
    ''' </summary>
    Private Sub ExecuteExtract()

        Try

            ' These controls are disabled for the run. The Finally block re-enables them on every
            ' way out, including the Exit Sub lines inside this Try and any exception passed up to
            ' BtnStartClick.
            BtnExit.Enabled = False
            BtnStart.Enabled = False
            CbxPeriodEndingDate.Enabled = False
            CbxRegions.Enabled = False
            TBFilename.Enabled = False
            BtnFolders.Enabled = False

            ' The item Value is the key of RegionInfoDictionaryByCode set in SetupCbxRegions. The
            ' indexer on the next line turns it into the numeric region id passed to every
            ' extractor.
            Dim regionCodeNumber As String = CType(CbxRegions.SelectedItem, ComboBoxItem).Value
            Dim regionNumber As Integer = EtlSharedClass.RegionInfoDictionaryByCode(regionCodeNumber).RegionId

            Me.Cursor = Cursors.WaitCursor

            ' The two keys whose case is handled here get Excel-specific checks. Every other key
            ' goes through ValidateFileName. These checks use the real installation key, not the
            ' glname override applied further down.
            If String.Compare(EtlSharedClass.InstallmentKey, "742-870-5055", False) = 0 OrElse String.Compare(EtlSharedClass.InstallmentKey, "109-934-8634", False) = 0 Then
                ' The name is lowercased first, so .XLS passes. Any other ending asks for
                ' confirmation, including .xlsx, because only the exact .xls ending passes.
                If Not TBFilename.Text.ToLower().EndsWith(".xls") Then
                    ' The default button is No, so pressing Enter cancels the run.
                    If MessageBox.Show($"Excel Workbook Files normally have an extension of "".xls.""{Environment.NewLine}" _
                                       & $"If you continue with the current filename extension, {Environment.NewLine}this file may not open correctly as an Excel sheet.{Environment.NewLine}" _
                                       & $"Are you sure you want to continue?", "Missing Excel File Extension ", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                        Exit Sub
                    End If
                End If
                ' ValidateExcelFileInfo shows its own message for a bad character or a declined
                ' overwrite, so this only stops the run.
                If ValidateExcelFileInfo(TBFilename.Text.Trim(), TBOutputFolder.Text.Trim()) = False Then
                    Exit Sub
                End If
            Else
                ' ValidateFileName shows its own messages through FileHelper, so a False result
                ' only stops the run.
                If ValidateFileName() = False Then
                    Exit Sub
                End If
            End If

            Application.DoEvents()

            ' The selected item holds the period start in Value and the period end in Text, both
            ' as dd MMM yyyy strings. Each branch parses them back with Date.Parse, start first
            ' and end second.
            Dim periodValue As ComboBoxItem = CType(CbxPeriodEndingDate.SelectedItem, ComboBoxItem)
            Dim ctr As IEtl
            ' Dispatch normally uses the installation key. A non-empty [Options] glname value
            ' replaces it outside demo mode.
            Dim testInstallmentKey As String = EtlSharedClass.InstallmentKey

            If Not EtlSharedClass.IsDemo Then
                If iniDictionary.ContainsKey("[Options]") AndAlso iniDictionary("[Options]").ContainsKey("glname") Then
                    If iniDictionary("[Options]")("glname") <> "" Then
                        ' The override is lowercased, so a configured RGL1 matches the "rgl1"
                        ' case. Dashed numeric keys are not changed by lowercasing.
                        testInstallmentKey = iniDictionary("[Options]")("glname").ToLower()
                    End If
                End If
            End If
            ' Each case builds the extractor class tied to one or more keys. The usual argument
            ' order is folder, filename, usage, INI data, period start, period end and region id.
            ' The cases below note where it differs.
            Select Case testInstallmentKey
                Case "default"
                    ' The "default" override builds the same class, with the same arguments, as
                    ' Case Else.
                    ctr = New CenterStandard(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber, Nothing)

                Case "rgl1"
                    Dim orgId As RegionGL1 = New RegionGL1(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "rgl2"
                    Dim orgId As RegionGL2 = New RegionGL2(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "100-550-0053"
                    Dim orgId As Center1005500053 = New Center1005500053(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "104-100-0042"
                    ' The optional text box value goes where other branches pass the usage.
                    Dim orgId As Center1041000042 = New Center1041000042(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), TBOptionalValue.Text.Trim(), iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "104-110-0049"
                    Dim orgId As Center1041100049 = New Center1041100049(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "106-130-0081"
                    ctr = New Center1061300081(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "106-408-1151"
                    Dim orgId As Center1064081151 = New Center1064081151(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "107-690-0047"
                    Dim orgId As Center1076900047 = New Center1076900047(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "108-590-0053"
                    Dim orgId As Center1085900053 = New Center1085900053(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "109-934-8634"
                    Dim orgId As Center1099348634 = New Center1099348634(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "115-810-0086"
                    Dim orgId As Center1158100086 = New Center1158100086(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()


                ' All of these keys share one extractor class.
                Case "121-000-0026", "209-251-4691", "220-809-3355", "234-406-2356", "287-410-9178", "378-699-8979", "401-241-7734", "424-479-0646", "463-998-7385", "492-086-2865", "511-368-1592", "522-045-3671", "633-642-8482", "666-999-2740", "694-622-2180", "699-881-2485", "775-081-8004", "777-946-1045", "798-841-8255", "841-839-3096", "868-019-9809", "910-950-7124", "922-807-6820", "804-906-7169", "512-874-7719", "523-430-4643", "792-847-4457", "148-057-0429", "711-304-4101"

                    Dim orgId As CenterElteNexFranchises = New CenterElteNexFranchises(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "129-030-0019"
                    ctr = New Center1290300019(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "129-690-0079"
                    Dim orgId As Center1296900079 = New Center1296900079(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "135-530-0005", "456-508-8119"
                    Dim orgId As Center1355300005 = New Center1355300005(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "140-110-0041"
                    Dim orgId As Center1401100041 = New Center1401100041(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "146-310-0001"
                    Dim orgId As Center1463100001 = New Center1463100001(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "148-410-0022"
                    ' The optional reference value is added after the region id.
                    Dim orgId As Center1484100022 = New Center1484100022(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber, TBOptionalValue.Text.Trim())
                    orgId.ProcessExtract()

                Case "152-960-0025"
                    Dim orgId As Center1529600025 = New Center1529600025(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "152-970-0032"
                    ' "NA" is passed as the filename whatever the text box holds, and the optional
                    ' value is added at the end. This matches the hidden filename box that
                    ' LoadUserConfig fills with "NA".
                    Dim orgId As Center1529700032_NonFlsa = New Center1529700032_NonFlsa(TBOutputFolder.Text.Trim(), "NA", targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber, TBOptionalValue.Text.Trim())
                    orgId.ProcessExtract()

                Case "155-799-3271"
                    Dim orgId As Center1557993271 = New Center1557993271(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()


                Case "197-090-0092"
                    Dim orgId As Center1970900092 = New Center1970900092(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "210-329-3561"
                    Dim orgId As Center2103293561 = New Center2103293561(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "226-384-4522"
                    Dim orgId As Center2263844522 = New Center2263844522(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "237-585-7241"
                    Dim orgId As Center2375857241 = New Center2375857241(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "240-770-0004"
                    Dim orgId As Center2407700004 = New Center2407700004(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "294-347-2867"
                    ctr = New Center2943472867(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "299-057-7718"
                    ' The region code string is passed before the dates, in addition to the
                    ' numeric region id.
                    Dim orgId As Center2990577718 = New Center2990577718(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, regionCodeNumber, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "268-520-5385"
                    ' No usage argument is passed in this branch.
                    ctr = New Center2685205385(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "323-523-2226"
                    Dim orgId As Center3235232226 = New Center3235232226(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "363-022-8676"
                    Dim orgId As Center3630228676 = New Center3630228676(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "364-520-0016"
                    Dim orgId As Center3645200016 = New Center3645200016(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "360-903-0861"
                    Dim orgId As Center3609030861 = New Center3609030861(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "371-148-1073"
                    Dim orgId As Center3711481073 = New Center3711481073(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "433-010-2722"
                    Dim orgId As Center4330102722 = New Center4330102722(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "440-129-5702"
                    ctr = New Center4401295702(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "449-838-5702"
                    ctr = New Center4498385702(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "445-070-0034"
                    Dim orgId As Center4450700034 = New Center4450700034(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "448-986-2269", "470-856-0616"
                    Dim orgId As Center4489862269 = New Center4489862269(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "490-413-8366"
                    ctr = New Center4904138366(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "494-250-0052"
                    Dim orgId As Center4942500052 = New Center4942500052(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "509-267-1438"
                    Dim orgId As Center5092671438 = New Center5092671438(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "510-662-2541"
                    Dim orgId As Center5106622541 = New Center5106622541(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "515-767-9234"
                    Dim orgId As Center5157679234 = New Center5157679234(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "529-570-0074"
                    Dim orgId As Center5295700074 = New Center5295700074(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "621-420-0067"
                    ctr = New Center6214200067(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "644-761-2595"
                    ' This branch uses StartGlExport instead of ProcessExtract and passes no
                    ' usage.
                    Dim orgId As Center6447612595 = New Center6447612595(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.StartGlExport()


                Case "652-760-0034"
                    Dim orgId As Center652760034 = New Center652760034(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "660-400-0072"
                    Dim orgId As Center6604000072 = New Center6604000072(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "675-360-0063", "702-885-2070", "491-936-6753", "535-416-6507", "183-714-2698"
                    Dim orgId As Center6753600063 = New Center6753600063(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "698-319-4818", "411-086-0145"
                    Dim orgId As Center6983194818 = New Center6983194818(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "758-360-0079"
                    Dim orgId As Center7583600079 = New Center7583600079(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "729-307-5217"
                    Dim orgId As Center7293075217 = New Center7293075217(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "742-870-5055"
                    Dim orgId As Center7428705055 = New Center7428705055(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "780-360-0028"
                    ctr = New Center7803600028(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "791-260-0041"
                    Dim orgId As Center7912600041 = New Center7912600041(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "757-509-5244"
                    ' Like the branch for 268-520-5385, no usage argument is passed.
                    ctr = New Center7575095244(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "764-953-0088"
                    Dim orgId As Center7649530088 = New Center7649530088(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "802-410-2930"
                    Dim orgId As Center8024102930 = New Center8024102930(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "810-190-0097"
                    Dim orgId As Center8101900097 = New Center8101900097(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "885-292-6458"
                    ctr = New Center8852926458(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "907-554-0832"
                    Dim orgId As Center9075540832 = New Center9075540832(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "947-301-1902"
                    Dim orgId As Center9473011902 = New Center9473011902(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "950-039-0713"
                    ctr = New Center9500390713(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)

                Case "960-079-4225"
                    Dim orgId As Center9600794225 = New Center9600794225(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "969-137-0679"
                    Dim orgId As Center9691370679 = New Center9691370679(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "973-497-6708"
                    Dim orgId As Center9734976708 = New Center9734976708(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "987-460-0000"
                    Dim orgId As Center9874600000 = New Center9874600000(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "000-000-0000"
                    ' This class is built with New ... As, not a separate type declaration, but
                    ' takes the usual argument list.
                    Dim orgId As New ChucksTestArea(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    orgId.ProcessExtract()

                Case "000-000-0001"
                    ' An empty string is added after the region id.
                    Dim orgId As Obrovex0000000001 = New Obrovex0000000001(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber, "")
                    orgId.ProcessExtract()

                Case "000-000-0005"
                    Dim org As New BrarivexTestArea(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber)
                    org.ProcessExtract()

                Case Else

                    ' Any key with no case of its own, and any unknown glname override, gets
                    ' CenterStandard with Nothing as its last argument.
                    ctr = New CenterStandard(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(periodValue.Value), Date.Parse(periodValue.Text), regionNumber, Nothing)

            End Select

            ' Reached only when validation passed and the chosen branch returned without throwing.
            ' A cancelled prompt or a failed extract leaves the configuration file untouched.
            SaveUserConfigInfo()

        Finally
            BtnExit.Enabled = True
            BtnStart.Enabled = True
            CbxPeriodEndingDate.Enabled = True
            CbxRegions.Enabled = True
            TBFilename.Enabled = True
            BtnFolders.Enabled = True
            Me.Cursor = Cursors.Default

            ' Processes pending messages so the re-enabled controls and default cursor show before
            ' the handler returns.
            Application.DoEvents()

        End Try


    End Sub

    ''' <summary>
    ''' Checks the output name or names against the folder through FileHelper.ValidateFileInfo,
    ''' based on the real installation key. Every key not listed uses the typed filename as is.
    ''' </summary>
    Private Overloads Function ValidateFileName() As Boolean

        Select Case EtlSharedClass.InstallmentKey

            Case "100-550-0053"
                ' Inserts the suffix before every dot. "gl.txt" becomes "gl_GL.txt" and
                ' "gl_DR.txt", "a.b.txt" becomes "a_GL.b_GL.txt", and a name without a dot gets
                ' the suffix at the end, as the extract names its files.
                Dim GLFileName As String = If(TBFilename.Text.Trim.Contains("."), TBFilename.Text.Trim.Replace(".", "_GL."), TBFilename.Text.Trim & "_GL")
                ' Both derived names must pass. The first failure returns False before the second
                ' name is checked.
                If FileHelper.ValidateFileInfo(GLFileName, $"{TBOutputFolder.Text.Trim()}\{GLFileName}") = False Then
                    Return False
                End If

                Dim DRFileName As String = If(TBFilename.Text.Trim.Contains("."), TBFilename.Text.Trim.Replace(".", "_DR."), TBFilename.Text.Trim & "_DR")
                If FileHelper.ValidateFileInfo(DRFileName, $"{TBOutputFolder.Text.Trim()}\{DRFileName}") = False Then
                    Return False
                End If
            ' These two keys skip filename validation entirely.
            Case "152-970-0032", "907-554-0832"
                Return True
            Case Else
                Dim fName As String = TBFilename.Text.Trim()
                'Validate File name
                If FileHelper.ValidateFileInfo(fName, $"{TBOutputFolder.Text.Trim()}\{fName}") = False Then
                    Return False
                End If

        End Select

        ' Reached when every check for the key passed, including both names in the 100-550-0053
        ' case.
        Return True

    End Function

#End Region

#Region " Load and Save Configuration "

    ''' <summary>
    ''' Clears the fields, loads the configuration, fills the fields and periods for the selected
    ''' region, and then adjusts the optional row for the installation key. It must run after
    ''' isRegionLoadCompleted is set, or the two region calls do nothing.
    ''' </summary>
    Private Sub LoadUserConfig()

        TBFilename.Text = ""
        TBOutputFolder.Text = ""

        ' The INI data is replaced here. The region lookups just below read from this new
        ' instance.
        iniDictionary = INI_SharedFileHander.LoadINIDictionary(EtlSharedClass.ConfigurationFilePath)

        UpdateScreenOnRegionChange()
        SetupCbsPeriodEndingDate()

        ' Only three keys keep the optional row, each with its own caption. Every other key hides
        ' the row and moves the folder and filename rows up.
        Select Case EtlSharedClass.InstallmentKey
            Case "104-100-0042"
                LblOptionalCaption.Text = "Description"
            Case "148-410-0022"
                LblOptionalCaption.Text = "Reference Number"
            Case "152-970-0032"
                LblOptionalCaption.Text = "Journal Number/Fiscal Year/Fiscal Period"
                LblFileName.Hide()
                ' "NA" replaces any filename restored for the region. It is the value saved back
                ' later and satisfies the empty-filename check in BtnStartClick.
                TBFilename.Text = "NA"
                TBFilename.Hide()
            Case Else
                HideOptionalField()
        End Select

    End Sub

    ''' <summary>
    ''' Writes the folder, filename and, when visible, the optional value into the region's
    ''' [GLRegion&lt;code&gt;] section. The file is rewritten only when a value is new or differs,
    ''' or when one of the forced cases below applies.
    ''' </summary>
    Private Sub SaveUserConfigInfo()

        Dim regionCodeNumber As String = CType(CbxRegions.SelectedItem, ComboBoxItem).Value
        ' The section name is built from the selected region's dictionary key. A region whose key
        ' is 12 uses [GLRegion12].
        Dim configSection As String = $"[GLRegion{regionCodeNumber}]"
        Dim saveNeeded As Boolean

        If iniDictionary.ContainsKey(configSection) Then

            If iniDictionary(configSection).ContainsKey("folder") Then

                ' The compare ignores case, so changing only letter case, such as C:\Out to
                ' c:\out, does not count as a change and is not saved.
                If String.Compare(iniDictionary(configSection)("folder").Trim(), TBOutputFolder.Text.Trim(), True) <> 0 Then
                    iniDictionary(configSection)("folder") = TBOutputFolder.Text.Trim()
                    saveNeeded = True
                End If

            Else
                iniDictionary(configSection).Add("folder", TBOutputFolder.Text.Trim())
                saveNeeded = True
            End If

            If iniDictionary(configSection).ContainsKey("filename") Then

                If String.Compare(iniDictionary(configSection)("filename").Trim(), TBFilename.Text.Trim(), True) <> 0 Then
                    iniDictionary(configSection)("filename") = TBFilename.Text.Trim()
                    saveNeeded = True
                End If

            Else
                iniDictionary(configSection).Add("filename", TBFilename.Text.Trim())
                saveNeeded = True
            End If

            ' The optional value is stored only when the row is visible, so keys with a hidden row
            ' never gain an optional entry.
            If TBOptionalValue.Visible Then
                If iniDictionary(configSection).ContainsKey("optional") Then

                    If String.Compare(iniDictionary(configSection)("optional").Trim(), TBOptionalValue.Text.Trim(), True) <> 0 Then
                        iniDictionary(configSection)("optional") = TBOptionalValue.Text.Trim()
                        saveNeeded = True
                    End If

                Else
                    iniDictionary(configSection).Add("optional", TBOptionalValue.Text.Trim())
                    saveNeeded = True
                End If
            End If

        Else
            ' A region without a section gets a new one with all current values, and a save is
            ' needed.
            iniDictionary.Add(configSection, New Dictionary(Of String, String))
            iniDictionary(configSection).Add("folder", TBOutputFolder.Text.Trim())
            iniDictionary(configSection).Add("filename", TBFilename.Text.Trim())
            If TBOptionalValue.Visible Then
                iniDictionary(configSection).Add("optional", TBOptionalValue.Text.Trim())
            End If
            saveNeeded = True
        End If

        ''If MAS90 we need to always save it
        If iniDictionary.ContainsKey("[MAS90]") Then
            saveNeeded = True
        End If
        ' For this key the file is written after every run, even when nothing differs.
        If EtlSharedClass.InstallmentKey = "152-970-0032" Then
            saveNeeded = True
        End If
        If saveNeeded Then
            ' The whole dictionary is written, so every section is written back, not just the
            ' region's own.
            INI_SharedFileHander.WriteINIDictionary(EtlSharedClass.ConfigurationFilePath, iniDictionary)
        End If

    End Sub

#End Region

#Region " SetupControls methods "

    ''' <summary>
    ''' Fills the three text boxes from the selected region's section, replacing whatever the
    ''' previous region left in them. It does nothing until isRegionLoadCompleted is True.
    ''' </summary>
    Private Sub UpdateScreenOnRegionChange()
        If isRegionLoadCompleted Then

            ' This cast assumes a region is selected. With an empty region list it throws, and the
            ' calling handler reports the error.
            Dim regionCodeNumber As String = CType(CbxRegions.SelectedItem, ComboBoxItem).Value
            Dim configSection As String = $"[GLRegion{regionCodeNumber}]"

            TBFilename.Text = ""
            TBOutputFolder.Text = ""
            TBOptionalValue.Text = ""

            ' Values come only from the region's own section through RetrieveBaseValue, unlike the
            ' period settings, which also name [GLRegionMaster].
            TBOutputFolder.Text = INI_SharedFileHander.RetrieveBaseValue(configSection, "folder", iniDictionary)
            TBFilename.Text = INI_SharedFileHander.RetrieveBaseValue(configSection, "filename", iniDictionary)
            TBOptionalValue.Text = INI_SharedFileHander.RetrieveBaseValue(configSection, "optional", iniDictionary)
        End If
    End Sub

    ''' <summary>
    ''' Hides the optional caption and box, then moves the folder row (label, box and browse button)
    ''' and the filename row up into the space they leave.
    ''' </summary>
    Private Sub HideOptionalField()

        LblOptionalCaption.Visible = False
        TBOptionalValue.Visible = False
        LblOutputFolder.Location = New Point(11, 84)
        TBOutputFolder.Location = New Point(12, 99)
        BtnFolders.Location = New Point(461, 99)

        LblFileName.Location = New Point(11, 125)
        TBFilename.Location = New Point(12, 140)

    End Sub

    ''' <summary>
    ''' Lists each region from RegionInfoDictionaryByCode except the one keyed "sys" (any case).
    ''' When licensing applies, only regions in the restricted list are shown. Item text is the
    ''' region name and item value is the dictionary key.
    ''' </summary>
    Private Sub SetupCbxRegions()
        Dim cbItem As ComboBoxItem
        ' Licensing is switched off when the restricted list is missing or empty, so every region
        ' is shown.
        Dim licenseRequired As Boolean = Data.Collections.Regions.LicenseRequired

        If Data.Collections.Regions.RestrictedRegionsList Is Nothing OrElse Data.Collections.Regions.RestrictedRegionsList.Count = 0 Then
            licenseRequired = False
        End If

        For Each region As KeyValuePair(Of String, Data.RegionBriefInfo) In EtlSharedClass.RegionInfoDictionaryByCode
            If String.Compare(region.Key, "sys", True) <> 0 Then
                ' Membership in the restricted list is tested with the lowercased region code, not
                ' with the dictionary key.
                If Not licenseRequired OrElse Data.Collections.Regions.RestrictedRegionsList.Contains(region.Value.RegionCode.ToLower()) Then
                    cbItem = New ComboBoxItem(region.Value.RegionName, region.Key)
                    CbxRegions.Items.Add(cbItem)
                End If
            End If
        Next

        ' Selecting the first item raises SelectedIndexChanged while isRegionLoadCompleted is
        ' still False, so the handler's work is skipped. With no regions nothing is selected, and
        ' the later region lookups throw.
        If CbxRegions.Items.Count > 0 Then
            CbxRegions.SelectedIndex = 0
        End If


    End Sub

    ''' <summary>
    ''' Rebuilds the period list for the selected region from the period setting: DAILY, MONTHLY
    ''' (the default when empty), WEEKLY or DEFINED. Each item's Text is the period end and its
    ''' Value is the period start. It also enables or disables Start based on whether any items were
    ''' listed.
    ''' </summary>
    Public Sub SetupCbsPeriodEndingDate()

        If Not isRegionLoadCompleted Then
            Exit Sub
        End If

        Dim iDate As Date
        Dim varDate As Date
        Dim cbItem As ComboBoxItem
        ' Week length in days for WEEKLY. It is replaced only when a non-blank duration setting
        ' exists.
        Dim defaultDuration As Integer = 7

        Dim regionCodeNumber As String = CType(CbxRegions.SelectedItem, ComboBoxItem).Value
        Dim configSection As String = $"[GLRegion{regionCodeNumber}]"

        'Business Weekly with duration overide

        Dim period As String = INI_SharedFileHander.RetrieveHierarchicalValue(configSection, "[GLRegionMaster]", "period", iniDictionary).ToUpper()
        ' An empty period setting is treated as MONTHLY.
        If period.Length = 0 Then
            period = "MONTHLY"
        End If

        'check for duration overide'
        Dim testValue As String
        ' Duration is read only for WEEKLY. The other period types ignore it.
        If String.Compare(period, "WEEKLY", True) = 0 Then
            testValue = INI_SharedFileHander.RetrieveHierarchicalValue(configSection, "[GLRegionMaster]", "duration", iniDictionary)
            If testValue.Trim().Length > 0 Then
                ' A non-numeric duration makes Integer.Parse throw. The calling handler, Load or
                ' region change, reports the error.
                defaultDuration = Integer.Parse(testValue)
            End If
        End If

        ' The old items are cleared before the new list is built, so switching regions never mixes
        ' period sets.
        CbxPeriodEndingDate.Items.Clear()

        Select Case period.ToUpper()

            ' Each day is its own period, so Text and Value hold the same date.
            Case "DAILY"
                'Setup nine days before today to six days after.
                Dim defaultIndex As Integer = 0
                Dim foundDefault As Integer = 0
                Const startDaysValue As Double = -10
                iDate = DateAdd(DateInterval.Day, startDaysValue, Now.Date)
                For i As Integer = 0 To 15
                    iDate = DateAdd(DateInterval.Day, 1, iDate)
                    varDate = iDate
                    cbItem = New ComboBoxItem(iDate.ToString("dd MMM yyyy"), varDate.ToString("dd MMM yyyy"))
                    CbxPeriodEndingDate.Items.Add(cbItem)
                    ' Today falls on the tenth pass, so foundDefault ends at index 9.
                    If iDate.Date = Now.Date Then
                        foundDefault = defaultIndex
                    End If
                    defaultIndex += 1
                Next
                CbxPeriodEndingDate.SelectedIndex = foundDefault

            ' If today is in June, the items cover March through July. Each Text is the month's
            ' last day and each Value is its first day. Day 1 of Month(Now) - 3 rolls back into
            ' the previous year for January to March.
            Case "MONTHLY"
                'Setup 5 months starting with three month ago
                iDate = DateSerial(Year(Now), Month(Now) - 3, 1)
                For i As Integer = 1 To 5
                    varDate = iDate
                    ' One month is added and one day subtracted to get the month end. After the
                    ' item is added, one day is added back to reach the next month's first day.
                    iDate = DateAdd(DateInterval.Month, 1, iDate)
                    iDate = DateAdd("d", -1, iDate)
                    cbItem = New ComboBoxItem(iDate.ToString("dd MMM yyyy"), varDate.ToString("dd MMM yyyy"))
                    CbxPeriodEndingDate.Items.Add(cbItem)
                    iDate = DateAdd("d", 1, iDate)
                Next
                ' Index 2 is the month before the current one.
                CbxPeriodEndingDate.SelectedIndex = 2

            ' Periods are counted from a week-start anchor: the weekstarts setting when present,
            ' otherwise a built-in Monday. Each period is defaultDuration days long.
            Case "WEEKLY"
                'Setup 5 periods

                Dim weekStart As String = INI_SharedFileHander.RetrieveHierarchicalValue(configSection, "[GLRegionMaster]", "weekstarts", iniDictionary)
                If Not String.IsNullOrEmpty(weekStart) AndAlso weekStart.Trim.Length > 0 Then
                    iDate = Date.Parse(weekStart)
                Else
                    iDate = New Date(2008, 1, 7)  'Just picked a Monday to start 
                End If

                'get the first period end on or after today
                iDate = DateAdd(DateInterval.Day, -1, iDate)
                ' With duration 7, the anchor end is moved forward a week at a time until it is
                ' today or later. If that lands three days from now, the backup below moves it to
                ' 25 days ago.
                Do While iDate < Today
                    iDate = DateAdd(DateInterval.Day, defaultDuration, iDate)
                Loop

                'Back up four periods
                iDate = DateAdd(DateInterval.Day, defaultDuration * -4, iDate)

                ' Each pass sets the start one day after the previous end and then moves the end
                ' forward one duration. With the example above, the ends are 18 and 11 days ago, 4
                ' days ago, and 3 and 10 days ahead.
                For i As Integer = 1 To 5
                    varDate = DateAdd(DateInterval.Day, 1, iDate)
                    iDate = DateAdd(DateInterval.Day, defaultDuration, iDate)
                    cbItem = New ComboBoxItem(iDate.ToString("dd MMM yyyy"), varDate.ToString("dd MMM yyyy"))
                    CbxPeriodEndingDate.Items.Add(cbItem)
                Next

                ' Index 2 is the latest period that ended before today, which is 4 days ago in the
                ' example.
                CbxPeriodEndingDate.SelectedIndex = 2

            ' Periods come from periodends01, periodends02 and onward, up to periodends99. Each
            ' entry is a period end, and the next period starts the day after it.
            Case "DEFINED"
                'setup starting with base date then list going forward 
                Dim peDate As String

                ' A base date in 1900 marks the first pass. The first entry therefore only sets
                ' the starting point and adds no item.
                iDate = New Date(1900, 1, 2)
                For i As Integer = 1 To 99
                    varDate = DateAdd(DateInterval.Day, 1, iDate)
                    ' The index is formatted with two digits, giving keys periodends01 through
                    ' periodends99.
                    peDate = INI_SharedFileHander.RetrieveHierarchicalValue(configSection, "[GLRegionMaster]", $"periodends{i:00}", iniDictionary)
                    ' The first blank entry ends the list. Three filled entries produce two items.
                    If peDate.Trim.Length = 0 Then
                        Exit For
                    End If
                    ' A value that is not a date makes Date.Parse throw, which the calling handler
                    ' reports.
                    iDate = Date.Parse(peDate)
                    If varDate.Year <> 1900 Then
                        cbItem = New ComboBoxItem(iDate.ToString("dd MMM yyyy"), varDate.ToString("dd MMM yyyy"))
                        CbxPeriodEndingDate.Items.Add(cbItem)
                    End If
                Next

                'now set default to the period before the first date after today 

                If CbxPeriodEndingDate.Items.Count > 0 Then
                    CbxPeriodEndingDate.SelectedIndex = CbxPeriodEndingDate.Items.Count - 1
                    ' Selects the item just before the first one that ends after today. If every
                    ' period has ended, the last one stays selected. If the first item already
                    ' ends after today, this sets -1 and the check below falls back to index 0.
                    For i As Integer = 0 To CbxPeriodEndingDate.Items.Count - 1
                        cbItem = CType(CbxPeriodEndingDate.Items(i), ComboBoxItem)
                        If Date.Parse(cbItem.Text) > Today Then
                            CbxPeriodEndingDate.SelectedIndex = i - 1
                            Exit For
                        End If
                    Next
                Else
                    ' With fewer than two entries there are no items, and the message below
                    ' disables Start.
                    CbxPeriodEndingDate.Text = ""
                End If

                If CbxPeriodEndingDate.SelectedIndex = -1 AndAlso CbxPeriodEndingDate.Items.Count > 0 Then
                    CbxPeriodEndingDate.SelectedIndex = 0
                End If

            Case Else
                ' Any other period text throws. The Load or region-change handler shows the error.
                Throw New ArgumentException($"CorporateV10.txt is missing period of Weekly, Monthly or Defined for section {configSection}.")


        End Select

        ' Start stays disabled while the list is empty and is enabled again once a rebuild
        ' produces items.
        If CbxPeriodEndingDate.Items.Count = 0 Then
            Me.Cursor = Cursors.Default
            MessageBox.Show("CorporateV10.txt is missing the periods for this defined date set. ", "Missing Defined Periods", MessageBoxButtons.OK, MessageBoxIcon.Error)
            BtnStart.Enabled = False
        Else
            BtnStart.Enabled = True
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Shared check used instead of FileHelper for the Excel keys. It rejects a filename with an
    ''' invalid file-name character, then a folder with an invalid path character, then asks before
    ''' overwriting an existing folder\filename. Each failure shows its own message and returns
    ''' False.
    ''' </summary>
    Public Shared Function ValidateExcelFileInfo(filename As String, path As String) As Boolean

        Dim invalidFilenameChars = System.IO.Path.GetInvalidFileNameChars()
        Dim invalidPathChars = System.IO.Path.GetInvalidPathChars()

        ' Only the first bad character found is reported.
        For Each c In invalidFilenameChars
            If filename.Contains(c) Then
                Windows.Forms.MessageBox.Show($"This filename contains invalid character {c}.  Please correct file name. ", "Invalid Filename ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Next

        For Each c In invalidPathChars
            If path.Contains(c) Then
                Windows.Forms.MessageBox.Show($"This folder path contains an invalid character {c}. Please correct folder. ", "Invalid Folder ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Next

        ' The overwrite prompt defaults to No, so pressing Enter keeps the existing file and stops
        ' the run.
        If File.Exists($"{path}\{filename}") Then
            If Windows.Forms.MessageBox.Show($"{filename} already exist.  Do you want to continue and overwrite the current file?", "Overwrite Existing File", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Opens a custom date range dialog seeded from the selected period. Yes replaces the list with
    ''' that single range. Any other result rebuilds the standard list for the region.
    ''' </summary>
    Private Sub BtnDate_Click(sender As Object, e As EventArgs) Handles BtnDate.Click
        Using dateForm = New FrmDateRange()
            Dim cbItem As ComboBoxItem = CType(CbxPeriodEndingDate.SelectedItem, ComboBoxItem)
            If cbItem Is Nothing Then
                Exit Sub
            End If

            ' Value is the start and Text is the end. With no item selected the dialog is not shown.
            dateForm.DTPStart.Value = Date.Parse(cbItem.Value)
            dateForm.DTPEnd.Value = Date.Parse(cbItem.Text)

            ' Only DialogResult.Yes is taken as accepting the custom range.
            If dateForm.ShowDialog(Me) = DialogResult.Yes Then
                CbxPeriodEndingDate.Items.Clear()
                ' The custom item keeps the same layout as the built lists, with the end as Text
                ' and the start as Value, so ExecuteExtract parses it the same way.
                Dim newItem As ComboBoxItem = New ComboBoxItem(dateForm.DTPEnd.Value.ToString("dd MMM yyyy"), dateForm.DTPStart.Value.ToString("dd MMM yyyy"))
                CbxPeriodEndingDate.Items.Add(newItem)
                CbxPeriodEndingDate.SelectedIndex = 0
            Else
                ' Rebuilding here also drops any earlier custom range, because the list is
                ' regenerated from the region's period settings.
                SetupCbsPeriodEndingDate()
            End If

        End Using

    End Sub
End Class
