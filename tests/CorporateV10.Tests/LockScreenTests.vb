Imports System.Reflection
Imports LockScreenHelper

''' <summary>
''' Screen lock: the system's lock program sends the main window message 33360 (lock) and 34640
''' (unlock). They are delivered here as Windows would, through the main window's WndProc.
''' </summary>
Public Class LockScreenTests
    Inherits ProgramTest

    ''' <summary>
    ''' Delivers a window message the way Windows would, by reflection-invoking the main form's
    ''' non-public WndProc with a Message on its handle and zero wParam and lParam.
    ''' </summary>
    Private Shared Sub Send(main As FrmCorporateV10Main, msg As Integer)
        Dim m = Message.Create(main.Handle, msg, IntPtr.Zero, IntPtr.Zero)
        GetType(FrmCorporateV10Main).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, New Object() {m})
    End Sub

    <Fact>
    Public Sub LockShowsTheSplashAndHidesOtherFormsUnlockPutsThemBack()
        Dim main = OpenMainWindow()
        ' A plain window at a known place, so its position while locked can be compared with its
        ' position after unlock.
        Dim other As New Form With {.Text = "Other window", .StartPosition = FormStartPosition.Manual,
                                    .Location = New Point(140, 90), .Size = New Size(220, 130)}
        other.Show()
        Application.DoEvents()
        ' Read after DoEvents so the shown position is the one later restored.
        Dim home = other.Location
        Try
            Dim shown As New List(Of Form)
            Dim otherWhileLocked As Rectangle, statusWhileLocked = "", splashesAfterSecondLock = 0, splashAfterSecondLock As Rectangle
            Using answerer As New DialogAnswerer()
                answerer.OnForm = Sub(f)
                                      shown.Add(f)
                                      ' Posted so the checks run inside the splash's modal loop,
                                      ' that is, while the screen is locked.
                                      f.BeginInvoke(Sub()
                                                        otherWhileLocked = other.Bounds
                                                        statusWhileLocked = CorpOrgStatus()
                                                        ' A second lock while already locked must not add a
                                                        ' splash or shrink the one covering the screen.
                                                        Send(main, 33360)
                                                        splashesAfterSecondLock = Application.OpenForms.OfType(Of LockSplash)().Count()
                                                        splashAfterSecondLock = f.Bounds
                                                        ' Unlock closes the splash, which lets the outer
                                                        ' Send return.
                                                        Send(main, 34640)
                                                    End Sub)
                                  End Sub
                ' Returns once the modal splash has closed.
                Send(main, 33360)
            End Using

            ' Exactly one form appeared, so the second lock showed nothing new.
            Dim splash = Assert.IsType(Of LockSplash)(Assert.Single(shown))
            Assert.True(splash.IsDisposed)
            Assert.False(otherWhileLocked.IntersectsWith(Screen.PrimaryScreen.Bounds), "The other window stayed in sight: " & otherWhileLocked.ToString())
            Assert.Equal("open", statusWhileLocked)
            Assert.Equal(1, splashesAfterSecondLock)
            Assert.True(splashAfterSecondLock.Contains(Screen.PrimaryScreen.Bounds), "The splash no longer covers the screen: " & splashAfterSecondLock.ToString())
            ' Unlock must move the other window back to where it was before the lock.
            Assert.Equal(home, other.Location)
            Assert.StartsWith("1|", CorpOrgStatus())
        Finally
            ' Runs even when an assertion fails, so no window outlives the test.
            other.Close()
            main.Close()
        End Try
    End Sub
End Class
