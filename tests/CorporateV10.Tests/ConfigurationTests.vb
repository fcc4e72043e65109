Imports CorporateV10.BusinessLayer
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections

''' <summary>
''' The main window's Configuration menu: save the configuration file to the database, browse,
''' delete and restore stored copies, the 180-day prompt after an extract closes, and Edit (Notepad).
''' </summary>
Public Class ConfigurationTests
    Inherits ProgramTest

    Private Shared Function Stored() As List(Of Configuration)
        Return ConfigurationCollections.LoadConfigurationList().ToList()
    End Function

    ''' <summary>
    ''' Inserts a row under EtlSharedClass.UserId dated daysAgo days before now, so Store(200, …)
    ''' makes a copy older than the 180-day window the extract prompt checks, while Store(3, …)
    ''' stays inside it.
    ''' </summary>
    Private Shared Sub Store(daysAgo As Integer, notes As String, text As String)
        Call New Configuration(EtlSharedClass.UserId, Date.Now.AddDays(-daysAgo), notes, text).Insert()
    End Sub

    ''' <summary>Clicks the menu item and hands the dialog it opens to work (posted, so that the
    ''' answerer answers the messages work causes); returns the answerer with the messages shown.</summary>
    Private Shared Function FromMenu(Of TDialog As Form)(item As ToolStripMenuItem, work As Action(Of TDialog)) As DialogAnswerer
        ' OnForm only posts work with BeginInvoke, so the timer's tick returns first and can keep
        ' ticking inside the modal loops of the message boxes that work's clicks open; calling
        ' work inline would leave those boxes unanswered.
        Dim answerer As New DialogAnswerer With {.OnForm = Sub(f) f.BeginInvoke(Sub() work(DirectCast(f, TDialog)))}
        ' PerformClick shows the dialog modally and returns only after work closes it; disposing
        ' then stops the timer, but Texts and Titles stay readable on the returned answerer.
        Using answerer
            item.PerformClick()
        End Using
        Return answerer
    End Function

    <Fact>
    Public Sub SaveStoresTheFileTextWithItsDateAndDescription()
        WithMainWindow(
            Sub(main)
                Dim before = Date.Now.AddSeconds(-1)
                Dim answerer = FromMenu(Of FrmBackupConfiguration)(main.ToolStripMenuItemSaveConfig,
                    Sub(backup)
                        backup.TBxDescription.Text = "  Before the payroll change "
                        backup.BtnBackup.PerformClick()
                    End Sub)
                Assert.Contains("Your current configuration has been successfully saved.", answerer.Texts)

                Dim row = Assert.Single(Stored())
                Assert.Equal("Before the payroll change", row.Notes)
                Assert.Equal(CurrentConfig(), row.Data)
                Assert.InRange(row.ConfigDate, before, Date.Now.AddSeconds(1))
                ' A successful save also sets LastConfigDate to today's date.
                Assert.Equal(Date.Today, EtlSharedClass.LastConfigDate)
            End Sub)
    End Sub

    <Fact>
    Public Sub SaveRefusesAnEmptyDescriptionAndAConfigurationAlreadyStored()
        WithMainWindow(
            Sub(main)
                ' A copy holding the current file's text, so the second click below is refused as
                ' a duplicate and its message quotes this description.
                Store(3, "Stored earlier", CurrentConfig())
                Dim stillOpen As Boolean
                Dim answerer = FromMenu(Of FrmBackupConfiguration)(main.ToolStripMenuItemSaveConfig,
                    Sub(backup)
                        ' Whitespace only counts as empty, which gives the first box its
                        ' "Description Required" title.
                        backup.TBxDescription.Text = "   "
                        backup.BtnBackup.PerformClick()
                        backup.TBxDescription.Text = "Same again"
                        backup.BtnBackup.PerformClick()
                        ' Read before Close: the duplicate refusal leaves the dialog open, and
                        ' Close is still needed so that FromMenu's PerformClick returns.
                        stillOpen = backup.Visible
                        backup.Close()
                    End Sub)

                Assert.Equal("Description Required", answerer.Titles(0))
                Assert.Equal("Duplicate Configuration", answerer.Titles.Last())
                Assert.Contains("already saved this configuration with a description of Stored earlier.", answerer.Texts.Last())
                Assert.True(stillOpen)
                ' Only the earlier row remains, so neither click inserted anything.
                Assert.Equal("Stored earlier", Assert.Single(Stored()).Notes)
            End Sub)
    End Sub

    <Fact>
    Public Sub BrowseShowsTheStoredTextAndDeleteRemovesTheRow()
        WithMainWindow(
            Sub(main)
                ' Dated 10 and 2 days back; the assertions show the grid lists the newer copy
                ' first, so row 1 is "First".
                Store(10, "First", "[Options]" & vbCrLf & "prname=default" & vbCrLf)
                Store(2, "Second", "[Options]" & vbCrLf & "prname=skip" & vbCrLf)
                Dim countBefore = "", countAfter = "", shown = "", rowsBefore = 0, rowsAfter = 0
                Dim answerer = FromMenu(Of FrmRestoreConfiguration)(main.ToolStripMenuItemRestore,
                    Sub(restore)
                        countBefore = restore.LblCount.Text
                        rowsBefore = restore.ConfigurationBindingSource1.Count
                        Dim grid = restore.DataGridView1
                        ' Moving the current cell to row 1 makes the text box show that row's
                        ' stored text, and Delete then removes that row.
                        grid.CurrentCell = grid.Rows(1).Cells(restore.NotesDataGridViewTextBoxColumn.Index)
                        shown = restore.RichTextBox1.Text
                        restore.BtnDelete.PerformClick()
                        countAfter = restore.LblCount.Text
                        rowsAfter = restore.ConfigurationBindingSource1.Count
                        restore.Close()
                    End Sub)
                Assert.Contains("Configuration has been deleted.", answerer.Texts)

                ' The label's noun follows the count: 2 gives "configurations", 1 gives
                ' "configuration".
                Assert.Equal("You have 2 configurations saved.", countBefore)
                Assert.Equal(2, rowsBefore)
                ' RichTextBox hands back line breaks as LF, so the CRs are dropped and the
                ' trailing break trimmed before comparing.
                Assert.Equal("[Options]" & vbLf & "prname=default", shown.Replace(vbCr, "").TrimEnd())
                Assert.Equal("You have 1 configuration saved.", countAfter)
                Assert.Equal(1, rowsAfter)
                Assert.Equal("Second", Assert.Single(Stored()).Notes)
            End Sub)
    End Sub

    <Fact>
    Public Sub RestoreWritesTheStoredTextIntoTheConfigurationFile()
        WithMainWindow(
            Sub(main)
                Dim storedText = "[Options]" & vbCrLf & "prcustomdate=false" & vbCrLf & vbCrLf & "[GLRegionMaster]" & vbCrLf & "period=WEEKLY" & vbCrLf
                Store(30, "Last month", storedText)
                Dim answerer = FromMenu(Of FrmRestoreConfiguration)(main.ToolStripMenuItemRestore,
                    Sub(restore)
                        ' No row is selected first; with one stored copy the grid's current row is
                        ' that copy.
                        restore.BtnRestore.PerformClick()
                        restore.Close()
                    End Sub)
                Assert.Contains("The configuration file has been updated.", answerer.Texts)

                Assert.Equal(storedText, CurrentConfig())
            End Sub)
    End Sub

    ''' <summary>
    ''' Cases: no stored copy, a copy 200 days old with different text, and a 200-day-old copy of
    ''' the current text, which asks nothing.
    ''' </summary>
    <Theory>
    <InlineData("none", "You do not have a configuration saved in the database.")>
    <InlineData("older", "You have not save a configuration to the database since")>
    <InlineData("identical", Nothing)>
    Public Sub AnExtractClosingOffersToSaveUnlessSavedWithin180Days(storedBefore As String, prompt As String)
        If storedBefore = "older" Then Store(200, "Old", "[Options]" & vbCrLf & "prname=skip" & vbCrLf)
        ' Compared trimmed and ignoring case, so a stored copy differing only in those counts as the same.
        If storedBefore = "identical" Then Store(200, "Same", CurrentConfig().ToUpper() & vbCrLf)
        WithMainWindow(
            Sub(main)
                Dim opened As New List(Of String)
                Using answerer As New DialogAnswerer()
                    ' Records every modal form's name and posts its close; the first is the
                    ' extract form, and a Yes to the prompt opens the save form, which is closed
                    ' unsaved.
                    answerer.OnForm = Sub(f)
                                          opened.Add(f.Name)
                                          f.BeginInvoke(Sub() f.Close())
                                      End Sub
                    ' Choosing Operations and pressing Next opens FrmGenericEtlOperations; the
                    ' prompt comes after it closes.
                    main.ListAvailableItems.SelectedIndex = main.ListAvailableItems.FindStringExact("Operations")
                    main.BtnNext.PerformClick()

                    Assert.Equal("FrmGenericEtlOperations", opened(0))
                    Dim asked = answerer.Texts.Where(Function(t) t.Contains("Would you like to store your current configuration now?")).ToList()
                    If prompt Is Nothing Then
                        Assert.Empty(asked)
                    Else
                        ' StartsWith, because the "older" message goes on past the quoted words.
                        Assert.StartsWith(prompt, Assert.Single(asked))
                        ' Yes opens Save Current Configuration.
                        Assert.Equal("FrmBackupConfiguration", opened.Last())
                    End If
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub EditHandsTheConfigurationFileToNotepad()
        Dim log = Path.Combine(Path.GetTempPath(), "notepad-standin-" & Guid.NewGuid().ToString("N") & ".log")
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Path.Combine(TestDatabase.RepositoryRoot, "stubs", "notepad") & Path.PathSeparator & oldPath)
        Environment.SetEnvironmentVariable("STANDIN_NOTEPAD_LOG", log)
        Try
            WithMainWindow(
                Sub(main)
                    main.ToolStripMenuItemEdit.PerformClick()

                    ' Pumps messages until the log ends in an LF, i.e. the stub has finished
                    ' writing; a timeout fails with the given message.
                    Assert.True(PumpUntil(Function() File.Exists(log) AndAlso File.ReadAllText(log).EndsWith(vbLf)), "Notepad was not started")
                    Assert.Equal(EtlSharedClass.ConfigurationFilePath & vbLf, File.ReadAllText(log))
                End Sub)
        Finally
            ' Done in Finally so that PATH, the variable and the log are put back even when an
            ' assertion fails.
            Environment.SetEnvironmentVariable("PATH", oldPath)
            Environment.SetEnvironmentVariable("STANDIN_NOTEPAD_LOG", Nothing)
            File.Delete(log)
        End Try
    End Sub
End Class
