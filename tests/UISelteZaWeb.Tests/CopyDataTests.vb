Imports Xunit

Public Class CopyDataTests
    <Fact>
    Public Sub RebuildsTheYearsRowsOfEachReport()
        ' Reset keeps the menu table but empties the grants, so Base must grant menu 1604 again
        ' for this account.
        Db.Reset()
        Db.Base("amy", 1604)
        Db.Exec("INSERT INTO codSubsidyCode VALUES ('T1','Town One','Cat A')")
        ' Cases 1 and 3 share work unit A01 and user E001 with the signed-in account, while case 2
        ' belongs to B02 and is the only case with a subsidy code, which links it to the Town One
        ' row of codSubsidyCode.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMemo, acmPayName, acmBgtYear, acmWorkUnitNo, acmWorkUserNo, acmSubsidyCode) VALUES" &
                " (115,1,'C-001','survey','Alpha',115,'A01','E001',NULL), (115,2,'C-002','grant','Town',115,'B02','E002','T1')," &
                " (115,3,'C-003','other','Other',115,'A01','E001',NULL), (114,1,'C-000','old','Old',114,'A01','E001',NULL)")
        ' Each case gets one visa row whose outlay code decides its report: 02510100 and 04010100
        ' are the two outlays Base seeds, while case 3's 03000000 is not among them.
        Db.Exec("INSERT INTO actVisa VALUES (115,1,0,0,115,'02510100','3040100',5000,0), (115,2,0,0,115,'04010100','5010100',3000,0)," &
                " (115,3,0,0,115,'03000000','5010100',100,0), (114,1,0,0,114,'02510100','3040100',100,0)")
        ' Case 1's expected total of 4500 is its real, payable and kept money 3000 + 1000 + 500,
        ' and case 2's subsidy total of 2300 is its 2000 paid plus 300 kept.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acmNo2, acpPayNo, acpMarkDate, acpRealPayMoney, acpPayableMoney, acpKeepMoney, acpTempPayMoney) VALUES" &
                " (115,1,0,0,1,'2026-05-01',3000,1000,500,0), (115,2,0,0,1,'2026-06-01',2000,0,300,0), (115,3,0,0,1,'2026-06-01',100,0,0,0), (114,1,0,0,1,'2025-06-01',100,0,0,0)")
        ' The year-115 row 9 has no actMain case, so its absence afterwards shows the year's rows
        ' are replaced, while the year-114 row shows other years are kept.
        Db.Entrust(9, "A01", "E001", "5010100", "Earlier", "W9", True)
        Db.Entrust(1, "A01", "E001", "5010100", "LastYear", "W0", True, year:=114)
        Dim b = Browser.SignIn("amy", "E001", "A01")
        b.Get("FrmCopyData.aspx?MenuID=1604")
        ' The page shows the signed-in year and asks for confirmation before copying.
        Assert.Contains(">115<", b.Html)
        Assert.Contains("confirm(", b.Html)

        b.Post("BtnPrint")
        Assert.Equal({"成功將彙總資料轉至業務單位作業區。"}, b.Alerts())
        Dim rows = Db.Rows("SELECT * FROM ficEntrustDataFinal ORDER BY prjYear, prjCaseNo")
        ' Two rows remain: the year-114 row first by the sort, then case 1, the only year-115 case
        ' with the entrust outlay.
        Assert.Equal(2, rows.Count)
        Assert.Equal("LastYear", CStr(rows(0)("payname")))
        Dim r = rows(1)
        ' Plan and unit names come from the codPlanCode and codUnit rows Base inserts, looked up
        ' by the visa plan 3040100 and work unit A01.
        Assert.Equal({"115", "1", "Alpha", "survey", "4500", "Plan 304", "Unit A", "C-001", "A01", "E001"},
                     Db.Texts(r, "prjyear", "prjcaseno", "payname", "acmmemo", "totalmoney", "planname", "workdepname", "acmwordnum", "acmworkunitno", "acmworkuserno"))
        ' No working table named ztmptable is left behind after the copy.
        Assert.Equal(0, Db.Rows("SELECT * FROM pg_tables WHERE tablename LIKE 'ztmptable%'").Count)

        ' Choosing Report07.xls in the report list switches the copy to the subsidy table.
        b.Post("BtnPrint", New Dictionary(Of String, String) From {{"DDLRptName", "Report07.xls"}})
        Assert.Equal({"成功將彙總資料轉至業務單位作業區。"}, b.Alerts())
        rows = Db.Rows("SELECT * FROM ficSubsidyDataFinal")
        Assert.Equal(1, rows.Count)
        r = rows(0)
        Assert.Equal({"Town One", "grant", "2000", "300", "2300", "Cat A", "Unit B"},
                     Db.Texts(r, "oulname", "acmmemo", "paymoney", "keepmoney", "totalmoney", "subcatname", "workdepname"))
    End Sub
End Class
