Imports System.Configuration

Namespace MyDBTools

    Public Class DBBaseTool
        ''' <summary>The parameters of one SQL command.</summary>
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class
    End Class

    Public Class DBSQLTool

        ''' <summary>
        ''' Reads the connection string named SelteZa from the config file. CheckConnection,
        ''' GetDBExec and MsDbFun.NewConn use it when they open connections of their own.
        ''' </summary>
        Public Shared Function ConnectionString() As String
            Return ConfigurationManager.ConnectionStrings("SelteZa").ConnectionString
        End Function

        ''' <summary>Opens a connection with a transaction and a command on it when cn is Nothing; True when it did.</summary>
        Public Shared Function CheckConnection(ByRef cmd As SqlCommand, ByRef ts As SqlTransaction, ByRef cn As SqlConnection) As Boolean
            ' A caller that already holds a connection gets False, and its cmd and ts are left as
            ' they are. On True the caller owns the new open connection and transaction: it must
            ' commit or roll back, then close the connection with CloseCn.
            If cn IsNot Nothing Then Return False
            cn = New SqlConnection(ConnectionString())
            cn.Open()
            ts = cn.BeginTransaction()
            cmd = cn.CreateCommand()
            cmd.Transaction = ts
            Return True
        End Function

        Public Shared Sub CloseCn(ByRef cn As SqlConnection)
            If cn Is Nothing Then Return
            cn.Close()
            cn.Dispose()
            ' Clearing the caller's variable makes a second CloseCn do nothing, and it lets
            ' CheckConnection open a fresh connection next time.
            cn = Nothing
        End Sub

        Public Shared Function GetSqlParameter(ByVal parName As String, ByVal parValue As Object, ByVal parType As SqlDbType) As SqlParameter
            Dim p As New SqlParameter(parName, parType)
            ' Nothing becomes DBNull.Value, because a parameter whose Value is Nothing is not sent
            ' to the server at all.
            p.Value = If(parValue Is Nothing, DBNull.Value, parValue)
            Return p
        End Function

        Public Shared Function GetDBExec(ByVal parSql As String, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            Return GetDBExec(parSql, New DBBaseTool.ParameterCollection, parSqlCn, parSqlTrans)
        End Function

        ''' <summary>Runs the SQL with the parameters, on the given connection and transaction or on a connection of its own.</summary>
        Public Shared Function GetDBExec(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            ' The transaction's connection wins over parSqlCn, so the command and its transaction
            ' share one connection. With neither, the call opens its own connection, runs outside
            ' any transaction and closes it in Finally, even when the SQL throws.
            Dim cn As SqlConnection = If(parSqlTrans IsNot Nothing, parSqlTrans.Connection, parSqlCn)
            Dim own As Boolean = cn Is Nothing
            If own Then cn = New SqlConnection(ConnectionString())
            ' A caller's connection that is still closed is opened here and left open for the
            ' caller.
            If cn.State <> ConnectionState.Open Then cn.Open()
            Try
                Using cmd As New SqlCommand(parSql, cn, parSqlTrans)
                    If parParams IsNot Nothing Then cmd.Parameters.AddRange(parParams.ToArray())
                    Return cmd.ExecuteNonQuery()
                End Using
            Finally
                If own Then cn.Close()
            End Try
        End Function
    End Class

    Public Class DBCreateTempDT
        ''' <summary>A new work table name: the prefix and the time to the millisecond.</summary>
        Public Shared Function GetTempTableNameByDateTime(ByVal parPrefix As String) As String
            ' The name is the prefix followed by 17 digits, from the year down to the millisecond.
            ' Two calls in the same millisecond return the same name.
            Return parPrefix & Format(Now, "yyyyMMddHHmmssfff")
        End Function

        Public Shared Sub DropSqlTempTable(ByVal parTableName As String, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            ' The name goes into the statement as written, so it must already be a usable table
            ' name. With a connection or a transaction, the drop is part of the caller's work.
            DBSQLTool.GetDBExec("Drop Table " & parTableName, parSqlCn, parSqlTrans)
        End Sub
    End Class

End Namespace
