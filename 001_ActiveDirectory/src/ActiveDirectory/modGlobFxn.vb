Imports System.Data.OleDb
Imports ARKADCollectionCOM

Namespace ActiveDirectory
    ''' <summary>
    ''' Class/Module for global functions
    ''' </summary>
    ''' <remarks>This class shares all global functions used globally</remarks>
    Partial Module DirectoryHelpers

#Region "ISEmpty"
        ''' <summary>
        ''' Checks whether a string is empty or holds only spaces
        ''' </summary>
        ''' <param name="strName">String to check</param>
        ''' <returns>True for an empty string, false otherwise</returns>
        ''' <remarks></remarks>
        Public Function ISEmpty(ByVal strName As String) As Boolean
            ' The Visual Basic Trim turns Nothing into "", so a null string counts as empty. Only
            ' spaces are stripped, not tabs or line breaks.
            If Trim(strName) = "" Then
                ISEmpty = True
            Else
                ISEmpty = False
            End If
        End Function
#End Region

#Region "CreateAppropriteClassObject"
        ''' <summary>
        ''' Returns the Class object based on Class/Report Id Name
        ''' </summary>
        ''' <param name="strReportIDClassName">Class/Report Id Name strings</param>
        ''' <returns>Class object, null for wrong data</returns>
        ''' <remarks></remarks>
        Public Function CreateAppropriteClassObject(ByRef strReportIDClassName As String) As Object
            Dim objClassOrReportIDName As Object = Nothing
            If Not ISEmpty(strReportIDClassName) Then
                ' Both sides are lower-cased, so the class name matches regardless of case.
                ' Unknown or blank names give Nothing.
                Select Case LCase(strReportIDClassName)
                    Case LCase("Domain") : objClassOrReportIDName = CreateObject("ARKADManager60.Domain")
                    Case LCase("OrganizationalUnit") : objClassOrReportIDName = CreateObject("ARKADManager60.OrganizationalUnit")
                    Case LCase("ComputerAccount") : objClassOrReportIDName = CreateObject("ARKADManager60.ComputerAccount")
                    Case LCase("Site") : objClassOrReportIDName = CreateObject("ARKADManager60.Site")
                    Case LCase("User") : objClassOrReportIDName = CreateObject("ARKADManager60.User")
                    Case LCase("Group"), LCase("Security") : objClassOrReportIDName = Activator.CreateInstance(Type.GetType("ARKADManager60.Group, ARKADManager60"), False)
                    Case LCase("Contact") : objClassOrReportIDName = CreateObject("ARKADManager60.Contact")
                    Case LCase("GroupPolicyObject") : objClassOrReportIDName = CreateObject("ARKADManager60.GroupPolicyObject")
                    Case LCase("WMIFilter") : objClassOrReportIDName = CreateObject("ARKADManager60.WMIFilter")
                    Case LCase("PasswordSettingsObject") : objClassOrReportIDName = CreateObject("ARKADManager60.PasswordSettingsObject")
                    Case LCase("ForeignSecurityPrincipal") : objClassOrReportIDName = CreateObject("ARKADManager60.ForeignSecurityPrincipal")
                    Case Else : objClassOrReportIDName = Nothing
                End Select
            Else
                objClassOrReportIDName = Nothing
            End If
            Return objClassOrReportIDName
        End Function
#End Region

#Region "Data COM (OLE DB)"

