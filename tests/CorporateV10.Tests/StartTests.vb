Imports CorporateV10.Data

''' <summary>
''' Starting the program through its main window (constructor and Load): the key, licence label and
''' list of extracts, the single-user lock (CorpOrgStatus) it takes and Exit releases, and the
''' start-up error paths its code checks.
''' </summary>
Public Class StartTests
    Inherits ProgramTest

    ''' <summary>
    ''' Writes the lock through the program's own option updater, so a test can stage another user's
    ''' lock, as "user|time", before the window starts.
    ''' </summary>
    Private Shared Sub SetLock(value As String)
        OptionsDefault.LoadDefaultOption_ByDescription("CorpOrgStatus").UpdateDefaultCorpOrgStatus(value)
    End Sub

    <Fact>
    Public Sub StartShowsKeyAndExtractsAndHoldsTheLockUntilExit()
        ' One second back, so a lock time stored without fractions of a second still falls inside
        ' the range.
        Dim started = Date.Now.AddSeconds(-1)
        WithMainWindow(
            Sub(main)
                Assert.Equal("Installation Key: 901-234-5678", main.LblKey.Text)
                Assert.Equal("Unlicensed Corporate Organizer", main.LblIsLicensed.Text)
                Assert.Equal({"Payroll", "General Ledger", "Operations"}, main.ListAvailableItems.Items.Cast(Of Object)().Select(Function(item) item.ToString()))
                ' The lock reads "user|time": user 1 is the UserId that TestDatabase.Reset sets,
                ' and the time is when Load took the lock.
                Dim lock = CorpOrgStatus().Split("|"c)
                Assert.Equal("1", lock(0))
                Assert.InRange(Date.Parse(lock(1)), started, Date.Now)

                ' Exit both closes the window and sets the lock back to "open".
                main.BtnExit.PerformClick()

                Assert.True(main.IsDisposed)
                Assert.Equal("open", CorpOrgStatus())
            End Sub)
    End Sub

    <Theory>
    <InlineData(1, True)>
    <InlineData(25, False)>
    Public Sub AnotherUsersLockStopsTheStartUnlessOlderThan24Hours(hoursAgo As Integer, refused As Boolean)
        ' User 2 holds the lock. At 1 hour old the start is refused. At 25 hours, past 24, the
        ' start takes the lock over as "1|…".
        SetLock(String.Format("2|{0}", Date.Now.AddHours(-hoursAgo).ToString()))
        Using answerer As New DialogAnswerer()
            WithMainWindow(
                Sub(main)
                    If refused Then
                        Assert.Equal("Corporate Organizer Locked", Assert.Single(answerer.Titles))
                        Assert.StartsWith("Ben Bookkeeper locked this screen 01:00:", answerer.Texts(0))
                        ' A refused start may dispose the window or only hide it, so either one
                        ' passes.
                        Assert.True(main.IsDisposed OrElse Not main.Visible)
                    Else
                        Assert.Empty(answerer.Texts)
                        Assert.True(main.Visible)
                        Assert.StartsWith("1|", CorpOrgStatus())
                    End If
                End Sub, answerer)
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutTheConfigurationFileSaysSoAndCloses()
        ' The file is moved aside, not deleted, so the Finally block can put it back even when an
        ' assertion fails.
        File.Move(ConfigPath, ConfigPath & ".away")
        Try
            Using answerer As New DialogAnswerer()
                Dim main = OpenMainWindow(answerer)

                Assert.Equal("Startup Error", Assert.Single(answerer.Titles))
                Assert.Contains("CorporateV10.txt does not exist" & Environment.NewLine & "This CorporateV10.txt file must exist in order to continue.", answerer.Texts(0))
                Assert.True(main.IsDisposed)
                ' The start stops before taking the lock, so the seed value stays.
                Assert.Equal("open", CorpOrgStatus())
            End Using
        Finally
            File.Move(ConfigPath & ".away", ConfigPath)
        End Try
    End Sub
End Class
