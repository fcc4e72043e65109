''' <summary>
''' Extract classes written as thin CenterBase wrappers (src/BusinessLayer/Center), run through the
''' payroll form behind the licence check (the test's configuration says isdemo=false; the test sets
''' the installation key or [Options] prname itself): Center1346094506 (key 134-609-4506) exports in
''' its constructor, as CenterBase does, and the form calls nothing after it; Paychex1 (prname
''' paychex1) only stores its arguments and the form calls ProcessExtract. Either way the region's
''' standard export is written, once.
''' </summary>
Public Class ExtractClassTests
    Inherits ProgramTest

    <Theory>
    <InlineData("134-609-4506", "")>
    <InlineData(Nothing, "prname=paychex1")>
    Public Sub WrapperClassWritesTheStandardExportOnce(installationKey As String, prname As String)
        WriteConfig("[Options]" & vbCrLf & "isdemo=false" & vbCrLf & prname & vbCrLf)
        Dim log = $"/tmp/sqlstandin-{If(Environment.GetEnvironmentVariable("TDS_PORT"), "14330")}.log"
        Dim callsBefore = SsnLoads(log)

        Dim answerer = PayrollTests.RunPayroll(Folder, "wrapped.txt", installationKey:=installationKey)

        Assert.Equal(PayrollTests.StandardExport, ReadOutput("wrapped.txt"))
        ' One export: one success message, and the SSNs were read from the database once.
        Assert.Equal({"Payroll Process Completed"}, answerer.Titles)
        Assert.Equal(1, SsnLoads(log) - callsBefore)
    End Sub

    ''' <summary>How often the SQL Server stand-in's log shows G_PersonConfidential_All called.</summary>
    Private Shared Function SsnLoads(log As String) As Integer
        Using reader As New StreamReader(New FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd().Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.Contains("rpc G_PersonConfidential_All"))
        End Using
    End Function
End Class
