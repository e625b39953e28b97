Imports System.Text
Imports System.Globalization
Imports MyDBTools
Imports ToolsFun

Namespace DB.DALRIVIKFun5.DAT

    ''' <summary>The SQL the aggregation of reports 6 and 7 shares: the accounting rows (actPay P, its visa line V, its case M) and the report notes.</summary>
    Friend NotInheritable Class RptActSql
        ''' <summary>
        ''' Numbers the selected rows 1.. by 動支編號 and then by the same fields ActKeys joins, so case
        ''' numbers follow 動支編號 order. Reports 6 and 7 use it for both prjCaseNo and prjCaseNum.
        ''' </summary>
        Public Const CaseOrder As String = "ROW_NUMBER() OVER (ORDER BY M.acmWordNum, P.acmNo, P.acmNo1, P.acmNo2, P.acpPayNo)"
        ''' <summary>
        ''' Key text of one pay row: year 115, case 23, sub numbers 1 and 0 and pay 2 give
        ''' "115:23:1:0:2".
        ''' </summary>
        Public Const ActKeys As String = "CONCAT(P.acmYear, ':', P.acmNo, ':', P.acmNo1, ':', P.acmNo2, ':', P.acpPayNo)"

        ''' <summary>Null columns of the names (comma-separated) for the answers accounting data do not hold.</summary>
        Public Shared Function NullCols(ByVal parNames As String) As String
            ' Each name gets its own typed null column. "a,b" becomes "Cast(Null As varchar(2000))
            ' As a, Cast(Null As varchar(2000)) As b", so Select Into creates varchar columns even
            ' though accounting data gives them no value.
            Return "Cast(Null As varchar(2000)) As " & parNames.Replace(",", ", Cast(Null As varchar(2000)) As ")
        End Function

        ''' <summary>From and Where of the year's accounting rows whose outlay code starts with parOulCode and whose date lies from parBDate to parEDate.</summary>
        Public Shared Function FromWhere(ByVal parYear As Integer, ByVal parBDate As String, ByVal parEDate As String, ByVal parOulSet As Integer, ByVal parPlanCode As String,
                                         ByVal parOulCode As String, ByVal parJoin As String, ByVal parParams As DBBaseTool.ParameterCollection) As String
            Dim sb As New StringBuilder
            Dim s As String
            sb.AppendLine(" From actPay P")
            sb.AppendLine(" Join actVisa V On V.acmYear=P.acmYear And V.acmNo=P.acmNo And V.acmNo1=P.acmNo1 And V.acmNo2=P.acmNo2")
            sb.AppendLine(" Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo")
            ' Plan and unit are left joins, so a row without a known plan or unit stays in and
            ' only its name is null.
            sb.AppendLine(" Left Join codPlanCode C On C.codCodeVer=V.acvOutlayYear And C.plnPlanCode=V.acvPlanCode")
            sb.AppendLine(" Left Join codUnit U On U.untUnitNo=M.acmWorkUnitNo")
            ' parJoin goes after the fixed joins and before Where; "" adds nothing.
            sb.AppendLine(parJoin)
            ' The outlay code is always filtered as a prefix. An empty parOulCode gives the
            ' pattern "%", which matches every non-null code.
            sb.AppendLine(" Where P.acmYear=@parYear And V.acvOutlayCode Like @parOulCode")
            ' The parameters go into the caller's collection, so that same collection must be
            ' passed to the statement that runs this text.
            parParams.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.SmallInt))
            parParams.Add(DBSQLTool.GetSqlParameter("@parOulCode", parOulCode & "%", SqlDbType.VarChar))
            ' parOulSet 0 or less keeps every code version.
            If parOulSet > 0 Then
                sb.AppendLine(" And V.acvOutlayYear=@parOulSet")
                parParams.Add(DBSQLTool.GetSqlParameter("@parOulSet", parOulSet, SqlDbType.SmallInt))
            End If
            ' An empty or Nothing parPlanCode adds no plan condition, since VB compares Nothing as
            ' equal to "".
            If parPlanCode <> "" Then
                sb.AppendLine(" And V.acvPlanCode Like @parPlanCode")
                parParams.Add(DBSQLTool.GetSqlParameter("@parPlanCode", parPlanCode & "%", SqlDbType.VarChar))
            End If
            ' A begin date that does not convert gives "" and leaves the range open at that end. A
            ' begin date that does convert is inclusive.
            s = WebDateFun.StrToDate(parBDate, 0)
            If s <> "" Then
                sb.AppendLine(" And P.acpMarkDate>=@parBDate")
                parParams.Add(DBSQLTool.GetSqlParameter("@parBDate", Date.Parse(s, CultureInfo.InvariantCulture), SqlDbType.DateTime))
            End If
            s = WebDateFun.StrToDate(parEDate, 0)
            If s <> "" Then
                sb.AppendLine(" And P.acpMarkDate<@parEDate")
                ' The end bound is the following day and is exclusive, so every time on the end
                ' day counts: end day D gives acpMarkDate before midnight starting day D+1.
                parParams.Add(DBSQLTool.GetSqlParameter("@parEDate", Date.Parse(s, CultureInfo.InvariantCulture).AddDays(1), SqlDbType.DateTime))
            End If
            Return sb.ToString
        End Function

        ''' <summary>Runs the select into the new table parToTable and returns parSelectField (", * " or a column list) of its rows.</summary>
        Public Shared Function IntoTable(ByVal parSelect As String, ByVal parFromWhere As String, ByVal parParams As DBBaseTool.ParameterCollection,
                                         ByVal parToTable As String, ByVal parSelectField As String, ByVal parMaxRows As Integer, ByVal parSqlCn As SqlConnection) As DataTable
            Dim strField As String = Trim(parSelectField & "")
            ' A leading comma is dropped so the list fits after Select: ", a, b" becomes "a, b",
            ' ", *" becomes "*", and an empty list becomes "*".
            If strField.StartsWith(",") Then strField = Mid(strField, 2)
            If Trim(strField) = "" Then strField = "*"
            ' Select Into creates parToTable, so that table must not exist yet; the rows are then
            ' read back from it.
            DBSQLTool.GetDBExec(parSelect & " Into " & parToTable & parFromWhere, parParams, parSqlCn)
            ' The read is sorted by prjCaseNo, so the select must produce that column. parMaxRows
            ' goes to GetDbTable unchanged.
            Return MsDbFun.GetDbTable("Select " & strField & " From " & parToTable & " Order By prjCaseNo", parSqlCn, Nothing, Nothing, parMaxRows)
        End Function

        ''' <summary>Replaces the year's notes of report parRptFlag in codReportMemo by the memo notes the year's working rows cite.</summary>
        Public Shared Sub UpdateReportMemo(ByVal parRptFlag As String, ByVal parMemoTable As String, ByVal parRelTable As String, ByVal parDataTable As String, ByVal parYear As Integer)
            Dim sb As New StringBuilder
            Dim sp As New DBBaseTool.ParameterCollection
            ' The delete and the insert run as one batch, so the year's notes of the report are
            ' replaced rather than added to.
            sb.AppendLine(" Delete From codReportMemo Where rptYear=@parYear And rptFlag=@parRptFlag;")
            sb.AppendLine(" Insert Into codReportMemo (rptYear, rptFlag, memoNo, memoKeys, memoContent)")
            sb.AppendLine(" Select M.memoYear, @parRptFlag, M.memoNo, M.memoKeys, M.memoContent From " & parMemoTable & " M")
            ' A memo is copied when any relation row links it to a working row of the year. In
            ' lists each memo once, however many rows cite it.
            sb.AppendLine(" Where M.memoYear=@parYear And M.memoKeys In (Select R.MemoKeys From " & parRelTable & " R")
            ' Working rows are matched by the key text year:caseNo, e.g. prjYear 115 and prjCaseNo
            ' 7 give "115:7", which is the form PrjCaseKeys must hold.
            sb.AppendLine("   Join " & parDataTable & " D On R.PrjCaseKeys=CONCAT(D.prjYear, ':', D.prjCaseNo) Where D.prjYear=@parYear)")
            sp.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.SmallInt))
            sp.Add(DBSQLTool.GetSqlParameter("@parRptFlag", parRptFlag, SqlDbType.VarChar))
            DBSQLTool.GetDBExec(sb.ToString, sp)
        End Sub
    End Class

    ''' <summary>
    ''' Builds report 6's working table from accounting data and refreshes its report notes.
    ''' </summary>
    Public Class Report6
        ''' <summary>
        ''' Writes into the new table parToTable one row for each accounting row of the year whose outlay code starts with parOulCode
        ''' (of code version parOulSet and plan parPlanCode when given) dated from parBDate to parEDate, numbered in 動支編號 order,
        ''' with the columns the move to ficEntrustDataFinal reads, and returns them. The parUnused arguments are slots of the
        ''' callers' argument list the aggregation does not use.
        ''' </summary>
        Public Shared Function GetRpt06DT(ByVal parEDate As String, ByVal parBDate As String, ByVal parYear As Integer, ByVal parOulSet As Integer,
                                          ByVal parUnused5 As Object, ByVal parUnused6 As Object, ByVal parPlanCode As String, ByVal parOulCode As String,
                                          ByVal parUnused9 As Object, ByVal parSelectField As String, ByVal parUnused11 As Object, ByVal parUnused12 As Object,
                                          ByVal parUnused13 As Object, ByVal parMaxRows As Integer, ByVal parUnused15 As Object, ByVal parUnused16 As Object,
                                          ByVal parUnused17 As Object, ByVal parUnused18 As Object, ByVal parUnused19 As Object,
                                          ByVal parToTable As String, ByVal parSqlCn As SqlConnection) As DataTable
            Dim sb As New StringBuilder
            Dim sp As New DBBaseTool.ParameterCollection
            With sb
                .AppendLine(" Select M.acmYear As prjYear, " & RptActSql.CaseOrder & " As prjCaseNo, " & RptActSql.CaseOrder & " As prjCaseNum")
                .AppendLine("  , M.acmPayName As 廠商, M.acmMemo As 摘要, V.acvMoney As 決標金額, C.plnPlanName As 工作計畫")
                .AppendLine("  , P.acpRealPayMoney As 實支金額, P.acpPayableMoney As 應付金額, P.acpKeepMoney As 保留金額, P.acpTempPayMoney As 暫付金額")
                ' The contract dates are typed null dates so Select Into gives the columns date
                ' type, although accounting data holds no value for them.
                .AppendLine("  , M.acmProdCaseVDate, M.acmProdCaseEDate, Cast(Null As date) As ContractBDate, Cast(Null As date) As ContractEDate")
                .AppendLine("  , " & RptActSql.NullCols("gov_y,gov_n,auth_a,auth_s,auth_o,report_y,report_n,judge_y,judge_n,proc_s,proc_p,proc_o,check_y,check_n,memo1"))
                .AppendLine("  , M.acmWordNum As 動支編號, M.acmWordNum, M.acmWorkUnitNo, M.acmWorkUserNo, U.untUnitName As WorkDepName")
                .AppendLine("  , V.acvOutlayYear, V.acvOutlayCode, V.acvPlanCode, " & RptActSql.ActKeys & " As actKeys")
                .AppendLine("  , M.acmBgtYear, P.acmNo, P.acmNo1, P.acmNo2, P.acpPayNo, V.acvAdjustMoney, P.acpMarkDate")
                ' VisaMoneyLeft is the running balance of the visa line: money plus adjustment,
                ' less the real and temporary pays of that line up to and including this pay
                ' number, with nulls as 0. Money 1000 and adjustment 200, with pay 1 real 300 and
                ' pay 2 temporary 100, give 900 on pay 1 and 800 on pay 2.
                .AppendLine("  , COALESCE(V.acvMoney,0) + COALESCE(V.acvAdjustMoney,0) - (Select COALESCE(Sum(COALESCE(Q.acpRealPayMoney,0) + COALESCE(Q.acpTempPayMoney,0)),0)")
                .AppendLine("      From actPay Q Where Q.acmYear=P.acmYear And Q.acmNo=P.acmNo And Q.acmNo1=P.acmNo1 And Q.acmNo2=P.acmNo2 And Q.acpPayNo<=P.acpPayNo) As VisaMoneyLeft")
            End With
            ' FromWhere runs before IntoTable and fills sp with the parameters the select needs.
            Return RptActSql.IntoTable(sb.ToString, RptActSql.FromWhere(parYear, parBDate, parEDate, parOulSet, parPlanCode, parOulCode, "", sp),
                                       sp, parToTable, parSelectField, parMaxRows, parSqlCn)
        End Function

        ''' <summary>The year's memo notes of report 6.</summary>
        Public Shared Function GetAllMemoDT(ByVal parYear As Integer) As DataTable
            ' All of the year's notes, with no number or filter.
            Return DB.CDCFun5.DAT.DAL.ficEntrustMemo.GetSelectDT(parYear)
        End Function

        ''' <summary>
        ''' Run after ficEntrustDataFinal and RelEntrustMemoFinal hold the year's rows, since the
        ''' copy reads both.
        ''' </summary>
        Public Shared Sub UpdateCodReportMemo(ByVal parYear As Integer)
            RptActSql.UpdateReportMemo("6", "ficEntrustMemo", "RelEntrustMemoFinal", "ficEntrustDataFinal", parYear)
        End Sub
    End Class

    ''' <summary>
    ''' LoadDataSetRpt07 is an instance method, unlike the shared ones, so callers need a Report7
    ''' object.
    ''' </summary>
    Public Class Report7
        ''' <summary>
        ''' As Report6.GetRpt06DT for the subsidies: the columns the move to ficSubsidyDataFinal reads. The parUnused arguments are
        ''' slots of the callers' argument list the aggregation does not use.
        ''' </summary>
        Public Function LoadDataSetRpt07(ByVal parYear As Integer, ByVal parBDate As String, ByVal parEDate As String, ByVal parOulCode As String, ByVal parOulSet As Integer,
                                         ByVal parUnused6 As Object, ByVal parUnused7 As Object, ByVal parUnused8 As Object, ByVal parUnused9 As Object,
                                         ByVal parUnused10 As Object, ByVal parUnused11 As Object, ByVal parUnused12 As Object, ByVal parUnused13 As Object,
                                         ByVal parToTable As String, ByVal parSqlCn As SqlConnection) As DataTable
            Dim sb As New StringBuilder
            Dim sp As New DBBaseTool.ParameterCollection
            With sb
                .AppendLine(" Select M.acmYear As prjYear, " & RptActSql.CaseOrder & " As prjCaseNo, " & RptActSql.CaseOrder & " As prjCaseNum")
                .AppendLine("  , S.subName As OulName, M.acmPayName, M.acmMemo As 摘要, C.plnPlanName As 工作計畫")
                ' 已撥數 adds the real and temporary pays, with a null counting as 0.
                .AppendLine("  , COALESCE(P.acpRealPayMoney,0) + COALESCE(P.acpTempPayMoney,0) As 已撥數, P.acpKeepMoney As 保留金額")
                .AppendLine("  , P.acpReturnMoney As 繳回款, P.acpReturnDate As 繳回日期, P.acpMarkDate As markdate")
                .AppendLine("  , P.acpRealPayMoney As 實支金額, P.acpTempPayMoney As 暫付金額")
                .AppendLine("  , " & RptActSql.NullCols("subsidy_y,subsidy_n,finish_y,finish_n,bgt_y,bgt_n,unfinishmemo,check_y,check_n,memo1,subsidykind"))
                .AppendLine("  , M.acmWordNum As 動支編號, M.acmWordNum, M.acmWorkUnitNo, M.acmWorkUserNo, U.untUnitName As WorkDepName")
                .AppendLine("  , V.acvOutlayYear, V.acvOutlayCode, V.acvPlanCode, " & RptActSql.ActKeys & " As actKeys")
                .AppendLine("  , P.acmNo, P.acmNo1, P.acmNo2, P.acpPayNo, P.acpPayNo1, M.acmSubsidyCode, S.subCatName As SubCatName")
            End With
            ' Nothing as plan code adds no plan condition, Nothing as field list gives every
            ' column, and -1 goes to GetDbTable as the row limit. The extra join supplies
            ' codSubsidyCode for OulName and SubCatName.
            Return RptActSql.IntoTable(sb.ToString, RptActSql.FromWhere(parYear, parBDate, parEDate, parOulSet, Nothing, parOulCode,
                                       " Left Join codSubsidyCode S On S.subCode=M.acmSubsidyCode", sp), sp, parToTable, Nothing, -1, parSqlCn)
        End Function

        ''' <summary>The year's memo notes of report 7.</summary>
        Public Shared Function GetAllMemoDT(ByVal parYear As Integer) As DataTable
            ' All of the year's subsidy notes, with no number or filter.
            Return DAL.ficSubsidyMemo.GetSelectDT(parYear)
        End Function

        ''' <summary>
        ''' Same as Report6 but with flag "7" and the subsidy memo, relation and working tables, so
        ''' it too must run after those tables hold the year's rows.
        ''' </summary>
        Public Shared Sub UpdateCodReportMemo(ByVal parYear As Integer)
            RptActSql.UpdateReportMemo("7", "ficSubsidyMemo", "RelSubSidyMemoFinal", "ficSubsidyDataFinal", parYear)
        End Sub
    End Class

End Namespace
