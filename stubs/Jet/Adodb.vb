' Stand-in for the COM ADODB library (Microsoft ActiveX Data Objects) over the Jet 4.0 provider:
' the Connection, Recordset and Command members the parts call, on a JetDatabase (SQLite file).
' A connection whose Provider is ADsDSOObject (ADO over LDAP) hands its commands to the directory
' stand-in's ADsDSOObject.Execute instead.
' CreateObject("ADODB.Connection") etc. find these classes by their ProgId. Failures are raised
' as COMException, as ADO raises them.
Imports System.Runtime.InteropServices
Imports Jet

Namespace ADODB

    ''' <summary>
    ''' Imitates ADO's Connection, Recordset and Command over a JetDatabase, or over
    ''' ADsDSOObject.Execute when the connection's Provider is ADsDSOObject. A Recordset copies all
    ''' its rows into memory when loaded. Only a record begun with AddNew can be written, and Update
    ''' inserts it into the query's first table.
    ''' </summary>
    Public Enum CursorTypeEnum
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockPessimistic = 2
    End Enum

    Public Enum CursorLocationEnum
        adUseServer = 2
    End Enum

    Public Enum ExecuteOptionEnum
        adAsyncExecute = &H10
        adExecuteNoRecords = &H80
    End Enum

    Public Enum DataTypeEnum
        adLongVarWChar = 203
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Friend Module AdoErrors
        Friend Function AdoError(ex As Exception) As COMException
            If TypeOf ex Is COMException Then Return DirectCast(ex, COMException)
            Return New COMException(ex.Message, ex)
        End Function
    End Module

    <ProgId("ADODB.Connection")>
    Public Class Connection

        Friend Database As JetDatabase
        Private _directory As Boolean

        Public Property Provider As String

        ''' <summary>Provider properties; the ADsDSOObject provider reads "User ID" and "Password".</summary>
        Public ReadOnly Property Properties As New Hashtable(StringComparer.OrdinalIgnoreCase)

        ''' <summary>1 (adStateOpen) while open, else 0.</summary>
        Public ReadOnly Property State As Integer
            Get
                Return If(_directory OrElse (Database IsNot Nothing AndAlso Database.Connection.State = ConnectionState.Open), 1, 0)
            End Get
        End Property

        ''' <summary>Errors of the last Execute.</summary>
        Public ReadOnly Property Errors As New Errors

        ''' <summary>Opens a Jet connection string or, with Provider set, a bare database path.</summary>
        Public Sub Open(ConnectionString As String)
            _directory = String.Equals(Provider, "ADsDSOObject", StringComparison.OrdinalIgnoreCase)
            If _directory Then Return
            Try
                Database = New JetDatabase(ConnectionString)
                Database.Open()
            Catch ex As Exception
                Database = Nothing
                Throw AdoError(ex)
            End Try
        End Sub

        Public Sub Close()
            If Database IsNot Nothing Then Database.Close()
            Database = Nothing
            _directory = False
        End Sub

        ''' <summary>
        ''' Runs the statement. A query gives an open Recordset of its rows; any other statement a
        ''' closed one. adAsyncExecute runs at once too; its failure is left in Errors, not raised.
        ''' </summary>
        Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1) As Recordset
            Return Run(CommandText, Nothing, RecordsAffected, Options)
        End Function

        Friend Function Run(sql As String, values As IEnumerable(Of Object), ByRef recordsAffected As Object, options As Integer, Optional pageSize As Integer = 0) As Recordset
            Errors.Clear()
            Try
                If _directory Then
                    Dim found As New Recordset()
                    found.Load(ActiveDs.ADsDSOObject.Execute(sql, CStr(Properties("User ID")), CStr(Properties("Password")), pageSize))
                    Return found
                End If
                If Database Is Nothing Then Throw New InvalidOperationException("The connection is closed.")
                Dim noRecords = options <> -1 AndAlso (options And ExecuteOptionEnum.adExecuteNoRecords) <> 0
                Dim selectSql As String = Nothing, target As String = Nothing, inFile As String = Nothing
                If noRecords OrElse JetSql.ParseSelectInto(sql, selectSql, target, inFile) Then
                    recordsAffected = Database.ExecuteNonQuery(sql, values)
                    Return New Recordset()
                End If
                Dim rs As New Recordset()
                rs.Load(Me, sql, values)
                recordsAffected = rs.RecordsAffected
                Return rs
            Catch ex As Exception
                Dim failure = AdoError(ex)
                Errors.Add(New [Error](failure.ErrorCode, failure.Message))
                If options <> -1 AndAlso (options And ExecuteOptionEnum.adAsyncExecute) <> 0 Then Return Nothing
                Throw failure
            End Try
        End Function
    End Class

    Public Class [Error]
        Public ReadOnly Property Number As Integer
        Public ReadOnly Property Description As String
        Friend Sub New(number As Integer, description As String)
            Me.Number = number
            Me.Description = description
        End Sub
    End Class

    Public Class Errors
        Inherits System.Collections.ObjectModel.Collection(Of [Error])
    End Class

    <ProgId("ADODB.Recordset")>
    Public Class Recordset

        Private _connection As Connection
        Private _table As String
        Private _names As New List(Of String)
        Private _types As New List(Of Type)
        Private _rows As New List(Of Object())
        Private _position As Integer
        Private _newRow As Object()
        Private _assigned As Boolean()
        Private _open As Boolean
        Friend RecordsAffected As Integer

        Public Property ActiveConnection As Object
        ''' <summary>
        ''' These are stored but never read here, while ADO uses them to choose cursor and locking;
        ''' every recordset here is an in-memory copy.
        ''' </summary>
        Public Property CursorType As Integer
        Public Property LockType As Integer
        Public Property CursorLocation As Integer

        ''' <summary>1 (adStateOpen) while open, else 0.</summary>
        Public ReadOnly Property State As Integer
            Get
                Return If(_open, 1, 0)
            End Get
        End Property

        ''' <summary>
        ''' Source is SQL or a Command (whose connection and parameters are used); without a
        ''' connection argument the ActiveConnection property is used. All rows are read at once.
        ''' </summary>
        Public Sub Open(Source As Object, Optional ActiveConnection As Object = Nothing, Optional CursorType As Integer = -1, Optional LockType As Integer = -1, Optional Options As Integer = -1)
            Try
                Dim sql As String
                Dim values As IEnumerable(Of Object) = Nothing
                ' Only a Connection object is accepted, while ADO also opens a connection string
                ' given here. The CursorType, LockType and Options arguments are ignored.
                Dim conn = TryCast(ActiveConnection, Connection)
                Dim cmd = TryCast(Source, Command)
                If cmd IsNot Nothing Then
                    sql = cmd.CommandText
                    values = cmd.Parameters.Values()
                    If conn Is Nothing Then conn = TryCast(cmd.ActiveConnection, Connection)
                Else
                    sql = CStr(Source)
                End If
                If conn Is Nothing Then conn = TryCast(Me.ActiveConnection, Connection)
                If conn Is Nothing OrElse conn.Database Is Nothing Then Throw New InvalidOperationException("The recordset has no open connection.")
                Me.ActiveConnection = conn
                Load(conn, sql, values)
            Catch ex As Exception
                Throw AdoError(ex)
            End Try
        End Sub

        Friend Sub Load(conn As Connection, sql As String, values As IEnumerable(Of Object))
            _connection = conn
            _table = JetSql.FirstTableOf(sql)
            _names.Clear()
            _types.Clear()
            _rows.Clear()
            Using reader = conn.Database.ExecuteReader(sql, values)
                For i = 0 To reader.FieldCount - 1
                    _names.Add(reader.GetName(i))
                    _types.Add(reader.GetFieldType(i))
                Next
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    _rows.Add(row)
                End While
                RecordsAffected = reader.RecordsAffected
                _open = reader.FieldCount > 0
            End Using
            _position = 0
        End Sub

        ''' <summary>The rows of a directory query (ADsDSOObject provider); read only.</summary>
        Friend Sub Load(table As DataTable)
            _names.Clear()
            _types.Clear()
            _rows.Clear()
            For Each column As DataColumn In table.Columns
                _names.Add(column.ColumnName)
                _types.Add(column.DataType)
            Next
            For Each row As DataRow In table.Rows
                _rows.Add(row.ItemArray)
            Next
            _open = True
            _position = 0
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return _newRow Is Nothing AndAlso _position >= _rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                ' This is always the number of rows read, unlike ADO, which gives -1 when the
                ' cursor cannot count its rows.
                Return _rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        ''' <summary>rs("name") / rs(ordinal): the field; rs("name") = value sets its value.</summary>
        Default Public Property Item(Index As Object) As Object
            Get
                Return New Field(Me, Ordinal(Index))
            End Get
            Set(value As Object)
                SetValue(Ordinal(Index), value)
            End Set
        End Property

        Friend Function Ordinal(index As Object) As Integer
            If TypeOf index Is String Then
                For i = 0 To _names.Count - 1
                    If String.Equals(_names(i), CStr(index), StringComparison.OrdinalIgnoreCase) Then Return i
                Next
            ElseIf IsNumeric(index) AndAlso CInt(index) >= 0 AndAlso CInt(index) < _names.Count Then
                Return CInt(index)
            End If
            Throw New COMException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(index))
        End Function

        Friend Function GetValue(ordinal As Integer) As Object
            If _newRow IsNot Nothing Then Return _newRow(ordinal)
            If _position >= _rows.Count Then Throw New COMException("Either BOF or EOF is True, or the current record has been deleted.")
            Return _rows(_position)(ordinal)
        End Function

        Friend Sub SetValue(ordinal As Integer, value As Object)
            ' Unlike ADO, this stub cannot edit the current record through an updatable cursor.
            If _newRow Is Nothing Then Throw New COMException("Only a record added with AddNew can be changed here.")
            _newRow(ordinal) = If(value, DBNull.Value)
            _assigned(ordinal) = True
        End Sub

        Public Sub AddNew()
            _newRow = New Object(_names.Count - 1) {}
            For i = 0 To _newRow.Length - 1
                _newRow(i) = DBNull.Value
            Next
            _assigned = New Boolean(_names.Count - 1) {}
        End Sub

        ''' <summary>Inserts the record begun with AddNew; each value is stored as its column's type.</summary>
        Public Sub Update()
            If _newRow Is Nothing Then Exit Sub
            Try
                Dim columns As New List(Of String)
                Dim values As New List(Of Object)
                For i = 0 To _names.Count - 1
                    If Not _assigned(i) Then Continue For
                    Dim v = _newRow(i)
                    If Not IsDBNull(v) AndAlso TypeOf v Is IConvertible AndAlso v.GetType() IsNot _types(i) Then
                        v = Convert.ChangeType(v, _types(i), Globalization.CultureInfo.CurrentCulture)
                        _newRow(i) = v
                    End If
                    columns.Add("[" & _names(i) & "]")
                    values.Add(v)
                Next
                Dim sql = "INSERT INTO [" & _table & "] " &
                          If(columns.Count = 0, "DEFAULT VALUES", "(" & String.Join(", ", columns) & ") VALUES (" & String.Join(", ", Enumerable.Repeat("?", columns.Count)) & ")")
                _connection.Database.ExecuteNonQuery(sql, values)
                _rows.Add(_newRow)
                _position = _rows.Count - 1
                _newRow = Nothing
            Catch ex As Exception
                Throw AdoError(ex)
            End Try
        End Sub

        Public Sub CancelUpdate()
            _newRow = Nothing
        End Sub

        Public Sub MoveNext()
            ' At EOF this stub stays put silently, where ADO raises an error.
            If _position < _rows.Count Then _position += 1
        End Sub

        Public Sub Close()
            _open = False
            _rows.Clear()
            _newRow = Nothing
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly _recordset As Recordset
        Friend Sub New(recordset As Recordset)
            _recordset = recordset
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Return New Field(_recordset, _recordset.Ordinal(Index))
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly _recordset As Recordset
        Private ReadOnly _ordinal As Integer
        Friend Sub New(recordset As Recordset, ordinal As Integer)
            _recordset = recordset
            _ordinal = ordinal
        End Sub

        Public Property Value As Object
            Get
                Return _recordset.GetValue(_ordinal)
            End Get
            Set(value As Object)
                _recordset.SetValue(_ordinal, value)
            End Set
        End Property
    End Class

    <ProgId("ADODB.Command")>
    Public Class Command
        Public Property ActiveConnection As Object
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New Parameters
        ''' <summary>Provider properties; the ADsDSOObject provider reads "Page Size".</summary>
        Public ReadOnly Property Properties As New Hashtable(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Only Value is kept here, while ADO keeps the name, type, direction and size too.
        ''' </summary>
        Public Function CreateParameter(Optional Name As String = "", Optional Type As Integer = 0, Optional Direction As Integer = 1, Optional Size As Integer = 0, Optional Value As Object = Nothing) As Parameter
            Return New Parameter() With {.Value = Value}
        End Function

        ''' <summary>Runs CommandText on ActiveConnection with the appended parameters as its ? values.</summary>
        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional Options As Integer = -1) As Recordset
            Dim conn = TryCast(ActiveConnection, Connection)
            If conn Is Nothing Then Throw New COMException("The command has no connection.")
            ' The Parameters argument is ignored here, though ADO would take its array in place of
            ' the appended parameters.
            Return conn.Run(CommandText, Me.Parameters.Values(), RecordsAffected, Options, CInt(If(Properties("Page Size"), 0)))
        End Function
    End Class

    Public Class Parameter
        Public Property Value As Object
    End Class

    Public Class Parameters
        Private ReadOnly _items As New List(Of Parameter)

        Public Sub Append(Item As Object)
            _items.Add(DirectCast(Item, Parameter))
        End Sub

        Friend Function Values() As List(Of Object)
            Return _items.Select(Function(p) p.Value).ToList()
        End Function
    End Class
End Namespace
