Imports System.Data.SqlClient
Imports System.Text
Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess
Imports CorporateV10.ETLForms
Imports CorporateV10.Support

''' <summary>
''' The payroll extract (Payroll in the main window, FrmGenericEtlPayroll) on the seeded region NORTH:
''' bi-weekly pay periods; in the last completed one Carla Jones (MAPLE) works 45 hours in week 1
''' and 32 hours plus 9 at BIRCH's kitchen in week 2, Dan Smith (BIRCH) 40 hours a week with a
''' vacation day, Ana Lee (MAPLE office) 30 hours a week. Each test writes its own CorporateV10.txt
''' (read at start-up); a licensed run is begun behind the licence check: the configuration says
''' isdemo=false and the test sets the installation key itself once the program has started.
''' </summary>
Public Class PayrollTests
    Inherits ProgramTest

    Private Const Header As String = "Employee Key" & vbTab & "Employee Name" & vbTab & "SchoolCode" & vbTab & "Pay Code" & vbTab & "Department" & vbTab & "ST HRS" & vbTab & "OT Hrs"
    Private Const Unlicensed As String = "[Options]" & vbCrLf & "prcustomdate=true" & vbCrLf
    Private Const AdpSections As String =
        "[ADPFormat]" & vbCrLf & "hours3=1" & vbCrLf & "hours4=0" & vbCrLf & vbCrLf &
        "[ADPExtraHours]" & vbCrLf & "vacation=3/1/VAC" & vbCrLf & vbCrLf &
        "[ADPCompanyCode]" & vbCrLf & "north=ABC" & vbCrLf & vbCrLf &
        "[ADPDepartmentCode]" & vbCrLf & "maple=101" & vbCrLf & "birch=102" & vbCrLf

    Private Shared Function Row(ParamArray cells As String()) As String
        Return String.Join(vbTab, cells)
    End Function

    ''' <summary>NORTH's standard export of the last completed period.</summary>
    Friend Shared ReadOnly StandardExport As String() = {
        Header,
        Row("123-45-6781", "Jones, Carla", "MAPLE", "Regular", "Infant", "72.0000", "5.0000"),
        Row("123-45-6781", "Jones, Carla", "BIRCH", "Regular", "Kitchen", "8.0000", "1.0000"),
        Row("123-45-6782", "Smith, Dan", "BIRCH", "Regular", "Toddler", "80.0000", "0.0000"),
        Row("123-45-6782", "Smith, Dan", "BIRCH", "Vacation", "Toddler", "8.0000", "0.0000"),
        Row("123-45-6783", "Lee, Ana", "MAPLE", "Regular", "Administration", "60.0000", "0.0000")}

    ''' <summary>
    ''' Runs Payroll as a user does: starts the program, opens Payroll from its list, picks the
    ''' region and the period (index in the list, 2 = the last completed period, as the form
    ''' preselects), types folder and file name, lets beforeStart do more, presses Start and closes.
    ''' The installation key, where given, is set once the program has started. Message boxes are
    ''' answered by answer (Yes/OK unless told); other dialogs go to onDialog. Returns the answerer
    ''' with the messages shown.
    ''' </summary>
    Friend Shared Function RunPayroll(folder As String, fileName As String,
                                      Optional periodIndex As Integer = 2,
                                      Optional region As String = "NORTH",
                                      Optional installationKey As String = Nothing,
                                      Optional beforeStart As Action(Of FrmGenericEtlPayroll) = Nothing,
                                      Optional onDialog As Action(Of Form) = Nothing,
                                      Optional answer As Func(Of String, DialogResult) = Nothing) As DialogAnswerer
        Dim answerer As New DialogAnswerer()
        Dim failure As Exception = Nothing
        If answer IsNot Nothing Then answerer.Answer = answer
        answerer.OnForm =
            Sub(f)
                Dim payroll = TryCast(f, FrmGenericEtlPayroll)
                If payroll Is Nothing Then
                    If onDialog IsNot Nothing Then onDialog(f)
                    Return
                End If
                DialogAnswerer.WhenLoaded(payroll,
                    Sub()
                        Try
                            payroll.CbxRegions.SelectedItem = payroll.CbxRegions.Items.Cast(Of ComboBoxItem)().First(Function(i) i.Value = region)
                            payroll.CbxPeriodEndingDate.SelectedIndex = periodIndex
                            payroll.TBOutputFolder.Text = folder
                            payroll.TBFilename.Text = fileName
                            If beforeStart IsNot Nothing Then beforeStart(payroll)
                            payroll.BtnStart.PerformClick()
                        Catch ex As Exception
                            failure = ex
                        Finally
                            payroll.Close()
                        End Try
                    End Sub)
            End Sub
        Using answerer
            RunExtract(answerer, "Payroll",
                Sub(main)
                    If installationKey IsNot Nothing Then EtlSharedClass.InstallmentKey = installationKey
                    ' Configurations saved within 180 days: no offer to store one after the extract.
                    EtlSharedClass.LastConfigDate = Today
                End Sub)
        End Using
        If failure IsNot Nothing Then Throw New InvalidOperationException("Driving the payroll form failed", failure)
        Return answerer
    End Function

    <Fact>
    Public Sub NewUserRunsTheStandardExportFromTheMainWindow()
        WriteConfig(Unlicensed)
        Dim answerer = RunPayroll(Folder, "north.txt")

        ' Unlicensed: the standard export, cut short after three rows.
        Assert.Equal(StandardExport.Take(4), ReadOutput("north.txt"))
        Assert.Contains("Payroll Process Completed", answerer.Titles)
        ' The folder and file name are remembered for the region.
        Assert.Contains(String.Join(Environment.NewLine, "[PayrollRegionNORTH]", "folder=" & Folder, "filename=north.txt"), CurrentConfig())
    End Sub

    <Fact>
    Public Sub StartStopsBeforeTheExportWithoutTimeCardsOrWithAnInvalidFileName()
        WriteConfig(Unlicensed)
        ' Three periods back nobody worked: the file holds only the form's test write.
        Dim answerer = RunPayroll(Folder, "empty.txt", periodIndex:=0)
        Assert.Equal({"No time cards to process in the selected date range"}, answerer.Texts)
        Assert.Equal({"Test"}, ReadOutput("empty.txt"))

        answerer = RunPayroll(Folder, "bad/name.txt")
        Assert.Equal({"This filename contains invalid character /.  Please correct file name. "}, answerer.Texts)
        Assert.Empty(Directory.GetFiles(Folder, "*", SearchOption.AllDirectories).Where(Function(f) Not f.EndsWith("empty.txt")))
    End Sub

    <Theory>
    <InlineData("blank")>
    <InlineData("duplicate")>
    Public Sub AnEmployeesBlankOrDuplicateSsnGivesTheErrorReport(problem As String)
        WriteConfig(Unlicensed)
        Dim expected As String()
        If problem = "blank" Then
            Execute("UPDATE person_confidential SET encrypted_ssn = NULL WHERE person_id = 12")
            expected = {"BIRCH" & vbTab & "Smith, Dan          " & vbTab & "Zalnevel SS Number is Blank"}
        Else
            ' Dan's SSN made Carla's, encrypted under his id as the system stores it.
            Dim carlasSsn = EncryptionHelper.Encrypt(Encoding.ASCII.GetBytes("123-45-6781"), 12)
            Execute("UPDATE person_confidential SET encrypted_ssn = @ssn WHERE person_id = 12", New SqlParameter("@ssn", carlasSsn))
            expected = {"MAPLE" & vbTab & "Jones, Carla        " & vbTab & "Duplicate Zalnevel SS Number (123-45-6781)",
                        "BIRCH" & vbTab & "Smith, Dan          " & vbTab & "Duplicate Zalnevel SS Number (123-45-6781)"}
        End If

        Dim answerer = RunPayroll(Folder, "north.txt")

        Assert.Equal(expected, ReadOutput("north.txt"))
        Assert.Equal({"Payroll Run Aborted"}, answerer.Titles)
        Assert.StartsWith("Errors have been discovered which prevent further processing", answerer.Texts.Single())
    End Sub

    <Fact>
    Public Sub CustomDateRangeReplacesThePeriod()
        WriteConfig(Unlicensed)
        Dim period, range As ComboBoxItem
        Dim answerer = RunPayroll(Folder, "week2.txt",
            beforeStart:=Sub(form)
                             period = DirectCast(form.CbxPeriodEndingDate.SelectedItem, ComboBoxItem)
                             form.BtnDate.PerformClick()
                             Assert.Equal(1, form.CbxPeriodEndingDate.Items.Count)
                             range = DirectCast(form.CbxPeriodEndingDate.SelectedItem, ComboBoxItem)
                         End Sub,
            onDialog:=Sub(dialog)
                          Dim dates = DirectCast(dialog, FrmDateRange)
                          dates.BeginInvoke(New MethodInvoker(
                              Sub()
                                  ' Preset to the selected period; an end before the start is refused.
                                  Dim periodStart = dates.DTPStart.Value.Date
                                  dates.DTPStart.Value = periodStart.AddDays(8)
                                  dates.DTPEnd.Value = periodStart.AddDays(7)
                                  dates.BtnExit.PerformClick()
                                  ' Week 2 of the period.
                                  dates.DTPEnd.Value = periodStart.AddDays(13)
                                  dates.DTPStart.Value = periodStart.AddDays(7)
                                  dates.BtnExit.PerformClick()
                              End Sub))
                      End Sub)

        Assert.Equal({"Start Date must be before End Date."}, answerer.Texts.Take(1))
        Assert.Equal(Date.Parse(period.Value).AddDays(7), Date.Parse(range.Value))
        Assert.Equal(period.Text, range.Text)
        Assert.Equal({Header,
                      Row("123-45-6781", "Jones, Carla", "MAPLE", "Regular", "Infant", "32.0000", "0.0000"),
                      Row("123-45-6781", "Jones, Carla", "BIRCH", "Regular", "Kitchen", "8.0000", "1.0000"),
                      Row("123-45-6782", "Smith, Dan", "BIRCH", "Vacation", "Toddler", "8.0000", "0.0000")},
                     ReadOutput("week2.txt"))
    End Sub

    <Theory>
    <InlineData("0", "birch=102", "102")>
    <InlineData("", "", "BIRCH")>
    Public Sub Adp1WritesItsCsvBehindTheLicenceCheck(hours4 As String, birchDepartment As String, birchCode As String)
        ' A blank hours4 counts as 0; a school without a department code is written as its own code.
        WriteConfig("[Options]" & vbCrLf & "isdemo=false" & vbCrLf & "prname=ADP1" & vbCrLf & vbCrLf &
                    "[PayrollRegionNORTH]" & vbCrLf & "employeekey=ZalnevelSSN" & vbCrLf & vbCrLf &
                    AdpSections.Replace("hours4=0", "hours4=" & hours4).Replace("birch=102", birchDepartment))
        Dim answerer = RunPayroll(Folder, "adp.csv")

        ' One row per employee, primary school and worked school; vacation in the Hours 3 slot.
        Assert.Equal({"Co Code,Batch ID,File #,Reg Hours,O/T Hours,Temp Dept,Hours 3 Code,Hours 3 Amount",
                      $"ABC,{birchCode},123-45-6782,80.00,0.00,,VAC,8.00",
                      $"ABC,101,123-45-6781,8.00,1.00,{birchCode},,",
                      "ABC,101,123-45-6781,72.00,5.00,,,",
                      "ABC,101,123-45-6783,60.00,0.00,,,"},
                     ReadOutput("adp.csv"))
        Assert.Contains("Payroll Process Completed", answerer.Titles)
    End Sub

    <Theory>
    <InlineData("PX-12")>
    <InlineData("PX-99")>
    Public Sub RnprReadsTheEmployeeKeyFromAPayrollUdfCheckedAgainstTheVerifyFile(dansVerifiedKey As String)
        Dim verifyFile = Path.Combine(Folder, "verify.txt")
        WriteConfig("[Options]" & vbCrLf & "isdemo=false" & vbCrLf & "prname=rnpr" & vbCrLf & vbCrLf &
                    "[PayrollRegionNORTH]" & vbCrLf & "employeekey=PayrollID" & vbCrLf & "verifyfilepath=" & verifyFile & vbCrLf & vbCrLf & AdpSections)
        File.WriteAllLines(verifyFile, {"123-45-6781   PX-11", "123-45-6782" & vbTab & dansVerifiedKey, "123-45-6783 PX-13"})

        Dim answerer = RunPayroll(Folder, "rnpr.csv")

        If dansVerifiedKey = "PX-12" Then
            Assert.Equal({"Emp #,Pay,First Name,Last Name,Dept.,Default Rate,Reg Hours,OT Hours,Amount,VAC",
                          "PX-12,, Dan,Smith,,,80.00,0.00,,8.00",
                          "PX-11,, Carla,Jones,,,80.00,6.00,,",
                          "PX-13,, Ana,Lee,,,60.00,0.00,,"},
                         ReadOutput("rnpr.csv"))
        Else
            Assert.Equal({"BIRCH" & vbTab & "Smith, Dan          " & vbTab & "Mismatch PayrollID Zalnevel: PX-12 Verify File: PX-99"},
                         ReadOutput("rnpr.csv"))
            Assert.Equal({"Payroll Run Aborted"}, answerer.Titles)
        End If
    End Sub
End Class
