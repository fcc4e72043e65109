<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmGenericEtlOperations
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
        Me.LblCenterName = New System.Windows.Forms.Label()
        Me.Cbx_Regions = New System.Windows.Forms.ComboBox()
        Me.Cbx_PeriodEndingDate = New System.Windows.Forms.ComboBox()
        Me.TB_WorkBookPath = New System.Windows.Forms.TextBox()
        Me.TB_WorkSheet = New System.Windows.Forms.TextBox()
        Me.BtnExit = New System.Windows.Forms.Button()
        Me.BtnStart = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LblWorkBookPath = New System.Windows.Forms.Label()
        Me.LblWorkSheet = New System.Windows.Forms.Label()
        Me.PB_Ops = New System.Windows.Forms.ProgressBar()
        Me.LblProgress = New System.Windows.Forms.Label()
        Me.BtnFolders = New System.Windows.Forms.Button()
        Me.BtnDate = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblCenterName
        '
        Me.LblCenterName.Dock = System.Windows.Forms.DockStyle.Top
        Me.LblCenterName.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblCenterName.Location = New System.Drawing.Point(0, 0)
        Me.LblCenterName.Name = "LblCenterName"
        Me.LblCenterName.Size = New System.Drawing.Size(500, 29)
        Me.LblCenterName.TabIndex = 0
        Me.LblCenterName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.LblCenterName.UseMnemonic = False
        '
        'Cbx_Regions
        '
        Me.Cbx_Regions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Cbx_Regions.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cbx_Regions.FormattingEnabled = True
        Me.Cbx_Regions.Location = New System.Drawing.Point(12, 58)
        Me.Cbx_Regions.Name = "Cbx_Regions"
        Me.Cbx_Regions.Size = New System.Drawing.Size(318, 22)
        Me.Cbx_Regions.TabIndex = 1
        '
        'Cbx_PeriodEndingDate
        '
        Me.Cbx_PeriodEndingDate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Cbx_PeriodEndingDate.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cbx_PeriodEndingDate.FormattingEnabled = True
        Me.Cbx_PeriodEndingDate.Location = New System.Drawing.Point(336, 58)
        Me.Cbx_PeriodEndingDate.Name = "Cbx_PeriodEndingDate"
        Me.Cbx_PeriodEndingDate.Size = New System.Drawing.Size(120, 22)
        Me.Cbx_PeriodEndingDate.TabIndex = 2
        '
        'TB_WorkBookPath
        '
        Me.TB_WorkBookPath.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TB_WorkBookPath.Location = New System.Drawing.Point(12, 100)
        Me.TB_WorkBookPath.Name = "TB_WorkBookPath"
        Me.TB_WorkBookPath.ReadOnly = True
        Me.TB_WorkBookPath.Size = New System.Drawing.Size(444, 22)
        Me.TB_WorkBookPath.TabIndex = 4
        Me.TB_WorkBookPath.TabStop = False
        '
        'TB_WorkSheet
        '
        Me.TB_WorkSheet.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TB_WorkSheet.Location = New System.Drawing.Point(12, 141)
        Me.TB_WorkSheet.Name = "TB_WorkSheet"
        Me.TB_WorkSheet.Size = New System.Drawing.Size(318, 22)
        Me.TB_WorkSheet.TabIndex = 6
        '
        'BtnExit
        '
        Me.BtnExit.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnExit.Image = My.Resources.Resources.ExitForm_24
        Me.BtnExit.Location = New System.Drawing.Point(430, 141)
        Me.BtnExit.Name = "BtnExit"
        Me.BtnExit.Size = New System.Drawing.Size(58, 62)
        Me.BtnExit.TabIndex = 9
        Me.BtnExit.Text = " Exit"
        Me.BtnExit.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnExit.UseVisualStyleBackColor = True
        '
        'BtnStart
        '
        Me.BtnStart.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnStart.Image = My.Resources.Resources.ExportDoc24
        Me.BtnStart.Location = New System.Drawing.Point(366, 141)
        Me.BtnStart.Name = "BtnStart"
        Me.BtnStart.Size = New System.Drawing.Size(58, 62)
        Me.BtnStart.TabIndex = 8
        Me.BtnStart.Text = "Next"
        Me.BtnStart.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnStart.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnStart.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(11, 42)
        Me.Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(49, 14)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Regions"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(336, 41)
        Me.Label3.Margin = New System.Windows.Forms.Padding(0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 14)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Period Ending Date"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblWorkBookPath
        '
        Me.LblWorkBookPath.AutoSize = True
        Me.LblWorkBookPath.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblWorkBookPath.Location = New System.Drawing.Point(11, 84)
        Me.LblWorkBookPath.Margin = New System.Windows.Forms.Padding(0)
        Me.LblWorkBookPath.Name = "LblWorkBookPath"
        Me.LblWorkBookPath.Size = New System.Drawing.Size(96, 14)
        Me.LblWorkBookPath.TabIndex = 8
        Me.LblWorkBookPath.Text = "Using Workbook"
        Me.LblWorkBookPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblWorkSheet
        '
        Me.LblWorkSheet.AutoSize = True
        Me.LblWorkSheet.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblWorkSheet.Location = New System.Drawing.Point(11, 126)
        Me.LblWorkSheet.Margin = New System.Windows.Forms.Padding(0)
        Me.LblWorkSheet.Name = "LblWorkSheet"
        Me.LblWorkSheet.Size = New System.Drawing.Size(100, 14)
        Me.LblWorkSheet.TabIndex = 8
        Me.LblWorkSheet.Text = "Using Worksheet"
        Me.LblWorkSheet.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PB_Ops
        '
        Me.PB_Ops.Location = New System.Drawing.Point(13, 183)
        Me.PB_Ops.Name = "PB_Ops"
        Me.PB_Ops.Size = New System.Drawing.Size(317, 20)
        Me.PB_Ops.Step = 1
        Me.PB_Ops.TabIndex = 7
        Me.PB_Ops.UseWaitCursor = True
        Me.PB_Ops.Visible = False
        '
        'LblProgress
        '
        Me.LblProgress.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblProgress.Location = New System.Drawing.Point(12, 166)
        Me.LblProgress.Name = "LblProgress"
        Me.LblProgress.Size = New System.Drawing.Size(318, 14)
        Me.LblProgress.TabIndex = 10
        '
        'BtnFolders
        '
        Me.BtnFolders.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnFolders.Location = New System.Drawing.Point(461, 99)
        Me.BtnFolders.Margin = New System.Windows.Forms.Padding(0)
        Me.BtnFolders.Name = "BtnFolders"
        Me.BtnFolders.Size = New System.Drawing.Size(27, 24)
        Me.BtnFolders.TabIndex = 5
        Me.BtnFolders.Text = "..."
        Me.BtnFolders.UseVisualStyleBackColor = True
        '
        'BtnDate
        '
        Me.BtnDate.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnDate.Location = New System.Drawing.Point(461, 57)
        Me.BtnDate.Margin = New System.Windows.Forms.Padding(0)
        Me.BtnDate.Name = "BtnDate"
        Me.BtnDate.Size = New System.Drawing.Size(27, 24)
        Me.BtnDate.TabIndex = 3
        Me.BtnDate.Text = "..."
        Me.BtnDate.UseVisualStyleBackColor = True
        '
        'FrmGenericEtlOperations
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(500, 211)
        Me.Controls.Add(Me.BtnDate)
        Me.Controls.Add(Me.BtnFolders)
        Me.Controls.Add(Me.LblProgress)
        Me.Controls.Add(Me.PB_Ops)
        Me.Controls.Add(Me.LblWorkSheet)
        Me.Controls.Add(Me.LblWorkBookPath)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnExit)
        Me.Controls.Add(Me.BtnStart)
        Me.Controls.Add(Me.TB_WorkBookPath)
        Me.Controls.Add(Me.TB_WorkSheet)
        Me.Controls.Add(Me.Cbx_PeriodEndingDate)
        Me.Controls.Add(Me.Cbx_Regions)
        Me.Controls.Add(Me.LblCenterName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmGenericEtlOperations"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Operations"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblCenterName As System.Windows.Forms.Label
    Friend WithEvents Cbx_Regions As System.Windows.Forms.ComboBox
    Friend WithEvents Cbx_PeriodEndingDate As System.Windows.Forms.ComboBox
    Friend WithEvents TB_WorkBookPath As System.Windows.Forms.TextBox
    Friend WithEvents TB_WorkSheet As System.Windows.Forms.TextBox
    Friend WithEvents BtnExit As System.Windows.Forms.Button
    Friend WithEvents BtnStart As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LblWorkBookPath As System.Windows.Forms.Label
    Friend WithEvents LblWorkSheet As System.Windows.Forms.Label
    Friend WithEvents PB_Ops As System.Windows.Forms.ProgressBar
    Friend WithEvents LblProgress As System.Windows.Forms.Label
    Friend WithEvents BtnFolders As Button
    Friend WithEvents BtnDate As Button
End Class
