Imports ToolsFun
Imports ToolsFun.StrFun
Imports ToolsFun.WebDDListFun
Imports MyWebTools.WFFun
Imports ToolsFun.WebDateFun
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports ToolsFun.MsDbFun
Imports DB.LSBAct.DAT
Imports DB.SelteZa.DAT
Imports DB.DALRIVIKFun5.DAT
Imports DB.SystemData.DAT
Imports DB.Base.BIZ
Imports DB.BasicData.DAT
Imports ExcelHelper

Partial Class FrmPrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Working year from the session, held 1911 below the calendar year: LoadPlanData adds 1911 to
    ''' it and Page_Load compares it with Date.Today.Year - 1911, so 112 stands for 2023.
    ''' </summary>
    Dim intDefYear As Integer
    ''' <summary>
    ''' Value of the "mod" key in the menu's mode string. Like every field here it is filled only on
    ''' the first request, and page fields are not kept across postbacks, so the postback handlers
    ''' read the controls instead.
    ''' </summary>
    Dim strModFlag As String
    ''' <summary>
    ''' Value of the "RptFlag" key in the menu's mode string. "6" and "7" pick the report file name
    ''' and the outlay-code prefix used by LoadOulData.
    ''' </summary>
    Dim strRptFlag As String
    ''' <summary>
    ''' A one-element public array; only report flag "6" sets it, to "display:none", and otherwise
    ''' the element stays Nothing.
    ''' </summary>
    Public strShowFlag(0) As String
    Dim strDefWorkDepCode As String
    Dim strDefUserName As String
    Dim strLogingUserName As String
    ''' <summary>
    ''' Rejects requests without a known MenuID. On the first request it reads the menu's mode
    ''' flags, then fills the date boxes, department lists, plan list and outlay list in that order.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs before anything reads the session, so the default values below are only taken once
        ' this check has passed.
        BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        Dim strRptFile As String
        Dim strMenuID As String
        Dim intIdx As Integer
        Dim arrModeData() As String

        ' CInt of a missing session value gives 0, so later date text would then read "0/01/01".
        intDefYear = CInt(Session("Default_Year"))
        strDefWorkDepCode = CStr(Session("Default_UnitNo"))
        strDefUserName = CStr(Session("Default_UserName"))
        strLogingUserName = CStr(Session("Login_UserName"))

        ' A comparison with Nothing treats Nothing as "", so a missing or empty MenuID both take
        ' the rejecting Else branch.
        strMenuID = Request.QueryString("MenuID")
        If strMenuID <> Nothing Then
            Dim strKeyField As String
            Dim tmpSortedList As SortedList

            ' The menu row comes back as a SortedList; appending "" turns a missing PK_MnuNo key
            ' into "", which counts as no access.
            tmpSortedList = SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            If (tmpSortedList("PK_MnuNo") & "") = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                ' Response.End stops the request here, so no control is filled for a user without
                ' access.
                Response.End()
            Else
                If Not IsPostBack Then

                    ' mnuMode is a query-style string such as "RptFlag=6&mod=2"; it is split on
                    ' "&" into key=value pairs.
                    arrModeData = Split(tmpSortedList("mnuMode") & "", "&")

                    For intIdx = 0 To UBound(arrModeData)
                        ' The key is lowercased and compared with lowercased names, so "rptflag=6"
                        ' matches too; keys other than these two are ignored.
                        strKeyField = LCase(Split(arrModeData(intIdx), "=")(0))

                        Select Case strKeyField
                            Case LCase("RptFlag")
                                strRptFlag = Split(arrModeData(intIdx), "=")(1) & ""
                            Case LCase("mod")
                                strModFlag = Split(arrModeData(intIdx), "=")(1) & ""
                        End Select
                    Next
                End If
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' On postbacks strRptFlag is Nothing, so neither case runs; strRptFile is only used inside
        ' the first-load block below.
        Select Case strRptFlag
            Case "6"
                strRptFile = "Report06.xls"
                strShowFlag(0) = "display:none"

            Case "7"
                strRptFile = "Report07.xls"
        End Select

        If Not IsPostBack Then
            ' Selects the report entry by file name; these list values are the same names
            ' BtnPrint_Click switches on.
            DDLRptName.SelectedIndex = FindIdx(DDLRptName.Items, strRptFile, False)

            TBBDate.Visible = True
            ' Begin date is always 1 January of the working year, e.g. "112/01/01".
            TBBDate.Text = CStr(intDefYear) & "/01/01"

            ' For a past working year the end date is 31 December of that year. For the current or
            ' a later year it is the last day of the current month, built as a calendar date and
            ' converted by WDateToCDate, e.g. today 2024-02-10 gives "2024/2/29" before
            ' conversion.
            If intDefYear < Date.Today.Year - 1911 Then
                TBEDate.Text = CStr(intDefYear) & "/12/31"
            Else
                TBEDate.Text = BaseBiz.WDateToCDate(Date.Today.Year _
                    & "/" & Date.Today.Month _
                    & "/" & Date.DaysInMonth(Date.Today.Year, _
                    Date.Today.Month))
            End If

            ' Mode "2" lists every department in both lists. Other modes restrict both lists to
            ' the session's unit and preselect it as the work department.
            If strModFlag = "2" Then 'delete,insert,view
                SetItems(DDLBgtDepName, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
                SetItems(DDLWorkDepName, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            Else
                ' Mode "5" leaves the user-name filter empty; every other mode pre-fills it with
                ' the session user, which narrows the report to that user.
                If strModFlag <> "5" Then 'for print , lick excel
                    TBAcmWorkUserName.Text = strDefUserName
                End If
                SetItems(DDLBgtDepName, BasicDataDT.GetDepDT(Nothing, strDefWorkDepCode, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
                ' Unlike the other SetItems calls, this one passes Nothing instead of the "......"
                ' text argument.
                SetItems(DDLWorkDepName, BasicDataDT.GetDepDT(Nothing, strDefWorkDepCode, Nothing, Nothing, 0, False, Nothing, Nothing), Nothing, Nothing, False, True)

                DDLWorkDepName.SelectedIndex = FindIdx(DDLWorkDepName.Items, strDefWorkDepCode, False)
            End If

            ' The plan list must be filled first, because LoadOulData reads
            ' DDLPlanName.SelectedValue to pick the outlay year and plan.
            LoadPlanData()
            LoadOulData()
        End If

    End Sub

    ''' <summary>
    ''' Fills the plan list for the working year as of today's month and day in that year. For year
    ''' 112 on 5 March, the date string is "2023/3/5". The ":" argument matches the "year:code"
    ''' values that LoadOulData and BtnPrint_Click split.
    ''' </summary>
    Private Sub LoadPlanData()

        Dim strDateStr As String

        strDateStr = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day

        SetItems(DDLPlanName, BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, Nothing, Nothing, _
             strDateStr, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)

    End Sub

    ''' <summary>
    ''' Builds the query with GetFlag 2 and ":" joins, then adds each row, using column 0 and column
    ''' 1 as the two AddItem texts. After that it inserts "A" and "B" entries at positions 1 and 2,
    ''' which needs at least one item already in the list.
    ''' </summary>
    Private Sub GetProviesPlan()

        Dim strSQL As String
        Dim intIdx As Integer
        Dim needListItem As ListItem
        Dim dcTable As DataTable

        ' WorkYear 0 makes GetLastPlanCodeSQL work out the year itself through GetWorkCYear.
        strSQL = GetLastPlanCodeSQL(0, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, 2, False, ":")
        dcTable = GetDbTable(strSQL, Nothing, Nothing, Nothing, -1)
        For intIdx = 0 To dcTable.Rows.Count - 1
            AddItem(DDLPlanName.Items, CStr(dcTable.Rows(intIdx).Item(0)), CStr(dcTable.Rows(intIdx).Item(1)), -1)
        Next

        needListItem = New ListItem
        needListItem.Value = "A"
        needListItem.Text = "全部(本年度)"
        DDLPlanName.Items.Insert(1, needListItem)
        needListItem = New ListItem
        needListItem.Value = "B"
        needListItem.Text = "全部(以前年度)"
        DDLPlanName.Items.Insert(2, needListItem)

    End Sub

    ''' <summary>
    ''' Fills the outlay list for the selected plan, narrowed to the report's outlay prefix. When
    ''' parOulCode is given, it reselects that code under the year that was used.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)

        Dim strFilter As String
        Dim intOulYear As Integer
        Dim strPlanCode As String
        Dim arrPlanCode() As String

        intOulYear = 0
        strPlanCode = ""

        Select Case strRptFlag
            Case "6"
                ' The filter is plain SQL text appended to the outlay query's conditions; report 6
                ' keeps codes starting 0251 and report 7 codes starting 04.
                strFilter = " And  A.oulOutlayCode Like '0251%' "
            Case "7"
                strFilter = " And  A.oulOutlayCode Like '04%'  "
        End Select

        ' A plan value "111:A01" gives year 111 and plan "A01". A value without exactly one colon,
        ' or no selection, falls back to the working year and no plan; Val of a non-numeric prefix
        ' gives 0.
        If (DDLPlanName.SelectedValue <> "") Then
            arrPlanCode = DDLPlanName.SelectedValue.Split(":")
            If UBound(arrPlanCode) = 1 Then
                intOulYear = CInt(Val(arrPlanCode(0)))
                strPlanCode = arrPlanCode(1)
            Else
                intOulYear = intDefYear
                strPlanCode = ""
            End If
        Else
            intOulYear = intDefYear
            strPlanCode = ""
        End If

        ' The Code column is "codeVer:outlayCode", e.g. "112:0251", which is the shape
        ' BtnPrint_Click splits on ":".
        SetItems(DDLOul, BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT " & _
               " LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", _
           intOulYear, Nothing, strPlanCode, Nothing, CStr(Date.Today.Date), Nothing, ":", True, Nothing, strFilter, Nothing), "......", Nothing, False, False)

        ' The key is rebuilt as "year:code", using the working year when intOulYear is 0, e.g.
        ' "112:0251"; IIf evaluates both string branches, which is harmless here.
        If parOulCode <> Nothing Then
            DDLOul.SelectedIndex = FindIdx(DDLOul.Items, _
             CStr(IIf(intOulYear = 0, CStr(intDefYear) & ":" & parOulCode, CStr(intOulYear) & ":" & parOulCode)), False)
        End If

    End Sub

    ''' <summary>
    ''' Returns SQL text, without running it, that lists plan codes reached through visa rows whose
    ''' outlay year is before their accounting year. Each optional argument adds one condition, and
    ''' GetFlag chooses whether leaf plans or parent plans also qualify.
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL( _
          Optional ByVal WorkYear As Integer = 0, _
          Optional ByVal DepCode As String = Nothing, _
          Optional ByVal TeamKind As String = Nothing, _
          Optional ByVal OutlayCode As String = Nothing, _
          Optional ByVal LevelStr As String = Nothing, _
          Optional ByVal DateStr As String = Nothing, _
          Optional ByVal oulYear As Integer = 0, _
          Optional ByVal Code As String = Nothing, _
          Optional ByVal SelectField As String = Nothing, _
          Optional ByVal Filter As String = Nothing, _
          Optional ByVal GetFlag As Integer = 1, _
          Optional ByVal FullNameFlag As Boolean = False, _
          Optional ByVal JoinCodeFlag As String = ":") As String

        Dim arrDateStr() As String
        Dim strEDate As String
        Dim strBDate As String
        Dim strWhere As String
        Dim strSQL As String
        Dim intGetSelectField As Integer

        ' A SelectField that starts with "," is treated as extra columns after the default
        ' Code/Name pair; any other non-empty value replaces the whole select list.
        If SelectField = Nothing OrElse SelectField.StartsWith(",") Then
            intGetSelectField = 0
        Else
            intGetSelectField = 1
        End If

        If intGetSelectField Then
            strSQL = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                ' With a join flag, the Code column becomes version, flag and plan code, e.g.
                ' "112:A01"; with an empty flag it is the bare plan code.
                strSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strSQL = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                ' With FullNameFlag, the Name column puts the parent plan's name (alias C) before
                ' the plan's own name, joined by "－", when a parent exists.
                strSQL = strSQL & _
                      "A.plnPlanCode as Code," & _
                      "A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'" & _
                      "+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                strSQL = strSQL & _
                    "A.plnPlanCode as Code," & _
                    "A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'" & _
                    "+A.plnPlanName as Name"
            End If

            If SelectField <> Nothing Then
                strSQL = strSQL & SelectField
            End If
        End If

        ' A visa row matches a plan when its outlay year is 0 or equals the plan version, and its
        ' plan code is empty or starts with the plan code.
        strSQL = strSQL & _
            " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear" & _
            " JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"

        ' B joins each plan to any plan in the same version whose code extends A's by at least one
        ' character, i.e. its descendants; the level condition is added to this ON clause as well
        ' as to WHERE.
        If GetFlag > 0 Then
            strSQL = strSQL & _
                " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"

            If LevelStr <> Nothing Then
                ' A LevelStr that atoi turns into a non-zero number becomes ">= n". Any other text
                ' is placed as-is after A.plnLevel, so it must carry its own operator, e.g. "= 3".
                If atoi(LevelStr) <> 0 Then
                    strSQL = strSQL & _
                        " AND A.plnLevel >=" & atoi(LevelStr) & " "
                Else
                    strSQL = strSQL & _
                        " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If

        ' C is the direct parent: same version, a shorter code prefix and exactly one level
        ' higher.
        If FullNameFlag Then
            strSQL = strSQL & _
                       " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer" & _
                       " AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If

        strWhere = ""
        ' When Code or OutlayCode contains the join flag, atoi of it becomes oulYear; Code is
        ' checked first, and a 0 result leaves oulYear unchanged.
        If JoinCodeFlag <> "" Then
            Dim tmpValue As Integer
            tmpValue = 0

            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                tmpValue = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                tmpValue = atoi(OutlayCode)
            End If

            If tmpValue <> 0 Then
                oulYear = tmpValue
            End If
        End If

        ' WorkYear 0 is replaced by a year derived from DateStr, so the acmYear condition is
        ' always present.
        If WorkYear = 0 Then
            WorkYear = GetWorkCYear(DateStr, 0)
        End If
        strWhere = " W.acmYear=" & WorkYear
        ' DateStr may be "a,b" or a single date. The first part feeds the stop-date bound and the
        ' second the create-date bound. A plan passes when it was created by that bound and is
        ' either not stopped or stopped after the other bound.
        If DateStr <> Nothing Then
            If DateStr.IndexOf(",") >= 0 Then
                arrDateStr = DateStr.Split(",")
                strEDate = StrToDate(arrDateStr(0), 1)
                strBDate = StrToDate(arrDateStr(1), 31)
            Else
                strEDate = StrToDate(DateStr, 1)
                strBDate = StrToDate(DateStr, 31)
            End If
            strWhere = strWhere & _
                "  AND (ISNULL( A.plnCreateDate,'')<='" & strBDate & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & strEDate & "')) "
        End If

        ' A Code of "ver:code" uses only the part after the flag as the LIKE pattern; otherwise
        ' the whole Code is used, so callers can pass their own wildcards.
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso _
               Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere = strWhere & _
                  " AND A.plnPlanCode Like '" & Code.Split(JoinCodeFlag)(1) & "' "
            Else
                strWhere = strWhere & _
                    " AND A.plnPlanCode Like '" & Code & "' "
            End If

        End If

        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> 0 Then
                strWhere = strWhere & _
                    " AND A.plnLevel >=" & atoi(LevelStr) & " "
            Else
                strWhere = strWhere & _
                    " AND A.plnLevel " & LevelStr & " "
            End If
        End If

        ' The department matches the budget unit, or the work unit when the budget unit is empty
        ' or NULL.
        If DepCode <> Nothing Then
            strWhere = strWhere & _
                " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode & "')"
        End If

        ' Visa rows with an empty outlay code always pass this condition.
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere = strWhere & _
                    " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1) & "')"
            Else
                strWhere = strWhere & _
                    " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" + OutlayCode + "')"
            End If
        End If

        If Filter <> Nothing Then
            strWhere = strWhere & _
                " AND " & Filter
        End If

        ' strWhere already holds the acmYear condition at this point, so the WHERE branch is the
        ' one that runs.
        If strWhere <> Nothing Then
            strSQL = strSQL & " WHERE (" & strWhere & ")"
        Else
            strSQL = strSQL & " WHERE 1=1 "
        End If

        ' GetFlag 2 ORs in a copy of the conditions with " A." changed to " B.", so a plan also
        ' qualifies through a descendant. GetFlag 1 keeps only plans without descendants, or, with
        ' FullNameFlag, also plans that have a parent. Other values add nothing.
        If GetFlag = 2 Then
            strSQL = strSQL & " OR (" & strWhere.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                strSQL = strSQL & " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                strSQL = strSQL & " AND B.plnPlanCode IS NULL"
            End If
        End If

        Return strSQL

    End Function

    ''' <summary>
    ''' Reads the plan and outlay selections, runs the report chosen in DDLRptName with the filter
    ''' boxes, and sends the table to the Excel template named by that choice, with "DataNo" as the
    ''' memo field.
    ''' </summary>
    Protected Sub BtnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnPrint.Click

        Dim dcTable, dtMemo As DataTable
        Dim strMemoFieldName As String
        Dim strOulCode As String
        Dim intCodeVer As Integer = 0
        Dim strPlanCode As String
        Dim objRpt7 As DB.SelteZa.DAT.Report7
        Dim strRptFileName As String

        ' Values look like "ver:code". IndexOf > 0 needs the colon after the first character;
        ' without one, the whole value is the code and the version stays 0.
        If DDLPlanName.SelectedValue <> "" Then
            If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                intCodeVer = CInt(DDLPlanName.SelectedValue.Split(":")(0))
                strPlanCode = DDLPlanName.SelectedValue.Split(":")(1)
            Else
                strPlanCode = DDLPlanName.SelectedValue
            End If
        End If

        ' An outlay selection's version replaces the one taken from the plan, so intCodeVer
        ' follows the outlay when both are chosen.
        If DDLOul.SelectedValue <> "" Then
            If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                intCodeVer = CInt(DDLOul.SelectedValue.Split(":")(0))
                strOulCode = DDLOul.SelectedValue.Split(":")(1)
            Else
                strOulCode = DDLOul.SelectedValue
            End If
        End If

        Try
            Select Case DDLRptName.SelectedValue
                Case "Report06.xls"
                    ' With no outlay chosen, report 6 falls back to prefix "0251", the same prefix
                    ' LoadOulData uses for this report.
                    If DDLOul.SelectedValue <> "" Then
                        If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                            strOulCode = DDLOul.SelectedValue.Split(":")(1)
                        Else
                            strOulCode = DDLOul.SelectedValue
                        End If
                    Else
                        strOulCode = "0251"
                    End If

                    ' Rebuilds the year's entrust file rows and attachMemo before ShowRpt06 runs,
                    ' so the report query sees the rewritten rows.
                    Call UpdateEntrustFileMemo(intDefYear)

                    ' ShowRpt06 takes the end date before the begin date, the reverse of
                    ' ShowRpt07's order below.
                    dcTable = DB.SelteZa.DAT.Report6.ShowRpt06(Nothing, TBEDate.Text, _
                        TBBDate.Text, intDefYear, Nothing, intCodeVer, _
                        Nothing, Nothing, DDLBgtDepName.SelectedValue, DDLWorkDepName.SelectedValue, _
                        Nothing, strPlanCode, strOulCode, TBAcmWorkUserName.Text, _
                        Nothing, Nothing, TBAcmWordNum.Text, Nothing _
                        , False, False, False, False, ", * ", _
                        Nothing, Nothing, -1, -1, Nothing, TBPayName.Text, DDLPassFlag.SelectedValue, Nothing)

                    ' The memo table is read before UpdateCodReportMemo runs for the same year.
                    dtMemo = DB.DALRIVIKFun5.DAT.Report6.GetAllMemoDT(intDefYear)
                    Call DB.DALRIVIKFun5.DAT.Report6.UpdateCodReportMemo(intDefYear)

                    strMemoFieldName = "DataNo"
                Case "Report07.xls"
                    If DDLOul.SelectedValue <> "" Then
                        If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                            strOulCode = DDLOul.SelectedValue.Split(":")(1)
                        Else
                            strOulCode = DDLOul.SelectedValue
                        End If
                    Else
                        ' With no outlay chosen, report 7 falls back to prefix "04", matching
                        ' LoadOulData's filter.
                        strOulCode = "04"
                    End If

                    objRpt7 = New DB.SelteZa.DAT.Report7
                    dcTable = objRpt7.ShowRpt07(intDefYear, TBBDate.Text, TBEDate.Text, _
                        strOulCode, intCodeVer, TBAcmWordNum.Text, _
                        DDLBgtDepName.SelectedValue, _
                        DDLWorkDepName.SelectedValue, strPlanCode, _
                        DDLMoneyKind.SelectedValue, TBPayName.Text, DDLPassFlag.SelectedValue, TBAcmWorkUserName.Text)
                    objRpt7 = Nothing

                    dtMemo = DB.DALRIVIKFun5.DAT.Report7.GetAllMemoDT(intDefYear)
                    Call DB.DALRIVIKFun5.DAT.Report7.UpdateCodReportMemo(intDefYear)

                    strMemoFieldName = "DataNo"


            End Select
            ' The list value is also the Excel template name, e.g. "Report07.xls".
            strRptFileName = DDLRptName.SelectedValue
            Call ShowExcelObj.ShowExcel(dcTable, strRptFileName, _
                        Nothing, True, strMemoFieldName, True, Nothing, 1, 0, "1", Nothing, Nothing)
        Catch ex As Exception
            ' Any exception from the queries or the export is shown as a message instead of ending
            ' the request.
            Call WebMsgFun.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a one-row table with the year label, the year's date range and the selected report
    ''' title, and exports it with the "Cover.xls" template. For year 112 the range reads
    ''' "〈112年01月01日至112年12月31日〉" whatever dates are in the boxes.
    ''' </summary>
    Protected Sub BtnRptCover_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnRptCover.Click

        Dim dcTable As New DataTable
        Dim dcRow As DataRow

        dcTable.Columns.Add("DataYear")
        dcTable.Columns.Add("DataDate")
        dcTable.Columns.Add("ReportName")

        dcRow = dcTable.NewRow
        dcRow("DataYear") = CStr(intDefYear) & "年度"
        dcRow("DataDate") = "〈" & intDefYear & "年01月01日至" & intDefYear & "年12月31日〉"
        dcRow("ReportName") = DDLRptName.SelectedItem.Text
        dcTable.Rows.Add(dcRow)

        Call ShowExcelObj.ShowExcel(dcTable, "Cover.xls", Nothing, True, Nothing, True, Nothing, 1, 0, "1", Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Sends one batch with the year as a smallint parameter. It numbers the year's entrust
    ''' attachments into a temp table, ordered by case and detail number, and replaces that year's
    ''' ficEntrustFiles rows with them. It then drops the temp table and rewrites each case's
    ''' attachMemo through a database function keyed "year:caseNo".
    ''' </summary>
    Private Sub UpdateEntrustFileMemo(ByVal parPrjYear As Integer)
        Dim strSQL As New System.Text.StringBuilder
        Dim paraList As DBBaseTool.ParameterCollection

        With strSQL

            .AppendLine("")
            .AppendLine("   Select")
            .AppendLine("   E.prjYear, IDENTITY(int,1,1) As fileNo, fidDNo, fidName + fidExtension As fileName")
            .AppendLine("    , LTrim(E.prjYear) +':' + LTriM(E.prjCaseNo) As fileSourKeys")
            .AppendLine("    into #MyTempTable")
            .AppendLine("   From ficEntrustDataFinal E ")
            .AppendLine("   Join fileDetail F On E.attachFilesCode=F.fimPK")
            .AppendLine("   Where 1=1 and E.prjYear=@parPrjYear")
            .AppendLine("   Order By E.prjYear, E.prjCaseNo, F.fidDNo")
            .AppendLine("   ;")
            ' Deleting the year's rows before the insert lets the batch run again for the same
            ' year without leaving duplicate file numbers.
            .AppendLine("   Delete From ficEntrustFiles Where fileYear=@parPrjYear")
            .AppendLine("   ;")
            .AppendLine("   insert Into ficEntrustFiles")
            .AppendLine("   (")
            .AppendLine("   fileYear, fileNo, filePath, fileName,fileAliasNo, fileSourKeys")
            .AppendLine("   )")
            .AppendLine("   Select")
            .AppendLine("   prjYear,  fileNo, fidDNo, fileName , fileNo ,fileSourKeys")
            .AppendLine("    From #MyTempTable")
            .AppendLine("  ;  ")
            .AppendLine("    Drop Table #MyTempTable")
            .AppendLine("  ;  ")
            .AppendLine("    Update ficEntrustDataFinal Set ")
            .AppendLine("    attachMemo=dbo.GetActEntrustFilesMemoV1(LTrim(prjYear) + ':'+ LTRIM(prjCaseNo))")
            .AppendLine("   Where prjYear=@parPrjYear")
            paraList = New DBBaseTool.ParameterCollection
            paraList.Add(DBSQLTool.GetSqlParameter("@parPrjYear", parPrjYear, SqlDbType.SmallInt))
            Call DBSQLTool.GetDBExec(.ToString() _
                     , paraList)
        End With
    End Sub

    ''' <summary>
    ''' Runs the same batch as UpdateEntrustFileMemo against the subsidy tables and the subsidy memo
    ''' function: it renumbers the year's attachments, replaces that year's ficSubsidyFiles rows,
    ''' and rewrites attachMemo per "year:caseNo".
    ''' </summary>
    Private Sub UpdateSubsidyFileMemo(ByVal parPrjYear As Integer)
        Dim strSQL As New System.Text.StringBuilder
        Dim paraList As DBBaseTool.ParameterCollection

        With strSQL

            .AppendLine("")
            .AppendLine("   Select")
            .AppendLine("   E.prjYear, IDENTITY(int,1,1) As fileNo, fidDNo, fidName + fidExtension As fileName")
            .AppendLine("    , LTrim(E.prjYear) +':' + LTriM(E.prjCaseNo) As fileSourKeys")
            .AppendLine("    into #MyTempTable")
            .AppendLine("   From ficSubsidyDataFinal E ")
            .AppendLine("   Join fileDetail F On E.attachFilesCode=F.fimPK")
            .AppendLine("   Where 1=1 and E.prjYear=@parPrjYear")
            .AppendLine("   Order By E.prjYear, E.prjCaseNo, F.fidDNo")
            .AppendLine("   ;")
            .AppendLine("   Delete From ficSubsidyFiles Where fileYear=@parPrjYear")
            .AppendLine("   ;")
            .AppendLine("   insert Into ficSubsidyFiles")
            .AppendLine("   (")
            .AppendLine("   fileYear, fileNo, filePath, fileName,fileAliasNo, fileSourKeys")
            .AppendLine("   )")
            .AppendLine("   Select")
            .AppendLine("   prjYear,  fileNo, fidDNo, fileName , fileNo ,fileSourKeys")
            .AppendLine("    From #MyTempTable")
            .AppendLine("  ;  ")
            .AppendLine("    Drop Table #MyTempTable")
            .AppendLine("  ;  ")
            .AppendLine("    Update ficSubsidyDataFinal Set ")
            .AppendLine("    attachMemo=dbo.GetActSubsidyFilesMemoV1(LTrim(prjYear) + ':'+ LTRIM(prjCaseNo))")
            .AppendLine("   Where prjYear=@parPrjYear")
            paraList = New DBBaseTool.ParameterCollection
            paraList.Add(DBSQLTool.GetSqlParameter("@parPrjYear", parPrjYear, SqlDbType.SmallInt))
            Call DBSQLTool.GetDBExec(.ToString() _
                     , paraList)
        End With
    End Sub

End Class
