' Stand-in for SQL Server (none can be had here): listens for TDS on 127.0.0.1 and runs each
' request on PostgreSQL, one PostgreSQL session per client connection.
'   dotnet SqlServerStandIn.dll <listenPort> <npgsqlConnectionString>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim csb As New NpgsqlConnectionStringBuilder(args(1)) With {.Pooling = False}
        Dim dataSource = NpgsqlDataSource.Create(csb.ConnectionString)
        ' the helper functions and operator (StandInFunctions.sql), in schema public
        Using s = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("StandInFunctions.sql"), rd As New StreamReader(s),
              cn = dataSource.OpenConnection(), cmd As New NpgsqlCommand(rd.ReadToEnd(), cn)
            cmd.ExecuteNonQuery()
        End Using

        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{args(0)}")
        Console.Out.Flush()
        Do
            Dim session As New ClientSession(listener.AcceptTcpClient(), dataSource)
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module

''' <summary>One client connection: its TDS messages and its PostgreSQL session.</summary>
Public Class ClientSession
    Private Shared _lastTx As Long
    Private ReadOnly _client As TcpClient
    Private ReadOnly _ds As NpgsqlDataSource
    Private _tds As TdsConnection
    Private _pg As NpgsqlConnection
    Private _txBytes As Byte() = {}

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
                ' Any other message type gets no reply. This includes the attention message a
                ' client sends to cancel a request, which SQL Server answers with a DONE that
                ' acknowledges it.
                Select Case m.Type
                    Case 18 : PreLogin()
                    Case 16 : Login(m.Data)
                    Case 1 : SqlBatch(m.Data)
                    Case 3 : Rpc(m.Data)
                    Case 14 : TransactionRequest(m.Data)
                End Select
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

    Private Sub ExecPg(sql As String)
        Using cmd As New NpgsqlCommand(sql, _pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ------------------------------------------------------------ login
    Private Sub PreLogin()
        ' VERSION, ENCRYPTION = 2 (not supported); offsets are big-endian
        Dim opts = {(0, New Byte() {15, 0, 7, &HD0, 0, 0}), (1, New Byte() {2})}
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

    ''' <summary>
    ''' Unlike SQL Server, the user name and password are never read or checked, so every login
    ''' succeeds. The database named in the login is only echoed back in the ENVCHANGE, and every
    ''' session stays on the database of the PostgreSQL connection string.
    ''' </summary>
    Private Sub Login(data As Byte())
        Dim r As New TdsReader(data, 8)
        Dim packetSize = r.Int32()
        r.Pos = 68
        Dim ibDb = r.UInt16(), cchDb = r.UInt16()
        Dim db = Encoding.Unicode.GetString(data, ibDb, cchDb * 2)
        _pg = _ds.OpenConnection()
        ExecPg("SET search_path TO public, dbo")
        _tds.EnvChangeString(1, db, "master")
        _tds.EnvChangeBinary(7, TdsConnection.Collation, {})
        _tds.EnvChangeString(4, packetSize.ToString(), "4096")
        _tds.LoginAck()
        _tds.Done(TdsConnection.TokDone, 0, 0, 0)
        _tds.EndMessage()
        _tds.PacketSize = packetSize
    End Sub

    ' ------------------------------------------------------------ requests
    Private Sub SqlBatch(data As Byte())
        Dim r As New TdsReader(data)
        r.SkipAllHeaders()
        RunStatements(r.Ucs2((data.Length - r.Pos) \ 2), Nothing, False)
    End Sub

    ''' <summary>sp_executesql (ProcID 10): @stmt, @params, then the values.</summary>
    Private Sub Rpc(data As Byte())
        ' Every RPC runs as sp_executesql, whatever procedure ID or name it carries. The first
        ' parameter is taken as the statement and the second is skipped. Values are put into the
        ' text as literals instead of being bound.
        Dim r As New TdsReader(data)
        r.SkipAllHeaders()
        r.Pos += 6 ' 0xFFFF, ProcID, option flags
        Dim values As New List(Of RpcParam)
        While Not r.AtEnd
            values.Add(ReadParam(r))
        End While
        Dim params As New Dictionary(Of String, String)
        For Each p In values.Skip(2)
            params(p.Name.ToLowerInvariant()) = p.Literal
        Next
        RunStatements(CStr(values(0).Value), params, True)
    End Sub

    ''' <summary>Runs a batch (or the statement of sp_executesql) and sends its results; an error
    ''' ends the batch.</summary>
    Private Sub RunStatements(text As String, params As Dictionary(Of String, String), isRpc As Boolean)
        Dim doneToken = If(isRpc, TdsConnection.TokDoneInProc, TdsConnection.TokDone)
        Dim failed = False
        Try
            For Each st In TSql.Translate(text, params)
                Dim res = Execute(st)
                If res.Columns IsNot Nothing Then
                    _tds.ColMetadata(res.Columns)
                    For Each row In res.Rows
                        _tds.Row(res.Columns, row)
                    Next
                End If
                Dim status = TdsConnection.DoneMore Or If(res.CurCmd <> 0, TdsConnection.DoneCount, 0)
                _tds.Done(doneToken, status, res.CurCmd, res.Count)
            Next
        Catch ex As Exception When Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException)
            failed = True
            Dim pex = TryCast(ex, PostgresException)
            ' Every error goes out as number 50000, severity 16, state 1, not the number SQL
            ' Server would report. Only the PostgreSQL message text carries over.
            _tds.ErrorToken(50000, 16, If(pex IsNot Nothing, pex.MessageText, ex.Message))
        End Try
        If isRpc Then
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

    Private Function Execute(st As PgStatement) As StatementResult
        Dim res As New StatementResult()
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
                    Case StatementType.Insert, StatementType.Select : res.CurCmd = &HC3
                    Case StatementType.Delete : res.CurCmd = &HC4
                    Case StatementType.Update : res.CurCmd = &HC5
                End Select
                res.Count = CLng(bc.Rows)
            End If
        End Using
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
            If st.Names.TryGetValue(name, spelled) Then name = spelled
            Dim ft = rd.GetFieldType(c)
            Dim kind As ColKind
            Select Case True
                Case ft Is GetType(Short) : kind = ColKind.Int2
                Case ft Is GetType(Integer) : kind = ColKind.Int4
                Case ft Is GetType(Long) : kind = ColKind.Int8
                Case ft Is GetType(Decimal) : kind = ColKind.Dec
                Case ft Is GetType(DateTime), ft Is GetType(DateOnly) : kind = ColKind.DateTime
                Case Else : kind = ColKind.NVarChar
            End Select
            Dim col As New ResultColumn With {.Name = name, .Kind = kind}
            If kind = ColKind.Dec Then col.Scale = schema(c).NumericScale.GetValueOrDefault()
            cols.Add(col)
        Next
        While rd.Read()
            Dim vals(n - 1) As Object
            For c = 0 To n - 1
                If rd.IsDBNull(c) Then Continue For
                vals(c) = rd.GetValue(c)
                ' numeric without a declared scale: the largest scale of its values
                If cols(c).Kind = ColKind.Dec AndAlso schema(c).NumericPrecision.GetValueOrDefault() = 0 Then
                    cols(c).Scale = Math.Max(cols(c).Scale, (Decimal.GetBits(CDec(vals(c)))(3) >> 16) And &HFF)
                End If
            Next
            res.Rows.Add(vals)
        End While
        res.Columns = cols
    End Sub

    ' ------------------------------------------------------------ transactions
    ''' <summary>Begin (5), commit (7) and rollback (8) of SqlConnection.BeginTransaction.</summary>
    Private Sub TransactionRequest(data As Byte())
        Dim r As New TdsReader(data)
        r.SkipAllHeaders()
        Dim request = r.UInt16()
        If request = 5 Then
            ExecPg("BEGIN")
            _txBytes = BitConverter.GetBytes(Interlocked.Increment(_lastTx))
            _tds.EnvChangeBinary(8, _txBytes, {})
        Else
            ' Any request other than begin (5) or commit (7) runs ROLLBACK here, including request
            ' types SQL Server treats differently, such as a savepoint.
            ExecPg(If(request = 7, "COMMIT", "ROLLBACK"))
            _tds.EnvChangeBinary(If(request = 7, 9, 10), {}, _txBytes)
            _txBytes = {}
        End If
        _tds.Done(TdsConnection.TokDone, 0, 0, 0)
        _tds.EndMessage()
    End Sub
End Class
