' Stand-in for the larger system's sign-in page, which is not part of this module. It checks no
' password: it takes the account, employee no., user no., unit code and ROC year, sets the session
' values the pages read and returns to the page it came from (ReturnUrl).
Imports System.Web

Namespace WebStandIns
    Public Class SignIn
        Implements IHttpHandler, SessionState.IRequiresSessionState

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim req As HttpRequest = context.Request
            Dim returnUrl As String = If(req("ReturnUrl"), "")
            If req.HttpMethod = "POST" Then
                context.Session("Login_UserName") = req.Form("account")
                context.Session("Default_UserName") = req.Form("empNo")
                context.Session("Default_UserNo") = req.Form("userNo")
                context.Session("Default_UnitNo") = req.Form("unitNo")
                context.Session("Default_Year") = req.Form("year")
                If returnUrl.StartsWith("/") Then context.Response.Redirect(returnUrl, False) Else context.Response.Write("signed in")
                Return
            End If
            context.Response.ContentType = "text/html; charset=utf-8"
            context.Response.Write("<html><body><h3>Sign-in (stand-in)</h3><form method=""post"">" &
                "<input type=""hidden"" name=""ReturnUrl"" value=""" & HttpUtility.HtmlAttributeEncode(returnUrl) & """/>" &
                "Account <input name=""account""/><br/>Employee no. <input name=""empNo""/><br/>User no. <input name=""userNo""/><br/>" &
                "Unit <input name=""unitNo""/><br/>ROC year <input name=""year"" value=""" & (Date.Today.Year - 1911) & """/><br/>" &
                "<input type=""submit"" value=""Sign in""/></form></body></html>")
        End Sub
    End Class
End Namespace
