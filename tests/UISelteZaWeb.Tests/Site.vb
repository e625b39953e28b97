Imports System.Data
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Xunit

' The tests run one after another: they share the site and its database.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The running site (run/start.sh), driven as a browser drives it.</summary>
Public Class Browser
    ''' <summary>
    ''' The port comes from SELTEZA_PORT, with 8080 when it is unset.
    ''' </summary>
    Public Shared ReadOnly Root As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("SELTEZA_PORT"), "8080") & "/"
    ''' <summary>
    ''' Each Browser has its own client and cookie container, so the session cookie set by SignIn
    ''' carries to its later requests, while another Browser has a separate session.
    ''' </summary>
    Private ReadOnly client As HttpClient
    ''' <summary>
    ''' Html, Bytes and Response always hold the last response; url is the last request's address,
    ''' which Post uses to resolve the form action.
    ''' </summary>
    Public Html As String = ""
    Public Bytes As Byte()
    Public Response As HttpResponseMessage
    Private url As String

    Public Sub New()
        ' Redirects are followed, so after a redirect to the sign-in, Response.RequestMessage
        ' holds the final URI.
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = True})
    End Sub

    ''' <summary>A browser signed in through the sign-in stand-in.</summary>
    Public Shared Function SignIn(account As String, empNo As String, unitNo As String, Optional year As Integer = 115) As Browser
        Dim b As New Browser
        b.Send(HttpMethod.Post, "SignIn.axd", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"account", account}, {"empNo", empNo}, {"userNo", "7"}, {"unitNo", unitNo}, {"year", CStr(year)}}))
        Return b
    End Function

    Public Function [Get](path As String) As String
        Return Send(HttpMethod.Get, path, Nothing)
    End Function

    Private Function Send(method As HttpMethod, path As String, content As HttpContent) As String
        ' A path that does not start with http is taken as relative to Root.
        url = If(path.StartsWith("http"), path, Root & path)
        ' Blocks on .Result; each call replaces Response, Bytes and Html.
        Response = client.SendAsync(New HttpRequestMessage(method, url) With {.Content = content}).Result
        Bytes = Response.Content.ReadAsByteArrayAsync().Result
        ' Bytes keeps the raw body for spreadsheet downloads, while Html is the same body decoded
        ' as UTF-8.
        Html = Text.Encoding.UTF8.GetString(Bytes)
        Return Html
    End Function

    ''' <summary>The page's form as the browser would post it: fields, ticked boxes, chosen options.</summary>
    Public Function Fields() As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim name = Attr(m.Value, "name"), type = If(Attr(m.Value, "type"), "text").ToLower()
            ' Disabled inputs, buttons, file inputs and unnamed inputs are not posted, as in a
            ' browser.
            If name Is Nothing OrElse m.Value.Contains("disabled") OrElse type = "submit" OrElse type = "button" OrElse type = "file" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
            ' An unchecked box or radio is left out, and a checked box without a value posts "on".
            f(name) = If(Attr(m.Value, "value"), If(type = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            ' Leading CR and LF of a textarea's text are dropped and entities are decoded.
            f(Attr(m.Value, "name")) = WebUtility.HtmlDecode(m.Groups(1).Value.TrimStart(ChrW(13), ChrW(10)))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim opts = Regex.Matches(m.Groups(1).Value, "<option\b[^>]*>")
            Dim chosen = opts.Cast(Of Match)().FirstOrDefault(Function(o) o.Value.Contains("selected"))
            ' A select with no selected option posts its first option; an empty select posts
            ' nothing.
            If chosen Is Nothing AndAlso opts.Count > 0 Then chosen = opts(0)
            If chosen IsNot Nothing Then f(Attr(m.Value, "name")) = Attr(chosen.Value, "value")
        Next
        Return f
    End Function

    ''' <summary>Posts the form back with the changes (Nothing unticks a box), pressing the named button or raising a postback event.</summary>
    Public Function Post(Optional button As String = Nothing, Optional changes As Dictionary(Of String, String) = Nothing,
                         Optional eventTarget As String = Nothing, Optional fileField As String = Nothing, Optional fileName As String = Nothing, Optional fileText As String = Nothing) As String
        ' Starting from Fields carries hidden inputs such as the page state back with the post.
        Dim f = Fields()
        If changes IsNot Nothing Then
            For Each kv In changes
                ' A change whose value is Nothing removes the field, which is how a ticked box is
                ' unticked.
                If kv.Value Is Nothing Then f.Remove(kv.Key) Else f(kv.Key) = kv.Value
            Next
        End If
        ' Sending the button's name marks it as the pressed button.
        If button IsNot Nothing Then f(button) = "x"
        If eventTarget IsNot Nothing Then f("__EVENTTARGET") = eventTarget
        Dim action = Attr(Regex.Match(Html, "<form\b[^>]*>").Value, "action")
        ' The form action is resolved against the current URL; a form without one posts back to
        ' the same URL.
        Dim target = New Uri(New Uri(url), If(action, url)).ToString()
        ' A multipart body is built only when a file is given; otherwise the fields are
        ' URL-encoded.
        If fileField Is Nothing Then Return Send(HttpMethod.Post, target, New FormUrlEncodedContent(f))
        Dim mp As New MultipartFormDataContent
        For Each kv In f
            mp.Add(New StringContent(kv.Value), kv.Key)
        Next
        mp.Add(New ByteArrayContent(Text.Encoding.UTF8.GetBytes(fileText)), fileField, fileName)
        Return Send(HttpMethod.Post, target, mp)
    End Function

    ''' <summary>The name of the field whose id is the control's ID (or ends with it).</summary>
    Public Function FieldName(id As String) As String
        ' Matches an id equal to the given one or ending in "_" plus it, takes the first such tag,
        ' and gives Nothing when none matches.
        Dim m = Regex.Match(Html, "<(input|select|textarea)\b[^>]*\bid=""([^""]*_)?" & id & """[^>]*>")
        Return Attr(m.Value, "name")
    End Function

    ''' <summary>The messages the page shows as alerts.</summary>
    Public Function Alerts() As List(Of String)
        ' Regex.Unescape turns the escaped \r\n inside an alert's text into real CR LF, which the
        ' tests compare with vbCrLf.
        Return Regex.Matches(Html, "alert\(""(.*?)""\);").Cast(Of Match)().Select(Function(m) Regex.Unescape(m.Groups(1).Value)).ToList()
    End Function

    Public Shared Function Attr(tag As String, name As String) As String
        ' Needs whitespace before the attribute name and a double-quoted value; the name is
        ' matched ignoring case, and Nothing comes back when absent so callers can supply a
        ' default.
        Dim m = Regex.Match(tag, "\s" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function
End Class

''' <summary>The PostgreSQL database behind the SQL Server stand-in.</summary>
Public Class Db
    ''' <summary>
    ''' The port comes from PG_PORT, with 55432 when it is unset.
    ''' </summary>
    Public Shared ReadOnly ConnStr As String = "Host=127.0.0.1;Port=" & If(Environment.GetEnvironmentVariable("PG_PORT"), "55432") & ";Username=postgres;Database=selteza"

    ''' <summary>Empties every table but the menus, as a clean database.</summary>
    Public Shared Sub Reset()
        ' Truncates each public table but sysmenu one by one, so the grants in sysUserMenu are
        ' emptied too.
        Exec("DO $$ DECLARE t record; BEGIN FOR t IN SELECT tablename FROM pg_tables WHERE schemaname='public' AND tablename<>'sysmenu' LOOP EXECUTE 'TRUNCATE ' || quote_ident(t.tablename); END LOOP; END $$")
    End Sub

    ''' <summary>
    ''' Values bind in order to $1, $2 and so on, with Nothing sent as a database null; each call
    ''' opens its own connection.
    ''' </summary>
    Public Shared Function Exec(sql As String, ParamArray values() As Object) As Integer
        Using cn As New NpgsqlConnection(ConnStr), cmd As New NpgsqlCommand(sql, cn)
            cn.Open()
            For Each v In values
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = If(v, DBNull.Value)})
            Next
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function Rows(sql As String, ParamArray values() As Object) As List(Of DataRow)
        Using cn As New NpgsqlConnection(ConnStr), cmd As New NpgsqlCommand(sql, cn)
            cn.Open()
            For Each v In values
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = If(v, DBNull.Value)})
            Next
            Dim dt As New DataTable
            ' Unquoted column names come back from PostgreSQL in lower case, so the tests read
            ' columns such as "payname" in lower case.
            dt.Load(cmd.ExecuteReader())
            Return dt.Rows.Cast(Of DataRow)().ToList()
        End Using
    End Function

    ''' <summary>The row's values of the columns, as text.</summary>
    Public Shared Function Texts(row As DataRow, ParamArray cols() As String) As String()
        ' Convert.ToString turns a database null into an empty string.
        Return cols.Select(Function(c) Convert.ToString(row(c))).ToArray()
    End Function

    ''' <summary>A unit, a plan and the outlays of both reports, and the menus granted to the account.</summary>
    Public Shared Sub Base(account As String, ParamArray menus() As Integer)
        ' Units, plans and outlays are inserted without a check, so Base is called after Reset.
        Exec("INSERT INTO codUnit VALUES ('A01','Unit A'),('B02','Unit B')")
        Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (115,'3040100','Plan 304',1),(115,'5010100','Plan 501',1)")
        Exec("INSERT INTO codOutlayCode VALUES (115,'02510100','Entrust fee'),(115,'04010100','Subsidy')")
        For Each m In menus
            Exec("INSERT INTO sysUserMenu VALUES ($1,$2)", account, m)
        Next
    End Sub

    ''' <summary>A report-6 working row; a done one has every answer the search counts.</summary>
    Public Shared Sub Entrust(caseNo As Integer, unit As String, user As String, plan As String, payee As String, wordNum As String, done As Boolean, Optional pass As String = Nothing, Optional year As Integer = 115)
        ' A done row gets "V" in every answer column, while an unfinished one gets nulls.
        Dim v As String = If(done, "V", Nothing)
        ' $6 feeds both PayName and the memo, $7 both word-number columns, $9 the six answers and
        ' $11 the three contract dates; a done row also gets V2Money 1000. The year is bound as a
        ' Short, while the outlay year stays fixed at 115.
        Exec("INSERT INTO ficEntrustDataFinal (prjYear, prjCaseNo, acmWorkUnitNo, acmWorkUserNo, acvPlanCode, acvOutlayYear, acvOutlayCode, PayName, acmWordNum, acmWordNumFull, acmMemo, actKeys, PassFlag," &
             " gov_y, auth_a, report_y, judge_y, proc_s, check_y, V2Money, ContractDate, ContractBDate, ContractEDate)" &
             " VALUES ($1,$2,$3,$4,$5,115,'02510100',$6,$7,$7,'memo ' || $6,'act' || $2,$8,$9,$9,$9,$9,$9,$9,$10,$11,$11,$11)",
             CShort(year), caseNo, unit, user, plan, payee, wordNum, pass, v, If(done, CDec(1000), Nothing), If(done, CType(New DateTime(2026, 3, 1), Object), Nothing))
    End Sub

    ''' <summary>A report-7 working row; a done one has the finish, budget and check answers.</summary>
    Public Shared Sub Subsidy(caseNo As Integer, unit As String, user As String, payee As String, wordNum As String, done As Boolean, Optional pass As String = Nothing)
        Dim v As String = If(done, "V", Nothing)
        ' The payee fills both OulName and PayName; the year, plan and outlay code are fixed at
        ' 115, 5010100 and 04010100.
        Exec("INSERT INTO ficSubsidyDataFinal (prjYear, prjCaseNo, acmWorkUnitNo, acmWorkUserNo, acvPlanCode, acvOutlayYear, acvOutlayCode, OulName, PayName, acmWordNum, acmWordNumFull, acmMemo, actKeys, PassFlag," &
             " finish_y, bgt_y, check_y) VALUES (115,$1,$2,$3,'5010100',115,'04010100',$4,$4,$5,$5,'memo ' || $4,'act' || $1,$6,$7,$7,$7)",
             caseNo, unit, user, payee, wordNum, pass, v)
    End Sub
End Class
