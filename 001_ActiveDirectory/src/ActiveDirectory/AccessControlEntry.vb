' Holds one access-control entry as six independent strings, each stored in a private field and
' read or replaced through its own property with no validation or cross-checking.
Namespace ActiveDirectory
Friend Class AccessControlEntry
	Private m_ownerAccountName As String
	Private m_accountName As String
	Private m_aceType As String
	Private m_permission As String
    Private m_objectNameToWhichACEApplies As String
    Private m_inheritedAce As String

	''' <summary>
	''' This only calls the base constructor, so every field stays Nothing until its setter runs.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub
	Public Property OwnerAccountname() As String
		Get
			' In VB, assigning to the property name sets the getter's return value.
			OwnerAccountname = m_ownerAccountName
        End Get
		Set(ByVal Value As String)
			m_ownerAccountName = Value
        End Set
	End Property
	Public Property AccountName() As String
		Get
			AccountName = m_accountName
        End Get
		Set(ByVal Value As String)
			m_accountName = Value
        End Set
	End Property
	''' <summary>
	''' ACEType, Permission and InheritedAce are kept as free text, so any string, whether empty or
	''' Nothing, is stored as given.
	''' </summary>
	Public Property ACEType() As String
		Get
			ACEType = m_aceType
        End Get
		Set(ByVal Value As String)
			m_aceType = Value
        End Set
	End Property
	Public Property Permission() As String
		Get
			Permission = m_permission
        End Get
		Set(ByVal Value As String)
			m_permission = Value
        End Set
    End Property
    Public Property ObjectNameToWhichACEApplies() As String
        Get
            ObjectNameToWhichACEApplies = m_objectNameToWhichACEApplies
        End Get
        Set(ByVal Value As String)
            m_objectNameToWhichACEApplies = Value
        End Set
    End Property
    Public Property InheritedAce() As String
        Get
            InheritedAce = m_inheritedAce
        End Get
        Set(ByVal Value As String)
            m_inheritedAce = Value
        End Set
    End Property
End Class
End Namespace
