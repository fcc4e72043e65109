''' <summary>
''' A Windows Forms dialog that exports accounts-payable vendor payments for one school or all
''' schools, over a chosen period, into one semicolon-delimited .del file per school plus a combined
''' Results.txt log. It can also run a vendor-update stored procedure and unreconcile the payments
''' in a period. Load fills the school list, then sets _isSchoolLoadCompleted, then loads the INI
''' settings into _iniDictionary. Only after that do school changes refresh the output folder and
''' the period list. The period combo stores each period's start date in Value and its end date in
''' Text, and the extract and unreconcile handlers parse the dates back from there. A successful
''' extract saves the chosen folder back into the INI under that school's section.
''' </summary>
Friend NotInheritable Class FrmGenericEtlAccountPayable
    ''' <summary>
    ''' Used only to build the window title in the constructor.
    ''' </summary>
    Private ReadOnly _targetUsage As Support.UsageContent
    ''' <summary>
    ''' INI content keyed by bracketed section header, such as "[APSchoolMaster]", and then by
    ''' setting name. LoadUserConfig replaces it, and SaveUserConfigInfo changes it and writes all
    ''' of it back to the configuration file.
    ''' </summary>
    Private _iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Stays False while the school combo is filled. Setting SelectedIndex in SetupCBX_Schools
    ''' raises SelectedIndexChanged before the INI is loaded, so both refresh methods return early
    ''' until this is True.
    ''' </summary>
    Private _isSchoolLoadCompleted As Boolean


#Region " Form "

    Public Sub New(usage As Support.UsageContent)
        _targetUsage = usage
        InitializeComponent()
        Size = New Size(494, 263)
        ' Underscores in the usage value become spaces, so a value such as A_B shows as "A B".
        Me.Text = Replace(_targetUsage.ToString, "_", " ")
        LblCenterName.Text = BusinessLayer.EtlSharedClass.CenterName
    End Sub

    Private Sub FrmGenericEtlAccountPayable_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            Me.Cursor = Cursors.WaitCursor
            ' The order matters: schools first, then the flag, then the config. Reversing it would
            ' let the refresh methods read an empty dictionary or a null selection.
            SetupCBX_Schools()
            _isSchoolLoadCompleted = True
            ' Lets the form paint before the configuration file is read.
            Application.DoEvents()
            LoadUserConfig()

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            Support.ExceptionHelper.DisplayException("Loading Error", ex, Me.Name, "Load", "", False)
            ' Any failure during loading closes the form, because it cannot work without schools
            ' or periods.
            Me.Close()

        Finally
            Me.Cursor = Cursors.Default

        End Try

    End Sub

#End Region


#Region " Control "

    Private Sub BtnPush_Click(sender As Object, e As EventArgs) Handles BtnPush.Click

        Try
            ' Button2 makes No the default, so pressing Enter cancels this update that affects all
            ' vendors.
            If (MessageBox.Show("Are you sure you want to update all Vendors?", "Push Vendors", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No) Then
                Return
            End If

            Me.Cursor = Cursors.WaitCursor
            ' Using disposes the data layer and its connection even when ExecuteNonQuery throws.
            Using dataLayer As New DataAccess.SqlDataAccessLayer
                dataLayer.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString, Nothing)
                ' Runs the stored procedure by name with no parameters. It is independent of the
                ' school and period selections.
                dataLayer.Query = "AP_MasterVendor_Custom_Create"
                dataLayer.ExecuteNonQuery()
            End Using
            Me.Cursor = Cursors.Default

            MessageBox.Show("The Vendors have been updated.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            Support.ExceptionHelper.DisplayException("Pushing Vendors Failed", ex, Me.Name, "BtnPush_Click", "", False)

        End Try

    End Sub

    Private Sub BtnStart_Click(sender As Object, e As EventArgs) Handles BtnStart.Click

        Try
            ' check for output folder
            If (TB_OutputFolder.Text.Trim.Length = 0) Then
                MessageBox.Show("Output Folder is required. Please enter the Output Folder.", "Missing Folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
                BtnFolders.Focus()
                Return
            End If

            ' ExecuteExtract has no Catch of its own, so its errors land in this handler after its
            ' Finally has re-enabled the controls.
            ExecuteExtract()

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            Support.ExceptionHelper.DisplayException("Error", ex, Me.Name, "BtnStart_Click", "", False)

        End Try

    End Sub

    ''' <summary>
    ''' Errors are displayed by the Catch, and Finally restores the controls.
    ''' </summary>
    Private Sub BtnUnreconcile_Click(sender As Object, e As EventArgs) Handles BtnUnreconcile.Click

        Try
            ' The school item's Value is the numeric id, with "0" for All Schools. The period item
            ' holds the start date in Value and the end date in Text, both written as "dd MMM
            ' yyyy" by SetupCbs_PeriodEndingDate.
            Dim schoolId = Integer.Parse(DirectCast(Cbx_Schools.SelectedItem, Support.ComboBoxItem).Value)
            Dim schoolName = DirectCast(Cbx_Schools.SelectedItem, Support.ComboBoxItem).Text
            Dim periodEndingItem = DirectCast(Cbx_PeriodEndingDate.SelectedItem, Support.ComboBoxItem)
            Dim startDate As DateTime = DateTime.Parse(periodEndingItem.Value)
            Dim endDate As DateTime = DateTime.Parse(periodEndingItem.Text)

            Dim str As String = String.Format("Are you sure you want to unreconcile AP Vender Items for '{0}' between {1} and {2}?", _
                                              schoolName, _
                                              startDate.ToShortDateString, _
                                              endDate.ToShortDateString)
            ' Button2 makes No the default.
            If MessageBox.Show(str, _
                               "Unmark Checks", _
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                               MessageBoxDefaultButton.Button2) = DialogResult.No Then
                Return
            End If

            ' Disables input so the user cannot start another action while the unreconcile call
            ' runs.
            Me.Cursor = Cursors.WaitCursor
            BtnExit.Enabled = False
            BtnStart.Enabled = False
            Cbx_PeriodEndingDate.Enabled = False
            Cbx_Schools.Enabled = False
            BtnFolders.Enabled = False
            Application.DoEvents()

            Data.Collections.APVendorPaymentCollections.UnreconcileVendorItems(schoolId, startDate, endDate)

            Me.Cursor = Cursors.Default
            str = String.Format("AP Vender Items for '{0}' between {1} and {2} have been successfully unreconcile", _
                                schoolName, _
                                startDate.ToShortDateString, _
                                endDate.ToShortDateString)
            MessageBox.Show(str, "Success ", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            Support.ExceptionHelper.DisplayException("Error", ex, Me.Name, "BtnUnreconcile_Click", "", False)

        Finally
            ' Also runs when the user answers No, because Return passes through Finally, so the
            ' controls are always re-enabled.
            Me.Cursor = Cursors.Default
            BtnExit.Enabled = True
            BtnStart.Enabled = True
            Cbx_PeriodEndingDate.Enabled = True
            Cbx_Schools.Enabled = True
            BtnFolders.Enabled = True
            BtnUnreconcile.Focus()
            Me.Cursor = Cursors.Default
            Application.DoEvents()

        End Try

    End Sub

    Private Sub Cbx_Schools_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cbx_Schools.SelectedIndexChanged

        Try
            ' The folder is refreshed before the period list. Both do nothing until loading has
            ' finished.
            UpdateScreenOnSchoolChange()
            SetupCbs_PeriodEndingDate()

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            Support.ExceptionHelper.DisplayException("Error", ex, Me.Name, "Cbx_Schools_SelectedIndexChanged", "", False)

        End Try

    End Sub

    Private Sub BtnFolders_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnFolders.Click

        Try
            Using fbDialog As New FolderBrowserDialog
                ' Starts browsing at the current folder if one is typed; otherwise starts at My
                ' Computer.
                If (TB_OutputFolder.Text.Trim.Length <> 0) Then
                    fbDialog.SelectedPath = TB_OutputFolder.Text.Trim
                Else
                    fbDialog.RootFolder = Environment.SpecialFolder.MyComputer
                End If
                fbDialog.Description = "Select Extract Output Folder"
                fbDialog.ShowNewFolderButton = True
                If (fbDialog.ShowDialog) = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
                ' Strips a trailing backslash because later paths append "\" themselves. For
                ' example, a drive root "D:\" becomes "D:", giving "D:\Results.txt" instead of a
                ' doubled separator.
                If fbDialog.SelectedPath().EndsWith("\") Then
                    TB_OutputFolder.Text = fbDialog.SelectedPath.TrimEnd(New Char() {"\"c})
                Else
                    TB_OutputFolder.Text = fbDialog.SelectedPath
                End If
            End Using

        Catch ex As Exception
            Support.ExceptionHelper.DisplayException("Folder Selection Error", ex, Me.Name, "BtnFolders_Click", "", False)

        End Try

    End Sub

    Private Sub BtnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExit.Click

        Me.Close()

    End Sub
#End Region


#Region " Methods "

    ''' <summary>
    ''' Controls are disabled for the whole extract. There is no Catch, so exceptions propagate to
    ''' BtnStart_Click after Finally restores the controls.
    ''' </summary>
    Private Sub ExecuteExtract()

        Try
            Me.Cursor = Cursors.WaitCursor
            BtnExit.Enabled = False
            BtnStart.Enabled = False
            Cbx_PeriodEndingDate.Enabled = False
            Cbx_Schools.Enabled = False
            BtnFolders.Enabled = False

            Me.Cursor = Cursors.WaitCursor
            Application.DoEvents()

            ' read user selections
            Dim schoolId = Integer.Parse(DirectCast(Cbx_Schools.SelectedItem, Support.ComboBoxItem).Value)
            Dim schoolName = DirectCast(Cbx_Schools.SelectedItem, Support.ComboBoxItem).Text
            Dim periodEndingItem = DirectCast(Cbx_PeriodEndingDate.SelectedItem, Support.ComboBoxItem)
            Dim startDate As DateTime = DateTime.Parse(periodEndingItem.Value)
            Dim endDate As DateTime = DateTime.Parse(periodEndingItem.Text)

            ' The result is keyed by school string, then by an integer group key. Each group holds
            ' the payments that form one voucher in BuildOutput.
            Dim apPaymentcollections = Data.Collections.APVendorPaymentCollections.LoadAccountPayableDictionary(schoolId, startDate, endDate)
            ' With nothing to export, no files are written and the folder is not saved. Finally
            ' still re-enables the controls.
            If apPaymentcollections.Count = 0 Then
                Me.Cursor = Cursors.Default
                Dim str = String.Format("There are no AP Vender Items to export for '{0}' between {1} and {2}", schoolName, startDate.ToShortDateString, endDate.ToShortDateString)
                MessageBox.Show(str, "No Items to process", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            BuildOutput(apPaymentcollections, endDate)
            ' The folder is remembered only after a successful build, so failed or empty runs
            ' leave the INI untouched.
            SaveUserConfigInfo()
            Me.Cursor = Cursors.Default

        Finally
            Me.Cursor = Cursors.Default
            BtnExit.Enabled = True
            BtnStart.Enabled = True
            Cbx_PeriodEndingDate.Enabled = True
            Cbx_Schools.Enabled = True
            BtnFolders.Enabled = True
            BtnStart.Focus()
            Me.Cursor = Cursors.Default
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Writes one file per school key, each with a B header row, one V row per payment group taken
    ''' from the group's first payment, and one D row per payment. It also writes a readable log of
    ''' all schools to Results.txt in the output folder.
    ''' </summary>
    Private Sub BuildOutput(apDictionary As Dictionary(Of String, Dictionary(Of Integer, List(Of Data.APVendorPayment))), enddate As DateTime)
        Dim bufferLog As New Text.StringBuilder(20000)
        ' Counts vouchers (V rows) within a school, and is reset to 1 at each school's header.
        Dim vendorLineNumber As Integer = 1
        Dim isAnAccountPaid As Boolean
        ' Makes the date and school-count banner appear only once, and only when more than one
        ' school is exported.
        Dim firstTime As Boolean = True
        Dim isVendorHeaderRowPending As Boolean
        Dim outputFilename = String.Empty
        Dim schoolSort As New List(Of String)

        For Each amKeyPair In apDictionary
            schoolSort.Add(amKeyPair.Key)
        Next
        ' Sorts with the default string comparison, so files and log sections come out in a stable
        ' order regardless of dictionary order.
        schoolSort.Sort()

        For Each schoolKey In schoolSort
            ' Each school gets a fresh header flag and its own file buffer. The log buffer is
            ' shared across all schools.
            isVendorHeaderRowPending = True
            Dim bufferFile As New Text.StringBuilder(20000)
            For Each vendorKeyPair In apDictionary(schoolKey)
                ' Set at the start of each group, so only the group's first payment writes the
                ' voucher line.
                isAnAccountPaid = True
                For Each ap In vendorKeyPair.Value
                    If firstTime Then
                        If schoolSort.Count > 1 Then
                            bufferLog.Append("Date: " & enddate.ToShortDateString & "   File contains " & schoolSort.Count.ToString & " schools" & Environment.NewLine)
                        End If
                        firstTime = False
                    End If
                    ' The header fields come from the first payment met in the school, so all
                    ' payments under one school key are expected to share its school codes.
                    If isVendorHeaderRowPending Then
                        'setup
                        vendorLineNumber = 1
                        If apDictionary.Count > 1 Then
                            bufferLog.AppendFormat("{0}{0}---------- {1} ----------{0}", Environment.NewLine, ap.SchoolCodeLong)
                        End If

                        bufferLog.AppendFormat("Date: {0}   School Number: {1}  School Name: {2}", enddate.ToShortDateString, ap.SchoolCodeShort, ap.SchoolCodeLong)
                        ' The name is built from "AP", the short school code and the end date as
                        ' MMddyyyy, with the ".del" extension, placed in the trimmed output
                        ' folder.
                        outputFilename = TB_OutputFolder.Text.Trim & "\" & "AP" & ap.SchoolCodeShort & enddate.ToString("MMddyyyy") & ".del"
                        ' InvariantCulture keeps "/" as the date separator whatever the machine's
                        ' regional settings are.
                        bufferFile.AppendFormat("B;;;{0} {1};;401;0;;;{1};CNI;;0;;0;;;", ap.SchoolCodeLong, enddate.ToString("MM/dd/yy", System.Globalization.CultureInfo.InvariantCulture))

                        isVendorHeaderRowPending = False
                    End If

                    'Process
                    If isAnAccountPaid Then
                        bufferLog.AppendFormat("{0}Voucher: {1}    Account Key: {2}    Paid To: {3}{0}   Invoice Date: {4}    Post Date: {5}    Type: {6}{0}   Entry Number: {7}    Value: {8}    Description: {9}", _
                               Environment.NewLine, vendorLineNumber, ap.VendorAccNum, ap.PaidToName, ap.InvoiceDate.ToShortDateString, ap.PostDate.ToShortDateString, IIf(ap.InvoiceType = "403", "Credit Memo", "Standard"), ap.CheckSummaryID, ap.CheckAmount, ap.Description)

                        ' The description field is limited to 50 characters and then trimmed. For
                        ' example, short code "12", entry 345 and description "Office supplies"
                        ' give "12-345 Office supplies".
                        bufferFile.AppendFormat("{0}V;;;{1};;;;;;;;;;;;;;;;;;;;USD;0;;;;{1};;;;;;;;0;;;;;;;;;;;;;;;;;;;{2};{3};{4};{5};;1;;;;;0000;;;;;;;;;;", _
                                                             Environment.NewLine, _
                                                             ap.VendorAccNum, _
                                                             Microsoft.VisualBasic.Left(ap.SchoolCodeShort + "-" + ap.EntryNumber.ToString + " " + ap.Description, 50).Trim, _
                                                             ap.InvoiceDate.ToShortDateString, _
                                                             ap.InvoiceNumber, _
                                                             ap.InvoiceType)

                        ' Later payments in the same group add only D rows under this voucher.
                        isAnAccountPaid = False
                        vendorLineNumber += 1
                    End If
                    bufferLog.AppendFormat("{0}       GL: {1}      Amount: {2}", Environment.NewLine, ap.GLNumber, ap.Amount)
                    ' The GL number and short school code are joined with no separator. For
                    ' example, GL "5000" with code "12" writes "500012".
                    bufferFile.AppendFormat("{0}D;CNI;0;;{1};0000;;;;;1;;{2}{3};;;;;;;;;;;;;;;;;0;0;;;;;;;;", Environment.NewLine, ap.Amount, ap.GLNumber, ap.SchoolCodeShort)
                Next
            Next
            ' Each school's file is written after all of its groups, so a failure partway leaves
            ' the earlier schools' files on disk.
            Support.FileHelper.SaveDataToFile(bufferFile.ToString, outputFilename)
        Next

        ' The log is opened with the default program for .txt files only when saving reports
        ' success.
        If Support.FileHelper.SaveDataToFile(bufferLog.ToString, TB_OutputFolder.Text.Trim & "\Results.txt") Then
            Me.Cursor = Cursors.Default
            Process.Start(TB_OutputFolder.Text.Trim & "\Results.txt")
        End If

    End Sub

    ''' <summary>
    ''' Remembers the output folder per school section. It creates the section if needed and writes
    ''' the file only when the folder changed, compared trimmed and case-insensitively.
    ''' </summary>
    Private Sub SaveUserConfigInfo()

        Dim updateToConfig As Boolean
        Dim option1 As Support.ComboBoxItem = DirectCast(Cbx_Schools.SelectedItem, Support.ComboBoxItem)
        Dim sectionHeader As String
        ' This header derivation is repeated in UpdateScreenOnSchoolChange and
        ' SetupCbs_PeriodEndingDate. All three must match or the saved folder will not be found
        ' again. For example, "North Hill" maps to "[APSchoolNorthHill]".
        If option1.Value = "0" Then
            sectionHeader = "[APSchoolMaster]"
        Else
            sectionHeader = String.Format("[APSchool{0}]", option1.Text.Replace(" ", ""))
        End If

        If _iniDictionary.ContainsKey(sectionHeader) Then
            If Not _iniDictionary(sectionHeader).ContainsKey("folder") OrElse String.Compare(_iniDictionary(sectionHeader).Item("folder").Trim, TB_OutputFolder.Text.Trim, True) <> 0 Then
                _iniDictionary(sectionHeader).Item("folder") = TB_OutputFolder.Text.Trim
                updateToConfig = True
            End If

        Else  ' create section
            _iniDictionary.Add(sectionHeader, New Dictionary(Of String, String))
            _iniDictionary(sectionHeader).Add("folder", TB_OutputFolder.Text.Trim)
            updateToConfig = True
        End If

        If updateToConfig Then
            ' Writes the whole dictionary, not just the changed section.
            Support.INI_SharedFileHander.WriteINIDictionary(BusinessLayer.EtlSharedClass.ConfigurationFilePath, _iniDictionary)
        End If

    End Sub

    Private Sub SetupCBX_Schools()
        ' The leading space and value "0" mark the All Schools entry, which the section logic maps
        ' to "[APSchoolMaster]". It is added first so it is at index 0, the item selected at the
        ' end of this method.
        Dim cbItem As New Support.ComboBoxItem(" All Schools", "0")
        Cbx_Schools.Items.Add(cbItem)

        Dim schools = Data.Collections.Schools.LoadSchoolDetailsAllSchools()
        For Each school In schools
            cbItem = New Support.ComboBoxItem(school.SchoolName, school.SchoolId.ToString)
            Cbx_Schools.Items.Add(cbItem)
        Next

        ' set starting item
        Cbx_Schools.SelectedIndex = 0
    End Sub

    Private Sub LoadUserConfig()

        TB_OutputFolder.Text = ""
        ' Replaces the dictionary instance, so any earlier unsaved edits are dropped.
        _iniDictionary = Support.INI_SharedFileHander.LoadINIDictionary(BusinessLayer.EtlSharedClass.ConfigurationFilePath)
        ' Runs the same refresh as a school change, now that the flag is set and the settings are
        ' present.
        UpdateScreenOnSchoolChange()
        SetupCbs_PeriodEndingDate()

    End Sub

    Private Sub UpdateScreenOnSchoolChange()

        If Not _isSchoolLoadCompleted Then
            Return
        End If

        Dim option1 As Support.ComboBoxItem = DirectCast(Cbx_Schools.SelectedItem, Support.ComboBoxItem)
        Dim sectionHeader As String
        If option1.Value = "0" Then
            sectionHeader = "[APSchoolMaster]"
        Else
            sectionHeader = String.Format("[APSchool{0}]", option1.Text.Replace(" ", ""))
        End If

        ' Cleared first so the box is empty when the section has no folder setting.
        TB_OutputFolder.Text = ""
        TB_OutputFolder.Text = Support.INI_SharedFileHander.RetrieveBaseValue(sectionHeader, "folder", _iniDictionary)

    End Sub

    ''' <summary>
    ''' Refills the period combo for the selected school. The period type is read through the school
    ''' section and [APSchoolMaster], and defaults to MONTHLY when empty. Each item's Text is the
    ''' period end and its Value is the period start.
    ''' </summary>
    Public Sub SetupCbs_PeriodEndingDate()

        If Not _isSchoolLoadCompleted Then
            Return
        End If
        ' the weeks/periods dates change by region 
        Dim firstDay As DateTime
        Dim endDay As Date
        Dim cbItem As Support.ComboBoxItem

        Dim weekInterval As Integer = 7
        Dim periodValue As String

        Dim option1 As Support.ComboBoxItem = DirectCast(Cbx_Schools.SelectedItem, Support.ComboBoxItem)
        Dim sectionHeader As String
        If option1.Value = "0" Then
            sectionHeader = "[APSchoolMaster]"
        Else
            sectionHeader = String.Format("[APSchool{0}]", option1.Text.Replace(" ", ""))
        End If

        periodValue = Support.INI_SharedFileHander.RetrieveHierarchicalValue(sectionHeader, "[APSchoolMaster]", "period", _iniDictionary).ToUpper
        If periodValue.Length = 0 Then periodValue = "MONTHLY"
        Dim duration As String
        ' Only WEEKLY reads a duration from [GLRegionMaster]. It replaces the 7-day interval and
        ' throws if the value is not a whole number.
        If String.Compare(periodValue, "WEEKLY", True) = 0 Then
            duration = Support.INI_SharedFileHander.RetrieveHierarchicalValue(sectionHeader, "[GLRegionMaster]", "duration", _iniDictionary)
            If duration.Trim.Length > 0 Then weekInterval = Integer.Parse(duration)
        End If

        Cbx_PeriodEndingDate.Items.Clear()
        Select Case periodValue.ToUpper
            Case "DAILY"
                Dim count As Integer = 0
                Dim selectedIndex As Integer = 0
                ' Starts 10 days back and adds a day before each item, giving 16 one-day periods
                ' from 9 days ago to 6 days ahead. Today sits at index 9.
                firstDay = DateAdd(DateInterval.Day, -10, Now.Date)
                For x As Integer = 0 To 15
                    firstDay = DateAdd(DateInterval.Day, 1, firstDay)
                    endDay = firstDay
                    cbItem = New Support.ComboBoxItem(firstDay.ToString("dd MMM yyyy"), endDay.ToString("dd MMM yyyy"))
                    Cbx_PeriodEndingDate.Items.Add(cbItem)
                    If firstDay.Date = Now.Date Then
                        selectedIndex = count
                    End If
                    count += 1
                Next
                Cbx_PeriodEndingDate.SelectedIndex = selectedIndex

            Case "MONTHLY"
                ' starts 3 months back, 5 months in all
                firstDay = DateSerial(Year(Now), Month(Now) - 3, 1)
                For x As Integer = 1 To 5
                    endDay = firstDay
                    firstDay = DateAdd(DateInterval.Month, 1, firstDay)
                    firstDay = DateAdd("d", -1, firstDay)
                    cbItem = New Support.ComboBoxItem(firstDay.ToString("dd MMM yyyy"), endDay.ToString("dd MMM yyyy"))
                    Cbx_PeriodEndingDate.Items.Add(cbItem)
                    firstDay = DateAdd("d", 1, firstDay)
                Next
                Cbx_PeriodEndingDate.SelectedIndex = 2

            Case "WEEKLY"
                ' The week anchor comes from weekstarts, or a fixed built-in date when none is
                ' configured. It is moved back one day so that steps land on period end dates.
                Dim weekStartDate As String = Support.INI_SharedFileHander.RetrieveHierarchicalValue(sectionHeader, "[GLRegionMaster]", "weekstarts", _iniDictionary)
                If Not String.IsNullOrEmpty(weekStartDate) AndAlso weekStartDate.Trim.Length > 0 Then
                    firstDay = DateTime.Parse(weekStartDate)
                Else
                    firstDay = New DateTime(2008, 1, 7)
                End If
                firstDay = DateAdd(DateInterval.Day, -1, firstDay)
                ' Steps forward until the end date is on or after today, then goes back four
                ' intervals. With 7 days, if E is the first end date on or after today, the items
                ' end at E-21, E-14, E-7, E and E+7, and index 2 selects E-7.
                Do While firstDay < Today
                    firstDay = DateAdd(DateInterval.Day, weekInterval, firstDay)
                Loop
                firstDay = DateAdd(DateInterval.Day, weekInterval * -4, firstDay)
                For x As Integer = 1 To 5
                    endDay = DateAdd(DateInterval.Day, 1, firstDay)
                    firstDay = DateAdd(DateInterval.Day, weekInterval, firstDay)
                    cbItem = New Support.ComboBoxItem(firstDay.ToString("dd MMM yyyy"), endDay.ToString("dd MMM yyyy"))
                    Cbx_PeriodEndingDate.Items.Add(cbItem)
                Next
                Cbx_PeriodEndingDate.SelectedIndex = 2

            Case "DEFINED"
                Dim workDay As String
                ' A year-1900 sentinel marks the first pass. The first periodends entry only seeds
                ' the start of the next period, so N entries give N-1 items, each starting the day
                ' after the previous end.
                firstDay = New DateTime(1900, 1, 2)
                For x As Integer = 1 To 99
                    endDay = DateAdd(DateInterval.Day, 1, firstDay)
                    workDay = Support.INI_SharedFileHander.RetrieveHierarchicalValue(sectionHeader, "[APSchoolMaster]", String.Format("periodends{0:00}", x), _iniDictionary)
                    ' Reading stops at the first blank periodendsNN key, with at most 99 keys.
                    If workDay.Trim.Length = 0 Then Exit For
                    firstDay = DateTime.Parse(workDay)
                    If endDay.Year <> 1900 Then
                        cbItem = New Support.ComboBoxItem(firstDay.ToString("dd MMM yyyy"), endDay.ToString("dd MMM yyyy"))
                        Cbx_PeriodEndingDate.Items.Add(cbItem)
                    End If
                Next

                If Cbx_PeriodEndingDate.Items.Count > 0 Then
                    ' The latest period is selected unless a later one has an end date after
                    ' today.
                    Cbx_PeriodEndingDate.SelectedIndex = Cbx_PeriodEndingDate.Items.Count - 1
                    For x As Integer = 0 To Cbx_PeriodEndingDate.Items.Count - 1
                        cbItem = DirectCast(Cbx_PeriodEndingDate.Items(x), Support.ComboBoxItem)
                        If (DateTime.Parse(cbItem.Text) > Today) Then
                            Cbx_PeriodEndingDate.SelectedIndex = x - 1  ' account for the starting row 
                            Exit For
                        End If
                    Next
                Else
                    Cbx_PeriodEndingDate.Text = "" ' do not display anything
                End If

                ' fall back to first item if not selected above
                If Cbx_PeriodEndingDate.SelectedIndex = -1 AndAlso Cbx_PeriodEndingDate.Items.Count > 0 Then
                    ' This is reached when the first period is still open. The oldest period is
                    ' then selected.
                    Cbx_PeriodEndingDate.SelectedIndex = 0
                End If

            Case Else
                ' Reached for any period value other than the four handled, including misspelt
                ' ones.
                Throw New ArgumentException(String.Format("CorporateV10.txt is missing period of Weekly, Monthly or Defined for section {0}.", sectionHeader))

        End Select

        ' Only DEFINED can reach here with an empty list, because the other cases always add a
        ' fixed number of items. Start stays disabled until a school with periods is chosen.
        If Cbx_PeriodEndingDate.Items.Count = 0 Then
            Me.Cursor = Cursors.Default
            MessageBox.Show("CorporateV10.txt is missing the periods for this defined date set. ", "Missing Defined Periods", MessageBoxButtons.OK, MessageBoxIcon.Error)
            BtnStart.Enabled = False
        Else
            BtnStart.Enabled = True
        End If

    End Sub

#End Region


End Class
