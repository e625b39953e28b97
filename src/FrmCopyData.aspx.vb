' Copies one year's aggregated report data into the final business-unit tables. Page_Load checks
' the session and menu permission, loads the session year and user values into fields, and on
' first load reads the report flag from the menu's mode string to preselect a report. The button
' handler runs the chosen report into a temporary table named from the current date and time. It
' then calls one of the two MoveData methods, which delete that year's rows in the target table
' and insert the temp table's rows. Finally the handler drops the temp table.
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBCreateTempDT
Imports DB.LSBAct.DAT.BasicData
Imports DD = DB.LSBAct.DAT.BasicData.DropDownListData
Imports D1 = DB.LSBAct.DAT.BasicData.Data01
Imports D4 = DB.LSBAct.DAT.BasicData.Data04
Imports D3 = DB.LSBAct.DAT.BasicData.Data03
Imports System.Text
Imports ToolsFun.WebDDListFun
Imports ToolsFun.WebStrFun
Imports ToolsFun.WebDateFun
Imports DB.SystemData.DAT

Imports Rpt05 = DB.DALRIVIKFun5.DAT.Report5
Imports Rpt06 = DB.DALRIVIKFun5.DAT.Report6
Imports Rpt07 = DB.DALRIVIKFun5.DAT.Report7
Partial Public Class FrmCopyData
    Inherits System.Web.UI.Page
#Region "Variable"
    ''' <summary>
    ''' A new page instance handles each request, so Page_Load refills these fields from Session
    ''' every time, including on postbacks before BtnPrint_Click runs.
    ''' </summary>
    Private intDefYear As Integer
    Private strModFlag As String
    Private strRptFlag As String
    Private strDefWorkDepCode As String
    Private strDefUserName As String
    Private strLogingUserName As String

