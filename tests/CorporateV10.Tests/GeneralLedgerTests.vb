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
    Inherits ProgramTest

    Private Const Tab As String = vbTab
    ' The seed's period: the previous calendar month.
    Private ReadOnly _start As Date = New Date(Today.Year, Today.Month, 1).AddMonths(-1)
    Private ReadOnly _end As Date = New Date(Today.Year, Today.Month, 1).AddDays(-1)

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
            form.TBOutputFolder.Text = Folder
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

    ''' <summary>The standard export's file: the ledger lines and the deposit lines under their headings.</summary>
    Private Shared Function Export(ledger As IEnumerable(Of String), deposits As IEnumerable(Of String)) As String()
        Return {GlHeader}.Concat(ledger).Concat({"", DepositHeader}).Concat(deposits).Concat({""}).ToArray()
    End Function

    ''' <summary>MAPLE's accounts in the seed's period, as the standard export writes them.</summary>
    Private Function MapleLedger() As String()
        Return {GlLine("NORTH", "MAPLE", "1010", 1800D, 0D),
                GlLine("NORTH", "MAPLE", "1020", 500D, 0D),
                GlLine("NORTH", "MAPLE", "1200", 2550D, 2420D),
                GlLine("NORTH", "MAPLE", "2100", 0D, 3200D),
                GlLine("NORTH", "MAPLE", "2200", 0D, 275.5D),
                GlLine("NORTH", "MAPLE", "4000", 0D, 2400D),
                GlLine("NORTH", "MAPLE", "4100", 0D, 150D),
                GlLine("NORTH", "MAPLE", "4900", 120D, 0D),
                GlLine("NORTH", "MAPLE", "6100", 3200D, 0D),
                GlLine("NORTH", "MAPLE", "6500", 275.5D, 0D)}
    End Function

    ''' <summary>NORTH's deposits in the seed's period, as the standard export writes them.</summary>
    Private Function NorthDeposits() As String()
        Return {DepositLine("NORTH", "MAPLE", "1010", _start.AddDays(4), 101, "1800.00", False),
                DepositLine("NORTH", "MAPLE", "1020", _start.AddDays(9), 102, "500.00", True),
                DepositLine("NORTH", "BIRCH", "1010", _start.AddDays(6), 201, "1500.00", False),
                DepositLine("NORTH", "BIRCH", "1010", _end, 202, "250.00", False)}
    End Function

    Private Function Saved(filename As String) As String
        Return $"Results successfully saved to {Folder}\{filename}"
    End Function

    Private Function ReadLines(filename As String) As String()
        Return File.ReadAllText(Path.Combine(Folder, filename)).Split({Environment.NewLine}, StringSplitOptions.None)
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
                                                 gl.TBOutputFolder.Text = Folder
                                                 gl.TBFilename.Text = "ledger.txt"
                                                 gl.BtnStart.PerformClick()
                                                 gl.Close()
                                             End Sub)
                          End Sub
        Using answerer
            RunExtract(answerer, "General Ledger")
        End Using

        Assert.True(EtlSharedClass.IsDemo)
        Assert.Contains(Saved("ledger.txt"), answerer.Texts)
        ' Demo: All Regions (the default), the first five account groups and five deposits only.
        Assert.Equal(Export(MapleLedger().Take(5), NorthDeposits().Concat({DepositLine("SOUTH", "CEDAR", "1010", _start.AddDays(11), 301, "900.00", False)})),
                     ReadLines("ledger.txt"))
        ' The folder and file name are remembered for the region.
        Assert.Contains($"folder={Folder}{Environment.NewLine}filename=ledger.txt", CurrentConfig())
    End Sub

    <Fact>
    Public Sub StandardFormatSumsEachSchoolsAccountsAndListsTheRegionsDeposits()
        ' A licensed key no format lists: Case Else, the standard CenterBase export.
        BeginWithKey("100-183-4215")
        Dim answerer = RunForm("NORTH", "north.txt")

        Assert.Equal({Saved("north.txt")}, answerer.Texts)
        Assert.Equal(Export(MapleLedger().Concat({GlLine("NORTH", "BIRCH", "1010", 1500D, 0D),
                                                  GlLine("NORTH", "BIRCH", "1200", 1725D, 1500D),
                                                  GlLine("NORTH", "BIRCH", "2100", 0D, 2100D),
                                                  GlLine("NORTH", "BIRCH", "4000", 0D, 1800D),
                                                  GlLine("NORTH", "BIRCH", "4100", 75D, 0D),
                                                  GlLine("NORTH", "BIRCH", "6100", 2100D, 0D)}), NorthDeposits()),
                     ReadLines("north.txt"))
    End Sub

    <Fact>
    Public Sub StandardFormatKeepsEachSchoolsAccountApartAndAddsANegativeSideToTheOther()
        BeginWithKey("100-183-4215")
        ' A day two years back, empty in the seed: MAPLE's only account and BIRCH's only account are
        ' both 1010, and MAPLE's debit of 100 comes with a credit of -30.
        Dim day = _start.AddYears(-2)
        Execute("INSERT INTO gl_journal (school_id, post_date, source, gl_account_id, gl_account_type, amount) VALUES (1, @day, 'GL', 1, -1, 100), (1, @day, 'GL', 1, 1, -30), (2, @day, 'GL', 1, -1, 50)",
                New SqlParameter("@day", day))
        RunForm("NORTH", "split.txt", Sub(f)
                                          Using range As New DialogAnswerer()
                                              range.OnForm = Sub(d)
                                                                 Dim dr = CType(d, FrmDateRange)
                                                                 dr.DTPStart.Value = day
                                                                 dr.DTPEnd.Value = day
                                                                 dr.BtnExit.PerformClick()
                                                             End Sub
                                              f.BtnDate.PerformClick()
                                          End Using
                                      End Sub)

        Assert.Equal(Export({GlLine("NORTH", "MAPLE", "1010", 130D, 0D), GlLine("NORTH", "BIRCH", "1010", 50D, 0D)}, New String() {}),
                     ReadLines("split.txt"))
    End Sub

    <Theory>
    <InlineData("[GLRegionMaster]", "true", True)>
    <InlineData("[GLRegionMaster]", "false", False)>
    <InlineData("[GLRegion1]", "TRUE", True)>
    <InlineData("[GLRegionNORTH]", "true", False)>
    Public Sub LedgerPostDateIsStoredOnlyWhenTheRegionsSettingIsTrue(section As String, value As String, stored As Boolean)
        ' updateledgerpostinglimit is read from [GLRegion<region id>], else [GLRegionMaster].
        Dim text = Config
        If section = "[GLRegionMaster]" Then
            text = Config.Replace("updateledgerpostinglimit=false", "updateledgerpostinglimit=" & value)
        Else
            text &= Environment.NewLine & section & Environment.NewLine & "updateledgerpostinglimit=" & value & Environment.NewLine
        End If
        BeginWithKey("100-183-4215", text)
        RunForm("NORTH", "north.txt")

        Dim postDates = Rows("SELECT ledger_post_date FROM regions ORDER BY region_id")
        Assert.Equal(If(stored, CObj(_end.AddDays(1)), DBNull.Value), postDates(0)(0))
        Assert.Equal(DBNull.Value, postDates(1)(0))
    End Sub

    <Fact>
    Public Sub PeriodWithoutEntriesWritesOnlyTheHeadings()
        BeginWithKey("100-183-4215")
        ' The first MONTHLY period, three months back, has no journal lines and no deposits.
        Dim answerer = RunForm(Nothing, "empty.txt", Sub(f) f.CbxPeriodEndingDate.SelectedIndex = 0)

        Assert.Equal({Saved("empty.txt")}, answerer.Texts)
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
        Assert.Equal("Test", File.ReadAllText(Path.Combine(Folder, "late.txt")))
    End Sub

    <Fact>
    Public Sub ExcelFormatWritesTheLedgerWorkbook()
        ' Behind the licence check: key 109-934-8634 (Center1099348634) writes a workbook and a CSV copy.
        BeginWithKey("109-934-8634", Config & "[ReferenceNumber]" & Environment.NewLine & "refnumber=JE77" & Environment.NewLine)
        Dim answerer = RunForm("NORTH", "ledger.xls")

        Assert.Contains(Saved("ledger.xls"), answerer.Texts)
        Dim description = "AR-Zalnevel Import " & _end.ToString("MM/dd/yyyy")
        Dim postDate = _end.ToString("MM/dd/yyyy")
        ' One row per run of an account number; the -1 rows' total is the debit column.
        Dim expected = {
            {"JE77", "AR", description, postDate, "1010", "Operating Bank", "", "1800.00", "0.00"},
            {"JE77", "AR", description, postDate, "1020", "Card Clearing", "", "500.00", "0.00"},
            {"JE77", "AR", description, postDate, "1200", "Accounts Receivable", "", "2550.00", "2420.00"},
            {"JE77", "AR", description, postDate, "6100", "Wages", "", "2100.00", "0.00"}}
        Using fs = File.OpenRead(Path.Combine(Folder, "ledger.xls"))
            Dim sheet = WorkbookFactory.Create(fs).GetSheet("Sheet1")
            For Each r In {0, 1, 2, 15}
                For c = 0 To expected.GetLength(1) - 1
                    Assert.Equal(expected(If(r = 15, 3, r), c), sheet.GetRow(r).GetCell(c).StringCellValue)
                Next
            Next
            Assert.Equal("", sheet.GetRow(16).GetCell(0).StringCellValue)
        End Using
        Assert.Equal(16, ReadOutput("ledger.xls.csv").Length)
    End Sub

    <Fact>
    Public Sub SplitFollowsTheDebitTypeInCenter1076900047()
        ' Behind the licence check: key 107-690-0047; its output keys are account+region+school,
        ' with the region and school codes mapped through [RegionCode] and [SchoolCode].
        BeginWithKey("107-690-0047", Config & String.Join(Environment.NewLine, "[RegionCode]", "north=N1", "", "[SchoolCode]", "maple=M01", "birch=B02", ""))
        Dim answerer = RunForm("NORTH", "split.txt")

        Assert.Contains(Saved("split.txt"), answerer.Texts)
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
        ' EtlSharedGeneralLedger's comma-separated GL and DR files; a description holding a
        ' comma is quoted.
        BeginWithKey("000-000-0001")
        Execute("UPDATE gl_accounts SET description = description || ', Main' WHERE gl_account_number IN ('1200', '1020')")
        Dim answerer = RunForm("NORTH", "obx.csv")

        Assert.Equal({"General Ledger and Deposit Report files have been created."}, answerer.Texts)
        Dim gl = ReadLines("GLobx.csv")
        Assert.Equal("Region Code,School Code,GL Number,Description,Debits,Credits", gl(0))
        Assert.Equal("NORTH,MAPLE,1200,""Accounts Receivable, Main""," & Amount(2550D) & "," & Amount(2420D), gl(3))
        Assert.Equal("NORTH,BIRCH,4100,Registration Fees," & Amount(75D) & "," & Amount(0D), gl(15))
        Assert.Equal(18, gl.Length)
        Assert.Equal({"Region Code,School Code,GL Number,Description,Post Date,Deposit Number,Amount,TE Batch",
                      $"NORTH,MAPLE,1010,Operating Bank,{_start.AddDays(4):dd MMM yyyy},101,1800.00,False",
                      $"NORTH,MAPLE,1020,""Card Clearing, Main"",{_start.AddDays(9):dd MMM yyyy},102,500.00,True",
                      $"NORTH,BIRCH,1010,Operating Bank,{_start.AddDays(6):dd MMM yyyy},201,1500.00,False",
                      $"NORTH,BIRCH,1010,Operating Bank,{_end:dd MMM yyyy},202,250.00,False",
                      ""}, ReadLines("DRobx.csv"))
    End Sub

    <Fact>
    Public Sub Center6447612595StartGlExportWritesItsFile()
        ' Behind the licence check: key 644-761-2595, run by the form through StartGlExport.
        BeginWithKey("644-761-2595")
        Dim answerer = RunForm("SOUTH", "south.txt")

        Assert.Equal({Saved("south.txt")}, answerer.Texts)
        Assert.Equal(Export({GlLine("SOUTH", "CEDAR", "1200", 900D, 0D),
                             GlLine("SOUTH", "CEDAR", "4000", 0D, 900D)},
                            {DepositLine("SOUTH", "CEDAR", "1010", _start.AddDays(11), 301, "900.00", False),
                             DepositLine("SOUTH", "WILLOW", "1020", _start.AddDays(12), 401, "300.00", True)}),
                     ReadLines("south.txt"))
    End Sub
End Class
