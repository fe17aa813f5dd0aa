Imports System.IO
Imports System.Text

Namespace Pelvera.ReportServices
    ''' <summary>CSV (UTF-8, every field quoted): header lines, an empty line, column names, rows.</summary>
    Public Class CustomCSVExport
        Inherits CustomExport

        ''' <summary>
        ''' The file is overwritten, not appended to. Each header line becomes a CSV row of one cell
        ''' (the product line) or two cells (name, value). Columns is Nothing when no table was
        ''' appended, and then the file holds only the header lines and the empty line.
        ''' </summary>
        Protected Overrides Sub WriteFile()
            Using w As New StreamWriter(InputFileName, False, Encoding.UTF8)
                For Each line In HeaderLines()
                    w.WriteLine(CsvLine(line))
                Next
                w.WriteLine()
                If Columns IsNot Nothing Then w.WriteLine(CsvLine(Columns))
                For Each r In Rows
                    w.WriteLine(CsvLine(r))
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Convert.ToString turns Nothing and DBNull into an empty field. Each inner quote is
        ''' doubled before the value is wrapped in quotes, so He said "hi" becomes "He said ""hi""".
        ''' Commas and line breaks stay inside the quotes.
        ''' </summary>
        Private Shared Function CsvLine(ByVal values As IEnumerable(Of Object)) As String
            Return String.Join(",", values.Select(Function(v) """" & Convert.ToString(v).Replace("""", """""") & """"))
        End Function
    End Class
End Namespace