#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim dtMenuMode As SortedList
        Dim mnuMode() As String
        'check the Session variable is null
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        ' ASP.NET raises Load before control click events, so BtnPrint_Click can rely on
        ' intDefYear being set here.
        intDefYear = Session("Default_Year")
        strDefWorkDepCode = Session("Default_UnitNo")
        strDefUserName = Session("Default_UserName")
        strLogingUserName = Session("Login_UserName")
        Dim i As Integer
        Dim MenuID As String
        Dim Key As String                           ''將參數 parameter key 成鍵         

        'the variable must get cross pages
        MenuID = Request.QueryString("MenuID")
        ' With no MenuID in the query string, the page shows the no-permission message and ends
        ' the response.
        If MenuID <> vbNullString Then
            dtMenuMode = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(MenuID, Nothing)
            ' Appending an empty string makes a missing menu number compare as empty, which is
            ' treated as having no permission for this unit.
            If dtMenuMode("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            ElseIf Not IsPostBack Then
                ' The mode string holds key=value pairs joined by &. For example,
                ' "RptFlag=7&mod=1" gives strRptFlag "7" and strModFlag "1". Keys other than these
                ' two are ignored.
                mnuMode = Split(dtMenuMode("mnuMode") & "", "&")              ' get the value to part by the &
                For i = 0 To UBound(mnuMode)
                    ' Both sides are lower-cased, so "rptflag" or "RPTFLAG" also match.
                    Key = LCase(Split(mnuMode(i), "=")(0))                  ' set the variable to lower
                    If Key = LCase("RptFlag") Then
                        strRptFlag = Split(mnuMode(i), "=")(1) & ""
                    ElseIf Key = LCase("mod") Then
                        strModFlag = Split(mnuMode(i), "=")(1) & ""
                    End If
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If
        Dim reportName As String
        ' strRptFlag is only parsed on the first load, so on postbacks this leaves reportName
        ' unset. The value is only used inside the Not IsPostBack block below.
        Select Case strRptFlag
            Case "6"
                reportName = "Report06.xls"
            Case "7"
                reportName = "Report07.xls"
        End Select


        If Not IsPostBack Then
            '=== 執行前詢問視窗 ===
            BtnPrint.Attributes.Add("onclick", "if(confirm('是否確定要將資料彙整後轉入業務單位作業區，本動作會將先前資料刪除?')) return confirm('確定要彙整資料?'); else return false;")
            DDLRptName.SelectedIndex = FindIdx(DDLRptName.Items, reportName, False)
            lbAcmYear.Text = intDefYear
        End If


    End Sub
    Protected Sub BtnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnPrint.Click

        Try
            Dim rptName As String = Me.DDLRptName.SelectedValue
            Dim dt As DataTable
            Dim BIZType As String
            Dim OulSet As Integer = 0
            Dim OulPrjNo, DateBegin, DateEnd As String
            ' The selected drop-down value must equal one of these file names. Each case chooses
            ' its own report, business type code and target table.
            Select Case rptName
                Case "Report06.xls"
                    BIZType = "0251"
                    ' The temp table is named from the current date and time, which keeps
                    ' concurrent runs from sharing a table.
                    Dim toTable As String = MyDBTools.DBCreateTempDT.GetTempTableNameByDateTime("ZTmpTable")
                    ' 1911 is added to the session year to build a full-year range. For example,
                    ' year 112 gives 2023/1/1 to 2023/12/31.
                    DateBegin = ToolsFun.WebDateFun.StrToDate((intDefYear + 1911) & "/1/1", 0)
                    DateEnd = ToolsFun.WebDateFun.StrToDate((intDefYear + 1911) & "/12/31", 0)
                    ' toTable is passed to the report query, and MoveDataToficEntrustData then
                    ' reads its rows from that table. This call must therefore run first.
                    dt = DB.DALRIVIKFun5.DAT.Report6.GetRpt06DT(DateEnd, DateBegin, intDefYear, OulSet, Nothing, Nothing, OulPrjNo, BIZType, Nothing, ", * ", Nothing, Nothing, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing, toTable, Nothing)
                    Me.MoveDataToficEntrustData(toTable, Nothing)
                    ' The temp table is dropped only after its rows have been copied.
                    MyDBTools.DBCreateTempDT.DropSqlTempTable(toTable, Nothing, Nothing)

                Case "Report07.xls"
                    BIZType = "04"
                    Dim toTable As String = MyDBTools.DBCreateTempDT.GetTempTableNameByDateTime("ZTmpTable")
                    DateBegin = ToolsFun.WebDateFun.StrToDate((intDefYear + 1911) & "/1/1", 0)
                    DateEnd = ToolsFun.WebDateFun.StrToDate((intDefYear + 1911) & "/12/31", 0)
                    ' Unlike Report06, Report07's loader is an instance method, so an object is
                    ' created and released after use.
                    Dim Rpt07 As New Rpt07
                    dt = Rpt07.LoadDataSetRpt07(intDefYear, DateBegin, DateEnd, BIZType, OulSet, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, toTable, Nothing)
                    Rpt07 = Nothing
                    ' Subsidy data goes to ficSubsidyDataFinal, whereas Report06 data goes to
                    ' ficEntrustDataFinal.
                    Me.MoveDataToficSubsidyData(toTable, Nothing)
                    MyDBTools.DBCreateTempDT.DropSqlTempTable(toTable, Nothing, Nothing)

            End Select

            ToolsFun.WebMsgFun.Show("成功將彙總資料轉至業務單位作業區。")
        Catch ex As Exception
            ' Any exception from the report, copy or drop is shown to the user as its message, and
            ' the success message is skipped.
            ToolsFun.WebMsgFun.Show(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' 將資料由暫存資料表寫至(ficEntrustDataFinal)
    ''' </summary>
    Private Sub MoveDataToficEntrustData(ByVal parTableName As String, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing)

        ' Builds one SQL batch that first deletes and then inserts, and runs it in a single
        ' GetDBExec call.
        Dim sb As New StringBuilder

        With sb
            ' Deleting the current year's rows first makes a rerun replace that year's data
            ' instead of adding duplicates.
            .AppendLine(" Delete From ficEntrustDataFinal Where prjYear=" & intDefYear & ";")
            .AppendLine(" Insert Into ficEntrustDataFinal(")
            .AppendLine("            prjYear, prjCaseNo, prjCaseNum, PayName, acmMemo, V2Money")
            .AppendLine("            , ContractDate, ContractBDate, ContractEDate")
            .AppendLine("			 , ContractEDateMemo, PlanName")
            .AppendLine("			 , AcpPayMoney, VisaMoney")
            .AppendLine("			 , ReserveMoney, TotalMoney")
            .AppendLine("			 , gov_y, gov_n, auth_a ")
            .AppendLine("            , auth_s, auth_o, report_y, report_n, judge_y, judge_n, proc_s, proc_p, proc_o ")
            .AppendLine("            , check_y, check_n, memo1")
            .AppendLine("			  , CreateDTime, CreateUser, ModifyDTime, ModifyUser")
            .AppendLine("			  , PassFlag, PassDate, PassDTime, PassUser")
            .AppendLine("			  , AutoSaveFlag")
            .AppendLine("			  , NoV2MoneyFlag, NoContractDateFlag, NoContractBDateFlag,NoContractEDateFlag")
            .AppendLine("			  , attachFilesCode, attachMemo")
            .AppendLine("			  , acmWordNum, acmWorkUnitNo, acmWorkUserNo, WorkDepName")
            .AppendLine("			  , acvOutlayYear, acvOutlayCode, acvPlanCode, actKeys")
            .AppendLine("			  , acmBgtYear, acpTempPayMoney")
            .AppendLine("			  , acmNo1, acmNo2, acpPayNo, acmNo")
            .AppendLine("             , acvAdjustMoney, acmProdCaseVDate, acmProdCaseEDate")
            .AppendLine("             , VisaMoneyLeft, acmWordNumFull, acpMarkDate")
            .AppendLine("           )")
            ' Columns with Chinese names in the temp table are renamed to the target's columns:
            ' vendor to PayName, summary to acmMemo, award amount to V2Money, work plan to
            ' PlanName.
            .AppendLine("       SELECT prjYear, prjCaseNo, prjCaseNum, 廠商 As PayName, 摘要 As acmMemo, 決標金額 As V2Money")
            .AppendLine("            , acmProdCaseVDate as ContractDate, ContractBDate, ContractEDate")
            .AppendLine("			 , Null As ContractEDateMemo, 工作計畫 As PlanName")
            .AppendLine("			 , 實支金額 As AcpPayMoney, 應付金額 As VisaMoney")
            ' Each null amount counts as 0 in the total. For example, paid 100, payable null and
            ' reserved 50 give a TotalMoney of 150.
            .AppendLine("			 , 保留金額 As ReserveMoney, IsNull(實支金額,0) + IsNull(應付金額,0) + IsNull(保留金額,0) As TotalMoney")
            .AppendLine("			 , gov_y, gov_n, auth_a ")
            .AppendLine("            , auth_s, auth_o, report_y, report_n, judge_y, judge_n, proc_s, proc_p, proc_o ")
            .AppendLine("            , check_y, check_n, memo1")
            ' Audit, approval, auto-save and attachment columns start as null in the copied rows.
            .AppendLine("			  , Null As CreateDTime, Null As CreateUser, Null As ModifyDTime, Null As ModifyUser")
            .AppendLine("			  , Null As PassFlag, Null As PassDate, Null As PassDTime, Null As PassUser")
            .AppendLine("			  , Null As AutoSaveFlag")
            .AppendLine("			  , Null As NoV2MoneyFlag, Null As NoContractDateFlag, Null As NoContractBDateFlag, Null As NoContractEDateFlag")
            .AppendLine("			  , Null As attachFilesCode, Null As attachMemo")
            ' The temp table supplies two different columns. The spend-number column fills
            ' acmWordNum, and its own acmWordNum column fills acmWordNumFull.
            .AppendLine("			  , 動支編號 As acmWordNum, acmWorkUnitNo, acmWorkUserNo, WorkDepName")
            .AppendLine("			  , acvOutlayYear, acvOutlayCode, acvPlanCode, actKeys")
            .AppendLine("			  , acmBgtYear, 暫付金額 As acpTempPayMoney")
            .AppendLine("			  , acmNo1, acmNo2, acpPayNo, acmNo")
            .AppendLine("             , acvAdjustMoney, acmProdCaseVDate, acmProdCaseEDate")
            .AppendLine("               , VisaMoneyLeft, acmWordNum As acmWordNumFull, acpMarkDate ")
            .AppendLine("           From " & parTableName)
            ' Rows without a project year or case number are not copied.
            .AppendLine("   Where prjYear Is Not Null And prjCaseNo Is Not Null ")
        End With

        Call MyDBTools.DBSQLTool.GetDBExec(sb.ToString, parSqlCn)
        sb = Nothing
    End Sub
    ''' <summary>
    ''' Moves subsidy report rows from the temp table into ficSubsidyDataFinal, replacing the
    ''' current year's rows in the same way as the entrust method.
    ''' </summary>
    Private Sub MoveDataToficSubsidyData(ByVal parTableName As String, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing)

        Dim sb As New StringBuilder
        With sb
            ' Running the delete before the insert keeps reruns for the same year from duplicating
            ' rows.
            .AppendLine(" Delete From ficSubsidyDataFinal Where prjYear=" & intDefYear & ";")
            .AppendLine("Insert Into ficSubsidyDataFinal(")
            .AppendLine("           prjYear, prjCaseNo, prjCaseNum, OulName ")
            .AppendLine("           , acmMemo, PlanName ")
            .AppendLine("           , subsidy_y, subsidy_n, PayMoney, KeepMoney, TotalMoney, finish_y, finish_n ")
            .AppendLine("           , bgt_y, bgt_n, unfinishmemo, ReturnMoney, markdate, check_y, check_n  ")
            .AppendLine("           , memo1, subsidykind ")
            .AppendLine("           , CreateDTime, CreateUser, ModifyDTime, ModifyUser ")
            .AppendLine("           , PassFlag, PassDate, PassUser, PassDTime ")
            .AppendLine("           , attachFilesCode, attachMemo, AutoSaveFlag ")
            .AppendLine("           , acmWordNum, acmWorkUnitNo, acmWorkUserNo  ")
            .AppendLine("           , WorkDepName, acvOutlayYear, acvOutlayCode, acvPlanCode, actKeys ")
            .AppendLine("           , PayName, acmNo, acmNo1, acmNo2, acpPayNo, acpPayNo1 ")
            .AppendLine("           , AcpRealPayMoney, AcpTempPayMoney, acmWordNumFull")
            .AppendLine("           , acmSubsidyCode, ReturnDate, SubCatName")
            .AppendLine("       )")
            ' OulName falls back to acmPayName when it is null. The same expression also fills
            ' PayName below.
            .AppendLine("   Select  prjYear, prjCaseNo, prjCaseNum, IsNull(OulName, acmPayName) As OulName")
            .AppendLine("           , 摘要 As acmMemo, 工作計畫 As PlanName ")
            ' TotalMoney is the disbursed amount plus the reserved amount, with nulls counted as
            ' 0. For example, 200 disbursed and null reserved gives 200.
            .AppendLine("           , subsidy_y, subsidy_n, 已撥數 As PayMoney, 保留金額 As KeepMoney, IsNull(已撥數,0)+ IsNull(保留金額,0) As TotalMoney, finish_y, finish_n ")
            .AppendLine("           , bgt_y, bgt_n, unfinishmemo, 繳回款 As ReturnMoney, markdate, check_y, check_n ")
            .AppendLine("           , memo1, subsidykind")
            .AppendLine("           , Null As CreateDTime, Null As CreateUser, Null As ModifyDTime, Null As ModifyUser")
            .AppendLine("           , Null As PassFlag, Null As PassDate, Null As PassUser, Null As PassDTime")
            .AppendLine("           , Null As attachFilesCode, Null As attachMemo, Null As AutoSaveFlag")
            .AppendLine("           , 動支編號 As acmWordNum, acmWorkUnitNo, acmWorkUserNo  ")
            .AppendLine("           , WorkDepName, acvOutlayYear, acvOutlayCode, acvPlanCode, actKeys")
            .AppendLine("           , IsNull(OulName, acmPayName) As OulName, acmNo, acmNo1, acmNo2, acpPayNo, acpPayNo1")
            .AppendLine("           , 實支金額 As AcpRealPayMoney, 暫付金額 As AcpTempPayMoney, acmWordNum As acmWordNumFull")
            .AppendLine("           , acmSubsidyCode, 繳回日期 As ReturnDate, SubCatName")
            .AppendLine("   From " & parTableName)
            ' As in the entrust copy, rows missing prjYear or prjCaseNo are skipped.
            .AppendLine("   Where prjYear Is Not Null And prjCaseNo Is Not Null ")

        End With

        ' The callers pass Nothing for parSqlCn, leaving the connection choice to GetDBExec.
        Call MyDBTools.DBSQLTool.GetDBExec(sb.ToString, parSqlCn)
        sb = Nothing

    End Sub
End Class
