Imports System.IO
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO
Imports Pelvera.ReportServices

''' <summary>Pelvera.ReportServices writers, driven the way 006 TaskRunner.ExportTo* and 005 ExportToExcelFileNew drive them.</summary>
Public Class ReportServicesTests
    Implements IDisposable
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "rs-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    Private Shared Function Table(n As Integer) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("Operation", GetType(String))
        dt.Columns.Add("UserId", GetType(String))
        dt.Columns.Add("Count", GetType(Integer))
        For i = 1 To n
            dt.Rows.Add("Op """ & i & """, <x&y>", "user" & i & "@corp.test", i)
        Next
        Return dt
    End Function

    ' The callers' sequence (T:527-572): shared settings, properties, headers, unit rule, start/append/end.
    Private Shared Sub Export(rep As CustomExport, file As String, isEval As Boolean, units As String, dt As DataTable)
        mGlob.ErrLogFilePath = file
        mGlob.EvalCounter = 0
        rep.Productname = "ARK for Active Directory"
        rep.productVersion = "9.2.1"
        rep.InputFileName = file
        rep.Reportname = "Audit Reports"
        Dim total As Long = If(String.Equals(units, "Unlimited", StringComparison.InvariantCultureIgnoreCase), -1, CLng(units))
        rep.AddReportHeader("Report Name", "Audit Reports")
        rep.AddReportHeader("Source", "Azure AD Reports")
        rep.AddReportHeader("Date range", "Last 7 days (x)")
        rep.IsEval = isEval
        mGlob.LicenseType = mGlob.LicenseType
        If total = 0 Then
            rep.IsEval = False
            mGlob.EVAL_RECORD_COUNT = -1
        End If
        If isEval OrElse total <> 0 Then mGlob.EVAL_RECORD_COUNT = total
        rep.StartReportProcessing()
        rep.AppendDataFromDataTable(dt)
        rep.EndReportProcessing("")
    End Sub

    Friend Shared Function CsvRows(file As String) As List(Of String())
        Dim rows As New List(Of String())
        Using p As New TextFieldParser(file) With {.Delimiters = {","}, .HasFieldsEnclosedInQuotes = True}
            While Not p.EndOfData
                rows.Add(p.ReadFields())
            End While
        End Using
        Return rows
    End Function

    <Fact>
    Public Sub Html_HasHeaderAndRows()
        Dim file = Path.Combine(dir, "audit.HTML")
        Export(New CustomHTMLExport(), file, False, "Unlimited", Table(3))
        Dim doc As XDocument
        Using r = XmlReader.Create(file, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
            doc = XDocument.Load(r)
        End Using
        Assert.Equal("ARK for Active Directory 9.2.1", doc.Descendants("h3").Single().Value)
        Dim tables = doc.Descendants("table").ToList()
        Dim head = tables(0).Elements("tr").Select(Function(tr) tr.Elements().Select(Function(c) c.Value).ToArray()).ToList()
        Assert.Equal({"Report Name", "Audit Reports"}, head(0))
        Assert.Equal({"Source", "Azure AD Reports"}, head(1))
        Assert.Equal({"Date range", "Last 7 days (x)"}, head(2))
        Dim body = tables(1).Elements("tr").Select(Function(tr) tr.Elements().Select(Function(c) c.Value).ToArray()).ToList()
        Assert.Equal({"Operation", "UserId", "Count"}, body(0))
        Assert.Equal(4, body.Count)
        Assert.Equal({"Op ""3"", <x&y>", "user3@corp.test", "3"}, body(3))
    End Sub

    <Fact>
    Public Sub Csv_HasHeaderAndRows()
        Dim file = Path.Combine(dir, "audit.CSV")
        Export(New CustomCSVExport(), file, False, "0", Table(3))
        Dim rows = CsvRows(file)
        Assert.Equal({"ARK for Active Directory 9.2.1"}, rows(0))
        Assert.Equal({"Report Name", "Audit Reports"}, rows(1))
        Assert.Equal({"Source", "Azure AD Reports"}, rows(2))
        Assert.Equal({"Date range", "Last 7 days (x)"}, rows(3))
        Assert.Equal({"Operation", "UserId", "Count"}, rows(4)) ' the empty line is skipped by the parser
        Assert.Equal({"Op ""2"", <x&y>", "user2@corp.test", "2"}, rows(6))
        Assert.Equal(8, rows.Count)
    End Sub

    <Fact>
    Public Sub Xlsx_OpensWithHeaderAndRows()
        ' 005 ExportToExcelFileNew names the file <folder>\<report>.XLSX.
        Dim file = Path.Combine(dir, "Users.XLSX")
        Export(New CustomExcelExport(), file, False, "Unlimited", Table(2))
        ' Read the package back through WindowsBase (late bound: the test project doesn't reference it).
        Dim pkgType = Type.GetType("System.IO.Packaging.Package, WindowsBase, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35", True)
        Dim pkg As Object = pkgType.GetMethod("Open", {GetType(String), GetType(FileMode), GetType(FileAccess)}).Invoke(Nothing, {file, FileMode.Open, FileAccess.Read})
        Dim main As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim sheet As XDocument
        Try
            Dim wbRel As Object = Enumerable.Single(Of Object)(pkg.GetRelationships())
            Assert.Equal("/xl/workbook.xml", wbRel.TargetUri.ToString())
            Dim wb As Object = pkg.GetPart(wbRel.TargetUri)
            Assert.Equal("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml", wb.ContentType)
            Dim wbDoc = XDocument.Load(CType(wb.GetStream(), Stream))
            Assert.Equal("Report", wbDoc.Descendants(main + "sheet").Single().Attribute("name").Value)
            Dim wsRel As Object = Enumerable.Single(Of Object)(wb.GetRelationships())
            sheet = XDocument.Load(CType(pkg.GetPart(New Uri("/xl/" & wsRel.TargetUri.ToString(), UriKind.Relative)).GetStream(), Stream))
        Finally
            pkg.Close()
        End Try
        Dim rows = sheet.Descendants(main + "row").Select(Function(r) r.Elements(main + "c").Select(Function(c) c.Value).ToArray()).ToList()
        Assert.Equal({"ARK for Active Directory 9.2.1"}, rows(0))
        Assert.Equal({"Report Name", "Audit Reports"}, rows(1))
        Assert.Equal({"Date range", "Last 7 days (x)"}, rows(3))
        Assert.Empty(rows(4))
        Assert.Equal({"Operation", "UserId", "Count"}, rows(5))
        Assert.Equal({"Op ""2"", <x&y>", "user2@corp.test", "2"}, rows(7))
        Assert.Equal(8, rows.Count)
        Dim count = sheet.Descendants(main + "c").Single(Function(c) c.Attribute("r").Value = "C8")
        Assert.Null(count.Attribute("t")) ' numbers are number cells
    End Sub

    <Fact>
    Public Sub Eval_StopsAtUnitCount()
        ' Evaluation with 3 units: 3 of 10 rows. Not evaluation with 3 units, or evaluation with 0: all rows.
        Dim file = Path.Combine(dir, "eval.CSV")
        Export(New CustomCSVExport(), file, True, "3", Table(10))
        Assert.Equal(3, CsvRows(file).Count - 5)
        Assert.Equal(3L, mGlob.EvalCounter)
        Export(New CustomCSVExport(), file, False, "3", Table(10))
        Assert.Equal(10, CsvRows(file).Count - 5)
        Export(New CustomCSVExport(), file, True, "0", Table(10))
        Assert.Equal(10, CsvRows(file).Count - 5)
    End Sub
End Class
