Imports Xunit

''' <summary>
''' Checks the page gate: without a session the pages redirect to the sign-in, and without a granted
''' menu they refuse.
''' </summary>
Public Class GateTests
    <Fact>
    Public Sub PagesSendAnUnsignedRequestToTheSignIn()
        For Each page In {"FrmSearch.aspx?MenuID=1601", "FrmPrint.aspx?MenuID=1603", "FrmCopyData.aspx?MenuID=1604"}
            Dim b As New Browser
            ' The browser follows the redirect, so the final request URI shows where it ended up.
            b.Get(page)
            Assert.Contains("/SignIn.axd", b.Response.RequestMessage.RequestUri.AbsolutePath)
            Assert.Contains("Sign-in (stand-in)", b.Html)
        Next
    End Sub

    <Fact>
    Public Sub PagesRefuseAMissingOrUngrantedMenu()
        Db.Reset()
        Db.Base("amy", 1601)
        Dim b = Browser.SignIn("amy", "E001", "A01")
        ' A missing MenuID, an empty one, and the menus 1602 to 1604 that were not granted are
        ' each refused with an alert and no form.
        For Each page In {"FrmSearch.aspx", "FrmSearch.aspx?MenuID=1602", "FrmPrint.aspx?MenuID=1603", "FrmCopyData.aspx?MenuID=", "FrmCopyData.aspx?MenuID=1604"}
            b.Get(page)
            Assert.Equal({"您沒有權限進入此單元。"}, b.Alerts())
            Assert.DoesNotContain("<form", b.Html)
        Next
        b.Get("FrmSearch.aspx?MenuID=1601")
        Assert.Contains("<form", b.Html)
    End Sub
End Class
