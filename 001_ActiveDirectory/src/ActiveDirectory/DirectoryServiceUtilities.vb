Imports System.DirectoryServices
Imports System.Security.Principal
Namespace ActiveDirectory
	''' <summary>
	''' Reads attribute values of directory entries for the dynamic attribute collectors.
	''' </summary>
	Friend NotInheritable Class DirectoryServiceUtilities

		Private Sub New()
		End Sub

		''' <summary>
		''' The canonical name of the object at strAdsPath ("corp.local/Sales/Ann"), the key that joins
		''' the attribute tables. For a foreign security principal it is the account its SID stands for,
		''' when that resolves. An object that can't be read gives an empty string.
		''' </summary>
		Public Shared Function GetFQDN(ByVal strAdsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByVal blnIsForeignSecurityPrincipal As Boolean) As String
			Dim strFQDN As Object = String.Empty
			Dim objEntry As DirectoryEntry = Nothing
			Try
				If DirectoryHelpers.OpenDirectoryEntryObject(strAdsPath, strUserName, strPassword, AuthenticationTypes.Secure, objEntry) Then
					objEntry.RefreshCache(New String() {"canonicalName", "cn"})
					GetPropertyResultsForDirectoryEntry(objEntry, New String() {"canonicalName"}, strFQDN, False)
					If blnIsForeignSecurityPrincipal Then
						Dim strAccountName As String = String.Empty
						Dim strServer As String = New Uri(strAdsPath).Host
						If DirectoryHelpers.ConvertSIDToAccountName(New SecurityIdentifier(CStr(objEntry.Properties("cn").Value)), strServer, strAccountName) Then strFQDN = strAccountName
					End If
				End If
			Catch ex As Exception
				DirectoryHelpers.WriteToLog(Err.Number, ex.Message & " - " & strAdsPath, "DirectoryServiceUtilities", "GetFQDN")
			Finally
				If objEntry IsNot Nothing Then objEntry.Dispose()
			End Try
			Return CStr(strFQDN)
		End Function

		''' <summary>
		''' With blnAsDictionary, objResult gets a Dictionary(Of String, Object) holding each named
		''' attribute's value (an Object() when it has several, Nothing when it has none); without,
		''' the first named attribute's value as a String. False when the entry can't be read.
		''' </summary>
		Public Shared Function GetPropertyResultsForDirectoryEntry(ByVal objEntry As DirectoryEntry, ByVal strAttributes As String(), ByRef objResult As Object, ByVal blnAsDictionary As Boolean) As Boolean
			Try
				If blnAsDictionary Then
					Dim objValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
					For Each strAttribute As String In strAttributes
						objValues(strAttribute) = If(objEntry.Properties.Contains(strAttribute), objEntry.Properties(strAttribute).Value, Nothing)
					Next
					objResult = objValues
				Else
					objResult = CStr(objEntry.Properties(strAttributes(0)).Value)
				End If
				Return True
			Catch ex As Exception
				DirectoryHelpers.WriteToLog(Err.Number, ex.Message, "DirectoryServiceUtilities", "GetPropertyResultsForDirectoryEntry")
				Return False
			End Try
		End Function
	End Class
End Namespace
