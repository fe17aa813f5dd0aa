' Stand-in for System.Data.OleDb.OleDbConnection with the Jet 4.0 provider (Mono throws
' NotImplementedException for OleDb): the members the parts call, on a Jet.JetDatabase (SQLite
' file). Linked into each part that uses OleDb, so it wins over System.Data's type there.
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbConnection
        Implements IDisposable

        Private _database As Global.Jet.JetDatabase
        Private _connectionString As String = ""

        Public Sub New()
        End Sub

        ''' <summary>"Provider=Microsoft.Jet.OLEDB.4.0;Data Source=&lt;file&gt;".</summary>
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = value
                ' Setting the string here just drops any database already made; System.Data's
                ' OleDbConnection instead throws InvalidOperationException when the string is
                ' changed while the connection is open.
                _database = Nothing
            End Set
        End Property

        Friend ReadOnly Property Database As Global.Jet.JetDatabase
            Get
                If _database Is Nothing Then _database = New Global.Jet.JetDatabase(_connectionString)
                Return _database
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                If _database Is Nothing Then Return ConnectionState.Closed
                Return _database.Connection.State
            End Get
        End Property

        Public Sub Open()
            Database.Open()
        End Sub

        Public Sub Close()
            If _database IsNot Nothing Then _database.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _database IsNot Nothing Then _database.Dispose()
        End Sub

        ''' <summary>
        ''' OleDbSchemaGuid.Tables only: TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE rows,
        ''' restricted by the third (name) and fourth (type, e.g. "TABLE") restriction values.
        ''' </summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            ' Only the Tables schema is served, in four columns; OleDb's own method accepts other
            ' schema GUIDs and adds columns such as TABLE_GUID and DESCRIPTION.
            If schema <> OleDbSchemaGuid.Tables Then Throw New ArgumentException("Only OleDbSchemaGuid.Tables is supported for Jet.")
            Dim table As New DataTable("Tables")
            table.Columns.Add("TABLE_CATALOG", GetType(String))
            table.Columns.Add("TABLE_SCHEMA", GetType(String))
            table.Columns.Add("TABLE_NAME", GetType(String))
            table.Columns.Add("TABLE_TYPE", GetType(String))
            Dim name = If(restrictions IsNot Nothing AndAlso restrictions.Length > 2, restrictions(2), Nothing)
            Dim type = If(restrictions IsNot Nothing AndAlso restrictions.Length > 3, restrictions(3), Nothing)
            For Each t In Database.GetTables()
                If name IsNot Nothing AndAlso Not String.Equals(CStr(name), t.Key, StringComparison.OrdinalIgnoreCase) Then Continue For
                If type IsNot Nothing AndAlso Not String.Equals(CStr(type), t.Value, StringComparison.OrdinalIgnoreCase) Then Continue For
                table.Rows.Add(DBNull.Value, DBNull.Value, t.Key, t.Value)
            Next
            Return table
        End Function
    End Class

    Public NotInheritable Class OleDbSchemaGuid
        Private Sub New()
        End Sub
        ''' <summary>DBSCHEMA_TABLES.</summary>
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
    End Class
End Namespace
