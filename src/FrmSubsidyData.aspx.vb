Imports System.Web.UI.WebControls


Imports DB.SelteZa.DAT
Imports DB.SelteZa.DAT.DAL
Imports DB.DALRIVIKFun5.DAT

Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyWebTools
Imports MyWebTools.AuthTool
Imports MyStrTool
Imports MyUIStrTool
Imports MyNumTool
Imports MyWebTools.WebMsgBox

Imports MyAutoUpdateDBData
Imports MyAutoUpdateDBData.EnumClass

Imports ToolsFun
Imports ToolsFun.ComFun

Imports ExcelHelper

Imports Sys.FileUploadManager
Imports Sys.FileUploadManager.ServerControl

Partial Public Class FrmSubsidyData
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shows and saves one subsidy-review record, found by the year and case number in the query
    ''' string, together with its attached files and a comma-separated list of linked memo keys. On
    ''' the first request Page_Load fills a memo picker grid and calls BindData, which loads the
    ''' record through LoadData and copies it into the controls with ShowSelectData, or clears them
    ''' with ClearCtrlData when nothing is found. On save, DataCollection and
    ''' RelSubsidyMemoCollection read the controls back into DataTables and CheckInputData validates
    ''' them. The file data, the record update and the delete-then-insert of memo links then run in
    ''' one SQL transaction, and the form is reloaded after the commit. The year holds the prjYear
    ''' query-string value after Val, so a missing or non-numeric value becomes 0.
    ''' </summary>
    Dim intDefPrjYear As Integer
    ''' <summary>
    ''' Case number from the prjCaseNo query string. It keys the reads in LoadData and the delete in
    ''' DeleteRelSubsidyMemo.
    ''' </summary>
    Dim intDefPrjCaseNo As Integer

    ''' <summary>
    ''' Session login name. DataCollection writes it to ModifyUser and also uses it as the pass user
    ''' when the CBAccPass tooltip has no stored user.
    ''' </summary>
    Dim strDefLoginUserName As String

    ''' <summary>
    ''' Runs on every request, including postbacks. The fields above are set again each time because
    ''' plain page fields do not survive between requests.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        strDefLoginUserName = Session("Login_UserName")

        ' Appending "" turns a missing query value into an empty string, and Val then gives 0. For
        ' example, prjCaseNo=7 gives 7 and an absent key gives 0.
        intDefPrjYear = Val(System.Web.HttpUtility.UrlDecode(Request.QueryString("prjYear")) & "")
        intDefPrjCaseNo = Val(Request.QueryString("prjCaseNo") & "")

        If Not IsPostBack Then
            ' Any mod value other than "2", including none at all, locks the name, plan and pass
            ' controls. CheckInputData applies the same mod test, so validation runs only in this
            ' locked mode.
            If Request.QueryString("mod") & "" <> "2" Then
                TBOulName.Enabled = False
                TBacmMemo.Enabled = False
                CBAccPass.Enabled = False
            End If

            ' Fills the memo picker before BindData fills the record. Both run only on the first
            ' load, so a postback keeps what the controls already hold.
            LoadSpeedMemoPickerData()

            Call BindData()
        End If
    End Sub

    ''' <summary>
    ''' Loads the memo picker for the current year and shows its table only when at least one row
    ''' exists.
    ''' </summary>
    Private Sub LoadSpeedMemoPickerData()
        Dim dt As DataTable
        Dim strFindSQL1 As String = ""

        ' SQL fragment that is appended to the query. A null memoShowFlag counts as '0', so only
        ' rows flagged '1' are listed.
        strFindSQL1 = " And IsNull(memoShowFlag,'0')='1' "

        dt = DB.DALRIVIKFun5.DAT.DAL.ficSubsidyMemo.GetSelectDT(intDefPrjYear, 0, Nothing, strFindSQL1, Nothing)

        If dt.Rows.Count > 0 Then
            With GridView1
                .DataSource = dt
                .DataBind()
            End With
            Table2.Visible = True
        Else
            ' With no memos, the whole picker table is hidden rather than shown empty.
            Table2.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Reads the record keyed by the query-string year and case number.
    ''' </summary>
    Private Function LoadData() As DataTable
        Return FicSubsidyDataFinal.GetSelectDT(intDefPrjYear, intDefPrjCaseNo)
    End Function

#Region "BindData"
    ''' <summary>
    ''' Reloads the record from the database into the controls. BtnSave_Click also calls it after a
    ''' commit, so the form shows what was stored.
    ''' </summary>
    Private Sub BindData()
        Dim dt As DataTable = LoadData()
        Call ShowSelectData(dt)
    End Sub

    ''' <summary>
    ''' Only the first row is used. An empty table sends control to ClearCtrlData instead.
    ''' </summary>
    Private Sub ShowSelectData(ByVal parDT As DataTable)
        If parDT.Rows.Count > 0 Then
            Dim row As DataRow
            Dim oFileUploadManagerX As FileUploadManagerX
            Dim oFileUploadedList As FileUploadedList

            row = parDT.Rows(0)

            LBAcmWordNum.Text = row(FicSubsidyDataFinal.TableColName.acmWordNumFull) & ""

            Call ObjCtrlTool.SetCtrlVal("TBPrjYear", row(FicSubsidyDataFinal.TableColName.prjYear))
            Call ObjCtrlTool.SetCtrlVal("TBPrjCaseNo", row(FicSubsidyDataFinal.TableColName.prjCaseNo))

            Call ObjCtrlTool.SetCtrlVal("TBOulName", row(FicSubsidyDataFinal.TableColName.OulName))
            ' Changes only the loaded DataTable row, not any control. On save, DataCollection sets
            ' PayName from TBOulName in the same way.
            row(FicSubsidyDataFinal.TableColName.PayName) = row(FicSubsidyDataFinal.TableColName.OulName)

            ''計畫名稱
            Call ObjCtrlTool.SetCtrlVal("TBacmMemo", row(FicSubsidyDataFinal.TableColName.acmMemo))

            ''補助地方
            Call ObjCtrlTool.SetCtrlVal("CBsubsidy_y", DALRIVIKFun5.ConvetRptStringToBoolen(row(FicSubsidyDataFinal.TableColName.subsidy_y) & ""))
            Call ObjCtrlTool.SetCtrlVal("CBsubsidy_n", DALRIVIKFun5.ConvetRptStringToBoolen(row(FicSubsidyDataFinal.TableColName.subsidy_n) & ""))

            ''計畫執行情形
            Call ObjCtrlTool.SetCtrlVal("CBfinish_y", DALRIVIKFun5.ConvetRptStringToBoolen(row(FicSubsidyDataFinal.TableColName.finish_y) & ""))
            Call ObjCtrlTool.SetCtrlVal("CBfinish_n", DALRIVIKFun5.ConvetRptStringToBoolen(row(FicSubsidyDataFinal.TableColName.finish_n) & ""))

            ''是否納入受補助單位預算
            Dim strTmpVal As String = row(FicSubsidyDataFinal.TableColName.bgt_y) & ""
            ' A stored bgt_y of "-1" is the third choice: both yes/no boxes are cleared and CBbgt
            ' is checked. Any other value is converted separately for the yes box and the no box.
            If strTmpVal = "-1" Then
                Call ObjCtrlTool.SetCtrlVal("CBbgt_y", False)
                Call ObjCtrlTool.SetCtrlVal("CBbgt_n", False)
                Call ObjCtrlTool.SetCtrlVal("CBbgt", True)
            Else
                Call ObjCtrlTool.SetCtrlVal("CBbgt_y", DALRIVIKFun5.ConvetRptStringToBoolen(row(FicSubsidyDataFinal.TableColName.bgt_y) & ""))
                Call ObjCtrlTool.SetCtrlVal("CBbgt_n", DALRIVIKFun5.ConvetRptStringToBoolen(row(FicSubsidyDataFinal.TableColName.bgt_n) & ""))
            End If

            ''計畫未完成原因
            Call ObjCtrlTool.SetCtrlVal("TBunfinishmemo", row(FicSubsidyDataFinal.TableColName.unfinishmemo) & "")
            ''是否派員就地抽查
            strTmpVal = row(FicSubsidyDataFinal.TableColName.check_y) & ""
            ' Same three-way rule as for the budget pair. A check_y of "-1" checks CBcheck and
            ' clears CBcheck_y and CBcheck_n.
            If strTmpVal = "-1" Then
                Call ObjCtrlTool.SetCtrlVal("CBcheck_y", False)
                Call ObjCtrlTool.SetCtrlVal("CBcheck_n", False)
                Call ObjCtrlTool.SetCtrlVal("CBcheck", True)
            Else
                Call ObjCtrlTool.SetCtrlVal("CBcheck_y", DALRIVIKFun5.ConvetRptStringToBoolen(row(FicSubsidyDataFinal.TableColName.check_y) & ""))
                Call ObjCtrlTool.SetCtrlVal("CBcheck_n", DALRIVIKFun5.ConvetRptStringToBoolen(row(FicSubsidyDataFinal.TableColName.check_n) & ""))
            End If


            Call ObjCtrlTool.SetCtrlVal("TBmemo1", row(FicSubsidyDataFinal.TableColName.memo1) & "")
            Call ObjCtrlTool.SetCtrlVal("CBsubsidykind", row(FicSubsidyDataFinal.TableColName.subsidykind))

            ' Val turns an empty PassFlag into 0. The flag and the pass columns are read by their
            ' RelActSubSidyDtl column names.
            Call ObjCtrlTool.SetCtrlVal("CBAccPass", Val(row(RelActSubSidyDtl.TableColName.PassFlag) & ""))
            ' Stores the pass date and user in the tooltip, joined by the "│" character.
            ' DataCollection splits this string to keep the original approver on later saves.
            ' Empty columns leave just "│".
            Call ObjCtrlTool.SetCtrlToolTip("CBAccPass", row(RelActSubSidyDtl.TableColName.PassDate) & "│" & row(RelActSubSidyDtl.TableColName.PassUser))

            '檔案上傳控制項
            oFileUploadManagerX = CType(FindControl("FileUploadManagerX1"), FileUploadManagerX)
            ' With no attachFilesCode the upload manager starts fresh. Otherwise it loads the
            ' existing set by that code.
            If oFileUploadManagerX IsNot Nothing Then
                If (row(RelActSubSidyDtl.TableColName.attachFilesCode) & "") = "" Then
                    oFileUploadManagerX.Start()
                Else
                    Call oFileUploadManagerX.LoadKey(row(RelActSubSidyDtl.TableColName.attachFilesCode) & "")
                End If
            End If

            ' The read-only file list is keyed by the same code, so it lists the files loaded
            ' above.
            oFileUploadedList = CType(FindControl("FileUploadedList1"), FileUploadedList)
            If oFileUploadedList IsNot Nothing Then
                oFileUploadedList.Key = row(RelActSubSidyDtl.TableColName.attachFilesCode) & ""
            End If

            ' Must run after TBPrjCaseNo is set, because LoadRelSubsidyMemo builds its key from
            ' that control.
            Call LoadRelSubsidyMemo()
        Else
            Call ClearCtrlData()
        End If
    End Sub
