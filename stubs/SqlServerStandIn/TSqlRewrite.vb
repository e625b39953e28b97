' Stand-in for SQL Server (none can be had here): turns the T-SQL the project sends into
' PostgreSQL statements with SQL Server's meaning. Works on tokens, so string literals and
' comments are never touched. Helpers it calls (sqlsrv_isblank, sqlsrv_nz, str, ltrim of numbers,
' '+' on strings, ...) are created by StandInFunctions.sql.
Imports System.Text

Public Enum TokKind
    Ws
    Comment
    Str
    QIdent
    Word
    Num
    Sym
    Param
End Enum

Public Class Tok
    Public ReadOnly Kind As TokKind
    Public ReadOnly Text As String
    Public Sub New(kind As TokKind, text As String)
        Me.Kind = kind : Me.Text = text
    End Sub
    Public ReadOnly Property Lower As String
        Get
            Return Text.ToLowerInvariant()
        End Get
    End Property
    Public ReadOnly Property IsSig As Boolean
        Get
            Return Kind <> TokKind.Ws AndAlso Kind <> TokKind.Comment
        End Get
    End Property
    Public Function IsWord(w As String) As Boolean
        Return Kind = TokKind.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Function IsSym(s As String) As Boolean
        Return Kind = TokKind.Sym AndAlso Text = s
    End Function
End Class

''' <summary>One statement to run on PostgreSQL.</summary>
Public Class PgStatement
    Public Sql As String
    ''' <summary>Identifier spellings of the batch (lower case to as written), for column names.</summary>
    Public Names As Dictionary(Of String, String)
    Public TempTables As New List(Of String)
    ''' <summary>SET NOCOUNT ON/OFF (not run).</summary>
    Public NoCount As Boolean?
    ''' <summary>Other SET options, USE, PRINT: answered but not run.</summary>
    Public Skip As Boolean
End Class

