Imports System.Data.SqlClient

Namespace DataAccess

    ''' <summary>
    ''' Base type for the data-layer exception family; the four subclasses below add no members, so
    ''' they differ only by type, and catching DataAccessLayerException handles all of them.
    ''' </summary>
    Public Class DataAccessLayerException
        Inherits Exception
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    Public Class DataAccessLayerUniqueConstraintException
        Inherits DataAccessLayerException
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    Public Class DataAccessLayerLoginException
        Inherits DataAccessLayerException
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    Public Class DataAccessLayerForeignKeyException
        Inherits DataAccessLayerException
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    Public Class DataAccessLayerDeadLockException
        Inherits DataAccessLayerException
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Shared helpers for the data layer: a process-wide connection string plus conversions of raw
    ''' column values that may be Nothing or DBNull.
    ''' </summary>
    Public NotInheritable Class DatabaseHelper
        Private Shared _DatabaseConnection As String

        ''' <summary>
        ''' Write-only and shared; it must be assigned before any data access or GetDatabaseVersion
        ''' runs, since GetConnectionString only returns whatever was last stored.
        ''' </summary>
        Public Shared WriteOnly Property DatabaseConnection As String
            Set(value As String)
                _DatabaseConnection = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Shared Sub ClearConnectionPools()
            ' Empties every SqlClient connection pool in the process, so the next connection
            ' opened with any connection string starts fresh.
            SqlConnection.ClearAllPools()
        End Sub

        ''' <summary>
        ''' Reads the database-level extended property named VER, with every level argument left at
        ''' default; a missing property, an unparsable value or any exception yields an empty
        ''' Version, 0.0.
        ''' </summary>
        Public Shared Function GetDatabaseVersion() As Version
            Dim result As New Version
            Try
                Using dataLayer As New SqlDataAccessLayer()
                    dataLayer.CreateConnection(GetConnectionString())

                    dataLayer.Query = "SELECT value FROM fn_listextendedproperty('VER', default, default, default, default, default, default)"

                    Dim value As Object = dataLayer.ExecuteScalar()

                    If Value IsNot Nothing Then
                        Dim stringValue As String = value.ToString()
                        If stringValue.Split(".").Length = 3 Then
                            stringValue &= ".0"
                        End If
                        result = New Version(stringValue)
                    End If
                End Using
            Catch ex As Exception
                'do nothing
            End Try
            Return result
        End Function

        Friend Shared Function GetConnectionString() As String
            Return _DatabaseConnection
        End Function

        ''' <summary>
        ''' Nothing and DBNull both map to Nothing; any other value is converted with CStr and
        ''' trimmed.
        ''' </summary>
        Friend Shared Function NullableString(value As Object) As String
            If value Is Nothing Then
                Return Nothing
            ElseIf value Is DBNull.Value Then
                Return Nothing
            Else
                Return (CStr(value)).Trim()
            End If
        End Function

        Friend Shared Function NullableDate(value As Object) As Date
            If value Is Nothing OrElse value Is DBNull.Value Then
                ' Date cannot be Nothing here, so an absent value becomes this fixed sentinel
                ' date, which callers must test for.
                Return #1/1/1900#
            Else
                Return CDate(value)
            End If
        End Function

        ''' <summary>
        ''' Returns an empty Boolean? for Nothing or DBNull, so callers can tell a missing value
        ''' from False.
        ''' </summary>
        Friend Shared Function NullableBoolean(value As Object) As Boolean?
            If value Is Nothing Then
                Return Nothing
            ElseIf value Is DBNull.Value Then
                Return Nothing
            Else
                Return CBool(value)
            End If
        End Function

        Friend Shared Function NullableDecimal(value As Object) As Decimal?
            If value Is Nothing Then
                Return Nothing
            ElseIf value Is DBNull.Value Then
                Return Nothing
            Else
                Return CDec(value)
            End If
        End Function

        Friend Shared Function ReadBytes(dataReader As SqlDataReader, ordinal As Integer) As Byte()
            If dataReader Is Nothing Then
                Throw New ArgumentNullException("dataReader")
            End If
            Dim buffer() As Byte = Nothing
            ' GetBytes with a Nothing buffer returns the field's length, and ReDim takes an upper
            ' bound, hence the -1: a 10-byte field gives buffer(9), ten elements, which the second
            ' call fills; DBNull returns Nothing and an empty field gives an empty array.
            If (Not dataReader.IsDBNull(ordinal)) Then
                ReDim buffer(Convert.ToInt32(
                    dataReader.GetBytes(ordinal, 0, Nothing, 0, 0)) - 1)
                dataReader.GetBytes(ordinal, 0, buffer, 0, buffer.Length)
            End If
            Return buffer
        End Function

        ''' <summary>
        ''' Nothing equals only Nothing; otherwise the arrays match when their lengths agree and
        ''' every byte matches, and the loop stops at the first difference.
        ''' </summary>
        Friend Shared Function CompareByteArrays(aryA() As Byte,
                                                 aryB() As Byte) As Boolean
            If aryA Is Nothing AndAlso aryB Is Nothing Then
                Return True
            ElseIf aryA Is Nothing OrElse aryB Is Nothing Then
                Return False
            ElseIf aryA.Length <> aryB.Length Then
                Return False
            Else
                For i As Integer = 0 To aryA.Length - 1
                    If aryA(i) <> aryB(i) Then
                        Return False
                    End If
                Next
                Return True
            End If
        End Function

    End Class

End Namespace
