' Stand-in for SQL Server (none can be had here): listens for TDS on 127.0.0.1 and runs each
' request on PostgreSQL, one PostgreSQL session per client connection.
'   dotnet SqlServerStandIn.dll <listenPort> <npgsqlConnectionString>
'   (or the environment variables STANDIN_PORT and STANDIN_PG)
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Function Main(args As String()) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim portText = If(args.Length > 0, args(0), Environment.GetEnvironmentVariable("STANDIN_PORT"))
        Dim pgText = If(args.Length > 1, args(1), Environment.GetEnvironmentVariable("STANDIN_PG"))
        Dim port As Integer
        If Not Integer.TryParse(portText, port) OrElse String.IsNullOrEmpty(pgText) Then
            Console.Error.WriteLine("usage: SqlServerStandIn <listenPort> <npgsqlConnectionString>  (or STANDIN_PORT, STANDIN_PG)")
            Return 2
        End If
        ' One physical PostgreSQL session per client: no pooling, no command timeout.
        Dim csb As New NpgsqlConnectionStringBuilder(pgText) With {.Pooling = False, .CommandTimeout = 0}
        Dim dataSource = NpgsqlDataSource.Create(csb.ConnectionString)
        InstallFunctions(dataSource)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{port}")
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New ClientSession(client, dataSource)
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ''' <summary>Creates the helper functions and operators (StandInFunctions.sql) in schemas
    ''' public and dbo; waits up to 60 s for PostgreSQL to accept connections.</summary>
    Private Sub InstallFunctions(ds As NpgsqlDataSource)
        Dim sql As String
        Using s = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("StandInFunctions.sql"), rd As New StreamReader(s)
            sql = rd.ReadToEnd()
        End Using
        Dim cn As NpgsqlConnection = Nothing
        For attempt = 1 To 60
            Try
                cn = ds.OpenConnection() : Exit For
            Catch ex As Exception When attempt < 60 AndAlso TypeOf ex Is NpgsqlException
                Thread.Sleep(1000)
            End Try
        Next
        Using cn
            For Each q In {"SELECT pg_advisory_lock(727301)", "CREATE SCHEMA IF NOT EXISTS dbo",
                              sql.Replace("__S__", "public"), sql.Replace("__S__", "dbo"), "SELECT pg_advisory_unlock(727301)"}
                Using cmd As New NpgsqlCommand(q, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub
End Module

''' <summary>One client connection: its TDS messages and its PostgreSQL session.</summary>
Public Class ClientSession
    Private Shared _lastTx As Long
    Private ReadOnly _client As TcpClient
    Private ReadOnly _ds As NpgsqlDataSource
    Private _tds As TdsConnection
    Private _pg As NpgsqlConnection
    Private _inTx As Boolean
    Private _txBytes As Byte() = {}
    Private _noCount As Boolean

    Public Sub New(client As TcpClient, ds As NpgsqlDataSource)
        _client = client : _ds = ds
    End Sub

    Public Sub Run()
        Try
            _client.NoDelay = True
            _tds = New TdsConnection(_client.GetStream())
            Do
                Dim m = _tds.ReadMessage()
                If m Is Nothing Then Exit Do
                If _pg IsNot Nothing AndAlso (m.Status And &H18) <> 0 Then ResetSession((m.Status And &H8) <> 0)
                If _pg Is Nothing AndAlso m.Type <> 18 AndAlso m.Type <> 16 Then Fail(4060, "Not logged in.") : Exit Do
                Select Case m.Type
                    Case 18 : PreLogin()
                    Case 16 : If Not Login(m.Data) Then Exit Do
                    Case 1 : SqlBatch(m.Data)
                    Case 3 : Rpc(m.Data)
                    Case 14 : TransactionRequest(m.Data)
                    Case 6 : _tds.Done(TdsConnection.TokDone, TdsConnection.DoneAttn, 0, 0) : _tds.EndMessage()
                    Case Else : Fail(50000, $"The stand-in does not take TDS messages of type {m.Type}.")
                End Select
                If _pg IsNot Nothing AndAlso _pg.FullState.HasFlag(Data.ConnectionState.Broken) Then Exit Do
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
            ' the client went away
        Catch ex As Exception
            Console.Error.WriteLine("stand-in client error: " & ex.ToString())
        Finally
            _pg?.Dispose()
            _client.Dispose()
        End Try
    End Sub

    Private Sub Fail(number As Integer, message As String)
        _tds.ErrorToken(number, 16, message)
        _tds.Done(TdsConnection.TokDone, TdsConnection.DoneError, 0, 0)
        _tds.EndMessage()
    End Sub

    Private Sub ExecPg(sql As String)
        Using cmd As New NpgsqlCommand(sql, _pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ------------------------------------------------------------ login
    Private Sub PreLogin()
        ' VERSION, ENCRYPTION = 2 (not supported), INSTOPT, THREADID, MARS; offsets are big-endian
        Dim opts = {(0, New Byte() {15, 0, 7, &HD0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {}), (4, New Byte() {0})}
        Dim offset = opts.Length * 5 + 1
        For Each o In opts
            _tds.WriteByte(o.Item1) : _tds.WriteByte(offset >> 8) : _tds.WriteByte(offset)
            _tds.WriteByte(0) : _tds.WriteByte(o.Item2.Length)
            offset += o.Item2.Length
        Next
        _tds.WriteByte(&HFF)
        For Each o In opts
            _tds.WriteBytes(o.Item2)
        Next
        _tds.EndMessage()
    End Sub

    Private Function Login(data As Byte()) As Boolean
        Dim r As New TdsReader(data, 8)
        Dim packetSize = r.Int32()
        r.Pos = 68
        Dim ibDb = r.UInt16(), cchDb = r.UInt16()
        Dim db = If(cchDb > 0, Encoding.Unicode.GetString(data, ibDb, cchDb * 2), "master")
        Try
            _pg = _ds.OpenConnection()
            ExecPg("SET search_path TO public, dbo")
        Catch ex As Exception
            _pg = Nothing
            Fail(18456, "Login failed: the PostgreSQL behind the SQL Server stand-in cannot be used: " & ex.Message)
            Return False
        End Try
        Try
            ExecPg("SET TimeZone TO '" & TimeZoneInfo.Local.Id.Replace("'", "") & "'")
        Catch ex As PostgresException
            ' PostgreSQL keeps its own time zone when it does not know this one
        End Try
        If packetSize < 512 OrElse packetSize > 32767 Then packetSize = 4096
        _tds.EnvChangeString(1, db, "master")
        _tds.EnvChangeBinary(7, TdsConnection.Collation, {})
        _tds.EnvChangeString(4, packetSize.ToString(CultureInfo.InvariantCulture), "4096")
        _tds.LoginAck()
        _tds.Done(TdsConnection.TokDone, 0, 0, 0)
        _tds.EndMessage()
        _tds.PacketSize = packetSize
        Return True
    End Function

    ''' <summary>sp_reset_connection (pooled clients): drop the session's state.</summary>
    Private Sub ResetSession(withTransaction As Boolean)
        If withTransaction AndAlso _inTx Then ExecPg("ROLLBACK") : _inTx = False
        If Not _inTx Then ExecPg("DISCARD TEMP")
        _noCount = False
    End Sub

    ' ------------------------------------------------------------ requests
    Private Sub SqlBatch(data As Byte())
        Dim r As New TdsReader(data)
        r.SkipAllHeaders()
        RunStatements(r.Ucs2((data.Length - r.Pos) \ 2), Nothing, False)
    End Sub

    Private Sub Rpc(data As Byte())
        Dim stmt As String = Nothing
        Dim params As New Dictionary(Of String, String)
        Try
            Dim r As New TdsReader(data)
            r.SkipAllHeaders()
            Dim nameLen = r.UInt16()
            Dim proc = If(nameLen = &HFFFF, If(r.UInt16() = 10, "sp_executesql", "(procedure id)"), r.Ucs2(nameLen))
            r.UInt16() ' option flags
            Dim values As New List(Of RpcParam)
            While Not r.AtEnd
                values.Add(ReadParam(r))
            End While
            Dim bare = proc.ToLowerInvariant().Replace("[", "").Replace("]", "")
            If bare <> "sp_executesql" AndAlso bare <> "sys.sp_executesql" Then
                Throw New TSqlException($"Could not find stored procedure '{proc}'.", 2812)
            End If
            If values.Count = 0 OrElse values(0).Value Is Nothing Then Throw New TSqlException("sp_executesql expects parameter '@statement'.", 201)
            stmt = CStr(values(0).Value)
            For Each p In values.Skip(2)
                Dim name = p.Name.ToLowerInvariant()
                params(If(name.StartsWith("@"), name, "@" & name)) = p.Literal
            Next
        Catch ex As Exception
            _tds.ErrorToken(If(TypeOf ex Is TSqlException, DirectCast(ex, TSqlException).Number, 50000), 16, ex.Message)
            _tds.Done(TdsConnection.TokDoneProc, TdsConnection.DoneError, 0, 0)
            _tds.EndMessage()
            Return
        End Try
        RunStatements(stmt, params, True)
    End Sub

    ''' <summary>Runs a batch (or the statement of sp_executesql) and sends its results. As on
    ''' SQL Server, a constraint violation, division by zero or truncation fails only its statement;
    ''' other errors end the batch.</summary>
    Private Sub RunStatements(text As String, params As Dictionary(Of String, String), isRpc As Boolean)
        Dim doneToken = If(isRpc, TdsConnection.TokDoneInProc, TdsConnection.TokDone)
        Dim failed = False
        Dim temps As New List(Of String)
        Dim statements As List(Of PgStatement) = Nothing
        Try
            statements = TSql.Translate(text, params)
        Catch ex As TSqlException
            failed = True
            _tds.ErrorToken(ex.Number, 16, ex.Message)
        End Try
        For Each st In If(statements, New List(Of PgStatement))
            temps.AddRange(st.TempTables)
            If st.NoCount.HasValue Then _noCount = st.NoCount.Value
            If st.Skip OrElse st.NoCount.HasValue Then Continue For
            Try
                Dim res = Execute(st)
                If res.Columns IsNot Nothing Then
                    _tds.ColMetadata(res.Columns)
                    For Each row In res.Rows
                        _tds.Row(res.Columns, row)
                    Next
                End If
                Dim status = TdsConnection.DoneMore Or If(res.CurCmd <> 0 AndAlso Not _noCount, TdsConnection.DoneCount, 0)
                _tds.Done(doneToken, status, res.CurCmd, res.Count)
            Catch ex As Exception When Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException)
                failed = True
                Dim pex = TryCast(ex, PostgresException)
                _tds.ErrorToken(50000, 16, If(pex IsNot Nothing, pex.MessageText, ex.Message))
                Dim statementLevel = pex IsNot Nothing AndAlso (pex.SqlState.StartsWith("23") OrElse pex.SqlState = "22012" OrElse pex.SqlState = "22001")
                If Not statementLevel OrElse _pg.FullState <> Data.ConnectionState.Open Then Exit For
                _tds.Done(doneToken, TdsConnection.DoneMore Or TdsConnection.DoneError, 0, 0)
            End Try
        Next
        If isRpc Then
            ' #temp tables made inside sp_executesql end with it, as on SQL Server
            For Each t In temps.Distinct()
                If _pg.FullState = Data.ConnectionState.Open Then
                    Try : ExecPg("DROP TABLE IF EXISTS pg_temp." & t) : Catch ex As PostgresException : End Try
                End If
            Next
            If Not failed Then _tds.ReturnStatus(0)
            _tds.Done(TdsConnection.TokDoneProc, If(failed, TdsConnection.DoneError, 0), 0, 0)
        Else
            _tds.Done(TdsConnection.TokDone, If(failed, TdsConnection.DoneError, 0), 0, 0)
        End If
        _tds.EndMessage()
    End Sub

    Private Class StatementResult
        Public Columns As List(Of ResultColumn)
        Public Rows As New List(Of Object())
        Public CurCmd As Integer
        Public Count As Long
    End Class

    ''' <summary>Runs one statement; inside a client transaction a savepoint keeps a failing
    ''' statement from aborting the transaction (SQL Server's statement-level errors).</summary>
    Private Function Execute(st As PgStatement) As StatementResult
        Dim res As New StatementResult()
        If _inTx Then ExecPg("SAVEPOINT sqlsrv_stmt")
        Try
            Using batch As New NpgsqlBatch(_pg)
                Dim bc As New NpgsqlBatchCommand(st.Sql)
                batch.BatchCommands.Add(bc)
                Using rd = batch.ExecuteReader()
                    If rd.FieldCount > 0 Then ReadResult(rd, st, res)
                End Using
                If res.Columns IsNot Nothing Then
                    res.CurCmd = &HC1 : res.Count = res.Rows.Count
                Else
                    Select Case bc.StatementType
                        Case StatementType.Insert, StatementType.Select, StatementType.CreateTableAs : res.CurCmd = &HC3
                        Case StatementType.Delete : res.CurCmd = &HC4
                        Case StatementType.Update, StatementType.Merge : res.CurCmd = &HC5
                    End Select
                    res.Count = CLng(bc.Rows)
                End If
            End Using
            If _inTx Then ExecPg("RELEASE SAVEPOINT sqlsrv_stmt")
        Catch ex As Exception When _inTx AndAlso _pg.FullState = Data.ConnectionState.Open
            ExecPg("ROLLBACK TO SAVEPOINT sqlsrv_stmt")
            ExecPg("RELEASE SAVEPOINT sqlsrv_stmt")
            Throw
        End Try
        Return res
    End Function

    ''' <summary>Reads a result set and chooses SQL Server column types for it.</summary>
    Private Sub ReadResult(rd As NpgsqlDataReader, st As PgStatement, res As StatementResult)
        Dim n = rd.FieldCount
        Dim schema = rd.GetColumnSchema()
        Dim cols As New List(Of ResultColumn)
        For c = 0 To n - 1
            Dim name = rd.GetName(c)
            Dim spelled As String = Nothing
            If name = "?column?" Then name = "" Else If st.Names.TryGetValue(name.ToLowerInvariant(), spelled) Then name = spelled
            Dim ft = rd.GetFieldType(c)
            Dim kind As ColKind
            Select Case True
                Case ft Is GetType(Short), ft Is GetType(Byte), ft Is GetType(SByte) : kind = ColKind.Int2
                Case ft Is GetType(Integer), ft Is GetType(UShort) : kind = ColKind.Int4
                Case ft Is GetType(Long), ft Is GetType(UInteger) : kind = ColKind.Int8
                Case ft Is GetType(Decimal) : kind = ColKind.Dec
                Case ft Is GetType(Single) : kind = ColKind.Flt4
                Case ft Is GetType(Double) : kind = ColKind.Flt8
                Case ft Is GetType(Boolean) : kind = ColKind.Bit
                Case ft Is GetType(DateTime), ft Is GetType(DateTimeOffset), ft Is GetType(DateOnly) : kind = ColKind.DateTime
                Case ft Is GetType(Byte()) : kind = ColKind.Binary
                Case Else : kind = ColKind.NVarChar
            End Select
            Dim col As New ResultColumn With {.Name = name, .Kind = kind, .Scale = -1}
            If kind = ColKind.Dec AndAlso schema(c).NumericPrecision.GetValueOrDefault() > 0 Then col.Scale = schema(c).NumericScale.GetValueOrDefault()
            cols.Add(col)
        Next
        While rd.Read()
            Dim vals(n - 1) As Object
            For c = 0 To n - 1
                If rd.IsDBNull(c) Then Continue For
                Dim v = rd.GetValue(c)
                Select Case cols(c).Kind
                    Case ColKind.Int2 : v = Convert.ToInt16(v)
                    Case ColKind.Int4 : v = Convert.ToInt32(v)
                    Case ColKind.Int8 : v = Convert.ToInt64(v)
                    Case ColKind.DateTime
                        If TypeOf v Is DateTimeOffset Then v = DirectCast(v, DateTimeOffset).LocalDateTime
                        If TypeOf v Is DateOnly Then v = DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                        If DirectCast(v, DateTime).Kind = DateTimeKind.Utc Then v = DirectCast(v, DateTime).ToLocalTime()
                    Case ColKind.Dec
                        If cols(c).Scale < 0 OrElse schema(c).NumericPrecision.GetValueOrDefault() = 0 Then
                            cols(c).Scale = Math.Max(cols(c).Scale, (Decimal.GetBits(CDec(v))(3) >> 16) And &HFF)
                        End If
                    Case ColKind.NVarChar
                        v = Convert.ToString(v, CultureInfo.InvariantCulture)
                        If CStr(v).Length > 4000 Then cols(c).IsMax = True
                    Case ColKind.Binary
                        If DirectCast(v, Byte()).Length > 8000 Then cols(c).IsMax = True
                End Select
                vals(c) = v
            Next
            res.Rows.Add(vals)
        End While
        For Each col In cols
            If col.Kind = ColKind.Dec Then col.Scale = Math.Min(Math.Max(col.Scale, 0), 38)
        Next
        res.Columns = cols
    End Sub

    ' ------------------------------------------------------------ transactions
    Private Sub TransactionRequest(data As Byte())
        Dim r As New TdsReader(data)
        r.SkipAllHeaders()
        Dim request = r.UInt16()
        Try
            Select Case request
                Case 5 ' begin
                    BeginTransaction(r.Byte1())
                Case 7, 8 ' commit, rollback
                    Dim name = TxName(r)
                    Dim flags = If(r.AtEnd, 0, r.Byte1())
                    If request = 8 AndAlso name <> "" AndAlso _inTx Then
                        ExecPg("ROLLBACK TO SAVEPOINT " & QuoteIdent(name))
                    Else
                        If Not _inTx Then
                            Throw New TSqlException(If(request = 7, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.",
                                                       "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION."), If(request = 7, 3902, 3903))
                        End If
                        Dim old = _txBytes
                        _inTx = False : _txBytes = {}
                        Try
                            ExecPg(If(request = 7, "COMMIT", "ROLLBACK"))
                        Finally
                            _tds.EnvChangeBinary(If(request = 7, 9, 10), {}, old)
                        End Try
                        If (flags And 1) <> 0 Then BeginTransaction(If(r.AtEnd, 0, r.Byte1()))
                    End If
                Case 9 ' save
                    ExecPg("SAVEPOINT " & QuoteIdent(TxName(r)))
                Case Else
                    Throw New TSqlException($"The stand-in does not take transaction manager request {request}.", 50000)
            End Select
            _tds.Done(TdsConnection.TokDone, 0, 0, 0)
            _tds.EndMessage()
        Catch ex As Exception When TypeOf ex Is TSqlException OrElse TypeOf ex Is PostgresException
            Dim pex = TryCast(ex, PostgresException)
            Fail(If(TypeOf ex Is TSqlException, DirectCast(ex, TSqlException).Number, 50000), If(pex IsNot Nothing, pex.MessageText, ex.Message))
        End Try
    End Sub

    Private Sub BeginTransaction(isolation As Integer)
        If _inTx Then Throw New TSqlException("The stand-in does not nest transactions.", 50000)
        Dim level = If(isolation = 1, " ISOLATION LEVEL READ UNCOMMITTED", If(isolation = 3, " ISOLATION LEVEL REPEATABLE READ",
                    If(isolation = 4, " ISOLATION LEVEL SERIALIZABLE", If(isolation = 5, " ISOLATION LEVEL REPEATABLE READ", ""))))
        ExecPg("BEGIN" & level)
        _inTx = True
        _txBytes = BitConverter.GetBytes(Interlocked.Increment(_lastTx))
        _tds.EnvChangeBinary(8, _txBytes, {})
    End Sub

    ''' <summary>Transaction or savepoint name: a length in bytes, then UCS-2.</summary>
    Private Shared Function TxName(r As TdsReader) As String
        Return r.Ucs2(r.Byte1() \ 2)
    End Function

    Private Shared Function QuoteIdent(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function
End Class
