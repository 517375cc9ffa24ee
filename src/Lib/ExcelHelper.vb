Imports System.Web

Namespace Global.ExcelHelper
    Public Module ShowExcelObj
        '目的: 將 DataTable 以 HTML 表格送到瀏覽器,作為 Excel 檔(parFileName)下載,並結束回應
        Public Sub ShowExcel(ByVal parDT As DataTable, ByVal parFileName As String)
            ' The file is a UTF-8 HTML table sent under the Excel content type: a header row of
            ' column names, then one row per DataRow in column order.
            Dim sb As New System.Text.StringBuilder("<html><head><meta charset=""utf-8""></head><body><table border=""1""><tr>")
            For Each col As DataColumn In parDT.Columns
                sb.Append("<th>" & HttpUtility.HtmlEncode(col.ColumnName) & "</th>")
            Next
            sb.Append("</tr>")
            For Each row As DataRow In parDT.Rows
                sb.Append("<tr>")
                For Each value As Object In row.ItemArray
                    ' Concatenating with "" turns Nothing and DBNull into an empty cell.
                    sb.Append("<td>" & HttpUtility.HtmlEncode(value & "") & "</td>")
                Next
                sb.Append("</tr>")
            Next
            sb.Append("</table></body></html>")
            With HttpContext.Current.Response
                .Clear()
                .ContentType = "application/vnd.ms-excel"
                .ContentEncoding = System.Text.Encoding.UTF8
                .AddHeader("Content-Disposition", "attachment; filename=" & parFileName)
                .Write(sb.ToString())
                ' Response.End stops the request, so no code after ShowExcel in the caller runs
                ' and nothing else reaches the download.
                .End()
            End With
        End Sub
    End Module
End Namespace
