' Converts raw attribute results, keyed by LDAP name, into display values using an index of
' attribute descriptions supplied through the constructor. For each result, the index gives the
' syntax, and the syntax is mapped to a display field type. Each value, or each element of an
' object array, is then passed through the directory object parser. A failure on one value leaves
' just that value Nothing, while a failure in the main loop discards the whole result.
Imports ActiveDirectory

Namespace ARKADCollectionCOM.Support
Public MustInherit Class AttributeResultParser
    Dim strClassName As String = "AttributeResultParser-Support"
    ''' <summary>
    ''' Attribute descriptions keyed by LDAP name. This must be non-empty before Parse is called.
    ''' </summary>
    Public _IndexedAttributeInfo As Dictionary(Of String, AttributeInfo)
    Public Sub New()
    End Sub
    Public Sub New(ByVal IndexedAttributeInfo As Dictionary(Of String, AttributeInfo))
        _IndexedAttributeInfo = IndexedAttributeInfo
    End Sub

    ''' <summary>
    ''' Builds a new dictionary keyed either by common name or by the original LDAP key, and keeps
    ''' null values as Nothing without conversion. A key missing from the index throws inside the
    ''' loop and is logged, and Nothing is returned. The same happens when two results share a
    ''' common name while common names are used as keys. A Nothing input returns Nothing without
    ''' logging.
    ''' </summary>
    Public Function Parse(ByVal UnParsedAttributeResults As Dictionary(Of String, Object), ByVal IsCommonNameToBeReturnedAsKey As Boolean) As Dictionary(Of String, Object)
        Dim colParsedAttributeResults As Dictionary(Of String, Object) = Nothing
        Try
            If _IndexedAttributeInfo Is Nothing OrElse _IndexedAttributeInfo.Count < 1 Then
                Throw New ArgumentNullException("_IndexedAttributeInfo Should not be null")
            End If
            If UnParsedAttributeResults IsNot Nothing Then
                colParsedAttributeResults = New Dictionary(Of String, Object)
                For Each strColumnName As KeyValuePair(Of String, Object) In UnParsedAttributeResults
                    Dim strFieldKey As String = String.Empty
                    ' IIf evaluates both arms, so the index lookup runs even when the LDAP key is
                    ' kept.
                    strFieldKey = IIf(IsCommonNameToBeReturnedAsKey, _IndexedAttributeInfo(strColumnName.Key).CommonName, strColumnName.Key)
                    If strColumnName.Value IsNot Nothing Then
                        Dim objDBType As Common.ReportFieldTypeEnum
                        Dim AttributeSyntax As System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax = _IndexedAttributeInfo(strColumnName.Key).Syntax
                        objDBType = AttributeInfo.GetDataBaseFieldType(AttributeSyntax, False)
                        colParsedAttributeResults.Add(strFieldKey, GetRelevantDisplayData(strFieldKey, strColumnName.Value, objDBType, AttributeSyntax))
                    Else
                        colParsedAttributeResults.Add(strFieldKey, Nothing)
                    End If
                Next
            End If
            Return colParsedAttributeResults
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(Err.Number, ex.Message, strClassName, "Parse")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' An object array is converted element by element, and that same array is returned with its
    ''' elements replaced. Any other value is converted on its own.
    ''' </summary>
    Private Function GetRelevantDisplayData(ByVal strAttributeName As String, ByVal objData As Object, ByVal FieldType As Common.ReportFieldTypeEnum, ByVal AttributeSyntax As System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax) As Object
        Dim ParsedData As Object = Nothing
        Try
            If objData.GetType Is GetType(Object()) Then
                objData = CType(objData, Array)
                For i As Integer = 0 To objData.Length - 1
                    objData(i) = ParseDataType(strAttributeName, objData(i), FieldType, AttributeSyntax)
                Next
                ParsedData = objData
            Else
                ParsedData = ParseDataType(strAttributeName, objData, FieldType, AttributeSyntax)
            End If
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(Err.Number, ex.Message, strClassName, "GetRelevantDisplayData")
            Return Nothing
        End Try
        Return ParsedData
    End Function
    ''' <summary>
    ''' Delegates to the directory object parser. Cast failures and other failures are logged, the
    ''' cast failures together with the attribute name, and the value becomes Nothing.
    ''' </summary>
    Private Function ParseDataType(ByVal strAttributeName As String, ByVal Value As Object, ByVal FieldType As Common.ReportFieldTypeEnum, ByVal AttributeSyntax As System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax) As Object
        Dim strRetVal As Object = Nothing
        Try
            Return ActiveDirectoryObjectParser.Parse(Value, AttributeSyntax, False, strAttributeName)

        Catch ex As InvalidCastException
            DirectoryHelpers.WriteToLog(Err.Number, "InvalidCastException Occurred for " & strAttributeName & " ." & ex.Message, strClassName, "ParseDataType")
            strRetVal = Nothing


        Catch ex As Exception
            DirectoryHelpers.WriteToLog(Err.Number, ex.Message, strClassName, "ParseDataType")
            strRetVal = Nothing
        End Try
        Return strRetVal
    End Function
End Class
End Namespace
