' A payroll extract form: the user picks a region (or a school group), a pay period, an output
' folder and a filename, then runs the extract. The constructor loads the settings file into a
' nested dictionary. Load fills the region and period lists and restores the folder and filename
' saved for the chosen region. Start validates the inputs, and ExecuteExtract picks a handler
' class by a key string and runs it. After a successful run, the changed folder, filename and
' optional values are written back to the settings file. The settings dictionary, the
' isLoadCompleted flag and the schoolGroup field are shared across these steps.
Imports CorporateV10.BusinessLayer
Imports CorporateV10.Support

Namespace ETLForms
''' <summary>
''' Each run reads its region, period, folder and filename from the form's controls when Start is
''' pressed. The controls, not fields, hold those inputs; only the school group is copied into a
''' field.
''' </summary>
Friend NotInheritable Class FrmGenericEtlPayroll

    '/ Private Members
    Private ReadOnly targetUsage As UsageContent
    ''' <summary>
    ''' The outer key is a section heading with its brackets, such as "[Options]", and the inner
    ''' dictionary maps setting names to string values. The constructor replaces it with the loaded
    ''' file. SaveUserConfigInfo edits it in place and writes the whole thing back.
    ''' </summary>
    Private iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Stays False until Load has filled the region combo. It stops UpdateScreenOnRegionChange from
    ''' reading settings during the first region selection, which happens inside SetupCbxRegions
    ''' before LoadUserConfig does its own reload.
    ''' </summary>
    Private isLoadCompleted As Boolean
    ''' <summary>
    ''' Holds the Value of the selected school group item. It stays empty unless SchoolGroups fills
    ''' the groups combo, and only the adp2, adp3 and adp4 handlers receive it.
    ''' </summary>
    Private schoolGroup As String = ""

    '/ Constructors
    Public Sub New(ByVal usage As UsageContent)

        targetUsage = usage

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Size = New Size(516, 290)
        ' Underscores in the usage text become spaces, so a value that prints as A_B gives the
        ' title "A B".
        Me.Text = Replace(targetUsage.ToString(), "_", " ")
        LblCenterName.Text = EtlSharedClass.CenterName
        ' Loaded here rather than in Load because SetupCbxRegions, DatePick and SchoolGroups all
        ' read this dictionary while Load runs.
        iniDictionary = Support.INI_SharedFileHander.LoadINIDictionary(EtlSharedClass.ConfigurationFilePath)
    End Sub

    '/ Load Operations
    Private Sub FrmGenericEtlLoad(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The order of the steps below matters: regions must exist before settings are restored,
        ' and the flag must flip between those two steps.
        Try
            Cursor = Cursors.WaitCursor
            FormHelper.SetupFormHelp(Me)
            ' Selecting the first region in here raises SelectedIndexChanged, which builds the
            ' period list. Settings are not read at that point because isLoadCompleted is still
            ' False.
            SetupCbxRegions()
            ' Set only after the region combo has a selection, so that later region changes and
            ' LoadUserConfig can cast its selected item.
            isLoadCompleted = True
            ' Lets pending window messages, such as painting, run before the settings are read
            ' into the controls.
            Application.DoEvents()
            ' Restores the saved folder and filename for the region now selected, and hides the
            ' optional field.
            LoadUserConfig()
            DatePick()
            ' Runs last because it may swap the visible region combo for the groups combo after
            ' everything else is laid out.
            SchoolGroups()
        Catch ex As Exception
            Cursor = Cursors.Default
            ' Any failure while loading is reported, then the form closes instead of staying
            ' half-built.
            Support.ExceptionHelper.DisplayException("Loading Error", ex, Name, "Load")
            Close()
        Finally
            ' The cursor is reset here on both the success and the failure path.
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub BtnExitClick(ByVal sender As Object, ByVal e As EventArgs) Handles BtnExit.Click
        Close()
    End Sub

    ''' <summary>
    ''' Shows the custom date-range button only when the [Options] section has prcustomdate set to
    ''' true.
    ''' </summary>
    Private Sub DatePick()
        If iniDictionary.ContainsKey("[Options]") Then
            If iniDictionary("[Options]").ContainsKey("prcustomdate") Then
                ' The value is lowercased and trimmed, so "True" or " TRUE " also qualify. Any
                ' other value, or a missing key or section, leaves the button hidden.
                If iniDictionary("[Options]")("prcustomdate").ToLower().Trim() = "true" Then
                    BtnDate.Visible = True
                    ' Narrows the period combo so the date button fits beside it.
                    CbxPeriodEndingDate.Size = New Size(110, 22)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the inputs in a fixed order and reports only the first one missing; the extract runs
    ''' only when all pass.
    ''' </summary>
    Private Sub BtnStartClick(ByVal sender As Object, ByVal e As EventArgs) Handles BtnStart.Click
        Try
            ' The optional value is required only while its text box is visible. The caption text
            ' is built into the message, so a caption of "Code" gives "Code is required".
            If TBOptionalValue.Visible And TBOptionalValue.Text.Trim().Length = 0 Then
                MessageBox.Show(String.Format("{0} is required. Please enter the {0} value.", LblOptionalCaption.Text.Trim()), String.Format("Missing {0}", LblOptionalCaption.Text.Trim()), MessageBoxButtons.OK, MessageBoxIcon.Error)
                TBOptionalValue.Focus()
            ElseIf TBOutputFolder.Text.Trim.Length = 0 Then
                MessageBox.Show("Output Folder is required. Please enter the Output Folder.", "Missing Folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Focus goes to the browse button, since the folder is normally set through the
                ' folder dialog.
                BtnFolders.Focus()
            ElseIf TBFilename.Text.Trim.Length = 0 Then
                MessageBox.Show("Filename is required. Please enter the output filename.", "Missing Filename", MessageBoxButtons.OK, MessageBoxIcon.Error)
                TBFilename.Focus()
            Else
                ExecuteExtract()
            End If
        Catch ex As Exception
            ' Exceptions from ExecuteExtract surface here, including failed date parses and region
            ' lookups. By then ExecuteExtract's Finally block has already re-enabled the controls.
            Support.ExceptionHelper.DisplayException("Error", ex, Name, "BtnStart_Click")
        End Try
    End Sub

    Private Sub BtnFoldersClick(ByVal sender As Object, ByVal e As EventArgs) Handles BtnFolders.Click
        Try
            ' The Using block disposes the dialog on every path, including a thrown exception.
            Using selectFolderDialog As New FolderBrowserDialog

                ' The dialog opens at the folder already entered; with none, browsing starts at
                ' the My Computer root.
                If TBOutputFolder.Text.Trim.Length <> 0 Then
                    selectFolderDialog.SelectedPath = TBOutputFolder.Text.Trim
                Else
                    selectFolderDialog.RootFolder = Environment.SpecialFolder.MyComputer
                End If

                selectFolderDialog.Description = "Select Extract Output Folder"
                selectFolderDialog.ShowNewFolderButton = True
                ' Any result other than Cancel is accepted; Cancel leaves the current folder text
                ' as it was.
                If selectFolderDialog.ShowDialog <> DialogResult.Cancel Then
                    ' A trailing backslash is dropped because ExecuteExtract joins folder and
                    ' filename with "\". A drive root "C:\" is stored as "C:", so the join gives
                    ' "C:\name" rather than "C:\\name".
                    If selectFolderDialog.SelectedPath.EndsWith("\") Then
                        TBOutputFolder.Text = selectFolderDialog.SelectedPath.TrimEnd("\"c)
                    Else
                        TBOutputFolder.Text = selectFolderDialog.SelectedPath
                    End If
                End If

            End Using
        Catch ex As Exception
            Support.ExceptionHelper.DisplayException("Folder Selection Error", ex, Name, "BtnFolders_Click")
        End Try
    End Sub

    Private Sub CbxRegionsSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CbxRegions.SelectedIndexChanged
        Try
            ' Loads the folder, filename and optional value saved under the new region's section.
            ' This does nothing during the first selection made while loading.
            UpdateScreenOnRegionChange()
            ' Rebuilds the period list for the new region, which also discards any custom range
            ' set through the date button.
            SetupCbsPeriodEndingDate()
        Catch ex As Exception
            Support.ExceptionHelper.DisplayException("Error", ex, Name, "CbxRegionsSelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Runs one extract: it locks the inputs, resolves the region, optionally checks the output
    ''' file, chooses a handler by key, runs it, then saves the settings.
    ''' </summary>
    Private Sub ExecuteExtract()
        Try
            ' Inputs are disabled so the DoEvents calls during the run cannot start a second run
            ' or change the region or period part-way. The Finally block re-enables them on every
            ' exit, including Exit Sub and exceptions.
            BtnExit.Enabled = False
            BtnStart.Enabled = False
            CbxPeriodEndingDate.Enabled = False
            CbxRegions.Enabled = False
            TBFilename.Enabled = False
            BtnFolders.Enabled = False

            ' The selected region's code is its item's Value. It is published on
            ' EtlSharedPayrollClass and then looked up for the numeric ID that every handler
            ' receives. A code missing from RegionInfoDictionaryByCode throws here.
            EtlSharedPayrollClass.PayrollRegionCode = CType(CbxRegions.SelectedItem, ComboBoxItem).Value
            Dim regionId As Integer = EtlSharedClass.RegionInfoDictionaryByCode(EtlSharedPayrollClass.PayrollRegionCode).RegionID

            ' For every installation key except this one, the folder and filename are joined and
            ' checked. If ValidateFileInfo returns False, the run ends with no extract and no
            ' settings save.
            If EtlSharedClass.InstallmentKey <> "907-554-0832" Then
                Dim fullPathAndFile As String = $"{TBOutputFolder.Text.Trim()}\{TBFilename.Text.Trim()}"
                If Not FileHelper.ValidateFileInfo(TBFilename.Text.Trim(), fullPathAndFile) Then Exit Sub
            End If

            Cursor = Cursors.WaitCursor
            ' Lets the wait cursor show before the long-running handler starts.
            Application.DoEvents()

            ' In this item, Value holds the period's start date text and Text holds its end date
            ' text. Each case below passes Date.Parse of both, start first, so both must parse
            ' under the current culture.
            Dim selectedItem As ComboBoxItem = CType(CbxPeriodEndingDate.SelectedItem, ComboBoxItem)
            ' By default the installation key chooses the handler.
            Dim installmentKey As String = EtlSharedClass.InstallmentKey

            ' Outside demo mode, a prname value in [Options] replaces the installation key and is
            ' lowercased, so "ADP2" reaches the "adp2" case. In demo mode the installation key
            ' always decides.
            If Not EtlSharedClass.IsDemo Then
                If iniDictionary.ContainsKey("[Options]") Then

                    If iniDictionary.ContainsKey("[Options]") Then
                        If iniDictionary("[Options]").ContainsKey("prname") Then
                            installmentKey = iniDictionary("[Options]")("prname").ToLower()
                        End If
                    End If

                End If
            End If


            ' Keys are compared as exact strings. Named keys such as "adp1" come from prname, and
            ' keys in the form ddd-ddd-dddd are matched against the installation key. A key with
            ' no case falls to Case Else.
            Select Case installmentKey

                ' Each named case builds its handler with the same folder, filename, usage,
                ' settings, start date, end date and region ID, then calls ProcessExtract.
                Case "chdpr"
                    Dim pr As New BusinessLayer.Center.CHDPR(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "rnpr"
                    Dim pr As New BusinessLayer.Center.RNPR(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "prpio"
                    Dim pr As New BusinessLayer.Center.PRPunchInOut(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "paychex1"
                    Dim pr As New BusinessLayer.Center.Paychex1(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                ' The adp1 handler takes no school group, unlike adp2 to adp4 below.
                Case "adp1"
                    Dim pr As New BusinessLayer.Center.ADP1PR(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                ' The adp2, adp3 and adp4 handlers also receive schoolGroup. It is empty when
                ' SchoolGroups found no groups, and otherwise the Value of the chosen group.
                Case "adp2"
                    Dim pr As New BusinessLayer.Center.ADP2PR(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId, schoolGroup)
                    pr.ProcessExtract()

                Case "adp3"
                    Dim pr As New BusinessLayer.Center.ADP3PR(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId, schoolGroup)
                    pr.ProcessExtract()

                Case "adp4"
                    Dim pr As New BusinessLayer.Center.ADP4PR(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId, schoolGroup)
                    pr.ProcessExtract()

                Case "fps1"
                    Dim pr As New BusinessLayer.Center.FilePerSchoolPR1(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "fps2"
                    Dim pr As New BusinessLayer.Center.FilePerSchoolPR2(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "rpr1"
                    Dim pr As New BusinessLayer.Center.RegionPR1(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "rpr2"
                    Dim pr As New BusinessLayer.Center.RegionPR2(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

            '/  Customer Based
                Case "default"
                    Dim pr As New Center.CenterStandard(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId, Nothing)

                Case "100-183-4215"
                    Dim pr As New Center.Center1001834215(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "100-550-0053"
                    Dim pr As New Center.Center1005500053(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "104-110-0049"
                    Dim pr As New Center.Center1041100049(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "106-130-0081"
                    Dim pr As New Center.Center1061300081(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "106-408-1151"
                    Dim pr As New Center.Center1064081151(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "107-690-0047"
                    Dim pr As New Center.Center1076900047(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "108-590-0053"
                    Dim pr As New Center.Center1085900053(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "109-934-8634"
                    Dim pr As New Center.Center1099348634(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "113-840-0089"
                    Dim pr As New Center.Center1138400089(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "115-810-0086"
                    Dim pr As New Center.Center1158100086(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "237-585-7241"
                    Dim pr As New Center.Center2375857241(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                ' All keys in this list share one handler class, so adding a key here routes it to
                ' that class with no other change.
                Case "121-000-0026", "209-251-4691", "220-809-3355", "234-406-2356", "287-410-9178", "378-699-8979", "401-241-7734", "424-479-0646", "463-998-7385", "492-086-2865", "511-368-1592", "522-045-3671", "633-642-8482", "666-999-2740", "694-622-2180", "699-881-2485", "711-304-4101", "775-081-8004", "777-946-1045", "798-841-8255", "841-839-3096", "868-019-9809", "910-950-7124", "922-807-6820", "804-906-7169", "512-874-7719", "523-430-4643", "792-847-4457", "148-057-0429"
                    Dim pr As New Center.CenterElteNexFranchises(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "129-030-0019"
                    Dim pr As New Center.Center1290300019(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "129-690-0079"
                    Dim pr As New Center.Center1296900079(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "794-125-0731"
                    Dim pr As New Center.Center7941250731(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                ' Two installation keys share this handler.
                Case "135-530-0005", "456-508-8119"
                    Dim pr As New Center.Center1355300005(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "140-110-0041"
                    Dim pr As New Center.Center1401100041(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "144-670-0034"
                    Dim pr As New Center.Center1446700034(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "146-310-0001"
                    Dim pr As New Center.Center1463100001(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "148-410-0022"
                    ' This handler takes an extra trailing argument, passed here as an empty
                    ' string.
                    Dim pr As New Center.Center1484100022(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId, "")
                    pr.ProcessExtract()

                Case "152-960-0025"
                    Dim pr As New Center.Center1529600025(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "152-970-0032"
                    ' This key also uses the fixed NORMETO section in the settings logic and the
                    ' single combined region item. Its handler takes Nothing as an extra last
                    ' argument.
                    Dim pr As New Center.Center1529700032_NonFlsa(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId, Nothing)
                    pr.ProcessExtract()

                Case "155-799-3271"
                    Dim pr As New Center.Center1557993271(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "197-090-0092"
                    Dim pr As New Center.Center1970900092(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "210-329-3561"
                    Dim pr As New Center.Center2103293561(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "294-347-2867"
                    Dim pr As New Center.Center2943472867(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "226-384-4522"
                    Dim pr As New Center.Center2263844522(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "240-770-0004"
                    Dim pr As New Center.Center2407700004(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "299-110-0060"
                    Dim pr As New Center.Center2991100060(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "299-057-7718"
                    ' This handler also receives the region code. The code is read back from
                    ' RegionInfoDictionaryById using the ID, so it round-trips from code to ID and
                    ' back to code.
                    Dim pr As New Center.Center2990577718(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, EtlSharedClass.RegionInfoDictionaryById(regionId).RegionCode, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "360-903-0861"
                    Dim pr As New Center.Center3609030861(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "371-148-1073"
                    Dim pr As New Center.Center3711481073(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "433-010-2722"
                    Dim pr As New Center.Center4330102722(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "437-918-3653"
                    Dim pr As New Center.Center4379183653(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "440-129-5702"
                    Dim pr As New Center.Center4401295702(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "445-070-0034"
                    Dim pr As New Center.Center4450700034(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                ' Two installation keys share this handler.
                Case "448-986-2269", "470-856-0616"
                    Dim pr As New Center.Center4489862269(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "449-838-5702"
                    Dim pr As New Center.Center4498385702(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "483-989-9414"
                    ' This constructor takes no usage argument, and the handler is run through
                    ' ProcessPayroll rather than ProcessExtract.
                    Dim pr As New Center.Center4839899414(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessPayroll()

                Case "487-358-2053"
                    Dim pr As New Center.Center4873582053(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "490-413-8366"
                    Dim pr As New Center.Center4904138366(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "494-250-0052"
                    Dim pr As New Center.Center4942500052(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "509-267-1438"
                    Dim pr As New Center.Center5092671438(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "510-662-2541"
                    Dim pr As New Center.Center5106622541(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "515-767-9234"
                    Dim pr As New Center.Center5157679234(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "529-570-0074"
                    Dim pr As New Center.Center5295700074(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "556-080-0060"
                    Dim pr As New Center.Center5560800060(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "582-080-0045"
                    Dim pr As New Center.Center5820800045(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "621-420-0067"
                    Dim pr As New Center.Center6214200067(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "660-400-0072"
                    Dim pr As New Center.Center6604000072(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                ' Six installation keys share this handler.
                Case "675-360-0063", "702-885-2070", "491-936-6753", "535-416-6507", "183-714-2698", "527-691-2951"
                    Dim pr As New Center.Center6753600063(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                ' Two installation keys share this handler.
                Case "698-319-4818", "411-086-0145"
                    Dim pr As New Center.Center6983194818(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "729-307-5217"
                    Dim pr As New Center.Center7293075217(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "742-870-5055"
                    Dim pr As New Center.Center7428705055(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "758-360-0079"
                    Dim pr As New Center.Center7583600079(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "764-953-0088"
                    Dim pr As New Center.Center7649530088(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "780-360-0028"
                    Dim pr As New Center.Center7803600028(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "787-408-4678"
                    ' Same shape as the earlier ProcessPayroll case: no usage argument, and
                    ' ProcessPayroll is called.
                    Dim pr As New Center.Center7874084678(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessPayroll()

                Case "791-260-0041"
                    Dim pr As New Center.Center7912600041(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "802-410-2930"
                    Dim pr As New Center.Center8024102930(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "810-190-0097"
                    Dim pr As New Center.Center8101900097(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "885-292-6458"
                    Dim pr As New Center.Center8852926458(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                ' This key's run skipped the file-name check at the top of the method.
                Case "907-554-0832"
                    Dim pr As New Center.Center9075540832(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "933-310-0091"
                    ' No usage argument, and the handler runs through ProcessPayroll.
                    Dim pr As New Center.Center9333100091(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessPayroll()

                Case "950-039-0713"
                    Dim pr As New Center.Center9500390713(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "960-079-4225"
                    Dim pr As New Center.Center9600794225(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "969-137-0679"
                    Dim pr As New Center.Center9691370679(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "987-460-0000"
                    Dim pr As New Center.Center9874600000(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "875-550-0824"
                    Dim pr As New Center.Center8755500824(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    ' This handler does take the usage argument but is still run through
                    ' ProcessPayroll.
                    pr.ProcessPayroll()

                Case "642-350-0008"
                    Dim pr As New Center.Center6423500008(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "190-430-0099"
                    Dim pr As New Center.Center1904300099(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "652-760-0034"
                    Dim pr As New Center.Center652760034(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "658-360-0076"
                    Dim pr As New Center.Center6583600076(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "697-926-8170"
                    Dim pr As New Center.Center6979268170(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                ' The keys made of zeros with a final digit each route to their own class.
                Case "000-000-0000"
                    Dim pr As New Center.ChucksTestArea(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "000-000-0001"
                    ' This handler takes an extra trailing empty string, like the one for
                    ' "148-410-0022".
                    Dim pr As New Center.Obrovex0000000001(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId, "")
                    pr.ProcessExtract()

                Case "000-000-0005"
                    Dim pr As New Center.BrarivexTestArea(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                ' Seven installation keys share this handler.
                Case "595-007-7756", "586-939-3819", "369-234-3753", "771-977-6571", "547-863-2326", "988-087-2294", "627-559-8371"
                    Dim pr As New Center.CenterCytato(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "330-857-4599"
                    Dim pr As New Center.Center3308574599(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "483-922-8399"
                    Dim pr As New Center.Center4839228399(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "231-252-5438"
                    Dim pr As New Center.Center2312525438(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "323-523-2226"
                    Dim pr As New Center.Center3235232226(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "130-550-0074"
                    Dim pr As New Center.Center1305500074(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "384-998-1387"
                    Dim pr As New Center.Center3849981387(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "134-609-4506"
                    Dim pr As New Center.Center1346094506(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)

                Case "314-336-6589"
                    Dim pr As New Center.Center3143366589(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case "112-540-0071"
                    Dim pr As New Center.Center1125400071(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId)
                    pr.ProcessExtract()

                Case Else
                    ' Any key with no case of its own gets the standard class with Nothing as its
                    ' last argument.
                    Dim pr As New BusinessLayer.Center.CenterStandard(TBOutputFolder.Text.Trim(), TBFilename.Text.Trim(), targetUsage, iniDictionary, Date.Parse(selectedItem.Value), Date.Parse(selectedItem.Text), regionId, Nothing)

            End Select

            ' Reached only when the handler returned without throwing, so a failed run leaves the
            ' stored folder and filename unchanged.
            SaveUserConfigInfo()

        Finally
            BtnExit.Enabled = True
            BtnStart.Enabled = True
            CbxPeriodEndingDate.Enabled = True
            CbxRegions.Enabled = True
            TBFilename.Enabled = True
            BtnFolders.Enabled = True
            Cursor = Cursors.Default
            ' Processes any pending messages so the re-enabled controls and the normal cursor show
            ' at once.
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the folder, filename and (if shown) optional value back under the section for the
    ''' current region, touching the file only when something differs.
    ''' </summary>
    Private Sub SaveUserConfigInfo()
        Dim bSaveNeeded As Boolean
        Dim sectionHeading As String

        ' One installation key always uses "[PayrollRegionNORMETO]", to match the single combined
        ' item SetupCbxRegions offers it. All other keys use "[PayrollRegion" plus the region code
        ' plus "]", so code ABC gives "[PayrollRegionABC]".
        If (String.Compare(EtlSharedClass.InstallmentKey, "152-970-0032", True) = 0) Then
            sectionHeading = "[PayrollRegionNORMETO]"
        Else
            Dim regionStr As String = CType(CbxRegions.SelectedItem, ComboBoxItem).Value
            sectionHeading = $"[PayrollRegion{regionStr}]"
        End If
        If iniDictionary.ContainsKey(sectionHeading) Then

            If iniDictionary(sectionHeading).ContainsKey("folder") Then
                ' The comparison ignores case, so changing only letter case counts as no change
                ' and is not saved.
                If String.Compare(iniDictionary(sectionHeading)("folder").Trim(), TBOutputFolder.Text.Trim(), True) <> 0 Then
                    iniDictionary(sectionHeading)("folder") = TBOutputFolder.Text.Trim()
                    bSaveNeeded = True
                End If
            Else
                ' A section that exists but lacks the key gets it added, and the file is marked
                ' for writing.
                iniDictionary(sectionHeading).Add("folder", TBOutputFolder.Text.Trim())
                bSaveNeeded = True
            End If

            If iniDictionary(sectionHeading).ContainsKey("filename") Then
                If String.Compare(iniDictionary(sectionHeading)("filename").Trim(), TBFilename.Text.Trim(), True) <> 0 Then
                    iniDictionary(sectionHeading)("filename") = TBFilename.Text.Trim()
                    bSaveNeeded = True
                End If
            Else
                iniDictionary(sectionHeading).Add("filename", TBFilename.Text.Trim())
                bSaveNeeded = True
            End If

            ' The optional value is stored only while its field is visible; otherwise any stored
            ' value is left alone.
            If TBOptionalValue.Visible Then
                If iniDictionary(sectionHeading).ContainsKey("optional") Then
                    If String.Compare(iniDictionary(sectionHeading)("optional").Trim(), TBOptionalValue.Text.Trim(), True) <> 0 Then
                        iniDictionary(sectionHeading)("optional") = TBOptionalValue.Text.Trim()
                        bSaveNeeded = True
                    End If
                Else
                    iniDictionary(sectionHeading).Add("optional", TBOptionalValue.Text.Trim())
                    bSaveNeeded = True
                End If
            End If
        Else
            ' With no section yet, a new one is created holding all the current values.
            iniDictionary.Add(sectionHeading, New Dictionary(Of String, String))
            iniDictionary(sectionHeading).Add("folder", TBOutputFolder.Text.Trim())
            iniDictionary(sectionHeading).Add("filename", TBFilename.Text.Trim())
            If TBOptionalValue.Visible Then iniDictionary(sectionHeading).Add("optional", TBOptionalValue.Text.Trim())
            bSaveNeeded = True
        End If

        ' The whole dictionary is rewritten, including sections this form never reads.
        If bSaveNeeded Then Support.INI_SharedFileHander.WriteINIDictionary(EtlSharedClass.ConfigurationFilePath, iniDictionary)
    End Sub

    ''' <summary>
    ''' Clears the folder and filename, reloads them from the selected region's section, then hides
    ''' the optional field.
    ''' </summary>
    Private Sub LoadUserConfig()
        TBFilename.Text = ""
        TBOutputFolder.Text = ""

        ' Reads settings here because Load sets isLoadCompleted to True just before calling this
        ' method.
        UpdateScreenOnRegionChange()

        Dim instKey As String = EtlSharedClass.InstallmentKey

        ' Hiding the field makes BtnStartClick skip the optional check and SaveUserConfigInfo skip
        ' the optional value.
        HideOptionalField()

    End Sub

    ''' <summary>
    ''' Fills the folder, filename and optional boxes from the settings section for the selected
    ''' region.
    ''' </summary>
    Private Sub UpdateScreenOnRegionChange()
        ' Skipped until Load has filled the region list and set the flag.
        If isLoadCompleted Then
            Dim sectionHeading As String

            ' The section is chosen exactly as in SaveUserConfigInfo. The two must stay in step,
            ' or saved values would not come back.
            If (String.Compare(EtlSharedClass.InstallmentKey, "152-970-0032", True) = 0) Then
                sectionHeading = "[PayrollRegionNORMETO]"
            Else
                Dim regionStr As String = CType(CbxRegions.SelectedItem, ComboBoxItem).Value
                sectionHeading = $"[PayrollRegion{regionStr}]"
            End If

            ' Clearing first means a region without saved values shows empty boxes, not the
            ' previous region's values.
            TBFilename.Text = ""
            TBOutputFolder.Text = ""
            TBOptionalValue.Text = ""

            ' Values come from the in-memory dictionary, so settings saved earlier in this session
            ' reload without reading the file again.
            TBOutputFolder.Text = Support.INI_SharedFileHander.RetrieveBaseValue(sectionHeading, "folder", iniDictionary)
            TBFilename.Text = Support.INI_SharedFileHander.RetrieveBaseValue(sectionHeading, "filename", iniDictionary)
            TBOptionalValue.Text = Support.INI_SharedFileHander.RetrieveBaseValue(sectionHeading, "optional", iniDictionary)

        End If
    End Sub

    ''' <summary>
    ''' Hides the optional caption and box, then moves the folder and filename controls up into the
    ''' space left. The coordinates must match the designer layout.
    ''' </summary>
    Private Sub HideOptionalField()
        LblOptionalCaption.Visible = False
        TBOptionalValue.Visible = False
        LblOutputFolder.Location = New Point(11, 84)
        TBOutputFolder.Location = New Point(12, 99)
        BtnFolders.Location = New Point(461, 98)
        LblFileName.Location = New Point(11, 125)
        TBFilename.Location = New Point(12, 140)

    End Sub

    ''' <summary>
    ''' Fills the region combo and selects its first item, which raises SelectedIndexChanged and so
    ''' builds the period list.
    ''' </summary>
    Private Sub SetupCbxRegions()
        ' Restriction applies only when a license is required and the restricted list has at least
        ' one entry.
        Dim allowRestrictedRegions As Boolean = Data.Collections.Regions.LicenseRequired
        If Data.Collections.Regions.RestrictedRegionsList Is Nothing OrElse Data.Collections.Regions.RestrictedRegionsList.Count = 0 Then
            allowRestrictedRegions = False
        End If

        ' For this installation key the combo gets one combined item whose Value is the
        ' calregioncode setting. Exit Sub then skips the normal region list.
        If (String.Compare(EtlSharedClass.InstallmentKey, "152-970-0032", True) = 0) Then
            Dim calCode As String = INI_SharedFileHander.RetrieveBaseValue("[PayrollRegionNORMETO]", "calregioncode", iniDictionary)
            CbxRegions.Items.Add(New ComboBoxItem("All NORMETO Regions", calCode))
            Application.DoEvents()
            ' Selecting the item raises SelectedIndexChanged, just as the normal path does.
            CbxRegions.SelectedIndex = 0
            Exit Sub
        End If


        For Each keyValuePair As KeyValuePair(Of String, Data.RegionBriefInfo) In EtlSharedClass.RegionInfoDictionaryByCode

            ' The "Master" and "sys" entries are skipped, matched without regard to case.
            If String.Compare(keyValuePair.Key, "Master", True) = 0 OrElse String.Compare(keyValuePair.Key, "sys", True) = 0 Then Continue For

            ' With restriction on, only regions whose lowercased code is in the restricted list
            ' are added, so the list must hold lowercase codes. Each item shows the region name
            ' and carries the dictionary key as its Value.
            If Not allowRestrictedRegions OrElse CorporateV10.Data.Collections.Regions.RestrictedRegionsList.Contains(keyValuePair.Value.RegionCode.ToLower()) Then
                CbxRegions.Items.Add(New ComboBoxItem(keyValuePair.Value.RegionName, keyValuePair.Key))
            End If
        Next

        ' If no region was added, nothing is selected, no change event fires and the period list
        ' stays empty.
        If CbxRegions.Items.Count > 0 Then
            CbxRegions.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the period list for the selected region and selects its third entry.
    ''' </summary>
    Public Sub SetupCbsPeriodEndingDate()
        CbxPeriodEndingDate.Items.Clear()

        Dim regionCode As String = CType(CbxRegions.SelectedItem, ComboBoxItem).Value
        Dim regionId As Integer
        ' A region code not in the dictionary throws. The caller's handler then reports it.
        If EtlSharedClass.RegionInfoDictionaryByCode.ContainsKey(regionCode) Then
            regionId = EtlSharedClass.RegionInfoDictionaryByCode(regionCode).RegionId
        Else
            Throw New Exception("Region Code is not in region dictionary. Therefore a payroll calender could not be setup.")
        End If

        ' Each returned string holds a start and an end separated by "|".
        Dim periodList As List(Of String) = Data.PayPeriodHelper.FindSixPayPeriod(regionId, Today)
        Dim item As ComboBoxItem
        For Each pPeriod As String In periodList
            ' The text after the first "|" becomes the display Text and the text before it becomes
            ' the Value. For example, "S|E" displays E and carries S.
            item = New ComboBoxItem(pPeriod.Substring(pPeriod.IndexOf("|", StringComparison.Ordinal) + 1),
                                    pPeriod.Substring(0, pPeriod.IndexOf("|", StringComparison.Ordinal)))
            CbxPeriodEndingDate.Items.Add(item)
        Next

        ' Index 2 selects the third period, so the list must hold at least three entries.
        CbxPeriodEndingDate.SelectedIndex = 2
    End Sub

    ''' <summary>
    ''' Lets the user replace the period list with one custom start and end date.
    ''' </summary>
    Private Sub BtnDate_Click(sender As Object, e As EventArgs) Handles BtnDate.Click
        Using bDialog As New FrmDateRange
            ' The pickers start from the current selection: Value as the start and Text as the
            ' end.
            Dim ComboBoxItem As ComboBoxItem = DirectCast(CbxPeriodEndingDate.SelectedItem, ComboBoxItem)
            bDialog.DTPStart.Value = Date.Parse(ComboBoxItem.Value)
            bDialog.DTPEnd.Value = Date.Parse(ComboBoxItem.Text)

            ' Only a Yes result applies the range. Any other result rebuilds the standard list,
            ' which also drops an earlier custom range.
            If bDialog.ShowDialog(Me) = DialogResult.Yes Then
                CbxPeriodEndingDate.Items.Clear()
                ' The new item uses the same layout as the standard ones, Text for the end and
                ' Value for the start. The "dd MMM yyyy" text is parsed back with Date.Parse in
                ' ExecuteExtract.
                Dim Item As New ComboBoxItem(bDialog.DTPEnd.Value.ToString("dd MMM yyyy"), bDialog.DTPStart.Value.ToString("dd MMM yyyy"))
                CbxPeriodEndingDate.Items.Add(Item)
                CbxPeriodEndingDate.SelectedIndex = 0
            Else
                SetupCbsPeriodEndingDate()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' When school groups are set up and the adp2, adp3 or adp4 handler is configured, replaces the
    ''' region picker with a group picker.
    ''' </summary>
    Private Sub SchoolGroups()
        If iniDictionary.ContainsKey("[SchoolGroups]") Then
            If iniDictionary.ContainsKey("[Options]") Then
                ' The prname value is lowercased before it is compared, so any casing of the three
                ' names qualifies.
                If iniDictionary("[Options]").ContainsKey("prname") AndAlso (iniDictionary("[Options]")("prname").ToLower() = "adp2" Or iniDictionary("[Options]")("prname").ToLower() = "adp3" Or iniDictionary("[Options]")("prname").ToLower() = "adp4") Then
                    CbxSchoolGroups.Items.Clear()
                    Dim groups As Dictionary(Of String, String) = iniDictionary("[SchoolGroups]")
                    For Each item As KeyValuePair(Of String, String) In groups

                        ' Keys starting with ";" are skipped, so commented-out lines in the
                        ' section never appear.
                        If Not item.Key.StartsWith(";") Then
                            ' Each item shows the key and carries the value, which is what reaches
                            ' schoolGroup.
                            Dim schoolByGroup As New ComboBoxItem(item.Key, item.Value)
                            CbxSchoolGroups.Items.Add(schoolByGroup)

                        End If

                    Next

                    ' The groups combo takes the hidden region combo's place. The region combo
                    ' keeps its selection, and ExecuteExtract still takes the region ID from it.
                    If CbxSchoolGroups.Items.Count > 0 Then
                        CbxSchoolGroups.SelectedIndex = 0
                        CbxRegions.Visible = False
                        Label1.Text = "Groups"
                        CbxSchoolGroups.Visible = True
                        CbxSchoolGroups.Size = New Size(330, 22)
                        CbxSchoolGroups.Location = New Point(12, 58)
                        ' Stores the first group's value so that a run with no further selection
                        ' still passes a group.
                        schoolGroup = CType(CbxSchoolGroups.SelectedItem, ComboBoxItem).Value
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub CbxSchoolGroups_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxSchoolGroups.SelectedIndexChanged
        ' Keeps schoolGroup matched to the visible choice, so ExecuteExtract gets the group shown
        ' when Start is pressed.
        schoolGroup = CType(CbxSchoolGroups.SelectedItem, ComboBoxItem).Value
    End Sub

End Class
End Namespace
