' Stand-in for LockScreenHelper.LockSplash of the system's lock program (not available here).
' A plain form of the given size that says the screen is locked.
Imports System.Drawing
Imports System.Windows.Forms

Namespace LockScreenHelper
    Public Class LockSplash
        Inherits Form

        Public Sub New(owner As Form, maxSize As Size)
            Me.Owner = owner
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.Manual
            Location = Point.Empty
            Size = maxSize
            ShowInTaskbar = False
            Text = "Locked"
            Controls.Add(New Label With {.Text = "The screen is locked.", .Dock = DockStyle.Fill,
                                         .TextAlign = ContentAlignment.MiddleCenter})
        End Sub
    End Class
End Namespace
