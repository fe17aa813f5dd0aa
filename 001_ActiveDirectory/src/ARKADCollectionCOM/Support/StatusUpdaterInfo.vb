' Describes one status-dialog run for StatusUpdater and StatusDialogInitializer. It holds the data
' collector object, the callback name and its arguments, the dialog type, whether a cancel button
' is shown, whether the dialog is modeless, and the default texts.
Namespace ARKADCollectionCOM.Support
	Public Class StatusUpdaterInfo
		Private objObject As Object
		Public Property DataCollectorObject() As Object
			Get
				Return objObject
			End Get
			Set(ByVal value As Object)
				objObject = value
			End Set
		End Property

		Private strCallBackProcedureName As String
		Public Property CallBackProcedureName() As String
			Get
				Return strCallBackProcedureName
			End Get
			Set(ByVal value As String)
				strCallBackProcedureName = value
			End Set
		End Property

		Private objType As Common.StatusUpdaterTypeEnum
		''' <summary>
		''' Selects the layout in StatusDialogInitializer: a marquee bar, or no bar at all for
		''' ShowNormalWithPercantage.
		''' </summary>
		Public Property StatusUpdaterType() As Common.StatusUpdaterTypeEnum
			Get
				Return objType
			End Get
			Set(ByVal value As Common.StatusUpdaterTypeEnum)
				objType = value
			End Set
		End Property

		Private blnIsCancelButtonNeeded As Boolean
		''' <summary>
		''' When False, StatusDialogInitializer shrinks the form and disposes its cancel button.
		''' </summary>
		Public Property IsCancelButtonNeeded() As Boolean
			Get
				Return blnIsCancelButtonNeeded
			End Get
			Set(ByVal value As Boolean)
				blnIsCancelButtonNeeded = value
			End Set
		End Property

		Private blnISSynchronousMode As Boolean
		''' <summary>
		''' When True, StatusUpdater.ShowDialog shows the form modeless and returns; when False, it
		''' shows the form modally.
		''' </summary>
		Public Property ISSynchronousMode() As Boolean
			Get
				Return blnISSynchronousMode
			End Get
			Set(ByVal value As Boolean)
				blnISSynchronousMode = value
			End Set
		End Property
		Private objArgs() As Object
		Public Property ArgParams() As Object()
			Get
				Return objArgs
			End Get
			Set(ByVal value As Object())
				objArgs = value
			End Set
		End Property
		Private strDefaultOverAllDescription As String
		''' <summary>
		''' Null or empty falls back to "Initializing ..." in StatusDialogInitializer, and
		''' DefaultCurrentDescription likewise falls back to "Please wait ...".
		''' </summary>
		Public Property DefaultOverAllDescription() As String
			Get
				Return strDefaultOverAllDescription
			End Get
			Set(ByVal value As String)
				strDefaultOverAllDescription = value
			End Set
		End Property
		Private strDefaultCurrentDescription As String
		Public Property DefaultCurrentDescription() As String
			Get
				Return strDefaultCurrentDescription
			End Get
			Set(ByVal value As String)
				strDefaultCurrentDescription = value
			End Set
		End Property
	End Class
End Namespace
