Namespace Pelvera.ReportServices
    ''' <summary>
    ''' Common part of the report writers: StartReportProcessing begins a report,
    ''' AppendDataFromDataTable adds rows (the first table gives the column names), and
    ''' EndReportProcessing writes InputFileName in the writer's format: the product line,
    ''' the header pairs, the column names and the rows.
    ''' </summary>
    Public MustInherit Class CustomExport
        Public Property Productname As String = ""
        Public Property productVersion As String = ""
        Public Property InputFileName As String = ""
        Public Property Reportname As String = ""
        Public Property IsEval As Boolean

        Protected ReadOnly Header As New List(Of KeyValuePair(Of String, String))
        Protected Columns As String()
        Protected ReadOnly Rows As New List(Of Object())

        Public Sub AddReportHeader(ByVal name As String, ByVal value As String)
            Header.Add(New KeyValuePair(Of String, String)(name, value))
        End Sub

        Public Sub StartReportProcessing()
            Columns = Nothing
            Rows.Clear()
        End Sub

        ''' <summary>Adds the table's rows; with IsEval on, none past mGlob.EVAL_RECORD_COUNT (unless it is -1).</summary>
        Public Sub AppendDataFromDataTable(ByVal dt As DataTable)
            If Columns Is Nothing Then Columns = dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray()
            For Each r As DataRow In dt.Rows
                If IsEval AndAlso mGlob.EVAL_RECORD_COUNT >= 0 AndAlso mGlob.EvalCounter >= mGlob.EVAL_RECORD_COUNT Then Exit For
                Rows.Add(r.ItemArray)
                mGlob.EvalCounter += 1
            Next
        End Sub

        ''' <summary>Writes the file. The callers pass ""; the argument is not used.</summary>
        Public Sub EndReportProcessing(ByVal unused As String)
            WriteFile()
        End Sub

        Protected MustOverride Sub WriteFile()

        Protected ReadOnly Property ProductLine As String
            Get
                Return (Productname & " " & productVersion).Trim()
            End Get
        End Property

        ''' <summary>The product line, then one {name, value} line per header.</summary>
        Protected Function HeaderLines() As List(Of String())
            Dim lines As New List(Of String()) From {New String() {ProductLine}}
            lines.AddRange(Header.Select(Function(h) New String() {h.Key, h.Value}))
            Return lines
        End Function
    End Class
End Namespace