#Region "OpenOLEDBConnection"
        ''' <summary>
        ''' Open connection to OleDBconnection object
        ''' </summary>
        ''' <param name="dbConnection">variable used to get the connection of OleDBconnection</param>
        ''' <param name="DataSource">Connection string</param>
        ''' <returns>True for connection success, false for otherwise</returns>
        ''' <remarks>Creates an instance of oledbconnection class</remarks>
        Public Function OpenOLEDBConnection(ByRef dbConnection As OleDbConnection, ByVal DataSource As String) As Boolean
            OpenOLEDBConnection = False
            Try
                dbConnection = New OleDbConnection("Provider = Microsoft.jet.oledb.4.0; data source = " & DataSource)
                ' The new connection is assigned before Open, so on failure the caller's variable
                ' still holds an unopened connection.
                dbConnection.Open()
                OpenOLEDBConnection = True
            Catch ex As Exception
                OpenOLEDBConnection = False
                WriteToLog(0, ex.Message, "ADManager-mGlob-DataCom", "OpenOLEDBOLEDBConnection")
            End Try
        End Function
#End Region

#Region "OpenOLEDBDataset"
        ''' <summary>
        ''' Opens connection and returns a dataset filled with table retrieved from SQL query
        ''' </summary>
        ''' <param name="DataSetObject">Variable holding dataset object</param>
        ''' <param name="SQLQuery">SQL query to be executed</param>
        ''' <param name="dbConnection">Open database connection</param>
        ''' <returns>True if the dataset was filled, false otherwise</returns>
        ''' <remarks>Creates an instance of DataSet and OleDBDataadapter and gets the table from the DataSource</remarks>
        Public Function OpenOLEDBDataset(ByRef DataSetObject As DataSet, ByVal SQLQuery As String, ByRef dbConnection As OleDbConnection) As Boolean
            Dim dbAdapter As OleDbDataAdapter = Nothing
            OpenOLEDBDataset = False
            Try
                dbAdapter = New OleDbDataAdapter(SQLQuery, dbConnection)
                ' The dataset is created before Fill, so a failed query can leave the caller
                ' holding a new, empty dataset.
                DataSetObject = New DataSet
                ' Fill opens a closed connection and closes it again afterwards. An already open
                ' connection is left open. Callers read the rows from the "ResultTable" table.
                dbAdapter.Fill(DataSetObject, "ResultTable")
                OpenOLEDBDataset = True
            Catch ex As Exception
                OpenOLEDBDataset = False
                WriteToLog(0, ex.Message, "ADManager-mGlob-DataCom", "OpenOLEDBDataset")
            End Try
        End Function
#End Region

#Region "Close OleDBConnection"
        ''' <summary>
        ''' Close the connection made with OleDBConnection object
        ''' </summary>
        ''' <param name="dbConnection">variable to reference OleDBConnection</param>
        ''' <remarks>Close connection and set reference to nothing </remarks>
        Public Sub CloseOLEDBConnection(ByRef dbConnection As OleDbConnection)
            Try
                ' A reference that is already Nothing returns at once, so calling this twice is
                ' harmless.
                If dbConnection Is Nothing Then Exit Sub
                If dbConnection.State <> ConnectionState.Closed Then
                    dbConnection.Close()
                End If
                ' Because the parameter is ByRef, this clears the caller's own reference.
                dbConnection = Nothing
            Catch ex As Exception
                WriteToLog(0, ex.Message, "ADManager-mGlob-DataCom", "CloseOLEDBConnection")
            End Try
        End Sub
#End Region
        'START: AD0276
#Region "Get Consolidated Fields For Built-in Report"
        ''' <summary>
        ''' fetches Consolidated Fields For Built-in Report
        ''' </summary>
        ''' <param name="strReportID">Built-in report ID</param>
        ''' <param name="strConsolidatedFieldsList">Consolidated Fields List output variable</param>
        ''' <returns>True if successful else False</returns>
        ''' <remarks></remarks>
        Public Function GetConsolidatedFieldsForBuiltinReport(ByVal strReportID As String, ByVal strDBName As String, ByRef strConsolidatedFieldsList As String) As Boolean
            Dim adoCn As Object = Nothing     'Connection handle
            Dim rsRecordSet As Object = Nothing 'Recordset handle
            Try
                GetConsolidatedFieldsForBuiltinReport = False
                strConsolidatedFieldsList = String.Empty

                If OpenConnection(adoCn, strDBName) Then
                    If OpenRecordSet(rsRecordSet, "SELECT [Fields Value] FROM tblBuiltinReportFields WHERE [Report ID] = " & Quotes(strReportID), adoCn, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockReadOnly, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then
                        ' Only the first matching row is read. With no row, the result is False
                        ' and the list stays empty.
                        If Not (rsRecordSet.EOF) Then
                            strConsolidatedFieldsList = rsRecordSet("Fields Value").Value
                            GetConsolidatedFieldsForBuiltinReport = True
                        End If
                        Call CloseRecordset(rsRecordSet, True)
                    End If
                    Call CloseConnection(adoCn)
                End If
                Exit Function
            Catch objEx As Exception
                Call WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetConsolidatedFieldsForBuiltinReport")
                GetConsolidatedFieldsForBuiltinReport = False
            Finally
                If Not (rsRecordSet Is Nothing) Then Call CloseRecordset(rsRecordSet, True)
                If Not (adoCn Is Nothing) Then Call CloseConnection(adoCn)
            End Try
        End Function
#End Region
        'END: AD0276

#Region "GetSQLDateRangeConditionforBR"
        ''' <summary>
        ''' Builds the SQL date range condition for a built-in report item
        ''' </summary>
        ''' <param name="strReportDatabaseName">Report database name</param>
        ''' <param name="strInsightReportItemID">Report item ID</param>
        ''' <param name="strDomainName">Domain name</param>
        ''' <param name="strDateFieldName">Date field the condition applies to</param>
        ''' <returns>SQL condition, empty string when no start date is set</returns>
        ''' <remarks></remarks>
        Public Function GetSQLDateRangeConditionforBR(ByRef strReportDatabaseName As String, ByRef strInsightReportItemID As String, ByRef strDomainName As String, ByRef strDateFieldName As String) As String
            Dim intParamType As Short
            Dim strCondition As String
            Dim objParamValue As Object = Nothing
            strCondition = String.Empty
            GetBRItemParamValueFromDB(strReportDatabaseName, strInsightReportItemID, "From", intParamType, objParamValue)
            If Not IsNothing(objParamValue) Then
                strCondition = GetSQLDateFieldCondition(strDateFieldName, ">=", objParamValue)
                ' The "To" bound is read only when "From" is set, so an end date alone gives an
                ' empty condition.
                GetBRItemParamValueFromDB(strReportDatabaseName, strInsightReportItemID, "To", intParamType, objParamValue)
                If Not IsNothing(objParamValue) Then
                    ' With both bounds the result is the ">=" condition AND the "<=" condition.
                    ' With "From" only, it is just the lower bound.
                    strCondition = strCondition & " AND " & GetSQLDateFieldCondition(strDateFieldName, "<=", objParamValue)
                End If
            End If
            Return strCondition
        End Function
