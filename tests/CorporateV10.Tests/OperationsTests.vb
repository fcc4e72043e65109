Imports CorporateV10.BusinessLayer
Imports CorporateV10.Support
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

''' <summary>
''' The Operations extract (FrmGenericEtlOperations) on the seed of sql/40_ops.sql: figures for
''' MAPLE (North) and CEDAR (South) in March 2024, chosen with the form's custom date range. Each
''' test starts from a fresh database and a workbook made for it, and puts CorporateV10.txt and the
''' program's shared start-up state back afterwards.
''' </summary>
Public Class OperationsTests
    Inherits ProgramTest

    Private ReadOnly _workbook As String

    Public Sub New()
        _workbook = Path.Combine(Folder, "ops.xls")
        MakeWorkbook(_workbook)
    End Sub

    ''' <summary>An existing workbook with a cover sheet; the extract adds the sheet it is given.</summary>
    Friend Shared Sub MakeWorkbook(path As String)
        Dim book As New HSSFWorkbook()
        book.CreateSheet("Cover").CreateRow(0).CreateCell(0).SetCellValue("Operations figures")
        Using fs As New FileStream(path, FileMode.Create)
            book.Write(fs)
        End Using
    End Sub

    ''' <summary>Fills the open form as a user does: region (by name), the custom date range through
    ''' the "..." button (the answerer's OnForm fills FrmDateRange), workbook and sheet, then Start.</summary>
    Friend Shared Sub FillAndStart(form As FrmGenericEtlOperations, answerer As DialogAnswerer, region As String,
                                    first As Date, last As Date, workbook As String, sheet As String)
        form.Cbx_Regions.SelectedItem = form.Cbx_Regions.Items.Cast(Of ComboBoxItem)().Single(Function(i) i.Text = region)
        Dim previous = answerer.OnForm
        answerer.OnForm = Sub(f)
                              Dim range = TryCast(f, FrmDateRange)
                              If range Is Nothing Then
                                  previous?.Invoke(f)
                                  Return
                              End If
                              range.DTPStart.Value = first
                              range.DTPEnd.Value = last
                              range.BtnExit.PerformClick()
                          End Sub
        form.BtnDate.PerformClick()
        answerer.OnForm = previous
        form.TB_WorkBookPath.Text = workbook
        form.TB_WorkSheet.Text = sheet
        form.BtnStart.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Opens the form on its own (as the main window's Next does), runs it and closes it.</summary>
    Friend Shared Function RunForm(region As String, first As Date, last As Date, workbook As String, sheet As String) As DialogAnswerer
        Dim answerer As New DialogAnswerer()
        Try
            Using form As New FrmGenericEtlOperations(UsageContent.Operations)
                form.Show()
                Application.DoEvents()
                FillAndStart(form, answerer, region, first, last, workbook, sheet)
            End Using
        Finally
            answerer.Dispose()
        End Try
        Return answerer
    End Function

    ''' <summary>Runs the form (see RunForm) behind the licence check with the key given, expects no
    ''' message and returns the sheet written.</summary>
    Friend Shared Function RunSheet(key As String, region As String, first As Date, last As Date, workbook As String, sheet As String) As OpsSheet
        BeginWithKey(key)
        Assert.Empty(RunForm(region, first, last, workbook, sheet).Texts)
        Return New OpsSheet(workbook, sheet)
    End Function

    ''' <summary>The sheet as saved: rows by their name in column A, columns by the school code in row 1.</summary>
    Friend NotInheritable Class OpsSheet
        Public ReadOnly Titles As New List(Of String)
        Public ReadOnly Codes As New List(Of String)
        Public ReadOnly Sheet As ISheet

        Public Sub New(workbook As String, name As String)
            Using fs As New FileStream(workbook, FileMode.Open, FileAccess.Read)
                Sheet = New HSSFWorkbook(fs).GetSheet(name)
            End Using
            Assert.NotNull(Sheet)
            For r As Integer = 0 To Sheet.LastRowNum
                Titles.Add(Sheet.GetRow(r)?.GetCell(0)?.StringCellValue)
            Next
            Dim header = Sheet.GetRow(0)
            For c As Integer = 1 To header.LastCellNum - 1
                Codes.Add(header.GetCell(c).StringCellValue)
            Next
        End Sub

        ''' <summary>A cell's value: a Double for numbers, else its text.</summary>
        Public Function Value(title As String, code As String) As Object
            Dim cell = Sheet.GetRow(Titles.IndexOf(title)).GetCell(Codes.IndexOf(code) + 1)
            If cell Is Nothing Then Return ""
            If cell.CellType = CellType.Numeric AndAlso DateUtil.IsCellDateFormatted(cell) Then Return cell.DateCellValue
            If cell.CellType = CellType.Numeric Then Return cell.NumericCellValue
            Return cell.StringCellValue
        End Function

        ''' <summary>The values of the named rows for one school, in the rows' order.</summary>
        Public Function Column(code As String, ParamArray titles() As String) As Object()
            Return titles.Select(Function(t) Value(t, code)).ToArray()
        End Function
    End Class

    Private Shared ReadOnly ChargeRows As String() = {"Charges - Tuition", "Charges - Registration Fee", "Credits - Sibling Discount",
                                                      "Deposits - Cash", "Deposits - Check", "Deposits - Credit Card"}
    Private Shared ReadOnly AgingRows As String() = {"Account Aging 0-7 Days", "Account Aging 8-14 Days", "Account Aging 15-21 Days", "Account Aging Over 21 Days",
                                                     "Agency Aging 0-30 Days", "Agency Aging 31-60 Days", "Agency Aging 61-90 Days", "Agency Aging Over 90 Days"}
    Private Shared ReadOnly EnrolmentRows As String() = {"Children Enrolled", "New Enrollments", "Withdrawals"}

    <Fact>
    Public Sub UnlicensedRunFromTheMainWindowWritesTheDemoSheet()
        Dim answerer As New DialogAnswerer()
        answerer.Answer = Function(text) If(text.Contains("store your current configuration"), DialogResult.No, DialogResult.OK)
        answerer.OnForm = Sub(f)
                              Dim ops = TryCast(f, FrmGenericEtlOperations)
                              If ops Is Nothing Then Return
                              ' Posted, so the answerer's timer is free to answer the dialogs the run shows.
                              ops.BeginInvoke(Sub()
                                                  FillAndStart(ops, answerer, "All Regions", #3/1/2024#, #3/31/2024#, _workbook, "Ops")
                                                  ops.Close()
                                              End Sub)
                          End Sub
        Using answerer
            RunExtract(answerer, "Operations")
        End Using

        Assert.True(EtlSharedClass.IsDemo)
        Dim sheet As New OpsSheet(_workbook, "Ops")
        ' Demo: only the first school's column, and DEMO in rows 6, 9, 12, ...
        Assert.Equal({"MAPLE"}, sheet.Codes)
        Assert.Equal({"School Code", "Region Code", "Start Date", "End Date"}, sheet.Titles.Take(4))
        Assert.Equal(2070.0, sheet.Value("Charges - Tuition", "MAPLE"))
        Assert.Equal("DEMO", sheet.Value("Charges - Registration Fee", "MAPLE"))
        Assert.Equal(80.0, sheet.Value("Credits - Sibling Discount", "MAPLE"))
        Assert.Equal({"FTE Information is only", "available for seven day periods."}, sheet.Titles.Skip(sheet.Titles.Count - 2))
        Assert.Contains("workbookname=" & _workbook, CurrentConfig())
    End Sub

    <Fact>
    Public Sub MonthWritesEverySchoolsFiguresAndTheTimingLog()
        Dim sheet = RunSheet("618-031-3785", "All Regions", #3/1/2024#, #3/31/2024#, _workbook, "Ops")

        Assert.Equal({"MAPLE", "BIRCH", "CEDAR", "WILLOW"}, sheet.Codes)
        Assert.Equal({"NORTH", "NORTH", "SOUTH", "SOUTH"}, sheet.Codes.Select(Function(c) sheet.Value("Region Code", c)))
        Assert.Equal({"School Code", "Region Code", "Start Date", "End Date"}.Concat(ChargeRows).Concat(AgingRows).Concat(EnrolmentRows),
                     sheet.Titles.Take(4 + ChargeRows.Length + AgingRows.Length + EnrolmentRows.Length))
        Assert.Equal(New Object() {2070.0, 50.0, 80.0, 200.0, 700.0, 150.0}, sheet.Column("MAPLE", ChargeRows))
        Assert.Equal(New Object() {2000.0, 75.0, 0.0, 0.0, 0.0, 975.0}, sheet.Column("CEDAR", ChargeRows))
        Assert.Equal(New Object() {120.0, 0.0, 300.0, 570.0, 500.0, 450.0, 300.0, 150.0}, sheet.Column("MAPLE", AgingRows))
        Assert.Equal(New Object() {0.0, 400.0, 0.0, 0.0, 700.0, 350.0, 0.0, 0.0}, sheet.Column("CEDAR", AgingRows))
        Assert.Equal(New Object() {4.0, 1.0, 1.0}, sheet.Column("MAPLE", EnrolmentRows))
        Assert.Equal(New Object() {2.0, 1.0, 0.0}, sheet.Column("CEDAR", EnrolmentRows))
        Assert.Equal(New Object() {16.0, 2.0, 240.0, 45.0, 8.0, 200.0}, sheet.Column("MAPLE", "Infant ST Hours", "Infant OT Hours", "Infant ST Pay", "Infant OT Pay", "Administration ST Hours", "Administration ST Pay"))
        Assert.Equal(New Object() {8.0, 1.5, 128.0, 36.0}, sheet.Column("CEDAR", "Preschool ST Hours", "Preschool OT Hours", "Preschool ST Pay", "Preschool OT Pay"))
        Assert.Equal(New Object() {0.0, 0.0, 0.0}, sheet.Column("BIRCH", "Charges - Tuition", "Children Enrolled", "Infant ST Hours"))
        ' This installation's own figures (by all schools); the by-region procedure is not installed and is skipped.
        Assert.Equal(New Object() {126.0, 3.0}, sheet.Column("MAPLE", "Custom - Meals Served", "Custom - Parent Tours"))
        Assert.Equal(New Object() {30.0, 3.0}, sheet.Column("CEDAR", "Custom - Meals Served", "Custom - Parent Tours"))
        ' Not a week: no FTE rows, the red notice below the last row instead.
        Assert.DoesNotContain(sheet.Titles, Function(t) t IsNot Nothing AndAlso t.StartsWith("FTE - "))
        Assert.Equal({"FTE Information is only", "available for seven day periods."}, sheet.Titles.Skip(sheet.Titles.Count - 2))
        Assert.True(sheet.Sheet.Protect)
        ' The workbook keeps its other sheets; the form remembers the workbook and sheet.
        Using fs As New FileStream(_workbook, FileMode.Open, FileAccess.Read)
            Assert.NotNull(New HSSFWorkbook(fs).GetSheet("Cover"))
        End Using
        Dim saved = CurrentConfig()
        Assert.Contains("workbookname=" & _workbook, saved)
        Assert.Contains("worksheetname=Ops", saved)
        ' The by-school company figures' timing log, in the workbook's folder.
        Dim log = ReadOutput("TimingMetricsLog.txt")
        Assert.Equal("Log Start", log(0))
        Assert.Matches("^\d+$", log(2))
        Assert.Equal("End Log File", log(3))
    End Sub

    <Fact>
    Public Sub WeekOfOneRegionAddsTheStagedFte()
        Dim sheet = RunSheet("618-031-3785", "North Region", #3/4/2024#, #3/10/2024#, _workbook, "Week")

        Assert.Equal({"MAPLE", "BIRCH"}, sheet.Codes)
        ' Enrolled weekdays over the week's five: Infant 1 + 3/5 (begun Wednesday), Toddler 4/5 (left Thursday) + 1.
        Assert.Equal(New Object() {1.6, 1.8, 0.0}, sheet.Column("MAPLE", "FTE - Infant", "FTE - Toddler", "FTE - Preschool"))
        Assert.Equal(New Object() {0.0, 0.0, 0.0}, sheet.Column("BIRCH", "FTE - Infant", "FTE - Toddler", "FTE - Preschool"))
        Assert.DoesNotContain("FTE Information is only", sheet.Titles)
        Assert.Equal(New Object() {200.0, 600.0, 0.0, 1.0}, sheet.Column("MAPLE", "Deposits - Cash", "Deposits - Check", "Charges - Tuition", "New Enrollments"))
        Assert.Equal(New Object() {16.0, 0.0}, sheet.Column("MAPLE", "Infant ST Hours", "Toddler ST Hours"))
        ' The staged rows and their report id are removed after the run.
        Assert.Equal(0, ScalarInt("SELECT count(*) FROM rpt_fte_data"))
        Assert.Equal(0, ScalarInt("SELECT count(*) FROM rpt_fte_reports"))
    End Sub

    <Theory>
    <InlineData("", "Ops", "Workbook Path is a required field.  Please enter a workbook path.")>
    <InlineData("ops.xls", "", "Worksheet name is a required field.  Please enter the worksheet name.")>
    <InlineData("missing.xls", "Ops", "Excel Workbook {0} does not exist.")>
    Public Sub StartChecksTheWorkbookAndSheet(workbook As String, sheet As String, message As String)
        BeginWithKey("618-031-3785")
        Dim path As String = If(workbook = "", "", IO.Path.Combine(Folder, workbook))
        Dim answerer = RunForm("All Regions", #3/1/2024#, #3/31/2024#, path, sheet)

        Assert.Equal({String.Format(message, path)}, answerer.Texts)
        Assert.Equal(Config, CurrentConfig())
        Using fs As New FileStream(_workbook, FileMode.Open, FileAccess.Read)
            Assert.Equal(1, New HSSFWorkbook(fs).NumberOfSheets)
        End Using
    End Sub

    ''' <summary>Customer classes with their own Operations run: Center652760034 and
    ''' Center1529700032_NonFlsa (ProcessOperations of their own), Center1296900079 (CenterBase's,
    ''' run by ProcessExtract after the workbook constructor).</summary>
    <Theory>
    <InlineData("652-760-0034")>
    <InlineData("152-970-0032")>
    <InlineData("129-690-0079")>
    Public Sub CustomerClassWritesTheSheet(key As String)
        Dim sheet = RunSheet(key, "South Region", #3/1/2024#, #3/31/2024#, _workbook, "Ops")

        Assert.Equal({"CEDAR", "WILLOW"}, sheet.Codes)
        Assert.Equal(New Object() {2000.0, 975.0, 400.0, 700.0, 2.0, 8.0},
                     sheet.Column("CEDAR", "Charges - Tuition", "Deposits - Credit Card", "Account Aging 8-14 Days", "Agency Aging 0-30 Days", "Children Enrolled", "Preschool ST Hours"))
        ' OpsCompleted: the form remembers the workbook for the region.
        Assert.Contains("[OpsRegionSOUTH]", CurrentConfig())
    End Sub
End Class
