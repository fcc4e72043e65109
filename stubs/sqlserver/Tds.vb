' Stands in for SQL Server, the system's database server: the TDS wire format (reading requests,
' decoding RPC parameters, writing tokens) as Mono's System.Data.SqlClient (TDS 7.4) uses it.
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Text
Imports NpgsqlTypes

''' <summary>Reads little-endian TDS values from a request message.</summary>
Friend Class TdsReader
    Private ReadOnly _b As Byte()
    Public Pos As Integer

    Sub New(b As Byte())
        _b = b
    End Sub

    Public ReadOnly Property Remaining As Integer
        Get
            Return _b.Length - Pos
        End Get
    End Property

    Function Peek() As Byte
        Return _b(Pos)
    End Function

    Function B() As Byte
        Pos += 1
        Return _b(Pos - 1)
    End Function

    Function U16() As Integer
        Dim v As Integer = BitConverter.ToUInt16(_b, Pos)
        Pos += 2
        Return v
    End Function

    Function I32() As Integer
        Dim v As Integer = BitConverter.ToInt32(_b, Pos)
        Pos += 4
        Return v
    End Function

    Function U32() As UInteger
        Dim v As UInteger = BitConverter.ToUInt32(_b, Pos)
        Pos += 4
        Return v
    End Function

    Function I64() As Long
        Dim v As Long = BitConverter.ToInt64(_b, Pos)
        Pos += 8
        Return v
    End Function

    Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(_b, Pos, r, 0, n)
        Pos += n
        Return r
    End Function

    Function UIntN(n As Integer) As ULong
        Dim v As ULong = 0
        For i As Integer = 0 To n - 1
            v = v Or (CULng(_b(Pos + i)) << (8 * i))
        Next
        Pos += n
        Return v
    End Function

    Function Ucs2(chars As Integer) As String
        Dim s As String = Encoding.Unicode.GetString(_b, Pos, chars * 2)
        Pos += chars * 2
        Return s
    End Function

    Function BVarchar() As String
        Return Ucs2(B())
    End Function

    ''' <summary>Skips ALL_HEADERS (TDS 7.2+) at the start of a batch, RPC or transaction request.</summary>
    Sub SkipAllHeaders()
        If Remaining >= 4 Then
            Dim total As Integer = BitConverter.ToInt32(_b, Pos)
            If total >= 4 AndAlso total <= Remaining Then Pos += total
        End If
    End Sub

    ''' <summary>Reads a PLP (partially length-prefixed) value; Nothing for NULL.</summary>
    Function Plp() As Byte()
        If I64() = -1L Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim chunk As Integer = I32()
            If chunk = 0 Then Exit Do
            ms.Write(_b, Pos, chunk)
            Pos += chunk
        Loop
        Return ms.ToArray()
    End Function
End Class

''' <summary>Builds a token stream (the payload of a tabular-result message).</summary>
Friend Class TokenWriter
    Public ReadOnly Ms As New MemoryStream()

    Sub B(v As Integer)
        Ms.WriteByte(CByte(v And &HFF))
    End Sub

    Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub

    Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Sub U32(v As UInteger)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Sub Bytes(v As Byte())
        Ms.Write(v, 0, v.Length)
    End Sub

    Sub Ucs2(s As String)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub BVarchar(s As String)
        B(s.Length) : Ucs2(s)
    End Sub

    Sub UsVarchar(s As String)
        U16(s.Length) : Ucs2(s)
    End Sub

    Function ToArray() As Byte()
        Return Ms.ToArray()
    End Function

    ' ---- tokens ----

    Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Sub EnvChange(type As Integer, newValue As Byte(), oldValue As Byte())
        Dim inner As New TokenWriter()
        inner.B(type)
        inner.B(newValue.Length) : inner.Bytes(newValue)
        inner.B(oldValue.Length) : inner.Bytes(oldValue)
        Dim body As Byte() = inner.ToArray()
        B(&HE3) : U16(body.Length) : Bytes(body)
    End Sub

    Sub EnvChangeString(type As Integer, newValue As String, oldValue As String)
        Dim inner As New TokenWriter()
        inner.B(type) : inner.BVarchar(newValue) : inner.BVarchar(oldValue)
        Dim body As Byte() = inner.ToArray()
        B(&HE3) : U16(body.Length) : Bytes(body)
    End Sub

    Sub ErrorToken(number As Integer, state As Integer, severity As Integer, message As String, procName As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim inner As New TokenWriter()
        inner.I32(number) : inner.B(state) : inner.B(severity)
        inner.UsVarchar(message) : inner.BVarchar("STANDIN") : inner.BVarchar(If(procName, ""))
        ' The server name is always STANDIN and the line number is always 1. SQL Server reports
        ' its own instance name and the line where the error arose in the batch or procedure.
        inner.I32(1)
        Dim body As Byte() = inner.ToArray()
        B(&HAA) : U16(body.Length) : Bytes(body)
    End Sub

    Sub ResultSet(rs As ResultItem)
        If rs.Columns.Count = 0 Then Return
        B(&H81) : U16(rs.Columns.Count)
        For Each c As TdsColumn In rs.Columns
            ' Every column is described with user type 0 and only the nullable flag set. SQL
            ' Server describes each source column's real nullability, updatability and identity.
            U32(0) : U16(&H1)
            Select Case c.Kind
                Case ColKind.Int : B(&H26) : B(4)
                Case ColKind.BigInt : B(&H26) : B(8)
                Case ColKind.Bit : B(&H68) : B(1)
                Case ColKind.Dec : B(&H6C) : B(17) : B(c.Precision) : B(c.Scale)
                Case ColKind.Float : B(&H6D) : B(8)
                Case ColKind.Real : B(&H6D) : B(4)
                ' PostgreSQL date, timestamp and timestamptz columns all go out as the 8-byte
                ' datetime type. The client therefore sees datetime even for pure dates, never
                ' date, datetime2 or datetimeoffset.
                Case ColKind.DateTime : B(&H6F) : B(8)
                Case ColKind.Guid : B(&H24) : B(16)
                Case ColKind.Bin : B(&HA5) : U16(&HFFFF)
                ' Every remaining column goes out as nvarchar(max) with the one fixed collation,
                ' whatever its length. SQL Server sends each column's own type, length and
                ' collation.
                Case Else : B(&HE7) : U16(&HFFFF) : Bytes(TdsSession.Collation)
            End Select
            BVarchar(If(c.Name.Length > 128, c.Name.Substring(0, 128), c.Name))
        Next
        For Each row As Object() In rs.Rows
            B(&HD1)
            For i As Integer = 0 To rs.Columns.Count - 1
                Value(rs.Columns(i), row(i))
            Next
        Next
    End Sub

    Private Sub Value(c As TdsColumn, v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case c.Kind
            Case ColKind.Int
                If isNull Then B(0) Else B(4) : I32(Convert.ToInt32(v))
            Case ColKind.BigInt
                If isNull Then B(0) Else B(8) : I64(Convert.ToInt64(v))
            Case ColKind.Bit
                If isNull Then B(0) Else B(1) : B(If(Convert.ToBoolean(v), 1, 0))
            Case ColKind.Float
                If isNull Then B(0) Else B(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case ColKind.Real
                If isNull Then B(0) Else B(4) : Bytes(BitConverter.GetBytes(Convert.ToSingle(v)))
            Case ColKind.Dec
                If isNull Then
                    B(0)
                Else
                    Dim sd As SqlDecimal = SqlDecimal.ConvertToPrecScale(New SqlDecimal(Convert.ToDecimal(v)), c.Precision, c.Scale)
                    B(17) : B(If(sd.IsPositive, 1, 0))
                    For Each d As Integer In sd.Data
                        I32(d)
                    Next
                End If
            Case ColKind.DateTime
                If isNull Then
                    B(0)
                Else
                    Dim dt As DateTime = ToDateTime(v)
                    ' Values earlier than the datetime minimum are clamped to that minimum here.
                    ' SQL Server's datetime cannot hold them, and a conversion there fails with an
                    ' out-of-range error.
                    If dt < New DateTime(1753, 1, 1) Then dt = New DateTime(1753, 1, 1)
                    Dim days As Integer = (dt.Date - New DateTime(1900, 1, 1)).Days
                    Dim ticks As Long = CLng(Math.Round(dt.TimeOfDay.Ticks / 10000000.0 * 300.0))
                    If ticks >= 25920000L Then days += 1 : ticks = 0
                    B(8) : I32(days) : U32(CUInt(ticks))
                End If
            Case ColKind.Guid
                If isNull Then B(0) Else B(16) : Bytes(DirectCast(v, Guid).ToByteArray())
            Case ColKind.Bin
                If isNull Then I64(-1) Else PlpBytes(DirectCast(v, Byte()))
            Case Else
                If isNull Then I64(-1) Else PlpBytes(Encoding.Unicode.GetBytes(ToText(v)))
        End Select
    End Sub

    Private Sub PlpBytes(data As Byte())
        I64(data.Length)
        If data.Length > 0 Then I32(data.Length) : Bytes(data)
        I32(0)
    End Sub

    Shared Function ToDateTime(v As Object) As DateTime
        If TypeOf v Is DateTime Then
            Dim dt As DateTime = DirectCast(v, DateTime)
            If dt.Kind = DateTimeKind.Utc Then dt = dt.ToLocalTime()
            Return DateTime.SpecifyKind(dt, DateTimeKind.Unspecified)
        End If
        If TypeOf v Is DateOnly Then Return DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
        If TypeOf v Is DateTimeOffset Then Return DirectCast(v, DateTimeOffset).LocalDateTime
        Return Convert.ToDateTime(v)
    End Function

    Shared Function ToText(v As Object) As String
        If TypeOf v Is String Then Return DirectCast(v, String)
        If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), "1", "0")
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

Friend Enum ColKind
    Int
    BigInt
    Bit
    Dec
    Float
    Real
    Str
    DateTime
    Bin
    Guid
End Enum

Friend Class TdsColumn
    Public Name As String
    Public Kind As ColKind
    Public Precision As Byte = 38
    Public Scale As Byte
End Class

''' <summary>One result set (Columns and Rows) or, with Columns Nothing, one affected-row count.</summary>
Friend Class ResultItem
    Public Columns As List(Of TdsColumn)
    Public Rows As New List(Of Object())
    Public Count As Long = -1
End Class

''' <summary>A SQL Server error to send back as an ERROR token.</summary>
Friend Class TdsError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly State As Integer

    Sub New(number As Integer, state As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
        Me.State = state
    End Sub
End Class

''' <summary>An RPC parameter decoded from TDS.</summary>
Friend Class TdsParam
    Public Name As String
    Public Value As Object = DBNull.Value
    Public PgType As NpgsqlDbType = NpgsqlDbType.Text

    ''' <summary>Bare name, without @, lower-case.</summary>
    Public ReadOnly Property Key As String
        Get
            Return Name.TrimStart("@"c).ToLowerInvariant()
        End Get
    End Property

    Function ToNpgsql(Optional parameterName As String = Nothing) As Npgsql.NpgsqlParameter
        Dim p As New Npgsql.NpgsqlParameter()
        If parameterName IsNot Nothing Then p.ParameterName = parameterName
        p.NpgsqlDbType = PgType
        p.Value = Value
        Return p
    End Function

    Public Overrides Function ToString() As String
        If TypeOf Value Is DBNull Then Return $"{Name}=NULL"
        Dim s As String = TokenWriter.ToText(Value)
        If s.Length > 40 Then s = s.Substring(0, 40) & $"...({s.Length})"
        Return $"{Name}={s}"
    End Function

    ''' <summary>Reads one RPC parameter: name, status, TYPE_INFO and value.</summary>
    Shared Function Read(r As TdsReader) As TdsParam
        Dim p As New TdsParam()
        p.Name = r.BVarchar()
        ' The status byte is read and dropped, so output parameters are never sent back. No
        ' RETURNVALUE tokens are written, whereas SQL Server returns the final value of each
        ' by-reference parameter.
        r.B() ' status flags (by-ref output, default value)
        Dim type As Integer = r.B()
        Select Case type
            Case &H1F ' NULLTYPE
            Case &H30 : p.Set(CInt(r.B()), NpgsqlDbType.Integer)
            Case &H32 : p.Set(r.B() <> 0, NpgsqlDbType.Boolean)
            Case &H34 : p.Set(CInt(CShort(r.U16())), NpgsqlDbType.Integer)
            Case &H38 : p.Set(r.I32(), NpgsqlDbType.Integer)
            Case &H7F : p.Set(r.I64(), NpgsqlDbType.Bigint)
            Case &H3B : p.Set(BitConverter.ToSingle(r.Bytes(4), 0), NpgsqlDbType.Real)
            Case &H3E : p.Set(BitConverter.ToDouble(r.Bytes(8), 0), NpgsqlDbType.Double)
            Case &H3C : p.Set(Money(r, 8), NpgsqlDbType.Numeric)
            Case &H7A : p.Set(Money(r, 4), NpgsqlDbType.Numeric)
            Case &H3D : p.Set(DateTimeValue(r, 8), NpgsqlDbType.Timestamp)
            Case &H3A : p.Set(DateTimeValue(r, 4), NpgsqlDbType.Timestamp)
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN, BITN, FLTN, MONEYN, DATETIMN, GUID
                r.B()
                Dim len As Integer = r.B()
                Select Case type
                    Case &H26 : p.PgType = If(len = 8, NpgsqlDbType.Bigint, NpgsqlDbType.Integer)
                    Case &H68 : p.PgType = NpgsqlDbType.Boolean
                    Case &H6D : p.PgType = NpgsqlDbType.Double
                    Case &H6E : p.PgType = NpgsqlDbType.Numeric
                    Case &H6F : p.PgType = NpgsqlDbType.Timestamp
                    Case &H24 : p.PgType = NpgsqlDbType.Uuid
                End Select
                If len > 0 Then
                    Select Case type
                        Case &H26
                            Select Case len
                                Case 1 : p.Value = CInt(r.B())
                                Case 2 : p.Value = CInt(CShort(r.U16()))
                                Case 4 : p.Value = r.I32()
                                Case Else : p.Value = r.I64()
                            End Select
                        Case &H68 : p.Value = r.B() <> 0
                        Case &H6D : p.Value = If(len = 4, CDbl(BitConverter.ToSingle(r.Bytes(4), 0)), BitConverter.ToDouble(r.Bytes(8), 0))
                        Case &H6E : p.Value = Money(r, len)
                        Case &H6F : p.Value = DateTimeValue(r, len)
                        Case &H24 : p.Value = New Guid(r.Bytes(16))
                    End Select
                End If
            Case &H6A, &H6C, &H37, &H3F ' DECIMALN, NUMERICN, DECIMAL, NUMERIC
                r.B()
                Dim prec As Byte = r.B(), scale As Byte = r.B()
                Dim len As Integer = r.B()
                p.PgType = NpgsqlDbType.Numeric
                If len > 0 Then
                    Dim positive As Boolean = r.B() = 1
                    Dim mag(15) As Byte
                    Array.Copy(r.Bytes(len - 1), mag, len - 1)
                    Dim sd As New SqlDecimal(prec, scale, positive, BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), BitConverter.ToInt32(mag, 12))
                    p.Value = sd.Value
                End If
            Case &H28 ' DATEN
                p.PgType = NpgsqlDbType.Date
                If r.B() = 3 Then p.Value = New DateTime(1, 1, 1).AddDays(CDbl(r.UIntN(3)))
            Case &H29, &H2A, &H2B ' TIMEN, DATETIME2N, DATETIMEOFFSETN
                Dim scale As Integer = r.B()
                Dim len As Integer = r.B()
                Dim timeLen As Integer = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                p.PgType = If(type = &H29, NpgsqlDbType.Time, If(type = &H2A, NpgsqlDbType.Timestamp, NpgsqlDbType.TimestampTz))
                If len > 0 Then
                    Dim t As New TimeSpan(CLng(r.UIntN(timeLen)) * CLng(Math.Pow(10, 7 - scale)))
                    If type = &H29 Then
                        p.Value = t
                    Else
                        Dim d As DateTime = New DateTime(1, 1, 1).AddDays(CDbl(r.UIntN(3))).Add(t)
                        If type = &H2A Then
                            p.Value = d
                        Else
                            r.U16() ' offset: the value is already UTC
                            p.Value = DateTime.SpecifyKind(d, DateTimeKind.Utc)
                        End If
                    End If
                End If
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim maxLen As Integer = r.U16()
                Dim binary As Boolean = type = &HA5 OrElse type = &HAD
                ' The client's five collation bytes are skipped. Varchar, char and text values are
                ' always decoded as code page 1252, while SQL Server uses the code page of the
                ' parameter's collation.
                If Not binary Then r.Bytes(5) ' collation
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = r.Plp()
                Else
                    Dim len As Integer = r.U16()
                    data = If(len = &HFFFF, Nothing, r.Bytes(len))
                End If
                p.PgType = If(binary, NpgsqlDbType.Bytea, NpgsqlDbType.Text)
                If data IsNot Nothing Then p.Value = Decode(type, data)
            Case &H63, &H23, &H22 ' NTEXT, TEXT, IMAGE
                r.I32()
                If type <> &H22 Then r.Bytes(5)
                Dim len As Integer = r.I32()
                p.PgType = If(type = &H22, NpgsqlDbType.Bytea, NpgsqlDbType.Text)
                If len >= 0 Then p.Value = Decode(type, r.Bytes(len))
            Case &HF1 ' XML
                If r.B() <> 0 Then r.BVarchar() : r.BVarchar() : r.Ucs2(r.U16())
                Dim data As Byte() = r.Plp()
                If data IsNot Nothing Then p.Value = Encoding.Unicode.GetString(data)
            Case Else
                ' Types without a case here, such as sql_variant, user-defined types and
                ' table-valued parameters, fail with error 8016. SQL Server would accept them.
                Throw New TdsError(8016, 1, $"The stand-in cannot decode parameter {p.Name} of TDS type 0x{type:X2}.")
        End Select
        Return p
    End Function

    Private Sub [Set](v As Object, t As NpgsqlDbType)
        Value = v
        PgType = t
    End Sub

    Private Shared Function Decode(type As Integer, data As Byte()) As Object
        Select Case type
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(data)
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(1252).GetString(data)
            Case Else : Return data
        End Select
    End Function

    Private Shared Function Money(r As TdsReader, len As Integer) As Decimal
        If len = 4 Then Return r.I32() / 10000D
        Dim hi As Long = r.I32()
        Dim lo As Long = r.U32()
        Return ((hi << 32) Or lo) / 10000D
    End Function

    Private Shared Function DateTimeValue(r As TdsReader, len As Integer) As DateTime
        Dim baseDate As New DateTime(1900, 1, 1)
        If len = 4 Then
            Dim days As Integer = r.U16()
            Dim minutes As Integer = r.U16()
            Return baseDate.AddDays(days).AddMinutes(minutes)
        End If
        Dim d As Integer = r.I32()
        Dim ticks As UInteger = r.U32()
        Return baseDate.AddDays(d).AddTicks(CLng(Math.Round(ticks * 10000000.0 / 300.0)))
    End Function
End Class
