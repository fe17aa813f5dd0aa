' Converts raw Active Directory attribute values into display-friendly .NET values, choosing the
' conversion from the attribute's syntax. Parse is the entry point. For SIDs and object GUIDs it
' hands the bytes to GetSIDForByteArray and GetGUIDForByteArray, which build a SecurityIdentifier
' or a GUID string. Cast failures go back to the caller, while other errors are logged through
' DirectoryHelpers.WriteToLog and end in Nothing.
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Principal
Imports ActiveDirectory

Namespace ARKADCollectionCOM.Support
	Public Class ActiveDirectoryObjectParser
		Private Const MODULE_NAME As String = "ActiveDirectoryObjectParser-Suport"

		''' <summary>
		''' Most results are strings. GeneralizedTime gives a local DateTime, and large integers
		''' give a Double, a Long, zero or a DateTime, depending on their size and on
		''' IsAttributeKnown.
		''' </summary>
		Public Shared Function Parse(ByVal ActiveDirectoryResultObject As Object, ByVal Syntax As ActiveDirectorySyntax, ByVal IsAttributeKnown As Boolean, Optional ByVal strAttributeLDAPName As String = Nothing) As Object
			Try
				Select Case Syntax
					Case ActiveDirectorySyntax.UtcTime
						Return ActiveDirectoryResultObject
					Case ActiveDirectorySyntax.GeneralizedTime
						Return CDate(ActiveDirectoryResultObject).ToLocalTime()
					Case ActiveDirectorySyntax.Sid
						Return GetSIDForByteArray(CType(ActiveDirectoryResultObject, Byte())).ToString()
					Case ActiveDirectorySyntax.OctetString
						' The comparison ignores case. A Nothing attribute name never equals
						' "Object-Guid", so in that case the bytes are formatted as hex.
						If String.Compare("Object-Guid", strAttributeLDAPName, True) = 0 Then
							Dim strGuid As String = GetGUIDForByteArray(CType(ActiveDirectoryResultObject, Byte()))
							Return strGuid
						End If
						Dim btOctet As Byte() = CType(ActiveDirectoryResultObject, Byte())
						' Hex pairs are joined by hyphens, e.g. bytes {1, 171} give "01-AB".
						Dim strOctet As String = BitConverter.ToString(btOctet)
						Return strOctet
					Case ActiveDirectorySyntax.Int64
						Dim objLargeInteger As ActiveDs.IADsLargeInteger = CType(ActiveDirectoryResultObject, ActiveDs.IADsLargeInteger)
						Try
							Dim intLowPart As Integer = objLargeInteger.LowPart
							Dim intHighPart As Integer = objLargeInteger.HighPart
							Dim dblValue As Double
							' With IsAttributeKnown, a zero value falls through to FromFileTime(0)
							' and comes back as a DateTime. Otherwise it returns the integer 0.
							If intHighPart = 0 And intLowPart = 0 Then
								If IsAttributeKnown Then
									dblValue = 0
								Else
									Return 0
								End If
							Else
								If intHighPart < Integer.MaxValue Then
									' LowPart is a signed 32-bit value, so a low word with its top
									' bit set reads as negative, and adding one to the high part
									' adds 2^32 back. E.g. high 0, low -1: high becomes 1, and 1 *
									' 4294967296 + (-1) = 4294967295, the unsigned low word.
									If intLowPart < 0 Then
										intHighPart += 1
									End If
								ElseIf intHighPart = Integer.MaxValue Then
									' A high part of Integer.MaxValue gives Long.MaxValue for
									' known attributes and 0 for others; the two parts are not
									' combined.
									If IsAttributeKnown Then
										Return Long.MaxValue
									End If
									Return 0
								End If
								dblValue = Math.Abs(intHighPart * 4294967296.0 + intLowPart)
								' Values up to 1.2E+17 are returned as a plain Double. Larger ones
								' are read as a Windows file time and converted to a local
								' DateTime.
								If Not dblValue > 1.2E+17 Then
									Return dblValue
								End If
							End If
							Dim dtValue As DateTime = DateTime.FromFileTime(CLng(dblValue))
							Return dtValue
						Catch ex As OverflowException
							Return Nothing
						End Try
					Case ActiveDirectorySyntax.SecurityDescriptor
						Return Nothing
					Case ActiveDirectorySyntax.DNWithString
						Dim objDNWithString As ActiveDs.IADsDNWithString = CType(ActiveDirectoryResultObject, ActiveDs.IADsDNWithString)
						Dim shLength As Short = CShort(objDNWithString.StringValue.Length)
						' Builds "S:<length>:<string>:<DN>", e.g. StringValue "abc" and DN "CN=x"
						' give "S:3:abc:CN=x".
						Dim strDNWithString As String = "S:" & shLength.ToString() & ":" & objDNWithString.StringValue & ":" & objDNWithString.DNString
						Return strDNWithString
					Case ActiveDirectorySyntax.DNWithBinary
						Dim objGuid As Guid
						Dim objDNWithBinary As ActiveDs.IADsDNWithBinary = CType(ActiveDirectoryResultObject, ActiveDs.IADsDNWithBinary)
						Dim btBinary As Byte() = TryCast(objDNWithBinary.BinaryValue, Byte())
						If btBinary IsNot Nothing Then
							' New Guid needs exactly 16 bytes. Any other length throws
							' ArgumentException, which the outer handler logs before Parse returns
							' Nothing.
							objGuid = New Guid(btBinary)
						End If
						' The "N" format yields 32 hex digits without hyphens, matching the fixed
						' length 32 written into the prefix.
						Dim strDNWithBinary As String = "B:32:" & objGuid.ToString("N") & ":" & objDNWithBinary.DNString
						Return strDNWithBinary
					Case Else
						Return CStr(ActiveDirectoryResultObject)
				End Select
			Catch ex As InvalidCastException
				' Cast failures are rethrown unchanged, so a value whose type does not match the
				' given syntax reaches the caller instead of being logged.
				Throw
			Catch ex As Exception
				DirectoryHelpers.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Parse")
			End Try
			Return Nothing
		End Function

		''' <summary>
		''' Reads the binary SID from offset 0, and any exception yields Nothing instead of a throw.
		''' In Parse, that Nothing then fails on ToString, and the general handler logs it.
		''' </summary>
		Public Shared Function GetSIDForByteArray(ByVal btArray As Byte()) As SecurityIdentifier
			Dim objSID As SecurityIdentifier
			Try
				objSID = New SecurityIdentifier(btArray, 0)
			Catch ex As ArgumentException
				objSID = Nothing
			Catch ex As Exception
				objSID = Nothing
			End Try
			Return objSID
		End Function

		''' <summary>
		''' Returns the GUID in its default hyphenated form. A null or wrongly sized array is logged
		''' and gives an empty string.
		''' </summary>
		Public Shared Function GetGUIDForByteArray(ByVal btArray As Byte()) As String
			Dim strGuid As String
			Try
				Dim objGuid As New Guid(btArray)
				strGuid = objGuid.ToString()
			Catch ex As ArgumentException
				DirectoryHelpers.WriteToLog(Err.Number, " ArgumentException - " & ex.Message, MODULE_NAME, "GetGUIDForByteArray")
				strGuid = String.Empty
			End Try
			Return strGuid
		End Function
	End Class
End Namespace
