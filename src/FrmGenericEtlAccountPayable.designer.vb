<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmGenericEtlAccountPayable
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
        Me.Label3 = New System.Windows.Forms.Label
        Me.BtnExit = New System.Windows.Forms.Button
        Me.BtnStart = New System.Windows.Forms.Button
        Me.Cbx_PeriodEndingDate = New System.Windows.Forms.ComboBox
        Me.LblOutputFolder = New System.Windows.Forms.Label
        Me.BtnFolders = New System.Windows.Forms.Button
        Me.TB_OutputFolder = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Cbx_Schools = New System.Windows.Forms.ComboBox
        Me.LblCenterName = New System.Windows.Forms.Label
        Me.BtnPush = New System.Windows.Forms.Button
        Me.BtnUnreconcile = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(330, 42)
        Me.Label3.Margin = New System.Windows.Forms.Padding(0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 14)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Period Ending Date"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BtnExit
        '
        Me.BtnExit.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnExit.Image = My.Resources.Resources.ExitForm_24
        Me.BtnExit.Location = New System.Drawing.Point(408, 149)
        Me.BtnExit.Name = "BtnExit"
        Me.BtnExit.Size = New System.Drawing.Size(58, 62)
        Me.BtnExit.TabIndex = 6
        Me.BtnExit.Text = " Exit"
        Me.BtnExit.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnExit.UseVisualStyleBackColor = True
        '
        'BtnStart
        '
        Me.BtnStart.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnStart.Image = My.Resources.Resources.ExportDoc24
        Me.BtnStart.Location = New System.Drawing.Point(344, 149)
        Me.BtnStart.Name = "BtnStart"
        Me.BtnStart.Size = New System.Drawing.Size(58, 62)
        Me.BtnStart.TabIndex = 5
        Me.BtnStart.Text = "Next"
        Me.BtnStart.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnStart.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnStart.UseVisualStyleBackColor = True
        '
        'Cbx_PeriodEndingDate
        '
        Me.Cbx_PeriodEndingDate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Cbx_PeriodEndingDate.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cbx_PeriodEndingDate.FormattingEnabled = True
        Me.Cbx_PeriodEndingDate.Location = New System.Drawing.Point(333, 58)
        Me.Cbx_PeriodEndingDate.Name = "Cbx_PeriodEndingDate"
        Me.Cbx_PeriodEndingDate.Size = New System.Drawing.Size(133, 22)
        Me.Cbx_PeriodEndingDate.TabIndex = 1
        '
        'LblOutputFolder
        '
        Me.LblOutputFolder.AutoSize = True
        Me.LblOutputFolder.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblOutputFolder.Location = New System.Drawing.Point(11, 97)
        Me.LblOutputFolder.Margin = New System.Windows.Forms.Padding(0)
        Me.LblOutputFolder.Name = "LblOutputFolder"
        Me.LblOutputFolder.Size = New System.Drawing.Size(79, 14)
        Me.LblOutputFolder.TabIndex = 15
        Me.LblOutputFolder.Text = "Ouput Folder"
        Me.LblOutputFolder.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BtnFolders
        '
        Me.BtnFolders.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnFolders.Location = New System.Drawing.Point(439, 111)
        Me.BtnFolders.Margin = New System.Windows.Forms.Padding(0)
        Me.BtnFolders.Name = "BtnFolders"
        Me.BtnFolders.Size = New System.Drawing.Size(27, 24)
        Me.BtnFolders.TabIndex = 2
        Me.BtnFolders.Text = "..."
        Me.BtnFolders.UseVisualStyleBackColor = True
        '
        'TB_OutputFolder
        '
        Me.TB_OutputFolder.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TB_OutputFolder.Location = New System.Drawing.Point(12, 113)
        Me.TB_OutputFolder.Name = "TB_OutputFolder"
        Me.TB_OutputFolder.ReadOnly = True
        Me.TB_OutputFolder.Size = New System.Drawing.Size(406, 22)
        Me.TB_OutputFolder.TabIndex = 13
        Me.TB_OutputFolder.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(11, 42)
        Me.Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(102, 14)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "School To Export"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Cbx_Schools
        '
        Me.Cbx_Schools.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Cbx_Schools.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cbx_Schools.FormattingEnabled = True
        Me.Cbx_Schools.Location = New System.Drawing.Point(12, 58)
        Me.Cbx_Schools.Name = "Cbx_Schools"
        Me.Cbx_Schools.Size = New System.Drawing.Size(306, 22)
        Me.Cbx_Schools.Sorted = True
        Me.Cbx_Schools.TabIndex = 0
        '
        'LblCenterName
        '
        Me.LblCenterName.Dock = System.Windows.Forms.DockStyle.Top
        Me.LblCenterName.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblCenterName.Location = New System.Drawing.Point(0, 0)
        Me.LblCenterName.Name = "LblCenterName"
        Me.LblCenterName.Size = New System.Drawing.Size(478, 29)
        Me.LblCenterName.TabIndex = 18
        Me.LblCenterName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.LblCenterName.UseMnemonic = False
        '
        'BtnPush
        '
        Me.BtnPush.Image = My.Resources.Resources.DatabaseRefresh_24
        Me.BtnPush.Location = New System.Drawing.Point(12, 149)
        Me.BtnPush.Name = "BtnPush"
        Me.BtnPush.Size = New System.Drawing.Size(58, 62)
        Me.BtnPush.TabIndex = 3
        Me.BtnPush.Text = "Push Vendors"
        Me.BtnPush.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnPush.UseVisualStyleBackColor = True
        '
        'BtnUnreconcile
        '
        Me.BtnUnreconcile.Image = My.Resources.Resources.DeleteBank_24
        Me.BtnUnreconcile.Location = New System.Drawing.Point(76, 149)
        Me.BtnUnreconcile.Name = "BtnUnreconcile"
        Me.BtnUnreconcile.Size = New System.Drawing.Size(58, 62)
        Me.BtnUnreconcile.TabIndex = 4
        Me.BtnUnreconcile.Text = "Unmark Checks"
        Me.BtnUnreconcile.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnUnreconcile.UseVisualStyleBackColor = True
        '
        'FrmGenericEtlAccountPayable
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(478, 223)
        Me.Controls.Add(Me.BtnUnreconcile)
        Me.Controls.Add(Me.BtnPush)
        Me.Controls.Add(Me.LblCenterName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Cbx_Schools)
        Me.Controls.Add(Me.LblOutputFolder)
        Me.Controls.Add(Me.BtnFolders)
        Me.Controls.Add(Me.TB_OutputFolder)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.BtnExit)
        Me.Controls.Add(Me.BtnStart)
        Me.Controls.Add(Me.Cbx_PeriodEndingDate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmGenericEtlAccountPayable"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Account Payable"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents BtnExit As System.Windows.Forms.Button
    Friend WithEvents BtnStart As System.Windows.Forms.Button
    Friend WithEvents Cbx_PeriodEndingDate As System.Windows.Forms.ComboBox
    Friend WithEvents LblOutputFolder As System.Windows.Forms.Label
    Friend WithEvents BtnFolders As System.Windows.Forms.Button
    Friend WithEvents TB_OutputFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Cbx_Schools As System.Windows.Forms.ComboBox
    Friend WithEvents LblCenterName As System.Windows.Forms.Label
    Friend WithEvents BtnPush As System.Windows.Forms.Button
    Friend WithEvents BtnUnreconcile As System.Windows.Forms.Button
End Class