''' <summary>An error to report as SQL Server reports it (message and number).</summary>
Public Class TSqlException
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(message As String, number As Integer)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Module TSql
    Private ReadOnly TypeMap As New Dictionary(Of String, String) From {
        {"datetime", "timestamp"}, {"smalldatetime", "timestamp"}, {"datetime2", "timestamp"},
        {"nvarchar", "varchar"}, {"nchar", "char"}, {"ntext", "text"}, {"tinyint", "smallint"},
        {"money", "numeric(19,4)"}, {"smallmoney", "numeric(10,4)"}, {"uniqueidentifier", "uuid"}}
    Private ReadOnly ClauseEnd As New HashSet(Of String) From {
        "limit", "offset", "fetch", "for", "union", "except", "intersect", "option"}

    ''' <summary>Splits a T-SQL batch on ';' and rewrites each statement; parameters (lower-case
    ''' name with '@' to SQL literal) are put in as literals.</summary>
    Public Function Translate(sql As String, params As Dictionary(Of String, String)) As List(Of PgStatement)
        Dim result As New List(Of PgStatement)
        Dim current As New List(Of Tok)
        Dim tokens = Tokenize(sql)
        Dim names As New Dictionary(Of String, String)
        For Each t In tokens
            If t.Kind = TokKind.Word AndAlso Not names.ContainsKey(t.Lower) Then names(t.Lower) = t.Text
        Next
        For Each t In tokens.Concat({New Tok(TokKind.Sym, ";")})
            If Not t.IsSym(";") Then current.Add(t) : Continue For
            Dim s = TranslateStatement(current, params)
            If s IsNot Nothing Then s.Names = names : result.Add(s)
            current = New List(Of Tok)
        Next
        Return result
    End Function

    Private Function TranslateStatement(toks As List(Of Tok), params As Dictionary(Of String, String)) As PgStatement
        Dim first = NextSig(toks, -1)
        If first < 0 Then Return Nothing
        Dim st As New PgStatement()
        Dim lw = toks(first).Lower
        Dim j0 = NextSig(toks, first)
        If lw = "set" AndAlso j0 >= 0 AndAlso toks(j0).Kind <> TokKind.Param Then
            Dim j = j0
            If j >= 0 AndAlso toks(j).IsWord("nocount") Then
                Dim k = NextSig(toks, j)
                st.NoCount = k >= 0 AndAlso toks(k).IsWord("on")
            End If
            st.Skip = Not st.NoCount.HasValue
            Return st
        End If
        If lw = "use" OrElse lw = "print" Then st.Skip = True : Return st

        ' IF OBJECT_ID('x') IS NOT NULL DROP TABLE x
        Dim m = DropIfExists.Match(String.Concat(toks.Select(Function(x) x.Text)))
        If m.Success Then toks = Tokenize("DROP TABLE IF EXISTS " & m.Groups(1).Value)
        ' DELETE t / INSERT t without FROM / INTO
        Dim nxt = NextSig(toks, first)
        If nxt >= 0 AndAlso ((lw = "delete" AndAlso Not toks(nxt).IsWord("from")) OrElse (lw = "insert" AndAlso Not toks(nxt).IsWord("into"))) Then
            toks.Insert(first + 1, New Tok(TokKind.Word, If(lw = "delete", " from", " into")))
        End If

        toks = RewriteTop(toks)
        toks = NullsAsSqlServer(toks)
        Dim ctx As New RewriteContext With {.OrderBy = StatementOrderBy(toks), .Temp = st.TempTables}
        toks = Rewrite(toks, ctx)

        Dim sb As New StringBuilder()
        For Each t In toks
            If t.Kind = TokKind.Param Then
                Dim lit As String = Nothing
                If params Is Nothing OrElse Not params.TryGetValue(t.Lower, lit) Then
                    Throw New TSqlException($"Must declare the scalar variable ""{t.Text}"".", 137)
                End If
                sb.Append(lit)
            Else
                sb.Append(t.Text)
            End If
        Next
        st.Sql = sb.ToString()
        Return st
    End Function

    ' ---------------------------------------------------------------- tokens
    Private Function IsIdentChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c OrElse c = "@"c
    End Function

    Private ReadOnly DollarTag As New RegularExpressions.Regex("^\$[A-Za-z_]*\$")
    Private ReadOnly DropIfExists As New RegularExpressions.Regex(
        "^\s*if\s+object_id\s*\(\s*N?'[^']*'\s*(?:,\s*N?'u'\s*)?\)\s+is\s+not\s+null\s+drop\s+table\s+(\S+)\s*$",
        RegularExpressions.RegexOptions.IgnoreCase)

    Public Function Tokenize(s As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0
        While i < s.Length
            Dim c = s(i)
            Dim start = i
            If Char.IsWhiteSpace(c) Then
                While i < s.Length AndAlso Char.IsWhiteSpace(s(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Ws, s.Substring(start, i - start)))
            ElseIf c = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                While i < s.Length AndAlso s(i) <> vbLf(0) AndAlso s(i) <> vbCr(0) : i += 1 : End While
                r.Add(New Tok(TokKind.Comment, s.Substring(start, i - start)))
            ElseIf c = "/"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "*"c Then
                Dim depth = 0
                Do
                    If i + 1 < s.Length AndAlso s(i) = "/"c AndAlso s(i + 1) = "*"c Then
                        depth += 1 : i += 2
                    ElseIf i + 1 < s.Length AndAlso s(i) = "*"c AndAlso s(i + 1) = "/"c Then
                        depth -= 1 : i += 2
                    Else
                        i += 1
                    End If
                Loop While depth > 0 AndAlso i < s.Length
                r.Add(New Tok(TokKind.Comment, s.Substring(start, i - start)))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < s.Length AndAlso s(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1 : start = i ' N'...' is a plain string on PostgreSQL
                i = QuotedEnd(s, i, "'"c)
                r.Add(New Tok(TokKind.Str, s.Substring(start, i - start)))
            ElseIf c = "$"c AndAlso DollarTag.IsMatch(s.Substring(i)) Then
                ' PostgreSQL dollar quoting (a function body sent through the stand-in)
                Dim tag = DollarTag.Match(s.Substring(i)).Value
                Dim e = s.IndexOf(tag, i + tag.Length, StringComparison.Ordinal)
                i = If(e < 0, s.Length, e + tag.Length)
                r.Add(New Tok(TokKind.Str, s.Substring(start, i - start)))
            ElseIf c = """"c Then
                i = QuotedEnd(s, i, """"c)
                r.Add(New Tok(TokKind.QIdent, s.Substring(start, i - start).ToLowerInvariant()))
            ElseIf c = "["c Then
                Dim e = s.IndexOf("]"c, i)
                If e < 0 Then e = s.Length - 1
                Dim name = s.Substring(i + 1, e - i - 1)
                i = e + 1
                If name.Length > 0 AndAlso name.All(AddressOf IsIdentChar) AndAlso Not Char.IsDigit(name(0)) Then
                    r.Add(New Tok(TokKind.Word, name))
                Else
                    r.Add(New Tok(TokKind.QIdent, """" & name.ToLowerInvariant().Replace("""", """""") & """"))
                End If
            ElseIf c = "@"c AndAlso i + 1 < s.Length AndAlso s(i + 1) <> "@"c AndAlso IsIdentChar(s(i + 1)) Then
                i += 1
                While i < s.Length AndAlso IsIdentChar(s(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Param, s.Substring(start, i - start)))
            ElseIf IsIdentChar(c) AndAlso Not Char.IsDigit(c) Then
                While i < s.Length AndAlso IsIdentChar(s(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Word, s.Substring(start, i - start)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                If i < s.Length AndAlso (s(i) = "e"c OrElse s(i) = "E"c) Then
                    i += 1
                    If i < s.Length AndAlso (s(i) = "+"c OrElse s(i) = "-"c) Then i += 1
                    While i < s.Length AndAlso Char.IsDigit(s(i)) : i += 1 : End While
                End If
                r.Add(New Tok(TokKind.Num, s.Substring(start, i - start)))
            Else
                Dim two = If(i + 1 < s.Length, s.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "::" OrElse two = "||" Then
                    i += 2
                Else
                    i += 1
                End If
                r.Add(New Tok(TokKind.Sym, s.Substring(start, i - start)))
            End If
        End While
        Return r
    End Function

    Private Function QuotedEnd(s As String, i As Integer, q As Char) As Integer
        i += 1
        While i < s.Length
            If s(i) = q Then
                If i + 1 < s.Length AndAlso s(i + 1) = q Then i += 2 : Continue While
                Return i + 1
            End If
            i += 1
        End While
        Return s.Length
    End Function

    Private Function NextSig(t As List(Of Tok), i As Integer) As Integer
        For j = i + 1 To t.Count - 1
            If t(j).IsSig Then Return j
        Next
        Return -1
    End Function

    Private Function MatchParen(t As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For j = open To t.Count - 1
            If t(j).IsSym("(") Then depth += 1
            If t(j).IsSym(")") Then depth -= 1 : If depth = 0 Then Return j
        Next
        Return -1
    End Function

    ''' <summary>Arguments between an opening and its closing parenthesis, split at top-level commas.</summary>
    Private Function SplitArgs(t As List(Of Tok), open As Integer, close As Integer) As List(Of List(Of Tok))
        Dim args As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim depth = 0
        For j = open + 1 To close - 1
            If t(j).IsSym("(") Then depth += 1
            If t(j).IsSym(")") Then depth -= 1
            If depth = 0 AndAlso t(j).IsSym(",") Then args.Add(New List(Of Tok)) : Continue For
            args(args.Count - 1).Add(t(j))
        Next
        Return args
    End Function

    ''' <summary>Tokens for use inside a composed expression: comments become spaces.</summary>
    Private Function Flat(t As IEnumerable(Of Tok)) As IEnumerable(Of Tok)
        Return t.Select(Function(x) If(x.Kind = TokKind.Comment, New Tok(TokKind.Ws, " "), x))
    End Function

    Private Function W(text As String) As Tok
        Return New Tok(TokKind.Word, text)
    End Function

    Private Function SigText(t As List(Of Tok)) As String
        Return String.Concat(t.Where(Function(x) x.IsSig).Select(Function(x) x.Text))
    End Function

    ' ---------------------------------------------------------------- statement-level rewrites
    ''' <summary>SELECT [DISTINCT] TOP n ... becomes SELECT ... LIMIT n (at the end of that SELECT).</summary>
    Private Function RewriteTop(t As List(Of Tok)) As List(Of Tok)
        For s = 0 To t.Count - 1
            If Not t(s).IsWord("select") Then Continue For
            Dim j = NextSig(t, s)
            If j >= 0 AndAlso (t(j).IsWord("distinct") OrElse t(j).IsWord("all")) Then j = NextSig(t, j)
            If j < 0 OrElse Not t(j).IsWord("top") Then Continue For
            Dim k = NextSig(t, j)
            If k < 0 Then Continue For
            Dim expr As String, last As Integer
            If t(k).IsSym("(") Then
                last = MatchParen(t, k)
                If last < 0 Then Continue For
                expr = String.Concat(t.Skip(k).Take(last - k + 1).Select(Function(x) x.Text))
            Else
                last = k : expr = t(k).Text
            End If
            ' end of this SELECT: the parenthesis that closes it, or the end of the statement
            Dim depth = 0, e = t.Count
            For x = last + 1 To t.Count - 1
                If t(x).IsSym("(") Then depth += 1
                If t(x).IsSym(")") Then
                    If depth = 0 Then e = x : Exit For
                    depth -= 1
                End If
            Next
            Dim r As New List(Of Tok)(t.Take(j))
            r.AddRange(t.Skip(last + 1).Take(e - last - 1))
            r.AddRange(Tokenize(vbLf & "LIMIT " & expr & vbLf))
            r.AddRange(t.Skip(e))
            Return RewriteTop(r)
        Next
        Return t
    End Function

    ''' <summary>SQL Server sorts NULL first ascending and last descending: every ORDER BY item gets
    ''' NULLS FIRST / NULLS LAST.</summary>
    Private Function NullsAsSqlServer(t As List(Of Tok)) As List(Of Tok)
        Dim ins As New Dictionary(Of Integer, String)
        For i = 0 To t.Count - 1
            If Not t(i).IsWord("order") Then Continue For
            Dim j = NextSig(t, i)
            If j < 0 OrElse Not t(j).IsWord("by") Then Continue For
            Dim depth = 0, lastSig = -1, hasNulls = False
            Dim finish = Sub()
                             If lastSig >= 0 AndAlso Not hasNulls Then ins(lastSig) = If(t(lastSig).IsWord("desc"), " NULLS LAST", " NULLS FIRST")
                             lastSig = -1 : hasNulls = False
                         End Sub
            For x = j + 1 To t.Count - 1
                Dim k = t(x)
                If k.IsSym("(") Then depth += 1
                If k.IsSym(")") Then
                    If depth = 0 Then Exit For
                    depth -= 1
                End If
                If depth = 0 AndAlso k.IsSym(",") Then finish() : Continue For
                If depth = 0 AndAlso k.Kind = TokKind.Word AndAlso ClauseEnd.Contains(k.Lower) Then Exit For
                If k.IsSig Then lastSig = x
                If k.IsWord("nulls") Then hasNulls = True
            Next
            finish()
        Next
        If ins.Count = 0 Then Return t
        Dim r As New List(Of Tok)
        For i = 0 To t.Count - 1
            r.Add(t(i))
            If ins.ContainsKey(i) Then r.Add(W(ins(i)))
        Next
        Return r
    End Function

    ''' <summary>The statement's own (top-level) ORDER BY list, for IDENTITY(int,1,1).</summary>
    Private Function StatementOrderBy(t As List(Of Tok)) As List(Of Tok)
        Dim depth = 0
        For i = 0 To t.Count - 1
            If t(i).IsSym("(") Then depth += 1
            If t(i).IsSym(")") Then depth -= 1
            If depth <> 0 OrElse Not t(i).IsWord("order") Then Continue For
            Dim j = NextSig(t, i)
            If j < 0 OrElse Not t(j).IsWord("by") Then Continue For
            Dim r As New List(Of Tok)
            For x = j + 1 To t.Count - 1
                If t(x).IsSym("(") Then depth += 1
                If t(x).IsSym(")") Then depth -= 1
                If depth < 0 OrElse (depth = 0 AndAlso t(x).Kind = TokKind.Word AndAlso ClauseEnd.Contains(t(x).Lower)) Then Exit For
                r.Add(t(x))
            Next
            Return r
        Next
        Return Nothing
    End Function

    Private Class RewriteContext
        Public OrderBy As List(Of Tok)
        Public Temp As List(Of String)
    End Class

    ' ---------------------------------------------------------------- expression rewrites
    Private Function Rewrite(t As List(Of Tok), ctx As RewriteContext) As List(Of Tok)
        Dim o As New List(Of Tok)
        Dim i = 0
        While i < t.Count
            Dim k = t(i)
            Dim j = NextSig(t, i)
            Dim paren = j >= 0 AndAlso t(j).IsSym("(")
            Dim close = If(paren, MatchParen(t, j), -1)
            Dim prevDot = o.Count > 0 AndAlso o(o.Count - 1).IsSym(".")
            If k.Kind = TokKind.QIdent Then o.Add(k) : i += 1 : Continue While
            If k.IsSym("(") AndAlso j >= 0 AndAlso t(j).IsWord("nolock") Then
                Dim c2 = MatchParen(t, i)
                If c2 > 0 Then i = c2 + 1 : Continue While
            End If
            If k.Kind <> TokKind.Word Then o.Add(k) : i += 1 : Continue While
            Dim lw = k.Lower

            ' [dbo].[x] / dbo.x: objects are found through search_path public, dbo
            If lw = "dbo" AndAlso Not prevDot AndAlso i + 1 < t.Count AndAlso t(i + 1).IsSym(".") Then i += 2 : Continue While
            ' #temp tables
            If lw.StartsWith("#") Then
                o.Add(W("tmp_" & lw.TrimStart("#"c))) : i += 1 : Continue While
            End If
            If (lw = "into" OrElse lw = "table") AndAlso j >= 0 AndAlso t(j).Text.StartsWith("#") AndAlso t(j).Kind = TokKind.Word Then
                ' SELECT ... INTO #t and CREATE TABLE #t make a temp table (INSERT INTO #t does not)
                Dim before = o.LastOrDefault(Function(x) x.IsSig)
                Dim creates = If(lw = "into", before Is Nothing OrElse Not before.IsWord("insert"), before IsNot Nothing AndAlso before.IsWord("create"))
                If creates Then
                    ctx.Temp.Add("tmp_" & t(j).Lower.TrimStart("#"c))
                    o.Add(If(lw = "into", W("into temp"), W("temp table"))) : i += 1 : Continue While
                End If
            End If
            If lw = "@@identity" Then o.Add(W("lastval()")) : i += 1 : Continue While

            If close > 0 Then
                Select Case lw
                    Case "isnull"
                        Dim args = SplitArgs(t, j, close)
                        If args.Count <> 2 Then Exit Select
                        Dim a1 = Rewrite(args(0), ctx), a2 = Rewrite(args(1), ctx)
                        If SigText(a2) = "''" Then
                            ' IsNull(x,'')='' and IsNull(x,'')<>'': '' has x's type (0, 1900-01-01, '')
                            Dim op = NextSig(t, close)
                            Dim rhs = If(op >= 0, NextSig(t, op), -1)
                            Dim cmpBlank = rhs >= 0 AndAlso t(rhs).Kind = TokKind.Str AndAlso t(rhs).Text = "''"
                            If cmpBlank AndAlso t(op).IsSym("=") Then
                                o.Add(W("sqlsrv_isblank(")) : o.AddRange(Flat(a1)) : o.Add(W(")"))
                                i = rhs + 1 : Continue While
                            ElseIf cmpBlank AndAlso (t(op).IsSym("<>") OrElse t(op).IsSym("!=")) Then
                                o.Add(W("(NOT sqlsrv_isblank(")) : o.AddRange(Flat(a1)) : o.Add(W("))"))
                                i = rhs + 1 : Continue While
                            End If
                            o.Add(W("sqlsrv_nz(")) : o.AddRange(Flat(a1)) : o.Add(W(")"))
                        Else
                            o.Add(W("coalesce(")) : o.AddRange(Flat(a1)) : o.Add(W(",")) : o.AddRange(Flat(a2)) : o.Add(W(")"))
                        End If
                        i = close + 1 : Continue While
                    Case "count"
                        ' COUNT is an int on SQL Server (bigint on PostgreSQL)
                        Dim after = NextSig(t, close)
                        If after >= 0 AndAlso t(after).IsWord("over") Then Exit Select
                        o.Add(W("cast(count(")) : o.AddRange(Flat(Rewrite(t.GetRange(j + 1, close - j - 1), ctx))) : o.Add(W(") as integer)"))
                        i = close + 1 : Continue While
                    Case "getdate"
                        o.Add(W("localtimestamp")) : i = close + 1 : Continue While
                    Case "scope_identity"
                        o.Add(W("lastval()")) : i = close + 1 : Continue While
                    Case "convert"
                        Dim args = SplitArgs(t, j, close)
                        If args.Count < 2 Then Exit Select
                        Dim type = Rewrite(args(0), ctx), expr = Rewrite(args(1), ctx)
                        Dim typeText = SigText(type).ToLowerInvariant()
                        Dim isText = typeText.Contains("char") OrElse typeText = "text"
                        o.Add(W("cast("))
                        If args.Count = 3 AndAlso isText AndAlso SigText(args(2)).ToLowerInvariant() <> "null" Then
                            o.Add(W("sqlsrv_fmt(")) : o.AddRange(Flat(expr)) : o.Add(W(",")) : o.AddRange(Flat(args(2))) : o.Add(W(")"))
                        Else
                            o.AddRange(Flat(expr))
                        End If
                        o.Add(W(" as ")) : o.AddRange(Flat(type)) : o.Add(W(")"))
                        i = close + 1 : Continue While
                    Case "identity"
                        ' IDENTITY(type, seed, step) in SELECT ... INTO: rows numbered in ORDER BY order
                        Dim args = SplitArgs(t, j, close)
                        Dim type = If(args.Count > 0, SigText(Rewrite(args(0), ctx)), "integer")
                        Dim seed = If(args.Count > 1, SigText(args(1)), "1"), stp = If(args.Count > 2, SigText(args(2)), "1")
                        o.Add(W("cast((row_number() over (")) : If ctx.OrderBy IsNot Nothing Then o.Add(W("order by ")) : o.AddRange(Flat(Rewrite(ctx.OrderBy, ctx)))
                        o.Add(W($") - 1) * ({stp}) + ({seed}) as {type})"))
                        i = close + 1 : Continue While
                    Case "with"
                        Dim a = SplitArgs(t, j, close)
                        If a.Count > 0 AndAlso a.All(Function(x) SigText(x).ToLowerInvariant() = "nolock") Then i = close + 1 : Continue While
                End Select
            End If

            ' T-SQL type names (CAST, CONVERT, CREATE TABLE)
            If TypeMap.ContainsKey(lw) AndAlso Not prevDot AndAlso Not (j >= 0 AndAlso t(j).IsSym(".")) Then
                If close > 0 AndAlso SigText(SplitArgs(t, j, close)(0)).ToLowerInvariant() = "max" Then
                    o.Add(W("text")) : i = close + 1 : Continue While
                End If
                o.Add(W(TypeMap(lw))) : i += 1 : Continue While
            End If
            If (lw = "varchar" OrElse lw = "varbinary") AndAlso close > 0 AndAlso SigText(SplitArgs(t, j, close)(0)).ToLowerInvariant() = "max" Then
                o.Add(W(If(lw = "varchar", "text", "bytea"))) : i = close + 1 : Continue While
            End If
            o.Add(k) : i += 1
        End While
        Return o
    End Function
End Module
