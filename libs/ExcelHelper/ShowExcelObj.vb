Imports System.IO
Imports System.Configuration
Imports System.Globalization
Imports NPOI.SS.UserModel
Imports NPOI.HSSF.UserModel

Namespace ExcelHelper

    Public Class ShowExcelObj
        ''' <summary>Fills the .xls template (report-template folder) with the table's rows and sends it to the browser as the whole response.</summary>
        ''' <param name="parDT">the rows; values go in column order</param>
        ''' <param name="parTemplateFileName">the template's file name, e.g. Report06.xls</param>
        ''' <param name="parDownloadFileName">the file name the browser gets; Nothing: the template's name</param>
        ''' <param name="parNumberAsNumeric">numbers as numeric cells (False: as text)</param>
        ''' <param name="parSortFieldName">the column whose order the rows are written in (e.g. DataNo, the row number); Nothing: the table's order</param>
        ''' <param name="parAttachment">sent as an attachment (download); False: inline</param>
        ''' <param name="parTemplatePath">the template folder (virtual path); Nothing: appSettings ReportTemplatePath</param>
        ''' <param name="parStartRow">the sheet row (0-based) of the first table row</param>
        ''' <param name="parStartCol">the sheet column (0-based) of the first value</param>
        ''' <param name="parSheet">the sheet: its number (1 = the first) or its name</param>
        ''' <param name="parDateFormat">the text format of dates; Nothing: yyyy/MM/dd</param>
        ''' <param name="parResponse">the response to write to; Nothing: the current one</param>
        Public Shared Sub ShowExcel(ByVal parDT As DataTable, ByVal parTemplateFileName As String, _
                Optional ByVal parDownloadFileName As String = Nothing, Optional ByVal parNumberAsNumeric As Boolean = True, _
                Optional ByVal parSortFieldName As String = Nothing, Optional ByVal parAttachment As Boolean = True, _
                Optional ByVal parTemplatePath As String = Nothing, Optional ByVal parStartRow As Integer = 1, _
                Optional ByVal parStartCol As Integer = 0, Optional ByVal parSheet As String = "1", _
                Optional ByVal parDateFormat As String = Nothing, Optional ByVal parResponse As HttpResponse = Nothing)
            Dim strFolder As String = VirtualPathUtility.AppendTrailingSlash(If(parTemplatePath, If(ConfigurationManager.AppSettings("ReportTemplatePath"), "~/Report/")))
            Dim wb As HSSFWorkbook
            Using fs As New FileStream(HttpContext.Current.Server.MapPath(strFolder & parTemplateFileName), FileMode.Open, FileAccess.Read)
                wb = New HSSFWorkbook(fs)
            End Using
            Dim sh As ISheet = If(IsNumeric(parSheet), wb.GetSheetAt(CInt(parSheet) - 1), wb.GetSheet(parSheet))
            If sh Is Nothing Then Throw New ArgumentException("No sheet " & parSheet & " in " & parTemplateFileName)

            Dim intRow As Integer = parStartRow
            Dim rows As IEnumerable = parDT.Rows
            If parSortFieldName <> "" AndAlso parDT.Columns.Contains(parSortFieldName) Then rows = parDT.Select("", "[" & parSortFieldName & "]")
            For Each dr As DataRow In rows
                Dim xRow As IRow = If(sh.GetRow(intRow), sh.CreateRow(intRow))
                Dim intCol As Integer = parStartCol
                For Each col As DataColumn In parDT.Columns
                    Dim cell As ICell = If(xRow.GetCell(intCol), xRow.CreateCell(intCol))
                    Dim v As Object = dr(col)
                    If IsDBNull(v) Then
                        cell.SetCellType(CellType.Blank)
                    ElseIf TypeOf v Is Date Then
                        cell.SetCellValue(CDate(v).ToString(If(parDateFormat, "yyyy/MM/dd"), CultureInfo.InvariantCulture))
                    ElseIf parNumberAsNumeric AndAlso Type.GetTypeCode(v.GetType()) >= TypeCode.SByte AndAlso Type.GetTypeCode(v.GetType()) <= TypeCode.Decimal Then
                        cell.SetCellValue(Convert.ToDouble(v))
                    Else
                        cell.SetCellValue(v.ToString())
                    End If
                    intCol += 1
                Next
                intRow += 1
            Next

            Dim bytes() As Byte
            Using ms As New MemoryStream
                wb.Write(ms)
                bytes = ms.ToArray()
            End Using

            'The file alone: drop what the page wrote, send nothing after it (no Response.End: the caller's Catch would get the ThreadAbort)
            Dim rsp As HttpResponse = If(parResponse, HttpContext.Current.Response)
            rsp.Clear()
            rsp.ContentType = "application/vnd.ms-excel"
            rsp.AddHeader("Content-Disposition", If(parAttachment, "attachment", "inline") & "; filename=" & HttpUtility.UrlPathEncode(If(parDownloadFileName, parTemplateFileName)))
            rsp.BinaryWrite(bytes)
            rsp.Flush()
            rsp.SuppressContent = True
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Sub
    End Class

End Namespace
