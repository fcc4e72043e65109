Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess

Namespace Data
''' <summary>
''' A saved user configuration; Insert and Delete each open their own connection and transaction.
''' </summary>
Public Class Configuration
    Public Property ConfigID As Integer
    Public Property UserID As Integer
    Public Property ConfigDate As Date
    Public Property Notes As String
    Public Property Data As String

    Public Sub New()
    End Sub

    Public Sub New(configId As Integer, userId As Integer, configDate As Date, notes As String, data As String)
        Me.ConfigID = configId
        Me.UserID = userId
        Me.ConfigDate = configDate
        Me.Notes = notes
        Me.Data = data
    End Sub

    ''' <summary>
    ''' For a configuration not yet saved; ConfigID stays 0 until Insert stores the returned id.
    ''' </summary>
    Public Sub New(userId As Integer, configDate As Date, notes As String, data As String)
        Me.UserID = userId
        Me.ConfigDate = configDate
        Me.Notes = notes
        Me.Data = data
    End Sub

    Public Sub Insert()
        Try
            'Open the database connection
            Using sqlDac As New SqlDataAccessLayer
                'Set the SQL connection
                sqlDac.CreateConnection(DatabaseHelper.GetConnectionString)

                'Begin the transaction
                sqlDac.BeginTransaction()

                'Set the procedure  
                sqlDac.Query = "Corp_Configurations_Insert"

                'pass in the values of the configuration
                sqlDac.AddParameter("@UserID", Me.UserID)
                sqlDac.AddParameter("@ConfigDate", Me.ConfigDate)
                sqlDac.AddParameter("@Data", Me.Data)
                sqlDac.AddParameter("@Notes", Me.Notes)

                'Perform the query
                Me.ConfigID = sqlDac.ExecuteScalarInt()

                'Commit the transaction
                sqlDac.CommitTransaction()

                ' Set to today's date, not ConfigDate, and only once the commit has succeeded.
                EtlSharedClass.LastConfigDate = Date.Today
            End Using
        Catch ex As Exception
            ' Rethrows the same exception with its stack trace intact.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The affected-row count is not checked, so deleting a ConfigID that no longer exists raises
    ''' no error.
    ''' </summary>
    Public Sub Delete()
        Try
            'Open the database connection
            Using sqlDac As New SqlDataAccessLayer
                'Set the SQL connection
                sqlDac.CreateConnection(DatabaseHelper.GetConnectionString)

                'Begin the transaction
                sqlDac.BeginTransaction()

                'Set the procedure that will delete the configuration in the database
                sqlDac.Query = "Corp_Configurations_DeleteByConfigID"

                'add in the parameters to the component
                'the last part of the name must match the parameter name of the procedure
                sqlDac.AddParameter("@ConfigID", Me.ConfigID)

                'perform the Query
                sqlDac.ExecuteNonQuery()

                'Commit the transaction
                sqlDac.CommitTransaction()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
End Namespace
