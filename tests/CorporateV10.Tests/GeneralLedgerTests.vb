Imports System.Data.SqlClient
Imports CorporateV10.BusinessLayer
Imports CorporateV10.Support
Imports NPOI.SS.UserModel

''' <summary>
''' The General Ledger extract (FrmGenericEtlGeneralLedger) on the seed of sql/30_gl.sql, whose
''' period is the previous month (the form's default). Each test starts from a fresh database and
''' puts CorporateV10.txt and the program's shared start-up state back afterwards.
''' </summary>
Public Class GeneralLedgerTests
    Implements IDisposable

    Private Const Tab As String = vbTab
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "gl-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _configPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CorporateV10.txt")
    Private ReadOnly _config As String
    Private ReadOnly _key As String = EtlSharedClass.InstallmentKey
    Private ReadOnly _isDemo As Boolean = EtlSharedClass.IsDemo
    Private ReadOnly _centerName As String = EtlSharedClass.CenterName
    ' The seed's period: the previous calendar month.
    Private ReadOnly _start As Date = New Date(Today.Year, Today.Month, 1).AddMonths(-1)
    Private ReadOnly _end As Date = New Date(Today.Year, Today.Month, 1).AddDays(-1)

    Public Sub New()
        TestDatabase.Reset()
        Directory.CreateDirectory(_folder)
        _config = File.ReadAllText(_configPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(_configPath, _config)
        EtlSharedClass.InstallmentKey = _key
        EtlSharedClass.IsDemo = _isDemo
        EtlSharedClass.CenterName = _centerName
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>What the main window's Load sets before an extract opens, for the key given (the
    ''' program's own start-up code decides the demo flag and centre name from it).</summary>
    Private Sub BeginWithKey(key As String, Optional config As String = Nothing)
        If config IsNot Nothing Then File.WriteAllText(_configPath, config)
        EtlSharedClass.ConfigurationFilePath = _configPath
        EtlSharedClass.InstallmentKey = key
        EtlSharedClass.IsDemo = False
        EtlSharedClass.LoadCenterNameOnStartup()
        EtlSharedClass.RegionInfoDictionaryByCode = Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithCodeAsKey()
        EtlSharedClass.RegionInfoDictionaryById = Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()
    End Sub

    ''' <summary>Opens the form, picks the region (by code; Nothing keeps All Regions), fills the
    ''' folder and file name, lets setUp change more, presses Start and closes the form.</summary>
    Private Function RunForm(regionCode As String, filename As String, Optional setUp As Action(Of FrmGenericEtlGeneralLedger) = Nothing) As DialogAnswerer
        Dim answerer As New DialogAnswerer()
        Using form As New FrmGenericEtlGeneralLedger(UsageContent.General_Ledger)
            form.Show()
            Application.DoEvents()
            If regionCode IsNot Nothing Then
                form.CbxRegions.SelectedItem = form.CbxRegions.Items.Cast(Of ComboBoxItem)().Single(Function(i) i.Value = regionCode)
            End If
            form.TBOutputFolder.Text = _folder
            form.TBFilename.Text = filename
            setUp?.Invoke(form)
            form.BtnStart.PerformClick()
            Application.DoEvents()
        End Using
        answerer.Dispose()
        Return answerer
    End Function

    Private Function Amount(value As Decimal) As String
        Return value.ToString("#0000000000000000.00")
    End Function

    Private Function GlLine(region As String, school As String, account As String, debit As Decimal, credit As Decimal) As String
        Return String.Join(Tab, region, school, $"{region}.{school}.{account}", Amount(debit), Amount(credit))
    End Function

    Private Function DepositLine(region As String, school As String, account As String, day As Date, number As Integer, value As String, teBatch As Boolean) As String
        Return String.Join(Tab, region, school, $"{region}.{school}.{account}", day.ToString("dd MMM yyyy"), number, value, teBatch)
    End Function

    Private Shared ReadOnly GlHeader As String = String.Join(vbTab, "Region Code", "School Code", "GL Number", "Debits", "Credits")
    Private Shared ReadOnly DepositHeader As String = String.Join(vbTab, "Region Code", "School Code", "GL Number", "Post Date", "Deposit Number", "Amount", "TE Batch")

    Private Function ReadLines(filename As String) As String()
        Return File.ReadAllText(Path.Combine(_folder, filename)).Split({Environment.NewLine}, StringSplitOptions.None)
    End Function

    Private Shared Function LedgerPostDates() As Object()
        Using cn As New SqlConnection(TestDatabase.ConnectionString)
            cn.Open()
            Using cmd As New SqlCommand("SELECT ledger_post_date FROM regions ORDER BY region_id", cn)
                Dim dates As New List(Of Object)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        dates.Add(r(0))
                    End While
                End Using
                Return dates.ToArray()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub UnlicensedRunFromTheMainWindowWritesTheDemoLedgerAndDeposits()
        Dim answerer As New DialogAnswerer()
        answerer.Answer = Function(text) If(text.Contains("store your current configuration"), DialogResult.No, DialogResult.OK)
        answerer.OnForm = Sub(f)
                              Dim gl = TryCast(f, FrmGenericEtlGeneralLedger)
                              If gl Is Nothing Then Return
                              ' Run once Load has finished, after the answerer's tick, so that it can answer the boxes Start shows.
                              DialogAnswerer.WhenLoaded(gl, Sub()
                                                 gl.TBOutputFolder.Text = _folder
                                                 gl.TBFilename.Text = "ledger.txt"
                                                 gl.BtnStart.PerformClick()
                                                 gl.Close()
                                             End Sub)
                          End Sub
        Try
            Using main As New FrmCorporateV10Main()
                main.Show()
                Application.DoEvents()
                Assert.True(main.ListAvailableItems.Items.Count > 0, answerer.AllText)
                main.ListAvailableItems.SelectedItem = main.ListAvailableItems.Items.Cast(Of ComboBoxItem)().Single(Function(i) i.Text = "General Ledger")
                main.BtnNext.PerformClick()
                Application.DoEvents()
                main.Close()
            End Using
        Finally
            answerer.Dispose()
        End Try

        Assert.True(EtlSharedClass.IsDemo)
        Assert.Contains($"Results successfully saved to {_folder}\ledger.txt", answerer.Texts)
        ' Demo: All Regions (the default), the first five account groups and five deposits only.
        Assert.Equal({GlHeader,
                      GlLine("NORTH", "MAPLE", "1010", 1800D, 0D),
                      GlLine("NORTH", "MAPLE", "1020", 500D, 0D),
                      GlLine("NORTH", "MAPLE", "1200", 2550D, 2420D),
                      GlLine("NORTH", "MAPLE", "2100", 0D, 3200D),
                      GlLine("NORTH", "MAPLE", "2200", 0D, 275.5D),
                      "",
                      DepositHeader,
                      DepositLine("NORTH", "MAPLE", "1010", _start.AddDays(4), 101, "1800.00", False),
                      DepositLine("NORTH", "MAPLE", "1020", _start.AddDays(9), 102, "500.00", True),
                      DepositLine("NORTH", "BIRCH", "1010", _start.AddDays(6), 201, "1500.00", False),
                      DepositLine("NORTH", "BIRCH", "1010", _end, 202, "250.00", False),
                      DepositLine("SOUTH", "CEDAR", "1010", _start.AddDays(11), 301, "900.00", False),
                      ""}, ReadLines("ledger.txt"))
        ' The folder and file name are remembered for the region.
        Dim saved = File.ReadAllText(_configPath)
        Assert.Contains($"folder={_folder}{Environment.NewLine}filename=ledger.txt", saved)
    End Sub

    <Fact>
    Public Sub StandardFormatSumsEachSchoolsAccountsAndListsTheRegionsDeposits()
        ' A licensed key no format lists: Case Else, the standard CenterBase export.
        BeginWithKey("100-183-4215")
        Dim answerer = RunForm("NORTH", "north.txt")

        Assert.Equal({$"Results successfully saved to {_folder}\north.txt"}, answerer.Texts)
        Assert.Equal({GlHeader,
                      GlLine("NORTH", "MAPLE", "1010", 1800D, 0D),
                      GlLine("NORTH", "MAPLE", "1020", 500D, 0D),
                      GlLine("NORTH", "MAPLE", "1200", 2550D, 2420D),
                      GlLine("NORTH", "MAPLE", "2100", 0D, 3200D),
                      GlLine("NORTH", "MAPLE", "2200", 0D, 275.5D),
                      GlLine("NORTH", "MAPLE", "4000", 0D, 2400D),
                      GlLine("NORTH", "MAPLE", "4100", 0D, 150D),
                      GlLine("NORTH", "MAPLE", "4900", 120D, 0D),
                      GlLine("NORTH", "MAPLE", "6100", 3200D, 0D),
                      GlLine("NORTH", "MAPLE", "6500", 275.5D, 0D),
                      GlLine("NORTH", "BIRCH", "1010", 1500D, 0D),
                      GlLine("NORTH", "BIRCH", "1200", 1725D, 1500D),
                      GlLine("NORTH", "BIRCH", "2100", 0D, 2100D),
                      GlLine("NORTH", "BIRCH", "4000", 0D, 1800D),
                      GlLine("NORTH", "BIRCH", "4100", 75D, 0D),
                      GlLine("NORTH", "BIRCH", "6100", 2100D, 0D),
                      "",
                      DepositHeader,
                      DepositLine("NORTH", "MAPLE", "1010", _start.AddDays(4), 101, "1800.00", False),
                      DepositLine("NORTH", "MAPLE", "1020", _start.AddDays(9), 102, "500.00", True),
                      DepositLine("NORTH", "BIRCH", "1010", _start.AddDays(6), 201, "1500.00", False),
                      DepositLine("NORTH", "BIRCH", "1010", _end, 202, "250.00", False),
                      ""}, ReadLines("north.txt"))
    End Sub

    <Theory>
    <InlineData("[GLRegionMaster]", "true", True)>
    <InlineData("[GLRegionMaster]", "false", False)>
    <InlineData("[GLRegion1]", "TRUE", True)>
    <InlineData("[GLRegionNORTH]", "true", False)>
    Public Sub LedgerPostDateIsStoredOnlyWhenTheRegionsSettingIsTrue(section As String, value As String, stored As Boolean)
        ' updateledgerpostinglimit is read from [GLRegion<region id>], else [GLRegionMaster].
        Dim config = _config
        If section = "[GLRegionMaster]" Then
            config = _config.Replace("updateledgerpostinglimit=false", "updateledgerpostinglimit=" & value)
        Else
            config &= Environment.NewLine & section & Environment.NewLine & "updateledgerpostinglimit=" & value & Environment.NewLine
        End If
        BeginWithKey("100-183-4215", config)
        RunForm("NORTH", "north.txt")

        Assert.Equal(If(stored, CObj(_end.AddDays(1)), DBNull.Value), LedgerPostDates()(0))
        Assert.Equal(DBNull.Value, LedgerPostDates()(1))
    End Sub

    <Fact>
    Public Sub PeriodWithoutEntriesWritesOnlyTheHeadings()
        BeginWithKey("100-183-4215")
        ' The first MONTHLY period, three months back, has no journal lines and no deposits.
        Dim answerer = RunForm(Nothing, "empty.txt", Sub(f) f.CbxPeriodEndingDate.SelectedIndex = 0)

        Assert.Equal({$"Results successfully saved to {_folder}\empty.txt"}, answerer.Texts)
        Assert.Equal({GlHeader, "", DepositHeader, ""}, ReadLines("empty.txt"))
    End Sub

    <Fact>
    Public Sub ChargeWithoutGlAssignmentStopsTheRun()
        BeginWithKey("100-183-4215")
        ' A custom range four months back holds a late fee whose charge has no GL account.
        Dim answerer As DialogAnswerer = Nothing
        answerer = RunForm("SOUTH", "late.txt", Sub(f)
                                                    Dim range As New DialogAnswerer()
                                                    range.OnForm = Sub(d)
                                                                       Dim dr = CType(d, FrmDateRange)
                                                                       dr.DTPStart.Value = _start.AddMonths(-3)
                                                                       dr.DTPEnd.Value = _start.AddMonths(-2).AddDays(-1)
                                                                       dr.BtnExit.PerformClick()
                                                                   End Sub
                                                    f.BtnDate.PerformClick()
                                                    range.Dispose()
                                                End Sub)

        Assert.Single(answerer.Texts)
        Assert.StartsWith("Error -- Charge Credit Description Late Fee does not have a valid GL Assignment", answerer.Texts(0))
        ' Only the file check's test write reached the file.
        Assert.Equal("Test", File.ReadAllText(Path.Combine(_folder, "late.txt")))
    End Sub

    <Fact>
    Public Sub ExcelFormatWritesTheLedgerWorkbook()
        ' Behind the licence check: key 109-934-8634 (Center1099348634) writes a workbook and a CSV copy.
        BeginWithKey("109-934-8634", _config & "[ReferenceNumber]" & Environment.NewLine & "refnumber=JE77" & Environment.NewLine)
        Dim answerer = RunForm("NORTH", "ledger.xls")

        Assert.Contains($"Results successfully saved to {_folder}\ledger.xls", answerer.Texts)
        Dim description = "AR-Zalnevel Import " & _end.ToString("MM/dd/yyyy")
        Dim postDate = _end.ToString("MM/dd/yyyy")
        ' One row per run of an account number; the -1 rows' total is the debit column.
        Dim expected = {
            {"JE77", "AR", description, postDate, "1010", "Operating Bank", "", "1800.00", "0.00"},
            {"JE77", "AR", description, postDate, "1020", "Card Clearing", "", "500.00", "0.00"},
            {"JE77", "AR", description, postDate, "1200", "Accounts Receivable", "", "2550.00", "2420.00"},
            {"JE77", "AR", description, postDate, "6100", "Wages", "", "2100.00", "0.00"}}
        Using fs = File.OpenRead(Path.Combine(_folder, "ledger.xls"))
            Dim sheet = WorkbookFactory.Create(fs).GetSheet("Sheet1")
            For Each r In {0, 1, 2, 15}
                For c = 0 To expected.GetLength(1) - 1
                    Assert.Equal(expected(If(r = 15, 3, r), c), sheet.GetRow(r).GetCell(c).StringCellValue)
                Next
            Next
            Assert.Equal("", sheet.GetRow(16).GetCell(0).StringCellValue)
        End Using
        Assert.Equal(16, File.ReadAllLines(Path.Combine(_folder, "ledger.xls.csv")).Length)
    End Sub

    <Fact>
    Public Sub SplitFollowsTheDebitTypeInCenter1076900047()
        ' Behind the licence check: key 107-690-0047; its output keys are account+region+school,
        ' with the region and school codes mapped through [RegionCode] and [SchoolCode].
        BeginWithKey("107-690-0047", _config & String.Join(Environment.NewLine, "[RegionCode]", "north=N1", "", "[SchoolCode]", "maple=M01", "birch=B02", ""))
        Dim answerer = RunForm("NORTH", "split.txt")

        Assert.Contains($"Results successfully saved to {_folder}\split.txt", answerer.Texts)
        Dim day = FormatDateTime(_end, DateFormat.ShortDate)
        Dim lines = ReadLines("split.txt")
        Assert.Equal(String.Join(Tab, day, "1200N1M01", "2550.00", "2420.00"), lines(2))
        Assert.Equal(String.Join(Tab, day, "4900N1M01", "120.00", "0.00"), lines(7))
        Assert.Equal(String.Join(Tab, day, "6100N1M01", "3200.00", "0.00"), lines(8))
        Assert.Equal(String.Join(Tab, day, "4000N1B02", "0.00", "1800.00"), lines(13))
        Assert.Equal(17, lines.Length)
    End Sub

    <Fact>
    Public Sub Obrovex0000000001WritesTheSharedLedgerAndDepositFiles()
        ' Behind the licence check: key 000-000-0001 (Dev Sandbox 2), whose GL half runs
        ' EtlSharedGeneralLedger's comma-separated GL and DR files.
        BeginWithKey("000-000-0001")
        Dim answerer = RunForm("NORTH", "obx.csv")

        Assert.Equal({"General Ledger and Deposit Report files have been created."}, answerer.Texts)
        Dim gl = ReadLines("GLobx.csv")
        Assert.Equal("Region Code,School Code,GL Number,Description,Debits,Credits", gl(0))
        Assert.Equal("NORTH,MAPLE,1200,Accounts Receivable," & Amount(2550D) & "," & Amount(2420D), gl(3))
        Assert.Equal("NORTH,BIRCH,4100,Registration Fees," & Amount(75D) & "," & Amount(0D), gl(15))
        Assert.Equal(18, gl.Length)
        Assert.Equal({"Region Code,School Code,GL Number,Description,Post Date,Deposit Number,Amount,TE Batch",
                      $"NORTH,MAPLE,1010,Operating Bank,{_start.AddDays(4):dd MMM yyyy},101,1800.00,False",
                      $"NORTH,MAPLE,1020,Card Clearing,{_start.AddDays(9):dd MMM yyyy},102,500.00,True",
                      $"NORTH,BIRCH,1010,Operating Bank,{_start.AddDays(6):dd MMM yyyy},201,1500.00,False",
                      $"NORTH,BIRCH,1010,Operating Bank,{_end:dd MMM yyyy},202,250.00,False",
                      ""}, ReadLines("DRobx.csv"))
    End Sub

    <Fact>
    Public Sub Center6447612595StartGlExportWritesItsFile()
        ' Behind the licence check: key 644-761-2595, run by the form through StartGlExport.
        BeginWithKey("644-761-2595")
        Dim answerer = RunForm("SOUTH", "south.txt")

        Assert.Equal({$"Results successfully saved to {_folder}\south.txt"}, answerer.Texts)
        Assert.Equal({GlHeader,
                      GlLine("SOUTH", "CEDAR", "1200", 900D, 0D),
                      GlLine("SOUTH", "CEDAR", "4000", 0D, 900D),
                      "",
                      DepositHeader,
                      DepositLine("SOUTH", "CEDAR", "1010", _start.AddDays(11), 301, "900.00", False),
                      DepositLine("SOUTH", "WILLOW", "1020", _start.AddDays(12), 401, "300.00", True),
                      ""}, ReadLines("south.txt"))
    End Sub
End Class
