Imports NPOI.HSSF.UserModel
Imports Xunit

''' <summary>
''' Downloads the reports and the cover from the print page and reads them back as Excel sheets
''' through NPOI.
''' </summary>
Public Class PrintTests
    ''' <summary>The cell texts of the downloaded sheet's rows under the header row.</summary>
    Private Shared Function Sheet(b As Browser) As List(Of String())
        Assert.Equal("application/vnd.ms-excel", b.Response.Content.Headers.ContentType.MediaType)
        ' Only the first sheet of the downloaded workbook is read.
        Dim s = New HSSFWorkbook(New IO.MemoryStream(b.Bytes)).GetSheetAt(0)
        Dim rows As New List(Of String())
        ' LastRowNum is the index of the last row, so 1 To LastRowNum skips the header row and
        ' includes the last one.
        For i = 1 To s.LastRowNum
            Dim row = s.GetRow(i)
            ' LastCellNum is one past the last cell index, so the range covers each cell; missing
            ' cells become empty strings.
            rows.Add(Enumerable.Range(0, row.LastCellNum).Select(Function(c) If(row.GetCell(c)?.ToString(), "")).ToArray())
        Next
        Return rows
    End Function

    <Fact>
    Public Sub Report6HoldsTheMatchingRowsAndTheirAttachments()
        Db.Reset()
        Db.Base("amy", 1603)
        ' Only case 1 meets all three filters: case 2 is unpassed, case 3 belongs to unit B02, and
        ' case 4's payee lacks "Alp".
        Db.Entrust(1, "A01", "E001", "3040100", "Alpha", "W1", True, "1")
        Db.Entrust(2, "A01", "E001", "3040100", "Alpine", "W2", True, "0")
        Db.Entrust(3, "B02", "E002", "3040100", "Alpha B", "W3", True, "1")
        Db.Entrust(4, "A01", "E001", "3040100", "Beta", "W4", True, "1")
        Db.Exec("UPDATE ficEntrustDataFinal SET attachFilesCode='K1' WHERE prjCaseNo=1")
        ' Both attachments hang off case 1's file code K1, so its row should list them joined by
        ' 、.
        Db.Exec("INSERT INTO fileDetail (fimPK, fidDNo, fidName, fidExtension) VALUES ('K1',1,'report','.pdf'),('K1',2,'photo','.jpg')")
        Dim b = Browser.SignIn("amy", "E001", "A01")
        b.Get("FrmPrint.aspx?MenuID=1603")
        b.Post("BtnPrint", New Dictionary(Of String, String) From {{"DDLWorkDepName", "A01"}, {"TBPayName", "Alp"}, {"DDLPassFlag", "1"}})
        Assert.Contains("filename=Report06.xls", b.Response.Content.Headers.ContentDisposition.ToString())
        Dim rows = Sheet(b)
        Assert.Single(rows)
        Assert.Equal("1", rows(0)(0))
        Assert.Contains("Alpha", rows(0))
        Assert.Contains("report.pdf、photo.jpg", rows(0))
    End Sub

    <Fact>
    Public Sub Report7HoldsTheRowsOfTheMoneyKind()
        Db.Reset()
        ' Menu 1703 makes the print page produce the subsidy report.
        Db.Base("amy", 1703)
        Db.Subsidy(1, "A01", "E001", "Paid", "S1", True)
        Db.Subsidy(2, "A01", "E001", "Kept", "S2", True)
        Db.Exec("UPDATE ficSubsidyDataFinal SET PayMoney=100 WHERE prjCaseNo=1")
        Db.Exec("UPDATE ficSubsidyDataFinal SET KeepMoney=50 WHERE prjCaseNo=2")
        Dim b = Browser.SignIn("amy", "E001", "A01")
        b.Get("FrmPrint.aspx?MenuID=1703")
        ' Money kind 2 keeps only rows with kept money, so case 2 remains and case 1, which has
        ' only paid money, drops out.
        b.Post("BtnPrint", New Dictionary(Of String, String) From {{"DDLMoneyKind", "2"}})
        Dim rows = Sheet(b)
        Assert.Single(rows)
        Assert.Contains("Kept", rows(0))

        ' The report starts at the date entered, not at the year's first day.
        Db.Exec("UPDATE ficSubsidyDataFinal SET markdate=CASE prjCaseNo WHEN 1 THEN timestamp '2026-02-01' ELSE '2026-05-01' END")
        b.Get("FrmPrint.aspx?MenuID=1703")
        b.Post("BtnPrint", New Dictionary(Of String, String) From {{"TBBDate", "115/03/01"}})
        rows = Sheet(b)
        Assert.Single(rows)
        Assert.Contains("Kept", rows(0))
    End Sub

    <Fact>
    Public Sub CoverHoldsTheYearPeriodAndReportName()
        Db.Reset()
        Db.Base("amy", 1603)
        Dim b = Browser.SignIn("amy", "E001", "A01")
        b.Get("FrmPrint.aspx?MenuID=1603")
        b.Post("BtnRptCover")
        Assert.Contains("filename=Cover.xls", b.Response.Content.Headers.ContentDisposition.ToString())
        ' The cover's row holds the ROC year, the whole year as its period, and the report 6 title
        ' for menu 1603.
        Assert.Equal({"115年度", "〈115年01月01日至115年12月31日〉", "報表6 委託辦理計畫(事項)經費明細表"}, Sheet(b)(0))
    End Sub
End Class
