''' <summary> propiedades de las reports efectuadas sobre un objeto</summary>
Public Class Reports


    ''' <summary>
    ''' Backing value for ObjectType; it stays Nothing until set, and the property stores any
    ''' string, Nothing or empty included, without checks.
    ''' </summary>
    Private _ObjectType As String
    Public Property ObjectType() As String
        Get
            Return _ObjectType
        End Get
        Set(ByVal value As String)
            _ObjectType = value
        End Set
    End Property


    ''' <summary>
    ''' Backing value for ObjectName, kept under the same rules as ObjectType.
    ''' </summary>
    Private _ObjectName As String
    Public Property ObjectName() As String
        Get
            Return _ObjectName
        End Get
        Set(ByVal value As String)
            _ObjectName = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the reports collection; it is Nothing until a caller assigns colObjectInstantReports,
    ''' so it should be read only after that.
    ''' </summary>
    Private _colObjectInstantReports As SingleObjectWholeReports
    ''' <summary> Colección todas las Reports efectuadas </summary>
    Public Property colObjectInstantReports() As SingleObjectWholeReports
        Get
            Return _colObjectInstantReports
        End Get
        Set(ByVal value As SingleObjectWholeReports)
            _colObjectInstantReports = value
        End Set
    End Property


End Class
