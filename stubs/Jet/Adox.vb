' Stand-in for the COM ADOX library (Microsoft ADO Ext. for DDL and Security) over Jet 4.0: the
' Catalog and Table members the parts call. CreateObject("ADOX.Catalog") finds these by ProgId.
Imports System.Runtime.InteropServices
Imports Jet

Namespace ADOX

    <ProgId("ADOX.Catalog")>
    Public Class Catalog

        ''' <summary>An open ADODB.Connection whose database Tables lists.</summary>
        Public Property ActiveConnection As Object

        ''' <summary>Makes a new, empty database file from a Jet connection string; ActiveConnection is then open on it.</summary>
        Public Sub Create(ConnectString As String)
            Try
                JetDatabase.Create(ConnectString)
                Dim conn As New ADODB.Connection()
                conn.Open(ConnectString)
                ActiveConnection = conn
            Catch ex As Exception
                Throw New COMException(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>The tables of the ActiveConnection's database.</summary>
        Public ReadOnly Property Tables As Tables
            Get
                Dim conn = TryCast(ActiveConnection, ADODB.Connection)
                If conn Is Nothing OrElse conn.Database Is Nothing Then Throw New COMException("Operation is not allowed when the object is closed.")
                Dim result As New Tables()
                For Each t In conn.Database.GetTables()
                    result.Add(New Table() With {.Name = t.Key, .Type = t.Value})
                Next
                Return result
            End Get
        End Property
    End Class

    <ProgId("ADOX.Table")>
    Public Class Table
        Public Property Name As String
        ''' <summary>"TABLE", "VIEW" or "SYSTEM TABLE".</summary>
        Public Property Type As String
    End Class

    Public Class Tables
        Inherits System.Collections.ObjectModel.Collection(Of Table)
    End Class
End Namespace