#End Region ''BindData

    ''' <summary>
    ''' Builds a one-row table in FicSubsidyDataFinal shape from the controls. UpdateData and
    ''' CheckInputData rely on this single row. The year comes from the query string and the case
    ''' number from TBPrjCaseNo.
    ''' </summary>
    Private Function DataCollection() As DataTable
        Dim dt As DataTable = FicSubsidyDataFinal.GetEmptyDT()
        Dim row As DataRow
        row = dt.NewRow()

        row(FicSubsidyDataFinal.TableColName.prjYear) = intDefPrjYear


        Dim intPrjCaseNo As Integer
        ' Val normalises the textbox, for example "12abc" to 12 and "" to 0. Writing the value
        ' back means RelSubsidyMemoCollection, which runs next in BtnSave_Click, reads the same
        ' number.
        intPrjCaseNo = Val(ObjCtrlTool.GetCtrlVal("TBPrjCaseNo"))
        Call ObjCtrlTool.SetCtrlVal("TBPrjCaseNo", intPrjCaseNo)
        row(FicSubsidyDataFinal.TableColName.prjCaseNo) = intPrjCaseNo

        ''caseName
        row(FicSubsidyDataFinal.TableColName.PayName) = ObjCtrlTool.GetCtrlVal("TBOulName") & ""

        row(FicSubsidyDataFinal.TableColName.OulName) = ObjCtrlTool.GetCtrlVal("TBOulName") & ""

        ''計畫名稱
        row(FicSubsidyDataFinal.TableColName.acmMemo) = ObjCtrlTool.GetCtrlVal("TBacmMemo") & ""

        ''補助地方
        row(FicSubsidyDataFinal.TableColName.subsidy_y) = DALRIVIKFun5.ConvetBoolenToRptString(ObjCtrlTool.GetCtrlVal("CBsubsidy_y") & "")
        row(FicSubsidyDataFinal.TableColName.subsidy_n) = DALRIVIKFun5.ConvetBoolenToRptString(ObjCtrlTool.GetCtrlVal("CBsubsidy_n") & "")

        ''計畫執行情形
        row(FicSubsidyDataFinal.TableColName.finish_y) = DALRIVIKFun5.ConvetBoolenToRptString(ObjCtrlTool.GetCtrlVal("CBfinish_y") & "")
        row(FicSubsidyDataFinal.TableColName.finish_n) = DALRIVIKFun5.ConvetBoolenToRptString(ObjCtrlTool.GetCtrlVal("CBfinish_n") & "")

        ''是否納入受補助單位預算
        Dim strTmpVal As String = ObjCtrlTool.GetCtrlVal("CBbgt") & ""
        If strTmpVal <> "" Then
            row(FicSubsidyDataFinal.TableColName.bgt_y) = ""
            row(FicSubsidyDataFinal.TableColName.bgt_n) = ""
        Else
            row(FicSubsidyDataFinal.TableColName.bgt_y) = DALRIVIKFun5.ConvetBoolenToRptString(ObjCtrlTool.GetCtrlVal("CBbgt_y") & "")
            row(FicSubsidyDataFinal.TableColName.bgt_n) = DALRIVIKFun5.ConvetBoolenToRptString(ObjCtrlTool.GetCtrlVal("CBbgt_n") & "")
        End If

        ''計畫未完成原因
        row(FicSubsidyDataFinal.TableColName.unfinishmemo) = ObjCtrlTool.GetCtrlVal("TBunfinishmemo") & ""

        ''是否派員就地抽查
        strTmpVal = ObjCtrlTool.GetCtrlVal("CBcheck") & ""
        ' Same rule for the inspection pair: a non-empty CBcheck value blanks check_y and check_n.
        If strTmpVal <> "" Then
            row(FicSubsidyDataFinal.TableColName.check_y) = ""
            row(FicSubsidyDataFinal.TableColName.check_n) = ""
        Else
            row(FicSubsidyDataFinal.TableColName.check_y) = DALRIVIKFun5.ConvetBoolenToRptString(ObjCtrlTool.GetCtrlVal("CBcheck_y") & "")
            row(FicSubsidyDataFinal.TableColName.check_n) = DALRIVIKFun5.ConvetBoolenToRptString(ObjCtrlTool.GetCtrlVal("CBcheck_n") & "")
        End If

        ''備註
        row(FicSubsidyDataFinal.TableColName.memo1) = ObjCtrlTool.GetCtrlVal("TBmemo1")

        ''是否為肇災事故補助
        row(FicSubsidyDataFinal.TableColName.subsidykind) = IIf(ObjCtrlTool.GetCtrlVal("CBsubsidykind") & "" = "True", "1", "0")

        ' The pass flag follows the same "True"-to-"1" rule.
        row(FicSubsidyDataFinal.TableColName.PassFlag) = IIf(ObjCtrlTool.GetCtrlVal("CBAccPass") & "" = "True", "1", "0")

        row(FicSubsidyDataFinal.TableColName.ModifyUser) = strDefLoginUserName
        row(FicSubsidyDataFinal.TableColName.ModifyDTime) = Format(Now(), "yyyy/MM/dd HH:mm:ss")

        Dim strAccPassDate As String = ""
        Dim strAccPassUser As String = ""
        Dim strPassToolTip As String = ObjCtrlTool.GetCtrlToolTip("CBAccPass")
        ' Keeps the date and user written by ShowSelectData when the tooltip has the separator
        ' plus some other text. A bare "│", from a row with empty pass columns, or an empty
        ' tooltip after ClearCtrlData, falls back to today's date and the current user.
        If (strPassToolTip.IndexOf("│") >= 0) AndAlso (strPassToolTip.Replace("│", "") <> "") Then
            strAccPassDate = strPassToolTip.Split("│")(0)
            strAccPassUser = strPassToolTip.Split("│")(1)
        Else
            strAccPassDate = Format(Now, "yyyy/MM/dd")
            strAccPassUser = strDefLoginUserName
        End If
        row(FicSubsidyDataFinal.TableColName.PassUser) = strAccPassUser
        row(FicSubsidyDataFinal.TableColName.PassDate) = strAccPassDate
        ' PassDTime reuses ModifyDTime, so both hold the same timestamp string.
        row(FicSubsidyDataFinal.TableColName.PassDTime) = row(FicSubsidyDataFinal.TableColName.ModifyDTime)

        dt.Rows.Add(row)

        Return dt
    End Function

#Region "ClearCtrlData"
    ''' <summary>
    ''' Resets the editable controls to empty or unchecked, including the memo-key list and the pass
    ''' tooltip, and restarts the upload manager. TBPrjYear, TBPrjCaseNo and LBAcmWordNum are left
    ''' as they are.
    ''' </summary>
    Private Sub ClearCtrlData()
        Call ObjCtrlTool.SetCtrlVal("TBacmMemo", "")
        Call ObjCtrlTool.SetCtrlVal("TBOulName", "")


        Call ObjCtrlTool.SetCtrlVal("CBsubsidy_y", False)
        Call ObjCtrlTool.SetCtrlVal("CBsubsidy_n", False)

        Call ObjCtrlTool.SetCtrlVal("CBfinish_y", False)
        Call ObjCtrlTool.SetCtrlVal("CBfinish_n", False)

        Call ObjCtrlTool.SetCtrlVal("CBbgt_y", False)
        Call ObjCtrlTool.SetCtrlVal("CBbgt_n", False)
        Call ObjCtrlTool.SetCtrlVal("CBbgt", False)

        Call ObjCtrlTool.SetCtrlVal("TBunfinishmemo", "")

        Call ObjCtrlTool.SetCtrlVal("CBcheck_y", False)
        Call ObjCtrlTool.SetCtrlVal("CBcheck_n", False)
        Call ObjCtrlTool.SetCtrlVal("CBcheck", False)
        Call ObjCtrlTool.SetCtrlVal("TBmemo1", "")

        Call ObjCtrlTool.SetCtrlVal("CBsubsidykind", False)

        Call ObjCtrlTool.SetCtrlVal("CBAccPass", False)
        Call ObjCtrlTool.SetCtrlToolTip("CBAccPass", "")
        Call ObjCtrlTool.SetCtrlVal("TBMemoKeys", "")

        '檔案上傳控制項
        Dim oFileUploadManagerX As FileUploadManagerX = CType(FindControl("FileUploadManagerX1"), FileUploadManagerX)
        If oFileUploadManagerX IsNot Nothing Then
            oFileUploadManagerX.Start()
        End If

    End Sub
