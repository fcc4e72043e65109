Public Class SmokeTests
    <Fact>
    Public Sub MessageBoxIsAnswered()
        Dim texts As New List(Of String)
        Using answerer As New DialogAnswerer()
            Dim result = MessageBox.Show("hello there", "Title", MessageBoxButtons.YesNo)
            Assert.Equal(DialogResult.Yes, result)
            Assert.Contains("hello there", answerer.Texts)
        End Using
    End Sub
End Class
