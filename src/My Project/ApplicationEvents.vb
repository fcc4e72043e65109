Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess

Namespace My

    ''' <summary>
    ''' Sets the connection string and the signed-in user from the project's settings before the
    ''' main window opens. The user id and school in the settings stand in for the system's sign-in.
    ''' </summary>
    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            DatabaseHelper.DatabaseConnection = My.Settings.ConnectionString
            EtlSharedClass.ConnString = My.Settings.ConnectionString
            EtlSharedClass.UserId = My.Settings.UserId
            EtlSharedClass.LoginSchool = My.Settings.LoginSchool
        End Sub
    End Class
End Namespace
