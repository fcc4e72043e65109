Imports System.Data.SqlClient
Imports System.Reflection
Imports CorporateV10.Data
Imports CorporateV10.BusinessLayer

''' <summary>
''' The Operations user-defined fields setup (FrmUDF, Configuration > Operations User Defined Fields
''' Setup): fields go into its grid, its buttons save, move and delete them, and they are read back
''' by opening the form again. Mono's DataGridView adds no rows through its new row and raises neither
''' RowValidating nor CurrentCellDirtyStateChanged, so TypeField and Raise stand in for those steps.
''' Each test starts from a fresh database, in which the Corporate Organizer's type does not exist yet.
''' </summary>
Public Class UdfTests
    Inherits ProgramTest

    ''' <summary>The two records the form's first open creates.</summary>
    Private Shared ReadOnly FirstRecords As String() = {"Instructions|txt|", "ModifiedDate|dat|Date Last Modified"}

    ''' <summary>Opens the form, lets work use it, then closes it; the answerer answers its messages.</summary>
    Private Shared Function WithForm(work As Action(Of FrmUDF), Optional answer As DialogResult = DialogResult.Yes) As DialogAnswerer
        Dim answerer As New DialogAnswerer With {.Answer = Function(text) answer}
        Try
            Dim form As New FrmUDF()
            form.Show()
            Application.DoEvents()
            work(form)
            form.Close()
            Application.DoEvents()
            If Not form.IsDisposed Then form.Dispose()
        Finally
            answerer.Dispose()
        End Try
        Return answerer
    End Function

    ''' <summary>Types the fields (name, tool tip) into the form and saves them.</summary>
    Private Shared Sub SaveFields(ParamArray fields() As (Name As String, ToolTip As String))
        WithForm(Sub(f)
                     For Each field In fields
                         TypeField(f, field.Name, field.ToolTip)
                     Next
                     f.BtnSave.PerformClick()
                 End Sub)
    End Sub

    ''' <summary>What the grid raises as the user types into it; Mono's DataGridView raises neither
    ''' CurrentCellDirtyStateChanged nor RowValidating, so the test raises them as Windows does.</summary>
    Private Shared Sub Raise(grid As DataGridView, name As String, e As EventArgs)
        GetType(DataGridView).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {e})
    End Sub

    ''' <summary>A field typed into the grid's new row: the grid adds a new UserDefinedField to its list
    ''' (Mono's grid cannot add through its new row, so the item goes in with the new row off).</summary>
    Private Shared Sub TypeField(form As FrmUDF, name As String, toolTip As String)
        Dim grid = form.DGView
        grid.AllowUserToAddRows = False
        form.UserDefinedFieldBindingSource.Add(New UserDefinedField With {.Description = name, .ToolTip = toolTip})
        grid.AllowUserToAddRows = True
        Raise(grid, "OnCurrentCellDirtyStateChanged", EventArgs.Empty)
        Application.DoEvents()
    End Sub

    ''' <summary>Types over a cell's text.</summary>
    Private Shared Sub TypeCell(grid As DataGridView, row As Integer, column As String, text As String)
        grid.CurrentCell = grid.Rows(row).Cells(column)
        grid.BeginEdit(True)
        grid.EditingControl.Text = text
        Raise(grid, "OnCurrentCellDirtyStateChanged", EventArgs.Empty)
        grid.EndEdit()
        Application.DoEvents()
    End Sub

    ''' <summary>The grid's fields, in its order: name and tool tip.</summary>
    Private Shared Function Fields(form As FrmUDF) As String()
        Return form.DGView.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).
            Select(Function(r) $"{r.Cells("ColDescription").Value}|{r.Cells("ColToolTip").Value}").ToArray()
    End Function

    Private Shared Function SavedFields() As String()
        Return Rows("SELECT f.description, f.data_class, f.tooltip FROM user_defined_fields f JOIN types_table t ON t.type_id = f.user_defined_ex_tid WHERE t.type_description = 'CorporateOrganizer' ORDER BY f.sort_order, f.user_defined_field_id").
            Select(Function(r) $"{r(0)}|{r(1)}|{r(2)}").ToArray()
    End Function

    <Fact>
    Public Sub FirstOpenFromTheMenuCreatesTheTypeAndItsTwoRecordsOnce()
        Dim answerer As New DialogAnswerer()
        Dim opened As Integer
        answerer.OnForm = Sub(f)
                              If TypeOf f Is FrmUDF Then opened += 1 : f.BeginInvoke(Sub() f.Close())
                          End Sub
        Using answerer
            WithMainWindow(Sub(main)
                               main.ToolStripMenuItemOperationsUserDefindFields.PerformClick()
                               main.ToolStripMenuItemOperationsUserDefindFields.PerformClick()
                           End Sub, answerer)
        End Using

        Assert.Equal(2, opened)
        Assert.Equal(1, ScalarInt("SELECT count(*) FROM types_table WHERE group_name = 'UserDefinedEx' AND type_description = 'CorporateOrganizer' AND sort_order = 4 AND comment = 'Reserved for Corporate Organizer' AND active AND NOT sys_item"))
        Assert.Equal(FirstRecords, SavedFields())
        Assert.Empty(answerer.Texts)
    End Sub

    <Fact>
    Public Sub TwoFieldsComeBackInTheirOrderAndMovingOneUpSwapsThem()
        SaveFields(("Square Feet", "Building area"), ("Staff Rooms", "Rooms for staff"))
        Assert.Equal(FirstRecords.Concat({"Square Feet|dec|Building area", "Staff Rooms|dec|Rooms for staff"}), SavedFields())

        WithForm(Sub(f) Assert.Equal({"Square Feet|Building area", "Staff Rooms|Rooms for staff"}, Fields(f)))

        ' Moved up: the rows and their sort orders swap, and closing with the change unsaved asks
        ' (Cancel stays, No discards).
        Dim answerer As New DialogAnswerer With {.Answer = Function(text) DialogResult.Cancel}
        Try
            Using form As New FrmUDF()
                form.Show()
                Application.DoEvents()
                Dim before = form.UserDefinedFieldBindingSource.Cast(Of UserDefinedField)().Select(Function(u) u.SortOrder).ToArray()
                form.DGView.CurrentCell = form.DGView.Rows(1).Cells("ColDescription")
                form.BtnUp.PerformClick()
                Assert.Equal({"Staff Rooms|Rooms for staff", "Square Feet|Building area"}, Fields(form))
                Assert.Equal(before, form.UserDefinedFieldBindingSource.Cast(Of UserDefinedField)().Select(Function(u) u.SortOrder))
                Assert.Equal(0, form.DGView.CurrentCell.RowIndex)
                form.Close()
                Application.DoEvents()
                Assert.True(form.Visible)
                answerer.Answer = Function(text) DialogResult.No
                form.Close()
                Application.DoEvents()
                Assert.False(form.Visible)
            End Using
        Finally
            answerer.Dispose()
        End Try
        Assert.Equal({"There are unsaved changes. Save Now?", "There are unsaved changes. Save Now?"}, answerer.Texts)
        WithForm(Sub(f) Assert.Equal({"Square Feet|Building area", "Staff Rooms|Rooms for staff"}, Fields(f)))
    End Sub

    <Fact>
    Public Sub DuplicateNameIsRefused()
        Dim answerer = WithForm(Sub(f)
                                    TypeField(f, "Square Feet", "")
                                    TypeField(f, " square feet", "")
                                    f.BtnSave.PerformClick()
                                End Sub, DialogResult.No)
        Assert.Equal({"[square feet] is not a unique description name. " & Environment.NewLine & "Description Names must be unique.",
                      "There are unsaved changes. Save Now?"}, answerer.Texts)
        Assert.Equal(2, SavedFields().Length)
    End Sub

    <Fact>
    Public Sub BlankNameKeepsTheRowFromBeingLeft()
        WithForm(Sub(f)
                     TypeField(f, "Square Feet", "")
                     TypeField(f, "", "No name")
                     Dim grid = f.DGView
                     ' Leaving a row: the grid validates it first.
                     Dim leaving = Function(row As Integer)
                                       grid.CurrentCell = grid.Rows(row).Cells("ColToolTip")
                                       Dim e As New DataGridViewCellCancelEventArgs(grid.CurrentCell.ColumnIndex, row)
                                       Raise(grid, "OnRowValidating", e)
                                       Return e.Cancel
                                   End Function
                     Assert.True(leaving(1))
                     Assert.Equal("Field Name is required", grid.Rows(1).Cells("ColDescription").ErrorText)
                     TypeCell(grid, 1, "ColDescription", "Staff Rooms")
                     Assert.False(leaving(1))
                     Assert.Equal("", grid.Rows(1).Cells("ColDescription").ErrorText)
                 End Sub, DialogResult.No)
        Assert.Equal(2, SavedFields().Length)
    End Sub

    <Fact>
    Public Sub DeleteRemovesASavedField()
        SaveFields(("Square Feet", ""), ("Staff Rooms", ""))
        ' Removed from the database at once, without Save.
        WithForm(Sub(f)
                     f.DGView.CurrentCell = f.DGView.Rows(0).Cells("ColDescription")
                     f.BtnDelete.PerformClick()
                     Assert.Equal(FirstRecords.Concat({"Staff Rooms|dec|"}), SavedFields())
                 End Sub, DialogResult.No)
        WithForm(Sub(f) Assert.Equal({"Staff Rooms|"}, Fields(f)))
    End Sub

    <Fact>
    Public Sub SavedFieldsValuesAppearInTheOperationsSheet()
        SaveFields(("Square Feet", "Building area"), ("Staff Rooms", ""))
        ' The schools' values, as the childcare system stores them.
        For Each v In {("ModifiedDate", 1, "2024-03-15"), ("Square Feet", 1, "1200"), ("Square Feet", 3, "950.5"), ("Staff Rooms", 3, "2")}
            Assert.Equal(1, Execute("INSERT INTO user_defined_data (user_defined_field_id, target_id, txt_value) SELECT user_defined_field_id, @school, @value FROM user_defined_fields WHERE description = @name",
                                    New SqlParameter("@name", v.Item1), New SqlParameter("@school", v.Item2), New SqlParameter("@value", v.Item3)))
        Next
        Dim workbook = Path.Combine(Folder, "ops.xls")
        OperationsTests.MakeWorkbook(workbook)

        Dim sheet = OperationsTests.RunSheet("618-031-3785", "All Regions", #3/1/2024#, #3/31/2024#, workbook, "Ops")

        Dim udfRows = {"UDF_Modified Date", "UDF_Square Feet", "UDF_Staff Rooms"}
        Assert.Equal(udfRows, sheet.Titles.SkipWhile(Function(t) t <> udfRows(0)).Take(3))
        Assert.Equal(New Object() {#3/15/2024#, 1200.0, 0.0}, sheet.Column("MAPLE", udfRows))
        Assert.Equal(New Object() {"", 950.5, 2.0}, sheet.Column("CEDAR", udfRows))
    End Sub
End Class
