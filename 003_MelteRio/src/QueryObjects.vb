Imports System.Xml.Serialization

''' <summary>
''' Types used for All Audit Query objects
''' </summary>
Public Class ActorProperty
    Public Property Id As String
    Public Property Type As String
End Class

Public Class AuditEvents
    ''' <summary>
    ''' For serialization and storing values
    ''' </summary>
    Public Property EventName As String

End Class
Public Class AuditEventDetails
    ''' <summary>
    ''' Names for EventIDs
    ''' </summary>
    Public Property eventDetails As List(Of AuditEvents)
End Class

''' <summary>
''' XML shape is Events, then Mappings, then Event, then EventName.
''' </summary>
<XmlRoot("Events")>
Public Class AuditEventsList
    ''' <summary>
    ''' HardCoded AuditEventIDs
    ''' </summary>
    <XmlArray("Mappings")>
    <XmlArrayItem("Event", GetType(AuditEvents))>
    Public eventDetails As List(Of AuditEvents)

    ''' <summary>
    ''' Starts with an empty list, so a file without Mappings still yields a usable list.
    ''' </summary>
    Public Sub New()
        eventDetails = New List(Of AuditEvents)
    End Sub
End Class
