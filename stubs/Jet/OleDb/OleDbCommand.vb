' Stand-in for System.Data.OleDb.OleDbCommand, OleDbParameter(Collection) and OleDbDataReader with
' the Jet 4.0 provider: Jet SQL with positional ? parameters, run through Jet.JetDatabase.
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        ''' <summary>
        ''' Stored but never read: every command runs its text as SQL, unlike OleDbCommand, which
        ''' treats StoredProcedure and TableDirect differently.
        ''' </summary>
        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Function ExecuteNonQuery() As Integer
            ' With no Connection set this throws NullReferenceException, where OleDbCommand throws
            ' InvalidOperationException.
            Return Connection.Database.ExecuteNonQuery(CommandText, Parameters.Values())
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Connection.Database.ExecuteReader(CommandText, Parameters.Values()))
        End Function

        ''' <summary>The translated SQLite command with the parameter values bound in order.</summary>
        Friend Function ToDbCommand() As DbCommand
            Return Connection.Database.CreateCommand(CommandText, Parameters.Values())
        End Function
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    ''' <summary>Jet binds parameters by position: the names are labels only.</summary>
    Public Class OleDbParameterCollection
        Private ReadOnly _items As New List(Of OleDbParameter)

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function AddWithValue(parameterName As String, value As Object) As OleDbParameter
            Dim p As New OleDbParameter() With {.ParameterName = parameterName, .Value = value}
            _items.Add(p)
            Return p
        End Function

        Friend Function Values() As List(Of Object)
            Return _items.Select(Function(p) p.Value).ToList()
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly _reader As DbDataReader

        Friend Sub New(reader As DbDataReader)
            _reader = reader
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _reader.FieldCount
            End Get
        End Property
    End Class
End Namespace
