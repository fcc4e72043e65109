<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmRestoreConfiguration
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.BtnRestore = New System.Windows.Forms.Button()
        Me.BtnExit = New System.Windows.Forms.Button()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.ConfigIDDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UserIDDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ConfigDateDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.NotesDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ConfigurationBindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ContextMenuItemSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuItemCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuItemZoom = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuItemZoomIn = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuItemZoomOut = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuItemZoomRestoreDefault = New System.Windows.Forms.ToolStripMenuItem()
        Me.BtnDelete = New System.Windows.Forms.Button()
        Me.LblCount = New System.Windows.Forms.Label()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ConfigurationBindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnRestore
        '
        Me.BtnRestore.Image = My.Resources.Resources.Replace_24
        Me.BtnRestore.Location = New System.Drawing.Point(329, 453)
        Me.BtnRestore.Name = "BtnRestore"
        Me.BtnRestore.Size = New System.Drawing.Size(58, 62)
        Me.BtnRestore.TabIndex = 3
        Me.BtnRestore.Text = "Restore"
        Me.BtnRestore.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnRestore.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnRestore.UseVisualStyleBackColor = True
        '
        'BtnExit
        '
        Me.BtnExit.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnExit.Image = My.Resources.Resources.ExitForm_24
        Me.BtnExit.Location = New System.Drawing.Point(393, 453)
        Me.BtnExit.Name = "BtnExit"
        Me.BtnExit.Size = New System.Drawing.Size(58, 62)
        Me.BtnExit.TabIndex = 4
        Me.BtnExit.Text = " Exit"
        Me.BtnExit.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnExit.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AutoGenerateColumns = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ConfigIDDataGridViewTextBoxColumn, Me.UserIDDataGridViewTextBoxColumn, Me.ConfigDateDataGridViewTextBoxColumn, Me.NotesDataGridViewTextBoxColumn, Me.DataDataGridViewTextBoxColumn})
        Me.DataGridView1.DataSource = Me.ConfigurationBindingSource1
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridView1.Location = New System.Drawing.Point(12, 21)
        Me.DataGridView1.MultiSelect = False
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.Size = New System.Drawing.Size(439, 160)
        Me.DataGridView1.TabIndex = 0
        '
        'ConfigIDDataGridViewTextBoxColumn
        '
        Me.ConfigIDDataGridViewTextBoxColumn.DataPropertyName = "ConfigID"
        Me.ConfigIDDataGridViewTextBoxColumn.HeaderText = "ConfigID"
        Me.ConfigIDDataGridViewTextBoxColumn.Name = "ConfigIDDataGridViewTextBoxColumn"
        Me.ConfigIDDataGridViewTextBoxColumn.ReadOnly = True
        Me.ConfigIDDataGridViewTextBoxColumn.Visible = False
        '
        'UserIDDataGridViewTextBoxColumn
        '
        Me.UserIDDataGridViewTextBoxColumn.DataPropertyName = "UserID"
        Me.UserIDDataGridViewTextBoxColumn.HeaderText = "UserID"
        Me.UserIDDataGridViewTextBoxColumn.Name = "UserIDDataGridViewTextBoxColumn"
        Me.UserIDDataGridViewTextBoxColumn.ReadOnly = True
        Me.UserIDDataGridViewTextBoxColumn.Visible = False
        '
        'ConfigDateDataGridViewTextBoxColumn
        '
        Me.ConfigDateDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.ConfigDateDataGridViewTextBoxColumn.DataPropertyName = "ConfigDate"
        Me.ConfigDateDataGridViewTextBoxColumn.HeaderText = "Date Stored"
        Me.ConfigDateDataGridViewTextBoxColumn.MinimumWidth = 180
        Me.ConfigDateDataGridViewTextBoxColumn.Name = "ConfigDateDataGridViewTextBoxColumn"
        Me.ConfigDateDataGridViewTextBoxColumn.ReadOnly = True
        Me.ConfigDateDataGridViewTextBoxColumn.Width = 180
        '
        'NotesDataGridViewTextBoxColumn
        '
        Me.NotesDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.NotesDataGridViewTextBoxColumn.DataPropertyName = "Notes"
        Me.NotesDataGridViewTextBoxColumn.HeaderText = "Description"
        Me.NotesDataGridViewTextBoxColumn.Name = "NotesDataGridViewTextBoxColumn"
        Me.NotesDataGridViewTextBoxColumn.ReadOnly = True
        '
        'DataDataGridViewTextBoxColumn
        '
        Me.DataDataGridViewTextBoxColumn.DataPropertyName = "Data"
        Me.DataDataGridViewTextBoxColumn.HeaderText = "Data"
        Me.DataDataGridViewTextBoxColumn.Name = "DataDataGridViewTextBoxColumn"
        Me.DataDataGridViewTextBoxColumn.ReadOnly = True
        Me.DataDataGridViewTextBoxColumn.Visible = False
        '
        'ConfigurationBindingSource1
        '
        Me.ConfigurationBindingSource1.DataSource = GetType(CorporateV10.Data.Configuration)
        '
        'RichTextBox1
        '
        Me.RichTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.RichTextBox1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.RichTextBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RichTextBox1.Location = New System.Drawing.Point(12, 187)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.ReadOnly = True
        Me.RichTextBox1.Size = New System.Drawing.Size(439, 260)
        Me.RichTextBox1.TabIndex = 1
        Me.RichTextBox1.Text = ""
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContextMenuItemSelectAll, Me.ContextMenuItemCopy, Me.ContextMenuItemZoom})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(171, 70)
        '
        'ContextMenuItemSelectAll
        '
        Me.ContextMenuItemSelectAll.Name = "ContextMenuItemSelectAll"
        Me.ContextMenuItemSelectAll.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.ContextMenuItemSelectAll.Size = New System.Drawing.Size(170, 22)
        Me.ContextMenuItemSelectAll.Text = "Select ALL"
        '
        'ContextMenuItemCopy
        '
        Me.ContextMenuItemCopy.Name = "ContextMenuItemCopy"
        Me.ContextMenuItemCopy.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.ContextMenuItemCopy.Size = New System.Drawing.Size(170, 22)
        Me.ContextMenuItemCopy.Text = "Copy"
        '
        'ContextMenuItemZoom
        '
        Me.ContextMenuItemZoom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContextMenuItemZoomIn, Me.ContextMenuItemZoomOut, Me.ContextMenuItemZoomRestoreDefault})
        Me.ContextMenuItemZoom.Name = "ContextMenuItemZoom"
        Me.ContextMenuItemZoom.Size = New System.Drawing.Size(170, 22)
        Me.ContextMenuItemZoom.Text = "Zoom"
        '
        'ContextMenuItemZoomIn
        '
        Me.ContextMenuItemZoomIn.Name = "ContextMenuItemZoomIn"
        Me.ContextMenuItemZoomIn.ShortcutKeyDisplayString = "Ctrl + Up Arrow"
        Me.ContextMenuItemZoomIn.Size = New System.Drawing.Size(235, 22)
        Me.ContextMenuItemZoomIn.Text = "Zoom In"
        '
        'ContextMenuItemZoomOut
        '
        Me.ContextMenuItemZoomOut.Name = "ContextMenuItemZoomOut"
        Me.ContextMenuItemZoomOut.ShortcutKeyDisplayString = "Ctrl + Down Arrow"
        Me.ContextMenuItemZoomOut.Size = New System.Drawing.Size(235, 22)
        Me.ContextMenuItemZoomOut.Text = "Zoom Out"
        '
        'ContextMenuItemZoomRestoreDefault
        '
        Me.ContextMenuItemZoomRestoreDefault.Name = "ContextMenuItemZoomRestoreDefault"
        Me.ContextMenuItemZoomRestoreDefault.ShortcutKeyDisplayString = "Ctrl + U"
        Me.ContextMenuItemZoomRestoreDefault.Size = New System.Drawing.Size(235, 22)
        Me.ContextMenuItemZoomRestoreDefault.Text = "Restore Default"
        '
        'BtnDelete
        '
        Me.BtnDelete.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnDelete.Image = My.Resources.Resources.DeleteDocument_24
        Me.BtnDelete.Location = New System.Drawing.Point(265, 453)
        Me.BtnDelete.Name = "BtnDelete"
        Me.BtnDelete.Size = New System.Drawing.Size(58, 62)
        Me.BtnDelete.TabIndex = 2
        Me.BtnDelete.Text = "Delete"
        Me.BtnDelete.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnDelete.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnDelete.UseVisualStyleBackColor = True
        '
        'LblCount
        '
        Me.LblCount.AutoSize = True
        Me.LblCount.Location = New System.Drawing.Point(13, 5)
        Me.LblCount.Name = "LblCount"
        Me.LblCount.Size = New System.Drawing.Size(97, 13)
        Me.LblCount.TabIndex = 5
        Me.LblCount.Text = "Count Display Area"
        '
        'FrmRestoreConfiguration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(459, 526)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblCount)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.BtnExit)
        Me.Controls.Add(Me.BtnDelete)
        Me.Controls.Add(Me.BtnRestore)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.Name = "FrmRestoreConfiguration"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Restore a Configuration"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ConfigurationBindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtnRestore As Button
    Friend WithEvents BtnExit As Button
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents RichTextBox1 As RichTextBox
    Friend WithEvents BtnDelete As Button
    Friend WithEvents ConfigIDDataGridViewTextBoxColumn As DataGridViewTextBoxColumn
    Friend WithEvents UserIDDataGridViewTextBoxColumn As DataGridViewTextBoxColumn
    Friend WithEvents ConfigDateDataGridViewTextBoxColumn As DataGridViewTextBoxColumn
    Friend WithEvents NotesDataGridViewTextBoxColumn As DataGridViewTextBoxColumn
    Friend WithEvents DataDataGridViewTextBoxColumn As DataGridViewTextBoxColumn
    Friend WithEvents ConfigurationBindingSource1 As BindingSource
    Friend WithEvents LblCount As Label
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents ContextMenuItemSelectAll As ToolStripMenuItem
    Friend WithEvents ContextMenuItemCopy As ToolStripMenuItem
    Friend WithEvents ContextMenuItemZoom As ToolStripMenuItem
    Friend WithEvents ContextMenuItemZoomIn As ToolStripMenuItem
    Friend WithEvents ContextMenuItemZoomOut As ToolStripMenuItem
    Friend WithEvents ContextMenuItemZoomRestoreDefault As ToolStripMenuItem
End Class