#End Region ''ClearCtrlData

#Region "LoadRelSubsidyMemo"
    Private Sub LoadRelSubsidyMemo()
        ' Case number taken from the textbox, not from the query-string field. The memo key is
        ' "year:case", for example year 112 and case 5 give "112:5".
        Dim intTmpPrjCaseNo As Integer = Val(ObjCtrlTool.GetCtrlVal("TBPrjCaseNo"))

        Dim dt As DataTable = RelSubSidyMemoFinal.GetSelectDT(intDefPrjYear & ":" & intTmpPrjCaseNo)
        Dim strMemoKeys As String = ""

        For Each row As DataRow In dt.Rows
            ' Comparing a String with Nothing in VB treats Nothing as "". The comma is therefore
            ' added only once the list is non-empty, so rows "A" and "B" give "A,B".
            If strMemoKeys <> Nothing Then strMemoKeys += ","
            strMemoKeys &= row("MemoKeys")
        Next

        ObjCtrlTool.SetCtrlVal("TBMemoKeys", strMemoKeys)
    End Sub
#End Region ''LoadRelSubsidyMemo


#Region "RelSubsidyMemoCollection"
    ''' <summary>
    ''' Turns the comma-separated TBMemoKeys text into one link row per key, each tied to the
    ''' "year:case" key.
    ''' </summary>
    Private Function RelSubsidyMemoCollection() As DataTable
        Dim dt As DataTable = RelSubSidyMemoFinal.GetEmptyDT()
        Dim row As DataRow

        Dim strMemos As String = ObjCtrlTool.GetCtrlVal("TBMemoKeys")
        ' Splitting an empty string yields one empty element, which the check below skips. An
        ' empty textbox therefore gives zero rows.
        Dim strAry() As String = strMemos.Split(",")


        For i As Integer = 0 To UBound(strAry)
            ' Skips empty pieces from stray commas. For example, "A,,B" produces two rows.
            If strAry(i) = "" Then
                Continue For
            End If

            row = dt.NewRow()
            ' Uses the TBPrjCaseNo text that DataCollection has already normalised with Val.
            row(RelSubSidyMemoFinal.TableColName.PrjCaseKeys) = intDefPrjYear & ":" & ObjCtrlTool.GetCtrlVal("TBPrjCaseNo")
            row(RelSubSidyMemoFinal.TableColName.MemoKeys) = strAry(i)

            dt.Rows.Add(row)
        Next

        Return dt
    End Function
