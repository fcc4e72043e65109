' Shows the stored configuration records in a grid, previews the selected record's text in a rich
' text box, and lets the user delete a record or write its text over the active configuration
' file. The constructor loads the list before InitializeComponent runs; if it is empty, it shows
' an error, calls Close and returns before the designer controls are built. The Load event then
' binds the list to the grid through UpdateDataDisplay, and LoadData repeats the fetch-then-bind
' sequence after a delete. The keyboard shortcuts and the context menu change the preview's
' ZoomFactor in steps of 0.25.
Imports System.ComponentModel
Imports CorporateV10.Support
Imports CorporateV10.Data.Collections

Friend NotInheritable Class FrmRestoreConfiguration
    'Display configuration files and allow restore. 

#Region " Private  Data "
    ''' <summary>
    ''' Holds the list from the most recent RefreshDataOnly call, which replaces it with a new
    ''' object each time. UpdateDataDisplay reads its Count for the label and buttons and wraps it
    ''' for the grid.
    ''' </summary>
    Private _listItems As New BindingList(Of Data.Configuration)
#End Region

#Region " Initialization "
    Public Sub New()
        ' The records are fetched before any controls exist, so the count check decides whether
        ' InitializeComponent is reached at all.
        RefreshDataOnly()
        If _listItems Is Nothing OrElse _listItems.Count = 0 Then
            MessageBox.Show("You do not have any stored Configuration files in the Database.",
                            "No Configurations", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
            Return
        End If

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Set after InitializeComponent so it overrides whatever size the designer assigned.
        Me.Size = New Size(475, 565)
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub FrmRestoreConfiguration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Binding happens here rather than in the constructor, after the designer controls and
            ' the binding source exist.
            UpdateDataDisplay()
        Catch ex As Exception
            ExceptionHelper.DisplayException("Loading Error", ex, Me.Name, NameOf(Me.Load), "", False)
            Me.Close()
        End Try
    End Sub
#End Region

#Region " KeyBoard Shortcuts "
    '    ContextmenuItem Zoom Shortcut 
    '      Zoom in : Ctrl + Up Arrow
    '     Zoom out : Ctrl + Down Arrow
    '      Restore : Ctrl + U
    Private Sub FrmRestoreConfiguration_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            ' Modifiers must equal Control exactly, so Ctrl+Shift+Up does not match. Ctrl+Up from
            ' 1 goes to 1.25, 1.5, 1.75 and 2, then stops because 2 < 2 is false. Ctrl+Down from 1
            ' goes to 0.75, then stops because 0.75 >= 1 is false.
            If e.Modifiers = Keys.Control Then
                Select Case e.KeyCode
                    Case Keys.Up
                        If RichTextBox1.ZoomFactor < 2 Then RichTextBox1.ZoomFactor += 0.25
                    Case Keys.Down
                        If RichTextBox1.ZoomFactor >= 1 Then RichTextBox1.ZoomFactor -= 0.25
                    Case Keys.U
                        RichTextBox1.ZoomFactor = 1
                End Select
            End If

        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " Buttons "
    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles BtnDelete.Click
        'Delete the selected configuration.
        Try
            ' The ID is taken from the ID column of the current cell's row, whichever column the
            ' user has selected. A missing or non-numeric value returns silently, before the
            ' confirmation is shown.
            Dim rowIndex As Integer = DataGridView1.CurrentCell.RowIndex
            Dim cell As DataGridViewCell = DataGridView1.Item(ConfigIDDataGridViewTextBoxColumn.Name, rowIndex)
            If cell Is Nothing OrElse Not IsNumeric(cell.Value) Then Return
            If MessageBox.Show(Me, "Are you sure you want to delete the selected Configuration File?", "Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then Return
            Dim configID As Integer = CInt(cell.Value)
            ' Only ConfigID is set on the object passed to Delete.
            Dim itemToDelete As New Data.Configuration With {.ConfigID = configID}
            itemToDelete.Delete()
            MessageBox.Show(Me, "Configuration has been deleted.", "Delete Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Re-queries and rebinds, so the count label and the button states reflect the removed
            ' row.
            LoadData()
        Catch ex As Exception
            ExceptionHelper.DisplayException("Delete Failed", ex, Me.Name, NameOf(BtnDelete_Click), "", False)
        End Try
    End Sub


    Private Sub BtnRestore_Click(sender As Object, e As EventArgs) Handles BtnRestore.Click
        'Restore the selected configuration to the active configuration file.
        Try

            ' The default button is No (Button2), so pressing Enter cancels. The row is read only
            ' after the user confirms.
            If MessageBox.Show(Me, "Are you sure you want to replace the current configuration with the selected configuration?", "Restore", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then Return
            Dim rowIndex As Integer = DataGridView1.CurrentCell.RowIndex
            Dim cell As DataGridViewCell = DataGridView1.Item(DataDataGridViewTextBoxColumn.Name, rowIndex)
            ' The Data column text of the current row is passed together with the shared
            ' configuration file path. No reload follows, because the stored records are not
            ' changed.
            INI_SharedFileHander.RestoreCurrentConfigurationString(BusinessLayer.EtlSharedClass.ConfigurationFilePath, cell.Value.ToString)
            MessageBox.Show(Me, "The configuration file has been updated.", "Restore Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ExceptionHelper.DisplayException("Restore Failed", ex, Me.Name, NameOf(BtnRestore_Click), "", False)
        End Try
    End Sub

    Private Sub BtnExit_Click(sender As Object, e As EventArgs) Handles BtnExit.Click
        Me.Close()
    End Sub

#End Region

#Region "Grid View Clicks"


    Private Sub DataGridView1_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellEnter
        Try
            ' With no rows the preview is cleared; otherwise, whatever column is entered, the
            ' preview shows the Data column of that row.
            If DataGridView1 Is Nothing OrElse DataGridView1.RowCount = 0 Then
                RichTextBox1.Text = ""
                Exit Sub
            End If
            Dim cell As DataGridViewCell = DataGridView1.Item(DataDataGridViewTextBoxColumn.Name, e.RowIndex)
            If cell Is Nothing Then
                RichTextBox1.Text = ""
                Exit Sub
            End If
            RichTextBox1.Text = cell.Value.ToString
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, NameOf(DataGridView1_CellEnter), "", False)

        End Try
    End Sub
#End Region

#Region "Richtext Box context menu Items"
    '
    '================================ RICHTEXTBOX CONTEXT MENU ITEMS 

    '                                 'Select All Button
    '                                 'Copy Button

    '    Sub Routines to change the zoom property:
    '     The zoom property dynamically changes the font size.


    Private Sub ContextMenuItemSelectAll_Click(sender As Object, e As EventArgs) Handles ContextMenuItemSelectAll.Click
        Try
            RichTextBox1.SelectAll()
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, NameOf(ContextMenuItemSelectAll_Click), "", False)
        End Try
    End Sub
    Private Sub ContextMenuItemCopy_Click(sender As Object, e As EventArgs) Handles ContextMenuItemCopy.Click
        Try
            Dim selectedText As String = RichTextBox1.SelectedText
            If String.IsNullOrEmpty(selectedText) Then Exit Sub
            My.Computer.Clipboard.SetText(selectedText)

        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, NameOf(ContextMenuItemCopy_Click), "", False)
        End Try
    End Sub


    Private Sub ContextMenuItemZoom_VisibleChanged(sender As Object, e As EventArgs) Handles ContextMenuStrip1.VisibleChanged
        Dim z As Single = RichTextBox1.ZoomFactor
        ' These settings match the keyboard limits: zoom out is enabled at 1 or more, zoom in
        ' below 2. Restore is enabled when the factor differs from 1 by more than 0.1, which gives
        ' a tolerance for Single rounding. At 0.75, zoom out is disabled and restore is enabled.
        If z >= 1 Then
            ContextMenuItemZoomOut.Enabled = True
        Else
            ContextMenuItemZoomOut.Enabled = False
        End If
        If z < 2 Then
            ContextMenuItemZoomIn.Enabled = True
        Else
            ContextMenuItemZoomIn.Enabled = False
        End If
        If Math.Abs(z - 1) > 0.1 Then
            ContextMenuItemZoomRestoreDefault.Enabled = True
        Else
            ContextMenuItemZoomRestoreDefault.Enabled = False
        End If
    End Sub
    Private Sub ContextMenuItemZoomRestoreDefault_Click(sender As Object, e As EventArgs) Handles ContextMenuItemZoomRestoreDefault.Click
        Try
            RichTextBox1.ZoomFactor = 1
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, NameOf(ContextMenuItemZoomRestoreDefault_Click), "", False)
        End Try
    End Sub
    Private Sub ContextMenuItemZoomOut_Click(sender As Object, e As EventArgs) Handles ContextMenuItemZoomOut.Click
        'zoom the selected Rich Textbox using the context Menu. 
        Try
            ' Stops at 0.75: from 1 one step gives 0.75, and the next click exits here.
            If RichTextBox1.ZoomFactor <= 0.75 Then Exit Sub
            RichTextBox1.ZoomFactor -= 0.25
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, NameOf(ContextMenuItemZoomOut_Click), "", False)
        End Try
    End Sub

    Private Sub ContextMenuItemZoomIn_Click(sender As Object, e As EventArgs) Handles ContextMenuItemZoomIn.Click
        'zoom the selected Rich Textbox using the context Menu. 
        Try
            ' The guard exits only above 2, so a click at exactly 2 would step to 2.25; at 2,
            ' however, the VisibleChanged handler has already disabled this item.
            If RichTextBox1.ZoomFactor > 2 Then Exit Sub
            RichTextBox1.ZoomFactor += 0.25
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, NameOf(ContextMenuItemZoomIn_Click), "", False)
        End Try
    End Sub

#End Region


#Region " Update Lists "
    'Update the list.
    Private Sub RefreshDataOnly()
        ' The wait cursor is reset in Finally even if the load throws. The exception still reaches
        ' the caller: the constructor, or BtnDelete_Click's Catch through LoadData.
        Me.Cursor = Cursors.WaitCursor
        Try
            _listItems = ConfigurationCollections.LoadConfigurationList()

        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub UpdateDataDisplay()
        'Update grid and labels
        ConfigurationBindingSource1.DataSource = Nothing
        ' The suffix keeps the grammar right: a count of 1 gives "You have 1 configuration
        ' saved.", while 0 or 3 give "configurations".
        Dim ss As String = ""
        If _listItems.Count <> 1 Then ss = "s"
        LblCount.Text = String.Format("You have {0} configuration{1} saved.", _listItems.Count, ss)
        ' Wrapping the list in a SortableBindingList lets the grid sort by column. The DataSource
        ' is cleared beforehand so that the grid detaches from the old list before the new one is
        ' bound.
        ConfigurationBindingSource1.DataSource = New SortableBindingList(Of Data.Configuration)(_listItems)
        ' Both buttons are enabled after a reload only while the list has rows.
        BtnDelete.Enabled = _listItems.Count > 0
        BtnRestore.Enabled = _listItems.Count > 0
    End Sub
    Private Sub LoadData()
        ' The order matters, because UpdateDataDisplay reads whatever _listItems currently holds.
        RefreshDataOnly()
        UpdateDataDisplay()
    End Sub
#End Region
End Class
