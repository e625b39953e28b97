Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool '所有的SQL增刪修查工具
Imports MyDBTools.DBBaseTool
Imports MyAutoUpdateDBData.BaseFun
Imports DB.CDCFun5.DAT.CDCFun5
Imports DB.CDCFun6.DAT
Imports DB.CDCFun6.DAT.DataModule
Imports DB.Base.BIZ
Imports DB.BasicData.DAT
Imports MyWebTools
Imports MyWebTools.ObjCtrlTool
Imports ToolsFun
Imports ToolsFun.WebDateFun
Imports Sys.FileUploadManager.ServerControl
Imports Sys.FileUploadManager

''' <summary>
''' Code-behind for the page that shows and edits one entrust record, chosen by the prjYear and
''' prjCaseNo query-string values. On first load it fills the form from the database through
''' LoadData and ShowSelectData. On save, DataCollection and RelEntrustMemoCollection turn the
''' controls back into rows, CheckInputData validates them, and BtnSave_Click writes the
''' attachments, the record and its memo links in one transaction.
''' </summary>
Public Class FrmEntrustData
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Re-read from the query string on every request, including postbacks, so it never depends on
    ''' view state; a missing or non-numeric value gives 0 through Val.
    ''' </summary>
    Dim intDefPrjYear As Integer '目前案件年度
    Dim intDefPrjCaseNo As Integer '目前案件案號
    ''' <summary>
    ''' Copied from the session on every load; DataCollection writes it into ModifyUser on each
    ''' save.
    ''' </summary>
    Dim strDefLoginUserName As String '登入者的帳號

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        strDefLoginUserName = Session("Login_UserName")
        ' The year is URL-decoded before Val but the case number is not; Val keeps only the
        ' leading numeric part, so "112abc" yields 112.
        intDefPrjYear = Val(System.Web.HttpUtility.UrlDecode(Request.QueryString("prjYear")) & "")
        intDefPrjCaseNo = Val(Request.QueryString("prjCaseNo") & "")

        If IsPostBack = False Then
            ' Any mod value other than "2", including none, locks pay name, memo and pass check
            ' for editing; CheckInputData uses the same test to decide whether the required-field
            ' checks run.
            If (Request.QueryString("mod") & "") <> "2" Then
                TBPayName.Enabled = False
                TBacmMemo.Enabled = False
                CBAccPass.Enabled = False
            End If

            ' Setup runs only on the first request, so a postback keeps what the user typed
            ' instead of reloading from the database.
            LoadSpeedMemoPickerData()

            Dim dt = LoadData()
            ShowSelectData(dt)

            ' The table that was just displayed is passed on, so the visibility rule is judged on
            ' the same row the form shows.
            KeyInCondition(dt)
        End If
    End Sub

    ''' <summary>
    ''' Hides the report, judge and other-task options unless the record's acvPlanCode starts with
    ''' "304"; CheckInputData requires those groups only for "304" codes, so both checks must use
    ''' the same prefix test.
    ''' </summary>
    Private Sub KeyInCondition(ByVal parDT As DataTable)
        If parDT.Rows.Count > 0 Then
            ' 委託事項類別(報告/評審/其他委託) vs 委託事項(報告)之關聯性
            If Left(parDT.Rows(0)("acvPlanCode") & "", 3) = "304" Then
                ' For example "30401" keeps every option visible, while "305" or an empty code
                ' falls through and hides them; with no row nothing is hidden.
                Return
            End If

            CBreport_n.Visible = False
            CBreport_y.Visible = False
            CBjudge_n.Visible = False
            CBjudge_y.Visible = False
            CBproc_o.Visible = False
            CBproc_p.Visible = False
            CBproc_s.Visible = False
            TBproc_o.Visible = False

        End If
    End Sub
    '載入memorandum的資料
    Private Sub LoadSpeedMemoPickerData()
        Dim dt As DataTable
        ' Lists the memos for the current year whose memoShowFlag is '1'; IsNull treats a missing
        ' flag as '0', so those memos are left out.
        dt = DB.CDCFun5.DAT.DAL.ficEntrustMemo.GetSelectDT(intDefPrjYear, 0, , " And IsNull(memoShowFlag,'0')='1' ")
        ' The whole picker table is hidden when no memo qualifies, rather than showing an empty
        ' grid.
        If dt.Rows.Count > 0 Then
            With GridView1
                .DataSource = dt
                .DataBind()
            End With

            Me.Table2.Visible = True
        Else
            Me.Table2.Visible = False
        End If
    End Sub

    '==============================================================================================
    '載入資料
    Private Function LoadData() As DataTable
        ' Returns the final entrust row or rows for the year and case number taken from the query
        ' string; the callers use only the first row.
        Return DB.CDCFun6.DAT.DAL.FicEntrustDataFinal.GetSelectDT(intDefPrjYear, intDefPrjCaseNo)
    End Function

    ''' <summary>
    ''' Reloads from the database after a successful save, so the form shows the stored values,
    ''' including the attachment key and pass tooltip.
    ''' </summary>
    Private Sub BindData()
        Dim dt As DataTable = LoadData()
        ShowSelectData(dt)
    End Sub

    ''' <summary>
    ''' Copies the first row into the form controls, or clears every control when the table is
    ''' empty.
    ''' </summary>
    Private Sub ShowSelectData(ByVal parDT As DataTable)
        Dim row As DataRow
        Dim fum As Sys.FileUploadManager.ServerControl.FileUploadManagerX

        Dim fumResult As Sys.FileUploadManager.ServerControl.FileUploadedList
        Dim s As String
        If parDT.Rows.Count > 0 Then
            row = parDT.Rows(0)
            ' Shown only in a label; DataCollection never reads it back, so the full word number
            ' is display-only here.
            LBAcmWordNum.Text = row(ficEntrustDataFinal.TableColName.acmWordNumFull)
            '建物
            SetCtrlVal("TBAcvPlanCode", row(DataModule.ficEntrustDataFinal.TableColName.acvPlanCode).ToString)
            '案號
            SetCtrlVal("TBPrjYear", row(DataModule.ficEntrustDataFinal.TableColName.prjYear))
            SetCtrlVal("TBPrjCaseNo", row(DataModule.ficEntrustDataFinal.TableColName.prjCaseNo))

            '備忘錄(長文字)
            SetCtrlVal("TBacmMemo", row(DataModule.ficEntrustDataFinal.TableColName.acmMemo))

            '付款名稱
            SetCtrlVal("TBPayName", row(DataModule.ficEntrustDataFinal.TableColName.PayName))

            ' 合約金額(整數)
            SetCtrlVal("TBV2Money", Format(Val(row(ficEntrustDataFinal.TableColName.V2Money) & ""), "#,0"))
            ' 無合約:註2
            SetCtrlVal("CBNoV2MoneyFlag", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.NoV2MoneyFlag) & ""))

            ' 訂約日期 
            SetCtrlVal("TBContractDate", BaseBiz.WDateToCDate(row(ficEntrustDataFinal.TableColName.ContractDate) & ""))
            ' 無訂約日期:註3
            SetCtrlVal("CBNoContractDateFlag", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.NoContractDateFlag) & ""))
            ' 完成預定日期
            SetCtrlVal("TBContractBDate", BaseBiz.WDateToCDate(row(ficEntrustDataFinal.TableColName.ContractBDate) & ""))
            ' 無完成預定日期:註4
            SetCtrlVal("CBNoContractBDateFlag", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.NoContractBDateFlag) & ""))
            ' 完成實際日期
            SetCtrlVal("TBContractEDate", BaseBiz.WDateToCDate(row(ficEntrustDataFinal.TableColName.ContractEDate) & ""))
            ' 無完成實際日期:註5
            SetCtrlVal("CBNoContractEDateFlag", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.NoContractEDateFlag) & ""))

            ' 按政府採購法辦理:選項:1.是2.否註1
            SetCtrlVal("CBgov_y", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.gov_y) & ""))
            SetCtrlVal("CBgov_n", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.gov_n) & ""))

            ' 委託辦理事項類別:1.報告事項2.評審事項3.其他委託事項註6
            SetCtrlVal("CBauth_a", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.auth_a) & ""))
            SetCtrlVal("CBauth_s", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.auth_s) & ""))
            SetCtrlVal("CBauth_o", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.auth_o) & ""))
            ' 委託事項(報告)
            SetCtrlVal("CBreport_y", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.report_y) & ""))
            SetCtrlVal("CBreport_n", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.report_n) & ""))
            ' 委託事項(評審)
            SetCtrlVal("CBjudge_y", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.judge_y) & ""))
            SetCtrlVal("CBjudge_n", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.judge_n) & ""))
            ' 委託事項(其他委託)
            SetCtrlVal("CBproc_s", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.proc_s) & ""))
            SetCtrlVal("CBproc_p", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.proc_p) & ""))
            ' 委託事項(其他委託):1.其他委託事項 選項、說明
            s = row(ficEntrustDataFinal.TableColName.proc_o) & ""
            ' proc_o holds either the marker "V", nothing, or free text. "V" ticks the checkbox,
            ' empty clears it, and any other text goes into TBproc_o with the checkbox left as it
            ' was.
            If s = "V" Then
                SetCtrlVal("CBproc_o", True)
            ElseIf s = "" Then
                SetCtrlVal("CBproc_o", False)
            Else
                SetCtrlVal("TBproc_o", s)
            End If

            ' 是否派員就地抽查:1.是2.否註7
            SetCtrlVal("CBcheck_y", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.check_y) & ""))
            SetCtrlVal("CBcheck_n", ConvetRptStringToBoolen(row(ficEntrustDataFinal.TableColName.check_n) & ""))
            ' 備註
            SetCtrlVal("TBmemo1", row(ficEntrustDataFinal.TableColName.memo1) & "")

            ' 是否通過檢核
            SetCtrlVal("CBAccPass", row(ficEntrustDataFinal.TableColName.PassFlag))
            ' Date and user are packed into the tooltip with "│" between them, in that order,
            ' because DataCollection splits the tooltip back apart at that separator to rebuild
            ' PassDate and PassUser.
            SetCtrlToolTip("CBAccPass", row(ficEntrustDataFinal.TableColName.PassDate) & "│" & row(ficEntrustDataFinal.TableColName.PassUser))

            '上傳附件將key設定到檔案
            fum = CType(FindControl("FileUploadManagerX1"), FileUploadManagerX)
            If fum IsNot Nothing Then
                ' With no stored attachment code, the upload manager is started fresh; otherwise
                ' it is bound to the saved key so existing files load.
                If row(ficEntrustDataFinal.TableColName.attachFilesCode) & "" = "" Then
                    fum.Start()
                Else
                    fum.LoadKey(row(ficEntrustDataFinal.TableColName.attachFilesCode) & "")
                End If
            End If
            '上傳附件結果顯示列表
            fumResult = CType(FindControl("FileUploadedList1"), Sys.FileUploadManager.ServerControl.FileUploadedList)
            If fumResult IsNot Nothing Then
                ' The result list gets the stored code even when it is empty.
                fumResult.Key = row(ficEntrustDataFinal.TableColName.attachFilesCode) & ""
            End If

            ' Runs after TBPrjCaseNo has been filled, because LoadRelEntrustMemo reads the case
            ' number from that text box.
            LoadRelEntrustMemo()
        Else
            ' An empty result also restarts the upload manager, through ClearCtrlData.
            ClearCtrlData()
        End If

    End Sub

    '將資料存入資料表
    Private Function DataCollection() As DataTable
        ' Builds a single row in the shape of the final entrust table from the current control
        ' values; BtnSave_Click validates it with CheckInputData and then writes it with
        ' UpdateData.
        Dim dt As DataTable = DB.CDCFun6.DAT.DAL.FicEntrustDataFinal.GetEmptyDT
        Dim dr As DataRow = dt.NewRow

        Dim StrV As String
        Dim s As String
        Dim t As String

        dr.Item(DataModule.ficEntrustDataFinal.TableColName.prjYear) = intDefPrjYear
        ' The case number is normalised through Val and written back, so "007" becomes 7 and
        ' non-numeric text becomes 0, both in the row and on screen.
        Dim intPrjCaseNo As Integer = Val(GetCtrlVal("TBPrjCaseNo"))
        SetCtrlVal("TBPrjCaseNo", intPrjCaseNo)
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.prjCaseNo) = intPrjCaseNo

        dr.Item(DataModule.ficEntrustDataFinal.TableColName.PayName) = GetCtrlVal("TBPayName") & ""
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.acmMemo) = GetCtrlVal("TBacmMemo") & ""
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.acvPlanCode) = GetCtrlVal("TBAcvPlanCode") & ""

        'V2Money 合約金額(整數)
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.V2Money) = Val(Replace(GetCtrlVal("TBV2Money"), ",", "") & "")
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.NoV2MoneyFlag) = ConvetBoolenToRptString(GetCtrlVal("CBNoV2MoneyFlag") & "")

        ' ContractDate 訂約日期
        StrV = ToolsFun.WebDateFun.StrToDate(GetCtrlVal("TBContractDate") & "", 0)
        If StrV <> vbNullString Then
            dr.Item(DataModule.ficEntrustDataFinal.TableColName.ContractDate) = StrV
        End If
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.NoContractDateFlag) = ConvetBoolenToRptString(GetCtrlVal("CBNoContractDateFlag") & "")
        StrV = ToolsFun.WebDateFun.StrToDate(GetCtrlVal("TBContractBDate") & "", 0)
        If StrV <> vbNullString Then
            dr.Item(DataModule.ficEntrustDataFinal.TableColName.ContractBDate) = StrV
        End If
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.NoContractBDateFlag) = ConvetBoolenToRptString(GetCtrlVal("CBNoContractBDateFlag") & "")
        StrV = ToolsFun.WebDateFun.StrToDate(GetCtrlVal("TBContractEDate") & "", 0)
        If StrV <> vbNullString Then
            dr.Item(DataModule.ficEntrustDataFinal.TableColName.ContractEDate) = StrV
        End If
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.NoContractEDateFlag) = ConvetBoolenToRptString(GetCtrlVal("CBNoContractEDateFlag") & "")

        ' 按政府採購法辦理:選項:1.是2.否註1
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.gov_y) = ConvetBoolenToRptString(GetCtrlVal("CBgov_y") & "")
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.gov_n) = ConvetBoolenToRptString(GetCtrlVal("CBgov_n") & "")

        ' 委託辦理事項類別:1.報告事項2.評審事項3.其他委託事項註6
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.auth_a) = ConvetBoolenToRptString(GetCtrlVal("CBauth_a") & "")
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.auth_s) = ConvetBoolenToRptString(GetCtrlVal("CBauth_s") & "")
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.auth_o) = ConvetBoolenToRptString(GetCtrlVal("CBauth_o") & "")


        ' 委託事項(報告)
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.report_y) = ConvetBoolenToRptString(GetCtrlVal("CBreport_y") & "")
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.report_n) = ConvetBoolenToRptString(GetCtrlVal("CBreport_n") & "")

        ' 委託事項(評審)
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.judge_y) = ConvetBoolenToRptString(GetCtrlVal("CBjudge_y") & "")
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.judge_n) = ConvetBoolenToRptString(GetCtrlVal("CBjudge_n") & "")

        ' 委託事項(其他委託)
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.proc_s) = ConvetBoolenToRptString(GetCtrlVal("CBproc_s") & "")
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.proc_p) = ConvetBoolenToRptString(GetCtrlVal("CBproc_p") & "")
        ' Non-blank text in TBproc_o takes priority over the checkbox, mirroring how
        ' ShowSelectData splits proc_o into the "V" marker or free text.
        s = Trim(GetCtrlVal("TBproc_o") & "")
        If s = "" Then
            s = ConvetBoolenToRptString(GetCtrlVal("CBproc_o") & "")
        End If
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.proc_o) = s

        ' 是否派員就地抽查:1.是2.否註7
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.check_y) = ConvetBoolenToRptString(GetCtrlVal("CBcheck_y") & "")
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.check_n) = ConvetBoolenToRptString(GetCtrlVal("CBcheck_n") & "")
        ' 備註
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.memo1) = GetCtrlVal("TBmemo1") & ""

        ' 是否通過檢核
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.PassFlag) = IIf((GetCtrlVal("CBAccPass") & "") = "True", "1", "0")


        dr.Item(DataModule.ficEntrustDataFinal.TableColName.ModifyUser) = strDefLoginUserName
        ' The timestamp is formatted with year first, in 24-hour time.
        dr.Item(DataModule.ficEntrustDataFinal.TableColName.ModifyDTime) = Format(Now(), "yyyy/MM/dd HH:mm:ss")
        '通過檢核者設定Pass管制者與時間戳
        s = GetCtrlToolTip("CBAccPass")
        If s.IndexOf("│") >= 0 Then
            dr.Item(DataModule.ficEntrustDataFinal.TableColName.PassUser) = s.Split("│"c)(1)
            t = s.Split("│"c)(0)
            t = ToolsFun.WebDateFun.StrToDate(t, 0) & ""
            If t <> vbNullString Then
                dr.Item(DataModule.ficEntrustDataFinal.TableColName.PassDate) = t
            End If
        Else
            ' With no separator the whole tooltip, for example the empty string set by
            ' ClearCtrlData, goes into PassUser and PassDate stays unset.
            dr.Item(DataModule.ficEntrustDataFinal.TableColName.PassUser) = s
        End If

        ' The row is added only after every column is filled, so the returned table always holds
        ' exactly one row.
        dt.Rows.Add(dr)
        Return dt

    End Function

    '清空所有控件
    Private Sub ClearCtrlData()
        ' Resets every input and the pass tooltip to empty or unchecked, and restarts the upload
        ' manager so a new attachment key is used.
        SetCtrlVal("TBAcvPlanCode", "") '建物
        SetCtrlVal("TBacmMemo", "") '合約名稱
        SetCtrlVal("TBPayName", "") '付款名稱
        SetCtrlVal("TBV2Money", "") ' 合約金額(整數)
        SetCtrlVal("CBNoV2MoneyFlag", False) ' 無合約:註2
        SetCtrlVal("TBContractDate", "")  ' 訂約日期
        SetCtrlVal("CBNoContractDateFlag", False) ' 無訂約日期:註3
        SetCtrlVal("TBContractBDate", "")  ' 完成預定日期
        SetCtrlVal("CBNoContractBDateFlag", False)  ' 無完成預定日期:註4
        SetCtrlVal("TBContractEDate", "")  ' 完成實際日期
        SetCtrlVal("CBNoContractEDateFlag", False) ' 無完成實際日期:註5
        SetCtrlVal("CBgov_y", False) ' 按政府採購法辦理:選項:1.是2.否註1
        SetCtrlVal("CBgov_n", False) ' 按政府採購法辦理:選項:1.是2.否註1
        SetCtrlVal("CBauth_a", False)  ' 委託辦理事項類別:1.報告事項2.評審事項3.其他委託事項註6
        SetCtrlVal("CBauth_s", False)  ' 委託辦理事項類別:1.報告事項2.評審事項3.其他委託事項註6
        SetCtrlVal("CBauth_o", False)  ' 委託辦理事項類別:1.報告事項2.評審事項3.其他委託事項註6
        SetCtrlVal("CBreport_y", False)  ' 委託事項(報告)
        SetCtrlVal("CBreport_n", False)  ' 委託事項(報告)
        SetCtrlVal("CBjudge_y", False)  ' 委託事項(評審)
        SetCtrlVal("CBjudge_n", False)  ' 委託事項(評審)
        SetCtrlVal("CBproc_s", False)  ' 委託事項(其他委託)
        SetCtrlVal("CBproc_p", False)  ' 委託事項(其他委託)
        SetCtrlVal("CBproc_o", False)  ' 委託事項(其他委託)
        SetCtrlVal("CBcheck_y", False)  ' 是否派員就地抽查:1.是2.否註7
        SetCtrlVal("CBcheck_n", False)  ' 是否派員就地抽查:1.是2.否註7
        SetCtrlVal("TBmemo1", "")  ' 備註
        SetCtrlVal("TBMemoKeys", "") ' 相關備忘錄
        SetCtrlVal("CBAccPass", False) '是否通過檢核
        SetCtrlToolTip("CBAccPass", "")  '通過檢核者與時間戳

        '上傳附件將key設定到檔案
        Dim fum As FileUploadManagerX
        fum = CType(FindControl("FileUploadManagerX1"), FileUploadManagerX)
        If fum IsNot Nothing Then fum.Start()
    End Sub

    '載入相關備忘錄
    Private Sub LoadRelEntrustMemo()
        '透過年度與案號來載入資料
        Dim dt As DataTable
        ' The links are looked up by the key "year:caseNo", using the case number from the text
        ' box, so ShowSelectData must fill that box before calling here.
        Dim intPrjCaseNo As Integer = Val(GetCtrlVal("TBPrjCaseNo"))

        dt = DB.CDCFun6.DAT.DAL.RelEntrustMemoFinal.GetSelectDT(intDefPrjYear & ":" & intPrjCaseNo)
        Dim s As String = ""
        ' Joins every MemoKeys value with commas and no spaces, for example "A,B,C";
        ' RelEntrustMemoCollection splits on the same comma.
        For Each row As System.Data.DataRow In dt.Rows
            If s <> vbNullString Then s = s & ","
            s = s & row("MemoKeys")
        Next
        SetCtrlVal("TBMemoKeys", s)
    End Sub

    '相關備忘錄從前面的控件載入
    Private Function RelEntrustMemoCollection() As DataTable

        ' Turns the comma-separated text in TBMemoKeys back into one link row per key, each tied
        ' to the case key "year:caseNo".
        Dim dt As DataTable = DB.CDCFun6.DAT.DAL.RelEntrustMemoFinal.GetEmptyDT
        Dim dr As DataRow
        Dim MemoKeys As String = GetCtrlVal("TBMemoKeys")
        ' A blank box gives a single empty element, which the check below skips, so no link rows
        ' are produced.
        Dim ary() As String = MemoKeys.Split(","c)

        For i As Integer = 0 To UBound(ary)
            ' Empty pieces are dropped but pieces are not trimmed, so "A,,B" gives two rows while
            ' "A, B" keeps " B" with its leading space.
            If ary(i) <> "" Then
                dr = dt.NewRow()
                dr.Item(DataModule.RelEntrustMemoFinal.TableColName.PrjCaseKeys) = intDefPrjYear & ":" & GetCtrlVal("TBPrjCaseNo")
                dr.Item(DataModule.RelEntrustMemoFinal.TableColName.MemoKeys) = ary(i)
                dt.Rows.Add(dr)
            End If
        Next

        Return dt
    End Function


    ''' <summary>
    ''' Saves the form: validates, then inside one transaction saves attachments, updates the
    ''' record, and replaces the memo links; a validation message stops the save before any
    ''' connection is made.
    ''' </summary>
    Protected Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click

        Dim dt As DataTable = DataCollection()
        Dim dtMemo As DataTable = RelEntrustMemoCollection()
        Dim cn As SqlConnection
        Dim trans As SqlTransaction
        Dim cmd As SqlCommand
        Dim Msg As String
        Dim BolCnPara As Boolean
        Dim fum As Sys.FileUploadManager.ServerControl.FileUploadManagerX
        Dim fileKey As String
        Dim d As FileUploadManagerData
        ' All failed checks come back together as numbered lines, and any non-empty text blocks
        ' the save.
        Msg = CheckInputData(dt) '輸入檢核

        If Msg <> "" Then
            WebMsgBox.Show(Msg)
            Exit Sub
        End If

        ' BolCnPara decides below whether this method disposes the command, transaction and
        ' connection.
        BolCnPara = CheckConnection(cmd, trans, cn)

        Try
            ' The key defaults to empty, so without an upload control the record's attachFilesCode
            ' is saved as empty.
            fileKey = ""
            fum = CType(Me.FindControl("FileUploadManagerX1"), FileUploadManagerX)
            If fum IsNot Nothing Then
                fileKey = fum.Key
                ' The attachment rows carry the session user's name and number, and are saved in
                ' the same transaction as the record so a rollback undoes both.
                d = New FileUploadManagerData
                d.CreateUserName = Sys.BusinessLayer.Info.SysSessions.default_UserName
                d.CreateUserNo = Val(Sys.BusinessLayer.Info.SysSessions.default_UserNo)
                '附件存入資料庫
                fum.Save(d, trans)

            End If
            ' The row's attachment code is overwritten with the upload manager's current key,
            ' which a fresh Start in ShowSelectData or ClearCtrlData may have changed.
            If dt.Columns.Contains("attachFilesCode") AndAlso dt.Rows.Count > 0 Then dt.Rows(0)("attachFilesCode") = fileKey
            UpdateData(dt, cn, trans)

            ' The old memo links are deleted before the new ones are written, so the saved set
            ' exactly matches TBMemoKeys; both steps share the transaction, so a failure keeps the
            ' old links.
            DeleteRelEntrustMemo(cn, trans)

            DB.CDCFun5.DAT.DAL.RelEntrustMemo.AutoUpdateDataToDBSrv(dtMemo, , cmd, cn, trans)

            ' Commit the transaction
            trans.Commit()

            WebMsgBox.Show("存檔成功。")
            ' BindData runs only after the commit, so the form reloads the values that were
            ' actually stored.
            BindData()

        Catch ex As Exception
            ' Any failure in the attachment save, update, delete or insert rolls back all of them,
            ' and the exception text is shown to the user.
            trans.Rollback()
            WebMsgBox.Show(ex.Message)
        End Try

        ' Cleanup runs after both the success and the failure paths, but only when BolCnPara is
        ' True.
        If BolCnPara = True Then
            cmd.Dispose()
            trans.Dispose()
            cn.Close()
            cn.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Returns an empty string when the row passes, otherwise one numbered line per failed rule,
    ''' separated by CRLF; CNT keeps the numbering continuous across all rules.
    ''' </summary>
    Private Function CheckInputData(ByRef parDT As DataTable)

        '檢核輸入的資料有沒有問題
        Const cCrlf As String = vbCrLf
        Dim pos As Integer
        Dim s As String = ""
        Dim retS As String = ""
        Dim CNT As Integer = 0
        Dim sep_t() As String 'separator

        If parDT.Rows.Count > 0 Then
            For row As Integer = 0 To parDT.Rows.Count - 1

                ' The required-field group runs only when mod is not "2"; the memo and attachment
                ' rules after it apply in every mode.
                If (Request.QueryString("mod") & "") <> "2" Then
                    '合約金額 / 無合約金額
                    If CBNoV2MoneyFlag.Checked = False AndAlso Val(Replace(TBV2Money.Text, ",", "")) = 0 Then
                        CNT += 1
                        retS += "(" & CNT & ").請設定「合約金額」，如無合約金額請勾選「無合約金額」。" & cCrlf
                    End If

                    '訂約日期 / 無訂約日期
                    If CBNoContractDateFlag.Checked = False AndAlso parDT.Rows(row)("ContractDate") & "" = "" Then
                        CNT += 1
                        retS += "(" & CNT & ").請設定「訂約日期」，如無日期請勾選「無訂約日期」。" & cCrlf
                    End If

                    '有合約金額時一定要有訂約日期
                    If parDT.Rows(row)("ContractDate") & "" = "" AndAlso Val(Replace(TBV2Money.Text, ",", "")) > 0 Then
                        CNT += 1
                        retS += "(" & CNT & ").有「合約金額」時，一定要輸入「訂約日期」。" & cCrlf
                    End If

                    '完成預定日期 / 無完成預定日期
                    If CBNoContractBDateFlag.Checked = False AndAlso parDT.Rows(row)("ContractBDate") & "" = "" Then
                        CNT += 1
                        retS += "(" & CNT & ").請設定「完成預定日期」，如無日期請勾選「無預定日期」。" & cCrlf
                    End If

                    '完成實際日期 / 無完成實際日期
                    If CBNoContractEDateFlag.Checked = False AndAlso parDT.Rows(row)("ContractEDate") & "" = "" Then
                        CNT += 1
                        retS += "(" & CNT & ").請設定「完成實際日期」，如無日期請勾選「無實際日期」。" & cCrlf
                    End If

                    '按政府採購法辦理
                    If parDT.Rows(row)("gov_y") & "" = "" AndAlso parDT.Rows(row)("gov_n") & "" = "" Then
                        CNT += 1
                        retS += "(" & CNT & ").請設定「按政府採購法辦理」。" & cCrlf
                    End If

                    '委託辦理事項類別:1.報告事項2.評審事項3.其他委託事項註6
                    If parDT.Rows(row)("auth_a") & "" = "" AndAlso parDT.Rows(row)("auth_s") & "" = "" AndAlso parDT.Rows(row)("auth_o") & "" = "" Then
                        CNT += 1
                        retS += "(" & CNT & ").請設定「委託辦理事項類別」。" & cCrlf
                    End If


                    ' Only plan codes starting with "304" need the report, judge and processing
                    ' groups, which matches the controls left visible by KeyInCondition.
                    If Left(parDT.Rows(row)("acvPlanCode"), 3) = "304" Then
                        ' 委託事項類別(報告/評審/其他委託) vs 委託事項(報告)之關聯性
                        If parDT.Rows(row)("report_y") & "" = "" AndAlso parDT.Rows(row)("report_n") & "" = "" Then
                            CNT += 1
                            retS += "(" & CNT & ").請設定「報告」。" & cCrlf
                        End If

                        If parDT.Rows(row)("judge_y") & "" = "" AndAlso parDT.Rows(row)("judge_n") & "" = "" Then
                            CNT += 1
                            retS += "(" & CNT & ").請設定「評審」。" & cCrlf
                        End If

                        If parDT.Rows(row)("proc_s") & "" = "" AndAlso parDT.Rows(row)("proc_p") & "" = "" AndAlso parDT.Rows(row)("proc_o") & "" = "" Then
                            CNT += 1
                            retS += "(" & CNT & ").請設定「委託事項(報告)處理」。" & cCrlf
                        End If

                    End If

                    '是否派員就地抽查:1.是2.否註7
                    If parDT.Rows(row)("check_y") & "" = "" AndAlso parDT.Rows(row)("check_n") & "" = "" Then
                        CNT += 1
                        retS += "(" & CNT & ").請設定「是否派員就地抽查」。" & cCrlf
                    End If
                End If

                s = parDT.Rows(row)("ContractDate") & ""
                ' The cutoff is July 1 of the project year plus 1911; a contract date on or after
                ' it requires memo1. CDate needs both values in a format it can parse.
                If s <> "" AndAlso CDate(s) >= CDate(intDefPrjYear + 1911 & "/07/01") AndAlso parDT.Rows(row)("memo1") & "" = "" Then
                    CNT += 1
                    retS += "(" & CNT & ").因為「訂約日期」大於7/1，所以「備註」欄位一定要輸入。" & cCrlf
                End If

                '沒有完成實際日期時，備註一定要輸入
                If parDT.Rows(row)("ContractEDate") & "" = "" AndAlso parDT.Rows(row)("memo1") & "" = "" Then
                    CNT += 1
                    retS += "(" & CNT & ").因為沒有輸入「完成實際日期」，所以「備註」欄位一定要輸入。" & cCrlf
                End If

                '按政府採購法辦理選「否」時，需說明原因
                If parDT.Rows(row)("gov_n") & "" <> "" AndAlso parDT.Rows(row)("memo1") & "" = "" Then
                    CNT += 1
                    retS += "(" & CNT & ").因為「按政府採購法辦理」選「否」，所以「備註」欄位一定要輸入。" & cCrlf
                End If

                If Left(parDT.Rows(row)("acvPlanCode"), 3) = "304" Then
                    'report_y/n
                    If parDT.Rows(row)("report_n") & "" <> "" AndAlso parDT.Rows(row)("memo1") & "" = "" Then
                        CNT += 1
                        retS += "(" & CNT & ").因為「報告」選「無」，所以「備註」欄位一定要輸入。" & cCrlf
                    End If


                    'judge_y/n
                    If parDT.Rows(row)("judge_n") & "" <> "" AndAlso parDT.Rows(row)("memo1") & "" = "" Then
                        CNT += 1
                        retS += "(" & CNT & ").因為「評審」選「無」，所以「備註」欄位一定要輸入。" & cCrlf
                    End If


                    'proc_s/p/o
                    If parDT.Rows(row)("proc_o") & "" <> "" AndAlso parDT.Rows(row)("memo1") & "" = "" Then
                        CNT += 1
                        retS += "(" & CNT & ").因為「委託事項(報告)處理」選「其他委託事項」，所以「備註」欄位一定要輸入。" & cCrlf
                    End If

                End If

                '是否派員就地抽查選「否」時，要輸入備註
                If parDT.Rows(row)("check_n") & "" <> "" AndAlso parDT.Rows(row)("memo1") & "" = "" Then
                    CNT += 1
                    retS += "(" & CNT & ").因為「是否派員就地抽查」選「否」，所以「備註」欄位一定要輸入。" & cCrlf
                End If


                ' memo1 is split on "、" only when it contains "註1", so for "註1、註7" the pieces are
                ' "註1" and "註7".
                pos = parDT.Rows(row)("memo1").ToString.IndexOf("註1")
                If pos <> -1 Then
                    sep_t = parDT.Rows(row)("memo1").ToString.Split("、"c)
                End If

                ' Fails when "註1" is one exact piece of memo1 while gov_y is set, because that
                ' note goes with answering "no" to the procurement question.
                If sep_t IsNot Nothing AndAlso parDT.Rows(row)("gov_y") & "" <> "" AndAlso sep_t.Contains("註1") Then
                    CNT += 1
                    retS += "(" & CNT & ").因為選註1，所以「按政府採購法辦理」選「否」。" & cCrlf
                End If

                '是否派員就地抽查選「是」時，檢查是否有上傳檔案
                Dim fum As Sys.FileUploadManager.ServerControl.FileUploadManagerX
                Dim fileKey As String
                Dim t As DataTable
                ' Looks for files under the current upload key in the temporary file table first,
                ' then in the saved file table, so both new uploads and previously saved files
                ' count.
                fum = CType(Me.FindControl("FileUploadManagerX1"), FileUploadManagerX)
                If fum IsNot Nothing Then
                    fileKey = fum.Key
                    t = Sys.FileUploadManager.DataAccessLayer.TableModel.SysTable.fileDetailTemp.GetDataTable(fileKey)
                    If t.Rows.Count = 0 Then
                        t = Sys.FileUploadManager.DataAccessLayer.TableModel.SysTable.fileDetail.GetDataTable(fileKey)
                    End If
                    ' Ticking check_y needs at least one file found above or a "註7" anywhere in
                    ' memo1.
                    If parDT.Rows(row)("check_y") & "" <> "" AndAlso (t.Rows.Count = 0 And parDT.Rows(row)("memo1").ToString.IndexOf("註7") < 0) Then
                        CNT += 1
                        retS += "(" & CNT & ").因為「是否派員就地抽查」選「是」，所以一定要上傳附件或是選擇註7。" & cCrlf

                    End If
                End If
            Next
        End If


        Return retS



    End Function

    ''' <summary>
    ''' Builds the update statement for the final entrust table, matched on prjYear and prjCaseNo;
    ''' all values are passed as parameters, not concatenated into the SQL.
    ''' </summary>
    Private Function GetUpdateSql() As String
        Dim dbSqlStr As New System.Text.StringBuilder


        With dbSqlStr
            .AppendLine(" Update ficEntrustDataFinal Set ")
            .AppendLine("  PayName = @parPayName")
            .AppendLine(", acmMemo = @paracmMemo, V2Money = @parV2Money")
            .AppendLine(", ContractDate = @parContractDate, ContractBDate = @parContractBDate")
            ' Columns wrapped in IsNull keep their stored value when the parameter arrives as
            ' NULL; the other columns are overwritten, empty values included.
            .AppendLine(", ContractEDate = @parContractEDate, ContractEDateMemo = IsNull(@parContractEDateMemo, ContractEDateMemo)")
            .AppendLine(", gov_y = @pargov_y, gov_n = @pargov_n")
            .AppendLine(", auth_a = @parauth_a, auth_s = @parauth_s")
            .AppendLine(", auth_o = @parauth_o, report_y = @parreport_y")
            .AppendLine(", report_n = @parreport_n, judge_y = @parjudge_y")
            .AppendLine(", judge_n = @parjudge_n, proc_s = @parproc_s")
            .AppendLine(", proc_p = @parproc_p, proc_o = @parproc_o")
            .AppendLine(", check_y = @parcheck_y, check_n = @parcheck_n")
            .AppendLine(", memo1 = @parmemo1, CreateDTime = IsNull(@parCreateDTime, CreateDTime)")
            .AppendLine(", ModifyDTime = @parModifyDTime")
            .AppendLine(", ModifyUser = @parModifyUser")
            .AppendLine(", PassFlag = @parPassFlag, PassUser = @parPassUser")
            .AppendLine(", PassDate = @parPassDate, PassDTime = IsNull(@parPassDTime, PassDTime)")
            .AppendLine(", attachFilesCode = @parattachFilesCode, attachMemo = IsNull(@parattachMemo, attachMemo)")
            .AppendLine(", NoV2MoneyFlag = @parNoV2MoneyFlag")
            .AppendLine(", NoContractDateFlag = @parNoContractDateFlag, NoContractBDateFlag = @parNoContractBDateFlag")
            .AppendLine(", NoContractEDateFlag = @parNoContractEDateFlag")
            ' "Where 1=1" lets every real condition start with And; the pair year and case number
            ' selects which rows are updated.
            .AppendLine("   Where 1=1")
            .AppendLine("     And prjYear = @parprjYear")
            .AppendLine("     And prjCaseNo = @parprjCaseNo")

        End With
        Return dbSqlStr.ToString
    End Function

    ''' <summary>
    ''' Runs the update for the first row only, inside the caller's connection and transaction when
    ''' they are given.
    ''' </summary>
    Private Sub UpdateData(ByRef parDT As DataTable, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        Dim dr As DataRow
        Dim strSqlTable As String
        Dim sp As MyDBTools.DBBaseTool.ParameterCollection 'sqlparamenter collections
        Dim strSql As String

        dr = parDT.Rows(0)
        strSqlTable = "ficEntrustDataFinal"
        ' The row and table name go to GetSQLParamsReady for the parameter set; the statement
        ' expects @par-prefixed names for every column it sets and for both key columns.
        sp = MyAutoUpdateDBData.BaseFun.GetSQLParamsReady(dr, , strSqlTable)
        strSql = GetUpdateSql()
        MyDBTools.DBSQLTool.GetDBExec(strSql, sp, parSqlCn, parSqlTrans)

    End Sub
    '刪除相關備忘錄
    Private Sub DeleteRelEntrustMemo(Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        Dim strSql As String
        Dim sp As MyDBTools.DBBaseTool.ParameterCollection 'sqlparamenter collections

        ' Removes every memo link for this case so that BtnSave_Click can insert the current set
        ' afterwards.
        strSql = " Delete From [dbo].[RelEntrustMemoFinal] Where PrjCaseKeys=@parPrjCaseKeys"
        sp = New MyDBTools.DBBaseTool.ParameterCollection
        ' The key is built from the query-string year and case number in the same "year:caseNo"
        ' form used when loading and collecting links.
        sp.Add(GetSqlParameter("@parPrjCaseKeys", intDefPrjYear & ":" & intDefPrjCaseNo, SqlDbType.VarChar))
        MyDBTools.DBSQLTool.GetDBExec(strSql, sp, parSqlCn, parSqlTrans)
    End Sub

    Protected Sub btnSetAllWorkUserName_Click(sender As Object, e As EventArgs) Handles btnSetAllWorkUserName.Click
    End Sub
End Class
