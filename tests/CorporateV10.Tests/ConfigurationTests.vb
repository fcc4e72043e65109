Imports CorporateV10.BusinessLayer
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections

''' <summary>
''' The main window's Configuration menu: save the configuration file to the database, browse,
''' delete and restore stored copies, the 180-day prompt after an extract closes, and Edit (Notepad).
''' </summary>
Public Class ConfigurationTests

    ''' <summary>CorporateV10.txt beside the program, as the main window resolves it.</summary>
    Private Shared ReadOnly Property ConfigFile As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CorporateV10.txt")
        End Get
    End Property

    Private Shared Function Stored() As List(Of Configuration)
        Return ConfigurationCollections.LoadConfigurationList().ToList()
    End Function

    Private Shared Sub Store(daysAgo As Integer, notes As String, text As String)
        Call New Configuration(EtlSharedClass.UserId, Date.Now.AddDays(-daysAgo), notes, text).Insert()
    End Sub

    <Fact>
    Public Sub SaveStoresTheFileTextWithItsDateAndDescription()
        TestDatabase.Reset()
        Dim main = MainWindow.Open()
        Try
            Dim before = Date.Now.AddSeconds(-1)
            Using answerer As New DialogAnswerer()
                answerer.OnForm = Sub(f) f.BeginInvoke(Sub()
                                                           Dim backup = DirectCast(f, FrmBackupConfiguration)
                                                           backup.TBxDescription.Text = "  Before the payroll change "
                                                           backup.BtnBackup.PerformClick()
                                                       End Sub)
                main.ToolStripMenuItemSaveConfig.PerformClick()
                Assert.Contains("Your current configuration has been successfully saved.", answerer.Texts)
            End Using

            Dim row = Assert.Single(Stored())
            Assert.Equal("Before the payroll change", row.Notes)
            Assert.Equal(File.ReadAllText(ConfigFile), row.Data)
            Assert.InRange(row.ConfigDate, before, Date.Now.AddSeconds(1))
            Assert.Equal(Date.Today, EtlSharedClass.LastConfigDate)
        Finally
            main.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SaveRefusesAnEmptyDescriptionAndAConfigurationAlreadyStored()
        TestDatabase.Reset()
        Dim main = MainWindow.Open()
        Try
            Store(3, "Stored earlier", File.ReadAllText(ConfigFile))
            Dim stillOpen As Boolean
            Using answerer As New DialogAnswerer()
                answerer.OnForm = Sub(f) f.BeginInvoke(Sub()
                                                           Dim backup = DirectCast(f, FrmBackupConfiguration)
                                                           backup.TBxDescription.Text = "   "
                                                           backup.BtnBackup.PerformClick()
                                                           backup.TBxDescription.Text = "Same again"
                                                           backup.BtnBackup.PerformClick()
                                                           stillOpen = backup.Visible
                                                           backup.Close()
                                                       End Sub)
                main.ToolStripMenuItemSaveConfig.PerformClick()

                Assert.Equal("Description Required", answerer.Titles(0))
                Assert.Equal("Duplicate Configuration", answerer.Titles.Last())
                Assert.Contains("already saved this configuration with a description of Stored earlier.", answerer.Texts.Last())
            End Using
            Assert.True(stillOpen)
            Assert.Equal("Stored earlier", Assert.Single(Stored()).Notes)
        Finally
            main.Close()
        End Try
    End Sub

    <Fact>
    Public Sub BrowseShowsTheStoredTextAndDeleteRemovesTheRow()
        TestDatabase.Reset()
        Dim main = MainWindow.Open()
        Try
            Store(10, "First", "[Options]" & vbCrLf & "prname=default" & vbCrLf)
            Store(2, "Second", "[Options]" & vbCrLf & "prname=skip" & vbCrLf)
            Dim countBefore = "", countAfter = "", shown = "", rowsBefore = 0, rowsAfter = 0
            Using answerer As New DialogAnswerer()
                answerer.OnForm = Sub(f) f.BeginInvoke(Sub()
                                                           Dim restore = DirectCast(f, FrmRestoreConfiguration)
                                                           countBefore = restore.LblCount.Text
                                                           rowsBefore = restore.ConfigurationBindingSource1.Count
                                                           Dim grid = restore.DataGridView1
                                                           grid.CurrentCell = grid.Rows(1).Cells(restore.NotesDataGridViewTextBoxColumn.Index)
                                                           shown = restore.RichTextBox1.Text
                                                           restore.BtnDelete.PerformClick()
                                                           countAfter = restore.LblCount.Text
                                                           rowsAfter = restore.ConfigurationBindingSource1.Count
                                                           restore.Close()
                                                       End Sub)
                main.ToolStripMenuItemRestore.PerformClick()
                Assert.Contains("Configuration has been deleted.", answerer.Texts)
            End Using

            Assert.Equal("You have 2 configurations saved.", countBefore)
            Assert.Equal(2, rowsBefore)
            Assert.Equal("[Options]" & vbLf & "prname=default", shown.Replace(vbCr, "").TrimEnd())
            Assert.Equal("You have 1 configuration saved.", countAfter)
            Assert.Equal(1, rowsAfter)
            Assert.Equal("Second", Assert.Single(Stored()).Notes)
        Finally
            main.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RestoreWritesTheStoredTextIntoTheConfigurationFile()
        TestDatabase.Reset()
        Dim original = File.ReadAllText(ConfigFile)
        Dim main = MainWindow.Open()
        Try
            Dim storedText = "[Options]" & vbCrLf & "prcustomdate=false" & vbCrLf & vbCrLf & "[GLRegionMaster]" & vbCrLf & "period=WEEKLY" & vbCrLf
            Store(30, "Last month", storedText)
            Using answerer As New DialogAnswerer()
                answerer.OnForm = Sub(f) f.BeginInvoke(Sub()
                                                           Dim restore = DirectCast(f, FrmRestoreConfiguration)
                                                           restore.BtnRestore.PerformClick()
                                                           restore.Close()
                                                       End Sub)
                main.ToolStripMenuItemRestore.PerformClick()
                Assert.Contains("The configuration file has been updated.", answerer.Texts)
            End Using

            Assert.Equal(storedText, File.ReadAllText(ConfigFile))
        Finally
            main.Close()
            File.WriteAllText(ConfigFile, original)
        End Try
    End Sub

    <Theory>
    <InlineData("none", "You do not have a configuration saved in the database.")>
    <InlineData("older", "You have not save a configuration to the database since")>
    <InlineData("identical", Nothing)>
    Public Sub AnExtractClosingOffersToSaveUnlessSavedWithin180Days(storedBefore As String, prompt As String)
        TestDatabase.Reset()
        If storedBefore = "older" Then Store(200, "Old", "[Options]" & vbCrLf & "prname=skip" & vbCrLf)
        ' Compared trimmed and ignoring case, so a stored copy differing only in those counts as the same.
        If storedBefore = "identical" Then Store(200, "Same", File.ReadAllText(ConfigFile).ToUpper() & vbCrLf)
        Dim main = MainWindow.Open()
        Try
            Dim opened As New List(Of String)
            Using answerer As New DialogAnswerer()
                answerer.OnForm = Sub(f)
                                      opened.Add(f.Name)
                                      f.BeginInvoke(Sub() f.Close())
                                  End Sub
                main.ListAvailableItems.SelectedIndex = main.ListAvailableItems.FindStringExact("Operations")
                main.BtnNext.PerformClick()

                Assert.Equal("FrmGenericEtlOperations", opened(0))
                Dim asked = answerer.Texts.Where(Function(t) t.Contains("Would you like to store your current configuration now?")).ToList()
                If prompt Is Nothing Then
                    Assert.Empty(asked)
                Else
                    Assert.StartsWith(prompt, Assert.Single(asked))
                    ' Yes opens Save Current Configuration.
                    Assert.Equal("FrmBackupConfiguration", opened.Last())
                End If
            End Using
        Finally
            main.Close()
        End Try
    End Sub

    <Fact>
    Public Sub EditHandsTheConfigurationFileToNotepad()
        TestDatabase.Reset()
        Dim log = Path.Combine(Path.GetTempPath(), "notepad-standin-" & Guid.NewGuid().ToString("N") & ".log")
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Path.Combine(TestDatabase.RepositoryRoot, "stubs", "notepad") & Path.PathSeparator & oldPath)
        Environment.SetEnvironmentVariable("STANDIN_NOTEPAD_LOG", log)
        Dim main = MainWindow.Open()
        Try
            main.ToolStripMenuItemEdit.PerformClick()

            Assert.True(MainWindow.PumpUntil(Function() File.Exists(log) AndAlso File.ReadAllText(log).EndsWith(vbLf)), "Notepad was not started")
            Assert.Equal(EtlSharedClass.ConfigurationFilePath & vbLf, File.ReadAllText(log))
        Finally
            main.Close()
            Environment.SetEnvironmentVariable("PATH", oldPath)
            Environment.SetEnvironmentVariable("STANDIN_NOTEPAD_LOG", Nothing)
            File.Delete(log)
        End Try
    End Sub
End Class
