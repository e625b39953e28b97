' Runs a search page over two reports: value "6" reads ficEntrustDataFinal and value "7" reads
' ficSubsidyDataFinal, and the report is fixed by the menu rather than chosen by the user.
' Page_Load checks the session and the menu permission on every request, copies the menu's mode
' settings into fields, and on the first request fills the default filters, the plan list and the
' outlay list. A search or a page change calls LoadDataSet, which builds one parameterised query
' from the filter controls and binds the result to DataGrid1. The approval button walks the grid
' rows and writes pass flags inside one transaction. Click and paging handlers rely on the fields
' that Page_Load set earlier in the same request, because ASP.NET raises Load before postback
' events.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web.UI.WebControls

Imports DB.LSBAct.DAT
Imports DB.BasicData.DAT
Imports DB.SystemData.DAT
Imports DB.DALRIVIKFun5.DAT
Imports DB.SelteZa.DAT


Partial Public Class FrmSearch
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session year, kept 1911 below the Gregorian year, as the +1911 in LoadPlanData and the
    ''' comparison with Date.Today.Year - 1911 show.
    ''' </summary>
    Private intDefYear As Integer
    Private strDefWorkDepCode As String
    ''' <summary>
    ''' RptFlag, Mod and ShowPassFun are parsed from the menu's mnuMode string on every request.
    ''' They stay Nothing when the string lacks that key.
    ''' </summary>
    Private strDefRptFlag As String
    Private strDefModFlag As String
    Private strDefUserName As String
    Private strLogingUserName As String
    Private strShowPassFun As String  '審核

    ''' <summary>
    ''' CSS display value, public so the page markup can read it. Page_Load resets it on every
    ''' request, and it becomes "display:block" only when Mod is "2".
    ''' </summary>
    Public strShowFlag1 As String = "display:none"

    ''' <summary>
    ''' Runs before every click and paging handler, including on postbacks, so the permission check
    ''' and the mode fields apply to every action on the page.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim intCnt As Integer
        Dim strMenuID As String
        Dim objSL As SortedList

        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        intDefYear = CInt(Session("Default_Year"))  '年度
        strDefWorkDepCode = CStr(Session("Default_UnitNo"))
        strDefUserName = CStr(Session("Default_UserName"))
        strLogingUserName = CStr(Session("Login_UserName"))

        '-----  權限控管 Start -----
        strMenuID = Request.QueryString("MenuID")   'Menu
        ' VB treats Nothing as "" in string comparison, so an empty MenuID is refused the same way
        ' as a missing one.
        If strMenuID <> Nothing Then
            '做權限判斷
            objSL = SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            '以 PK_MnuNo 來判斷 有JOIN 到 Select 才會有資料
            If objSL("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()  '只要是到這就不往下執行了
            Else
                '取出QueryString
                Dim strMod() As String = Split(objSL("mnuMode") & "", "&")

                For intCnt = 0 To UBound(strMod)
                    ' Only the key is lower-cased, so matching is case-insensitive while the value
                    ' keeps its case.
                    Dim strRquName As String = LCase(Split(strMod(intCnt), "=")(0))
                    Select Case strRquName
                        Case LCase("RptFlag")
                            strDefRptFlag = Split(strMod(intCnt), "=")(1) & ""
                        Case LCase("Mod")
                            strDefModFlag = Split(strMod(intCnt), "=")(1) & ""
                        Case LCase("ShowPassFun")
                            strShowPassFun = Split(strMod(intCnt), "=")(1) & ""
                    End Select
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If
        '-----  權限控管 End -----

        If strDefModFlag = "2" Then
            strShowFlag1 = "display:block"
        Else
            strShowFlag1 = "display:none"
        End If


        If Not IsPostBack Then
            ' The report dropdown is set from the menu and then locked, so every later branch on
            ' DDLRptName.SelectedValue follows the menu's RptFlag.
            DDLRptName.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLRptName.Items, strDefRptFlag, False)
            DDLRptName.Enabled = False

            ' Both date boxes use the session-year format. The start is always the first day of
            ' that year.
            TBBDate.Text = CStr(intDefYear) & "/01/01"
            ' When the session year is before the current year, the end is the last day of that
            ' year. Otherwise it is the last day of the current month, built in Gregorian form and
            ' converted by WDateToCDate.
            If intDefYear < Date.Today.Year - 1911 Then
                TBEDate.Text = CStr(intDefYear) & "/12/31"
            Else
                TBEDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(CStr(Date.Today.Year) & "/" & CStr(Date.Today.Month) & "/" & Date.DaysInMonth(Date.Today.Year, Date.Today.Month))
            End If
            '-----審核則不顯示承辦人-預算單位-----
            If strDefModFlag = "2" Then
                ' In review mode the budget-unit and work-unit lists hold all departments, because
                ' the unit filter is Nothing, each with a "......" entry.
                ToolsFun.WebDDListFun.SetItems(DDLBgtDepName, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
                ToolsFun.WebDDListFun.SetItems(DDLWorkDepName, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
                DDLStatus.SelectedIndex = 1  '審核的狀態只會查已完成的資料
            Else
                ' Outside review mode both unit lists are limited to the login user's unit. The
                ' worker box is pre-filled unless Mod is "5".
                If strDefModFlag <> "5" Then
                    TBWorkUserName.Text = strDefUserName   '更正:承辦人用員工編號
                End If
                ToolsFun.WebDDListFun.SetItems(DDLBgtDepName, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefWorkDepCode, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
                ToolsFun.WebDDListFun.SetItems(DDLWorkDepName, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefWorkDepCode, Nothing, Nothing, 0, False, Nothing, Nothing), Nothing, Nothing, False, True)
            End If
            '----- End 審核則不顯示承辦人-預算單位-----

            If strShowPassFun = "1" Then
                Me.btnPassChk.Visible = True
                DataGrid1.Columns.Item(0).Visible = True
                DDLPassStatus.SelectedIndex = 0
                '----- 審核則状態為完成 -----
                DDLStatus.SelectedIndex = 1  '審核的狀態只會查已完成的資料
                '----- End 審核则状态为完成 -----
            Else
                '----- 非審核則不顯示通過審核 -----
                btnPassChk.Visible = False
                DataGrid1.Columns.Item(0).Visible = False
                DDLPassStatus.SelectedIndex = DDLPassStatus.Items.Count - 1
                '----- End非審核則不顯示通過審核 -----
            End If

            ' The work unit defaults to the login user's unit even in review mode, where the list
            ' holds every department.
            DDLWorkDepName.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLWorkDepName.Items, strDefWorkDepCode, False) '單位依登入者的預設單位來

            ' This must run before LoadOulData, which reads DDLPlanName.SelectedValue to get the
            ' outlay year and plan code.
            LoadPlanData() '計畫全查

            ' These codes match the LIKE prefixes that LoadOulData applies per report, so the
            ' prefix item itself is preselected.
            If DDLRptName.SelectedValue = "6" Then
                LoadOulData("0251")
            ElseIf DDLRptName.SelectedValue = "7" Then
                LoadOulData("04")
            End If

        End If  '--- not IsPostBack

    End Sub
    ''' <summary>
    ''' Fills the plan list for the session year, dated with the session year in Gregorian form plus
    ''' today's month and day; a session year of 112 gives 2023. The ":" argument matches the
    ''' "year:code" values that LoadOulData and LoadDataSet split.
    ''' </summary>
    Private Sub LoadPlanData()

        Dim strDefDate As String = CStr(intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day
        ToolsFun.WebDDListFun.SetItems(DDLPlanName, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, Nothing, Nothing, strDefDate, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)

    End Sub

    '編碼方式「業務類別」(科目代碼) --- 二級科目 (代碼)
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        ' Both stay 0 and "" when no plan is chosen. The outlay lookup then runs without a plan
        ' year or plan code.
        Dim intAcvOutlayYear As Integer = 0
        Dim strAcvPlanCode As String = ""
        Dim strFilter As String = ""

        ' The prefix filter is a fixed literal per report, so no user text reaches this SQL
        ' fragment.
        If DDLRptName.SelectedValue = "6" Then
            strFilter = " And (A.oulOutlayCode Like '0251%') "
        Else
            strFilter = " And (A.oulOutlayCode Like '04%' ) "
        End If

        If DDLPlanName.SelectedValue <> "" Then
            Dim arrTmp() As String = DDLPlanName.SelectedValue.Split(":"c)
            ' Only an exact "year:code" pair is used; "112:X" gives year 112 and plan "X". Any
            ' other shape falls back to 0 and "".
            If UBound(arrTmp) = 1 Then
                intAcvOutlayYear = CInt(Val(arrTmp(0)))
                strAcvPlanCode = arrTmp(1)
            Else
                intAcvOutlayYear = 0
                strAcvPlanCode = ""
            End If
        End If

        ' Each item's value is "codeVersion:outlayCode", the same "year:code" shape that
        ' LoadDataSet splits. Its text is the code followed by the name.
        ToolsFun.WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT( _
                       " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", _
                        intAcvOutlayYear, Nothing, strAcvPlanCode, Nothing, Date.Today.Date, Nothing, ":", _
                        True, Nothing, strFilter, Nothing), "......", Nothing, False, False)

        ' The preselect key uses the plan year when there is one, otherwise the session year. With
        ' no plan, session year 112 and code "04", it looks for "112:04".
        If parOulCode <> Nothing Then
            DDLOul.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLOul.Items, CStr(IIf(intAcvOutlayYear = 0, CStr(intDefYear) & ":" & parOulCode, CStr(intAcvOutlayYear) & ":" & parOulCode)), False)
        End If
    End Sub

    '*************************************************************************************************************  查询
    Protected Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' Resetting the page and the selection makes each new search start on page 1 with no row
        ' highlighted.
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
        Dim dt As DataTable = LoadDataSet()
        With DataGrid1
            .DataSource = dt
            .DataBind()
        End With
    End Sub
    ''' <summary>
    ''' Builds the SELECT for the current report, then adds a WHERE clause for each filled filter.
    ''' The parameter block below adds each value under the same test, so a clause and its parameter
    ''' must be changed together or the query fails for a missing parameter.
    ''' </summary>
    Private Function LoadDataSet() As DataTable
        Dim strSql As New StringBuilder
        Dim cn As SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Dim cmd As SqlCommand

        ' DoneFlag is '0' when any required group is blank, else '1'. A y/n or multi-choice group
        ' counts as answered when any one of its columns is non-empty.
        If DDLRptName.SelectedValue = "6" Then
            strSql.AppendLine(" Select * ")
            strSql.Append("  ,  (Case WHEN " & vbCrLf)
            strSql.Append(" 		        ( " & vbCrLf)
            strSql.Append(" 		        " & vbCrLf)
            strSql.Append(" 		        (IsNull(R6.gov_y,'')='' AND ISNULL(R6.gov_n,'')='')" & vbCrLf)
            strSql.Append(" 		        OR " & vbCrLf)
            strSql.Append(" 		        (IsNull(R6.auth_a,'')='' AND ISNULL(R6.auth_s,'')='' And IsNull(R6.auth_o,'')='' )  " & vbCrLf)
            '---- 2016/3/10 增加效率評估結果(共通性需求) 、初核、複核條件 Start
            strSql.Append(" 		        Or " & vbCrLf)
            ' These three groups are required only for plan codes starting with '304'. For other
            ' plans the inner CASE yields 1, so "0 = 1" is false and the group never marks a row
            ' incomplete.
            strSql.AppendLine(" 		        0 = (Case When Left(acvPlanCode,3) = '304' Then ")
            strSql.AppendLine(" 		        		(Case When (IsNull(R6.report_y,'')='' AND ISNULL(R6.report_n,'')='') Then 0 Else 1 End) ")
            strSql.AppendLine(" 		            Else")
            strSql.AppendLine(" 		                1")
            strSql.AppendLine(" 		            End)")
            strSql.Append(" 		        OR" & vbCrLf)
            strSql.AppendLine(" 		        0 = (Case When Left(acvPlanCode,3) = '304' Then ")
            strSql.AppendLine(" 		        		(Case When (IsNull(R6.judge_y,'')='' AND ISNULL(R6.judge_n,'')=''  ) Then 0 Else 1 End) ")
            strSql.AppendLine(" 		            Else")
            strSql.AppendLine(" 		                1")
            strSql.AppendLine(" 		            End)")
            strSql.Append(" 		        OR " & vbCrLf)
            strSql.AppendLine(" 		        0 = (Case When Left(acvPlanCode,3) = '304' Then ")
            strSql.AppendLine(" 		        		(Case When (IsNull(R6.proc_s,'')='' And IsNull(R6.proc_p,'')='' And IsNull(R6.proc_o,'')=''  )  Then 0 Else 1 End) ")
            strSql.AppendLine(" 		            Else")
            strSql.AppendLine(" 		                1")
            strSql.AppendLine(" 		            End)")
            '---- 2016/3/10 增加效率評估結果(共通性需求) End
            strSql.Append(" 	 	        OR " & vbCrLf)
            strSql.Append(" 		        (IsNull(R6.check_y,'')='' AND ISNULL(R6.check_n,'')=''   )  " & vbCrLf)
            strSql.Append(" 		        OR " & vbCrLf)
            ' NullIF turns a '0' flag into NULL, and then into ''. The value is missing only when
            ' its "No..." flag is unset or '0' and the value itself is blank; any other flag value
            ' marks it as deliberately absent.
            strSql.Append(" 		        (IsNull(NullIF(R6.NoV2MoneyFlag,'0'),'')='' AND  IsNull(R6.V2Money,'')='' )" & vbCrLf)
            strSql.Append(" 		        OR " & vbCrLf)
            strSql.Append(" 		        ( IsNull(NullIF(R6.NoContractDateFlag,'0'),'')='' AND  IsNull(R6.ContractDate,'')='' )" & vbCrLf)
            strSql.Append(" 		        OR " & vbCrLf)
            strSql.Append(" 		        ( IsNull(NullIF(R6.NoContractBDateFlag,'0'),'')='' AND  IsNull(R6.ContractBDate,'')='' )" & vbCrLf)
            strSql.Append(" 		        OR " & vbCrLf)
            strSql.Append(" 		        ( IsNull(NullIF(R6.NoContractEDateFlag,'0'),'')='' AND  IsNull(R6.ContractEDate,'')='' )" & vbCrLf)
            strSql.Append("               )" & vbCrLf)
            strSql.Append(" 		Then '0' " & vbCrLf)
            strSql.Append(" 		Else '1' " & vbCrLf)
            strSql.Append(" 		End ) As DoneFlag" & vbCrLf)
            ' The left join keeps rows whose outlay code has no match in codOutlayCode;
            ' acvOutlayName is then NULL.
            strSql.AppendLine("   , oulOutlayName As acvOutlayName")
            strSql.AppendLine(" From ficEntrustDataFinal R6 ")
            strSql.AppendLine("   Left Join codOutlayCode O On O.codCodeVer=R6.acvOutlayYear And O.oulOutlayCode=R6.acvOutlayCode ")
        ElseIf DDLRptName.SelectedValue = "7" Then
            strSql.AppendLine(" Select *  ")
            '----- 2016/3/10 增加撥款狀態判斷 Start -----
            strSql.Append("  , (Case When " & vbCrLf)
            ' Report 7 is done only when the finish, bgt and check y/n pairs each have at least
            ' one answer.
            strSql.Append("           (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf)
            strSql.Append("            Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf)
            strSql.Append("            Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf)
            strSql.Append("        Then '0' Else '1' End) As DoneFlag" & vbCrLf)
            '----- 2016/3/10 增加撥款狀態判斷 End -----
            strSql.AppendLine("   , oulOutlayName As acvOutlayName")
            strSql.AppendLine("   From ficSubsidyDataFinal R7  ")
            strSql.AppendLine("   Left Join codOutlayCode O On O.codCodeVer=R7.acvOutlayYear And O.oulOutlayCode=R7.acvOutlayCode ")
        End If

        ' The year filter always uses the session year; the date boxes limit the rows by their
        ' accounting date (report 6 acpMarkDate, report 7 markdate), as the printed report does.
        strSql.AppendLine("   Where prjYear=@parAcmYear")
        Dim strMarkDate As String = If(DDLRptName.SelectedValue = "7", "markdate", "acpMarkDate")
        ' The column name comes from a fixed pair of names. Rows with a NULL mark date pass both
        ' bounds, so undated rows are never filtered out by the date range.
        If TBBDate.Text <> Nothing Then strSql.Append(" And (" & strMarkDate & " Is Null Or " & strMarkDate & " >= @SDate) " & vbCrLf)
        If TBEDate.Text <> Nothing Then strSql.Append(" And (" & strMarkDate & " Is Null Or " & strMarkDate & " <= @EDate) " & vbCrLf)

        ' The DoneFlag CASE is repeated here because SQL Server cannot filter on a select-list
        ' alias in WHERE. It must stay identical to the copy in the select list, or the filter and
        ' the displayed flag will disagree.
        If DDLStatus.SelectedValue <> "" Then

            If DDLRptName.SelectedValue = "6" Then
                strSql.Append(" And  (Case WHEN " & vbCrLf)
                strSql.Append(" 		        ( " & vbCrLf)
                strSql.Append(" 		        " & vbCrLf)
                strSql.Append(" 		        (IsNull(R6.gov_y,'')='' AND ISNULL(R6.gov_n,'')='')" & vbCrLf)
                strSql.Append(" 		        OR " & vbCrLf)
                strSql.Append(" 		        (IsNull(R6.auth_a,'')='' AND ISNULL(R6.auth_s,'')='' And IsNull(R6.auth_o,'')='' )  " & vbCrLf)
                '---- 2016/3/10 增加效率評估結果(共通性需求) 、初核、複核條件 Start
                strSql.Append(" 		        Or " & vbCrLf)
                strSql.AppendLine(" 		        0 = (Case When Left(acvPlanCode,3) = '304' Then ")
                strSql.AppendLine(" 		        		(Case When (IsNull(R6.report_y,'')='' AND ISNULL(R6.report_n,'')='') Then 0 Else 1 End) ")
                strSql.AppendLine(" 		            Else")
                strSql.AppendLine(" 		                1")
                strSql.AppendLine(" 		            End)")
                strSql.Append(" 		        OR" & vbCrLf)
                strSql.AppendLine(" 		        0 = (Case When Left(acvPlanCode,3) = '304' Then ")
                strSql.AppendLine(" 		        		(Case When (IsNull(R6.judge_y,'')='' AND ISNULL(R6.judge_n,'')=''  ) Then 0 Else 1 End) ")
                strSql.AppendLine(" 		            Else")
                strSql.AppendLine(" 		                1")
                strSql.AppendLine(" 		            End)")
                strSql.Append(" 		        OR " & vbCrLf)
                strSql.AppendLine(" 		        0 = (Case When Left(acvPlanCode,3) = '304' Then ")
                strSql.AppendLine(" 		        		(Case When (IsNull(R6.proc_s,'')='' And IsNull(R6.proc_p,'')='' And IsNull(R6.proc_o,'')=''  )  Then 0 Else 1 End) ")
                strSql.AppendLine(" 		            Else")
                strSql.AppendLine(" 		                1")
                strSql.AppendLine(" 		            End)")
                '---- 2016/3/10 增加效率評估結果(共通性需求) End
                strSql.Append(" 	 	        OR " & vbCrLf)
                strSql.Append(" 		        (IsNull(R6.check_y,'')='' AND ISNULL(R6.check_n,'')=''   )  " & vbCrLf)
                strSql.Append(" 		        OR " & vbCrLf)
                strSql.Append(" 		        (IsNull(NullIF(R6.NoV2MoneyFlag,'0'),'')='' AND  IsNull(R6.V2Money,'')='' )" & vbCrLf)
                strSql.Append(" 		        OR " & vbCrLf)
                strSql.Append(" 		        ( IsNull(NullIF(R6.NoContractDateFlag,'0'),'')='' AND  IsNull(R6.ContractDate,'')='' )" & vbCrLf)
                strSql.Append(" 		        OR " & vbCrLf)
                strSql.Append(" 		        ( IsNull(NullIF(R6.NoContractBDateFlag,'0'),'')='' AND  IsNull(R6.ContractBDate,'')='' )" & vbCrLf)
                strSql.Append(" 		        OR " & vbCrLf)
                strSql.Append(" 		        ( IsNull(NullIF(R6.NoContractEDateFlag,'0'),'')='' AND  IsNull(R6.ContractEDate,'')='' )" & vbCrLf)
                strSql.Append("               )" & vbCrLf)
                strSql.Append(" 		Then '0' " & vbCrLf)
                strSql.Append(" 		Else '1' " & vbCrLf)
                strSql.Append(" 		End )=@parDoneFlag" & vbCrLf)
            End If

            If DDLRptName.SelectedValue = "7" Then
                '----- 2016/3/10 增加撥款狀態判斷 Start -----
                strSql.Append("  And (Case When " & vbCrLf)
                strSql.Append("           (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf)
                strSql.Append("            Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf)
                strSql.Append("            Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf)
                strSql.Append("        Then '0' Else '1' End) =@parDoneFlag" & vbCrLf)
                '----- 2016/3/10 增加撥款狀態判斷 End -----
            End If
        End If

        ' The case number must match exactly, while the payee name is a contains-match through the
        ' % signs added in the parameter block.
        If TBAcmWordNum.Text <> "" Then strSql.Append(" And acmWordNum =@parAcmWordNum  " & vbCrLf)
        If Trim(TBPayName.Text) <> "" Then strSql.Append(" And PayName Like @parPayName " & vbCrLf)
        If DDLBgtDepName.SelectedValue <> Nothing Then  '預算單位: the case's, or else the work unit
            ' The budget unit is the case's acmBgtUnitNo from actMain for the same year and acmNo,
            ' with '' turned into NULL. When there is none, the row's own work unit is used. The
            ' alias follows the report so the subquery joins the right table.
            strSql.Append("  And IsNull((Select NullIF(M.acmBgtUnitNo,'') From actMain M Where M.acmYear=prjYear And M.acmNo=" & If(DDLRptName.SelectedValue = "7", "R7", "R6") & ".acmNo), acmWorkUnitNo) = @parAcmBgtDepCode " & vbCrLf)
        End If
        If DDLWorkDepName.SelectedValue <> Nothing Then    '單位
            strSql.Append("  And  acmWorkUnitNo = @parAcmWorkDepCode " & vbCrLf)
        End If
        If Trim(TBWorkUserName.Text) <> "" Then
            strSql.Append("  And acmWorkUserNo Like @parWorkUserNo " & vbCrLf)
        End If
        If TBAcmMemo.Text <> Nothing Then strSql.Append(" And acmMemo Like  @parAcmMemo " & vbCrLf)

        ' A NULL PassFlag counts as '0', so rows never reviewed match the "not passed" choice.
        If DDLPassStatus.SelectedValue <> "" Then
            If DDLRptName.SelectedValue = "6" Then
                strSql.Append(" And IsNull(R6.PassFlag, '0')=@parPassFlag ")
            ElseIf DDLRptName.SelectedValue = "7" Then
                strSql.Append(" And IsNull(R7.PassFlag, '0')=@parPassFlag ")
            End If
        End If

        Dim blnAcvOutlayYear As Boolean = False
        Dim strOulCode As String = DDLOul.SelectedValue
        Dim strPlnCode As String = DDLPlanName.SelectedValue
        Dim intAcvOutlayYear As Integer

        ' The outlay value "112:0251" gives year 112 and code "0251". With no outlay chosen, the
        ' report's own prefix is used, so the outlay filter applies on every search.
        If strOulCode <> Nothing Then
            If strOulCode.IndexOf(":") >= 0 Then
                intAcvOutlayYear = CInt(strOulCode.Split(":"c)(0))
                strOulCode = strOulCode.Split(":"c)(1)
            End If
        Else
            If DDLRptName.SelectedValue = "7" Then
                strOulCode = "04"
            Else
                strOulCode = "0251"
            End If
        End If

        ' A chosen plan's year replaces the outlay year taken above, because it is read second.
        If strPlnCode <> Nothing Then
            If strPlnCode.IndexOf(":") >= 0 Then
                intAcvOutlayYear = CInt(strPlnCode.Split(":"c)(0))
                strPlnCode = strPlnCode.Split(":"c)(1)
            End If
        End If

        ' Comparing a string with Nothing treats Nothing as "", so this is true for any non-empty
        ' code.
        If strOulCode > Nothing Then
            strSql.Append(" And acvOutlayCode Like @parAcvOutlayCode ")
        End If
        If strPlnCode > Nothing Then
            strSql.Append(" And acvPlanCode Like @parAcvPlanCode  ")
        End If
        ' Only PayName and acmWordNumFull sort the rows; the text after "--" is an SQL comment.
        strSql.Append("ORDER BY PayName, acmWordNumFull --, acmNo1, acpPayNo, acpPayNo1" & vbCrLf)

        '**** Command ****
        cmd = New SqlCommand    '資料指令
        With cmd
            .CommandText = strSql.ToString
            .Connection = cn
            .CommandType = CommandType.Text
            With .Parameters
                ' The year filter always binds to the session year, whatever the date boxes hold.
                .Add(New SqlParameter("@parAcmYear", intDefYear))
                If DDLStatus.SelectedValue <> "" Then .Add(New SqlParameter("@parDoneFlag", DDLStatus.SelectedValue))
                If TBBDate.Text <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime, 0))
                    cmd.Parameters.Item("@SDate").Value = ToolsFun.WebDateFun.StrToDate(TBBDate.Text, 1)
                End If
                If TBEDate.Text <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime, 0))
                    cmd.Parameters.Item("@EDate").Value = ToolsFun.WebDateFun.StrToDate(TBEDate.Text, 1)
                End If
                If DDLOul.SelectedValue <> Nothing Then
                    If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parOulCode", DDLOul.SelectedValue.Split(":"c)(1) & "%"))
                    Else
                        .Add(New SqlParameter("@parOulCode", DDLOul.SelectedValue & "%"))  '只有科目
                    End If
                End If
                If DDLPlanName.SelectedValue <> Nothing Then
                    If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parPlanCode", DDLPlanName.SelectedValue.Split(":"c)(1) & "%"))
                    Else
                        .Add(New SqlParameter("@parPlanCode", DDLPlanName.SelectedValue & "%"))
                    End If
                End If
                If DDLBgtDepName.SelectedValue <> Nothing Then  '預算單位
                    .Add(New SqlParameter("@parAcmBgtDepCode", DDLBgtDepName.SelectedValue))
                End If
                If DDLWorkDepName.SelectedValue <> Nothing Then    '單位
                    .Add(New SqlParameter("@parAcmWorkDepCode", DDLWorkDepName.SelectedValue))
                End If
                If TBAcmWordNum.Text <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", TBAcmWordNum.Text))  '案號
                If TBAcmMemo.Text <> Nothing Then .Add(New SqlParameter("@parAcmMemo", "%" & TBAcmMemo.Text & "%"))
                If DDLPassStatus.SelectedValue <> Nothing Then .Add(New SqlParameter("@parPassFlag", DDLPassStatus.SelectedValue))   '是否通過審核
                If Trim(TBPayName.Text) <> "" Then .Add(New SqlParameter("@parPayName", "%" & TBPayName.Text & "%"))
                If Trim(TBWorkUserName.Text) <> "" Then .Add(New SqlParameter("@parWorkUserNo", "%" & TBWorkUserName.Text & "%"))
                ' blnAcvOutlayYear keeps @parAcvOutlayYear from being added a second time in the plan
                ' branch below.
                If strOulCode <> Nothing Then
                    If intAcvOutlayYear > 0 Then
                        .Add(New SqlParameter("@parAcvOutlayYear", intAcvOutlayYear))
                        blnAcvOutlayYear = True
                    End If
                    ' The trailing % makes this a prefix match, so "04" also matches codes such as
                    ' "0401".
                    .Add(New SqlParameter("@parAcvOutlayCode", strOulCode & "%"))
                End If
                If strPlnCode <> Nothing Then
                    If blnAcvOutlayYear = False AndAlso intAcvOutlayYear > 0 Then
                        .Add(New SqlParameter("@parAcvOutlayYear", intAcvOutlayYear, 0))
                    End If
                    .Add(New SqlParameter("@parAcvPlanCode", strPlnCode & "%"))
                End If
            End With
        End With
        ' GetDbTable receives the command, which carries the connection opened at the start of
        ' this function.
        Return ToolsFun.MsDbFun.GetDbTable(cmd, Nothing, Nothing, -1)
    End Function

    ''' <summary>
    ''' Picks the target page from the most specific key that is set. Kind "other" wins over
    ''' everything, then a pay sub-number, a pay number, acmNo2 and acmNo1 in that order; so
    ''' acpPayNo 3 with acpPayNo1 0 opens FrmActPay. Every key is then appended as-is, without URL
    ''' encoding.
    ''' </summary>
    Public Function GetUrlTxt(ByVal parAcmWordNum As String, ByVal parAcmKidNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0) As String
        Dim strUrlText As String
        Select Case LCase(parAcmKidNum)
            Case "other"
                strUrlText = "~/UI.Case.Web/FrmCaseOther.aspx?MenuID=1722&"
            Case Else
                If parAcpPayNo1 > 0 Then
                    strUrlText = "~/UI.OffSet.Web/FrmOffSetV1.aspx?MenuID=1723&"   '沖銷用
                ElseIf parAcpPayNo > 0 Then
                    strUrlText = "~/UI.ActProdPay.Web/FrmActPay.aspx?MenuID=1721&"   '撥款用
                ElseIf parAcmNo2 > 0 Then
                    strUrlText = "~/UI.Case.Web/FrmCaseBid.aspx?MenuID=1713&"   '得標用
                ElseIf parAcmNo1 > 0 Then
                    strUrlText = "~/UI.ActProdApply.Web/FrmActSubApply.aspx?MenuID=1712&"
                Else
                    strUrlText = "~/UI.ActProdApply.Web/FrmActApply.aspx?MenuID=1711&"
                End If
        End Select

        Dim strValTxt As String = "acmkidnum=" & parAcmKidNum & "&acmwordnum=" & parAcmWordNum & "&acmyear=" & parAcmYear & "&acmno=" & parAcmNo & "&acmno1=" & parAcmNo1 & "&acmno2=" & parAcmNo2 & "&acppayyear=" & parAcpPayYear & "&acppayno=" & parAcpPayNo & "&acppayno1=" & parAcpPayNo1
        Return strUrlText & strValTxt
    End Function
    ''' <summary>
    ''' The whole key list, "=" and "&amp;" included, is URL-encoded as one piece with the Mod flag
    ''' appended, so it reaches the target page as a single encoded string.
    ''' </summary>
    Public Function GetEditUrlTxt(ByVal parPrjYear As Integer, ByVal parPrjCaseNo As Integer) As String
        Dim strParams As String = "prjYear=" & parPrjYear & "&prjCaseNo=" & parPrjCaseNo

        If DDLRptName.SelectedValue = "6" Then
            Return "FrmEntrustData.aspx?" & System.Web.HttpUtility.UrlEncode(strParams & "&mod=" & strDefModFlag, System.Text.Encoding.UTF8)
        Else
            Return "FrmSubsidyData.aspx?" & System.Web.HttpUtility.UrlEncode(strParams & "&mod=" & strDefModFlag, System.Text.Encoding.UTF8)
        End If
    End Function
    ''' <summary>
    ''' This overload passes the caller's parameter text unchanged and only appends the Mod flag.
    ''' </summary>
    Public Function GetEditUrlTxt(ByVal parParams As String) As String
        If DDLRptName.SelectedValue = "6" Then
            Return "FrmEntrustData.aspx?" & parParams & "&mod=" & strDefModFlag
        Else
            Return "FrmSubsidyData.aspx?" & parParams & "&mod=" & strDefModFlag
        End If
    End Function

    ''' <summary>
    ''' Re-runs the query from the filter values held by the controls, then clamps the page index.
    ''' With 45 rows and PageSize 20, intCnt is 3, so a request for page index 5 becomes 2; an empty
    ''' result clamps to 0.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        Dim dt As DataTable
        DataGrid1.CurrentPageIndex = e.NewPageIndex
        dt = LoadDataSet()
        Dim intCnt As Integer = dt.Rows.Count \ DataGrid1.PageSize
        If dt.Rows.Count Mod DataGrid1.PageSize > 0 Then intCnt += 1
        If e.NewPageIndex > intCnt - 1 Then DataGrid1.CurrentPageIndex = Math.Max(intCnt - 1, 0)
        '-- rebind DataGrid1
        DataGrid1.DataSource = dt
        DataGrid1.DataBind()
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
    End Sub

