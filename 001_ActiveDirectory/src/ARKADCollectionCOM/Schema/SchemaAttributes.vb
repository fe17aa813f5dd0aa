Imports System.Management.Automation
Imports System.ComponentModel
Imports System.Management.Automation.Runspaces
Imports System.Reflection.Emit
Imports System.Collections.ObjectModel
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal
Imports ARKADCollectionCOM.Support
Imports ARKADCollectionCOM.Support.Common
Imports System.DirectoryServices.ActiveDirectory
Imports ActiveDirectory
Imports ActiveDirectory.DirectoryHelpers

Namespace ARKADCollectionCOM.Schema
    Public Class SchemaAttributes
        ''' <summary>
        ''' This must stay equal to the name of the PrepareReport method, because CollectData hands
        ''' this string to the status updater as the procedure to call.
        ''' </summary>
        Public Const DEFAULT_CALLBACK_PROCEDURE_NAME As String = "PrepareReport"
        Private Const MODULE_NAME As String = "ARKADDataCOM-Schema"
        Private mstrDCName As String
        Private mstrDomainName As String
        Private mstrUserName As String
        Private mstrPassword As String
        Private mstrLDAPName As String
        Private mstrReportID As String
        Private mstrReportName As String
        Private mstrReportDBPath As String
        Private mstrTableName As String
        Private WithEvents objStatusUpdater As StatusUpdater = Nothing

#Region "Properties"

        Public Enum CollectionTypeEnum
            None
            Array
            GenericList
        End Enum

        ''' <summary>
        ''' This is ADO's adExecuteNoRecords option. It tells Execute that the INSERT returns no
        ''' rows, so no recordset is built.
        ''' </summary>
        Public Const adExecuteNoRecords As Short = &H80

        ''' <summary>
        ''' There are certain attributes enlisted under "Optional Group" in ADS_ATTRIBUTEDEFINITION struct.
        '''  These attributes can modified by certain class if and only if the class has OBJECTCLASS_ATTR_EDIT_DEFAULT in their 
        'EditAttribute field. However, these attributes will not be filled by search all unless "all optionals" flag is specified.
        ''' Because these attributes are not filled by default they are not reliable and will not be involved in editing.
        ''' Wrt to this there is a MS article:299618, and one can find this behaviour by just checking the optional attributes edited on live
        '''  In above article the key words "all optinals" are mentioned, hence the easiest way to get these attributes
        '''  is these optional attributes is to search for them specifically 
        ''' with syntax like ... (objectclass=user)(attributeName=*)).
        '''  When searched for them specifically, these attributes are reliable and can be modified.
        ''' Optional Group Attributes as per the struct 
        '''
        ''' Since we are getting these attributes here on the fly and syntax is too complex, we simply exclude them in code.
        ''' hence there is no question of reliability here, also there are not involved in any of the report
        ''' </summary>
        ''' <remarks></remarks>
        Private ExcludeThese As New List(Of String)(New String() {"allowedAttributes", _
                                                                  "allowedAttributesEffective", _
                                                                  "allowedChildClassesEffective", _
                                                                  "allowedChildClasses"
                                                                 })

        Public Property ReportID() As String
            Get
                Return mstrReportID
            End Get
            Set(ByVal Value As String)
                mstrReportID = Value
            End Set
        End Property
        Public Property ReportName() As String
            Get
                Return mstrReportName
            End Get
            Set(ByVal Value As String)
                mstrReportName = Value
            End Set
        End Property
        Public Property DBPath() As String
            Get
                Return mstrReportDBPath
            End Get
            Set(ByVal Value As String)
                mstrReportDBPath = Value
            End Set
        End Property
        Public Property TableName() As String
            Get
                Return mstrTableName
            End Get
            Set(ByVal Value As String)
                mstrTableName = Value
            End Set
        End Property
        '' The following property will be set by reports which need only mandatory properties and skip all those unwanted optional properties.
        Public Property IsMandatoryPropertiesOnly() As Boolean
            Get
                Return mblnIsMandatoryPropertiesOnly
            End Get
            Set(ByVal Value As Boolean)
                mblnIsMandatoryPropertiesOnly = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to False, so optional properties are collected unless a report sets this.
        ''' </summary>
        Private mblnIsMandatoryPropertiesOnly As Boolean

        ''' <summary>
        ''' CollectionType can be Any generic list type or simple Array. The default will be a generic List type.
        '''   Mostly generic collections will do the trick. But for some reports there is a need to convert them into Arrays
        '''   hence to accomodate them we provide this facility.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property CollectionType() As CollectionTypeEnum
            Get
                Return mintCollectionType
            End Get
            Set(ByVal value As CollectionTypeEnum)
                mintCollectionType = value
            End Set
        End Property
        ''' <summary>
        ''' When left unset this is None, the first enum member. GetAttributes then returns the
        ''' dictionary that FillToDataBase expects.
        ''' </summary>
        Private mintCollectionType As CollectionTypeEnum

