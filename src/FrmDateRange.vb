''' <summary>
''' Date-range dialog that opens on the whole previous month, since DateSerial rolls month 0 to
''' December and day 0 to the prior month's last day. Exit closes only when start is not after end
''' and the span is at most 365 days; otherwise it warns, and clearing DialogResult keeps the dialog
''' open.
''' </summary>
Public Class FrmDateRange
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ' Start:
        DTPStart.Value = DateSerial(Year(Now), Month(Now) - 1, 1)
        ' End:
        DTPEnd.Value = DateSerial(Year(Now), Month(Now), 0)
    End Sub

    Private Sub BtnExit_Click(sender As Object, e As EventArgs) Handles BtnExit.Click
        If (DTPStart.Value > DTPEnd.Value) Then
            MsgBox("Start Date must be before End Date.", , "Date Range Error!")
            Me.DialogResult = DialogResult.None
        ElseIf (DateDiff(DateInterval.Day, DTPStart.Value, DTPEnd.Value) > 365) Then
            MsgBox("Date range must be 1 year or less.", , "Date Range Error!")
            Me.DialogResult = DialogResult.None
        Else
            Me.Close()
        End If
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub
End Class
