Imports System.Configuration
Imports MyDBTools
Imports ToolsFun

Namespace DB.LSBAct.DAT

    ''' <summary>
    ''' Guards pages against requests that carry no signed-in user name.
    ''' </summary>
    Public Class BasicData
        ''' <summary>Sends a request with no signed-in user to the sign-in page, which returns to this page.</summary>
        Public Shared Sub CheckSession(ByVal parPage As Page, ByVal parUserName As Object, Optional ByVal parMode As Integer = 1)
            ' Appending "" turns Nothing or DBNull into "", so a missing session value counts as
            ' not signed in, while any non-empty value returns at once without redirecting.
            If parUserName & "" <> "" Then Return
            ' The sign-in address comes from the LoginUrl app setting, and ReturnUrl carries the
            ' URL-encoded raw URL (path and query) so the user comes back to the same request.
            ' Passing True ends the response, so nothing more of the page runs.
            parPage.Response.Redirect(ConfigurationManager.AppSettings("LoginUrl") & "?ReturnUrl=" & HttpUtility.UrlEncode(parPage.Request.RawUrl), True)
        End Sub
    End Class

    ''' <summary>
    ''' Lookup lists of plan and outlay codes for selection lists.
    ''' </summary>
    Public Class BaseCodeDT
        ''' <summary>The plans of the code version parYear in use on parDateStr: Code "version:plan code", Name "plan code plan name".</summary>
        Public Shared Function GetDepPlanDT(ByVal parDepCode As String, ByVal parYear As Integer, ByVal parTeamKind As String, ByVal parOutlayCode As String, ByVal parDateStr As String,
                                            ByVal parLevel As Integer, ByVal parJoinCodeFlag As String, ByVal parFullNameFlag As Boolean, ByVal parGetFlag As Integer,
                                            ByVal parSelectField As String, ByVal parFilter As String, ByVal parFlag1 As Boolean, ByVal parFlag2 As Boolean) As DataTable
            Dim sp As New DBBaseTool.ParameterCollection
            sp.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.SmallInt))
            ' The date text goes through the same conversion WDateToCDate uses, and the query
            ' compares against it as a DateTime.
            sp.Add(DBSQLTool.GetSqlParameter("@parDate", WebDateFun.StrToDate(parDateStr, 1), SqlDbType.DateTime))
            ' A plan is listed when it belongs to version parYear and was created on or before the
            ' date, where no creation date counts as always existing. It must also either not be
            ' stopped ('Y') or be stopped only after that date.
            Dim src As DataTable = MsDbFun.GetDbTable("Select codCodeVer, plnPlanCode, plnPlanName From codPlanCode Where codCodeVer=@parYear" &
                " And (plnCreateDate Is Null Or plnCreateDate<=@parDate) And (IsNull(plnStopFlag,'')<>'Y' Or plnStopDate>@parDate) Order By plnPlanCode", , , sp)
            Dim dt As New DataTable
            dt.Columns.Add("Code")
            dt.Columns.Add("Name")
            For Each row As DataRow In src.Rows
                ' parJoinCodeFlag is the separator between version and plan code. Version 115,
                ' separator ":" and plan A01 named Admin give Code "115:A01" and Name "A01 Admin".
                dt.Rows.Add(row("codCodeVer") & parJoinCodeFlag & row("plnPlanCode"), row("plnPlanCode") & " " & row("plnPlanName"))
            Next
            Return dt
        End Function

        ''' <summary>The outlay codes of version parYear (all versions for 0) that the accounting rows use with the plan parPlanCode, when one is given.</summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal parSelectField As String, ByVal parYear As Integer, ByVal parDepCode As String, ByVal parPlanCode As String,
                                                  ByVal parOutlayCode As String, ByVal parDate As Object, ByVal parLevel As Object, ByVal parJoinCodeFlag As String,
                                                  ByVal parDistinct As Boolean, ByVal parOrder As String, ByVal parFilter As String, ByVal parSqlCn As SqlConnection) As DataTable
            Dim sp As New DBBaseTool.ParameterCollection
            ' parSelectField goes into the query exactly as given and must yield a column named
            ' Code, which the final Order By sorts on.
            Dim strSql As String = "Select " & parSelectField & " From codOutlayCode A Where 1=1 "
            ' parYear 0 or below adds no version condition, so outlay codes of every version are
            ' returned.
            If parYear > 0 Then
                strSql &= " And A.codCodeVer=@parYear "
                sp.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.SmallInt))
            End If
            If parPlanCode <> "" Then
                ' A plan matches only through an actVisa row with the same version and outlay code
                ' as the outlay code row.
                strSql &= " And Exists (Select 1 From actVisa V Where V.acvOutlayYear=A.codCodeVer And V.acvOutlayCode=A.oulOutlayCode And V.acvPlanCode Like @parPlanCode) "
                ' The plan code is a prefix: "A0" becomes the pattern "A0%".
                sp.Add(DBSQLTool.GetSqlParameter("@parPlanCode", parPlanCode & "%", SqlDbType.VarChar))
            End If
            ' parFilter is added after the conditions, so it has to begin with its own And.
            Return MsDbFun.GetDbTable(strSql & parFilter & " Order By Code", parSqlCn, , sp)
        End Function
    End Class

End Namespace

Namespace DB.BasicData.DAT

    ''' <summary>
    ''' Unit lookup list read from codUnit.
    ''' </summary>
    Public Class BasicDataDT
        ''' <summary>The units (Code, Name); only the unit parDepCode when one is given.</summary>
        Public Shared Function GetDepDT(ByVal parBgtDepCode As String, ByVal parDepCode As String, ByVal parDepKind As String, ByVal parFilter As String,
                                        ByVal parLevel As Integer, ByVal parAllFlag As Boolean, ByVal parOrder As String, ByVal parSqlCn As SqlConnection) As DataTable
            Dim sp As New DBBaseTool.ParameterCollection
            Dim strSql As String = "Select untUnitNo As Code, untUnitName As Name From codUnit"
            ' An empty parDepCode lists every unit, in unit-number order.
            If parDepCode <> "" Then
                strSql &= " Where untUnitNo=@parDepCode"
                sp.Add(DBSQLTool.GetSqlParameter("@parDepCode", parDepCode, SqlDbType.VarChar))
            End If
            Return MsDbFun.GetDbTable(strSql & " Order By untUnitNo", parSqlCn, , sp)
        End Function
    End Class

End Namespace

Namespace DB.SystemData.DAT

    ''' <summary>
    ''' Menu rights of the signed-in account.
    ''' </summary>
    Public Class SysDataDT
        ''' <summary>PK_MnuNo and mnuMode of the menu, when the signed-in account has a right to it; an empty list when not.</summary>
        Public Shared Function GetMenuModeDT(ByVal parMenuID As String, ByVal parSqlCn As SqlConnection) As SortedList
            Dim sl As New SortedList
            Dim sp As New DBBaseTool.ParameterCollection
            ' Val reads the leading number of the text, so "12abc" gives 12, and text with no
            ' leading digits gives 0.
            sp.Add(DBSQLTool.GetSqlParameter("@parMnuNo", CInt(Val(parMenuID)), SqlDbType.Int))
            ' The account comes from the session. Appending "" gives "" rather than Nothing when
            ' no one is signed in.
            sp.Add(DBSQLTool.GetSqlParameter("@parAccount", HttpContext.Current.Session("Login_UserName") & "", SqlDbType.VarChar))
            ' The join with sysUserMenu keeps the menu row only when the account is granted that
            ' menu, which is what makes the list empty for accounts without the right.
            Dim dt As DataTable = MsDbFun.GetDbTable("Select M.PK_MnuNo, M.mnuMode From sysMenu M Join sysUserMenu U On U.PK_MnuNo=M.PK_MnuNo" &
                " Where M.PK_MnuNo=@parMnuNo And U.usrAccount=@parAccount", parSqlCn, , sp)
            ' Only the first row is read. Callers tell "no right" apart by the list having no
            ' keys.
            If dt.Rows.Count > 0 Then
                sl("PK_MnuNo") = dt.Rows(0)("PK_MnuNo")
                sl("mnuMode") = dt.Rows(0)("mnuMode")
            End If
            Return sl
        End Function
    End Class

End Namespace
