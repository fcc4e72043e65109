' Stands in for SQL Server, the system's database server: one TDS connection (PRELOGIN, LOGIN7,
' SQL batches, RPC calls, transaction-manager requests, attention), mapped onto one PostgreSQL
' connection. Procedure calls run the PostgreSQL function of the same name (see sql/00_core.sql).
Imports System.Data
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql
Imports Npgsql.PostgresTypes

Friend Class TdsSession
    ''' <summary>SQL_Latin1_General_CP1_CI_AS.</summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private Shared _nextTx As Long

    Private ReadOnly _client As TcpClient
    Private ReadOnly _spid As Integer
    Private _net As NetworkStream
    Private _packetSize As Integer = 4096
    Private _packetId As Integer
    Private _pgDatabase As String
    Private _pg As NpgsqlConnection
    Private _inTx As Boolean
    Private _txId As Long
    Private _resetPending As Boolean

    Sub New(client As TcpClient, spid As Integer)
        _client = client
        _spid = spid
    End Sub

    Sub Run()
        Try
            _client.NoDelay = True
            _net = _client.GetStream()
            Do
                Dim msgType As Byte, status As Byte
                Dim msg As Byte() = ReadMessage(msgType, status)
                If msg Is Nothing Then Exit Do
                ' On a reset, only an open transaction is rolled back, and only when bit 0x08 asks
                ' for it. PostgreSQL session state such as temporary tables and settings survives,
                ' whereas SQL Server's reset clears the whole session.
                If (status And &H18) <> 0 Then ResetConnection((status And &H8) <> 0)
                Select Case msgType
                    Case &H12 : Prelogin()
                    Case &H10 : Login(msg)
                    Case &H1 : Batch(msg)
                    Case &H3 : Rpc(msg)
                    Case &HE : TransactionManager(msg)
                    Case &H6 : Attention()
                    Case Else
                        Log($"spid {_spid}: unexpected message type 0x{msgType:X2}, closing")
                        Exit Do
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Log($"spid {_spid}: {ex}")
        Finally
            Try
                _pg?.Dispose()
            Catch
            End Try
            _client.Close()
        End Try
    End Sub

    ' ---------------------------------------------------------------- transport

    Private Function ReadExact(buf As Byte(), count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = _net.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Function ReadMessage(ByRef msgType As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim first As Boolean = True
        Do
            Dim hdr(7) As Byte
            If Not ReadExact(hdr, 8) Then Return Nothing
            Dim length As Integer = (CInt(hdr(2)) << 8) Or hdr(3)
            If length < 8 Then Return Nothing
            Dim data(length - 9) As Byte
            If length > 8 AndAlso Not ReadExact(data, length - 8) Then Return Nothing
            If first Then
                msgType = hdr(0)
                status = hdr(1)
                first = False
            End If
            body.Write(data, 0, length - 8)
            If (hdr(1) And 1) <> 0 Then Exit Do
        Loop
        Return body.ToArray()
    End Function

    Private Sub Send(tw As TokenWriter)
        Dim payload As Byte() = tw.ToArray()
        Dim max As Integer = _packetSize - 8
        Dim offset As Integer = 0
        Do
            Dim n As Integer = Math.Min(max, payload.Length - offset)
            Dim last As Boolean = offset + n >= payload.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = 4
            pkt(1) = If(last, CByte(1), CByte(0))
            pkt(2) = CByte((n + 8) >> 8)
            pkt(3) = CByte((n + 8) And &HFF)
            pkt(4) = CByte(_spid >> 8)
            pkt(5) = CByte(_spid And &HFF)
            _packetId = (_packetId + 1) And &HFF
            pkt(6) = CByte(_packetId)
            Array.Copy(payload, offset, pkt, 8, n)
            _net.Write(pkt, 0, pkt.Length)
            offset += n
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>A response, starting with the reset acknowledgement if the request asked for a reset.</summary>
    Private Function NewResponse() As TokenWriter
        Dim tw As New TokenWriter()
        If _resetPending Then
            tw.EnvChange(18, {}, {})
            _resetPending = False
        End If
        Return tw
    End Function

    ' ---------------------------------------------------------------- login

    Private Sub Prelogin()
        ' VERSION 15.0.2000, ENCRYPTION not supported (no TLS), INSTOPT ok, MARS off.
        Dim tw As New TokenWriter()
        Dim options As Integer()() = {New Integer() {0, 6}, New Integer() {1, 1}, New Integer() {2, 1}, New Integer() {4, 1}}
        Dim offset As Integer = options.Length * 5 + 1
        For Each o As Integer() In options
            tw.B(o(0)) : tw.B(offset >> 8) : tw.B(offset) : tw.B(o(1) >> 8) : tw.B(o(1))
            offset += o(1)
        Next
        tw.B(&HFF)
        tw.Bytes(New Byte() {15, 0, &H7, &HD0, 0, 0})
        ' A client that insists on encryption ends the connection after this reply, where SQL
        ' Server would negotiate TLS.
        tw.B(2) : tw.B(0) : tw.B(0)
        Send(tw)
    End Sub

    Private Sub Login(msg As Byte())
        Dim version As UInteger = BitConverter.ToUInt32(msg, 4)
        Dim requested As Integer = BitConverter.ToInt32(msg, 8)
        ' No password is read or checked, so any login name is accepted. SQL Server rejects bad
        ' credentials with error 18456.
        Dim user As String = Field(msg, 40)
        Dim database As String = Field(msg, 68)
        ' An empty catalog falls back to CorporateV10 here, where SQL Server would use the login's
        ' default database.
        If database = "" Then database = "CorporateV10"
        Dim oldSize As Integer = _packetSize
        If requested >= 512 AndAlso requested <= 32767 Then _packetSize = requested
        _pgDatabase = If(PgDatabase, database.ToLowerInvariant())
        Log($"spid {_spid}: login user={user} catalog={database} pg={_pgDatabase} tds=0x{version:X8} packet={_packetSize}")

        Dim tw As New TokenWriter()
        Try
            OpenPg()
        Catch ex As Exception
            tw.ErrorToken(4060, 1, 14, $"Cannot open database ""{database}"" requested by the login. The login failed. ({ex.Message})", "")
            tw.Done(&HFD, 2, 0, 0)
            Send(tw)
            Return
        End Try
        tw.EnvChangeString(1, database, "master")
        tw.EnvChange(7, Collation, {})
        Dim ack As New TokenWriter()
        ack.B(1)
        ' The client's own TDS version is echoed back unchanged. SQL Server answers with the
        ' version it will actually speak, which can be lower than the client's.
        ack.B(CInt(version >> 24)) : ack.B(CInt(version >> 16)) : ack.B(CInt(version >> 8)) : ack.B(CInt(version))
        ack.BVarchar("Microsoft SQL Server")
        ack.B(15) : ack.B(0) : ack.B(&H7) : ack.B(&HD0)
        Dim ackBody As Byte() = ack.ToArray()
        tw.B(&HAD) : tw.U16(ackBody.Length) : tw.Bytes(ackBody)
        tw.EnvChangeString(4, _packetSize.ToString(), oldSize.ToString())
        tw.Done(&HFD, 0, 0, 0)
        Send(tw)
    End Sub

    Private Shared Function Field(msg As Byte(), at As Integer) As String
        Dim offset As Integer = BitConverter.ToUInt16(msg, at)
        Dim chars As Integer = BitConverter.ToUInt16(msg, at + 2)
        If chars = 0 OrElse offset + chars * 2 > msg.Length Then Return ""
        Return Encoding.Unicode.GetString(msg, offset, chars * 2)
    End Function

    Private Sub OpenPg()
        Try
            _pg?.Dispose()
        Catch
        End Try
        Dim csb As New NpgsqlConnectionStringBuilder(PgBase)
        csb.Database = _pgDatabase
        csb.Pooling = False
        csb.ApplicationName = $"sqlstandin spid {_spid}"
        _pg = New NpgsqlConnection(csb.ConnectionString)
        _pg.Open()
        _inTx = False
    End Sub

    Private Sub ResetConnection(rollback As Boolean)
        _resetPending = True
        If rollback AndAlso _inTx Then
            Try
                Exec("ROLLBACK")
            Catch
            End Try
            _inTx = False
        End If
    End Sub

    ' ---------------------------------------------------------------- requests

    ''' <summary>"exec name", or a batch that is only a procedure name (T-SQL runs it as a call).</summary>
    Private Shared ReadOnly ExecPattern As New Regex("^\s*(exec(?:ute)?\s+)?(?:\[?dbo\]?\.)?\[?([A-Za-z_][\w]*)\]?\s*;?\s*$", RegexOptions.IgnoreCase)
    Private Shared ReadOnly Statements As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"begin", "commit", "rollback", "end", "return", "checkpoint", "select", "values", "table", "vacuum", "analyze", "discard", "listen"}

    Private Sub Batch(msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim sql As String = r.Ucs2(r.Remaining \ 2)
        Log($"spid {_spid}: batch {Shorten(sql)}")
        Dim tw As TokenWriter = NewResponse()
        Dim m As Match = ExecPattern.Match(sql)
        If m.Success AndAlso Not m.Groups(1).Success AndAlso Statements.Contains(m.Groups(2).Value) Then m = Match.Empty
        Try
            If m.Success Then
                Dim items As List(Of ResultItem) = Guarded(Function() CallProcedure(m.Groups(2).Value, New List(Of TdsParam)))
                WriteItems(tw, items, &HFF)
                ' The return status is always 0, here and for RPC calls. SQL Server sends the
                ' value the procedure actually returned.
                tw.B(&H79) : tw.I32(0)
                tw.Done(&HFE, 1, &HE0, 0)
            Else
                Dim items As List(Of ResultItem) = Guarded(Function() ExecuteSql(sql, New List(Of TdsParam)))
                WriteItems(tw, items, &HFD)
            End If
            tw.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            WriteError(tw, ex, If(m.Success, m.Groups(2).Value, ""))
            tw.Done(&HFD, 2, 0, 0)
        End Try
        Send(tw)
    End Sub

    Private Sub Rpc(msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim tw As TokenWriter = NewResponse()
        Do While r.Remaining > 0
            Dim name As String = ""
            Dim procId As Integer = 0
            Dim params As New List(Of TdsParam)
            Dim decodeError As Exception = Nothing
            Try
                Dim nameLen As Integer = r.U16()
                If nameLen = &HFFFF Then procId = r.U16() Else name = r.Ucs2(nameLen)
                r.U16() ' option flags
                Do While r.Remaining > 0 AndAlso r.Peek() <> &HFF AndAlso r.Peek() <> &H80 AndAlso r.Peek() <> &HFE
                    params.Add(TdsParam.Read(r))
                Loop
                If r.Remaining > 0 Then r.B()
            Catch ex As Exception
                decodeError = ex
                r.Pos = msg.Length
            End Try
            Dim more As Integer = If(r.Remaining > 0, 1, 0)
            Log($"spid {_spid}: rpc {If(name <> "", name, "#" & procId)} {String.Join(", ", params)}")
            Try
                If decodeError IsNot Nothing Then Throw decodeError
                Dim items As List(Of ResultItem)
                If procId = 10 OrElse String.Equals(name, "sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(name, "sys.sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    If params.Count = 0 OrElse TypeOf params(0).Value IsNot String Then Throw New TdsError(214, 2, "Procedure expects parameter '@statement' of type 'ntext/nchar/nvarchar'.")
                    Dim stmt As String = DirectCast(params(0).Value, String)
                    ' The second parameter, the declaration list, is skipped unread. Parameter
                    ' types come only from the TDS type info and are not checked or converted
                    ' against the declarations as on SQL Server.
                    Dim rest As List(Of TdsParam) = params.Skip(2).ToList()
                    items = Guarded(Function() ExecuteSql(stmt, rest))
                ElseIf procId <> 0 Then
                    ' Every other system procedure id, such as those of sp_prepare, sp_execute or
                    ' the cursor procedures, is refused here, though SQL Server supports them.
                    Throw New TdsError(2812, 62, $"The stand-in does not support system procedure id {procId}.")
                Else
                    items = Guarded(Function() CallProcedure(name, params))
                End If
                WriteItems(tw, items, &HFF)
                tw.B(&H79) : tw.I32(0)
                tw.Done(&HFE, more, &HE0, 0)
            Catch ex As Exception
                WriteError(tw, ex, name)
                tw.Done(&HFE, 2 Or more, &HE0, 0)
            End Try
        Loop
        Send(tw)
    End Sub

    Private Sub TransactionManager(msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim requestType As Integer = r.U16()
        Dim tw As TokenWriter = NewResponse()
        Try
            Select Case requestType
                Case 5 ' begin
                    Dim iso As Integer = r.B()
                    Dim level As String = ""
                    Select Case iso
                        ' READ UNCOMMITTED becomes READ COMMITTED and SNAPSHOT becomes REPEATABLE
                        ' READ, so no dirty reads happen here as they can on SQL Server. Any other
                        ' code opens the transaction at PostgreSQL's default level.
                        Case 1, 2 : level = " ISOLATION LEVEL READ COMMITTED"
                        Case 3, 5 : level = " ISOLATION LEVEL REPEATABLE READ"
                        Case 4 : level = " ISOLATION LEVEL SERIALIZABLE"
                    End Select
                    If _inTx Then Throw New TdsError(50000, 1, "A transaction is already open on this connection.")
                    Guarded(Function()
                                Exec("BEGIN" & level)
                                Return Nothing
                            End Function)
                    _inTx = True
                    _txId = Interlocked.Increment(_nextTx)
                    Log($"spid {_spid}: begin transaction {_txId}")
                    tw.EnvChange(8, BitConverter.GetBytes(_txId), {})
                Case 7 ' commit
                    Log($"spid {_spid}: commit {_txId}")
                    If _inTx Then
                        _inTx = False
                        Exec("COMMIT")
                    End If
                    tw.EnvChange(9, {}, BitConverter.GetBytes(_txId))
                Case 8 ' rollback (to a savepoint when named)
                    Dim name As String = If(r.Remaining > 0, r.BVarchar(), "")
                    Log($"spid {_spid}: rollback {_txId} {name}")
                    If name <> "" AndAlso _inTx Then
                        Exec($"ROLLBACK TO SAVEPOINT {QuoteIdent(name)}")
                    Else
                        If _inTx Then
                            _inTx = False
                            Exec("ROLLBACK")
                        End If
                        tw.EnvChange(10, {}, BitConverter.GetBytes(_txId))
                    End If
                Case 9 ' save
                    Dim name As String = r.BVarchar()
                    Exec($"SAVEPOINT {QuoteIdent(name)}")
                Case Else
                    ' Only begin, commit, rollback and save are handled. Distributed-transaction
                    ' requests such as enlisting or promoting fail, though SQL Server supports
                    ' them.
                    Throw New TdsError(50000, 1, $"The stand-in does not support transaction request {requestType}.")
            End Select
            tw.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            WriteError(tw, ex, "")
            tw.Done(&HFD, 2, 0, 0)
        End Try
        Send(tw)
    End Sub

    Private Sub Attention()
        Log($"spid {_spid}: attention")
        Dim tw As TokenWriter = NewResponse()
        ' Nothing is cancelled. Each request runs to completion and is answered before the next
        ' message is read, so an attention is only seen afterwards, while SQL Server stops the
        ' request that is still running.
        tw.Done(&HFD, &H20, 0, 0)
        Send(tw)
    End Sub

    ' ---------------------------------------------------------------- writing results

    Private Shared Sub WriteItems(tw As TokenWriter, items As List(Of ResultItem), doneToken As Integer)
        If items Is Nothing Then Return
        For Each item As ResultItem In items
            If item.Columns IsNot Nothing Then
                tw.ResultSet(item)
                tw.Done(doneToken, &H11, &HC1, item.Rows.Count)
            ElseIf item.Count >= 0 Then
                tw.Done(doneToken, &H11, &HC5, item.Count)
            End If
        Next
    End Sub

    Private Sub WriteError(tw As TokenWriter, ex As Exception, procName As String)
        ' Everything except TdsError, unique violations (2627) and foreign-key violations (547)
        ' gets number 50000, and every error is sent with severity 16. SQL Server uses its own
        ' numbers and severities.
        Dim number As Integer = 50000, state As Integer = 1
        Dim message As String = ex.Message
        Dim te As TdsError = TryCast(ex, TdsError)
        Dim pe As PostgresException = TryCast(ex, PostgresException)
        If te IsNot Nothing Then
            number = te.Number
            state = te.State
        ElseIf pe IsNot Nothing Then
            message = pe.MessageText
            If pe.SqlState = "23505" Then number = 2627
            If pe.SqlState = "23503" Then number = 547
        End If
        Log($"spid {_spid}: error {number}: {message}")
        tw.ErrorToken(number, state, 16, message, procName)
    End Sub

    ' ---------------------------------------------------------------- PostgreSQL

    ''' <summary>
    ''' Runs work on the PostgreSQL connection. Inside a transaction each request runs under a
    ''' savepoint, so a failed statement does not doom the transaction (as on SQL Server). Outside,
    ''' a connection lost (e.g. the database was re-created by reload.sh) is reopened once.
    ''' </summary>
    Private Function Guarded(work As Func(Of List(Of ResultItem))) As List(Of ResultItem)
        If _pg Is Nothing OrElse _pg.State = ConnectionState.Closed Then
            If _inTx Then Throw New TdsError(50000, 1, "The connection to the database was lost.")
            OpenPg()
        End If
        If _inTx Then
            Exec("SAVEPOINT standin_stmt")
            Try
                Dim result As List(Of ResultItem) = work()
                Exec("RELEASE SAVEPOINT standin_stmt")
                Return result
            Catch ex As PostgresException
                Try
                    Exec("ROLLBACK TO SAVEPOINT standin_stmt")
                Catch
                End Try
                Throw
            End Try
        End If
        Try
            Return work()
        Catch ex As Exception When IsConnectionLost(ex)
            Log($"spid {_spid}: database connection lost ({ex.Message}), reconnecting")
            OpenPg()
            Return work()
        End Try
    End Function

    Private Function IsConnectionLost(ex As Exception) As Boolean
        If Not TypeOf ex Is NpgsqlException Then Return False
        Dim pe As PostgresException = TryCast(ex, PostgresException)
        If pe IsNot Nothing AndAlso (pe.SqlState.StartsWith("57P") OrElse pe.SqlState.StartsWith("08")) Then Return True
        Return _pg.State = ConnectionState.Closed OrElse (_pg.FullState And ConnectionState.Broken) <> 0
    End Function

    Private Sub Exec(sql As String)
        Using cmd As New NpgsqlCommand(sql, _pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function QuoteIdent(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    Private Shared Function Shorten(s As String) As String
        s = Regex.Replace(s, "\s+", " ").Trim()
        Return If(s.Length > 200, s.Substring(0, 200) & "...", s)
    End Function

    ''' <summary>Raw SQL text (a batch, or sp_executesql with named parameters).</summary>
    Private Function ExecuteSql(sql As String, params As List(Of TdsParam)) As List(Of ResultItem)
        Dim items As New List(Of ResultItem)
        Using cmd As New NpgsqlCommand(SqlTranslator.Translate(sql), _pg)
            For Each p As TdsParam In params
                cmd.Parameters.Add(p.ToNpgsql(p.Key))
            Next
            Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                Do
                    If rdr.FieldCount > 0 Then items.Add(ReadSet(rdr))
                Loop While rdr.NextResult()
                If items.Count = 0 AndAlso rdr.RecordsAffected >= 0 Then items.Add(New ResultItem With {.Count = rdr.RecordsAffected})
            End Using
        End Using
        Return items
    End Function

    Private Class PgFunction
        Public Name As String
        Public ArgNames As New List(Of String)
        Public ArgTypes As New List(Of String)
        Public Required As Integer
        Public ReturnType As String
        Public ReturnsSet As Boolean
    End Class

    Private Function LookupFunction(name As String) As List(Of PgFunction)
        Const sql As String =
            "SELECT p.proname, p.proretset, t.typname, p.pronargs, p.pronargdefaults, " &
            "coalesce(p.proargnames, '{}'), coalesce(p.proargmodes::text[], '{}'), " &
            "ARRAY(SELECT format_type(a.x, NULL) FROM unnest(coalesce(p.proallargtypes, p.proargtypes::oid[])) WITH ORDINALITY a(x, o) ORDER BY a.o) " &
            "FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace JOIN pg_type t ON t.oid = p.prorettype " &
            "WHERE n.nspname = 'public' AND p.prokind = 'f' AND lower(p.proname) = lower($1)"
        Dim found As New List(Of PgFunction)
        Using cmd As New NpgsqlCommand(sql, _pg)
            cmd.Parameters.AddWithValue(name)
            Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    Dim f As New PgFunction With {.Name = rdr.GetString(0), .ReturnsSet = rdr.GetBoolean(1), .ReturnType = rdr.GetString(2)}
                    Dim nargs As Integer = rdr.GetInt16(3)
                    f.Required = nargs - rdr.GetInt16(4)
                    Dim names As String() = rdr.GetFieldValue(Of String())(5)
                    Dim modes As String() = rdr.GetFieldValue(Of String())(6)
                    Dim types As String() = rdr.GetFieldValue(Of String())(7)
                    For i As Integer = 0 To types.Length - 1
                        Dim mode As String = If(modes.Length > i, modes(i), "i")
                        If mode = "i" OrElse mode = "b" OrElse mode = "v" Then
                            f.ArgNames.Add(If(names.Length > i, names(i), ""))
                            f.ArgTypes.Add(types(i))
                        End If
                    Next
                    found.Add(f)
                End While
            End Using
        End Using
        Return found
    End Function

    ''' <summary>A stored-procedure call: runs the PostgreSQL function of that name with named arguments.</summary>
    Private Function CallProcedure(procName As String, params As List(Of TdsParam)) As List(Of ResultItem)
        Dim bare As String = procName
        Dim dot As Integer = bare.LastIndexOf("."c)
        If dot >= 0 Then bare = bare.Substring(dot + 1)
        bare = bare.Trim("["c, "]"c)
        Dim candidates As List(Of PgFunction) = LookupFunction(bare)
        If candidates.Count = 0 Then Throw New TdsError(2812, 62, $"Could not find stored procedure '{procName}'.")

        ' With overloads, take the one whose parameter names fit the call.
        Dim fn As PgFunction = candidates.FirstOrDefault(Function(c) params.All(Function(p) p.Key = "" OrElse c.ArgNames.Contains(p.Key)))
        If fn Is Nothing Then
            Dim extra As TdsParam = params.First(Function(p) p.Key <> "" AndAlso Not candidates(0).ArgNames.Contains(p.Key))
            Throw New TdsError(8145, 2, $"{extra.Name} is not a parameter for procedure {procName}.")
        End If

        Dim args As New List(Of String)
        Dim supplied As New HashSet(Of String)
        Using cmd As New NpgsqlCommand() With {.Connection = _pg}
            For i As Integer = 0 To params.Count - 1
                Dim p As TdsParam = params(i)
                Dim idx As Integer = If(p.Key = "", i, fn.ArgNames.IndexOf(p.Key))
                If idx >= fn.ArgNames.Count Then Throw New TdsError(8144, 2, $"Procedure or function {procName} has too many arguments specified.")
                cmd.Parameters.Add(p.ToNpgsql())
                supplied.Add(fn.ArgNames(idx))
                args.Add($"{QuoteIdent(fn.ArgNames(idx))} => ${cmd.Parameters.Count}::{fn.ArgTypes(idx)}")
            Next
            For i As Integer = 0 To fn.Required - 1
                If Not supplied.Contains(fn.ArgNames(i)) Then Throw New TdsError(201, 4, $"Procedure or function '{procName}' expects parameter '@{fn.ArgNames(i)}', which was not supplied.")
            Next
            Dim callText As String = $"{QuoteIdent(fn.Name)}({String.Join(", ", args)})"
            Dim items As New List(Of ResultItem)

            If fn.ReturnType = "refcursor" Then
                ' One result set per cursor; cursors live only inside a transaction.
                Dim own As Boolean = Not _inTx
                If own Then Exec("BEGIN")
                Try
                    cmd.CommandText = $"SELECT * FROM {callText}"
                    Dim cursors As New List(Of String)
                    Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            If Not rdr.IsDBNull(0) Then cursors.Add(rdr.GetString(0))
                        End While
                    End Using
                    For Each c As String In cursors
                        Using fetch As New NpgsqlCommand($"FETCH ALL FROM {QuoteIdent(c)}", _pg)
                            Using rdr As NpgsqlDataReader = fetch.ExecuteReader()
                                items.Add(ReadSet(rdr))
                            End Using
                        End Using
                        Exec($"CLOSE {QuoteIdent(c)}")
                    Next
                    If own Then Exec("COMMIT")
                Catch
                    If own Then
                        Try
                            Exec("ROLLBACK")
                        Catch
                        End Try
                    End If
                    Throw
                End Try
            ElseIf Not fn.ReturnsSet AndAlso fn.ReturnType = "void" Then
                cmd.CommandText = $"SELECT {callText}"
                ' A void function sends no affected-row count. A SQL Server procedure without SET
                ' NOCOUNT ON reports one for each statement.
                cmd.ExecuteNonQuery()
            ElseIf Not fn.ReturnsSet AndAlso fn.ReturnType = "int4" Then
                ' Writer convention: the integer is the affected-row count.
                cmd.CommandText = $"SELECT {callText}"
                Dim v As Object = cmd.ExecuteScalar()
                If v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then items.Add(New ResultItem With {.Count = Convert.ToInt64(v)})
            Else
                cmd.CommandText = $"SELECT * FROM {callText}"
                Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                    items.Add(ReadSet(rdr))
                End Using
            End If
            Return items
        End Using
    End Function

    ''' <summary>Reads the current result set whole and picks a SQL Server type for each column.</summary>
    Private Shared Function ReadSet(rdr As NpgsqlDataReader) As ResultItem
        Dim item As New ResultItem With {.Columns = New List(Of TdsColumn)}
        Dim schema As IReadOnlyList(Of Schema.NpgsqlDbColumn) = Nothing
        For i As Integer = 0 To rdr.FieldCount - 1
            Dim pt As PostgresType = rdr.GetPostgresType(i)
            If TypeOf pt Is PostgresDomainType Then pt = DirectCast(pt, PostgresDomainType).BaseType
            Dim col As New TdsColumn With {.Name = rdr.GetName(i)}
            Select Case pt.InternalName
                Case "int4", "int2" : col.Kind = ColKind.Int
                Case "int8" : col.Kind = ColKind.BigInt
                Case "bool" : col.Kind = ColKind.Bit
                Case "numeric", "money"
                    col.Kind = ColKind.Dec
                    If schema Is Nothing Then schema = rdr.GetColumnSchema()
                    If schema(i).NumericPrecision.HasValue AndAlso schema(i).NumericPrecision.Value > 0 AndAlso schema(i).NumericPrecision.Value <= 38 Then
                        col.Precision = CByte(schema(i).NumericPrecision.Value)
                        col.Scale = CByte(If(schema(i).NumericScale, 0))
                    Else
                        col.Precision = 0 ' decided from the values
                    End If
                Case "float8" : col.Kind = ColKind.Float
                Case "float4" : col.Kind = ColKind.Real
                Case "timestamp", "timestamptz", "date" : col.Kind = ColKind.DateTime
                Case "bytea" : col.Kind = ColKind.Bin
                Case "uuid" : col.Kind = ColKind.Guid
                ' Any type not listed, such as time, interval, json or arrays, is sent as text. A
                ' SQL Server time column, for example, would arrive typed as time.
                Case Else : col.Kind = ColKind.Str
            End Select
            item.Columns.Add(col)
        Next
        While rdr.Read()
            Dim row(rdr.FieldCount - 1) As Object
            For i As Integer = 0 To rdr.FieldCount - 1
                If rdr.IsDBNull(i) Then
                    row(i) = DBNull.Value
                ElseIf item.Columns(i).Kind = ColKind.Str Then
                    Dim v As Object
                    Try
                        v = rdr.GetValue(i)
                    Catch ex As InvalidCastException
                        v = rdr.GetFieldValue(Of String)(i)
                    End Try
                    row(i) = TokenWriter.ToText(v)
                Else
                    row(i) = rdr.GetValue(i)
                End If
            Next
            item.Rows.Add(row)
        End While
        For Each col As TdsColumn In item.Columns.Where(Function(c) c.Kind = ColKind.Dec AndAlso c.Precision = 0)
            Dim idx As Integer = item.Columns.IndexOf(col)
            Dim scale As Integer = 0
            For Each row As Object() In item.Rows
                If TypeOf row(idx) Is Decimal Then scale = Math.Max(scale, (Decimal.GetBits(DirectCast(row(idx), Decimal))(3) >> 16) And &HFF)
            Next
            col.Precision = 38
            col.Scale = CByte(scale)
        Next
        Return item
    End Function
End Class

''' <summary>Translates the few T-SQL forms in the program's raw SQL that PostgreSQL lacks.</summary>
Friend Module SqlTranslator
    Function Translate(sql As String) As String
        ' INSERT without INTO.
        sql = Regex.Replace(sql, "^(\s*INSERT)\s+(?!INTO\b)", "$1 INTO ", RegexOptions.IgnoreCase)
        ' The keyword default as a function argument (fn_listextendedproperty('VER', default, ...)).
        sql = Regex.Replace(sql, "\bfn_listextendedproperty\s*\(([^)]*)\)",
                            Function(m) "fn_listextendedproperty(" & Regex.Replace(m.Groups(1).Value, "\bdefault\b", "NULL", RegexOptions.IgnoreCase) & ")",
                            RegexOptions.IgnoreCase)
        ' count() is int on SQL Server, bigint on PostgreSQL.
        sql = Regex.Replace(sql, "\bcount\s*\(([^()]*)\)", "(count($1))::int", RegexOptions.IgnoreCase)
        ' Schema prefix dbo.
        sql = Regex.Replace(sql, "\[?\bdbo\]?\.", "", RegexOptions.IgnoreCase)
        Return sql
    End Function
End Module