#Region "審核檢查"
    ''' <summary>
    ''' Each row's checkbox ToolTip holds the stored pass flag. A newly checked box with ToolTip 0
    ''' sets PassFlag "1", and a newly cleared box with ToolTip 1 sets "0"; unchanged rows are
    ''' skipped. All updates share one transaction, and each uses the table that matches the report.
    ''' </summary>
    Protected Sub btnPassChk_Click(sender As Object, e As System.EventArgs) Handles btnPassChk.Click
        Dim bolFlag As Boolean
        Dim cbxSelFlag As CheckBox
        Dim intCnt As Integer = 0
        Dim intPassCnt As Integer = 0
        Dim intUnPassCnt As Integer = 0
        Dim dgItem As DataGridItem
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim ts As SqlClient.SqlTransaction = Nothing
        Dim strActKeys As String = ""
        Dim strPrjKeys As String = ""
        Dim strUpdDate As String = ""
        Dim strNowDate As String = ""
        Dim strMsg As String

        If DataGrid1.Items.Count > 0 Then
            strPrjKeys = ""
            strActKeys = ""
            ' Both stamps are taken once, so every row updated in this click gets the same time.
            strNowDate = Format(Now, "yyyy/MM/dd HH:mm:ss")
            strUpdDate = Format(Now, "yyyy/MM/dd")

            ' Commit, rollback and disposal below happen only when this returns True.
            bolFlag = MyDBTools.DBSQLTool.CheckConnection(cmd, ts, cn)

            intCnt = 0
            intPassCnt = 0
            intUnPassCnt = 0

            Try
                For Each dgItem In DataGrid1.Items
                    cbxSelFlag = MyWebTools.ObjCtrlTool.FindCtrl(dgItem, "CBdgPass")
                    If cbxSelFlag IsNot Nothing Then
                        ' Val of a ToolTip that is not numeric gives 0, so such a row behaves as
                        ' not yet passed.
                        If cbxSelFlag.Checked = True AndAlso Val(cbxSelFlag.ToolTip) = 0 Then
                            strActKeys = MyWebTools.ObjCtrlTool.GetCtrlVal(dgItem, "LBdgActKeys")
                            strPrjKeys = MyWebTools.ObjCtrlTool.GetCtrlVal(dgItem, "LBdgPrjCaseKeys")

                            If DDLRptName.SelectedValue = "6" Then
                                DB.DALRIVIKFun5.DAT.DAL.RelActEntrustDtl.UpdatePassFlag(strActKeys, strPrjKeys, strNowDate, strLogingUserName, "1", strUpdDate, strNowDate, Nothing, Nothing, Nothing, Nothing, cmd, cn, ts)
                            ElseIf DDLRptName.SelectedValue = "7" Then
                                DB.DALRIVIKFun5.DAT.DAL.RelActSubSidyDtl.UpdatePassFlag(strActKeys, strPrjKeys, strNowDate, strLogingUserName, "1", strUpdDate, strNowDate, Nothing, Nothing, Nothing, Nothing, cmd, cn, ts)
                            End If
                            intPassCnt += 1
                        ElseIf cbxSelFlag.Checked = False AndAlso Val(cbxSelFlag.ToolTip) = 1 Then
                            strActKeys = MyWebTools.ObjCtrlTool.GetCtrlVal(dgItem, "LBdgActKeys")
                            strPrjKeys = MyWebTools.ObjCtrlTool.GetCtrlVal(dgItem, "LBdgPrjCaseKeys")

                            If DDLRptName.SelectedValue = "6" Then
                                DB.DALRIVIKFun5.DAT.DAL.RelActEntrustDtl.UpdatePassFlag(strActKeys, strPrjKeys, strNowDate, strLogingUserName, "0", strUpdDate, strNowDate, Nothing, Nothing, Nothing, Nothing, cmd, cn, ts)
                            ElseIf DDLRptName.SelectedValue = "7" Then
                                DB.DALRIVIKFun5.DAT.DAL.RelActSubSidyDtl.UpdatePassFlag(strActKeys, strPrjKeys, strNowDate, strLogingUserName, "0", strUpdDate, strNowDate, Nothing, Nothing, Nothing, Nothing, cmd, cn, ts)
                            End If
                            intUnPassCnt += 1
                        End If
                    End If
                Next
                ' The commit comes after the loop, so an exception on any row rolls back the
                ' updates for every row in this click.
                If bolFlag = True Then
                    ts.Commit()
                End If
                strMsg = ""
                If intPassCnt > 0 Then
                    strMsg &= "共有 " & intPassCnt & " 筆資料審核成功。" & vbCrLf
                End If
                If intUnPassCnt > 0 Then
                    strMsg &= "共有 " & intUnPassCnt & " 筆資料取消審核成功。" & vbCrLf
                End If
                ' When no checkbox changed, both counts are 0 and an empty message is shown.
                MyWebTools.WebMsgBox.Show(strMsg)
            Catch ex As Exception
                If bolFlag = True Then
                    ts.Rollback()
                End If
                MyWebTools.WebMsgBox.Show(ex.Message)
            Finally
                ' The cleanup runs on both success and failure, so the connection is closed even
                ' after a rollback.
                If bolFlag = True Then
                    cmd.Dispose()
                    ts.Dispose()
                    MyDBTools.DBSQLTool.CloseCn(cn)
                End If
            End Try
        Else
            MyWebTools.WebMsgBox.Show("無資料可以審核。")
        End If
    End Sub
#End Region
End Class
