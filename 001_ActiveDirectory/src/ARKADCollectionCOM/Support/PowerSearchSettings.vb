' Holds the settings of a permission search and report: connection details, report and search
' names, selected permissions and ACE types, the containers and objects to search, and account
' filters. SearchInfo, ContainerInfo, CategorizedPermissionClass, PermissonInfo and
' PermissonAssemblerInfo are the nested data these settings carry. The AccountsInfo and
' AccountsStatusFilters getters depend on AccountSelectionType, so set that property before
' reading them. EnumToString turns selection and filter values into display text.
Imports System.Collections.ObjectModel
Imports ARKADCollectionCOM.Support

Namespace ARKADCollectionCOM.Support
	Public Class PowerSearchSettings
		'connection info
		Public Property strUserName As String
		Public Property strPassWord As String
		Public Property CurrentConnectionID As String
		Public Property strDomainName As String
		Public Property strDCName As String
		Public Property DCInputOption As Short


		'general info
		Public Property ReportName As String
		Public Property IsDomainChanged As Boolean

		'permissions
		Public Property PermissionAssignmentType As Short
		''' <summary>
		''' Collection properties start as new empty instances, so they are only Nothing if a caller
		''' assigns Nothing.
		''' </summary>
		Public Property SelectedPermissionsInfo As New List(Of CategorizedPermissionClass)
		Public Property SelectedAceTypeInfo As New List(Of String)
		''' <summary>
		''' Starts as a new SearchInfo, so SearchInfoItems can be used without assigning it first.
		''' </summary>
		Private objSearchInfoItems As New SearchInfo
		Public Property SearchInfoItems As SearchInfo
			Get
				Return objSearchInfoItems
			End Get
			Set(ByVal value As SearchInfo)
				objSearchInfoItems = value
			End Set
		End Property
		Public Property PermissionInfo As New Dictionary(Of String, PermissonAssemblerInfo)
		Public Property SelectedPermissionType As String
		Public Property SearchName As String = String.Empty
		Public Property SearchDescription As String = String.Empty
		Public Property IsSave As Boolean = False
		Public Property IsPreviousConnectionConnect As Boolean
		Public Property IsPreviousConnectionPresent As Boolean
		Public Property IsExactMatchForPermissions As Boolean
		''' <summary>
		''' Backing field read by the AccountsInfo and AccountsStatusFilters getters.
		''' </summary>
		Private enmAccountSelectionType As Common.AccountsSelectionEnum
		Public Property AccountSelectionType As Common.AccountsSelectionEnum
			Get
				Return enmAccountSelectionType
			End Get
			Set(ByVal value As Common.AccountsSelectionEnum)
				enmAccountSelectionType = value
			End Set
		End Property
		Public Property IsDelegationTasksSelected As Boolean
		Public Property IsEditMode As Boolean
		Public Property ShowSpecific As Boolean
		Private dicAccountsInfo As New Dictionary(Of String, ContainerInfo)
		Public Property AccountsInfo As Dictionary(Of String, ContainerInfo)
			Get
				' Reading this property while the selection is anything other than
				' SpecificAccounts discards the stored dictionary for good. Switching back to
				' SpecificAccounts later returns Nothing until a new dictionary is assigned.
				If enmAccountSelectionType <> Common.AccountsSelectionEnum.SpecificAccounts Then
					dicAccountsInfo = Nothing
				End If
				Return dicAccountsInfo
			End Get
			Set(ByVal value As Dictionary(Of String, ContainerInfo))
				dicAccountsInfo = value
			End Set
		End Property

		Public Property CloseReason As Integer
		Public Property IncludeSID As Boolean
		Private enmWizardMode As Common.WizardEditModeEnum
		''' <summary>
		''' Exposes the WizardEditModeEnum value as a Short. The setter casts the number back
		''' without a range check, so any Short is stored.
		''' </summary>
		Public Property WizardMode As Short
			Get
				Return CShort(enmWizardMode)
			End Get
			Set(ByVal value As Short)
				enmWizardMode = CType(value, Common.WizardEditModeEnum)
			End Set
		End Property

		'AD objects
		Public Property IncludeGroupMemberShip As Boolean
		Public Property ExcludeBuiltinSecurityPrincipals As Boolean

		Private enmAccountsStatusFilters As Common.AccountsStatus
		Public Property AccountsStatusFilters As Common.AccountsStatus
			Get
				' For built-in security principals, the backing field is reset to None. Earlier
				' flags are lost even if the selection type changes afterwards.
				If enmAccountSelectionType = Common.AccountsSelectionEnum.BuiltinSecurityPrincipals Then
					enmAccountsStatusFilters = Common.AccountsStatus.None
				End If
				Return enmAccountsStatusFilters
			End Get
			Set(ByVal value As Common.AccountsStatus)
				enmAccountsStatusFilters = value
			End Set
		End Property

		Public Property InactiveDuration As Integer
		Public Property InactiveDenomination As Common.DurationEnum


		''' <summary>
		''' EnumTitle picks which enum iEnum is read as. Titles or values not matched here fall
		''' through to the end, where the function returns Nothing.
		''' </summary>
		Public Shared Function EnumToString(ByVal EnumTitle As String, ByVal iEnum As Integer) As String
			Select Case EnumTitle
				Case "Accounts selection type"
					Select Case iEnum
						Case Common.AccountsSelectionEnum.AllAccounts
							Return "All accounts"
						Case Common.AccountsSelectionEnum.BuiltinSecurityPrincipals
							Return "Buit-in security principals"
						Case Common.AccountsSelectionEnum.SpecificAccounts
							Return "Specific accounts"
					End Select
				Case "Accounts filters"
					' AccountsStatus is read as bit flags, and each set flag adds its member name
					' in the order Expired, Inactive, Disabled, Unknown. ConvertToCSV joins the
					' names, e.g. Expired with Disabled gives "Expired,Disabled". If none of these
					' flags is set, the function returns Nothing.
					If iEnum = Common.AccountsStatus.None Then Return "None"
					Dim accountsFilters As List(Of String) = New List(Of String)
					If (iEnum And Common.AccountsStatus.Expired) = Common.AccountsStatus.Expired Then accountsFilters.Add(Common.AccountsStatus.Expired.ToString())
					If (iEnum And Common.AccountsStatus.Inactive) = Common.AccountsStatus.Inactive Then accountsFilters.Add(Common.AccountsStatus.Inactive.ToString())
					If (iEnum And Common.AccountsStatus.Disabled) = Common.AccountsStatus.Disabled Then accountsFilters.Add(Common.AccountsStatus.Disabled.ToString())
					If (iEnum And Common.AccountsStatus.Unknown) = Common.AccountsStatus.Unknown Then accountsFilters.Add(Common.AccountsStatus.Unknown.ToString())
					If accountsFilters.Count > 0 Then
						Return ARKADCollectionCOM.Support.DataUtilities.ConvertToCSV(accountsFilters)
					End If
			End Select
		End Function
	End Class
	Public Class PermissonInfo
		Public Property Permissions As New List(Of String)
		Public Property PermissionActivity As Integer
		Public Property AppliesTo As String
		Public Property ValidAccesses As Integer
	End Class
	Public Class CategorizedPermissionClass
		Public PermissionType As String
		Public colPermissionDetails As New Dictionary(Of String, PermissonInfo)
	End Class
	Public Class SearchInfo
		'SearchInfo is used to combine information of containers and Objects to be searched
		Public Property SearchType As String
		Public Property ObjTOSearch As New List(Of String)
		Public Property SelectedObjInfo As New Collection(Of ContainerInfo)
		Public Property SearchScope As String
		Public Property SelectedContainerInfo As New Collection(Of ContainerInfo)
	End Class
	Public Class PermissonAssemblerInfo
		Public Property PermissionType As String
		Public Property Permission As String
		Public Property GUID As String
		Private intPermissionactivity As Integer
		''' <summary>
		''' Stored as an Integer but exposed as a String. The setter converts with CInt, so
		''' non-numeric text throws and Nothing becomes 0.
		''' </summary>
		Public Property Permissionactivity As String
			Get
				Return CStr(intPermissionactivity)
			End Get
			Set(ByVal value As String)
				intPermissionactivity = CInt(value)
			End Set
		End Property
		Public Property AppliesTo As String
		'added for property propagate 
		'this value will be used only to check the export functionality for the selected propagation 
		'0001 - values holds only this obj and subcontainers
		'0002 - values holds only this obj and its descendents
		'0003 - values holds AppliesTo as Permission value
		'0010 - values holds all the other values
		Public Property ValidAccesses As Integer

	End Class

	Public Class ContainerInfo

		Public Property DistinguishedName As String
		Public Property DomainName As String
		''' <summary>
		''' New containers include their subcontainers by default.
		''' </summary>
		Public Property IncludeSubContainers As Boolean = True
		Public Property ObjectName As String

	End Class

End Namespace
