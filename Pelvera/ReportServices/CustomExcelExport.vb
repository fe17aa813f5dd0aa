Imports System.Globalization
Imports System.IO
Imports System.IO.Packaging
Imports System.Xml

Namespace Pelvera.ReportServices
    ''' <summary>
    ''' XLSX workbook (Office Open XML, written with System.IO.Packaging) with one sheet "Report":
    ''' header lines, an empty row, column names, rows. Numbers are number cells, the rest inline text.
    ''' </summary>
    Public Class CustomExcelExport
        Inherits CustomExport

        Private Const NsMain As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Private Const NsRel As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"

        Protected Overrides Sub WriteFile()
            ' Row numbers follow this order. With three header pairs, the product line is row 1,
            ' the headers are rows 2–4, the empty array gives row 5 (a row element with no cells),
            ' the column names are row 6 and the data starts at row 7.
            Dim lines As New List(Of Object())
            lines.AddRange(HeaderLines())
            lines.Add(New Object() {})
            If Columns IsNot Nothing Then lines.Add(Columns)
            lines.AddRange(Rows)

            ' FileMode.Create replaces any existing file of that name.
            Using pkg As Package = Package.Open(InputFileName, FileMode.Create)
                ' Mono's Package loads existing relationships on the first CreateRelationship, after
                ' it has made the still empty .rels part, and fails on it; reading them first avoids that.
                pkg.GetRelationships()
                Dim wb = pkg.CreatePart(New Uri("/xl/workbook.xml", UriKind.Relative), "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml")
                ' This package-level relationship of type officeDocument is how a reader finds the
                ' workbook part.
                pkg.CreateRelationship(wb.Uri, TargetMode.Internal, NsRel & "/officeDocument", "rId1")
                Dim ws = pkg.CreatePart(New Uri("/xl/worksheets/sheet1.xml", UriKind.Relative), "application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml")
                wb.GetRelationships()
                ' The id rId1 does not clash with the package's rId1 because it belongs to the
                ' workbook part's own relationship set. The relative Uri resolves against
                ' /xl/workbook.xml to the worksheet part created above.
                wb.CreateRelationship(New Uri("worksheets/sheet1.xml", UriKind.Relative), TargetMode.Internal, NsRel & "/worksheet", "rId1")

                Using w = XmlWriter.Create(wb.GetStream(FileMode.Create, FileAccess.Write))
                    w.WriteStartElement("workbook", NsMain)
                    w.WriteAttributeString("xmlns", "r", Nothing, NsRel)
                    w.WriteStartElement("sheets", NsMain)
                    w.WriteStartElement("sheet", NsMain)
                    w.WriteAttributeString("name", "Report")
                    w.WriteAttributeString("sheetId", "1")
                    ' Writes r:id in the relationships namespace, whose prefix is declared on the
                    ' workbook element. The value must equal the id of the workbook-to-worksheet
                    ' relationship.
                    w.WriteAttributeString("id", NsRel, "rId1")
                    ' These close sheet, sheets and workbook in that order.
                    w.WriteEndElement() : w.WriteEndElement() : w.WriteEndElement()
                End Using

                Using w = XmlWriter.Create(ws.GetStream(FileMode.Create, FileAccess.Write))
                    w.WriteStartElement("worksheet", NsMain)
                    w.WriteStartElement("sheetData", NsMain)
                    For i = 0 To lines.Count - 1
                        w.WriteStartElement("row", NsMain)
                        ' Row references are 1-based, while the list index is 0-based.
                        w.WriteAttributeString("r", CStr(i + 1))
                        For j = 0 To lines(i).Length - 1
                            Dim v = lines(i)(j)
                            ' Null cells are left out entirely. The next cell still takes its
                            ' reference from j, so it keeps its own column letter.
                            If v Is Nothing OrElse IsDBNull(v) Then Continue For
                            w.WriteStartElement("c", NsMain)
                            w.WriteAttributeString("r", ColumnName(j) & CStr(i + 1))
                            Select Case Convert.GetTypeCode(v)
                                ' In TypeCode order this range is SByte through Decimal: all
                                ' integer types, Single, Double and Decimal. Boolean, Char,
                                ' DateTime and String fall to Case Else. The invariant culture
                                ' always gives "." as the decimal separator, so 1234.5 is written
                                ' as 1234.5.
                                Case TypeCode.SByte To TypeCode.Decimal
                                    w.WriteElementString("v", NsMain, Convert.ToString(v, CultureInfo.InvariantCulture))
                                Case Else
                                    w.WriteAttributeString("t", "inlineStr")
                                    w.WriteStartElement("is", NsMain)
                                    w.WriteStartElement("t", NsMain)
                                    ' Without xml:space="preserve", leading and trailing spaces of
                                    ' the text could be dropped by a reader.
                                    w.WriteAttributeString("xml", "space", Nothing, "preserve")
                                    ' This uses Convert.ToString without a culture, so DateTime
                                    ' and other non-numeric values appear as the current culture
                                    ' formats them.
                                    w.WriteString(Convert.ToString(v))
                                    w.WriteEndElement() : w.WriteEndElement()
                            End Select
                            w.WriteEndElement()
                        Next
                        w.WriteEndElement()
                    Next
                    ' These close sheetData and worksheet.
                    w.WriteEndElement() : w.WriteEndElement()
                End Using
            End Using
        End Sub

        ''' <summary>0 → A, 25 → Z, 26 → AA.</summary>
        Private Shared Function ColumnName(ByVal index As Integer) As String
            Dim s = ""
            ' Adding 1 here and subtracting 1 at the top of each pass gives bijective base 26,
            ' which has no zero digit. For 27: index becomes 28, then 27; 27 Mod 26 = 1 gives "B",
            ' and 27 \ 26 = 1. On the next pass 1 becomes 0, giving "A", so the result is "AB".
            index += 1
            Do While index > 0
                index -= 1
                s = ChrW(65 + index Mod 26) & s
                index \= 26
            Loop
            Return s
        End Function
    End Class
End Namespace
