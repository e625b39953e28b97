Imports MyDBTools
Imports ToolsFun

Namespace DB.CDCFun5.DAT

    ''' <summary>The report's 'V' mark and a ticked box.</summary>
    Public Class CDCFun5
        ''' <summary>
        ''' Only the exact text "V" counts as ticked; "v", " V" and Nothing give False.
        ''' </summary>
        Public Shared Function ConvetRptStringToBoolen(ByVal parStr As String) As Boolean
            Return parStr = "V"
        End Function

        ''' <summary>
        ''' Takes text, not a Boolean: "True", the text a Boolean True converts to, becomes "V".
        ''' "true", "1" or anything else gives "".
        ''' </summary>
        Public Shared Function ConvetBoolenToRptString(ByVal parStr As String) As String
            Return If(parStr = "True", "V", "")
        End Function
    End Class

End Namespace

Namespace DB.CDCFun5.DAT.DAL

    ''' <summary>
    ''' Reads the report-6 memo notes; its GetMemoDT also serves ficSubsidyMemo by table name.
    ''' </summary>
    Public Class ficEntrustMemo
        ''' <summary>The memo notes of the year (of number parMemoNo when it is not 0), narrowed by the SQL condition parFilter.</summary>
        Public Shared Function GetSelectDT(ByVal parYear As Integer, Optional ByVal parMemoNo As Integer = 0, Optional ByVal parOrder As String = Nothing, Optional ByVal parFilter As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
            ' Rows come back sorted by memo number.
            Return GetMemoDT("ficEntrustMemo", parYear, parMemoNo, parFilter, parSqlCn)
        End Function

        Friend Shared Function GetMemoDT(ByVal parTable As String, ByVal parYear As Integer, ByVal parMemoNo As Integer, ByVal parFilter As String, ByVal parSqlCn As SqlConnection) As DataTable
            Dim sp As New DBBaseTool.ParameterCollection
            sp.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.SmallInt))
            sp.Add(DBSQLTool.GetSqlParameter("@parMemoNo", parMemoNo, SqlDbType.Int))
            ' parMemoNo 0 makes (@parMemoNo=0 Or ...) true for every row of the year. parFilter
            ' lands before Order By, so it has to begin with And; Nothing adds nothing.
            Return MsDbFun.GetDbTable("Select * From " & parTable & " Where memoYear=@parYear And (@parMemoNo=0 Or memoNo=@parMemoNo) " & parFilter & " Order By memoNo", parSqlCn, , sp)
        End Function
    End Class

    ''' <summary>
    ''' Generic row insert for any table named by the DataTable's TableName, used for the memo
    ''' relation tables.
    ''' </summary>
    Public Class RelEntrustMemo
        ''' <summary>Writes the rows of the table into the table it names, in the caller's transaction.</summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByVal parDT As DataTable, Optional ByVal parDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType = MyAutoUpdateDBData.EnumClass.SqlDMLType.INSERT,
                                                Optional ByVal parCmd As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            Dim cols As New List(Of String)
            For Each col As DataColumn In parDT.Columns
                cols.Add(col.ColumnName)
            Next
            ' Column names become parameter names with an @par prefix. Columns PrjCaseKeys and
            ' MemoKeys in RelEntrustMemoFinal give "Insert Into RelEntrustMemoFinal (PrjCaseKeys,
            ' MemoKeys) Values (@parPrjCaseKeys, @parMemoKeys)". TableName must be set, as
            ' GetEmptyDT and the readers here set it.
            Dim strSql As String = "Insert Into " & parDT.TableName & " (" & String.Join(", ", cols) & ") Values (@par" & String.Join(", @par", cols) & ")"
            ' One insert statement is run per row, on the caller's connection and transaction, so
            ' a table with no rows runs nothing.
            For Each row As DataRow In parDT.Rows
                DBSQLTool.GetDBExec(strSql, MyAutoUpdateDBData.BaseFun.GetSQLParamsReady(row), parSqlCn, parSqlTrans)
            Next
        End Sub
    End Class

End Namespace

Namespace DB.CDCFun6.DAT.DataModule

    Public Class ficEntrustDataFinal
        ''' <summary>
        ''' Column names of ficEntrustDataFinal, so callers can index DataRow fields without literal
        ''' strings.
        ''' </summary>
        Public Class TableColName
            Public Const prjYear As String = "prjYear", prjCaseNo As String = "prjCaseNo", PayName As String = "PayName", acmMemo As String = "acmMemo"
            Public Const V2Money As String = "V2Money", NoV2MoneyFlag As String = "NoV2MoneyFlag", acvPlanCode As String = "acvPlanCode", acmWordNumFull As String = "acmWordNumFull"
            Public Const ContractDate As String = "ContractDate", ContractBDate As String = "ContractBDate", ContractEDate As String = "ContractEDate"
            Public Const NoContractDateFlag As String = "NoContractDateFlag", NoContractBDateFlag As String = "NoContractBDateFlag", NoContractEDateFlag As String = "NoContractEDateFlag"
            Public Const gov_y As String = "gov_y", gov_n As String = "gov_n", auth_a As String = "auth_a", auth_s As String = "auth_s", auth_o As String = "auth_o"
            Public Const report_y As String = "report_y", report_n As String = "report_n", judge_y As String = "judge_y", judge_n As String = "judge_n"
            Public Const proc_s As String = "proc_s", proc_p As String = "proc_p", proc_o As String = "proc_o", check_y As String = "check_y", check_n As String = "check_n", memo1 As String = "memo1"
            Public Const PassFlag As String = "PassFlag", PassDate As String = "PassDate", PassUser As String = "PassUser", ModifyUser As String = "ModifyUser", ModifyDTime As String = "ModifyDTime"
            Public Const attachFilesCode As String = "attachFilesCode"
        End Class
    End Class

    Public Class RelEntrustMemoFinal
        Public Class TableColName
            ''' <summary>
            ''' PrjCaseKeys holds a working row's year:caseNo and MemoKeys the memo's key, the pair
            ''' UpdateReportMemo matches on.
            ''' </summary>
            Public Const PrjCaseKeys As String = "PrjCaseKeys", MemoKeys As String = "MemoKeys"
        End Class
    End Class

End Namespace

Namespace DB.CDCFun6.DAT.DAL

    ''' <summary>
    ''' Readers of the working tables. Its Friend helpers also serve the subsidy and relation
    ''' tables, chosen by table name.
    ''' </summary>
    Public Class FicEntrustDataFinal
        Public Shared Function GetSelectDT(ByVal parPrjYear As Integer, ByVal parPrjCaseNo As Integer) As DataTable
            Return GetCaseDT("ficEntrustDataFinal", parPrjYear, parPrjCaseNo)
        End Function

        Public Shared Function GetEmptyDT() As DataTable
            Return GetEmptyTable("ficEntrustDataFinal")
        End Function

        ''' <summary>The working row of that year and case number.</summary>
        Friend Shared Function GetCaseDT(ByVal parTable As String, ByVal parPrjYear As Integer, ByVal parPrjCaseNo As Integer) As DataTable
            Dim sp As New DBBaseTool.ParameterCollection
            sp.Add(DBSQLTool.GetSqlParameter("@parPrjYear", parPrjYear, SqlDbType.SmallInt))
            sp.Add(DBSQLTool.GetSqlParameter("@parPrjCaseNo", parPrjCaseNo, SqlDbType.Int))
            ' prjYear and prjCaseNo pick out one case, so the result holds that row or none.
            Dim dt As DataTable = MsDbFun.GetDbTable("Select * From " & parTable & " Where prjYear=@parPrjYear And prjCaseNo=@parPrjCaseNo", , , sp)
            ' The table name is set so the rows can be written back by name, as
            ' RelEntrustMemo.AutoUpdateDataToDBSrv does.
            dt.TableName = parTable
            Return dt
        End Function

        ''' <summary>A table with the name and the columns of the database table, and no rows.</summary>
        Friend Shared Function GetEmptyTable(ByVal parTable As String) As DataTable
            ' Where 1=0 returns no rows but the full column set, a template for new rows.
            Dim dt As DataTable = MsDbFun.GetDbTable("Select * From " & parTable & " Where 1=0")
            dt.TableName = parTable
            Return dt
        End Function

        ''' <summary>The memo relations of one working row.</summary>
        Friend Shared Function GetRelMemoDT(ByVal parTable As String, ByVal parPrjCaseKeys As String) As DataTable
            Dim sp As New DBBaseTool.ParameterCollection
            sp.Add(DBSQLTool.GetSqlParameter("@parPrjCaseKeys", parPrjCaseKeys, SqlDbType.VarChar))
            ' All relation rows of one working row, keyed by year:caseNo and sorted by MemoKeys.
            Dim dt As DataTable = MsDbFun.GetDbTable("Select * From " & parTable & " Where PrjCaseKeys=@parPrjCaseKeys Order By MemoKeys", , , sp)
            dt.TableName = parTable
            Return dt
        End Function
    End Class

    Public Class RelEntrustMemoFinal
        Public Shared Function GetSelectDT(ByVal parPrjCaseKeys As String) As DataTable
            ' Relation rows of one report-6 working row.
            Return FicEntrustDataFinal.GetRelMemoDT("RelEntrustMemoFinal", parPrjCaseKeys)
        End Function

        Public Shared Function GetEmptyDT() As DataTable
            ' Empty relation table, named so it can be inserted through AutoUpdateDataToDBSrv.
            Return FicEntrustDataFinal.GetEmptyTable("RelEntrustMemoFinal")
        End Function
    End Class

