' Collects the values of a configured set of directory attributes for every enumerated object of
' one class on one host and builds a single report table from them. CollectData opens a status
' dialog that is handed this object and PrepareReport as its callback procedure. PrepareReport
' reads the matching rows of tblADEnum, binds to each object and puts one row per attribute value
' into a DataSet that holds one DataTable per attribute. ConsolidateToSingleTable then copies
' those tables into a temporary Access database, joins them on the object's fully qualified name
' and writes the result into the report database. Every run ends by inserting a "D", "C" or "E"
' row into tblStatus, and the cancel flag set by the dialog's event is read only between objects.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.COMException
Imports System.DirectoryServices
Imports System.Windows.Forms
Imports ActiveDirectory
Imports ActiveDirectory.DirectoryHelpers


Namespace ARKADCollectionCOM.Schema
    ''' <summary>
    ''' Represents a component that is used to retrieve the dynamic properties
    ''' from Active Directory objects
    ''' </summary>
    Public Class DynamicPropertyValueCollector
        Implements ARKADCollectionCOM.Support.Common.IConnectionProperies

        'Default variable declarations and properties
        Private _ComputerName As String
        Private _DomainName As String
        Private _UserName As String
        Private _Password As String
        Private _ReportName As String
        Private _DataBasePath As String
        ''' <summary>
        ''' Path of the database holding tblADEnum, the list of enumerated objects that
        ''' PrepareReport filters by class and host.
        ''' </summary>
        Private _EnumDatabasePath As String
        ''' <summary>
        ''' Scratch Access database: CreateCollectionTable creates it when absent, and
        ''' ConsolidateToSingleTable deletes it in its Finally block, so each run starts with a new
        ''' file.
        ''' </summary>
        Private _TemporaryDBPath As String
        Private _strReportTableName As String
        Private _strTableAttributeInfo As String
        ''' <summary>
        ''' LDAP class name used in the tblADEnum filter. "domainDNS" triggers the domain adjustment
        ''' and "foreignSecurityPrincipal" changes how GetFQDN is called.
        ''' </summary>
        Private _strObjectClassLDAPName As String
        ''' <summary>
        ''' Written as the ReportID column of the tblStatus row.
        ''' </summary>
        Private _strCoreReportID As String
        ''' <summary>
        ''' Keys are passed to the directory as attribute names, while each value's CommonName names
        ''' a DataTable and its value column. Parse must return keys equal to those CommonName
        ''' values, because FillDataSetWithAttributeDetails finds its tables by those keys.
        ''' </summary>
        Private _objAttributesInfo As Dictionary(Of String, ARKADCollectionCOM.Support.AttributeInfo) = Nothing
        ''' <summary>
        ''' Declared WithEvents so objStatusUpdater_OnCancelClicked receives the dialog's cancel
        ''' event. It is created again in each CollectData call.
        ''' </summary>
        Private WithEvents objStatusUpdater As ARKADCollectionCOM.Support.StatusUpdater = Nothing
        ''' <summary>
        ''' Set only by the cancel handler and never cleared. Once set, the object loop stops and
        ''' the final status becomes "C".
        ''' </summary>
        Private _blnIsCancelled As Boolean
        Private _blnErrorOnCollection As Boolean

#Region "Default Properties"
        Public Property DataBasePath() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.DataBasePath
            Get
                Return _DataBasePath
            End Get
            Set(ByVal value As String)
                _DataBasePath = value
            End Set
        End Property


        ''' <summary>
        ''' Backs _ComputerName. The value is used as HostName in the tblADEnum filter and in every
        ''' collected row, and as the server for the naming context lookup.
        ''' </summary>
        Public Property DCName() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.DCName
            Get
                Return _ComputerName
            End Get
            Set(ByVal value As String)
                _ComputerName = value
            End Set
        End Property

        Public Property DomainName() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.DomainName
            Get
                Return _DomainName
            End Get
            Set(ByVal value As String)
                _DomainName = value
            End Set
        End Property

        Public Property PassWord() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.PassWord
            Get
                Return _Password
            End Get
            Set(ByVal value As String)
                _Password = value
            End Set
        End Property

        Public Property ReportName() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.ReportName
            Get
                Return _ReportName
            End Get
            Set(ByVal value As String)
                _ReportName = value
            End Set
        End Property

        Public Property UserName() As String Implements ARKADCollectionCOM.Support.Common.IConnectionProperies.UserName
            Get
                Return _UserName
            End Get
            Set(ByVal value As String)
                _UserName = value
            End Set
        End Property

        ''' <summary>
        ''' Must point at the database holding tblADEnum. For the domainDNS class, every row of that
        ''' table is deleted and replaced.
        ''' </summary>
        Public Property EnumDBPath() As String
            Get
                Return _EnumDatabasePath
            End Get
            Set(ByVal value As String)
                _EnumDatabasePath = value
            End Set
        End Property

        ''' <summary>
        ''' Name of the table created in DataBasePath by the final SELECT ... INTO, which fails if a
        ''' table of that name already exists there.
        ''' </summary>
        Public Property ReportTableName() As String
            Get
                Return _strReportTableName
            End Get
            Set(ByVal value As String)
                _strReportTableName = value
            End Set
        End Property

        Public Property TableAttributeInfo() As String
            Get
                Return _strTableAttributeInfo
            End Get
            Set(ByVal value As String)
                _strTableAttributeInfo = value
            End Set

        End Property

        ''' <summary>
        ''' Compared case-insensitively with "domainDNS" and "foreignSecurityPrincipal" in
        ''' PrepareReport.
        ''' </summary>
        Public Property ObjectClassLDAPName() As String
            Get
                Return _strObjectClassLDAPName
            End Get
            Set(ByVal value As String)
                _strObjectClassLDAPName = value
            End Set
        End Property

        ''' <summary>
        ''' Deleted at the end of every consolidation, so anything else kept in this file is lost.
        ''' </summary>
        Public Property TemporaryDBPath() As String
            Get
                Return _TemporaryDBPath
            End Get
            Set(value As String)
                _TemporaryDBPath = value
            End Set
        End Property

        ''' <summary>
        ''' Backs _strCoreReportID.
        ''' </summary>
        Public Property UniqueID() As String
            Get
                Return _strCoreReportID
            End Get
            Set(value As String)
                _strCoreReportID = value
            End Set
        End Property

#End Region

#Region "New"
        ''' <summary>
        ''' Instantiates a new instance of DynamicPropertyValueCollector class
        ''' </summary>
        ''' <param name="AttributeInfo">Dictionary containing the attribute info
        ''' and it's properties</param>
        Public Sub New(ByVal AttributeInfo As Dictionary(Of String, ARKADCollectionCOM.Support.AttributeInfo))
            ' The reference is kept rather than copied. A Nothing dictionary makes PrepareReport
            ' fail on its first line, which is logged and marks the run "E".
            Me._objAttributesInfo = AttributeInfo
        End Sub
