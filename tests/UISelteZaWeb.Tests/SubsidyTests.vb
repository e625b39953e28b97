Imports System.Text.RegularExpressions
Imports Xunit

Public Class SubsidyTests
    ''' <summary>
    ''' Both users open the same case (year 115, case 1); mod=1 is the unit's view, and the reviewer
    ''' later swaps it to mod=2.
    ''' </summary>
    Private Const Page As String = "FrmSubsidyData.aspx?prjYear=115&prjCaseNo=1&mod=1"

    ''' <summary>
    ''' Each test starts from a reset database with one subsidy case and two memo options. The memo
    ''' row whose last column is '0' must stay off the page, which the first test checks with
    ''' "hidden c".
    ''' </summary>
    Private Shared Function Setup() As Browser
        Db.Reset()
        Db.Base("amy")
        Db.Subsidy(1, "A01", "E001", "Town A", "S1", False)
        Db.Exec("INSERT INTO ficSubsidyMemo VALUES (115,1,'a','note a','1'),(115,2,'c','hidden c','0')")
        Return Browser.SignIn("amy", "E001", "A01")
    End Function

    <Fact>
    Public Sub ShowsTheStoredRowAndTheNotApplicableBoxes()
        Dim b = Setup()
        ' The stored '-1' for budget and check shows up as the combined CBbgt and CBcheck boxes,
        ' not as the yes box CBbgt_y, while 'V' ticks the finish box.
        Db.Exec("UPDATE ficSubsidyDataFinal SET bgt_y='-1', check_y='-1', finish_y='V'")
        Db.Exec("INSERT INTO RelSubSidyMemoFinal VALUES ('115:1','a')")
        b.Get(Page)
        Dim f = b.Fields()
        Assert.True(f.ContainsKey("CBbgt"))
        Assert.True(f.ContainsKey("CBcheck"))
        Assert.True(f.ContainsKey("CBfinish_y"))
        Assert.False(f.ContainsKey("CBbgt_y"))
        Assert.Equal("a", f("TBMemoKeys"))
        Assert.Contains("note a", b.Html)
        Assert.DoesNotContain("hidden c", b.Html)
        ' The regex isolates the TBOulName input tag so the check only passes if that one field is
        ' rendered disabled.
        Assert.Contains("disabled", Regex.Match(b.Html, "<input\b[^>]*id=""TBOulName""[^>]*>").Value)
    End Sub

    <Fact>
    Public Sub SaveChecksTheAnswers()
        Dim b = Setup()
        b.Get(Page)
        ' Saving with nothing ticked gives a single alert holding three numbered messages, each
        ' ending in CRLF.
        b.Post("BtnSave")
        Assert.Equal({"(1).請設定「定計畫執行情形」。" & vbCrLf & "(2).請設定「是否納入受補助單位預算」。" & vbCrLf & "(3).請設定「是否派員就地抽查」。" & vbCrLf}, b.Alerts())
        b.Get(Page)
        b.Post("BtnSave", New Dictionary(Of String, String) From {{"CBfinish_n", "on"}, {"CBbgt_n", "on"}, {"CBcheck_y", "on"}})
        Assert.Equal({"(1).因為「計畫執行情形」選「未完成」，所以「計畫未完成原因」欄位一定要輸入。" & vbCrLf &
                      "(2).因為「是否納入受補助單位預算」選「否」，所以「備註」欄位一定要輸入。" & vbCrLf}, b.Alerts())
        Assert.Equal(DBNull.Value, Db.Rows("SELECT finish_n FROM ficSubsidyDataFinal")(0)(0))
    End Sub

    <Fact>
    Public Sub SaveStoresTheRowItsFileAndMemoKeys()
        Dim b = Setup()
        Db.Exec("UPDATE ficSubsidyDataFinal SET markdate='2026-04-01'")
        b.Get(Page)
        ' Memo keys "a,b" become two relation rows keyed '115:1' from the page's year and case
        ' number, even though only "a" was seeded.
        b.Post("BtnSave", New Dictionary(Of String, String) From {{"CBfinish_y", "on"}, {"CBbgt_y", "on"}, {"CBcheck_n", "on"}, {"TBmemo1", "no visit"}, {"TBMemoKeys", "a,b"}},
               fileField:="FileUploadManagerX1$File1", fileName:="plan.txt", fileText:="plan")
        Assert.Equal({"存檔成功。"}, b.Alerts())
        Dim row = Db.Rows("SELECT * FROM ficSubsidyDataFinal")(0)
        ' Each ticked box is stored as "V", and modifyuser is the signed-in user.
        Assert.Equal({"V", "V", "V", "no visit", "amy"}, Db.Texts(row, "finish_y", "bgt_y", "check_n", "memo1", "modifyuser"))
        Assert.Equal(New DateTime(2026, 4, 1), CDate(row("markdate")))
        Assert.Equal(2, Db.Rows("SELECT * FROM RelSubSidyMemoFinal WHERE PrjCaseKeys='115:1'").Count)
        b.Get(Page)
        Assert.Contains("<li>plan.txt</li>", b.Html)
        Assert.Equal("a,b", b.Fields()("TBMemoKeys"))
        Assert.True(b.Fields().ContainsKey("CBcheck_n"))

        ' A reviewer's ticked pass box is stored, and a unit's later save keeps it.
        Dim reviewer = Browser.SignIn("rex", "R001", "A01")
        reviewer.Get(Page.Replace("mod=1", "mod=2"))
        reviewer.Post("BtnSave", New Dictionary(Of String, String) From {{"CBAccPass", "on"}})
        Assert.Equal({"存檔成功。"}, reviewer.Alerts())
        Assert.Equal("1", CStr(Db.Rows("SELECT PassFlag FROM ficSubsidyDataFinal")(0)(0)))
        b.Get(Page)
        ' An empty save by the unit afterwards must not clear the reviewer's PassFlag.
        b.Post("BtnSave")
        Assert.Equal({"存檔成功。"}, b.Alerts())
        Assert.Equal("1", CStr(Db.Rows("SELECT PassFlag FROM ficSubsidyDataFinal")(0)(0)))
    End Sub
End Class