#End Region

#Region "Class level Events"
        Public Sub New(ByVal DCName As String, _
                      ByVal DomainName As String, _
                      ByVal UserName As String, _
                      ByVal PassWord As String, _
                      ByVal ObjectClassLDAPName As String)

            ' Only the DC name and the class name are required. Domain, user name and password may
            ' be empty. An empty string is rejected the same as Nothing.
            If String.IsNullOrEmpty(DCName) Then Throw New ArgumentNullException("DCName", "DC name cannot be null")
            If String.IsNullOrEmpty(ObjectClassLDAPName) Then Throw New ArgumentNullException("ObjectClassName", "ObjectClassName cannot be null")

            mstrDCName = DCName
            mstrDomainName = DomainName
            mstrUserName = UserName
            mstrPassword = PassWord
            mstrLDAPName = ObjectClassLDAPName
        End Sub

        Public Sub CollectData(ByVal IsScheduleMode As Boolean)
            objStatusUpdater = New StatusUpdater
            Dim objStatusUpdaterInfo As New StatusUpdaterInfo

            'MAKE SURE OF THE FOLLOING ITEM
            With objStatusUpdaterInfo
                ' Together with CallBackProcedureName this lets the status updater run
                ' PrepareReport on this same instance.
                .DataCollectorObject = Me 'USED TO CREATE AN INSTANCE OF THAT COLLECTOR FOR ASYNC RUN
                .CallBackProcedureName = DEFAULT_CALLBACK_PROCEDURE_NAME 'This is the procedure name the collector class intends to call
                .StatusUpdaterType = StatusUpdaterTypeEnum.ShowProgressBarWithPercentage
                .IsCancelButtonNeeded = False
                .ISSynchronousMode = IsScheduleMode
            End With

            objStatusUpdater.StatusUpdaterInfo = objStatusUpdaterInfo
            objStatusUpdater.ShowDialog()

        End Sub
        Public Sub SetReportCollectionStatus(ByRef strDomainName As String, ByRef strHostName As String, ByRef strReportID As String, ByRef strReportName As String, ByRef strReportDBName As String, ByRef strStatus As String)
            ' Any failure is logged and swallowed, so writing the status never raises an error to
            ' the caller.
            On Error GoTo ErrorHandler
            Dim ObjADOConnection As Object = Nothing

            'Open connection
            ObjADOConnection = CreateObject("ADODB.Connection")
            If OpenConnection(ObjADOConnection, strReportDBName) Then
                ObjADOConnection.Execute("Insert into tblStatus ([DomainName], [HostName], [ReportID], [ReportName], [ReportStatus]) Values(" & Quotes(strDomainName) & "," & Quotes(strHostName) & "," & Quotes(strReportID) & "," & Quotes(strReportName) & "," & Quotes(strStatus) & ")", , adExecuteNoRecords)
                CloseConnection(ObjADOConnection)
            End If
Cleanup:
            If Not ObjADOConnection Is Nothing Then CloseConnection(ObjADOConnection)
            Exit Sub
