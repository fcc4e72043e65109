Imports CorporateV10.Data

''' <summary>
''' Opens the program's main window the way the program starts it (constructor, then Load through
''' Show), and reads the single-user lock value the window takes and releases.
''' </summary>
Friend Module MainWindow
    Public Function Open(Optional answerer As DialogAnswerer = Nothing) As FrmCorporateV10Main
        Dim main As New FrmCorporateV10Main()
        If answerer IsNot Nothing Then
            main.Show()
        Else
            Using startAnswerer As New DialogAnswerer()
                main.Show()
                Assert.True(startAnswerer.Texts.Count = 0, "The main window's start showed: " & startAnswerer.AllText)
            End Using
        End If
        Application.DoEvents()
        Return main
    End Function

    ''' <summary>The CorpOrgStatus option's value, read through the program's own loader.</summary>
    Public Function CorpOrgStatus() As String
        Return OptionsDefault.LoadDefaultOption_ByDescription("CorpOrgStatus").ValueData
    End Function

    ''' <summary>Pumps messages until the condition holds or the time is up; returns the condition.</summary>
    Public Function PumpUntil(condition As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function
End Module