End Namespace

Namespace DB.SelteZa.DAT.DAL

    Public Class FicSubsidyDataFinal
        ''' <summary>
        ''' Table name shared by the readers below and by RelActSubSidyDtl, which inherits it.
        ''' </summary>
        Public Const TableName As String = "ficSubsidyDataFinal"

        Public Class TableColName
            Public Const prjYear As String = "prjYear", prjCaseNo As String = "prjCaseNo", OulName As String = "OulName", PayName As String = "PayName", acmMemo As String = "acmMemo"
            Public Const acmWordNumFull As String = "acmWordNumFull", subsidy_y As String = "subsidy_y", subsidy_n As String = "subsidy_n", finish_y As String = "finish_y", finish_n As String = "finish_n"
            Public Const bgt_y As String = "bgt_y", bgt_n As String = "bgt_n", unfinishmemo As String = "unfinishmemo", markdate As String = "markdate", check_y As String = "check_y", check_n As String = "check_n"
            Public Const memo1 As String = "memo1", subsidykind As String = "subsidykind", ModifyDTime As String = "ModifyDTime", ModifyUser As String = "ModifyUser"
            Public Const PassFlag As String = "PassFlag", PassDate As String = "PassDate", PassUser As String = "PassUser", PassDTime As String = "PassDTime"
            Public Const attachFilesCode As String = "attachFilesCode", attachMemo As String = "attachMemo"
        End Class

        Public Shared Function GetSelectDT(ByVal parPrjYear As Integer, ByVal parPrjCaseNo As Integer) As DataTable
            ' Uses the same helper as the entrust table, so the row comes back in a table named
            ' ficSubsidyDataFinal.
            Return DB.CDCFun6.DAT.DAL.FicEntrustDataFinal.GetCaseDT(TableName, parPrjYear, parPrjCaseNo)
        End Function

        Public Shared Function GetEmptyDT() As DataTable
            Return DB.CDCFun6.DAT.DAL.FicEntrustDataFinal.GetEmptyTable(TableName)
        End Function
    End Class

    Public Class RelSubSidyMemoFinal
        Public Class TableColName
            Public Const PrjCaseKeys As String = "PrjCaseKeys", MemoKeys As String = "MemoKeys"
        End Class

        Public Shared Function GetSelectDT(ByVal parPrjCaseKeys As String) As DataTable
            ' Relation rows of one report-7 working row, through the shared helper.
            Return DB.CDCFun6.DAT.DAL.FicEntrustDataFinal.GetRelMemoDT("RelSubSidyMemoFinal", parPrjCaseKeys)
        End Function

        Public Shared Function GetEmptyDT() As DataTable
            ' Empty relation table, named so it can be inserted through AutoUpdateDataToDBSrv.
            Return DB.CDCFun6.DAT.DAL.FicEntrustDataFinal.GetEmptyTable("RelSubSidyMemoFinal")
        End Function
    End Class

    ''' <summary>The pass flag of a report-7 working row (its column names are those of the working table).</summary>
    Public Class RelActSubSidyDtl
        Inherits FicSubsidyDataFinal

        Public Shared Sub UpdatePassFlag(ByVal parActKeys As String, ByVal parPrjCaseKeys As String, ByVal parPassDTime As String, ByVal parPassUser As String, ByVal parPassFlag As String,
                                         ByVal parPassDate As String, ByVal parModifyDTime As String, ByVal par1 As Object, ByVal par2 As Object, ByVal par3 As Object, ByVal par4 As Object,
                                         ByVal parCmd As SqlCommand, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction)
            ' Hands over the inherited TableName, so the shared update writes ficSubsidyDataFinal
            ' instead of its default ficEntrustDataFinal.
            DB.DALRIVIKFun5.DAT.DAL.RelActEntrustDtl.UpdatePassFlag(parActKeys, parPrjCaseKeys, parPassDTime, parPassUser, parPassFlag, parPassDate, parModifyDTime, par1, par2, par3, par4, parCmd, parSqlCn, parSqlTrans, TableName)
        End Sub
    End Class

