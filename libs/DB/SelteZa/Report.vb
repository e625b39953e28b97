Imports System.Text
Imports System.Globalization
Imports MyDBTools
Imports ToolsFun

Namespace DB.SelteZa.DAT

    ''' <summary>The printed rows of the working tables of reports 6 and 7.</summary>
    Friend NotInheritable Class RptFinalSql
        ''' <summary>Adds the condition and its parameter (the trimmed text put into parPattern) when the text is not empty.</summary>
        Private Shared Sub AddFilter(ByVal parSql As StringBuilder, ByVal parParams As DBBaseTool.ParameterCollection, ByVal parText As String,
                                     ByVal parCondition As String, ByVal parName As String, Optional ByVal parPattern As String = "{0}")
            Dim s As String = Trim(parText & "")
            If s = "" Then Return
            parSql.AppendLine(" And " & parCondition)
            parParams.Add(DBSQLTool.GetSqlParameter(parName, String.Format(parPattern, s), SqlDbType.VarChar))
        End Sub

        Private Shared Sub AddDate(ByVal parSql As StringBuilder, ByVal parParams As DBBaseTool.ParameterCollection, ByVal parText As String,
                                   ByVal parCondition As String, ByVal parName As String, ByVal parAddDays As Integer)
            Dim s As String = WebDateFun.StrToDate(parText, 0)
            If s = "" Then Return
            parSql.AppendLine(" And " & parCondition)
            parParams.Add(DBSQLTool.GetSqlParameter(parName, Date.Parse(s, CultureInfo.InvariantCulture).AddDays(parAddDays), SqlDbType.DateTime))
        End Sub

        ''' <summary>
        ''' The year's rows of parTable matching the arguments (an empty one does not filter), numbered 1.. in prjCaseNo order in
        ''' DataNo, followed by parSelectField (", *" when empty). parDateCol is the row's accounting date; budget unit is the case's
        ''' (actMain) or else the row's work unit; parExtra is a further condition.
        ''' </summary>
        Public Shared Function GetRowsDT(ByVal parTable As String, ByVal parSelectField As String, ByVal parDateCol As String, ByVal parYear As Integer,
                                         ByVal parBDate As String, ByVal parEDate As String, ByVal parCodeVer As Integer, ByVal parBgtUnitNo As String,
                                         ByVal parWorkUnitNo As String, ByVal parPlanCode As String, ByVal parOulCode As String, ByVal parWorkUserNo As String,
                                         ByVal parAcmWordNum As String, ByVal parPayName As String, ByVal parPassFlag As String, ByVal parExtra As String,
                                         ByVal parMaxRows As Integer, ByVal parSqlCn As SqlConnection) As DataTable
            Dim sb As New StringBuilder
            Dim sp As New DBBaseTool.ParameterCollection
            If Trim(parSelectField & "") = "" Then parSelectField = ", *"
            sb.AppendLine(" Select ROW_NUMBER() OVER (ORDER BY E.prjCaseNo) As DataNo " & parSelectField)
            sb.AppendLine(" From " & parTable & " E Where E.prjYear=@parYear")
            sp.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.SmallInt))
            AddDate(sb, sp, parBDate, "(E." & parDateCol & " Is Null Or E." & parDateCol & ">=@parBDate)", "@parBDate", 0)
            AddDate(sb, sp, parEDate, "(E." & parDateCol & " Is Null Or E." & parDateCol & "<@parEDate)", "@parEDate", 1)
            If parCodeVer > 0 Then
                sb.AppendLine(" And E.acvOutlayYear=@parCodeVer")
                sp.Add(DBSQLTool.GetSqlParameter("@parCodeVer", parCodeVer, SqlDbType.SmallInt))
            End If
            AddFilter(sb, sp, parBgtUnitNo, "COALESCE((Select NullIF(M.acmBgtUnitNo,'') From actMain M Where M.acmYear=E.prjYear And M.acmNo=E.acmNo), E.acmWorkUnitNo)=@parBgtUnitNo", "@parBgtUnitNo")
            AddFilter(sb, sp, parWorkUnitNo, "E.acmWorkUnitNo=@parWorkUnitNo", "@parWorkUnitNo")
            AddFilter(sb, sp, parPlanCode, "E.acvPlanCode Like @parPlanCode", "@parPlanCode", "{0}%")
            AddFilter(sb, sp, parOulCode, "E.acvOutlayCode Like @parOulCode", "@parOulCode", "{0}%")
            AddFilter(sb, sp, parWorkUserNo, "E.acmWorkUserNo Like @parWorkUserNo", "@parWorkUserNo", "%{0}%")
            AddFilter(sb, sp, parAcmWordNum, "E.acmWordNum=@parAcmWordNum", "@parAcmWordNum")
            AddFilter(sb, sp, parPayName, "E.PayName Like @parPayName", "@parPayName", "%{0}%")
            AddFilter(sb, sp, parPassFlag, "COALESCE(E.PassFlag,'0')=@parPassFlag", "@parPassFlag")
            sb.AppendLine(parExtra)
            sb.AppendLine(" Order By DataNo")
            Return MsDbFun.GetDbTable(sb.ToString, parSqlCn, Nothing, sp, parMaxRows)
        End Function
    End Class

    Public Class Report6
        ''' <summary>
        ''' The year's rows of ficEntrustDataFinal to print (DataNo, then parSelectField: ", * " gives every column, attachMemo
        ''' among them), filtered by accounting date (parBDate to parEDate, ROC or western), outlay code version, budget and work
        ''' unit, plan and outlay code prefixes, handler, 案號, payee and pass flag ("" all, "1" passed, "0" not). The parUnused
        ''' arguments are slots of the callers' argument list the report does not use.
        ''' </summary>
        Public Shared Function ShowRpt06(ByVal parUnused1 As Object, ByVal parEDate As String, ByVal parBDate As String, ByVal parYear As Integer,
                                         ByVal parUnused5 As Object, ByVal parCodeVer As Integer, ByVal parUnused7 As Object, ByVal parUnused8 As Object,
                                         ByVal parBgtUnitNo As String, ByVal parWorkUnitNo As String, ByVal parUnused11 As Object, ByVal parPlanCode As String,
                                         ByVal parOulCode As String, ByVal parWorkUserNo As String, ByVal parUnused15 As Object, ByVal parUnused16 As Object,
                                         ByVal parAcmWordNum As String, ByVal parUnused18 As Object, ByVal parUnused19 As Object, ByVal parUnused20 As Object,
                                         ByVal parUnused21 As Object, ByVal parUnused22 As Object, ByVal parSelectField As String, ByVal parUnused24 As Object,
                                         ByVal parUnused25 As Object, ByVal parUnused26 As Object, ByVal parMaxRows As Integer, ByVal parUnused28 As Object,
                                         ByVal parPayName As String, ByVal parPassFlag As String, ByVal parSqlCn As SqlConnection) As DataTable
            Return RptFinalSql.GetRowsDT("ficEntrustDataFinal", parSelectField, "acpMarkDate", parYear, parBDate, parEDate, parCodeVer, parBgtUnitNo,
                                         parWorkUnitNo, parPlanCode, parOulCode, parWorkUserNo, parAcmWordNum, parPayName, parPassFlag, "", parMaxRows, parSqlCn)
        End Function
    End Class

    Public Class Report7
        ''' <summary>
        ''' The year's rows of ficSubsidyDataFinal to print (DataNo and every column), filtered as Report6.ShowRpt06 (accounting
        ''' date markdate) and by money kind ("" all, "1" 已撥: PayMoney > 0, "2" 保留: KeepMoney > 0).
        ''' </summary>
        Public Function ShowRpt07(ByVal parYear As Integer, ByVal parBDate As String, ByVal parEDate As String, ByVal parOulCode As String,
                                  ByVal parCodeVer As Integer, ByVal parAcmWordNum As String, ByVal parBgtUnitNo As String, ByVal parWorkUnitNo As String,
                                  ByVal parPlanCode As String, ByVal parMoneyKind As String, ByVal parPayName As String, ByVal parPassFlag As String,
                                  ByVal parWorkUserNo As String) As DataTable
            Dim strExtra As String = ""
            Select Case parMoneyKind
                Case "1"
                    strExtra = " And E.PayMoney > 0"
                Case "2"
                    strExtra = " And E.KeepMoney > 0"
            End Select
            Return RptFinalSql.GetRowsDT("ficSubsidyDataFinal", Nothing, "markdate", parYear, parBDate, parEDate, parCodeVer, parBgtUnitNo,
                                         parWorkUnitNo, parPlanCode, parOulCode, parWorkUserNo, parAcmWordNum, parPayName, parPassFlag, strExtra, -1, Nothing)
        End Function
    End Class

End Namespace
