' Stand-in for a Jet 4.0 database file (.mdb, .ark, .src): the file is a SQLite database, opened
' through Mono.Data.Sqlite. Shared by the ADODB/ADOX classes here and the System.Data.OleDb
' stand-in (OleDb/), so its public surface uses System.Data.Common types only.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Jet

    Public NotInheritable Class JetDatabase
        Implements IDisposable

        Private ReadOnly _connection As SqliteConnection

        ''' <summary>The database file named by a Jet connection string or a bare path.</summary>
        Public ReadOnly Property FilePath As String

        ''' <summary>The SQLite connection (closed until Open).</summary>
        Public ReadOnly Property Connection As DbConnection
            Get
                Return _connection
            End Get
        End Property

        ''' <summary>
        ''' Takes "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=&lt;file&gt;" (keys in any case, blanks
        ''' around '=' allowed) or a bare file path. The file is not opened yet.
        ''' </summary>
        Public Sub New(connectionString As String)
            FilePath = DataSourceOf(connectionString)
            Dim builder As New SqliteConnectionStringBuilder()
            builder.DataSource = FilePath
            ' Jet opens only an existing database; SQLite would make an empty one.
            builder.FailIfMissing = True
            _connection = New SqliteConnection(builder.ConnectionString)
        End Sub

        Public Shared Function DataSourceOf(connectionString As String) As String
            If connectionString Is Nothing OrElse Not connectionString.Contains("=") Then Return If(connectionString, "").Trim()
            For Each part In connectionString.Split(";"c)
                Dim eq = part.IndexOf("="c)
                If eq > 0 AndAlso String.Equals(part.Substring(0, eq).Trim(), "Data Source", StringComparison.OrdinalIgnoreCase) Then
                    Return part.Substring(eq + 1).Trim()
                End If
            Next
            Throw New ArgumentException("The connection string names no Data Source: " & connectionString)
        End Function

        ''' <summary>Makes a new, empty database file; Jet refuses when the file exists.</summary>
        Public Shared Sub Create(connectionString As String)
            Dim path = DataSourceOf(connectionString)
            If File.Exists(path) Then Throw New IOException("Database already exists: " & path)
            SqliteConnection.CreateFile(path)
        End Sub

        Public Sub Open()
            _connection.Open()
        End Sub

        Public Sub Close()
            _connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _connection.Dispose()
        End Sub

        ''' <summary>A command holding the translated SQL and the values of its ? markers, in order.</summary>
        Public Function CreateCommand(jetSql As String, values As IEnumerable(Of Object)) As DbCommand
            Return NewCommand(Global.Jet.JetSql.Translate(jetSql), values)
        End Function

        Private Function NewCommand(sqliteSql As String, values As IEnumerable(Of Object)) As SqliteCommand
            Dim cmd As New SqliteCommand(sqliteSql, _connection)
            If values IsNot Nothing Then
                For Each v In values
                    cmd.Parameters.Add(New SqliteParameter() With {.Value = If(v, DBNull.Value)})
                Next
            End If
            Return cmd
        End Function

        Public Function ExecuteReader(jetSql As String, values As IEnumerable(Of Object)) As DbDataReader
            Return CreateCommand(jetSql, values).ExecuteReader()
        End Function

        ''' <summary>Runs a statement that returns no rows, a Jet make-table query included.</summary>
        Public Function ExecuteNonQuery(jetSql As String, values As IEnumerable(Of Object)) As Integer
            Dim selectSql As String = Nothing, target As String = Nothing, inFile As String = Nothing
            If Global.Jet.JetSql.ParseSelectInto(jetSql, selectSql, target, inFile) Then
                Return SelectInto(selectSql, target, inFile, values)
            End If
            Using cmd = CreateCommand(jetSql, DatesOf(jetSql, values))
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' The values of an INSERT's ? markers, those that go into a Date column turned from text into
        ''' dates (current culture), as Jet converts them; SQLite would keep text that can't be read
        ''' back as a date.
        ''' </summary>
        Private Function DatesOf(jetSql As String, values As IEnumerable(Of Object)) As IEnumerable(Of Object)
            Dim insert = Regex.Match(jetSql, "^\s*INSERT\s+INTO\s+\[?([^\](]+?)\]?\s*\(([^)]*)\)\s*VALUES\s*\([\s?,]*\)\s*$", RegexOptions.IgnoreCase)
            If values Is Nothing OrElse Not insert.Success Then Return values
            Dim dateColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using cmd = NewCommand("PRAGMA table_info(""" & insert.Groups(1).Value.Trim() & """)", Nothing), reader = cmd.ExecuteReader()
                While reader.Read()
                    If reader.GetString(2).StartsWith("DATE", StringComparison.OrdinalIgnoreCase) Then dateColumns.Add(reader.GetString(1))
                End While
            End Using
            Dim columns = insert.Groups(2).Value.Split(","c).Select(Function(c) c.Trim().Trim("["c, "]"c).Trim()).ToList()
            Return values.Select(Function(v, i) If(TypeOf v Is String AndAlso i < columns.Count AndAlso dateColumns.Contains(columns(i)), Convert.ToDateTime(v, CultureInfo.CurrentCulture), v)).ToList()
        End Function

        ''' <summary>
        ''' SELECT ... INTO [t] [IN 'file'] FROM ...: a new table with the query's columns (and their
        ''' declared types), filled from the query. IN names another database file, attached for the
        ''' statement; a relative name is taken from this database's folder.
        ''' </summary>
        Private Function SelectInto(selectSql As String, target As String, inFile As String, values As IEnumerable(Of Object)) As Integer
            Dim table = "[" & target & "]"
            Dim attached = False
            If inFile IsNot Nothing Then
                Dim full = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(FilePath)), inFile))
                If full <> Path.GetFullPath(FilePath) Then
                    Using attach = NewCommand("ATTACH DATABASE ? AS jet_in", New Object() {full})
                        attach.ExecuteNonQuery()
                    End Using
                    attached = True
                    table = "jet_in." & table
                End If
            End If
            Try
                Dim columns As New List(Of String)
                Using cmd = NewCommand(selectSql, values), reader = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
                    For i = 0 To reader.FieldCount - 1
                        columns.Add("[" & reader.GetName(i) & "] " & reader.GetDataTypeName(i))
                    Next
                End Using
                Using create = NewCommand("CREATE TABLE " & table & " (" & String.Join(", ", columns) & ")", Nothing)
                    create.ExecuteNonQuery()
                End Using
                Using insert = NewCommand("INSERT INTO " & table & " " & selectSql, values)
                    Return insert.ExecuteNonQuery()
                End Using
            Finally
                If attached Then
                    Using detach = NewCommand("DETACH DATABASE jet_in", Nothing)
                        detach.ExecuteNonQuery()
                    End Using
                End If
            End Try
        End Function

        ''' <summary>Name and Jet type ("TABLE", "VIEW", "SYSTEM TABLE") of each table of the file.</summary>
        Public Function GetTables() As List(Of KeyValuePair(Of String, String))
            Dim tables As New List(Of KeyValuePair(Of String, String))
            Using cmd = NewCommand("SELECT name, type FROM sqlite_master WHERE type IN ('table', 'view') ORDER BY name", Nothing),
                  reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim name = reader.GetString(0)
                    Dim type = If(name.StartsWith("sqlite_", StringComparison.OrdinalIgnoreCase), "SYSTEM TABLE", reader.GetString(1).ToUpperInvariant())
                    tables.Add(New KeyValuePair(Of String, String)(name, type))
                End While
            End Using
            Return tables
        End Function

        ''' <summary>A data adapter whose SELECT is the given command (from CreateCommand).</summary>
        Public Function CreateDataAdapter(selectCommand As DbCommand) As DbDataAdapter
            Return New SqliteDataAdapter(DirectCast(selectCommand, SqliteCommand))
        End Function

        ''' <summary>A command builder that writes the INSERT/UPDATE/DELETE of the adapter.</summary>
        Public Shared Function CreateCommandBuilder(adapter As DbDataAdapter) As DbCommandBuilder
            Return New SqliteCommandBuilder(DirectCast(adapter, SqliteDataAdapter))
        End Function
    End Class
End Namespace
