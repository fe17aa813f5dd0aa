' Describes one directory attribute by its LDAP name, common name, priority, syntax,
' global-catalog flag and single-value flag. It builds these descriptions from a schema property,
' from plain strings, or from the rows of a database table. A database read returns the
' descriptions keyed by LDAP name, which is the index shape the base parser looks up. The two
' syntax mappings turn an attribute's syntax into a report field type: one is for displaying
' values and the other is for database columns. The parser calls the display mapping for every
' non-null value it converts.
Imports ActiveDirectory

Namespace ARKADCollectionCOM.Support
Public Class AttributeInfo
    Inherits AttributeResultParser
    ''' <summary>
    ''' Source name passed with every log entry written from this class.
    ''' </summary>
    Const strClassName As String = "ARKAD.Support.AttributeInfo"
    ''' <summary>
    ''' Kept as text and copied unchanged from the caller or from the Priority column.
    ''' </summary>
    Public Priority As String
    Public CommonName As String
    Public LDAPName As String
    Public IsInGlobalCatalog As Boolean
    Public IsSingleValued As Boolean
    ''' <summary>
    ''' Drives both field-type mappings below and the value conversion done by the parser.
    ''' </summary>
    Public Syntax As System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax

    ''' <summary>
    ''' Hands the LDAP-name index to the base class so that Parse can look up the syntax and common
    ''' name for each result key.
    ''' </summary>
    Public Sub New(ByVal IndexedAttributeInfo As Dictionary(Of String, AttributeInfo))
        MyBase.New(IndexedAttributeInfo)
    End Sub

    ''' <summary>
    ''' Leaves the base index Nothing, so calling Parse on such an instance logs an
    ''' ArgumentNullException and returns Nothing.
    ''' </summary>
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Fills only the name and priority fields. Syntax keeps its enum default and both flags stay
    ''' False.
    ''' </summary>
    Public Shared Function GetObject(ByVal strAttributePriority As String, ByVal strAttributeCommonName As String, ByVal strAttributeLDAPName As String) As AttributeInfo
        Dim objAttributeInfo As New AttributeInfo
        With objAttributeInfo
            .CommonName = strAttributeCommonName
            .LDAPName = strAttributeLDAPName
            .Priority = strAttributePriority
        End With
        Return objAttributeInfo
    End Function

    ''' <summary>
    ''' Reading the schema property's values can reach the directory. A server-down failure is
    ''' logged with its own prefix and any other failure is logged plainly. Both return Nothing
    ''' rather than a half-filled object.
    ''' </summary>
    Public Shared Function GetObject(ByVal Attribute As System.DirectoryServices.ActiveDirectory.ActiveDirectorySchemaProperty, ByVal strPriority As String) As AttributeInfo

        Dim objAttributeInfo As New AttributeInfo
        Try
            With objAttributeInfo
                .LDAPName = Attribute.Name
                .CommonName = Attribute.CommonName
                .IsInGlobalCatalog = Attribute.IsInGlobalCatalog
                .IsSingleValued = Attribute.IsSingleValued
                .Syntax = Attribute.Syntax
                .Priority = strPriority
            End With
            Return objAttributeInfo
        Catch ex As System.DirectoryServices.ActiveDirectory.ActiveDirectoryServerDownException
            DirectoryHelpers.WriteToLog(Err.Number, "ActiveDirectoryServerDownException - " & ex.Message, strClassName, "GetObject-Adproperty")
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(Err.Number, ex.Message, strClassName, "GetObject-Adproperty")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' colAttributes is replaced only when at least one row was read. Otherwise it keeps the
    ''' caller's value and the function ends with the Boolean default False. This also happens when
    ''' the connection or recordset does not open. The recordset and connection are closed in
    ''' Finally on every path.
    ''' </summary>
    Public Shared Function RetrieveAttributeDataFromDataBase(ByVal strDBPath As String, ByVal strTableName As String, ByRef colAttributes As Dictionary(Of String, AttributeInfo), Optional ByVal strReportName As String = Nothing) As Boolean
        Dim rs As Object = Nothing
        Dim Cn As Object = Nothing
        Dim _colAttributes As Dictionary(Of String, AttributeInfo) = Nothing
        Try
            If DirectoryHelpers.OpenConnection(Cn, strDBPath) Then
                Dim strSelectQuery As String = "Select * from [" & strTableName & " ] ORDER BY [Attribute Common Name]"
                ' Nothing reads every row. A report name swaps in a query filtered on the Custom
                ' Report Name column, with the name quoted by the helper.
                If strReportName IsNot Nothing Then
                    strSelectQuery = "Select * from [" & strTableName & " ] where [Custom Report Name] =" & DirectoryHelpers.Quotes(strReportName) & " ORDER BY [Attribute Common Name] "
                End If
                If DirectoryHelpers.OpenRecordSet(rs, strSelectQuery, Cn, ActiveDirectoryConstants.CursorType.adOpenDynamic, ActiveDirectoryConstants.LockType.adLockPessimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then
                    ' State is late-bound and used as a truth value, so a closed recordset skips
                    ' the loop and leaves the result empty.
                    If rs.State Then
                        _colAttributes = New Dictionary(Of String, AttributeInfo)
                        While Not rs.Eof
                            Dim objAttribute As New AttributeInfo
                            With objAttribute
                                .CommonName = rs("Attribute Common Name").Value
                                .LDAPName = rs("Attribute LDAP Name").Value
                                .Priority = rs("Priority").Value
                                ' Late-bound assignment converts the stored column values to the
                                ' enum and to Boolean. A value that cannot convert throws, and the
                                ' whole read is logged and returns False.
                                .Syntax = rs("Syntax").Value
                                .IsInGlobalCatalog = rs("IsInGlobalCatalog").Value
                                .IsSingleValued = rs("IsSingleValued").Value
                            End With
                            ' Keyed by LDAP name, the same key Parse uses for raw results. A
                            ' duplicate LDAP name makes Add throw, which fails the whole read.
                            _colAttributes.Add(objAttribute.LDAPName, objAttribute)
                            rs.MoveNext()
                        End While
                    End If
                End If

            End If
            ' An empty table or an unmatched report name yields False rather than an empty
            ' dictionary.
            If _colAttributes IsNot Nothing AndAlso _colAttributes.Count > 0 Then
                colAttributes = _colAttributes
                Return True
            End If
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(Err.Number, ex.Message, strClassName, "RetrieveAttributeDataFromDataBase")
            Return False
        Finally
            DirectoryHelpers.CloseRecordset(rs, True)
            DirectoryHelpers.CloseConnection(Cn)
        End Try
    End Function

    ''' <summary>
    ''' Returns the common names stored for one report. It returns Nothing when no rows match or the
    ''' read fails, and an exception is logged with an empty method name.
    ''' </summary>
    Public Shared Function CommonNamesFromCustomDBForReportName(ByVal strDBPath As String, ByVal strTableName As String, ByVal strReportName As String) As List(Of String)
        Try
            Dim colAttributeInfos As Dictionary(Of String, AttributeInfo) = Nothing
            If RetrieveAttributeDataFromDataBase(strDBPath, strTableName, colAttributeInfos, strReportName) Then
                Dim lstCommonNameWithForeignKey As New List(Of String)
                For Each objAttributeInfo As KeyValuePair(Of String, AttributeInfo) In colAttributeInfos
                    lstCommonNameWithForeignKey.Add(objAttributeInfo.Value.CommonName)
                Next
                Return lstCommonNameWithForeignKey
            End If
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(Err.Number, ex.Message, strClassName, "")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty string when the common name is Nothing or empty. A Nothing argument throws.
    ''' </summary>
    Public Shared Function GetDisplayName(ByVal AttributeInfo As AttributeInfo) As String
        If Not String.IsNullOrEmpty(AttributeInfo.CommonName) Then
            Return AttributeInfo.CommonName
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' For display, string, identifier, binary and Int64 syntaxes become text, times become dates,
    ''' Int and Enumeration become numeric, and Bool becomes Boolean. With IsForDataBaseOperation
    ''' set, the separate column mapping applies instead. For example, Bool gives FieldTypeBoolean
    ''' here but FieldTypeText for the database, and Int64 gives FieldTypeText here but
    ''' FieldTypeMemo.
    ''' </summary>
    Public Shared Function GetDataBaseFieldType(ByVal AttributeSyntax As System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax, ByVal IsForDataBaseOperation As Boolean) As Common.ReportFieldTypeEnum
        If Not IsForDataBaseOperation Then
            Select Case AttributeSyntax
                Case System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.Bool
                    Return Common.ReportFieldTypeEnum.FieldTypeBoolean

                Case System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.CaseExactString, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.CaseIgnoreString, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.NumericString, _
                System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.DirectoryString, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.OctetString, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.SecurityDescriptor, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.Int64, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.Oid, _
                System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.DN, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.DNWithBinary, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.DNWithString, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.IA5String, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.PrintableString, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.Sid, _
                System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.AccessPointDN, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.ORName, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.PresentationAddress, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.ReplicaLink
                    Return Common.ReportFieldTypeEnum.FieldTypeText

                Case System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.GeneralizedTime, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.UtcTime
                    Return Common.ReportFieldTypeEnum.FieldTypeDate

                Case System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.Int, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.Enumeration
                    Return Common.ReportFieldTypeEnum.FieldTypeNumeric
                ' Any syntax not listed is logged and treated as text.
                Case Else
                    DirectoryHelpers.WriteToLog(0, "other syntax type entered ", strClassName, "GetDataBaseFieldType")
                    Return Common.ReportFieldTypeEnum.FieldTypeText
            End Select
        Else
            Return GetDataBaseFieldTypeForDBOperation(AttributeSyntax)
        End If
    End Function


    ''' <summary>
    ''' Variable-length strings, octet strings, Int64 and the DN forms become memo columns, Bool is
    ''' stored as text, times as dates, and Int and Enumeration as numeric. Everything else, such as
    ''' CaseExactString or Sid, falls to text.
    ''' </summary>
    Private Shared Function GetDataBaseFieldTypeForDBOperation(ByVal AttributeSyntax As System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax) As Common.ReportFieldTypeEnum
        Select Case AttributeSyntax
            Case System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.CaseIgnoreString, _
           System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.DirectoryString, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.OctetString, _
         System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.Int64, _
           System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.DN, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.DNWithBinary, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.DNWithString, _
            System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.PresentationAddress
                Return Common.ReportFieldTypeEnum.FieldTypeMemo

            Case System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.Bool
                Return Common.ReportFieldTypeEnum.FieldTypeText

            Case System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.GeneralizedTime, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.UtcTime
                Return Common.ReportFieldTypeEnum.FieldTypeDate

            Case System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.Int, System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax.Enumeration
                Return Common.ReportFieldTypeEnum.FieldTypeNumeric
            Case Else
                Return Common.ReportFieldTypeEnum.FieldTypeText
        End Select

    End Function
End Class
End Namespace
