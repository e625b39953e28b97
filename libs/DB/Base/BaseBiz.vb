Namespace DB.Base.BIZ

    Public Class BaseBiz
        ''' <summary>Western date text (2026/3/1, or a DateTime as text) to an ROC date yyy/MM/dd; "" when it is no date.</summary>
        Public Shared Function WDateToCDate(ByVal parDate As String) As String
            Dim s As String = ToolsFun.WebDateFun.StrToDate(parDate, 1)
            If s = "" Then Return ""
            Return Format(CInt(Left(s, 4)) - 1911, "000") & Mid(s, 5)
        End Function
    End Class

End Namespace
