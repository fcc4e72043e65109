<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmUDF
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
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmUDF))
        Me.DGView = New System.Windows.Forms.DataGridView()
        Me.ColPrimaryKey = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColDataClass = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.ColActive = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ColToolTip = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColSortOrder = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColIsDirty = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ColIsInEdit = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ColIsNew = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.UserDefinedFieldBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.BtnExit = New System.Windows.Forms.Button()
        Me.BtnUp = New System.Windows.Forms.Button()
        Me.BtnDelete = New System.Windows.Forms.Button()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.BtnDown = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxtInstructions = New System.Windows.Forms.TextBox()
        CType(Me.DGView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UserDefinedFieldBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DGView
        '
        Me.DGView.AllowUserToDeleteRows = False
        Me.DGView.AllowUserToResizeColumns = False
        Me.DGView.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black
        Me.DGView.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DGView.AutoGenerateColumns = False
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DGView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.DGView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColPrimaryKey, Me.ColDescription, Me.ColDataClass, Me.ColActive, Me.ColToolTip, Me.ColSortOrder, Me.ColIsDirty, Me.ColIsInEdit, Me.ColIsNew})
        Me.DGView.DataSource = Me.UserDefinedFieldBindingSource
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DGView.DefaultCellStyle = DataGridViewCellStyle8
        Me.DGView.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DGView.Location = New System.Drawing.Point(12, 75)
        Me.DGView.MaximumSize = New System.Drawing.Size(674, 500)
        Me.DGView.MinimumSize = New System.Drawing.Size(674, 300)
        Me.DGView.MultiSelect = False
        Me.DGView.Name = "DGView"
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DGView.RowHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.DGView.RowHeadersWidth = 25
        Me.DGView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        Me.DGView.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.DGView.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.DGView.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.DGView.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.White
        Me.DGView.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.DGView.RowTemplate.DefaultCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DGView.RowTemplate.Height = 25
        Me.DGView.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DGView.Size = New System.Drawing.Size(674, 348)
        Me.DGView.TabIndex = 1
        '
        'ColPrimaryKey
        '
        Me.ColPrimaryKey.DataPropertyName = "PrimaryKey"
        Me.ColPrimaryKey.HeaderText = "PrimaryKey"
        Me.ColPrimaryKey.Name = "ColPrimaryKey"
        Me.ColPrimaryKey.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.ColPrimaryKey.Visible = False
        '
        'ColDescription
        '
        Me.ColDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ColDescription.DataPropertyName = "Description"
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.Black
        Me.ColDescription.DefaultCellStyle = DataGridViewCellStyle4
        Me.ColDescription.HeaderText = "Field Name"
        Me.ColDescription.MaxInputLength = 28
        Me.ColDescription.MinimumWidth = 185
        Me.ColDescription.Name = "ColDescription"
        Me.ColDescription.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ColDescription.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'ColDataClass
        '
        Me.ColDataClass.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.ColDataClass.DataPropertyName = "DataClass"
        Me.ColDataClass.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.ComboBox
        Me.ColDataClass.DisplayStyleForCurrentCellOnly = True
        Me.ColDataClass.HeaderText = "Field Type"
        Me.ColDataClass.MinimumWidth = 90
        Me.ColDataClass.Name = "ColDataClass"
        Me.ColDataClass.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ColDataClass.Visible = False
        Me.ColDataClass.Width = 90
        '
        'ColActive
        '
        Me.ColActive.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.ColActive.DataPropertyName = "Active"
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.NullValue = False
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.ActiveCaption
        Me.ColActive.DefaultCellStyle = DataGridViewCellStyle5
        Me.ColActive.HeaderText = "Active"
        Me.ColActive.Name = "ColActive"
        Me.ColActive.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ColActive.Visible = False
        Me.ColActive.Width = 60
        '
        'ColToolTip
        '
        Me.ColToolTip.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.ColToolTip.DataPropertyName = "ToolTip"
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ColToolTip.DefaultCellStyle = DataGridViewCellStyle6
        Me.ColToolTip.HeaderText = "Tool Tip Text"
        Me.ColToolTip.MaxInputLength = 150
        Me.ColToolTip.MinimumWidth = 295
        Me.ColToolTip.Name = "ColToolTip"
        Me.ColToolTip.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ColToolTip.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.ColToolTip.Width = 410
        '
        'ColSortOrder
        '
        Me.ColSortOrder.DataPropertyName = "SortOrder"
        Me.ColSortOrder.HeaderText = "SortOrder"
        Me.ColSortOrder.Name = "ColSortOrder"
        Me.ColSortOrder.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.ColSortOrder.Visible = False
        '
        'ColIsDirty
        '
        Me.ColIsDirty.DataPropertyName = "IsDirty"
        Me.ColIsDirty.HeaderText = "IsDirty"
        Me.ColIsDirty.Name = "ColIsDirty"
        Me.ColIsDirty.ReadOnly = True
        Me.ColIsDirty.Visible = False
        '
        'ColIsInEdit
        '
        Me.ColIsInEdit.DataPropertyName = "IsInEdit"
        Me.ColIsInEdit.HeaderText = "IsInEdit"
        Me.ColIsInEdit.Name = "ColIsInEdit"
        Me.ColIsInEdit.ReadOnly = True
        Me.ColIsInEdit.Visible = False
        '
        'ColIsNew
        '
        Me.ColIsNew.DataPropertyName = "IsNew"
        Me.ColIsNew.HeaderText = "IsNew"
        Me.ColIsNew.Name = "ColIsNew"
        Me.ColIsNew.ReadOnly = True
        Me.ColIsNew.Visible = False
        '
        'UserDefinedFieldBindingSource
        '
        Me.UserDefinedFieldBindingSource.DataSource = GetType(CorporateV10.Data.UserDefinedField)
        '
        'BtnExit
        '
        Me.BtnExit.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnExit.Image = My.Resources.Resources.ExitForm_24
        Me.BtnExit.Location = New System.Drawing.Point(628, 430)
        Me.BtnExit.Name = "BtnExit"
        Me.BtnExit.Size = New System.Drawing.Size(58, 62)
        Me.BtnExit.TabIndex = 6
        Me.BtnExit.Text = "Exit"
        Me.BtnExit.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnExit.UseVisualStyleBackColor = True
        '
        'BtnUp
        '
        Me.BtnUp.Image = My.Resources.Resources.GreenArrowUp
        Me.BtnUp.Location = New System.Drawing.Point(12, 429)
        Me.BtnUp.Name = "BtnUp"
        Me.BtnUp.Size = New System.Drawing.Size(31, 31)
        Me.BtnUp.TabIndex = 2
        Me.BtnUp.UseVisualStyleBackColor = True
        '
        'BtnDelete
        '
        Me.BtnDelete.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnDelete.Image = My.Resources.Resources.TrashSteelFull
        Me.BtnDelete.Location = New System.Drawing.Point(49, 430)
        Me.BtnDelete.Name = "BtnDelete"
        Me.BtnDelete.Size = New System.Drawing.Size(58, 62)
        Me.BtnDelete.TabIndex = 4
        Me.BtnDelete.Text = "Delete"
        Me.BtnDelete.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnDelete.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnDelete.UseVisualStyleBackColor = True
        '
        'BtnSave
        '
        Me.BtnSave.Enabled = False
        Me.BtnSave.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnSave.Image = My.Resources.Resources.GreenCheckmark
        Me.BtnSave.Location = New System.Drawing.Point(564, 430)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(58, 62)
        Me.BtnSave.TabIndex = 5
        Me.BtnSave.Text = "Save"
        Me.BtnSave.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.BtnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'BtnDown
        '
        Me.BtnDown.Image = My.Resources.Resources.GreenArrowDown
        Me.BtnDown.Location = New System.Drawing.Point(12, 460)
        Me.BtnDown.Name = "BtnDown"
        Me.BtnDown.Size = New System.Drawing.Size(31, 31)
        Me.BtnDown.TabIndex = 3
        Me.BtnDown.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.Label1.Location = New System.Drawing.Point(12, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(236, 14)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Instructions (Maximum of 150 Characters)"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.Label2.Location = New System.Drawing.Point(10, 59)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(181, 14)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Numeric Information Requested"
        '
        'TxtInstructions
        '
        Me.TxtInstructions.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtInstructions.Location = New System.Drawing.Point(12, 19)
        Me.TxtInstructions.MaxLength = 150
        Me.TxtInstructions.Multiline = True
        Me.TxtInstructions.Name = "TxtInstructions"
        Me.TxtInstructions.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtInstructions.Size = New System.Drawing.Size(674, 37)
        Me.TxtInstructions.TabIndex = 0
        '
        'FrmUDF
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(698, 504)
        Me.Controls.Add(Me.TxtInstructions)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnExit)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.BtnDelete)
        Me.Controls.Add(Me.BtnDown)
        Me.Controls.Add(Me.BtnUp)
        Me.Controls.Add(Me.DGView)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmUDF"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "User Defined Fields For Operations Report"
        CType(Me.DGView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UserDefinedFieldBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DGView As DataGridView
    Friend WithEvents UserDefinedFieldBindingSource As BindingSource
    Friend WithEvents BtnExit As Button
    Friend WithEvents BtnUp As Button
    Friend WithEvents BtnDelete As Button
    Friend WithEvents BtnSave As Button
    Friend WithEvents BtnDown As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents TxtInstructions As TextBox
    Friend WithEvents ColPrimaryKey As DataGridViewTextBoxColumn
    Friend WithEvents ColDescription As DataGridViewTextBoxColumn
    Friend WithEvents ColDataClass As DataGridViewComboBoxColumn
    Friend WithEvents ColActive As DataGridViewCheckBoxColumn
    Friend WithEvents ColToolTip As DataGridViewTextBoxColumn
    Friend WithEvents ColSortOrder As DataGridViewTextBoxColumn
    Friend WithEvents ColIsDirty As DataGridViewCheckBoxColumn
    Friend WithEvents ColIsInEdit As DataGridViewCheckBoxColumn
    Friend WithEvents ColIsNew As DataGridViewCheckBoxColumn
End Class
