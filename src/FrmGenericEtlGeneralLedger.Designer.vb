<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmGenericEtlGeneralLedger
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblCenterName = New System.Windows.Forms.Label()
        Me.CbxRegions = New System.Windows.Forms.ComboBox()
        Me.CbxPeriodEndingDate = New System.Windows.Forms.ComboBox()
        Me.TBOptionalValue = New System.Windows.Forms.TextBox()
        Me.TBOutputFolder = New System.Windows.Forms.TextBox()
        Me.BtnFolders = New System.Windows.Forms.Button()
        Me.TBFilename = New System.Windows.Forms.TextBox()
        Me.BtnExit = New System.Windows.Forms.Button()
        Me.BtnStart = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LblOptionalCaption = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LblOutputFolder = New System.Windows.Forms.Label()
        Me.LblFileName = New System.Windows.Forms.Label()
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
        'CbxRegions
        '
        Me.CbxRegions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxRegions.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CbxRegions.FormattingEnabled = True
        Me.CbxRegions.Location = New System.Drawing.Point(12, 58)
        Me.CbxRegions.Name = "CbxRegions"
        Me.CbxRegions.Size = New System.Drawing.Size(318, 22)
        Me.CbxRegions.TabIndex = 1
        '
        'CbxPeriodEndingDate
        '
        Me.CbxPeriodEndingDate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxPeriodEndingDate.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CbxPeriodEndingDate.FormattingEnabled = True
        Me.CbxPeriodEndingDate.Location = New System.Drawing.Point(336, 58)
        Me.CbxPeriodEndingDate.Name = "CbxPeriodEndingDate"
        Me.CbxPeriodEndingDate.Size = New System.Drawing.Size(120, 22)
        Me.CbxPeriodEndingDate.TabIndex = 2
        '
        'TBOptionalValue
        '
        Me.TBOptionalValue.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBOptionalValue.Location = New System.Drawing.Point(12, 99)
        Me.TBOptionalValue.Name = "TBOptionalValue"
        Me.TBOptionalValue.Size = New System.Drawing.Size(170, 22)
        Me.TBOptionalValue.TabIndex = 4
        '
        'TBOutputFolder
        '
        Me.TBOutputFolder.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBOutputFolder.Location = New System.Drawing.Point(12, 140)
        Me.TBOutputFolder.Name = "TBOutputFolder"
        Me.TBOutputFolder.ReadOnly = True
        Me.TBOutputFolder.Size = New System.Drawing.Size(444, 22)
        Me.TBOutputFolder.TabIndex = 5
        Me.TBOutputFolder.TabStop = False
        '
        'BtnFolders
        '
        Me.BtnFolders.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnFolders.Location = New System.Drawing.Point(461, 139)
        Me.BtnFolders.Margin = New System.Windows.Forms.Padding(0)
        Me.BtnFolders.Name = "BtnFolders"
        Me.BtnFolders.Size = New System.Drawing.Size(27, 24)
        Me.BtnFolders.TabIndex = 6
        Me.BtnFolders.Text = "..."
        Me.BtnFolders.UseVisualStyleBackColor = True
        '
        'TBFilename
        '
        Me.TBFilename.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBFilename.Location = New System.Drawing.Point(12, 181)
        Me.TBFilename.Name = "TBFilename"
        Me.TBFilename.Size = New System.Drawing.Size(319, 22)
        Me.TBFilename.TabIndex = 7
        '
        'BtnExit
        '
        Me.BtnExit.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnExit.Image = My.Resources.Resources.ExitForm_24
        Me.BtnExit.Location = New System.Drawing.Point(430, 181)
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
        Me.BtnStart.Location = New System.Drawing.Point(366, 181)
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
        'LblOptionalCaption
        '
        Me.LblOptionalCaption.AutoSize = True
        Me.LblOptionalCaption.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblOptionalCaption.Location = New System.Drawing.Point(11, 83)
        Me.LblOptionalCaption.Margin = New System.Windows.Forms.Padding(0)
        Me.LblOptionalCaption.Name = "LblOptionalCaption"
        Me.LblOptionalCaption.Size = New System.Drawing.Size(52, 14)
        Me.LblOptionalCaption.TabIndex = 8
        Me.LblOptionalCaption.Text = "Optional"
        Me.LblOptionalCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(335, 42)
        Me.Label3.Margin = New System.Windows.Forms.Padding(0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 14)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Period Ending Date"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblOutputFolder
        '
        Me.LblOutputFolder.AutoSize = True
        Me.LblOutputFolder.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblOutputFolder.Location = New System.Drawing.Point(11, 124)
        Me.LblOutputFolder.Margin = New System.Windows.Forms.Padding(0)
        Me.LblOutputFolder.Name = "LblOutputFolder"
        Me.LblOutputFolder.Size = New System.Drawing.Size(79, 14)
        Me.LblOutputFolder.TabIndex = 8
        Me.LblOutputFolder.Text = "Ouput Folder"
        Me.LblOutputFolder.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblFileName
        '
        Me.LblFileName.AutoSize = True
        Me.LblFileName.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblFileName.Location = New System.Drawing.Point(11, 166)
        Me.LblFileName.Margin = New System.Windows.Forms.Padding(0)
        Me.LblFileName.Name = "LblFileName"
        Me.LblFileName.Size = New System.Drawing.Size(98, 14)
        Me.LblFileName.TabIndex = 8
        Me.LblFileName.Text = "Output Filename"
        Me.LblFileName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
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
        'FrmGenericEtlGeneralLedger
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(500, 251)
        Me.Controls.Add(Me.BtnDate)
        Me.Controls.Add(Me.LblFileName)
        Me.Controls.Add(Me.LblOutputFolder)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.LblOptionalCaption)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnExit)
        Me.Controls.Add(Me.BtnStart)
        Me.Controls.Add(Me.BtnFolders)
        Me.Controls.Add(Me.TBOutputFolder)
        Me.Controls.Add(Me.TBFilename)
        Me.Controls.Add(Me.TBOptionalValue)
        Me.Controls.Add(Me.CbxPeriodEndingDate)
        Me.Controls.Add(Me.CbxRegions)
        Me.Controls.Add(Me.LblCenterName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmGenericEtlGeneralLedger"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "General Ledger"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblCenterName As System.Windows.Forms.Label
    Friend WithEvents CbxRegions As System.Windows.Forms.ComboBox
    Friend WithEvents CbxPeriodEndingDate As System.Windows.Forms.ComboBox
    Friend WithEvents TBOptionalValue As System.Windows.Forms.TextBox
    Friend WithEvents TBOutputFolder As System.Windows.Forms.TextBox
    Friend WithEvents BtnFolders As System.Windows.Forms.Button
    Friend WithEvents TBFilename As System.Windows.Forms.TextBox
    Friend WithEvents BtnExit As System.Windows.Forms.Button
    Friend WithEvents BtnStart As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LblOptionalCaption As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LblOutputFolder As System.Windows.Forms.Label
    Friend WithEvents LblFileName As System.Windows.Forms.Label
    Friend WithEvents BtnDate As System.Windows.Forms.Button
End Class
