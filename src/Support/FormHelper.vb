' Wires a form's title-bar help button and F1 help requests to an online help search keyed by the
' form's Name. SetupFormHelp attaches the two shared handlers. Each handler passes its sender to
' LaunchHelpLinkInternal, which takes the control's Name and hands it to LaunchHelpLink to open
' the search address.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Support
Public NotInheritable Class FormHelper
    Private Shared _baseHelpSearchUriFormat As String = "https://help.example/desktop/en/search?query={0}"

    Public Sub New()

    End Sub

    ' This assumes the Name property of the form is the same as the key in the online help search
    ' E.g. "frmMain" (form name) = "frmMain" (key)
    Public Shared Sub SetupFormHelp(ByVal form As Form)
        If form Is Nothing Then
            Throw New ArgumentNullException("form")
        End If

        form.HelpButton = True
        form.ControlBox = True ' If a form has no controlbox, the help button won't display

        AddHandler form.HelpButtonClicked, AddressOf GenericHelpButtonClicked
        AddHandler form.HelpRequested, AddressOf GenericHelpRequested
    End Sub

    Private Shared Sub GenericHelpButtonClicked(ByVal sender As Object, ByVal e As CancelEventArgs)
        Try
            LaunchHelpLinkInternal(sender)
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Help Button Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Cancelling stops the form from entering its own help mode after the search is
            ' launched, whether or not the launch failed.
            e.Cancel = True
        End Try
    End Sub

    Private Shared Sub GenericHelpRequested(ByVal sender As Object, ByVal hlpEvent As HelpEventArgs)
        Try
            LaunchHelpLinkInternal(sender)
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Help Requested Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Marking the request handled keeps it from bubbling to parent controls, even after an
            ' error.
            hlpEvent.Handled = True
        End Try
    End Sub

    Private Shared Sub LaunchHelpLinkInternal(ByVal sender As Object)
        If sender Is Nothing Then
            Throw New ArgumentNullException("sender")
        End If

        If TypeOf (sender) Is Control = False Then
            Throw New ArgumentException("Help Link Error - Not a control", "sender")
        End If

        ' The sender's Name is the key, so a form with an empty Name makes LaunchHelpLink throw,
        ' and the calling handler reports that.
        LaunchHelpLink(DirectCast(sender, Control).Name)
    End Sub

    Public Shared Sub LaunchHelpLink(ByVal formKey As String)
        If String.IsNullOrEmpty(formKey) = True Then
            Throw New ArgumentNullException("formKey")
        End If

        Try
            ' The key is escaped before it goes into the query string; launch failures show a
            ' generic notice and are not rethrown.
            Process.Start(String.Format(_baseHelpSearchUriFormat, Uri.EscapeDataString(formKey)))
        Catch ex As Exception
            MessageBox.Show("An unexpected error was encountered while launching the help link.", "Help", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Public Shared Sub DisplayLockScreenDeniedMessageBox(ByVal denyReason As String)
        If String.IsNullOrEmpty(denyReason) Then
            Throw New ArgumentNullException("denyReason")
        End If

        MessageBox.Show(denyReason, "Locked Screen", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
End Namespace
