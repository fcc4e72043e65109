Imports System.Data.SqlClient

Namespace DataAccess

    ''' <summary>
    ''' One connection and one command. Query is a stored procedure's name, or SQL text when it
    ''' contains a space; setting it starts a fresh command, while parameters added to Command after
    ''' that stay for every execution until Query is set again. Exceptions pass as SqlClient raises them.
    ''' </summary>
    Public Class SqlDataAccessLayer
        Implements IDisposable

        Private _connection As SqlConnection
        Private _command As SqlCommand
        Private _transaction As SqlTransaction
        Private _existingTransaction As SqlTransaction

        Public Sub New()
        End Sub

        ''' <summary>
        ''' With an existing transaction the commands run on its connection and inside it; its owner commits.
        ''' </summary>
        Public Sub CreateConnection(connectionString As String, Optional existingTransaction As SqlTransaction = Nothing)
            _existingTransaction = existingTransaction
            If existingTransaction IsNot Nothing Then
                _connection = existingTransaction.Connection
                _transaction = existingTransaction
            Else
                _connection = New SqlConnection(connectionString)
                _connection.Open()
            End If
        End Sub

        Public WriteOnly Property Query As String
            Set(value As String)
                _command = New SqlCommand(value, _connection)
                _command.CommandType = If(value.Contains(" "), CommandType.Text, CommandType.StoredProcedure)
            End Set
        End Property

        Public ReadOnly Property Command As SqlCommand
            Get
                Return _command
            End Get
        End Property

        Public ReadOnly Property Transaction As SqlTransaction
            Get
                Return _transaction
            End Get
        End Property

        Public Sub AddParameter(name As String, value As Object)
            _command.Parameters.AddWithValue(name, If(value, DBNull.Value))
        End Sub

        Public Sub AddParameter(name As String, dbType As SqlDbType, size As Integer, direction As ParameterDirection, value As Object)
            Dim parameter As SqlParameter = _command.Parameters.Add(name, dbType, size)
            parameter.Direction = direction
            parameter.Value = If(value, DBNull.Value)
        End Sub

        Public Sub BeginTransaction()
            If _existingTransaction Is Nothing Then _transaction = _connection.BeginTransaction()
        End Sub

        Public Sub CommitTransaction()
            If _existingTransaction Is Nothing AndAlso _transaction IsNot Nothing Then
                _transaction.Commit()
                _transaction = Nothing
            End If
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Prepare().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Prepare().ExecuteScalar()
        End Function

        Public Function ExecuteScalarInt() As Integer
            Dim value As Object = ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then Return 0
            Return CInt(value)
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Return Prepare().ExecuteReader()
        End Function

        Public Function ExecuteDataTable() As DataTable
            Dim table As New DataTable()
            Using adapter As New SqlDataAdapter(Prepare())
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Public Function ExecuteDataSet() As DataSet
            Dim data As New DataSet()
            Using adapter As New SqlDataAdapter(Prepare())
                adapter.Fill(data)
            End Using
            Return data
        End Function

        ' A transaction begun after Query was set still takes in the command.
        Private Function Prepare() As SqlCommand
            _command.Transaction = _transaction
            Return _command
        End Function

        ''' <summary>
        ''' Rolls back a transaction begun here and not committed, and closes the connection opened here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _command IsNot Nothing Then _command.Dispose()
            If _existingTransaction Is Nothing Then
                If _transaction IsNot Nothing Then _transaction.Dispose() ' rolls back when not committed
                If _connection IsNot Nothing Then _connection.Dispose()
            End If
            _transaction = Nothing
            _command = Nothing
            _connection = Nothing
        End Sub

    End Class

End Namespace
