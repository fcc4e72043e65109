<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmCorporateV10Main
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmCorporateV10Main))
        Me.LblLicensedTo = New System.Windows.Forms.Label()
        Me.PnlMain = New System.Windows.Forms.Panel()
        Me.LblIsLicensed = New System.Windows.Forms.Label()
        Me.LblKey = New System.Windows.Forms.Label()
        Me.LblVersion = New System.Windows.Forms.Label()
        Me.LblExtractsAvailable = New System.Windows.Forms.Label()
        Me.BtnExit = New System.Windows.Forms.Button()
        Me.BtnNext = New System.Windows.Forms.Button()
        Me.ListAvailableItems = New System.Windows.Forms.ListBox()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ToolStripConfigMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemSaveConfig = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemRestore = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItemOperationsUserDefindFields = New System.Windows.Forms.ToolStripMenuItem()
        Me.PnlMain.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LblLicensedTo
        '
        Me.LblLicensedTo.BackColor = System.Drawing.SystemColors.Control
        Me.LblLicensedTo.Dock = System.Windows.Forms.DockStyle.Top
        Me.LblLicensedTo.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblLicensedTo.Location = New System.Drawing.Point(0, 24)
        Me.LblLicensedTo.Name = "LblLicensedTo"
        Me.LblLicensedTo.Size = New System.Drawing.Size(375, 29)
        Me.LblLicensedTo.TabIndex = 0
        Me.LblLicensedTo.Text = "Name"
        Me.LblLicensedTo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.LblLicensedTo.UseMnemonic = False
        '
        'PnlMain
        '
        Me.PnlMain.BackColor = System.Drawing.Color.Transparent
        Me.PnlMain.Controls.Add(Me.LblIsLicensed)
        Me.PnlMain.Controls.Add(Me.LblKey)
        Me.PnlMain.Controls.Add(Me.LblVersion)
        Me.PnlMain.Controls.Add(Me.LblExtractsAvailable)
        Me.PnlMain.Controls.Add(Me.BtnExit)
        Me.PnlMain.Controls.Add(Me.BtnNext)
        Me.PnlMain.Controls.Add(Me.ListAvailableItems)
        Me.PnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlMain.Location = New System.Drawing.Point(0, 53)
        Me.PnlMain.Name = "PnlMain"
        Me.PnlMain.Size = New System.Drawing.Size(375, 229)
        Me.PnlMain.TabIndex = 2
        '
        'LblIsLicensed
        '
        Me.LblIsLicensed.AutoSize = True
        Me.LblIsLicensed.Location = New System.Drawing.Point(12, 184)
        Me.LblIsLicensed.Name = "LblIsLicensed"
        Me.LblIsLicensed.Size = New System.Drawing.Size(147, 13)
        Me.LblIsLicensed.TabIndex = 6
        Me.LblIsLicensed.Text = "Licensed Corporate Organizer"
        '
        'LblKey
        '
        Me.LblKey.AutoSize = True
        Me.LblKey.Location = New System.Drawing.Point(12, 199)
        Me.LblKey.Name = "LblKey"
        Me.LblKey.Size = New System.Drawing.Size(25, 13)
        Me.LblKey.TabIndex = 6
        Me.LblKey.Text = "Key"
        '
        'LblVersion
        '
        Me.LblVersion.Location = New System.Drawing.Point(259, 8)
        Me.LblVersion.Name = "LblVersion"
        Me.LblVersion.Size = New System.Drawing.Size(106, 16)
        Me.LblVersion.TabIndex = 5
        Me.LblVersion.Text = "Version 1000"
        Me.LblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblExtractsAvailable
        '
        Me.LblExtractsAvailable.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblExtractsAvailable.Location = New System.Drawing.Point(11, 8)
        Me.LblExtractsAvailable.Name = "LblExtractsAvailable"
        Me.LblExtractsAvailable.Size = New System.Drawing.Size(234, 16)
        Me.LblExtractsAvailable.TabIndex = 3
        Me.LblExtractsAvailable.Text = "Label3"
        '
        'BtnExit
        '
        Me.BtnExit.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnExit.Image = My.Resources.Resources.ExitForm_24
        Me.BtnExit.Location = New System.Drawing.Point(305, 151)
        Me.BtnExit.Name = "BtnExit"
        Me.BtnExit.Size = New System.Drawing.Size(58, 62)
        Me.BtnExit.TabIndex = 5
        Me.BtnExit.Text = " Exit"
        Me.BtnExit.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnExit.UseVisualStyleBackColor = True
        '
        'BtnNext
        '
        Me.BtnNext.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnNext.Image = My.Resources.Resources.ForwardArrow_24
        Me.BtnNext.Location = New System.Drawing.Point(241, 151)
        Me.BtnNext.Name = "BtnNext"
        Me.BtnNext.Size = New System.Drawing.Size(58, 62)
        Me.BtnNext.TabIndex = 4
        Me.BtnNext.Text = "Next"
        Me.BtnNext.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnNext.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnNext.UseVisualStyleBackColor = True
        '
        'ListAvailableItems
        '
        Me.ListAvailableItems.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListAvailableItems.FormattingEnabled = True
        Me.ListAvailableItems.ItemHeight = 14
        Me.ListAvailableItems.Location = New System.Drawing.Point(12, 24)
        Me.ListAvailableItems.Name = "ListAvailableItems"
        Me.ListAvailableItems.Size = New System.Drawing.Size(351, 116)
        Me.ListAvailableItems.TabIndex = 0
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripConfigMenu})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(375, 24)
        Me.MenuStrip1.TabIndex = 3
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ToolStripConfigMenu
        '
        Me.ToolStripConfigMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemEdit, Me.ToolStripMenuItemSaveConfig, Me.ToolStripMenuItemRestore, Me.ToolStripSeparator1, Me.ToolStripMenuItemOperationsUserDefindFields})
        Me.ToolStripConfigMenu.Name = "ToolStripConfigMenu"
        Me.ToolStripConfigMenu.Size = New System.Drawing.Size(93, 20)
        Me.ToolStripConfigMenu.Text = "Configuration"
        '
        'ToolStripMenuItemEdit
        '
        Me.ToolStripMenuItemEdit.Name = "ToolStripMenuItemEdit"
        Me.ToolStripMenuItemEdit.Size = New System.Drawing.Size(268, 22)
        Me.ToolStripMenuItemEdit.Text = "Edit Current Configuration"
        '
        'ToolStripMenuItemSaveConfig
        '
        Me.ToolStripMenuItemSaveConfig.Name = "ToolStripMenuItemSaveConfig"
        Me.ToolStripMenuItemSaveConfig.Size = New System.Drawing.Size(268, 22)
        Me.ToolStripMenuItemSaveConfig.Text = "Save Current Configuration"
        Me.ToolStripMenuItemSaveConfig.ToolTipText = "Store the current configuration in the database.  " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "You may have multiple configuration" & _
    " stored."
        '
        'ToolStripMenuItemRestore
        '
        Me.ToolStripMenuItemRestore.Name = "ToolStripMenuItemRestore"
        Me.ToolStripMenuItemRestore.Size = New System.Drawing.Size(268, 22)
        Me.ToolStripMenuItemRestore.Text = "Restore a Configuration"
        Me.ToolStripMenuItemRestore.ToolTipText = "Allows you to recover an older Configuration that has been stored in the database" & _
    "."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(265, 6)
        '
        'ToolStripMenuItemOperationsUserDefindFields
        '
        Me.ToolStripMenuItemOperationsUserDefindFields.Name = "ToolStripMenuItemOperationsUserDefindFields"
        Me.ToolStripMenuItemOperationsUserDefindFields.Size = New System.Drawing.Size(268, 22)
        Me.ToolStripMenuItemOperationsUserDefindFields.Text = "Operations User Defined Fields Setup"
        '
        'FrmCorporateV10Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(375, 282)
        Me.Controls.Add(Me.PnlMain)
        Me.Controls.Add(Me.LblLicensedTo)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmCorporateV10Main"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Zalnevel Corporate Organizer"
        Me.PnlMain.ResumeLayout(False)
        Me.PnlMain.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblLicensedTo As System.Windows.Forms.Label
    Friend WithEvents PnlMain As System.Windows.Forms.Panel
    Friend WithEvents ListAvailableItems As System.Windows.Forms.ListBox
    Friend WithEvents BtnExit As System.Windows.Forms.Button
    Friend WithEvents BtnNext As System.Windows.Forms.Button
    Friend WithEvents LblExtractsAvailable As System.Windows.Forms.Label
    Friend WithEvents LblVersion As System.Windows.Forms.Label
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolStripConfigMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemSaveConfig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemRestore As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItemOperationsUserDefindFields As ToolStripMenuItem
    Friend WithEvents LblKey As Label
    Friend WithEvents LblIsLicensed As Label
End Class