End Namespace

Namespace DB.DALRIVIKFun5.DAT

    ''' <summary>
    ''' Gives this namespace the 'V' conversions through inheritance.
    ''' </summary>
    Public Class DALRIVIKFun5
        Inherits DB.CDCFun5.DAT.CDCFun5
    End Class

End Namespace

Namespace DB.DALRIVIKFun5.DAT.DAL

    Public Class ficSubsidyMemo
        Public Shared Function GetSelectDT(ByVal parYear As Integer, Optional ByVal parMemoNo As Integer = 0, Optional ByVal parOrder As String = Nothing, Optional ByVal parFilter As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
            ' Same reader as ficEntrustMemo, pointed at ficSubsidyMemo.
            Return DB.CDCFun5.DAT.DAL.ficEntrustMemo.GetMemoDT("ficSubsidyMemo", parYear, parMemoNo, parFilter, parSqlCn)
        End Function
    End Class

    ''' <summary>
    ''' Exposes the generic row insert in this namespace.
    ''' </summary>
    Public Class RelEntrustMemo
        Inherits DB.CDCFun5.DAT.DAL.RelEntrustMemo
    End Class

    ''' <summary>
    ''' Exposes the report-7 pass-flag update in this namespace.
    ''' </summary>
    Public Class RelActSubSidyDtl
        Inherits DB.SelteZa.DAT.DAL.RelActSubSidyDtl
    End Class

    Public Class RelActEntrustDtl
        ''' <summary>Stores the pass flag, date, time and user on the working row prjYear:prjCaseNo, in the caller's transaction.</summary>
        Public Shared Sub UpdatePassFlag(ByVal parActKeys As String, ByVal parPrjCaseKeys As String, ByVal parPassDTime As String, ByVal parPassUser As String, ByVal parPassFlag As String,
                                         ByVal parPassDate As String, ByVal parModifyDTime As String, ByVal par1 As Object, ByVal par2 As Object, ByVal par3 As Object, ByVal par4 As Object,
                                         ByVal parCmd As SqlCommand, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction, Optional ByVal parTable As String = "ficEntrustDataFinal")
            ' parPrjCaseKeys is year:caseNo, so "115:7" updates prjYear 115 and prjCaseNo 7. A key
            ' without two numeric parts fails in the index or in CInt before any SQL runs.
            Dim keys() As String = parPrjCaseKeys.Split(":"c)
            Dim sp As New DBBaseTool.ParameterCollection
            sp.Add(DBSQLTool.GetSqlParameter("@parPassFlag", parPassFlag, SqlDbType.VarChar))
            sp.Add(DBSQLTool.GetSqlParameter("@parPassDate", parPassDate, SqlDbType.DateTime))
            sp.Add(DBSQLTool.GetSqlParameter("@parPassDTime", parPassDTime, SqlDbType.DateTime))
            sp.Add(DBSQLTool.GetSqlParameter("@parPassUser", parPassUser, SqlDbType.VarChar))
            sp.Add(DBSQLTool.GetSqlParameter("@parPrjYear", CInt(keys(0)), SqlDbType.SmallInt))
            sp.Add(DBSQLTool.GetSqlParameter("@parPrjCaseNo", CInt(keys(1)), SqlDbType.Int))
            ' Runs on the caller's connection and transaction, so it commits or rolls back with
            ' the caller's other writes. A key with no matching row changes nothing.
            DBSQLTool.GetDBExec("Update " & parTable & " Set PassFlag=@parPassFlag, PassDate=@parPassDate, PassDTime=@parPassDTime, PassUser=@parPassUser" &
                " Where prjYear=@parPrjYear And prjCaseNo=@parPrjCaseNo", sp, parSqlCn, parSqlTrans)
        End Sub
    End Class

End Namespace