#End Region

#Region "RearrangeFields"
        ''' <summary>
        ''' Moves a field so that it follows another field
        ''' </summary>
        ''' <param name="arrFields">Field list</param>
        ''' <param name="strField">Field to move</param>
        ''' <param name="strInsertAfterField">Field after which it is placed</param>
        ''' <remarks></remarks>
        Public Sub RearrangeFields(ByRef arrFields As Object(), ByVal strField As String, ByVal strInsertAfterField As String)
            Dim intIndex As Short
            Dim lstFields As New List(Of Object)(arrFields)
            Try
                ' Matching uses value equality and is case-sensitive. Only the first occurrence of
                ' a duplicated field is moved.
                If lstFields.Contains(strField) Then
                    lstFields.Remove(strField)
                    ' Remove runs before IndexOf, so the anchor's index is taken in the shortened
                    ' list. For example, moving A after C in {A,B,C,D} gives {B,C,D}, C at 1,
                    ' insert at 2, result {B,C,A,D}. If the anchor is absent, IndexOf gives -1 and
                    ' the field moves to the front.
                    intIndex = CShort(lstFields.IndexOf(strInsertAfterField))
                    lstFields.Insert(intIndex + 1, strField)
                    ' The caller's array is replaced only here, so any exception in the earlier
                    ' steps leaves the original order untouched.
                    arrFields = lstFields.ToArray()
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "RearrangeFields")
            Finally
                lstFields = Nothing
            End Try
        End Sub
#End Region

#Region "CreateSchemaAttributeCollectionTable"
        ''' <summary>Creates table into database</summary>
        ''' <param name="objCn">Connection to database</param>
        ''' <remarks></remarks>
        Public Sub CreateSchemaAttributeCollectionTable(ByVal objCn As Object)
            ' This has no error handling, so a failure, such as the table already existing, passes
            ' to the caller. adExecuteNoRecords is used because the statement returns no rows.
            ' DomainName holds at most 25 characters. The attribute columns are those
            ' SchemaAttributes.FillToDataBase writes and AttributeInfo.RetrieveAttributeDataFromDataBase reads.
            objCn.execute("Create table [tblSchemaAttributes] " & _
                            "([DomainName] Text(25), [HostName] Text(255), [TargetHostName] Text(255), [Attribute LDAP Name] Text(255), " & _
                            "[Attribute Common Name] Text(255), [Priority] Text(25), [IsInGlobalCatalog] Bit, [IsSingleValued] Bit, [Syntax] Long)", _
                            , ActiveDirectoryConstants.AdoExecuteOptions.adExecuteNoRecords)
        End Sub
#End Region

#End Region

    End Module

End Namespace
