' Stores the text of the current configuration file in the database as a new record with a
' user-entered description. The backup click handler requires a non-blank description and a Yes
' confirmation. It then reads the file, calls IsNewConfiguration to reject text already stored,
' and inserts the record. The status label and progress bar step through 10, 20, 50 and 100 as it
' goes. Any exception restores the cursor, clears the progress display and leaves the form open.
Imports System.ComponentModel
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support


Friend NotInheritable Class FrmBackupConfiguration

    ''' <summary>
    ''' Set after InitializeComponent so this size replaces whatever size the designer code gave the
    ''' form.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.Size = New Size(464, 164)
    End Sub

    Private Sub FrmBackupConfiguration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Starts with an empty status so nothing shows until a backup begins.
        LblStatus.Text = ""
    End Sub

    Private Sub BtnBackup_Click(sender As Object, e As EventArgs) Handles BtnBackup.Click
        Try

            'Has a description been entered?
            If TBxDescription.Text.Trim.Length = 0 Then
                Dim msg = String.Format("You have not entered a Description.{0}{0}A description is required before the configuration can be saved.", Environment.NewLine)
                MessageBox.Show(Me, msg, "Description Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            'Confirm the user wants to do this.
            Dim msgConfirm = String.Format("Are you sure you want to store the current configuration file in the database with a description" &
                                        " of '{0}'?", TBxDescription.Text.Trim())
            ' Button2 is the default, so pressing Enter answers No and nothing is saved.
            Dim response = MessageBox.Show(Me, msgConfirm, "Store Configuration", MessageBoxButtons.YesNo,
                                                       MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            If response = DialogResult.No Then Return

            'Start the wait cursor
            Cursor = Cursors.WaitCursor

            'Get the current configuration settings
            LblStatus.Text = "Gathering your current configuration data"
            ProgressBar1.Value = 10
            ' Lets the label and bar repaint before the file read and database work block the UI
            ' thread.
            Application.DoEvents()
            Dim currentConfigurationString = INI_SharedFileHander.LoadCurrentConfigurationString(BusinessLayer.EtlSharedClass.ConfigurationFilePath)

            'Check if the config file is already saved in the database
            LblStatus.Text = "Validate that your current configuration is not a duplicate"
            ProgressBar1.Value = 20
            Application.DoEvents()

            ' True means no stored record matches and saving goes ahead; False means a duplicate
            ' was found and its warning has already been shown.
            Dim hasBeenSaved = IsNewConfiguration(currentConfigurationString)

            'Was this configuration already been saved previously?
            If Not hasBeenSaved Then
                LblStatus.Text = ""
                ProgressBar1.Value = 0
                Exit Sub
            End If

            'Save the current setting.
            LblStatus.Text = "Saving your current config configuration"
            ProgressBar1.Value = 50
            Application.DoEvents()

            'Perform the backup and save the configuration.
            Dim cfgFile As New Data.Configuration(BusinessLayer.EtlSharedClass.UserId, Now, TBxDescription.Text.Trim(), currentConfigurationString)
            cfgFile.Insert()

            'Done
            LblStatus.Text = "Current configuration saved"
            ProgressBar1.Value = 100
            Application.DoEvents()

            Cursor = Cursors.Default
            MessageBox.Show("Your current configuration has been successfully saved.", "Save Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The form closes only on success, so after any failure the user can correct the input
            ' and try again.
            Me.Close()

        Catch ex As Exception
            Cursor = Cursors.Default
            ExceptionHelper.DisplayException("Loading Error", ex, Me.Name, "BtnBackup_Click", "", False)

            LblStatus.Text = ""
            ProgressBar1.Value = 0
        End Try
    End Sub

    Private Sub BtnExit_Click(sender As Object, e As EventArgs) Handles BtnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Loads every saved record and compares its Data to the given text with plain string equality.
    ''' At the first match it warns with that record's Notes and returns False. If the list is empty
    ''' or nothing matches, it returns True.
    ''' </summary>
    Private Function IsNewConfiguration(targetConfigurationString As String) As Boolean

        'Load all the currently saved configuration file. Compare the data.
        Dim configList As BindingList(Of Data.Configuration) = ConfigurationCollections.LoadConfigurationList()

        For Each cfg In configList

            'Same config?
            If cfg.Data = targetConfigurationString Then
                ' The caller set the wait cursor, so it is reset here before the warning box
                ' appears.
                Cursor = Cursors.Default
                Dim msg As String = String.Format("You have already saved this configuration with a description of {0}. " &
                                                  "You cannot save the same configuration twice.{1}" &
                                                  "To see what each of your saved configuration files includes, go to Configuration > Restore a Configuration.",
                                                  cfg.Notes.Trim(), Environment.NewLine)
                MessageBox.Show(Me, msg, "Duplicate Configuration", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
        Next

        Return True

    End Function

End Class