ErrorHandler:
            DirectoryHelpers.WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "SetReportCollectionStatus")
            Resume Cleanup
        End Sub

        Public Sub PrepareReport()
            Dim colAttributes As Dictionary(Of String, AttributeInfo)
            Try


                ' The table is filled from the dictionary, which only CollectionTypeEnum.None gives.
                colAttributes = GetAttributes(CollectionTypeEnum.None, IsMandatoryPropertiesOnly)
                ' GetAttributes returns Nothing after it has already recorded status E and an
                ' error row, so nothing is written to the table in that case.
                If Not colAttributes Is Nothing Then
                    FillToDataBase(colAttributes, mstrTableName)
                End If

            Catch E As UnauthorizedAccessException
                DirectoryHelpers.WriteToLog(Err.Number, "Error occured for DC name" & mstrDCName & "Error message - " & E.Message, MODULE_NAME, "GetAttributes")
                SetReportCollectionStatus(mstrDomainName, mstrDCName, mstrReportID, mstrReportName, mstrReportDBPath, "E")
                'ADD ERROR TO THE LIST
                SetErrorInfo(mstrReportDBPath, mstrDCName, mstrDCName, mstrReportID, "Access Denied", Err.Number, E.Message, MODULE_NAME, "GetAttributes")

            Catch ex As Exception
                DirectoryHelpers.WriteToLog(Err.Number, ex.Message, MODULE_NAME, DEFAULT_CALLBACK_PROCEDURE_NAME)
            Finally
                ' Runs on success and on failure, so the dialog opened by CollectData always gets
                ' closed.
                If Not objStatusUpdater Is Nothing Then objStatusUpdater.CloseDialog()
            End Try
        End Sub

#End Region