#End Region ''RelSubsidyMemoCollection


    ''' <summary>
    ''' Collects both tables before validating. Validation errors stop the save before any database
    ''' work starts.
    ''' </summary>
    Protected Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        Dim dt As DataTable = DataCollection()
        Dim dtRelSubsidyMemo As DataTable = RelSubsidyMemoCollection()
        Dim strChkResult As String

        strChkResult = CheckInputData(dt)
        If strChkResult <> "" Then
            Call WebMsgBox.Show(strChkResult)
            Exit Sub
        End If

        ''取得資料庫連線cn
        Dim innerSqlCn As SqlClient.SqlConnection
        Dim myOpenConnFlag As Boolean

        Dim mySqlCommand As SqlClient.SqlCommand
        Dim mySqlTrans As SqlClient.SqlTransaction

        ' The connection, command and transaction come back through CheckConnection. Its result
        ' decides whether they are disposed at the end of this method.
        myOpenConnFlag = CheckConnection(mySqlCommand, mySqlTrans, innerSqlCn)

        Try
            Dim strAttachFilesCode As String = ""
            ' Saves the uploaded files inside the same transaction, so a later failure rolls them
            ' back with the record. The manager's Key becomes the code stored on the record.
            Dim oFileUploadManagerX As FileUploadManagerX = CType(Page.FindControl("FileUploadManagerX1"), FileUploadManagerX)
            If oFileUploadManagerX IsNot Nothing Then
                strAttachFilesCode = oFileUploadManagerX.Key

                '寫入檔案資料庫
                Dim oFileUploadManagerData As FileUploadManagerData = New FileUploadManagerData()
                oFileUploadManagerData.CreateUserName = Sys.BusinessLayer.Info.SysSessions.default_UserName
                oFileUploadManagerData.CreateUserNo = Val(Sys.BusinessLayer.Info.SysSessions.default_UserNo)
                Call oFileUploadManagerX.Save(oFileUploadManagerData, mySqlTrans)
            End If


            ' The code is written only if the collected table has an attachFilesCode column. If no
            ' upload manager is found, an empty code is written.
            If dt.Columns.Contains("attachFilesCode") AndAlso dt.Rows.Count > 0 Then
                dt.Rows(0).Item("attachFilesCode") = strAttachFilesCode
            End If


            ''1.update FicSubsidyDataFinal
            UpdateData(dt, innerSqlCn, mySqlTrans)

            ''2.delete RelSubSidyMemoFinal
            DeleteRelSubsidyMemo(innerSqlCn, mySqlTrans)

            ''3.insert RelSubSidyMemoFinal
            Call DB.DALRIVIKFun5.DAT.DAL.RelEntrustMemo.AutoUpdateDataToDBSrv(dtRelSubsidyMemo, EnumClass.SqlDMLType.INSERT, mySqlCommand, innerSqlCn, mySqlTrans)

            ' Commits only after the update, the delete and the insert all succeed. Any exception
            ' rolls back and shows its message instead.
            mySqlTrans.Commit()
            WebMsgBox.Show("存檔成功。")

            ' Rebinding after the commit reloads the saved values, the file key and the memo list.
            Call BindData()

        Catch ex As Exception
            mySqlTrans.Rollback()
            Call WebMsgBox.Show(ex.Message)
        End Try

        ' Cleanup runs after both the success path and the failure path, but only when
        ' CheckConnection returned True.
        If myOpenConnFlag = True Then
            Call mySqlCommand.Dispose()
            Call mySqlTrans.Dispose()
            Call innerSqlCn.Close()
            Call innerSqlCn.Dispose()
        End If
    End Sub

    ''CheckInputData
    Private Function CheckInputData(ByRef parDT As DataTable)
        Dim intErrorCnt As Integer = 0
        Dim strErrorMsg As String = ""

        If parDT.Rows.Count > 0 Then
            For i = 0 To parDT.Rows.Count - 1
                If Request.QueryString("mod") & "" <> "2" Then
                    ' A yes/no pair counts as unset only when both stored strings are empty.
                    If (parDT.Rows(i).Item("finish_n") & "" = "") AndAlso (parDT.Rows(i).Item("finish_y") & "" = "") Then
                        intErrorCnt += 1
                        strErrorMsg += "(" & intErrorCnt & ")." & "請設定「定計畫執行情形」。" & vbCrLf
                    End If
                    If (parDT.Rows(i).Item("bgt_n") & "" = "") AndAlso (parDT.Rows(i).Item("bgt_y") & "" = "") Then
                        intErrorCnt += 1
                        strErrorMsg += "(" & intErrorCnt & ")." & "請設定「是否納入受補助單位預算」。" & vbCrLf
                    End If
                    If (parDT.Rows(i).Item("check_n") & "" = "") AndAlso (parDT.Rows(i).Item("check_y") & "" = "") Then
                        intErrorCnt += 1
                        strErrorMsg += "(" & intErrorCnt & ")." & "請設定「是否派員就地抽查」。" & vbCrLf
                    End If

                    '因為「計畫執行情形」選「未完成」，所以「計畫未完成原因」欄位一定要輸入。
                    If (parDT.Rows(i).Item("finish_n") & "" <> "") AndAlso (parDT.Rows(i).Item("unfinishmemo") & "" = "") Then
                        intErrorCnt += 1
                        strErrorMsg += "(" & intErrorCnt & ")." & "因為「計畫執行情形」選「未完成」，所以「計畫未完成原因」欄位一定要輸入。" & vbCrLf
                    End If

                    '因為「是否納入受補助單位預算」選「否」，所以「備註」欄位一定要輸入。
                    If (parDT.Rows(i).Item("bgt_n") & "" <> "") AndAlso (parDT.Rows(i).Item("memo1") & "" = "") Then
                        intErrorCnt += 1
                        strErrorMsg += "(" & intErrorCnt & ")." & "因為「是否納入受補助單位預算」選「否」，所以「備註」欄位一定要輸入。" & vbCrLf
                    End If

                    '因為「是否派員就地抽查」選「否」，所以「備註」欄位一定要輸入。
                    If (parDT.Rows(i).Item("check_n") & "" <> "") AndAlso (parDT.Rows(i).Item("memo1") & "" = "") Then
                        intErrorCnt += 1
                        strErrorMsg += "(" & intErrorCnt & ")." & "因為「是否派員就地抽查」選「否」，所以「備註」欄位一定要輸入。" & vbCrLf
                    End If
                End If


            Next
        End If

        Return strErrorMsg
    End Function

