' Stand-in for LockScreenHelper.FormIterate of the system's lock program (not available here).
' It moves the program's other open forms out of sight while the screen is locked and puts them back.
Imports System.Drawing
Imports System.Windows.Forms

Namespace LockScreenHelper
    Public Class FormIterate
        Private ReadOnly _formName As String
        Private ReadOnly _positions As New Dictionary(Of Form, Point)

        Public Sub New(formName As String)
            _formName = formName
        End Sub

        ''' <summary>Moves every open form but the named one off screen and returns the size the splash must cover.</summary>
        Public Function RepositionOpenForms() As Size
            Dim bounds As Rectangle = Screen.PrimaryScreen.Bounds
            For Each f As Form In Application.OpenForms
                ' The splash itself and forms already moved (a repeated lock) stay where they are.
                If TypeOf f Is LockSplash OrElse _positions.ContainsKey(f) Then Continue For
                bounds = Rectangle.Union(bounds, f.Bounds)
                If f.Name <> _formName Then
                    _positions(f) = f.Location
                    f.Location = New Point(-f.Width - bounds.Width, -f.Height - bounds.Height)
                End If
            Next
            Return bounds.Size
        End Function

        ''' <summary>Puts the forms moved by RepositionOpenForms back where they were.</summary>
        Public Sub RestoreOpenFormPositions()
            For Each pair As KeyValuePair(Of Form, Point) In _positions
                If Not pair.Key.IsDisposed Then pair.Key.Location = pair.Value
            Next
            _positions.Clear()
        End Sub
    End Class
End Namespace
