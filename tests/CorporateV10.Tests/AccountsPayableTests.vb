Imports System.Reflection
Imports CorporateV10.BusinessLayer
Imports CorporateV10.Support

''' <summary>
''' Accounts payable (jobs J18-J20, FrmGenericEtlAccountPayable) on the stand-in's seed: checks of
''' Maple Street (101) and Cedar Road (201) in the month before the current one. The extract is
''' listed only for installation key 152-970-0032, so every test begins behind the licence check by
''' setting that key itself.
''' </summary>
Public Class AccountsPayableTests
    Inherits ProgramTest

    Private Const ApKey As String = "152-970-0032"
    ' The form's default period: the month before the current one.
    Private ReadOnly _start As Date = New Date(Today.Year, Today.Month, 1).AddMonths(-1)
    Private ReadOnly _end As Date = _start.AddMonths(1).AddDays(-1)

    Public Sub New()
        BeginWithKey(ApKey)
    End Sub

    <Fact>
    Public Sub ExportFromTheMainWindowWritesAFilePerSchoolAndMarksTheChecksReconciled()
        Using answerer As New DialogAnswerer()
            Dim school As String = Nothing
            answerer.OnForm = Sub(f)
                                  Dim ap = DirectCast(f, FrmGenericEtlAccountPayable)
                                  Dim run = Sub() ap.BeginInvoke(Sub()
                                                                     school = ap.Cbx_Schools.Text
                                                                     ap.TB_OutputFolder.Text = Folder
                                                                     ap.BtnStart.PerformClick()
                                                                     ap.Close()
                                                                 End Sub)
                                  ' The form's Load pumps messages before it fills the period list.
                                  If ap.Cbx_PeriodEndingDate.SelectedItem Is Nothing Then AddHandler ap.Shown, Sub() run() Else run()
                              End Sub
            RunExtract(answerer, "Accounts Payable",
                Sub(main)
                    ' The main window read the database's key in Load; with the AP key set here it lists its
                    ' extracts again, now with Accounts Payable.
                    EtlSharedClass.InstallmentKey = ApKey
                    main.ListAvailableItems.Items.Clear()
                    GetType(FrmCorporateV10Main).GetMethod("LoadList", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, Nothing)
                    EtlSharedClass.LastConfigDate = Today ' no 180-day prompt after the dialog
                End Sub)
            Assert.Equal(" All Schools", school)

            ' Mono 6.8 cannot open Results.txt: its shell execute finds xdg-open but never runs it, so
            ' Process.Start throws Win32Exception "Access denied" after the files are written, and
            ' the form shows it as "Error". Nothing else may be reported.
            Assert.True(answerer.Texts.All(Function(t) t.StartsWith("Error -- Access denied")), answerer.AllText)
        End Using

        Dim e = _end.ToString("MM/dd/yy")
        Assert.Equal({"AP101" & _end.ToString("MMddyyyy") & ".del", "AP201" & _end.ToString("MMddyyyy") & ".del", "Results.txt"},
                     Directory.GetFiles(Folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        Assert.Equal({
            $"B;;;MAPLE {e};;401;0;;;{e};CNI;;0;;0;;;",
            $"V;;;OFF100;;;;;;;;;;;;;;;;;;;;USD;0;;;;OFF100;;;;;;;;0;;;;;;;;;;;;;;;;;;;101-5001 Paper and toner;{Day(1)};INV-1001;401;;1;;;;;0000;;;;;;;;;;",
            "D;CNI;0;;120.50;0000;;;;;1;;5100101;;;;;;;;;;;;;;;;;0;0;;;;;;;;",
            "D;CNI;0;;30.00;0000;;;;;1;;5110101;;;;;;;;;;;;;;;;;0;0;;;;;;;;",
            $"V;;;FOOD200;;;;;;;;;;;;;;;;;;;;USD;0;;;;FOOD200;;;;;;;;0;;;;;;;;;;;;;;;;;;;101-5002 Returned milk crates;{Day(9)};CM-77;403;;1;;;;;0000;;;;;;;;;;",
            "D;CNI;0;;-25.00;0000;;;;;1;;5200101;;;;;;;;;;;;;;;;;0;0;;;;;;;;",
            "D;CNI;0;;-5.00;0000;;;;;1;;5210101;;;;;;;;;;;;;;;;;0;0;;;;;;;;",
            $"V;;;FOOD200;;;;;;;;;;;;;;;;;;;;USD;0;;;;FOOD200;;;;;;;;0;;;;;;;;;;;;;;;;;;;101-5003 Weekly produce;{Day(18)};INV-2210;401;;1;;;;;0000;;;;;;;;;;",
            "D;CNI;0;;310.25;0000;;;;;1;;5200101;;;;;;;;;;;;;;;;;0;0;;;;;;;;"},
            ReadOutput("AP101" & _end.ToString("MMddyyyy") & ".del"))
        ' The description is cut to 50 characters with its "number-entry " prefix.
        Assert.Equal({
            $"B;;;CEDAR {e};;401;0;;;{e};CNI;;0;;0;;;",
            $"V;;;CLEAN300;;;;;;;;;;;;;;;;;;;;USD;0;;;;CLEAN300;;;;;;;;0;;;;;;;;;;;;;;;;;;;201-7001 Monthly cleaning service for all classroo;{Day(2)};SC-31;401;;1;;;;;0000;;;;;;;;;;",
            "D;CNI;0;;400.00;0000;;;;;1;;5300201;;;;;;;;;;;;;;;;;0;0;;;;;;;;",
            "D;CNI;0;;62.40;0000;;;;;1;;5310201;;;;;;;;;;;;;;;;;0;0;;;;;;;;"},
            ReadOutput("AP201" & _end.ToString("MMddyyyy") & ".del"))
        ' Schools in code order; "Entry Number" shows the check's id (CheckSummaryID).
        Dim d = _end.ToShortDateString
        Assert.Equal({
            $"Date: {d}   File contains 2 schools", "", "",
            "---------- CEDAR ----------",
            $"Date: {d}   School Number: 201  School Name: CEDAR",
            "Voucher: 1    Account Key: CLEAN300    Paid To: Sparkle Cleaning",
            $"   Invoice Date: {Day(2)}    Post Date: {Day(6)}    Type: Standard",
            "   Entry Number: 5    Value: 462.40    Description: Monthly cleaning service for all classrooms and kitchen",
            "       GL: 5300      Amount: 400.00",
            "       GL: 5310      Amount: 62.40", "",
            "---------- MAPLE ----------",
            $"Date: {d}   School Number: 101  School Name: MAPLE",
            "Voucher: 1    Account Key: OFF100    Paid To: Office Supply Co",
            $"   Invoice Date: {Day(1)}    Post Date: {Day(4)}    Type: Standard",
            "   Entry Number: 1    Value: 150.50    Description: Paper and toner",
            "       GL: 5100      Amount: 120.50",
            "       GL: 5110      Amount: 30.00",
            "Voucher: 2    Account Key: FOOD200    Paid To: Fresh Foods Inc",
            $"   Invoice Date: {Day(9)}    Post Date: {Day(11)}    Type: Credit Memo",
            "   Entry Number: 2    Value: -30.00    Description: Returned milk crates",
            "       GL: 5200      Amount: -25.00",
            "       GL: 5210      Amount: -5.00",
            "Voucher: 3    Account Key: FOOD200    Paid To: Fresh Foods Inc",
            $"   Invoice Date: {Day(18)}    Post Date: {Day(19)}    Type: Standard",
            "   Entry Number: 3    Value: 310.25    Description: Weekly produce",
            "       GL: 5200      Amount: 310.25"},
            ReadOutput("Results.txt"))
        ' Checks 1-3 and 5 are now reconciled; 4 (two months back) is not; 6 was already.
        Assert.Equal("1:True 2:True 3:True 4:False 5:True 6:True", Reconciled())
    End Sub

    <Fact>
    Public Sub UnmarkChecksClearsTheMarkOfTheSelectedSchoolsChecksInThePeriodAfterConfirmation()
        Execute("UPDATE ap_checks SET reconciled = true")
        Using answerer As New DialogAnswerer(), ap = OpenForm("Cedar Road School")
            answerer.Answer = Function(t) DialogResult.No
            ap.BtnUnreconcile.PerformClick()
            Assert.Equal("1:True 2:True 3:True 4:True 5:True 6:True", Reconciled())

            answerer.Answer = Function(t) DialogResult.Yes
            ap.BtnUnreconcile.PerformClick()
            Assert.Equal({"Unmark Checks", "Unmark Checks", "Success "}, answerer.Titles)
            Assert.Equal($"Are you sure you want to unreconcile AP Vender Items for 'Cedar Road School' between {_start.ToShortDateString} and {_end.ToShortDateString}?", answerer.Texts(0))
            Assert.Equal($"AP Vender Items for 'Cedar Road School' between {_start.ToShortDateString} and {_end.ToShortDateString} have been successfully unreconcile", answerer.Texts(2))
        End Using
        Assert.Equal("1:True 2:True 3:True 4:True 5:False 6:False", Reconciled())
    End Sub

    <Fact>
    Public Sub PushVendorsCreatesAndUpdatesMasterVendorsFromTheSchoolsVendorsAfterConfirmation()
        Const masterSql As String = "SELECT vendor_acc_num, vendor_name, address1 FROM ap_master_vendors ORDER BY 1"
        Dim before = Query(masterSql)
        Using answerer As New DialogAnswerer(), ap = OpenForm(" All Schools")
            answerer.Answer = Function(t) DialogResult.No
            ap.BtnPush.PerformClick()
            Assert.Equal(before, Query(masterSql))

            answerer.Answer = Function(t) DialogResult.Yes
            ap.BtnPush.PerformClick()
            Assert.Equal({"Push Vendors", "Push Vendors", "Success"}, answerer.Titles)
            Assert.Equal({"Are you sure you want to update all Vendors?", "Are you sure you want to update all Vendors?", "The Vendors have been updated."}, answerer.Texts)
        End Using
        ' OFF100 gets the schools' address, the others are added, LEGACY9 (no school's vendor) stays.
        Assert.Equal("CLEAN300:Sparkle Cleaning:9 Mop Lane FOOD200:Fresh Foods Inc:12 Market Street " &
                     "LEGACY9:Legacy Vendor:5 Gone Street OFF100:Office Supply Co:400 Commerce Way PLAY400:Playground Makers:77 Swing Road",
                     Query(masterSql))
    End Sub

    <Theory>
    <InlineData("Birch Lane School", True, "No Items to process", "There are no AP Vender Items to export for 'Birch Lane School' between {0} and {1}")>
    <InlineData(" All Schools", False, "Missing Folder", "Output Folder is required. Please enter the Output Folder.")>
    Public Sub NextWritesAndMarksNothingWhen(school As String, withFolder As Boolean, title As String, text As String)
        Using answerer As New DialogAnswerer(), ap = OpenForm(school)
            If withFolder Then ap.TB_OutputFolder.Text = Folder
            ap.BtnStart.PerformClick()
            Assert.Equal({title}, answerer.Titles)
            Assert.Equal(String.Format(text, _start.ToShortDateString, _end.ToShortDateString), answerer.Texts.Single())
        End Using
        Assert.Empty(Directory.GetFiles(Folder))
        Assert.Equal(Config, CurrentConfig())
        Assert.Equal("1:False 2:False 3:False 4:False 5:False 6:True", Reconciled())
    End Sub

    ''' <summary>Opens the form (as the main window would) and selects the school by its text.</summary>
    Private Function OpenForm(school As String) As FrmGenericEtlAccountPayable
        Dim ap As New FrmGenericEtlAccountPayable(UsageContent.Accounts_Payable)
        ap.Show()
        Application.DoEvents()
        ap.Cbx_Schools.SelectedItem = ap.Cbx_Schools.Items.Cast(Of ComboBoxItem)().Single(Function(i) i.Text = school)
        Application.DoEvents()
        Assert.Equal(_end.ToString("dd MMM yyyy"), ap.Cbx_PeriodEndingDate.Text)
        Return ap
    End Function

    ''' <summary>The seeded month's first day plus n days, as the program shows a date.</summary>
    Private Function Day(n As Integer) As String
        Return _start.AddDays(n).ToShortDateString
    End Function

    ''' <summary>The query's rows as "a:b c:d".</summary>
    Private Shared Function Query(sql As String) As String
        Return String.Join(" ", Rows(sql).Select(Function(r) String.Join(":", r.Select(Function(v) Convert.ToString(v)))))
    End Function

    ''' <summary>Each check's id and whether it is reconciled, as "1:True 2:False ...".</summary>
    Private Shared Function Reconciled() As String
        Return Query("SELECT check_summary_id, reconciled FROM ap_checks ORDER BY 1")
    End Function
End Class
