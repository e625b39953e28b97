Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Exercises the single-case entrust form: showing a stored row, the save's answer checks, what a
''' save stores, and a rollback when a statement fails.
''' </summary>
Public Class EntrustTests
    ''' <summary>
    ''' The tests open mod=1 as the unit and switch the same URL to mod=2 for the reviewer's view.
    ''' </summary>
    Private Const Page As String = "FrmEntrustData.aspx?prjYear=115&prjCaseNo=1&mod=1"

    ''' <summary>
    ''' Returns the whole input tag carrying that id, or an empty string when the page renders no
    ''' such input, which lets a test assert a box is absent.
    ''' </summary>
    Private Shared Function Box(b As Browser, id As String) As String
        Return Regex.Match(b.Html, "<input\b[^>]*id=""" & id & """[^>]*>").Value
    End Function

    ''' <summary>
    ''' Memos a and b are flagged '1' and c is flagged '0', which the form must not list; done
    ''' decides whether the row starts with every answer filled.
    ''' </summary>
    Private Shared Function Setup(done As Boolean, plan As String) As Browser
        Db.Reset()
        Db.Base("amy")
        Db.Entrust(1, "A01", "E001", plan, "Alpha", "W1", done)
        Db.Exec("INSERT INTO ficEntrustMemo VALUES (115,1,'a','note a','1'),(115,2,'b','note b','1'),(115,3,'c','hidden c','0')")
        Return Browser.SignIn("amy", "E001", "A01")
    End Function

    <Fact>
    Public Sub ShowsTheStoredRow()
        Dim b = Setup(True, "5010100")
        ' The stored 1234567 must come back with thousands separators in the money box.
        Db.Exec("UPDATE ficEntrustDataFinal SET PassFlag='1', PassDate='2026-05-02', PassUser='rex', attachFilesCode='K1', V2Money=1234567")
        Db.Exec("INSERT INTO RelEntrustMemoFinal VALUES ('115:1','a'),('115:1','b')")
        Db.Exec("INSERT INTO fileDetail (fimPK, fidDNo, fidName, fidExtension) VALUES ('K1',1,'report','.pdf')")
        b.Get(Page)
        Dim f = b.Fields()
        Assert.Equal("1,234,567", f("TBV2Money"))
        ' The contract date is stored as a Gregorian DateTime and shown in ROC year/month/day,
        ' with the year less 1911.
        Assert.Equal("115/03/01", f("TBContractDate"))
        ' Both memo relations of case key '115:1' come back as one comma-joined hidden value.
        Assert.Equal("a,b", f("TBMemoKeys"))
        Assert.True(f.ContainsKey("CBgov_y"))
        Assert.False(f.ContainsKey("CBgov_n"))
        ' The pass box's wrapping span carries the pass date and the pass user, split by │, in its
        ' title.
        Assert.Matches("<span[^>]*title=""[^""]*2026[^""]*│rex""[^>]*><input[^>]*CBAccPass", b.Html)
        Assert.Contains("disabled", Box(b, "TBPayName"))
        Assert.Contains("note a", b.Html)
        Assert.DoesNotContain("hidden c", b.Html)
        Assert.Contains("<li>report.pdf</li>", b.Html)
        ' With plan 5010100 the report answer box is not rendered, while the same case under plan
        ' 3040100 shows it.
        Assert.Equal("", Box(b, "CBreport_y"))
        b.Get(Page.Replace("mod=1", "mod=2"))
        Assert.DoesNotContain("disabled", Box(b, "TBPayName"))
    End Sub

    <Fact>
    Public Sub SaveChecksTheAnswers()
        ' An unfinished row under plan 3040100 leaves every required answer empty, so the first
        ' save collects all messages into one numbered alert.
        Dim b = Setup(False, "3040100")
        b.Get(Page)
        Assert.NotEqual("", Box(b, "CBreport_y"))
        b.Post("BtnSave")
        Dim msg = b.Alerts().Single()
        Assert.StartsWith("(1).請設定「合約金額」", msg)
        Assert.Contains("(9).請設定「委託事項(報告)處理」。", msg)
        Assert.Contains("(10).請設定「是否派員就地抽查」。", msg)
        Assert.Contains("因為沒有輸入「完成實際日期」", msg)

        b.Get(Page)
        ' Fills every answer but leaves the memo empty with a contract date after July 1, and
        ' chooses 'yes' for the on-site check with no file attached.
        b.Post("BtnSave", Answers("115/08/01", "", check:="CBcheck_y"))
        msg = b.Alerts().Single()
        Assert.Equal("(1).因為「訂約日期」大於7/1，所以「備註」欄位一定要輸入。" & vbCrLf &
                     "(2).因為「是否派員就地抽查」選「是」，所以一定要上傳附件或是選擇註7。" & vbCrLf, msg)
        ' A save that fails its checks writes nothing, so gov_y stays null.
        Assert.Equal(DBNull.Value, Db.Rows("SELECT gov_y FROM ficEntrustDataFinal")(0)(0))
    End Sub

    ''' <summary>
    ''' Form values that answer every required question; check picks whether the on-site check box
    ''' posted is the yes or the no one.
    ''' </summary>
    Private Shared Function Answers(contractDate As String, memo As String, Optional check As String = "CBcheck_n") As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"TBV2Money", "2,000"}, {"TBContractDate", contractDate}, {"TBContractBDate", "115/04/01"}, {"TBContractEDate", "115/09/30"},
            {"CBgov_y", "on"}, {"CBauth_a", "on"}, {"CBreport_y", "on"}, {"CBjudge_y", "on"}, {"CBproc_s", "on"}, {check, "on"}, {"TBmemo1", memo}}
    End Function

    <Fact>
    Public Sub SaveStoresTheRowItsFileAndMemoKeys()
        Dim b = Setup(False, "3040100")
        ' CreateDTime is set beforehand so the test can show a save keeps it.
        Db.Exec("UPDATE ficEntrustDataFinal SET CreateDTime='2026-01-05'")
        b.Get(Page)
        Dim changes = Answers("115/03/15", "", "CBcheck_y")
        changes("TBMemoKeys") = "a,b"
        ' The file goes in a multipart post under the upload control's field name.
        b.Post("BtnSave", changes, fileField:="FileUploadManagerX1$File1", fileName:="visit.txt", fileText:="visited")
        Assert.Equal({"存檔成功。"}, b.Alerts())
        Dim row = Db.Rows("SELECT * FROM ficEntrustDataFinal")(0)
        ' The posted "2,000" is stored as the number 2000.
        Assert.Equal(2000D, CDec(row("v2money")))
        Assert.Equal(New DateTime(2026, 3, 15), CDate(row("contractdate")))
        ' A ticked answer box is stored as "V".
        Assert.Equal("V", CStr(row("check_y")))
        Assert.Equal("amy", CStr(row("modifyuser")))
        Assert.Equal(New DateTime(2026, 1, 5), CDate(row("createdtime")))
        Assert.Equal({"a", "b"}, Db.Rows("SELECT MemoKeys FROM RelEntrustMemoFinal WHERE PrjCaseKeys='115:1' ORDER BY 1").Select(Function(r) CStr(r(0))))

        b.Get(Page)
        Assert.Contains("<li>visit.txt</li>", b.Html)
        Assert.Equal("a,b", b.Fields()("TBMemoKeys"))
        Assert.Equal("115/03/15", b.Fields()("TBContractDate"))
        ' The second save sends only key a and no file, so one memo relation remains and the
        ' earlier file stays the single fileDetail row.
        changes("TBMemoKeys") = "a"
        b.Post("BtnSave", changes)
        Assert.Equal({"存檔成功。"}, b.Alerts())
        Assert.Equal(1, Db.Rows("SELECT * FROM RelEntrustMemoFinal").Count)
        Assert.Equal(1, Db.Rows("SELECT * FROM fileDetail").Count)

        ' A reviewer's ticked pass box is stored, and a unit's later save keeps it.
        Dim reviewer = Browser.SignIn("rex", "R001", "A01")
        reviewer.Get(Page.Replace("mod=1", "mod=2"))
        ' The reviewer's mod=2 form posts only the pass box ticked on top of the loaded fields.
        reviewer.Post("BtnSave", New Dictionary(Of String, String) From {{"CBAccPass", "on"}})
        Assert.Equal({"存檔成功。"}, reviewer.Alerts())
        Assert.Equal("1", CStr(Db.Rows("SELECT PassFlag FROM ficEntrustDataFinal")(0)(0)))
        b.Get(Page)
        ' The unit's form posts without a pass box, yet PassFlag must stay 1.
        b.Post("BtnSave")
        Assert.Equal({"存檔成功。"}, b.Alerts())
        Assert.Equal("1", CStr(Db.Rows("SELECT PassFlag FROM ficEntrustDataFinal")(0)(0)))
    End Sub

    <Fact>
    Public Sub SaveRollsBackAndShowsTheErrorOfAFailingStatement()
        Dim b = Setup(False, "3040100")
        b.Get(Page)
        Dim changes = Answers("115/03/15", "", "CBcheck_y")
        ' A 20-digit amount makes the database statement overflow after the file and memo key have
        ' been prepared.
        changes("TBV2Money") = "99999999999999999999"
        changes("TBMemoKeys") = "a"
        b.Post("BtnSave", changes, fileField:="FileUploadManagerX1$File1", fileName:="visit.txt", fileText:="visited")
        ' The database error text reaches the alert, and nothing of the save is kept: no file row,
        ' no memo relation, no answers.
        Assert.Contains("overflow", b.Alerts().Single())
        Assert.Empty(Db.Rows("SELECT * FROM fileDetail"))
        Assert.Empty(Db.Rows("SELECT * FROM RelEntrustMemoFinal"))
        Assert.Equal(DBNull.Value, Db.Rows("SELECT gov_y FROM ficEntrustDataFinal")(0)(0))
    End Sub
End Class
