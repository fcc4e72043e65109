' This is the main window of the application. At startup it claims a single-user lock kept in a
' default-options record, finds the configuration file, reads the installment key and license, and
' fills a list of extract types. Choosing an item opens the matching ETL dialog modally, then may
' offer to save the configuration to the database. State is shared through EtlSharedClass, which
' the constructor, Load handler, support routines and screen-lock message handling all read and
' write. Load claims the lock before anything else. FormClosing releases it only while
' ownsCorpOrgLock is set, and the screen-lock messages release and reclaim it.
Imports System.IO
Imports LockScreenHelper
Imports CorporateV10.ETLForms
Imports CorporateV10.BusinessLayer
Imports CorporateV10.Support
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections

Friend NotInheritable Class FrmCorporateV10Main
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The outer Try closes the form if setup fails. The inner Try makes any failure while
        ' reading the configuration date fall back to today instead of aborting startup.
        Try
            Try
                ' With no configuration table, saving and restoring are hidden. Setting
                ' LastConfigDate to Today makes the 180-day check in BtnNext_Click see 0 days, so
                ' no save prompt appears.
                If Not EtlSharedClass.DoesCorpOrgConfigTableExist() Then
                    ToolStripMenuItemSaveConfig.Visible = False
                    ToolStripMenuItemRestore.Visible = False
                    EtlSharedClass.LastConfigDate = Today
                Else
                    EtlSharedClass.LastConfigDate = EtlSharedClass.GetMostRecentDate()
                End If

            Catch ex As Exception
                EtlSharedClass.LastConfigDate = Today
            End Try

            Size = New Size(391, 321)
        Catch ex As Exception
            ExceptionHelper.DisplayException("Startup Aborted", ex, Name, "New")
            Me.Close()

        End Try
    End Sub

    ''' <summary>
    ''' Releases the single-user lock on every close while this window holds it, including closes
    ''' after startup errors.
    ''' </summary>
    Private Sub FrmCorporateV10Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        If ownsCorpOrgLock Then ClearCorpOrgStatus()


    End Sub
    ''' <summary>
    ''' The order matters here. The lock is claimed first, then the configuration path is found,
    ''' which LoadList needs. The installment key is settled before LoadList and the license check
    ''' use it.
    ''' </summary>
    Private Sub FrmDriver_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' If the lock is held elsewhere or the status key is missing, the form closes without
            ' setting ownsCorpOrgLock, so FormClosing leaves the stored status untouched.
            If IsCorpOrgInUse() Then
                Close()
                Return
            End If
            ' IsCorpOrgInUse has already written this user's id and time. From here on, any
            ' exception that closes the form still clears the lock through FormClosing.
            ownsCorpOrgLock = True

            SetSharedConfigurationPath()

            Dim myApplicationInfo As ApplicationServices.AssemblyInfo = My.Application.Info
            lblVersion.Text = String.Format("Version {0}", myApplicationInfo.Version.Revision)

            FormHelper.SetupFormHelp(Me)

            Application.DoEvents()

            ' The three export ids start as copies of the installment key. The test file below
            ' replaces only InstallmentKey, not these copies.
            EtlSharedClass.InstallmentKey = TNGInstallmentInfo.GetInstallmentID()
            EtlSharedClass.PayrollExportID = EtlSharedClass.InstallmentKey
            EtlSharedClass.GeneralLedgerExportID = EtlSharedClass.InstallmentKey
            EtlSharedClass.OperationsExportID = EtlSharedClass.InstallmentKey

            ' The key must be 12 characters after trimming. This exception's message matches
            ' neither case in the ArgumentException handler, so it is shown with an empty
            ' explanation.
            If EtlSharedClass.InstallmentKey.Trim.Length <> 12 Then _
                Throw New System.ArgumentException("Unable to obtain valid Installment ID")

            ' If v10Test.txt sits beside the executable, each line not starting with ";" replaces
            ' InstallmentKey with its first 12 characters. The last such line wins, and the length
            ' check above is not repeated for it.
            Dim testFileName As String = String.Format("{0}\v10Test.txt", My.Application.Info.DirectoryPath)
            If File.Exists(testFileName) Then
                Dim line As String
                Using sr As StreamReader = New StreamReader(testFileName)
                    While sr.Peek() <> -1
                        line = sr.ReadLine()
                        If Not line.Trim.StartsWith(";") Then
                            EtlSharedClass.InstallmentKey = line.Trim.Substring(0, 12)
                        End If
                    End While
                End Using
            End If

            LoadList()

            EtlSharedClass.LoadCenterNameOnStartup()

            ' The comparison is case-sensitive. A mismatch throws an ArgumentException whose
            ' message the handler below matches by its start.
            If Regions.LicenseRequired Then
                Dim licenseWantsThisKey As String = Regions.LoadRestrictedRegionsList()
                If String.Compare(licenseWantsThisKey, EtlSharedClass.InstallmentKey) <> 0 Then Throw New System.ArgumentException("License InstallmentID Mismatch")
            End If

            LblLicensedTo.Text = EtlSharedClass.CenterName
            LblKey.Text = "Installation Key: " & EtlSharedClass.InstallmentKey
            If EtlSharedClass.IsDemo Then LblIsLicensed.Text = "Unlicensed Corporate Organizer"

            ' Region summaries are cached twice, once keyed by code and once by region id, for use
            ' by other forms through EtlSharedClass.
            EtlSharedClass.RegionInfoDictionaryByCode = Regions.LoadBriefInfoAllRegionsDictionaryWithCodeAsKey
            EtlSharedClass.RegionInfoDictionaryById = Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey

            ListAvailableItems.Focus()

        Catch ex As AccessViolationException
            ' SetSharedConfigurationPath throws this exception type when the configuration file is
            ' missing, so that case lands here with its own message.
            ExceptionHelper.DisplayException("Startup Error", ex, Name, "Load")
            Me.Close()

        Catch ex As Net.Sockets.SocketException
            ' A SocketException is reported as a missing configuration file under the Program
            ' Files Zalnevel\Client folder. Finally appends that folder whichever way the root path
            ' was found.
            Dim sPath As String = String.Empty
            Try
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            Catch
                sPath = String.Format("{0}\Program Files", IO.Path.GetPathRoot(Environment.SystemDirectory))
            Finally
                sPath = Path.Combine(sPath, "Zalnevel\Client")
            End Try
            Dim errMsg = String.Format("Unable to locate the Zalnevel configuration file which is normally located in the '{0}' folder.", sPath)
            ExceptionHelper.DisplayException("Startup Error", ex, Name, "Load", errMsg)
            Me.Close()

        Catch ex As ArgumentException
            Dim whatIsHappeing As String = String.Empty

            ' Select Case True runs the first Case whose condition is true. Any other message
            ' leaves the explanation empty.
            Select Case True
                Case ex.Message.StartsWith("No File")
                    whatIsHappeing = "The required License.V10 file is missing.  Unable to continue."
                Case ex.Message.StartsWith("License InstallmentID Mismatch")
                    whatIsHappeing = "License.V10 installment Key does not match the Zalnevel Installment Key.  Unable to continue. "
            End Select
            ExceptionHelper.DisplayException("Startup Error", ex, Name, "Load", whatIsHappeing)

            Me.Close()

        Catch ex As Exception
            Dim whatIsHappeing As String
            ' A failure whose message mentions "decrypting data" is reported as an invalid
            ' License.V10 file. Everything else is reported as unexpected.
            If ex.Message.Contains("decrypting data") Then
                whatIsHappeing = "Startup Error: The License.V10 file is not valid."
            Else
                whatIsHappeing = "Unexpected Startup Error"
            End If
            ExceptionHelper.DisplayException("Startup Error", ex, Name, "Load", whatIsHappeing)

            Me.Close()

        End Try
    End Sub

    Private Sub BtnExit_Click(sender As Object, e As EventArgs) Handles BtnExit.Click
        Me.Close()
    End Sub
    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click
        ' The item's Value holds the numeric UsageContent that LoadList stored. It is parsed back
        ' and converted to the enum.
        Dim cbItem As ComboBoxItem = DirectCast(ListAvailableItems.SelectedItem, ComboBoxItem)
        Try
            ' The configuration file is checked again on every click, not only at startup.
            If Not File.Exists(EtlSharedClass.ConfigurationFilePath) Then
                Throw New IOException(String.Format("{0} does not exist.{1}The CorporateV10.txt File must exist in order to continue. ", EtlSharedClass.ConfigurationFilePath, Environment.NewLine))
            End If

            Dim uc As UsageContent = Integer.Parse(cbItem.Value)

            ' Each case opens its dialog modally and disposes it afterwards. A value matching no
            ' case opens nothing, but the save check below still runs.
            Select Case uc
                Case UsageContent.Payroll
                    Using ep As FrmGenericEtlPayroll = New FrmGenericEtlPayroll(uc)
                        ep.ShowDialog()
                    End Using

                Case UsageContent.General_Ledger
                    Using ep As FrmGenericEtlGeneralLedger = New FrmGenericEtlGeneralLedger(uc)
                        ep.ShowDialog()
                    End Using

                Case UsageContent.Operations
                    Using ep As FrmGenericEtlOperations = New FrmGenericEtlOperations(uc)
                        ep.ShowDialog()
                    End Using

                Case UsageContent.Accounts_Payable
                    Using ep As FrmGenericEtlAccountPayable = New FrmGenericEtlAccountPayable(uc)
                        ep.ShowDialog()
                    End Using

            End Select

            ' This counts days. Math.Abs makes a future date count as well. For example, a
            ' LastConfigDate 200 days away gives 200 > 180, so the prompt appears unless the
            ' current configuration is already stored.
            Dim monthsBack As Long = DateDiff(DateInterval.Day, EtlSharedClass.LastConfigDate, Now.Date)
            If Math.Abs(monthsBack) > 180 AndAlso Not EtlSharedClass.IsCurrentConfigurationAlreadyInDatabase() Then
                Dim msg As String
                ' A LastConfigDate in year 1900 is taken to mean nothing has ever been saved.
                If EtlSharedClass.LastConfigDate.Year = 1900 Then
                    msg = String.Format("You do not have a configuration saved in the database. {0}Would you like to store your current configuration now?", Environment.NewLine)
                Else
                    msg = String.Format("You have not save a configuration to the database since  {0} {1}.{2}Would you like to store your current configuration now?", _
                                        EtlSharedClass.LastConfigDate.ToShortDateString, EtlSharedClass.LastConfigDate.ToShortTimeString, Environment.NewLine)
                End If
                ' Yes runs the same handler as the Save menu item. No resets LastConfigDate in
                ' memory only, which silences the prompt for the rest of this session.
                If MessageBox.Show(Me, msg, "Configuration", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                    ToolStripMenuItemSaveConfig_Click(Nothing, Nothing)
                Else
                    EtlSharedClass.LastConfigDate = Date.Today
                End If
            End If

        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Name, "BtnNext_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Enter in the list acts like the Next button, and so does a double-click (below).
    ''' </summary>
    Private Sub ListAvailableItems_KeyDown(sender As Object, e As KeyEventArgs) Handles ListAvailableItems.KeyDown
        If e.KeyCode = Keys.Enter Then btnNext.PerformClick()
    End Sub
    Private Sub ListAvailableItems_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ListAvailableItems.MouseDoubleClick
        BtnNext.PerformClick()
    End Sub
    Private Sub ToolStripMenuItemEdit_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemEdit.Click
        Try
            Using p As New Process
                ' The path is quoted so spaces survive. Disposing the Process object releases only
                ' this handle, and Notepad keeps running.
                p.StartInfo = New ProcessStartInfo("notepad.exe", """" & EtlSharedClass.ConfigurationFilePath & """")
                p.Start()
            End Using

        Catch ex As Exception
            ExceptionHelper.DisplayException("Edit Configuration", ex, Name, "ToolStripMenuItemEdit_Click")

        End Try
    End Sub
    Private Sub ToolStripMenuItemSaveConfig_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemSaveConfig.Click
        Try
            Using f As New FrmBackupConfiguration
                f.ShowDialog()
            End Using
        Catch ex As Exception
            ExceptionHelper.DisplayException("Save Configuration", ex, Name, "ToolStripMenuItemSaveConfig_Click")
        End Try
    End Sub
    Private Sub ToolStripMenuItemRestore_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemRestore.Click
        Try
            Using f As New FrmRestoreConfiguration
                ' The form is shown only if it was not already disposed during construction.
                If f.IsDisposed = False Then f.ShowDialog()
            End Using
        Catch ex As Exception
            ExceptionHelper.DisplayException("Restore Configuration", ex, Name, "ToolStripMenuItemRestore_Click")
        End Try
    End Sub
    Private Sub ToolStripMenuItemOperationsUserDefindFields_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemOperationsUserDefindFields.Click
        Try
            Using f As New FrmUDF
                f.ShowDialog()
            End Using
        Catch ex As Exception
            ExceptionHelper.DisplayException("User Defined Fields Setup", ex, Name, "ToolStripMenuItemOperationsUserDefindFields_Click")
        End Try

    End Sub

#Region "Support Routines"
    ''' <summary>
    ''' Returning True tells the caller to stop. A stored value that is blank or "open" (any case)
    ''' counts as free. A value "user|time" held by another user blocks unless the time is more than
    ''' 24 hours old. This user's own value, or a value with a "|" that does not split into exactly
    ''' two parts, falls through and is re-stamped.
    ''' </summary>
    Private Shared Function IsCorpOrgInUse() As Boolean
        EtlSharedClass.CorpOrgUserAndTimeStamp = OptionsDefault.LoadDefaultOption_ByDescription("CorpOrgStatus")

        If EtlSharedClass.CorpOrgUserAndTimeStamp Is Nothing Then
            MessageBox.Show("The Corporate Organizer Status Key is missing from the Default Options Table.  Process cannot continue.", _
                            "Corporate Organizer Status Key",
                            MessageBoxButtons.OK, MessageBoxIcon.Stop)
            ' A missing status record counts as in use, so the form closes rather than running
            ' without a lock.
            Return True

        ElseIf EtlSharedClass.CorpOrgUserAndTimeStamp.ValueData.Trim.Length <> 0 AndAlso
               String.Compare(EtlSharedClass.CorpOrgUserAndTimeStamp.ValueData, "open", True) <> 0 AndAlso
               EtlSharedClass.CorpOrgUserAndTimeStamp.ValueData.Contains("|") Then

            ' The value is expected to be exactly two fields, for example "17|" followed by a
            ' timestamp.
            Dim strSplit() As String = (EtlSharedClass.CorpOrgUserAndTimeStamp.ValueData.Trim.Split(("|")))
            If strSplit.Length = 2 Then
                Dim oldUser As String = strSplit(0)
                Dim oldDtm As String = strSplit(1)

                Dim timeStamp As Date
                Dim elapsed As TimeSpan = New TimeSpan()
                If IsDate(oldDtm) Then
                    timeStamp = DateTime.Parse(oldDtm)
                    elapsed = DateTime.Now.Subtract(timeStamp)
                    ' A stale lock is taken over. For example, a stamp 30 hours old gives
                    ' TotalHours 30 > 24, so this user's id and the current time are written and
                    ' False is returned.
                    If elapsed.TotalHours > 24 Then
                        EtlSharedClass.CorpOrgUserAndTimeStamp.UpdateDefaultCorpOrgStatus(String.Format("{0}|{1}", EtlSharedClass.UserId, Now.ToString))
                        Return False
                    End If
                End If


                ' A lock held by this same user id is not a conflict; it falls through and is
                ' re-stamped below.
                If String.Compare(oldUser.Trim, EtlSharedClass.UserId.ToString.Trim) <> 0 Then

                    Dim user As String = "Unknown"
                    ' A non-numeric stored user shows as "Unknown", as does a loaded user with a
                    ' blank name.
                    If IsNumeric(oldUser.Trim) Then
                        Dim cmpUser As ZalneVelUser = ZalneVelUser.Load(CInt(oldUser.Trim))
                        If cmpUser.Name.Trim.Length > 0 Then user = cmpUser.Name
                    End If

                    Dim msg As String
                    If IsDate(oldDtm) Then
                        ' Only the Hours, Minutes and Seconds parts are shown, which covers this
                        ' case because stale locks were handled above. For example, 2h 5m 9s shows
                        ' as "02:05:09".
                        msg = String.Format("{0} locked this screen {1:00}:{2:00}:{3:00} ago", user, elapsed.Hours, elapsed.Minutes, elapsed.Seconds)
                    Else
                        msg = String.Format("{0} locked this screen.", user)
                    End If
                    MessageBox.Show(msg, "Corporate Organizer Locked", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return True
                End If
            End If
        End If

        ' Reached when the lock is free, malformed or already ours. It claims the lock as
        ' "userId|now".
        EtlSharedClass.CorpOrgUserAndTimeStamp.UpdateDefaultCorpOrgStatus(String.Format("{0}|{1}", EtlSharedClass.UserId, Now.ToString))
        Return False
    End Function
    ''' <summary>
    ''' The method reads CorporateV10.txt beside the executable. Inside a [ConfigLocation] section,
    ''' the first line starting with "path" supplies the real path after "=". For example, "Path =
    ''' D:\conf\x.txt" gives D:\conf\x.txt. A following "[" header ends the search. Without that
    ''' section, CorporateV10.txt itself becomes the configuration path.
    ''' </summary>
    Private Shared Sub SetSharedConfigurationPath()
        Dim confFile As String = String.Format("{0}\CorporateV10.txt", My.Application.Info.DirectoryPath)
        If Not File.Exists(confFile) Then _
            Throw New System.AccessViolationException(String.Format("{0} does not exist{1}This CorporateV10.txt file must exist in order to continue. ", confFile, Environment.NewLine))

        Dim line As String

        Dim foundPath As Boolean = False
        Using sr As StreamReader = New StreamReader(confFile)
            While sr.Peek() <> -1 AndAlso Not foundPath
                line = sr.ReadLine()

                If String.Compare(line.Trim, "[ConfigLocation]", True) = 0 Then
                    Do While sr.Peek <> -1
                        line = sr.ReadLine()

                        If line.ToLower.Trim.StartsWith("path") Then
                            ' With no "=" on the line, IndexOf returns -1, so the whole trimmed
                            ' line is used.
                            confFile = line.Substring(line.IndexOf("=", StringComparison.Ordinal) + 1).Trim
                            foundPath = True
                            Exit Do
                        End If
                        If line.Trim.StartsWith("[") Then
                            foundPath = True
                            Exit Do

                        End If
                    Loop
                End If
            End While
        End Using
        EtlSharedClass.ConfigurationFilePath = confFile
        ' Both missing-file cases throw AccessViolationException, which Load reports as a startup
        ' error.
        If Not File.Exists(EtlSharedClass.ConfigurationFilePath) Then _
            Throw New System.AccessViolationException(String.Format("{0} does not exist{1}This CorporateV10.txt file must exist in order to continue. ", EtlSharedClass.ConfigurationFilePath, Environment.NewLine))

    End Sub
    ''' <summary>
    ''' The status is set to "open" both in memory and in the stored record, which IsCorpOrgInUse
    ''' treats as free.
    ''' </summary>
    Private Shared Sub ClearCorpOrgStatus()
        EtlSharedClass.CorpOrgUserAndTimeStamp.ValueData = "open"
        EtlSharedClass.CorpOrgUserAndTimeStamp.UpdateDefaultCorpOrgStatus("open")
    End Sub
    ''' <summary>
    ''' The method builds the list of extracts. A prname or glname of "skip" in the [Options]
    ''' section hides that item. Any other value is replaced by the installment key, which then
    ''' hides the item if it appears in the listed sets. Operations is always added, and Accounts
    ''' Payable only for one key. The label shows the total, for example "3 Items Available".
    ''' </summary>
    Private Sub LoadList()
        Dim prExport As String = EtlSharedClass.InstallmentKey
        Dim glExport As String = EtlSharedClass.InstallmentKey

        iniDictionary = INI_SharedFileHander.LoadINIDictionary(EtlSharedClass.ConfigurationFilePath)

        ' Section keys are looked up including their brackets.
        If iniDictionary.ContainsKey("[Options]") AndAlso iniDictionary("[Options]").ContainsKey("prname") Then
            prExport = iniDictionary("[Options]").Item("prname").ToLower
            If prExport <> "skip" Then
                prExport = EtlSharedClass.InstallmentKey
            End If
        End If

        If iniDictionary.ContainsKey("[Options]") AndAlso iniDictionary("[Options]").ContainsKey("glname") Then
            glExport = iniDictionary("[Options]").Item("glname").ToLower
            If glExport <> "skip" Then
                glExport = EtlSharedClass.InstallmentKey
            End If
        End If

        Select Case prExport
            Case "129-270-0053", "129-710-0026", "310-741-6527", "825-871-9313", "618-031-3785", "813-410-3307", "skip"
            Case Else
                ListAvailableItems.Items.Add(New ComboBoxItem(UsageContent.Payroll.ToString, UsageContent.Payroll))
        End Select

        Select Case glExport
            Case "129-270-0053", "310-741-6527", "825-871-9313", "618-031-3785", "813-410-3307", "skip"
            Case Else
                ' Underscores in the enum name are shown as spaces, so General_Ledger appears as
                ' "General Ledger".
                ListAvailableItems.Items.Add(New ComboBoxItem(Replace(UsageContent.General_Ledger.ToString, "_", " "), UsageContent.General_Ledger))
        End Select

        ListAvailableItems.Items.Add(New ComboBoxItem(UsageContent.Operations.ToString, UsageContent.Operations))

        Select Case EtlSharedClass.InstallmentKey
            Case "152-970-0032"
                ListAvailableItems.Items.Add(New ComboBoxItem(Replace(UsageContent.Accounts_Payable.ToString, "_", " "), UsageContent.Accounts_Payable))
        End Select

        LblExtractsAvailable.Text = String.Format("{0} Items Available", ListAvailableItems.Items.Count())

        Application.DoEvents()
        ' Operations is always added, so index 0 always exists.
        ListAvailableItems.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Maps each configuration-file section name to its key/value pairs. LoadList fills it.
    ''' </summary>
    Dim iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' True only while this window has written its own stamp to the status record. It decides
    ''' whether FormClosing clears it.
    ''' </summary>
    Private ownsCorpOrgLock As Boolean
#End Region

#Region "Screen Lock"
    ''' <summary>
    ''' Guards LockExtra so a repeated lock message does not open a second splash.
    ''' </summary>
    Private isLocked As Boolean
    Private maxSize As Size = New Size()
    Private _formLoop As FormIterate
    Private lockScreen As LockSplash = Nothing

    ''' <summary>
    ''' Two custom messages are handled and not passed on. On 33360 open forms are repositioned, the
    ''' single-user lock is released, and the lock splash is shown. On 34640 the splash is closed,
    ''' form positions are restored, and the lock is reclaimed if still free.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = 33360 Then
            If _formLoop Is Nothing Then _
                _formLoop = New FormIterate(Name)

            ' The size returned here is handed to LockSplash when it opens.
            maxSize = _formLoop.RepositionOpenForms()

            Try
                ClearCorpOrgStatus()
                ownsCorpOrgLock = False
            Catch
                ' ignored 
            End Try

            ' Invoke runs LockExtra on the UI thread. Its ShowDialog keeps a modal loop running,
            ' and that loop still dispatches the unlock message to this procedure.
            Invoke(New MethodInvoker(AddressOf LockExtra))
            Return
        End If

        If m.Msg = 34640 Then
            If _
                lockScreen IsNot _
                    Nothing Then
                lockScreen.Close()
                lockScreen.Dispose()
                lockScreen = Nothing
                isLocked = False
            End If

            ' Puts back the positions that RepositionOpenForms changed.
            _formLoop.RestoreOpenFormPositions()

            Try
                ' If another user took the lock while the screen was locked, IsCorpOrgInUse shows
                ' the lock message and returns True. The flag then stays False, so closing will
                ' not clear that user's lock.
                ownsCorpOrgLock = Not IsCorpOrgInUse()
            Catch
                ' ignored 
            End Try
            Return
        End If

        MyBase.WndProc(m)
    End Sub

    Private Sub LockExtra()
        If isLocked Then _
            Return

        isLocked = True
        lockScreen = New LockSplash(Me, maxSize)
        lockScreen.ShowDialog(Me)
    End Sub

#End Region

End Class
