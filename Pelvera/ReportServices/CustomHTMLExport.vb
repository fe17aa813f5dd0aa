Imports System.IO
Imports System.Net
Imports System.Text

Namespace Pelvera.ReportServices
    ''' <summary>HTML page (UTF-8): the product line, a table of the header pairs, then the report table.</summary>
    Public Class CustomHTMLExport
        Inherits CustomExport

        ''' <summary>
        ''' The whole page is built in memory, then written in one call that overwrites the file.
        ''' Unlike the CSV and XLSX writers, the product line is a heading rather than a table row,
        ''' and each header pair is a row with its name in a th cell.
        ''' </summary>
        Protected Overrides Sub WriteFile()
            Dim sb As New StringBuilder()
            sb.AppendLine("<!DOCTYPE html>")
            sb.AppendLine("<html><head><meta charset=""utf-8"" /><title>" & H(Reportname) & "</title></head><body>")
            sb.AppendLine("<h3>" & H(ProductLine) & "</h3>")
            sb.AppendLine("<table>")
            For Each kv In Header
                sb.AppendLine("<tr><th align=""left"">" & H(kv.Key) & "</th><td>" & H(kv.Value) & "</td></tr>")
            Next
            sb.AppendLine("</table><br />")
            sb.AppendLine("<table border=""1"" cellspacing=""0"" cellpadding=""3"">")
            ' With no appended table there is no column row, and the report table holds only the
            ' data rows.
            If Columns IsNot Nothing Then sb.AppendLine("<tr>" & String.Concat(Columns.Select(Function(c) "<th>" & H(c) & "</th>")) & "</tr>")
            For Each r In Rows
                ' Convert.ToString makes Nothing and DBNull empty cells. Every value is
                ' HTML-encoded before it is placed in a td.
                sb.AppendLine("<tr>" & String.Concat(r.Select(Function(v) "<td>" & H(Convert.ToString(v)) & "</td>")) & "</tr>")
            Next
            sb.AppendLine("</table></body></html>")
            File.WriteAllText(InputFileName, sb.ToString(), Encoding.UTF8)
        End Sub

        ''' <summary>
        ''' Encodes characters such as &lt;, &gt; and &amp; as entities, so "A&amp;B" becomes
        ''' "A&amp;amp;B" and values are shown as text rather than read as tags.
        ''' </summary>
        Private Shared Function H(ByVal s As String) As String
            Return WebUtility.HtmlEncode(s)
        End Function
    End Class
End Namespace