#Region "UpdateData"

    Private Function GetUpdateSql() As String
        Dim sbSql As New System.Text.StringBuilder

        With sbSql
            .AppendLine(" Update " & FicSubsidyDataFinal.TableName & " Set ")
            .AppendLine("  " & FicSubsidyDataFinal.TableColName.OulName & " = @par" & FicSubsidyDataFinal.TableColName.OulName & " ")
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.acmMemo & " = @par" & FicSubsidyDataFinal.TableColName.acmMemo)
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.subsidy_y & " = @par" & FicSubsidyDataFinal.TableColName.subsidy_y & ", " & FicSubsidyDataFinal.TableColName.subsidy_n & " = @par" & FicSubsidyDataFinal.TableColName.subsidy_n & " ")
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.finish_y & " = @par" & FicSubsidyDataFinal.TableColName.finish_y & ", " & FicSubsidyDataFinal.TableColName.finish_n & " = @par" & FicSubsidyDataFinal.TableColName.finish_n & " ")
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.bgt_y & " = @par" & FicSubsidyDataFinal.TableColName.bgt_y & ", " & FicSubsidyDataFinal.TableColName.bgt_n & " = @par" & FicSubsidyDataFinal.TableColName.bgt_n & " ")
            ' IsNull keeps the stored markdate whenever its parameter arrives as NULL, so a save
            ' without a date does not erase it.
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.unfinishmemo & " = @par" & FicSubsidyDataFinal.TableColName.unfinishmemo & ", " & FicSubsidyDataFinal.TableColName.markdate & " = IsNull(@par" & FicSubsidyDataFinal.TableColName.markdate & ", " & FicSubsidyDataFinal.TableColName.markdate & ") ")
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.check_y & " = @par" & FicSubsidyDataFinal.TableColName.check_y & ", " & FicSubsidyDataFinal.TableColName.check_n & " = @par" & FicSubsidyDataFinal.TableColName.check_n & " ")
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.memo1 & " = @par" & FicSubsidyDataFinal.TableColName.memo1 & ", " & FicSubsidyDataFinal.TableColName.subsidykind & " = @par" & FicSubsidyDataFinal.TableColName.subsidykind & " ")
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.ModifyDTime & " = @par" & FicSubsidyDataFinal.TableColName.ModifyDTime & ", " & FicSubsidyDataFinal.TableColName.ModifyUser & " = @par" & FicSubsidyDataFinal.TableColName.ModifyUser & " ")
            ' attachMemo follows the same IsNull rule. attachFilesCode, however, is always
            ' overwritten with the parameter value.
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.attachFilesCode & " = @par" & FicSubsidyDataFinal.TableColName.attachFilesCode & ", " & FicSubsidyDataFinal.TableColName.attachMemo & " = IsNull(@par" & FicSubsidyDataFinal.TableColName.attachMemo & ", " & FicSubsidyDataFinal.TableColName.attachMemo & ") ")
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.PassFlag & " = @par" & FicSubsidyDataFinal.TableColName.PassFlag & " ")
            .AppendLine(", " & FicSubsidyDataFinal.TableColName.PayName & " = @par" & FicSubsidyDataFinal.TableColName.PayName & " ")
            ' "1=1" lets each key condition start with And. Only prjYear and prjCaseNo select the
            ' row, and a missing row means zero rows are updated, because no insert happens here.
            .AppendLine("   Where 1=1")
            .AppendLine("     And " & FicSubsidyDataFinal.TableColName.prjYear & " = @par" & FicSubsidyDataFinal.TableColName.prjYear)
            .AppendLine("     And " & FicSubsidyDataFinal.TableColName.prjCaseNo & " = @par" & FicSubsidyDataFinal.TableColName.prjCaseNo)

        End With

        Return sbSql.ToString
    End Function

    ''' <summary>
    ''' Uses only the first row of the table. The parameters are built from that row by
    ''' GetSQLParamsReady, and the SQL text comes from GetUpdateSql.
    ''' </summary>
    Private Sub UpdateData(ByRef parDT As DataTable, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim row As DataRow = parDT.Rows(0)

        Dim prmCollection As DBBaseTool.ParameterCollection
        ' The second argument is Nothing and the table name is FicSubsidyDataFinal.
        prmCollection = MyAutoUpdateDBData.BaseFun.GetSQLParamsReady(row, Nothing, FicSubsidyDataFinal.TableName)

        Dim strSql As String
        strSql = GetUpdateSql()
        '更新資料庫資料
        GetDBExec(strSql, prmCollection, parSqlCn, parSqlTrans)
    End Sub
#End Region ''UpdateData

#Region "DeleteRelSubsidyMemo"
    ''' <summary>
    ''' Removes every memo link for this record, so the insert that follows in BtnSave_Click
    ''' replaces the set rather than adding to it.
    ''' </summary>
    Private Sub DeleteRelSubsidyMemo(Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSql As String
        Dim sqlParams As DBBaseTool.ParameterCollection

        strSql = " Delete From RelSubSidyMemoFinal Where " & RelSubSidyMemoFinal.TableColName.PrjCaseKeys & "=" & _
                 "@par" & RelSubSidyMemoFinal.TableColName.PrjCaseKeys

        sqlParams = New DBBaseTool.ParameterCollection

        ' The key is built from the query-string year and case number, for example "112:5", and is
        ' passed as a VarChar parameter.
        sqlParams.Add(GetSqlParameter("@par" & RelSubSidyMemoFinal.TableColName.PrjCaseKeys, intDefPrjYear & ":" & intDefPrjCaseNo, SqlDbType.VarChar))

        GetDBExec(strSql, sqlParams, parSqlCn, parSqlTrans)
    End Sub
#End Region ''DeleteRelSubsidyMemo
End Class
