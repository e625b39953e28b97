Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Drives the search page for the unit menu, the reviewer menus, grid paging and the pass and
''' unpass buttons.
''' </summary>
Public Class SearchTests
    ''' <summary>The 案號 links of the grid, in order.</summary>
    Private Shared Function Listed(b As Browser) As List(Of String)
        ' Returns the link text of each grid link that opens the entrust or the subsidy form, in
        ' page order.
        Return Regex.Matches(b.Html, "<a href='Frm(Entrust|Subsidy)Data\.aspx\?[^']*'>([^<]*)</a>").Cast(Of Match)().Select(Function(m) m.Groups(2).Value).ToList()
    End Function

    Private Shared Function PassBoxes(b As Browser) As List(Of String)
        ' Returns the posted names of the pass boxes in the grid rows, in page order.
        Return Regex.Matches(b.Html, "name=""(DataGrid1\$ctl\d+\$CBdgPass)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    <Fact>
    Public Sub UnitMenuFillsTheFormAndListsTheOwnRows()
        Db.Reset()
        ' Menu 1601 is the unit's menu, which limits the list to the signed-in unit and user.
        Db.Base("amy", 1601)
        Db.Entrust(1, "A01", "E001", "3040100", "Alpha", "W1", True)
        Db.Entrust(2, "A01", "E001", "5010100", "Beta", "W2", False)
        Db.Entrust(3, "A01", "E002", "5010100", "Gamma", "W3", True)
        Db.Entrust(4, "B02", "E001", "5010100", "Delta", "W4", True)
        ' The year-114 row must not show, since the browser signs in for year 115.
        Db.Entrust(1, "A01", "E001", "5010100", "Old", "W5", True, year:=114)
        Dim b = Browser.SignIn("amy", "E001", "A01")
        b.Get("FrmSearch.aspx?MenuID=1601")
        Dim f = b.Fields()
        ' The controls sit inside a container, so their posted names are looked up by id suffix.
        Assert.Equal("115/01/01", f(b.FieldName("TBBDate")))
        Assert.Equal("115/12/31", f(b.FieldName("TBEDate")))
        Assert.Equal("E001", f(b.FieldName("TBWorkUserName")))
        Assert.Equal("A01", f(b.FieldName("DDLWorkDepName")))
        ' The unit list offers only one option, the signed-in unit.
        Assert.Equal(1, Regex.Matches(Regex.Match(b.Html, "<select[^>]*DDLWorkDepName.*?</select>", RegexOptions.Singleline).Value, "<option").Count)

        b.Post(b.FieldName("BtnPrint"))
        ' W3 belongs to another user, W4 to another unit, and the old row to year 114; unfinished
        ' W2 is still listed.
        Assert.Equal({"W1", "W2"}, Listed(b))
        Assert.Contains("FrmEntrustData.aspx?prjYear=115&prjCaseNo=1&mod=1", b.Html)
        ' The status column shows 1 for Alpha, whose answers are filled, and 0 for Beta.
        Assert.Matches("Alpha.*?<td>1</td>.*?Beta.*?<td>0</td>", Regex.Replace(b.Html, "\s+", " "))

        b.Post(b.FieldName("BtnPrint"), New Dictionary(Of String, String) From {{b.FieldName("DDLStatus"), "0"}})
        Assert.Equal({"W2"}, Listed(b))
        ' Payee matching is by substring, so "lph" finds Alpha.
        b.Post(b.FieldName("BtnPrint"), New Dictionary(Of String, String) From {{b.FieldName("DDLStatus"), ""}, {b.FieldName("TBPayName"), "lph"}})
        Assert.Equal({"W1"}, Listed(b))
        b.Post(b.FieldName("BtnPrint"), New Dictionary(Of String, String) From {{b.FieldName("TBPayName"), ""}, {b.FieldName("TBAcmWordNum"), "W2"}})
        Assert.Equal({"W2"}, Listed(b))
        b.Post(b.FieldName("BtnPrint"), New Dictionary(Of String, String) From {{b.FieldName("TBAcmWordNum"), ""}, {b.FieldName("TBAcmMemo"), "Alp"}})
        Assert.Equal({"W1"}, Listed(b))

        ' The date boxes limit the rows by their accounting date; the budget unit is the case's (actMain) or the work unit.
        Db.Exec("UPDATE ficEntrustDataFinal SET acmNo=prjCaseNo, acpMarkDate=CASE prjCaseNo WHEN 1 THEN timestamp '2026-03-01' ELSE '2026-08-01' END")
        b.Post(b.FieldName("BtnPrint"), New Dictionary(Of String, String) From {{b.FieldName("TBAcmMemo"), ""}, {b.FieldName("TBBDate"), "115/06/01"}})
        Assert.Equal({"W2"}, Listed(b))
        b.Post(b.FieldName("BtnPrint"), New Dictionary(Of String, String) From {{b.FieldName("TBBDate"), "115/01/01"}, {b.FieldName("TBEDate"), "115/06/30"}})
        Assert.Equal({"W1"}, Listed(b))
        ' Case 2's budget unit B02 drops it despite work unit A01, while case 1's empty budget
        ' unit falls back to its row's work unit A01.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmBgtUnitNo, acmWorkUnitNo) VALUES (115,1,'',''),(115,2,'B02','A01')")
        b.Post(b.FieldName("BtnPrint"), New Dictionary(Of String, String) From {{b.FieldName("TBEDate"), "115/12/31"}, {b.FieldName("DDLBgtDepName"), "A01"}})
        Assert.Equal({"W1"}, Listed(b))
    End Sub

    <Fact>
    Public Sub GridPagesThroughMoreThanOnePage()
        Db.Reset()
        Db.Base("amy", 1601)
        For i = 1 To 12
            Db.Entrust(i, "A01", "E001", "5010100", "P" & i.ToString("00"), "W" & i.ToString("00"), True)
        Next
        Dim b = Browser.SignIn("amy", "E001", "A01")
        b.Get("FrmSearch.aspx?MenuID=1601")
        b.Post(b.FieldName("BtnPrint"))
        Assert.Equal(10, Listed(b).Count)
        ' Finds the postback target of the '>' pager link; the page HTML-encodes the quotes of the
        ' __doPostBack call.
        b.Post(eventTarget:=Regex.Match(b.Html, "__doPostBack\(&#39;(DataGrid1\$[^&]*)&#39;,&#39;&#39;\)"">&gt;").Groups(1).Value)
        Assert.Equal({"W11", "W12"}, Listed(b))
        ' A page link after the filters were changed to match nothing shows the empty grid.
        b.Post(eventTarget:=Regex.Match(b.Html, "__doPostBack\(&#39;(DataGrid1\$[^&]*)&#39;,&#39;&#39;\)"">&lt;").Groups(1).Value,
               changes:=New Dictionary(Of String, String) From {{b.FieldName("TBPayName"), "none"}})
        Assert.True(b.Response.IsSuccessStatusCode)
        Assert.Empty(Listed(b))
    End Sub

    <Fact>
    Public Sub ReviewerPassesAndUnpassesTheTickedRows()
        Db.Reset()
        ' Menus 1602 and 1702 are the reviewer's menus for the two reports.
        Db.Base("rex", 1602, 1702)
        Db.Entrust(1, "A01", "E001", "5010100", "Alpha", "W1", True)
        Db.Entrust(2, "B02", "E002", "5010100", "Beta", "W2", True, "0")
        Db.Entrust(3, "A01", "E001", "5010100", "Gamma", "W3", True, "1")
        Db.Entrust(4, "A01", "E001", "5010100", "Delta", "W4", False)
        Dim b = Browser.SignIn("rex", "R001", "A01")
        b.Get("FrmSearch.aspx?MenuID=1602")
        ' The reviewer's status list starts at 1, so only rows with every answer filled are
        ' searched.
        Assert.Equal("1", b.Fields()(b.FieldName("DDLStatus")))
        ' The reviewer's unit list holds three options, where the unit account sees one.
        Assert.Equal(3, Regex.Matches(Regex.Match(b.Html, "<select[^>]*DDLWorkDepName.*?</select>", RegexOptions.Singleline).Value, "<option").Count)
        b.Post(b.FieldName("btnPassChk"))
        ' Pressing the pass button before any rows are listed gives the no-data alert.
        Assert.Equal({"無資料可以審核。"}, b.Alerts())

        b.Post(b.FieldName("BtnPrint"), New Dictionary(Of String, String) From {{b.FieldName("DDLPassStatus"), ""}, {b.FieldName("DDLWorkDepName"), ""}})
        Assert.Equal({"W1", "W2", "W3"}, Listed(b))
        Dim boxes = PassBoxes(b)
        ' Ticks rows 1 and 2 and unticks row 3, which was already passed, so one alert reports two
        ' passes and one unpass.
        b.Post(b.FieldName("btnPassChk"), New Dictionary(Of String, String) From {{boxes(0), "on"}, {boxes(1), "on"}, {boxes(2), Nothing}})
        Assert.Equal({"共有 2 筆資料審核成功。" & vbCrLf & "共有 1 筆資料取消審核成功。" & vbCrLf}, b.Alerts())
        Dim rows = Db.Rows("SELECT prjCaseNo, PassFlag, PassUser, PassDate FROM ficEntrustDataFinal ORDER BY prjCaseNo")
        ' Row 4 was never listed, so its null flag reads as an empty string.
        Assert.Equal({"1", "1", "0", ""}, rows.Select(Function(r) Convert.ToString(r("PassFlag"))))
        Assert.Equal("rex", CStr(rows(0)("PassUser")))
        Assert.Equal(Date.Today, CDate(rows(1)("PassDate")).Date)

        b.Post(b.FieldName("BtnPrint"), New Dictionary(Of String, String) From {{b.FieldName("DDLPassStatus"), "1"}})
        Assert.Equal({"W1", "W2"}, Listed(b))
    End Sub

    <Fact>
    Public Sub SubsidyReviewerListsAndPassesReport7Rows()
        Db.Reset()
        Db.Base("rex", 1702)
        Db.Subsidy(1, "A01", "E001", "Alpha", "S1", True)
        Db.Subsidy(2, "B02", "E002", "Beta", "S2", False)
        Dim b = Browser.SignIn("rex", "R001", "A01")
        b.Get("FrmSearch.aspx?MenuID=1702")
        b.Post(b.FieldName("BtnPrint"))
        Assert.Equal({"S1"}, Listed(b))
        Assert.Contains("FrmSubsidyData.aspx?prjYear=115&prjCaseNo=1&mod=2", b.Html)
        b.Post(b.FieldName("btnPassChk"), New Dictionary(Of String, String) From {{PassBoxes(b)(0), "on"}})
        Assert.Equal({"共有 1 筆資料審核成功。" & vbCrLf}, b.Alerts())
        Assert.Equal("1", CStr(Db.Rows("SELECT PassFlag FROM ficSubsidyDataFinal WHERE prjCaseNo=1")(0)(0)))
    End Sub
End Class
