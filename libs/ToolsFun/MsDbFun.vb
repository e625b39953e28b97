Namespace ToolsFun

    Public Class MsDbFun
        Public Shared Function NewConn(Optional ByVal parConnStr As String = Nothing, Optional ByVal parOpen As Object = Nothing) As SqlConnection
            ' The connection comes back unopened. A given connection string replaces the one from
            ' DBSQLTool.
            Return New SqlConnection(If(parConnStr, MyDBTools.DBSQLTool.ConnectionString()))
        End Function

        ''' <summary>The rows of the command; parMaxRows -1 takes them all.</summary>
        Public Shared Function GetDbTable(ByVal parCmd As SqlCommand, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing, Optional ByVal parMaxRows As Integer = -1) As DataTable
            ' A given connection or transaction replaces the command's own. With no connection at
            ' all, a new unopened one is used, and the data adapter opens a closed connection for
            ' the fill and closes it again.
            If parSqlCn IsNot Nothing Then parCmd.Connection = parSqlCn
            If parSqlTrans IsNot Nothing Then parCmd.Transaction = parSqlTrans
            If parCmd.Connection Is Nothing Then parCmd.Connection = NewConn()
            Dim dt As New DataTable
            Using da As New SqlDataAdapter(parCmd)
                ' A negative parMaxRows fills every row. Otherwise at most parMaxRows rows are
                ' filled, starting from the first.
                If parMaxRows >= 0 Then da.Fill(0, parMaxRows, dt) Else da.Fill(dt)
            End Using
            Return dt
        End Function

        Public Shared Function GetDbTable(ByVal parSql As String, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing, Optional ByVal parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, Optional ByVal parMaxRows As Integer = -1) As DataTable
            ' The SQL and its parameters are wrapped in a new command that has no connection yet.
            ' The overload above supplies one.
            Dim cmd As New SqlCommand(parSql)
            If parParams IsNot Nothing Then cmd.Parameters.AddRange(parParams.ToArray())
            Return GetDbTable(cmd, parSqlCn, parSqlTrans, parMaxRows)
        End Function
    End Class

End Namespace
