Imports System.Reflection

''' <summary>
''' Answers the message boxes and modal forms a job shows while a test drives it: a WinForms timer on
''' the test's thread ticks inside their modal loops, records each message box's text and title and
''' closes it with the button that Answer picks (Yes/OK unless told), and hands any other modal form to OnForm.
''' </summary>
Public NotInheritable Class DialogAnswerer
    Implements IDisposable

    Private ReadOnly _timer As New Timer With {.Interval = 50}
    Private ReadOnly _handled As New HashSet(Of Form)
    Public ReadOnly Texts As New List(Of String)
    Public ReadOnly Titles As New List(Of String)
    Public Answer As Func(Of String, DialogResult) = Function(text) DialogResult.Yes
    Public OnForm As Action(Of Form)

    Public Sub New()
        AddHandler _timer.Tick, AddressOf Tick
        _timer.Start()
    End Sub

    ''' <summary>All recorded message texts, one per line, for assertion messages.</summary>
    Public ReadOnly Property AllText As String
        Get
            Return String.Join(Environment.NewLine, Texts)
        End Get
    End Property

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If _handled.Contains(f) OrElse Not f.Visible Then Continue For
            If f.GetType().Name = "MessageBoxForm" Then
                _handled.Add(f)
                Dim text = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                Texts.Add(text)
                Titles.Add(f.Text)
                f.DialogResult = Answer(text)
            ElseIf f.Modal AndAlso OnForm IsNot Nothing Then
                _handled.Add(f)
                OnForm(f)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs action once the form's Load has finished (Load shows the wait cursor while it works and
    ''' pumps messages part way through, when the form is already visible).
    ''' </summary>
    Public Shared Sub WhenLoaded(form As Form, action As Action)
        Dim poll As New Timer With {.Interval = 50}
        AddHandler poll.Tick, Sub()
                                  If form.Cursor IsNot Cursors.Default Then Return
                                  poll.Dispose()
                                  action()
                              End Sub
        poll.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class
