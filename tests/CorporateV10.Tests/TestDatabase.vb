Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess

''' <summary>
''' Points the program at the SQL Server stand-in the way the application's Startup event does
''' (port from TDS_PORT, database from TDS_DB, else the README's defaults) and re-creates the
''' stand-in's database from its SQL files, so that each test class starts from the seed data.
''' </summary>
Public Module TestDatabase
    Public ReadOnly Property RepositoryRoot As String
        Get
            Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While dir IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(dir.FullName, "stubs"))
                dir = dir.Parent
            End While
            Return dir.FullName
        End Get
    End Property

    Public ReadOnly Property ConnectionString As String
        Get
            Dim port = If(Environment.GetEnvironmentVariable("TDS_PORT"), "14330")
            Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog=CorporateV10;User ID=sa;Password=standin;Encrypt=False", port)
        End Get
    End Property

    ''' <summary>Re-creates the stand-in's database and sets what the application's Startup event sets.</summary>
    Public Sub Reset()
        Dim database = If(Environment.GetEnvironmentVariable("TDS_DB"), "corporatev10")
        Dim start As New ProcessStartInfo("bash", String.Format("""{0}"" {1}", Path.Combine(RepositoryRoot, "stubs", "sqlserver", "reload.sh"), database)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(start)
            Dim errors = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("reload.sh failed: " & errors)
        End Using
        SqlClient.SqlConnection.ClearAllPools()
        DatabaseHelper.DatabaseConnection = ConnectionString
        EtlSharedClass.ConnString = ConnectionString
        EtlSharedClass.UserId = 1
        EtlSharedClass.LoginSchool = 1
    End Sub
End Module
