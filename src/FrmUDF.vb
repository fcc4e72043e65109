' Maintains a list of user-defined fields that belong to one type record, shows them in a grid
' ordered by sort order, and edits a separate instructions text that is kept in a reserved field.
' On load, LoadData makes sure the type record and two reserved fields (instructions and modified
' date) exist, creating and saving any that are missing, then binds the remaining fields to the
' grid. Grid edits, row moves and instruction changes enable the Save button, which also serves as
' the unsaved-changes flag checked on close. SaveAll commits grid edits, rejects duplicate
' descriptions, saves dirty or new records and reloads everything. _movingRow and _loadComplete
' mute grid event handlers while rows are swapped or rebound.
Imports System.ComponentModel
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support
Imports CorporateV10.BusinessLayer
Friend NotInheritable Class FrmUDF

    ''' <summary>
    ''' Choices for the Field Type combo column, filled by SetupColDataClass with a single
    ''' "Number"/"dec" pair.
    ''' </summary>
    Private ReadOnly _dcList As New BindingList(Of TypeKeys)
    ''' <summary>
    ''' Type record whose key groups the fields; UdfTypeSetup must set it before UdfDataSetup reads
    ''' its PrimaryKey.
    ''' </summary>
    Private _udfType As TypesTable
    ''' <summary>
    ''' True while sort orders are swapped or data is rebound, so CellValueChanged leaves the
    ''' buttons alone.
    ''' </summary>
    Private _movingRow As Boolean
    ''' <summary>
    ''' Reserved records are held here rather than in the grid, so they are never listed, reordered
    ''' or deleted as ordinary fields.
    ''' </summary>
    Private _udfInstructions As UserDefinedField
    Private _udfDateModified As UserDefinedField
    ''' <summary>
    ''' False during LoadData so RowValidating skips its checks while rows are being bound.
    ''' </summary>
    Private _loadComplete As Boolean


    Private Sub FrmUdf_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' A disabled Save button means nothing is pending, so the form closes without asking.
            If Not BtnSave.Enabled Then Return
            Dim result = MessageBox.Show("There are unsaved changes. Save Now?", "Save Changes", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If result = DialogResult.Yes Then
                SaveAll()
                ' Save stays enabled when SaveAll did not save, so the form stays open.
                If BtnSave.Enabled Then e.Cancel = True
            ElseIf result = DialogResult.Cancel Then
                e.Cancel = True
            End If
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error Closing", ex, Me.Name, "FormClosing", "", False)
            ' Any error while closing keeps the form open, so pending edits are not dropped
            ' silently.
            e.Cancel = True
        End Try
    End Sub
    Private Sub FrmUdf_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Cursor = Cursors.WaitCursor
            ' Lets the wait cursor paint before the blocking load work starts.
            Application.DoEvents()
            FormHelper.SetupFormHelp(Me)
            ' The combo column gets its list before LoadData binds rows, so each bound DataClass
            ' value can be mapped to its display text.
            SetupColDataClass()
            LoadData()
            ' Binding rows and setting the instructions text raise handlers that enable Save;
            ' resetting it here makes a freshly loaded form report no changes.
            BtnSave.Enabled = False
        Catch ex As Exception
            ExceptionHelper.DisplayException("Closing", ex, Me.Name, "Load", "Closing due to load error", False)
            ' Disabling Save first lets FormClosing skip the unsaved-changes prompt during this
            ' forced close.
            BtnSave.Enabled = False
            Close()
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles BtnDelete.Click
        Try
            If DGView.CurrentRow Is Nothing Then Return
            Dim ndx = DGView.CurrentRow.Index
            ' Column 0 holds the field id; an id below 1 marks a row that has no stored record
            ' yet, so it only needs to leave the grid.
            Dim uId = CInt(DGView.Item(0, ndx).Value)
            If uId < 1 Then
                DGView.Rows.Remove(DGView.CurrentRow)
                Return
            End If
            Dim udf As UserDefinedField = Nothing
            ' Finds the bound object with the same id; if none matches, only the grid row is
            ' removed.
            For Each thisUdf As UserDefinedField In UserDefinedFieldBindingSource
                If thisUdf.UserDefinedFieldId <> uId Then Continue For
                udf = thisUdf
                Exit For
            Next
            If udf IsNot Nothing Then udf.Delete()
            DGView.Rows.Remove(DGView.CurrentRow)
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error Deleting", ex, Me.Name, "BtnDelete_Click", "", False)
        End Try
    End Sub
    Private Sub BtnExit_Click(sender As Object, e As EventArgs) Handles BtnExit.Click
        Close()
    End Sub
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        Try
            Cursor = Cursors.WaitCursor
            Application.DoEvents()
            SaveAll()
            Cursor = Cursors.Default
        Catch ex As Exception
            Cursor = Cursors.Default
            Application.DoEvents()
            ExceptionHelper.DisplayException("Error Saving", ex, Me.Name, "BtnSave_Click", "", False)
        End Try
    End Sub
    Private Sub BtnDown_Click(sender As Object, e As EventArgs) Handles BtnDown.Click
        Try
            ' Moving down needs at least two rows and a real current row, not the new-row
            ' placeholder.
            If DGView.RowCount < 2 Then Return
            If DGView.CurrentRow Is Nothing Then Return
            If DGView.CurrentRow.Index = DGView.NewRowIndex Then Return
            Dim rowNum = DGView.CurrentRow.Index
            ' The last row is taken to be the placeholder, so with three data rows plus the
            ' placeholder (Count 4), row 2 is the lowest and cannot move down.
            If rowNum >= DGView.Rows.Count - 2 Then Return
            _movingRow = True
            Dim sw = CInt(DGView.Rows(rowNum).Cells("ColSortOrder").Value)
            Dim column = DGView.CurrentCell.ColumnIndex
            ' Rows trade places by swapping their sort-order values and then re-sorting; e.g. rows
            ' holding 3 and 5 become 5 and 3, and the sort puts them in their new positions.
            DGView.Rows(rowNum).Cells("ColSortOrder").Value = DGView.Rows(rowNum + 1).Cells("ColSortOrder").Value
            DGView.Rows(rowNum + 1).Cells("ColSortOrder").Value = sw
            DGView.Sort(ColSortOrder, System.ComponentModel.ListSortDirection.Ascending)
            DGView.Refresh()
            ' Selection follows the moved row and stays in the same column.
            DGView.CurrentCell = DGView(column, rowNum + 1)
            _movingRow = False
            BtnSave.Enabled = True
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, "BtnDown_Click", "", False)
        End Try
    End Sub
    Private Sub BtnUp_Click(sender As Object, e As EventArgs) Handles BtnUp.Click
        Try
            If DGView.RowCount < 2 Then Return
            If DGView.CurrentRow Is Nothing Then Return
            Dim rowNum = DGView.CurrentRow.Index
            ' The top row has nothing above it to swap with.
            If rowNum <= 0 Then Return
            _movingRow = True
            Dim sw = CInt(DGView.Rows(rowNum).Cells("ColSortOrder").Value)
            Dim column = DGView.CurrentCell.ColumnIndex
            DGView.Rows(rowNum).Cells("ColSortOrder").Value = DGView.Rows(rowNum - 1).Cells("ColSortOrder").Value
            DGView.Rows(rowNum - 1).Cells("ColSortOrder").Value = sw
            DGView.Sort(ColSortOrder, System.ComponentModel.ListSortDirection.Ascending)
            DGView.Refresh()
            DGView.CurrentCell = DGView(column, rowNum - 1)
            _movingRow = False
            BtnSave.Enabled = True
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, "BtnUp_Click", "", False)
        End Try
    End Sub
    Private Sub TxtInstructions_TextChanged(sender As Object, e As EventArgs) Handles TxtInstructions.TextChanged
        ' Each keystroke copies the trimmed text into the reserved field's ToolTip, which is where
        ' the instructions are stored; SaveAll writes it when dirty.
        _udfInstructions.BeginEdit()
        _udfInstructions.ToolTip = TxtInstructions.Text.Trim
        _udfInstructions.EndEdit()
        BtnSave.Enabled = True
    End Sub

    Private Sub DgView_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DGView.CellEnter
        If TypeOf DGView.CurrentCell.Value IsNot String Then Return
        ' A non-empty text cell causes a Right-arrow keystroke to be sent to the focused control
        ' on entry.
        If CType(DGView.CurrentCell.Value, String) <> "" Then SendKeys.Send("{RIGHT}")
    End Sub
    Private Sub DgView_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DGView.CellValueChanged
        Try
            If DGView.CurrentCell Is Nothing Then Return
            ' Skipped while rows are swapped or rebound, because those changes are not user edits.
            If _movingRow Then Return
            ' The placeholder row has no record behind it, so move and delete are disabled there.
            If DGView.CurrentCell.RowIndex = DGView.NewRowIndex Then
                BtnDown.Enabled = False
                BtnUp.Enabled = False
                BtnDelete.Enabled = False
            Else
                BtnDown.Enabled = True
                BtnUp.Enabled = True
                BtnDelete.Enabled = True
            End If
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, "DgView_CellViewChanged", "", False)
        End Try
    End Sub
    Private Sub DgView_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DGView.CurrentCellDirtyStateChanged
        ' The moment any cell edit starts, the form counts as having unsaved changes.
        BtnSave.Enabled = True
    End Sub
    Private Sub DgView_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DGView.RowEnter
        If DGView.Rows(e.RowIndex).IsNewRow Then
            BtnDown.Enabled = False
            BtnUp.Enabled = False
            BtnDelete.Enabled = False
        Else
            BtnDown.Enabled = True
            BtnUp.Enabled = True
            BtnDelete.Enabled = True
        End If
    End Sub
    Private Sub DgView_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles DGView.RowValidating
        Try
            ' No validation during LoadData or when the grid has no current row.
            If Not _loadComplete OrElse DGView.CurrentRow Is Nothing Then Return
            ' Commits the value being edited so the checks below see what the user typed.
            DGView.EndEdit()
            If DGView.Rows(e.RowIndex).IsNewRow Then Return
            ' Both checks always run so both missing values get an error mark; either failure
            ' cancels, which keeps the user on the row.
            If DGView.Rows(e.RowIndex).Cells("ColDescription").Value Is Nothing OrElse DGView.Rows(e.RowIndex).Cells("ColDescription").Value.ToString().Trim() = "" Then
                DGView.CurrentRow.Cells("ColDescription").ErrorText = "Field Name is required"
                e.Cancel = True
            Else
                If DGView.CurrentRow.Cells("ColDescription").ErrorText IsNot Nothing Then DGView.CurrentRow.Cells("ColDescription").ErrorText = ""
            End If
            If DGView.Rows(e.RowIndex).Cells("ColDataClass").Value Is Nothing OrElse DGView.Rows(e.RowIndex).Cells("ColDataClass").Value.ToString().Trim() = "" Then
                DGView.CurrentRow.Cells("ColDataClass").ErrorText = "Field Type is required"
                e.Cancel = True
            Else
                If DGView.CurrentRow.Cells("ColDataClass").ErrorText IsNot Nothing Then DGView.CurrentRow.Cells("ColDataClass").ErrorText = ""
            End If
        Catch ex As Exception
            ExceptionHelper.DisplayException("Error", ex, Me.Name, "DgView_RowValidating", "", False)
        End Try
    End Sub


    Private Sub UdfTypeSetup()
        _udfType = TypesTable.LoadByGroupNameAndTypeDescription("UserDefinedEx", "CorporateOrganizer")
        ' A missing record or one with a non-positive key is treated as absent and created with
        ' the fixed group and description used for the lookup.
        If _udfType Is Nothing OrElse _udfType.PrimaryKey <= 0 Then
            _udfType = New TypesTable
            _udfType.GroupName = "UserDefinedEx"
            _udfType.TypeDescription = "CorporateOrganizer"
            _udfType.SortOrder = 4
            _udfType.Comment = "Reserved for Corporate Organizer"
            _udfType.Active = True
            _udfType.SysItem = False
            _udfType.Save()
        End If
        ' Publishes the type id through the shared class for use by other code.
        EtlSharedClass.UdfTypeId = _udfType.TypeId
    End Sub
    Private Function UdfDataSetup() As BindingList(Of UserDefinedField)
        Dim coll = UserDefinedFieldsCollection.LoadByUserDefinedExTID(_udfType.PrimaryKey)
        Dim retval As New BindingList(Of UserDefinedField)
        For Each udf In coll
            ' Matching is trimmed and case-insensitive; if two records match, the later one wins
            ' and the earlier is dropped from the grid too.
            If String.Compare(udf.Description.Trim, "instructions", True) = 0 Then
                _udfInstructions = udf
            ElseIf String.Compare(udf.Description.Trim, "ModifiedDate", True) = 0 Then
                _udfDateModified = udf
            Else
                retval.Add(udf)
            End If
        Next
        ' Missing reserved fields are created and saved at once, so the next load finds them
        ' instead of making new ones.
        If _udfInstructions Is Nothing Then
            _udfInstructions = New UserDefinedField
            _udfInstructions.DataClass = "txt"
            _udfInstructions.Description = "Instructions"
            _udfInstructions.ToolTip = ""
            _udfInstructions.UserDefinedExTId = _udfType.TypeId
            _udfInstructions.SortOrder = 0
            _udfInstructions.Active = True
            _udfInstructions.Save()
        End If
        If _udfDateModified Is Nothing Then
            _udfDateModified = New UserDefinedField
            _udfDateModified.DataClass = "dat"
            _udfDateModified.Description = "ModifiedDate"
            _udfDateModified.ToolTip = "Date Last Modified"
            _udfDateModified.UserDefinedExTId = _udfType.TypeId
            _udfDateModified.SortOrder = 1
            _udfDateModified.Active = True
            _udfDateModified.Save()
        End If
        Return retval
    End Function

    Private Sub LoadData()
        _loadComplete = False
        UdfTypeSetup()
        Dim userDefinedFields = UdfDataSetup()
        TxtInstructions.Text = _udfInstructions.ToolTip
        _movingRow = True
        ' The sortable wrapper lets DGView.Sort order the bound data by sort order; _movingRow
        ' stays true until binding and sorting finish.
        UserDefinedFieldBindingSource.DataSource = New SortableBindingList(Of UserDefinedField)(userDefinedFields)
        DGView.Sort(ColSortOrder, System.ComponentModel.ListSortDirection.Ascending)
        _loadComplete = True
        _movingRow = False
    End Sub

    Private Sub SetupColDataClass()
        _dcList.Add(New TypeKeys("Number", "dec"))
        ColDataClass.DataSource = _dcList
        ColDataClass.DisplayMember = "TextKey"
        ColDataClass.ValueMember = "ValueKey"
        ColDataClass.DataPropertyName = "DataClass"
    End Sub

    Private Sub SaveAll()
        DGView.EndEdit()
        ' On failure nothing is saved and Save stays enabled, which makes FormClosing cancel the
        ' close.
        If Not ValidData() Then Exit Sub
        ' Instructions live outside the binding source, so they are saved on their own.
        If _udfInstructions.IsDirty Then _udfInstructions.Save()
        For Each thisUDF As UserDefinedField In UserDefinedFieldBindingSource
            If thisUDF.IsDirty OrElse thisUDF.IsNew Then thisUDF.Save()
        Next
        ' Rebuilds the grid and reserved fields from what is now stored.
        LoadData()
        BtnSave.Enabled = False
    End Sub

    Private Function ValidData() As Boolean
        Dim usedDescriptions As New List(Of String)
        For Each udf As UserDefinedField In UserDefinedFieldBindingSource
            ' Descriptions are compared trimmed and lower-cased, so " Phone" and "phone" collide;
            ' the first duplicate found stops the check.
            If usedDescriptions.Contains(udf.Description.Trim.ToLower) Then
                MessageBox.Show($"[{udf.Description}] is not a unique description name. {Environment.NewLine}Description Names must be unique.", "Duplicate Description Name", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            usedDescriptions.Add(udf.Description.Trim.ToLower)
        Next
        Return True
    End Function

End Class