#Region "Class level functions"
        Public Function Percentage(ByRef BigCount As Integer, ByRef SmallCount As Integer) As Integer
            Try
                ' Integer "/" gives a Double, and CInt rounds half to even. 3 of 34 gives 8.82,
                ' shown as 9, and 1 of 8 gives 12.5, shown as 12. A zero BigCount gives Infinity
                ' or NaN, CInt throws OverflowException, and 0 is returned.
                Return CInt((SmallCount / BigCount) * 100)
            Catch
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' Returns the name-to-AttributeInfo dictionary when collectionType is None. GenericList
        ''' gives a List(Of String) of the names only, and Array gives the names converted by
        ''' GetDesiredCollection. Any handled failure returns Nothing.
        ''' </summary>
        Public Function GetAttributes(ByVal collectionType As CollectionTypeEnum, ByVal IsMandatoryPropertiesOnly As Boolean) As Object
            Dim dictResult As Dictionary(Of String, AttributeInfo) = Nothing
            Dim propAttribute As System.DirectoryServices.ActiveDirectory.ActiveDirectorySchemaProperty
            Dim strStatus As String
            Dim strMessage As String
            Dim objSchemaClass As ActiveDirectorySchemaClass = Nothing
            Dim OptinalCount As Integer
            Dim MandatoryCount As Integer
            Dim GrandTotalAttributes As Integer
            Dim CurrentAttributeCount As Integer
            Dim ctxRootDSE As DirectoryContext = Nothing
            Try
                objSchemaClass = Nothing
                '' Show status of operation
                strStatus = "Retrieving attributes from " & UCase(mstrDCName)
                strMessage = "Please wait..."
                ' objStatusUpdater is only created in CollectData. GetAttributes must run after
                ' it, or this call fails and lands in the generic handler.
                objStatusUpdater.ReportProgress(strStatus, strMessage, 0)


                ctxRootDSE = SelectSuitableConnectionFormat(mstrDCName, mstrUserName, mstrPassword)


                If ctxRootDSE IsNot Nothing Then

                    ' FindByName throws when the class is not in the schema. That ends in the
                    ' generic handler with status E and an error row naming the class.
                    objSchemaClass = ActiveDirectorySchemaClass.FindByName(ctxRootDSE, mstrLDAPName)

                    If objSchemaClass IsNot Nothing Then
                        'If we are given Mandatory attributes only, the grand total will be only mandatory properties.
                        'Or else it will be sum of both optional and mandatory properties.
                        'Ex: For Generic computer there will be 26 mandatory properties and 8 optional properties.
                        OptinalCount = objSchemaClass.OptionalProperties.Count
                        MandatoryCount = objSchemaClass.MandatoryProperties.Count

                        If IsMandatoryPropertiesOnly = False Then
                            GrandTotalAttributes = OptinalCount + MandatoryCount
                        Else
                            GrandTotalAttributes = MandatoryCount
                        End If


                        ' Set before the loops so that the counts passed to ReportProgress are
                        ' measured against this total.
                        objStatusUpdater.TotalItemsCount = GrandTotalAttributes
                        dictResult = New Dictionary(Of String, AttributeInfo)

                        For Each propAttribute In objSchemaClass.MandatoryProperties

                            CurrentAttributeCount += 1

                            strStatus = "Retrieving " & CurrentAttributeCount.ToString & " of " & GrandTotalAttributes.ToString & " attributes from " & UCase(mstrDCName)
                            strMessage = Percentage(GrandTotalAttributes, CurrentAttributeCount).ToString & " % completed"
                            objStatusUpdater.ReportProgress(strStatus, strMessage, CurrentAttributeCount)

                            ' Dictionary.Add throws on a name already present. A duplicate
                            ' therefore aborts the whole collection through the generic handler
                            ' instead of being skipped.
                            dictResult.Add(propAttribute.Name, AttributeInfo.GetObject(propAttribute, "Mandatory"))
                            propAttribute.Dispose()

                        Next 'mandatory object

                        If Not IsMandatoryPropertiesOnly Then
                            For Each propAttribute In objSchemaClass.OptionalProperties
                                ' The counter advances before the exclusion check, so excluded
                                ' names still move the progress count toward the total.
                                CurrentAttributeCount += 1

                                strStatus = "Retrieving " & CurrentAttributeCount.ToString & " of " & GrandTotalAttributes.ToString & " attributes from " & UCase(mstrDCName)
                                strMessage = Percentage(GrandTotalAttributes, CurrentAttributeCount).ToString & " % completed"
                                objStatusUpdater.ReportProgress(strStatus, strMessage, CurrentAttributeCount)
                                'if this attribute has to be excluded go for the next one, if exists
                                If Not ExcludeThese.Contains(propAttribute.Name) Then
                                    dictResult.Add(propAttribute.Name, AttributeInfo.GetObject(propAttribute, "Optional"))
                                    propAttribute.Dispose()
                                End If
                            Next
                        End If
                    End If
                End If

                '' Choose the type of collection to be returned to the efature report.
                If collectionType <> CollectionTypeEnum.None Then
                    'Get the keys here

                    Dim lstForKeys As New List(Of String)(dictResult.Keys)

                    Select Case collectionType
                        Case CollectionTypeEnum.Array
                            Return GetDesiredCollection(lstForKeys, Common.CollectionTypeEnum.Array)
                        Case CollectionTypeEnum.GenericList
                            'This could be nothing but same as the default.
                            Return lstForKeys
                        Case Else
                            Return Nothing
                    End Select
                End If

                'If the option of returning collection is opted out then we get this.
                Return dictResult


            Catch UnauthorizedEx As UnauthorizedAccessException
                ' Rethrown untouched so that PrepareReport writes the Access Denied error row.
                ' Every other exception is handled below, and this method returns Nothing.
                Throw

            Catch ex As Exception
                DirectoryHelpers.WriteToLog(Err.Number, "Error occured for DC name" & mstrDCName & "Error message - " & ex.Message, MODULE_NAME, "GetAttributes")
                SetReportCollectionStatus(mstrDomainName, mstrDCName, mstrReportID, mstrReportName, mstrReportDBPath, "E")
                'ADD ERROR TO THE LIST
                SetErrorInfo(mstrReportDBPath, mstrDCName, mstrDCName, mstrReportID, "Error occured while collecting attributes for" & Space(1) & Quotes(mstrLDAPName), Err.Number, ex.Message, MODULE_NAME, "GetAttributes")
                GetAttributes = Nothing

            Finally
                ' Placed in Finally so the schema class is disposed on every return path and on
                ' the rethrow.
                If objSchemaClass IsNot Nothing Then objSchemaClass.Dispose()
            End Try

        End Function
        Public Sub FillToDataBase(ByVal colAttributes As Dictionary(Of String, AttributeInfo), ByVal strTableName As String)
            Dim ObjADOConnection As Object = Nothing
            Dim ObjADORs As Object = Nothing
            'Open the Connection
            Try
                If colAttributes IsNot Nothing Then

                    If OpenConnection(ObjADOConnection, mstrReportDBPath) Then
                        'Get Object of Recordset.
                        If OpenRecordSet(ObjADORs, "Select * from " & strTableName, ObjADOConnection, ActiveDirectoryConstants.CursorType.adOpenDynamic, ActiveDirectoryConstants.LockType.adLockPessimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then
                            'Get the Attributes... Get them before Add New

                            For Each pair As KeyValuePair(Of String, AttributeInfo) In colAttributes

                                ' An entry with no AttributeInfo gets a log line and an error row.
                                ' Entries with SecurityDescriptor syntax are skipped without any
                                ' row.
                                If pair.Value IsNot Nothing Then
                                    'Not interested in these type of attributes.
                                    If pair.Value.Syntax <> ActiveDirectorySyntax.SecurityDescriptor Then
                                        '' Add records
                                        ObjADORs.Addnew()
                                        ObjADORs("DomainName") = mstrDomainName
                                        ObjADORs("HostName") = mstrDCName
                                        ObjADORs("TargetHostName") = mstrDCName
                                        ObjADORs("Attribute LDAP Name") = pair.Key
                                        ObjADORs("Attribute Common Name") = pair.Value.CommonName
                                        ObjADORs("Priority") = pair.Value.Priority
                                        ObjADORs("IsInGlobalCatalog") = pair.Value.IsInGlobalCatalog
                                        ObjADORs("IsSingleValued") = pair.Value.IsSingleValued
                                        ObjADORs("Syntax") = pair.Value.Syntax
                                        ObjADORs.Update()
                                    End If  'If syntax  is not security descriptor
                                Else
                                    DirectoryHelpers.WriteToLog(0, "No Info returned for LDAPNAme" & pair.Key, MODULE_NAME, "FillToDataBase")
                                    SetErrorInfo(mstrReportDBPath, mstrDCName, mstrDCName, mstrReportID, "Error occured while collecting" & pair.Key & " attribute for" & Space(1) & Quotes(mstrLDAPName), Err.Number, "Try Refreshing afer some time", MODULE_NAME, "FillToDataBase")
                                End If 'If of collection type object.
                            Next 'pair
                            ' Status D is written only after the connection and recordset opened
                            ' and every row was added. An exception on any row sends control to
                            ' the handler, which writes E instead.
                            SetReportCollectionStatus(mstrDomainName, mstrDCName, mstrReportID, mstrReportName, mstrReportDBPath, "D")
                        End If
                    End If
                End If
            Catch ex As Exception
                DirectoryHelpers.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "FillToDataBase")
                SetReportCollectionStatus(mstrDomainName, mstrDCName, mstrReportID, mstrReportName, mstrReportDBPath, "E")
            Finally
                ' The recordset is closed before the connection that owns it.
                CloseRecordset(ObjADORs, True)
                CloseConnection(ObjADOConnection)
            End Try
        End Sub

        Public Function SelectSuitableConnectionFormat(ByVal strDCName As String, ByVal strUserName As String, ByVal strPassword As String) As System.DirectoryServices.ActiveDirectory.DirectoryContext
            Dim ctxRootDSE As System.DirectoryServices.ActiveDirectory.DirectoryContext = Nothing
            Dim strReturnDnsName As String = String.Empty
            Dim objSchema As Object = Nothing

            OpenContext(DirectoryContextType.DirectoryServer, strDCName, strUserName, strPassword, ctxRootDSE)


            Try
                If Not ctxRootDSE Is Nothing Then
                    ' GetSchema is only a probe that the server answers and accepts the
                    ' credentials. The schema object is discarded, and the context is what callers
                    ' use.
                    objSchema = ActiveDirectorySchema.GetSchema(ctxRootDSE)
                    Return ctxRootDSE
                Else
                    'STOP FOR NOW
                    Exit Try
                End If

            Catch ex As ActiveDirectoryServerDownException
                'REALLY FROM LIMITATION IF THE CONNECTION IS ESTABLISHED USING A DISTINGUISHED NAME OF THE DOMAIN
                'DOESN'T TELL ANYTHING (BUT, FROM THEIR POINT OF VIEW THEY ARE NOT WRONG). THEY SAY, AS WE ARE NO ABLE TO LOCATE A DC IN THIS DOMAIN
                DirectoryHelpers.WriteToLog(Err.Number, ex.Message & "-using the dc name" & strDCName, MODULE_NAME, "selectsuitableconnectionformat")

                'NOW, IF WE TRY WITH DISTINGUISHCED NAME, WE ALWAYS GET ACTIVEDIRECTORYSERVERDOWN EXCEPTION.

                'SOLUTION - WE COULD TAKE A LIST OF ALL DC'S FROM THE DOMAIN. AND GET SCHEMA INFORMATION USING EACH DC, 
                'UNTIL WE SUCCEED.

                ctxRootDSE = Nothing
                objSchema = Nothing

                'GET A DC FROM THE LIST
                'ONCE WE FIND A DC, GET ITS DNS HOST NAME.

                strReturnDnsName = GetDomainControllerProperties(strDCName, strUserName, strPassword, "dnsHostName")

                'CONNECT USING DNSHOSTNAME
                If strReturnDnsName IsNot Nothing Then

                    OpenContext(DirectoryContextType.DirectoryServer, strReturnDnsName, strUserName, strPassword, ctxRootDSE)
                    ' If this second GetSchema throws, the exception leaves the method, because a
                    ' Catch block's own exceptions are not caught by its sibling Catch clauses.
                    ' GetAttributes' generic handler then records status E.
                    objSchema = ActiveDirectorySchema.GetSchema(ctxRootDSE)
                End If
                Return ctxRootDSE
            Catch UnauthorizedAccessEx As UnauthorizedAccessException
                ' Rethrown so that GetAttributes passes it on and PrepareReport records it as
                ' Access Denied rather than as a generic error.
                Throw New UnauthorizedAccessException()
            Catch ex As Exception
                DirectoryHelpers.WriteToLog(Err.Number, ex.Message & "-using the dc name" & strDCName, MODULE_NAME, "selectsuitableconnectionformat")
                ctxRootDSE = Nothing
            Finally
                objSchema = Nothing
            End Try

            ' Reached when OpenContext left the context as Nothing or when a non-server-down error
            ' was logged. GetAttributes then skips collection.
            Return Nothing
        End Function

        ''' <summary>
        ''' The return value is not used by the callers here. They check whether ctx is still
        ''' Nothing instead.
        ''' </summary>
        Public Function OpenContext(ByRef ctxType As DirectoryContextType, ByRef strDCName As String, ByRef strConnectAsUserName As String, ByRef strConnectAsPassword As String, ByRef ctx As Object) As Boolean
            Try
                ' An empty password builds a context with no credentials. The connection then uses
                ' the current Windows identity, and the user name is ignored.
                If Not String.IsNullOrEmpty(strConnectAsPassword) Then
                    ctx = New DirectoryContext(ctxType, strDCName, strConnectAsUserName, strConnectAsPassword)
                Else
                    ctx = New DirectoryContext(ctxType, strDCName)
                End If
                Return True
            Catch ex As Exception
                DirectoryHelpers.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "OpenContext")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing when the DC name is empty, the rootDSE lacks the property, or the read
        ''' fails.
        ''' </summary>
        Public Function GetDomainControllerProperties(ByVal strDCName As String, ByVal strUserName As String, ByVal strPassWord As String, ByVal strPropertyName As String) As String
            '' Get the dns name of the specified DC

            Dim retValue As String = Nothing
            Dim objDirectoryEntry As DirectoryEntry = Nothing
            Dim strPath As String = String.Empty

            Try
                If Not String.IsNullOrEmpty(strDCName) Then

                    ' The rootDSE of that server is read without a naming context, so it works
                    ' before the domain's distinguished name is known.
                    strPath = "LDAP://" & strDCName & "/rootDSE"
                    DirectoryHelpers.OpenDirectoryEntryObject(strPath, strUserName, strPassWord, AuthenticationTypes.Secure, objDirectoryEntry)

                    If Not objDirectoryEntry Is Nothing Then
                        If objDirectoryEntry.Properties.Contains(strPropertyName) Then
                            retValue = CType(objDirectoryEntry.Properties(strPropertyName).Value, String)
                        Else
                            DirectoryHelpers.WriteToLog(Err.Number, "Property name doesn't exists. Propertyname =" & strPropertyName & "DC Name = " & strDCName, MODULE_NAME, "GetDomainControllerProperties")
                        End If

                    End If
                End If
                Return retValue
            Catch ex As Exception
                DirectoryHelpers.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetDomainControllerProperties")
                Return Nothing
            Finally
                If objDirectoryEntry IsNot Nothing Then objDirectoryEntry.Dispose()
                strPath = String.Empty

            End Try
        End Function

#End Region

    End Class
End Namespace
