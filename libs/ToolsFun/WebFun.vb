Imports System.Globalization

Namespace ToolsFun

    Public Class WebMsgFun
        ''' <summary>Writes an alert for the browser into the response, so it shows even when the page ends right after.</summary>
        Public Shared Sub Show(ByVal parMsg As String)
            HttpContext.Current.Response.Write("<script type=""text/javascript"">alert(""" & HttpUtility.JavaScriptStringEncode(parMsg & "") & """);</script>")
        End Sub
    End Class

    Public Class WebDDListFun
        ''' <summary>Fills the list from the table's Code (or first) and Name (or second) columns, after a first item parFirstText with an empty value.</summary>
        Public Shared Sub SetItems(ByVal parDDL As DropDownList, ByVal parDT As DataTable, Optional ByVal parFirstText As String = Nothing, Optional ByVal parFirstValue As String = Nothing, Optional ByVal parKeepItems As Boolean = False, Optional ByVal parClear As Boolean = True)
            If parClear AndAlso Not parKeepItems Then parDDL.Items.Clear()
            If parFirstText IsNot Nothing Then parDDL.Items.Add(New ListItem(parFirstText, parFirstValue & ""))
            Dim intCode As Integer = If(parDT.Columns.Contains("Code"), parDT.Columns.IndexOf("Code"), 0)
            Dim intName As Integer = If(parDT.Columns.Contains("Name"), parDT.Columns.IndexOf("Name"), Math.Min(1, parDT.Columns.Count - 1))
            For Each row As DataRow In parDT.Rows
                parDDL.Items.Add(New ListItem(row(intName) & "", row(intCode) & ""))
            Next
        End Sub

        ''' <summary>The index of the item whose value (or text, with parByText) is parValue; -1 when none.</summary>
        Public Shared Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As String, Optional ByVal parByText As Boolean = False) As Integer
            For i As Integer = 0 To parItems.Count - 1
                If If(parByText, parItems(i).Text, parItems(i).Value) = parValue & "" Then Return i
            Next
            Return -1
        End Function

        Public Shared Sub AddItem(ByVal parItems As ListItemCollection, ByVal parValue As String, ByVal parText As String, Optional ByVal parIdx As Integer = -1)
            Dim item As New ListItem(parText, parValue)
            If parIdx < 0 Then parItems.Add(item) Else parItems.Insert(parIdx, item)
        End Sub
    End Class

    Public Class WebDateFun
        ''' <summary>ROC (115/3/1) or western (2026/3/1) date text to western yyyy/MM/dd; parDay is the day when the text has none (past the month's end, its last day); "" when it is no date.</summary>
        Public Shared Function StrToDate(ByVal parDateStr As String, Optional ByVal parDay As Integer = 0) As String
            Dim part() As String = Trim(parDateStr & "").Split(" "c)(0).Replace("-", "/").Replace(".", "/").Split("/"c)
            If part.Length < 2 OrElse Not IsNumeric(part(0)) OrElse Not IsNumeric(part(1)) OrElse (part.Length > 2 AndAlso Len(part(2)) = 4) Then
                If IsDate(parDateStr) Then Return Format(CDate(parDateStr), "yyyy/MM/dd")
                Return ""
            End If
            Dim intYear As Integer = CInt(part(0))
            If intYear < 1000 Then intYear += 1911
            Dim intMonth As Integer = CInt(part(1))
            If intMonth < 1 OrElse intMonth > 12 Then Return ""
            Dim intDay As Integer = If(part.Length > 2 AndAlso IsNumeric(part(2)), CInt(part(2)), Math.Max(parDay, 1))
            If part.Length <= 2 Then intDay = Math.Min(intDay, Date.DaysInMonth(intYear, intMonth))
            If intDay < 1 OrElse intDay > Date.DaysInMonth(intYear, intMonth) Then Return ""
            Return Format(New Date(intYear, intMonth, intDay), "yyyy/MM/dd")
        End Function

        ''' <summary>The ROC year of the date text (this year when it is no date).</summary>
        Public Shared Function GetWorkCYear(ByVal parDateStr As String, Optional ByVal parDay As Integer = 0) As Integer
            Dim s As String = StrToDate(parDateStr, parDay)
            Return If(s = "", Date.Today.Year, CInt(Left(s, 4))) - 1911
        End Function
    End Class

    Public Class StrFun
        ''' <summary>The number the text starts with (0 when none), as C's atoi.</summary>
        Public Shared Function atoi(ByVal parStr As String) As Integer
            Dim m = System.Text.RegularExpressions.Regex.Match(Trim(parStr & ""), "^[-+]?\d+")
            Return If(m.Success, CInt(m.Value), 0)
        End Function
    End Class

End Namespace