#End Region

        ''' <summary>
        ''' Module name passed to WriteToLog by every method here except SetReportCollectionStatus.
        ''' </summary>
        Private mstrModuleName As String = "ARKADDataCOM-DynamicPropertyValueCollector"

        ''' <summary>
        ''' Prefix of the status INSERT. SetReportCollectionStatus appends the five quoted values
        ''' and the closing parenthesis.
        ''' </summary>
        Private Const mstrCONSTINSERTADSIQMSREPORTENTRY As String = "Insert into tblStatus ([DomainName], " & _
                                                                     "[HostName], [ReportID], " & _
                                                                     "[ReportName], " & _
                                                                     "[ReportStatus]) Values("

#Region "Public Functions/Subroutines"
        ''' <summary>
        ''' Default procedure to call the DynamicPropertyValueCollector class functionalities
        ''' </summary>
        ''' <param name="IsScheduleMode">Boolean parameter to check whether the class is invoked
        ''' by the scheduler or not</param>
        Public Sub CollectData(ByVal IsScheduleMode As Boolean)

            '---- create the status updater info
            Dim objStatusUpdaterInfo As New Support.StatusUpdaterInfo

            ' The info names PrepareReport as the callback and hands over this object. Schedule
            ' mode is passed as the synchronous flag, so a scheduled run can use the same entry
            ' point as an interactive one.
            With objStatusUpdaterInfo
                .DataCollectorObject = Me
                .CallBackProcedureName = "PrepareReport"
                .StatusUpdaterType = Support.Common.StatusUpdaterTypeEnum.ShowNormalWithPercantage
                .IsCancelButtonNeeded = True
                .ISSynchronousMode = IsScheduleMode
            End With

            ' A new updater is made on every call. Because the field is WithEvents, the cancel
            ' handler follows the newest instance.
            Me.objStatusUpdater = New Support.StatusUpdater

            Me.objStatusUpdater.StatusUpdaterInfo = objStatusUpdaterInfo

            '---- Invoke the status updater
            Me.objStatusUpdater.ShowDialog()
        End Sub

        ''' <summary>
        ''' This procedure will collect the relavent data from
        ''' the active directory and fill in to the database.
        ''' </summary>
        Public Sub PrepareReport()

            ' create a set of data objects
            Dim objNewDBConnection As Object = Nothing
            Dim objNewDBRecordset As Object = Nothing

            ' Every failure inside this block ends in the Catch, which logs it and writes status
            ' "E". The Finally then closes the databases and the dialog in every case, including
            ' the early Exit Sub.
            Try

                '---- Collects the required data from Active Directory
                ''------------------------------------------------------------------------------------------
                '### Code Added to collect one field name at a time and also collect 'null' values
                Dim strAttributeArray() As String
                Dim objKeyValueList As List(Of String) = Nothing
                ' The attribute names come from the dictionary's keys, in its enumeration order,
                ' and are turned into a String array for RefreshCache and
                ' GetPropertyResultsForDirectoryEntry.
                objKeyValueList = New List(Of String)(Me._objAttributesInfo.Keys)


                strAttributeArray = CType(Support.Common.GetDesiredCollection(objKeyValueList, _
                                                                              Support.Common.CollectionTypeEnum.Array), _
                                                                              String())
                '-------------------------------------------------------------------------------------------

                ''------------------------------------------------------
                '### Code added to avoid 'enumDomain' calls
                If String.Compare(Me._strObjectClassLDAPName, "domainDNS", True) = 0 Then
                    ' For the domain class, tblADEnum is rewritten to hold a single row for the
                    ' domain itself, so the generic loop below handles the domain object like any
                    ' enumerated object.
                    If Not PerformDatabaseAdjustmentForDomainClass() Then
                        Call WriteToLog(0, _
                                        "Temporary database for domain is not filled with data", _
                                        mstrModuleName, _
                                        "PrepareReport")
                        ' No status row is written on this path. The Finally block still closes
                        ' the dialog.
                        Exit Sub
                    End If
                End If
                ''-----------------------------------------------
                '# Creating a dataset
                Dim objDataSet As New DataSet
                '# Creating the DataTable structure in TemporaryDB
                CreateCollectionTable(objDataSet)


                ' Matches rows by both class and host, with each value wrapped by Quotes.
                ' GetRecordCount and the recordset query below use the same filter.
                Dim strFilter As String
                '---- Sets up the filter criteria based upon the selection provided by the user
                strFilter = "[ClassName]=" & Quotes(Me._strObjectClassLDAPName) & Space(1) & _
                            "And [HostName]=" & Quotes(Me._ComputerName)

                ' if the number of objects that get selected based upon the
                ' above criteria is zero then dont proceed with the collection
                ' of attributes
                Dim vlngRecordCount As Integer = GetRecordCount("tblADEnum", _
                                                                Me._EnumDatabasePath, _
                                                                strFilter)

                ' With no matching objects, the loop is skipped but consolidation still runs on
                ' the empty tables, so an empty report table is created and the status is "D".
                If vlngRecordCount > 0 Then

                    '---- Sets the current status to the main dialog
                    objStatusUpdater.ReportProgress("Enumerating directory structure. Please wait...", _
                                                    "", _
                                                    0)

                    '---- Connects to the database and extracts the relevant records to be handled
                    If OpenConnection(objNewDBConnection, _
                                      Me._EnumDatabasePath) Then

                        Dim strSqlQuery As String

                        ' Reuses strFilter so the rows read are exactly those counted above.
                        strSqlQuery = "Select * from tblADEnum Where " & strFilter

                        ' A server-side dynamic cursor with pessimistic locking is used. The loop
                        ' only reads and moves forward through it.
                        If OpenRecordSet(objNewDBRecordset, _
                                         strSqlQuery, _
                                         objNewDBConnection, _
                                         ActiveDirectoryConstants.CursorType.adOpenDynamic, _
                                         ActiveDirectoryConstants.LockType.adLockPessimistic, _
                                         ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then


                            ' One parser is built from the attribute dictionary and reused for
                            ' every object.
                            Dim vAttributeInfo As New Support.AttributeInfo(Me._objAttributesInfo)

                            ' Cancellation is checked once per object, before any work on it, so
                            ' an object already being processed is always finished first.
                            Do While Not objNewDBRecordset.Eof

                                If Me._blnIsCancelled Then
                                    Exit Do
                                End If

                                ' ADsPath is what gets bound. Name appears only in progress text,
                                ' log messages and the "Object Name" column.
                                Dim strAdsPath As String = CType(objNewDBRecordset("ADsPath").Value, String)
                                Dim strName As String = CType(objNewDBRecordset("Name").Value, String)

                                objStatusUpdater.ReportProgress("Collecting 'Dynamic Attributes' report for " & _
                                                                Quotes(UCase(Me._DomainName)), _
                                                                "Processing " & strName, _
                                                                0)


                                Dim objADObject As DirectoryEntry

                                ' Objects that cannot be bound are skipped without a log entry
                                ' here, and the loop moves to the next record.
                                If OpenDirectoryEntryObject(strAdsPath, _
                                                            Me._UserName, _
                                                            Me._Password, _
                                                            AuthenticationTypes.Secure, _
                                                            objADObject) Then


                                    Dim objCollectedAttributes As Dictionary(Of String, Object) = Nothing


                                    ' The FQDN is the key on which the per-attribute tables are
                                    ' later joined, so rows of different attributes meet only when
                                    ' their FQDN strings are identical.
                                    Dim strFQDN As String = DirectoryServiceUtilities.GetFQDN(strAdsPath, _
                                                                     Me._UserName, _
                                                                    Me._Password, _
                                                                    String.Compare(Me._strObjectClassLDAPName, "foreignSecurityPrincipal", True) = 0)

                                    ' RefreshCache loads just the requested attributes, including
                                    ' constructed ones that a plain bind would not load. A failure
                                    ' is logged and collection still continues from whatever the
                                    ' cache holds.
                                    Try
                                        objADObject.RefreshCache(strAttributeArray)

                                    Catch objException As Runtime.InteropServices.COMException
                                        Call WriteToLog(Err.Number, _
                                                        "Runtime.InteropServices.COMException on object name - " & strName & Space(1) & objException.Message, _
                                                        mstrModuleName, _
                                                        "PrepareReport")
                                    Catch ex As Exception
                                        Call WriteToLog(Err.Number, _
                                                        "On object name - " & strName & Space(1) & ex.Message, _
                                                        mstrModuleName, _
                                                        "PrepareReport")
                                    End Try


                                    ' The final True argument is passed through to the helper.
                                    ' Only a non-Nothing result dictionary is parsed and stored.
                                    If DirectoryServiceUtilities.GetPropertyResultsForDirectoryEntry(objADObject, _
                                                                           strAttributeArray, _
                                                                           objCollectedAttributes, _
                                                                           True) Then

                                        If Not objCollectedAttributes Is Nothing Then

                                            ' Parse converts raw values to the stored form. Its
                                            ' keys select the DataTables in
                                            ' FillDataSetWithAttributeDetails.
                                            Dim objEquivalentAttributes As Dictionary(Of String, Object) = vAttributeInfo.Parse(objCollectedAttributes, True)

                                            FillDataSetWithAttributeDetails(objDataSet, objEquivalentAttributes, strName, strFQDN)


                                        End If
                                    End If
                                    ' Disposed even when no attributes were read. Objects that
                                    ' failed to bind never reach this line.
                                    objADObject.Dispose()
                                End If

                                ' Reached for bound and unbound objects alike, so a failed object
                                ' never stalls the loop.
                                objNewDBRecordset.MoveNext()
                            Loop
                        End If
                    End If
                End If

                'Perform Database Operation on the filled Dataset and
                'create a new SQL database for the final report view

                Cursor.Current = Cursors.WaitCursor

                ' When consolidation reports success the cancel flag picks "D" or "C"; a failed
                ' consolidation marks the run "E".
                If ConsolidateToSingleTable(objDataSet) Then

                    ' The cancel flag decides between "D" and "C" only after consolidation
                    ' succeeds. A cancelled run therefore still produces a report table from the
                    ' objects gathered before the click.
                    If Not Me._blnIsCancelled Then
                        '' Sets the 'Success' report collection status to the Status table for the this
                        '' sub process
                        Call SetReportCollectionStatus(Me._DomainName, _
                                                       Me._ComputerName, _
                                                       Me._strCoreReportID, _
                                                       Me._ReportName, _
                                                       Me._DataBasePath, _
                                                       "D")

                    Else
                        '' Sets the 'Cancelled' report collection status to the Status table for the this
                        '' sub process

                        '' Updates tblStatus table
                        Call SetReportCollectionStatus(Me._DomainName, _
                                                       Me._ComputerName, _
                                                       Me._strCoreReportID, _
                                                       Me._ReportName, _
                                                       Me._DataBasePath, _
                                                       "C")

                    End If

                    ' Disposed only on the success path. On the failure path the exception leaves
                    ' this block first.
                    objDataSet.Dispose()
                Else
                    ' The handler below logs this and marks the run "E".
                    Throw New InvalidOperationException("The dynamic attributes were not consolidated into " & Me.ReportTableName)
                End If

                Cursor.Current = Cursors.Default

            Catch objException As Exception
                ' Err.Number is logged alongside the .NET exception message. Any exception from
                ' collection or consolidation reaches this handler.
                Call WriteToLog(Err.Number, _
                                objException.Message, _
                                mstrModuleName, _
                                "PrepareReport")

                '-- Sets the 'Error' report collection status to the Status table for the this
                '-- sub process
                Call SetReportCollectionStatus(Me._DomainName, _
                                               Me._ComputerName, _
                                               Me._strCoreReportID, _
                                               Me._ReportName, _
                                               Me._DataBasePath, _
                                               "E")


            Finally

                '---- Disconnects from databases
                Call CloseConnection(objNewDBConnection)
                ' The connection is closed through CloseConnection before its recordset is passed
                ' to CloseRecordset.
                Call CloseRecordset(objNewDBRecordset, True)

                ' Closing the dialog here ends the status display whether the run finished, was
                ' cancelled or failed.
                If Not Me.objStatusUpdater Is Nothing Then
                    Me.objStatusUpdater.CloseDialog()
                End If

                Cursor.Current = Cursors.Default

            End Try

        End Sub

        ''' <summary>
        ''' Updates the report generation status to the status table.
        ''' </summary>
        Public Sub SetReportCollectionStatus(ByRef strDomainName As String, _
                                             ByRef strHostName As String, _
                                             ByRef strReportID As String, _
                                             ByRef strReportName As String, _
                                             ByRef strReportDBName As String, _
                                             ByRef strStatus As String)

            '---- Updates tblStatus table
            On Error GoTo L1

            ' The value is passed in ADO Execute's third position, the Options argument, where
            ' adExecuteNoRecords tells ADO the statement returns no rows.
            Dim vRecordsTouched As Short = ActiveDirectoryConstants.AdoExecuteOptions.adExecuteNoRecords

            Dim dbCon As Object = Nothing

            ' A fresh ADODB connection is created for each status write, independent of the
            ' connections PrepareReport uses.
            dbCon = CreateObject("ADODB.Connection")

            ' strReportDBName is the report database path, so tblStatus must exist in the same
            ' file as the report table.
            If OpenConnection(dbCon, strReportDBName) Then

                ' Builds Insert into tblStatus (...) Values(domain, host, id, name, status), with
                ' each value passed through Quotes. For example, a successful run writes status
                ' "D".
                dbCon.Execute(mstrCONSTINSERTADSIQMSREPORTENTRY & _
                              Quotes(strDomainName) & "," & _
                              Quotes(strHostName) & "," & _
                              Quotes(strReportID) & "," & _
                              Quotes(strReportName) & "," & _
                              Quotes(strStatus) & ")", , vRecordsTouched)

                Call CloseConnection(dbCon)

            End If
' Reached from both the normal path and the error path through Resume L0, so the connection is
' always released.
L0:
            If Not dbCon Is Nothing Then Call CloseConnection(dbCon)
            Exit Sub

' Logs under "mGlob-DataCom" instead of mstrModuleName. The error is not raised further, so a
' failed status write never stops the caller.
L1:
            Call WriteToLog(Err.Number, _
                            Err.Description, _
                            "mGlob-DataCom", _
                            "SetReportCollectionStatus")

            ' Resume clears the error state before the cleanup at L0 runs.
            Resume L0

        End Sub

        ''' <summary>
        ''' Returns the default naming context for the specified server using the specified
        ''' security credentials.
        ''' </summary>
        ''' <param name="strServerName">Specifies the name of the server to
        ''' query.
        ''' </param>
        ''' <param name="strUserName">Specifies the name of the user whose
        ''' credentials are used to query the server, or an empty string
        ''' to use the credentials of the user under which this process
        ''' is running.
        ''' </param>
        ''' <param name="strPassword">Specifies the password used with the
        ''' <paramref name="strUserName" /> to query the server. If
        ''' <paramref name="strUserName" /> is an empty string, 
        ''' <paramref name="strPassword" /> is ignored and the credentials
        ''' of the current process are used instead.
        ''' </param>
        ''' <param name="strDefaultNamingContext">Used to return the 
        ''' distinguished name of the default naming context.
        ''' </param>
        ''' <param name="varErrorInfo">Used to return information if
        ''' the function fails. It is a single dimension array, with the 
        ''' first element containing the error number, and the second
        ''' element containing the error description.
        ''' </param>
        ''' <returns>Returns a nonzero value if the function succeeds.
        ''' The user can then use the strDefaultNamingContext output
        ''' parameter to retrieve the default naming context. Returns a
        ''' value of False if an error occurred.
        ''' </returns>
        Public Function GetDefaultNamingContext( _
                           ByVal strServerName As String, _
                           ByVal strUserName As String, _
                           ByVal strPassword As String, _
                           ByRef strDefaultNamingContext As String, _
                           ByRef varErrorInfo As Object) As Boolean

            '-------------------------------------------------------------
            '          Retrieve the Default Naming Context of a specified directory server.

            On Error GoTo L1

            '-- Initialize strDefaultNamingContext.
            Dim strDefaultNamespace As String = ""
            ' Cleared first so that callers never see a value left over from an earlier call when
            ' the lookup fails.
            strDefaultNamingContext = String.Empty

            '-- Retrieve the default naming context.
            If DirectoryNaming.GetNamingContextDistinguishedName(strServerName, _
                                                 strUserName, _
                                                 strPassword, _
                                                 "defaultNamingContext", _
                                                 strDefaultNamespace, _
                                                 varErrorInfo) Then


                strDefaultNamingContext = "LDAP://" & strServerName & "/" & strDefaultNamespace
                GetDefaultNamingContext = True
            Else
                ' The function value is still False here, and varErrorInfo holds whatever the
                ' naming helper returned.
                Exit Function
            End If


L0:
            Exit Function

L1:
            ' The number and description are saved before WriteToLog runs, so the values copied
            ' into varErrorInfo are those of the original error.
            Dim vNumber As Integer = Err.Number
            Dim vDesc As String = Err.Description


            Call WriteToLog(vNumber, _
                            vDesc, _
                            mstrModuleName, _
                            "GetDefaultNamingContext")

            GetDefaultNamingContext = False
            strDefaultNamingContext = String.Empty
            ' Makes a two-element array: index 0 holds the error number and index 1 holds the
            ' description.
            ReDim varErrorInfo(1)


            varErrorInfo(0) = vNumber
            varErrorInfo(1) = vDesc

            ' Resume L0 leaves through the shared exit, so the function returns False with an
            ' empty context.
            Resume L0

        End Function

        ''' <summary>
        ''' Replaces the whole content of tblADEnum with one row describing the domain: host DCName,
        ''' the domain's "name" attribute, its naming context path as ADsPath, and class domainDNS.
        ''' The function returns True only when that row has been written. Any other result makes
        ''' PrepareReport log the problem and stop.
        ''' </summary>
        Private Function PerformDatabaseAdjustmentForDomainClass() As Boolean

            Dim objNewDBConnection As Object = Nothing
            Dim objNewDBRecordset As Object = Nothing

            Try
                Dim strDefaultDomainContainer As String
                Dim varErrorInfo As Object

                ''-- Retrieve the default naming context for the selected domain
                If Me.GetDefaultNamingContext(Me.DCName, Me.UserName, Me.PassWord, strDefaultDomainContainer, varErrorInfo) Then
                    Dim strDefaultDomainName As String

                    Dim objDomain As DirectoryEntry

                        '-- Calls the function that will in turn gives a DirectoryEntry
                        '-- object to be returned with which we are going to bind to the
                        '-- domain directory
                        If OpenDirectoryEntryObject(strDefaultDomainContainer, _
                                                    Me.UserName, _
                                                    Me.PassWord, _
                                                    AuthenticationTypes.Secure, _
                                                    objDomain) Then
                          ' Using disposes the domain entry once its name has been read. If the
                          ' bind fails, the name stays unset and the row is still written with an
                          ' empty Name.
                          Using objDomain

                            ''-- Get the name property
                            DirectoryServiceUtilities.GetPropertyResultsForDirectoryEntry(objDomain, _
                                                                New String() {"name"}, _
                                                                strDefaultDomainName, _
                                                                False)

                          End Using
                        End If

                    ' The empty filter clears every row, not only rows for this host. This runs
                    ' once the naming context is known, even if the domain bind failed.
                    Call DeleteTableRows("tblADEnum", Me.EnumDBPath, "")

                    If OpenConnection(objNewDBConnection, Me.EnumDBPath) Then

                        ' The "where 1=2" condition returns no rows, giving an empty updatable
                        ' recordset that only carries the table's schema for AddNew.
                        If OpenRecordSet(objNewDBRecordset, _
                                         "Select * from tblADEnum where 1=2", _
                                         objNewDBConnection, _
                                         ActiveDirectoryConstants.CursorType.adOpenDynamic, _
                                         ActiveDirectoryConstants.LockType.adLockPessimistic, _
                                         ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then


                            ' The HostName and ClassName written here are exactly the values that
                            ' PrepareReport's filter looks for next.
                            objNewDBRecordset.AddNew()
                            objNewDBRecordset("HostName") = Me.DCName
                            objNewDBRecordset("Name") = strDefaultDomainName
                            objNewDBRecordset("ADsPath") = strDefaultDomainContainer
                            objNewDBRecordset("ClassName") = "domainDNS"
                            objNewDBRecordset.Update()

                            ' This line is the only place the function is set to True. Every other
                            ' path returns the default False.
                            PerformDatabaseAdjustmentForDomainClass = True

                        End If
                    End If
                End If

            Catch objException As Exception
                Call WriteToLog(Err.Number, _
                                objException.Message, _
                                mstrModuleName, _
                                "PerformDatabaseAdjustmentForDomainClass")

            Finally
                Call CloseRecordset(objNewDBRecordset, True)
                Call CloseConnection(objNewDBConnection)

            End Try

        End Function

        ''' <summary>
        ''' Performs the percentage calculation.
        ''' </summary>
        Public Function Percentage(ByRef BigCount As Integer, ByRef SmallCount As Integer) As Integer
            Dim mlngPercentage As Integer
            Try
                ' Integer division in VB yields a Double before CInt rounds it. For example, 3 of
                ' 4 gives 75, and 1 of 3 gives 33.33, which rounds to 33.
                mlngPercentage = CInt((SmallCount / BigCount) * 100)
            Catch
                ' A BigCount of zero gives NaN or Infinity, and CInt throws an OverflowException.
                ' That exception lands here, so the function returns 0.
                mlngPercentage = 0
            End Try

            Percentage = mlngPercentage
        End Function


#End Region

#Region "Database Related Functions/Subroutines"

        ''' <summary>
        ''' Writes each attribute's DataTable into the temporary database, then chains joins on the
        ''' FQDN column. Each step adds one more attribute column, and the last intermediate table
        ''' is copied into ReportTableName in DataBasePath. The function returns False when any join
        ''' or the final copy fails, and the temporary file is removed on every path.
        ''' </summary>
        Private Function ConsolidateToSingleTable(ByVal dbResult As DataSet) As Boolean
            '------------------------------------------------
            '### Code added to implement 'Query' based approach
            Dim objtblDBCon As Object = Nothing
            Dim objRS As Object = Nothing

            Try
                Dim tableName As String
                Dim tableNumber As Integer
                Dim strNewDBTableName As String
                Dim strJoinTableName As String
                Dim strFromTableName As String
                Dim dctDynamicAttributeList As New Dictionary(Of String, String)
                Dim strBaseTableName As String
                Dim strAttribute As String = "Fully qualified domain name of object"

                ' The cancel button is disabled before any tables are written, so a click cannot
                ' land in the middle of the database work. The flag read afterwards reflects only
                ' clicks made during collection.
                Me.objStatusUpdater.EnableCancelButton(False)

                objStatusUpdater.ReportProgress("Performing Database Operations ...", _
                                                "Storing dynamic attributes to database...", 0)

                ' Fills dctDynamicAttributeList with entries mapping each "tbl" table name to its
                ' bare attribute name. Errors from this call are rethrown and reach the Catch
                ' below.
                Call StoreToDatabaseFromDataset(dbResult, _
                                                dctDynamicAttributeList, _
                                                strAttribute)

                objStatusUpdater.ReportProgress("Preparing to consolidate ...", _
                                                "Gathering dynamic attributes...", 0)


                Dim strSQL As String

                ' Joining needs at least two tables. A single table is copied directly, and with
                ' none strBaseTableName stays unset.
                If dctDynamicAttributeList.Count > 1 Then

                    Dim dtStartTime As DateTime = DateTime.Now

                    For Each tableItem In dctDynamicAttributeList

                        ' tableNumber counts dictionary entries in enumeration order, starting at
                        ' 1.
                        tableNumber += 1

                        ' Entry 2 is skipped because step 1 already joins the first two tables.
                        ' With tables tblA, tblB and tblC, step 1 builds TemptblDynamic1 from tblA
                        ' plus B, and step 3 builds TemptblDynamic3 from TemptblDynamic1 plus C.
                        If tableNumber <> 2 Then

                            tableName = "TemptblDynamic" & tableNumber.ToString()

                            ' The first step reads the first two entries directly. The join table
                            ' and column come from entry index 1, not from the current item.
                            If tableNumber = 1 Then
                                'Simply to have have from table values as 'From'
                                With dctDynamicAttributeList
                                    strFromTableName = .Keys(0)
                                    strJoinTableName = .Keys(1)
                                    strNewDBTableName = .Values(1)
                                End With
                            Else
                                ' Later steps join the current entry's table and its attribute
                                ' column onto the previous intermediate table.
                                strJoinTableName = tableItem.Key
                                strNewDBTableName = tableItem.Value
                            End If

                            ' JoinField receives the attribute column to add, and BaseField
                            ' receives the FQDN column that both tables are matched on.
                            strSQL = GetSingleTableQueryStatement(strFromTableName, _
                                                                  strJoinTableName, _
                                                                  strNewDBTableName, _
                                                                  strAttribute, _
                                                                  Me.TemporaryDBPath, _
                                                                  tableName, _
                                                                  Me.DCName, _
                                                                  Me.DomainName)


                            ' The statement is a SELECT ... INTO, and any failure here aborts the
                            ' whole consolidation with False.
                            If Not ExecuteSQLCommand(CurrentPath(Me.TemporaryDBPath), _
                                                     "SELECT " & strSQL, _
                                                     True) Then Return False

                            ' Indexes the new table's FQDN column so the next join step can match
                            ' on it. The result of this index statement is not checked.
                            strSQL = "Create Index " & _
                                      Support.DataUtilities.GetBoundedWord("IDX_" & tableName, Nothing) & _
                                           Space(1) & "on " & _
                                           Support.DataUtilities.GetBoundedWord(tableName, Nothing) & _
                                           Space(1) & _
                                           "(" & Support.DataUtilities.GetBoundedWord(strAttribute, Nothing) & ")"

                            Call ExecuteSQLCommand(CurrentPath(Me.TemporaryDBPath), _
                                                   strSQL, _
                                                   True)


                            Dim percentComp As String

                            ' Reports how far through the dictionary the process is. For example,
                            ' step 3 of 4 tables shows "75 % completed".
                            percentComp = Percentage(dctDynamicAttributeList.Count, tableNumber).ToString() & Space(1) & "% completed"
                            objStatusUpdater.ReportProgress("Consolidating dynamic attributes ...", _
                                                            percentComp, 0)

                            ' The table just built becomes the left side of the next join, so the
                            ' columns accumulate from step to step.
                            strFromTableName = tableName

                        End If

                    Next

                    ' This holds the last intermediate table, which has every attribute column.
                    strBaseTableName = tableName

                ElseIf dctDynamicAttributeList.Count = 1 Then
                    ' With one attribute there is nothing to join, so its stored "tbl" table is
                    ' copied as is.
                    strBaseTableName = dctDynamicAttributeList.Keys(0)
                End If


                ' Copies every column of the base table into ReportTableName inside the report
                ' database, using Jet's IN clause with the quoted database path.
                strSQL = "SELECT" & Space(1) & _
                         Support.DataUtilities.GetBoundedWord(strBaseTableName, Nothing) & ".*" & _
                         "INTO" & Space(1) & _
                         Support.DataUtilities.GetBoundedWord(Me.ReportTableName, Nothing) & Space(1) & _
                         "IN" & Space(1) & _
                         Quotes(Me.DataBasePath) & Space(1) & _
                         "FROM" & Space(1) & _
                         Support.DataUtilities.GetBoundedWord(strBaseTableName, Nothing)

                objStatusUpdater.ReportProgress("Preparing final report...", _
                                                "Please Wait...", 0)

                ' False when a join or this copy failed, or no attribute table was stored.
                Return ExecuteSQLCommand(CurrentPath(Me.TemporaryDBPath), _
                                         strSQL, _
                                         True)

            Catch objException As Exception
                Call WriteToLog(Err.Number, _
                                objException.Message, _
                                mstrModuleName, _
                                "ConsolidateToSingleTable")

                ' Returning False makes PrepareReport throw, which marks the run "E".
                Return False

            Finally
                Call CloseConnection(objtblDBCon)
                Call CloseRecordset(objRS, True)
                ' The temporary database is deleted on success and on failure alike, so the next
                ' CreateCollectionTable call makes a new file.
                If IO.File.Exists(Me.TemporaryDBPath) Then
                    Kill(Me.TemporaryDBPath)
                End If

            End Try

        End Function

        ''' <summary>
        ''' Copies every DataTable into the table of the same name in the temporary database, row by
        ''' row through ADO, and indexes each table on strJoinAttribute. It replaces dctProperties
        ''' with entries mapping each table name to its attribute column name. Unexpected errors are
        ''' logged and rethrown, while a COM error on one row skips only that row.
        ''' </summary>
        Private Sub StoreToDatabaseFromDataset(ByVal objResult As DataSet, _
                                                ByRef dctProperties As Dictionary(Of String, String), _
                                                ByVal strJoinAttribute As String)
            Dim objtblDBCon As Object = Nothing
            Dim objRS As Object = Nothing

            Try

                Dim objDataTable As DataTable
                Dim strNewTableName As String
                Dim strSelectQuery As String

                If OpenConnection(objtblDBCon, Me.TemporaryDBPath) Then

                    ' The caller's dictionary is replaced only when the connection opens. If it
                    ' does not, the caller keeps its empty dictionary and ends up with no tables
                    ' to join.
                    dctProperties = New Dictionary(Of String, String)

                    For Each objDataTable In objResult.Tables

                        Dim strBaseTableName As String
                        strBaseTableName = objDataTable.TableName
                        ' Strips the "tbl" prefix, so the value is the attribute column name. For
                        ' example, "tblMail" maps to "Mail".
                        strNewTableName = GetNewTableName(strBaseTableName)
                        dctProperties.Add(strBaseTableName, strNewTableName)

                        ' "Where 1=2" yields an empty, updatable recordset over the table created
                        ' by CreateCollectionTable, which works here because both share the same
                        ' name.
                        strSelectQuery = "Select * from " & "[" & strBaseTableName & "]" & " Where 1=2"

                        If OpenRecordSet(objRS, strSelectQuery, _
                                         objtblDBCon, _
                                         ActiveDirectoryConstants.CursorType.adOpenDynamic, _
                                         ActiveDirectoryConstants.LockType.adLockPessimistic, _
                                         ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then

                            ' Every DataSet row becomes one database row, so each value of a
                            ' multi-valued attribute stays a separate row.
                            For Each objDataRow As DataRow In objDataTable.Rows

                                Try
                                    objRS.AddNew()
                                    objRS("HostName") = objDataRow("HostName")
                                    objRS("DomainName") = objDataRow("DomainName")
                                    objRS("Object Name") = objDataRow("Object Name")
                                    objRS("Fully qualified domain name of object") = objDataRow("Fully qualified domain name of object")
                                    ' The attribute column carries the table name without its
                                    ' prefix, which matches the column CreateCollectionTable
                                    ' added.
                                    objRS(strNewTableName) = objDataRow(strNewTableName)
                                    objRS.Update()


                                Catch objDBCException As Runtime.InteropServices.COMException
                                    ' Only COM errors are caught per row, and the loop then
                                    ' continues with the next row. Any other exception leaves the
                                    ' method.
                                    Call WriteToLog(Err.Number, _
                                                    "InteropServices.COMException in Db additon of attribute -" & strNewTableName & objDBCException.Message, _
                                                    mstrModuleName, _
                                                    "StoreToDatabaseFromDataset")
                                End Try

                            Next

                            Call CloseRecordset(objRS, True)
                        End If

                        '---- Creates index on the recently added table
                        Dim strSQLQuery As String
                        ' Indexes the FQDN join column of each stored table before the joins in
                        ' ConsolidateToSingleTable run.
                        strSQLQuery = "CREATE INDEX " & _
                                      Support.DataUtilities.GetBoundedWord("IDX_" & strBaseTableName, Nothing) & _
                                        Space(1) & "on " & _
                                        Support.DataUtilities.GetBoundedWord(strBaseTableName, Nothing) & _
                                        Space(1) & _
                                        "(" & Support.DataUtilities.GetBoundedWord(strJoinAttribute, Nothing) & ")"


                        '---- Executes the create index on the table
                        objtblDBCon.execute(strSQLQuery, , ActiveDirectoryConstants.AdoExecuteOptions.adExecuteNoRecords)

                    Next

                    If Not objRS Is Nothing Then Call CloseRecordset(objRS, True)

                End If

            Catch objException As Exception
                Call WriteToLog(Err.Number, _
                                objException.Message, _
                                mstrModuleName, _
                                "StoreToDatabaseFromDataset")
                ' Rethrown after logging so that ConsolidateToSingleTable's handler returns False.
                Throw

            Finally
                Call CloseConnection(objtblDBCon)
                Call CloseRecordset(objRS, True)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the body of a SELECT ... INTO with the leading "SELECT " left off; the caller
        ''' adds it. The body is BaseTable.* plus JoinTable.JoinField, into IntoTableName inside
        ''' InTablePath, from both tables. The two tables are matched where BaseField is equal in
        ''' each. On error it logs and returns Nothing.
        ''' </summary>
        Private Function GetSingleTableQueryStatement( _
                ByVal BaseTable As String, _
                ByVal JoinTable As String, _
                ByVal JoinField As String, _
                ByVal BaseField As String, _
                ByVal InTablePath As String, _
                ByVal IntoTableName As String, _
                ByVal HostName As String, _
                ByVal DomainName As String) As String

            'Determines the gets the inner join basically the whole where condition for a joined tables.
            Dim objSelectStatementText As Text.StringBuilder
            Dim objCounterStatementThing As Text.StringBuilder


            Dim strSQL As String
            Dim strJoinSQL As String


            Dim strFinalStatement As String

            Try

                objSelectStatementText = New Text.StringBuilder
                objCounterStatementThing = New Text.StringBuilder

                ' Builds the FROM list as "BaseTable,JoinTable", an implicit join whose WHERE
                ' condition below does the matching.
                With objCounterStatementThing
                    .Append(Support.DataUtilities.GetBoundedWord(BaseTable, Nothing))
                    .Append(",")
                End With

                With objSelectStatementText
                    .Append(Support.DataUtilities.GetBoundedWord(BaseTable, Nothing))
                    .Append(".*")
                    .Append(",")
                End With

                ' Only the single new attribute column is taken from the join table. The shared
                ' columns come once, from BaseTable.*.
                With objSelectStatementText
                    .Append(Support.DataUtilities.GetBoundedWord(JoinTable, Nothing))
                    .Append(".")
                    .Append(Support.DataUtilities.GetBoundedWord(JoinField, Nothing))

                End With

                objCounterStatementThing.Append(Support.DataUtilities.GetBoundedWord(JoinTable, Nothing))


                ' IN with a quoted path writes the new table into the temporary database rather
                ' than the current one.
                strSQL = objSelectStatementText.ToString() & Space(1) & _
                  "INTO" & " [" & IntoTableName & "]" & Space(1) & _
                  "IN" & Space(1) & _
                  Quotes(InTablePath) & Space(1) & _
                  "FROM" & Space(1) & _
                  objCounterStatementThing.ToString()

                strJoinSQL = String.Empty

                ' The join condition compares the same FQDN column in both tables, so each value
                ' of the new attribute is paired with each existing row of the same object. For
                ' example, 2 values of B and 3 of C give 6 rows.
                strJoinSQL = Support.DataUtilities.GetBoundedWord(BaseTable, Nothing) & "." & Support.DataUtilities.GetBoundedWord(BaseField, Nothing) & _
                             "=" & Support.DataUtilities.GetBoundedWord(JoinTable, Nothing) & "." & Support.DataUtilities.GetBoundedWord(BaseField, Nothing)

                strSQL = strSQL & Space(1) & _
                         "WHERE" & Space(1) & _
                         strJoinSQL

                strFinalStatement = strSQL


                GetSingleTableQueryStatement = strFinalStatement

            Catch objException As Exception
                ' The log uses the label "GetJoinStateMents". The function returns Nothing on this
                ' path.
                Call WriteToLog(Err.Number, _
                                objException.Message, _
                                mstrModuleName, _
                                "GetJoinStateMents")
            End Try
        End Function

        ''' <summary>
        ''' Builds a chain of equality conditions tying every table's ConnectingAttribute to that of
        ''' the first table. With keys tblA, tblB and tblC the result is "tblA.X=tblB.X AND
        ''' tblA.X=tblC.X", with each name bounded by GetBoundedWord. It returns False, leaving
        ''' StrWhereStatement untouched, for Nothing or fewer than two entries. CurrentAttribute and
        ''' JoinCharacter are not read.
        ''' </summary>
        Private Function GetDynamicAttributeWhereStatement(ByVal Collection As Dictionary(Of String, String), _
                                                  ByVal ConnectingAttribute As String, _
                                                  ByRef StrWhereStatement As String, _
                                                  ByVal CurrentAttribute As String, _
                                                  ByVal JoinCharacter As String) As Boolean

            'Determines the gets the inner join basically the whole where condition for a joined tables.
            Dim strCurrentStatement As String


            Dim objWhereStatementText As Text.StringBuilder

            Dim intCounter As Integer

            Try

                objWhereStatementText = New Text.StringBuilder

                If Not Collection Is Nothing Then

                    ' A single table has nothing to compare against, so it goes to the False
                    ' result.
                    If Collection.Count > 1 Then

                        For Each objKeyPair As KeyValuePair(Of String, String) In Collection

                            intCounter += 1

                            ' The first entry only sets the left side, which every later condition
                            ' repeats.
                            If intCounter = 1 Then

                                strCurrentStatement = Support.DataUtilities.GetBoundedWord(objKeyPair.Key, Nothing) & "." & Support.DataUtilities.GetBoundedWord(ConnectingAttribute, Nothing)
                            Else

                                With objWhereStatementText

                                    .Append(strCurrentStatement)
                                    .Append("=")
                                    .Append(Support.DataUtilities.GetBoundedWord(objKeyPair.Key, Nothing))
                                    .Append(".")
                                    .Append(Support.DataUtilities.GetBoundedWord(ConnectingAttribute, Nothing))

                                    ' An " AND " is added after every condition except the one for
                                    ' the last entry, so the string never ends with a dangling
                                    ' AND.
                                    If intCounter <> Collection.Count Then
                                        .Append(Space(1))
                                        .Append("AND")
                                        .Append(Space(1))
                                    End If

                                End With

                            End If
                        Next

                        ' Only the condition text is returned here; no "WHERE" keyword is added.
                        StrWhereStatement = objWhereStatementText.ToString
                        Return True

                    End If
                End If

                Return False

            Catch objException As Exception
                Call WriteToLog(Err.Number, _
                                objException.Message, _
                                mstrModuleName, _
                                "GetDynamicAttributeWhereStatement")

                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds rows for one object to the per-attribute DataTables. Each row repeats host, domain,
        ''' object name and FQDN beside the attribute value, so every attribute table can be joined
        ''' on the FQDN later.
        ''' </summary>
        Private Sub FillDataSetWithAttributeDetails(ByRef dbResult As DataSet, _
                                                    ByVal attributeResult As Dictionary(Of String, Object), _
                                                     ByVal objectName As String, _
                                                    ByVal fullyQualifiedDomainName As String)
            Try
                Dim attributeKeyvaluePair As KeyValuePair(Of String, Object)
                Dim dbTable As DataTable
                Dim objrow As DataRow
                Dim vintCount As Integer

                For Each attributeKeyvaluePair In attributeResult

                    ' The table is looked up by "tbl" plus the parsed key. When no table has that
                    ' name, the lookup gives Nothing, NewRow throws, and the remaining attributes
                    ' of this object are skipped through the Catch.
                    dbTable = dbResult.Tables(GetTempTableName(attributeKeyvaluePair.Key))

                    If Not attributeKeyvaluePair.Value Is Nothing Then

                        ' Only an exact Object() is treated as multi-valued. Other arrays and
                        ' scalars fall to the single-row branch.
                        If attributeKeyvaluePair.Value.GetType Is GetType(Object()) Then

                            ' Writes one row per element, so a three-valued attribute yields three
                            ' rows and an empty array yields none.
                            For vintCount = 0 To attributeKeyvaluePair.Value.Length - 1

                                objrow = dbTable.NewRow
                                objrow("HostName") = Me.DCName
                                objrow("DomainName") = Me.DomainName
                                objrow("Object Name") = objectName
                                objrow("Fully qualified domain name of object") = fullyQualifiedDomainName
                                objrow(attributeKeyvaluePair.Key) = attributeKeyvaluePair.Value(vintCount)
                                dbTable.Rows.Add(objrow)
                            Next

                        Else
                            ' A single value goes into the attribute's string column, where
                            ' DataRow converts it to that column's type.
                            objrow = dbTable.NewRow
                            objrow("HostName") = Me.DCName
                            objrow("DomainName") = Me.DomainName
                            objrow("Object Name") = objectName
                            objrow("Fully qualified domain name of object") = fullyQualifiedDomainName
                            objrow(attributeKeyvaluePair.Key) = attributeKeyvaluePair.Value
                            dbTable.Rows.Add(objrow)
                        End If
                    Else
                        ' A missing value still writes a row, so the object keeps a row in this
                        ' table and can take part in the FQDN join.
                        objrow = dbTable.NewRow
                        objrow("HostName") = Me.DCName
                        objrow("DomainName") = Me.DomainName
                        objrow("Object Name") = objectName
                        objrow("Fully qualified domain name of object") = fullyQualifiedDomainName
                        objrow(attributeKeyvaluePair.Key) = Nothing
                        dbTable.Rows.Add(objrow)
                    End If
                Next

            Catch objException As Exception
                ' Errors are logged and swallowed, so one object's failure never stops the
                ' collection loop in PrepareReport.
                Call WriteToLog(Err.Number, _
                                objException.Message, _
                                mstrModuleName, _
                                "FillDataSetWithAttributeDetails")
            End Try
        End Sub

        ''' <summary>
        ''' Creates a DataTable with the required Field name for each collectionTypes
        ''' and puts it in the supplied Dataset
        ''' </summary>
        ''' <param name="dbResult">Dataset handle</param>
        Private Sub CreateCollectionTable(ByRef dbResult As DataSet)
            ' One DataTable per attribute, named "tbl" plus CommonName, with the four shared
            ' columns and the attribute column. Columns added by name alone are of type String.
            ' Each is made in the temporary database too, where StoreToDatabaseFromDataset fills it;
            ' the attribute column takes the database type of the attribute's syntax.
            Dim attributekeyValuePair As KeyValuePair(Of String, ARKADCollectionCOM.Support.AttributeInfo)
            Dim dbTable As DataTable
            ' An existing temporary file is reused as is. ConsolidateToSingleTable deletes the
            ' file at the end of each run.
            If Not IO.File.Exists(Me.TemporaryDBPath) Then Call CreateMDB(Me.TemporaryDBPath)
            For Each attributekeyValuePair In Me._objAttributesInfo
                dbTable = New DataTable(GetTempTableName(attributekeyValuePair.Value.CommonName))
                With dbTable.Columns
                    .Add("HostName")
                    .Add("DomainName")
                    .Add("Object Name")
                    .Add("Fully qualified domain name of object")
                    ' The value column shares its name with the table minus the "tbl" prefix,
                    ' which GetNewTableName relies on in StoreToDatabaseFromDataset.
                    .Add(attributekeyValuePair.Value.CommonName)
                End With
                dbResult.Tables.Add(dbTable)
                ' The result of the CREATE TABLE is not checked. StoreToDatabaseFromDataset then
                ' opens the table by the same name.
                Call ExecuteSQLCommand(Me.TemporaryDBPath, _
                                       "CREATE TABLE " & Support.DataUtilities.GetBoundedWord(dbTable.TableName, Nothing) & _
                                       " ([HostName] Text(255), [DomainName] Text(255), [Object Name] Text(255), [Fully qualified domain name of object] Text(255), " & _
                                       Support.DataUtilities.GetBoundedWord(attributekeyValuePair.Value.CommonName, Nothing) & Space(1) & _
                                       GetDataBaseColumnType(attributekeyValuePair.Value.Syntax) & ")", _
                                       False)
            Next
        End Sub

        ''' <summary>
        ''' The Jet column type for an attribute syntax, from its database field type.
        ''' </summary>
        Private Function GetDataBaseColumnType(ByVal Syntax As System.DirectoryServices.ActiveDirectory.ActiveDirectorySyntax) As String
            Select Case Support.AttributeInfo.GetDataBaseFieldType(Syntax, True)
                Case Support.Common.ReportFieldTypeEnum.FieldTypeMemo
                    Return "Memo"
                Case Support.Common.ReportFieldTypeEnum.FieldTypeDate
                    Return "Date"
                Case Support.Common.ReportFieldTypeEnum.FieldTypeNumeric
                    Return "Long"
                ' Every field type other than memo, date and numeric becomes Text(255).
                Case Else
                    Return "Text(255)"
            End Select
        End Function

        ''' <summary>
        ''' Adds the "tbl" prefix, so "Mail" becomes "tblMail". GetNewTableName reverses this.
        ''' </summary>
        Private Function GetTempTableName(ByVal Name As String) As String
            Return "tbl" & Name
        End Function

        ''' <summary>
        ''' String.Remove throws ArgumentOutOfRangeException for names shorter than three
        ''' characters. Names made by GetTempTableName always have at least three.
        ''' </summary>
        Private Function GetNewTableName(ByVal Name As String) As String
            'For removing the first three characters from name.
            Return Name.Remove(0, 3)
        End Function

#End Region

#Region "Event Functions/Subroutines"
        Private Sub objStatusUpdater_OnCancelClicked() Handles objStatusUpdater.OnCancelClicked

            ' Only raises the flag. PrepareReport reads it before each object and after
            ' consolidation to choose between "D" and "C".
            Me._blnIsCancelled = True

        End Sub

#End Region
    End Class
End Namespace
