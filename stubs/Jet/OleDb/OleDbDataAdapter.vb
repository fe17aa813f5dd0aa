' Stand-in for System.Data.OleDb.OleDbDataAdapter and OleDbCommandBuilder with the Jet 4.0
' provider: Fill and Update run on a SQLite data adapter over the translated SELECT; the command
' builder derives INSERT/UPDATE/DELETE from that SELECT.
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private _inner As DbDataAdapter

        Public Sub New()
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Sub New(selectCommandText As String, selectConnectionString As String)
            SelectCommand = New OleDbCommand(selectCommandText, New OleDbConnection(selectConnectionString))
        End Sub

        Public Property SelectCommand As OleDbCommand

        ''' <summary>The SQLite adapter, its SELECT brought up to date with SelectCommand.</summary>
        Friend Function Inner() As DbDataAdapter
            ' Without a SelectCommand this line throws NullReferenceException, where the real Fill
            ' or Update throws InvalidOperationException.
            Dim command = SelectCommand.ToDbCommand()
            If _inner Is Nothing Then
                _inner = SelectCommand.Connection.Database.CreateDataAdapter(command)
            Else
                DirectCast(_inner, IDbDataAdapter).SelectCommand = command
            End If
            Return _inner
        End Function

        Public Function Fill(dataTable As DataTable) As Integer
            Return Inner().Fill(dataTable)
        End Function

        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Return Inner().Fill(dataSet, srcTable)
        End Function

        Public Function Update(dataTable As DataTable) As Integer
            Return Inner().Update(dataTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _inner IsNot Nothing Then _inner.Dispose()
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Private ReadOnly _inner As DbCommandBuilder

        ''' <summary>
        ''' Only the quote characters are exposed here; System.Data's builder also offers
        ''' GetInsertCommand, GetUpdateCommand and GetDeleteCommand.
        ''' </summary>
        Public Sub New(adapter As OleDbDataAdapter)
            _inner = Global.Jet.JetDatabase.CreateCommandBuilder(adapter.Inner())
        End Sub

        Public Property QuotePrefix As String
            Get
                Return _inner.QuotePrefix
            End Get
            Set(value As String)
                _inner.QuotePrefix = value
            End Set
        End Property

        Public Property QuoteSuffix As String
            Get
                Return _inner.QuoteSuffix
            End Get
            Set(value As String)
                _inner.QuoteSuffix = value
            End Set
        End Property
    End Class
End Namespace
