' Stand-in for SQL Server (none can be had here): turns the T-SQL the project sends into
' PostgreSQL statements with SQL Server's meaning. Works on tokens, so string literals and
' comments are never touched. Helpers it calls (sqlsrv_isblank, str, ltrim of numbers, '+' on
' strings) are created by StandInFunctions.sql.
Imports System.Text

Public Enum TokKind
    Ws
    Comment
    Str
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
End Class

Public Module TSql
    ''' <summary>Splits a T-SQL batch on ';' and rewrites each statement; parameters (lower-case
    ''' name with '@' to SQL literal) are put in as literals.</summary>
    Public Function Translate(sql As String, params As Dictionary(Of String, String)) As List(Of PgStatement)
        ' T-SQL needs no ';' between statements, but here only ';' splits a batch. Statements
        ' written without one reach PostgreSQL as a single statement.
        Dim result As New List(Of PgStatement)
        Dim current As New List(Of Tok)
        Dim tokens = Tokenize(sql)
        Dim names As New Dictionary(Of String, String)
        For Each t In tokens
            If t.Kind = TokKind.Word AndAlso Not names.ContainsKey(t.Lower) Then names(t.Lower) = t.Text
        Next
        For Each t In tokens.Concat({New Tok(TokKind.Sym, ";")})
            If Not t.IsSym(";") Then current.Add(t) : Continue For
            If NextSig(current, -1) >= 0 Then result.Add(New PgStatement With {.Sql = TranslateStatement(current, params), .Names = names})
            current = New List(Of Tok)
        Next
        Return result
    End Function

    Private Function TranslateStatement(toks As List(Of Tok), params As Dictionary(Of String, String)) As String
        toks = NullsAsSqlServer(toks)
        toks = Rewrite(toks, StatementOrderBy(toks))
        Dim sb As New StringBuilder()
        For Each t In toks
            sb.Append(If(t.Kind = TokKind.Param, params(t.Lower), t.Text))
        Next
        Return sb.ToString()
    End Function

    ' ---------------------------------------------------------------- tokens
    Private Function IsIdentChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c
    End Function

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
            ElseIf c = "'"c Then
                i += 1
                While s(i) <> "'"c OrElse (i + 1 < s.Length AndAlso s(i + 1) = "'"c)
                    i += If(s(i) = "'"c, 2, 1)
                End While
                i += 1
                r.Add(New Tok(TokKind.Str, s.Substring(start, i - start)))
            ElseIf c = "["c Then
                ' [dbo].[x]
                Dim e = s.IndexOf("]"c, i)
                ' The name ends at the first ']'. T-SQL reads ']]' inside brackets as an escaped
                ' ']' instead.
                r.Add(New Tok(TokKind.Word, s.Substring(i + 1, e - i - 1)))
                i = e + 1
            ElseIf c = "@"c Then
                i += 1
                While i < s.Length AndAlso IsIdentChar(s(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Param, s.Substring(start, i - start)))
            ElseIf IsIdentChar(c) AndAlso Not Char.IsDigit(c) Then
                While i < s.Length AndAlso IsIdentChar(s(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Word, s.Substring(start, i - start)))
            ElseIf Char.IsDigit(c) Then
                While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                r.Add(New Tok(TokKind.Num, s.Substring(start, i - start)))
            Else
                ' T-SQL block comments are not recognised as comments. They fall through here as
                ' symbol tokens, so words inside them are rewritten like code.
                Dim two = If(i + 1 < s.Length, s.Substring(i, 2), "")
                i += If(two = "<=" OrElse two = ">=" OrElse two = "<>", 2, 1)
                r.Add(New Tok(TokKind.Sym, s.Substring(start, i - start)))
            End If
        End While
        Return r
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

    Private Function W(text As String) As Tok
        Return New Tok(TokKind.Word, text)
    End Function

    Private Function SigText(t As List(Of Tok)) As String
        Return String.Concat(t.Where(Function(x) x.IsSig).Select(Function(x) x.Text))
    End Function

    ' ---------------------------------------------------------------- statement-level rewrites
    ''' <summary>SQL Server sorts NULL first (the project sorts ascending only): every ORDER BY
    ''' item gets NULLS FIRST.</summary>
    Private Function NullsAsSqlServer(t As List(Of Tok)) As List(Of Tok)
        ' SQL Server sorts NULLs last for a DESC item, but NULLS FIRST is added after DESC too.
        Dim ins As New HashSet(Of Integer)
        For i = 0 To t.Count - 1
            If Not t(i).IsWord("order") Then Continue For
            Dim j = NextSig(t, i)
            If j < 0 OrElse Not t(j).IsWord("by") Then Continue For
            Dim depth = 0, lastSig = -1
            For x = j + 1 To t.Count - 1
                If t(x).IsSym("(") Then depth += 1
                If t(x).IsSym(")") Then
                    If depth = 0 Then Exit For
                    depth -= 1
                End If
                If depth = 0 AndAlso t(x).IsSym(",") Then ins.Add(lastSig) : Continue For
                If t(x).IsSig Then lastSig = x
            Next
            ins.Add(lastSig)
        Next
        Dim r As New List(Of Tok)
        For i = 0 To t.Count - 1
            r.Add(t(i))
            If ins.Contains(i) Then r.Add(W(" NULLS FIRST"))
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
            Return t.Skip(NextSig(t, i) + 1).ToList()
        Next
        Return Nothing
    End Function

    ' ---------------------------------------------------------------- expression rewrites
    Private Function Rewrite(t As List(Of Tok), orderBy As List(Of Tok)) As List(Of Tok)
        Dim o As New List(Of Tok)
        Dim i = 0
        While i < t.Count
            Dim k = t(i)
            Dim j = NextSig(t, i)
            Dim close = If(j >= 0 AndAlso t(j).IsSym("("), MatchParen(t, j), -1)
            If k.Kind <> TokKind.Word Then o.Add(k) : i += 1 : Continue While
            Dim lw = k.Lower

            ' [dbo].[x] / dbo.x: objects are found through search_path public, dbo
            If lw = "dbo" AndAlso t(i + 1).IsSym(".") Then i += 2 : Continue While
            ' SELECT ... INTO #t makes a temp table
            If lw = "into" AndAlso t(j).Text.StartsWith("#") Then o.Add(W("into temp")) : i += 1 : Continue While
            If lw.StartsWith("#") Then o.Add(W("tmp_" & lw.TrimStart("#"c))) : i += 1 : Continue While

            If lw = "isnull" AndAlso close > 0 Then
                Dim args = SplitArgs(t, j, close)
                Dim a1 = Rewrite(args(0), orderBy), a2 = Rewrite(args(1), orderBy)
                Dim op = NextSig(t, close)
                Dim rhs = If(op >= 0, NextSig(t, op), -1)
                If SigText(a2) = "''" AndAlso rhs >= 0 AndAlso t(rhs).Text = "''" AndAlso (t(op).IsSym("=") OrElse t(op).IsSym("<>")) Then
                    ' IsNull(x,'')='' and IsNull(x,'')<>'': '' has x's type (0, 1900-01-01, '')
                    o.Add(W(If(t(op).IsSym("="), "sqlsrv_isblank(", "(NOT sqlsrv_isblank("))) : o.AddRange(a1) : o.Add(W(If(t(op).IsSym("="), ")", "))")))
                    i = rhs + 1 : Continue While
                End If
                ' SQL Server's ISNULL returns the type of its first argument, cutting a longer
                ' replacement to fit. coalesce takes the common type of both arguments, so results
                ' can differ.
                o.Add(W("coalesce(")) : o.AddRange(a1) : o.Add(W(",")) : o.AddRange(a2) : o.Add(W(")"))
                i = close + 1 : Continue While
            End If
            If lw = "identity" AndAlso close > 0 Then
                ' IDENTITY(int,1,1) in SELECT ... INTO: rows numbered in ORDER BY order
                o.Add(W("cast(row_number() over (order by ")) : o.AddRange(orderBy)
                o.Add(W(") as " & SigText(SplitArgs(t, j, close)(0)) & ")"))
                i = close + 1 : Continue While
            End If
            o.Add(k) : i += 1
        End While
        Return o
    End Function
End Module
