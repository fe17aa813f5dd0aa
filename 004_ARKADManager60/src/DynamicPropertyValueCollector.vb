' Collects the values of a configured set of directory attributes for every object of one class
' listed in an enumeration database, then stores them as a single report table. CollectData builds
' a status dialog and passes it this object and the callback name PrepareReport. PrepareReport
' reads the matching tblADEnum rows and binds each object with DirectoryEntry. It puts the values
' into one DataTable per attribute and then hands the DataSet to StoreToDatabaseFromDataset. That
' method writes each DataTable to the temporary database, chains pairwise joins on the fully
' qualified name, and copies the last result into the report database. The dialog's cancel event,
' the connection properties and the shared objStatusUpdater tie these steps together, and every
' run ends by inserting a status row into tblStatus.
#Region "Imports .."

Imports System.DirectoryServices
Imports System.Text

Imports MelteRio
Imports ARKADManager60.Support
Imports ARKADManager60.Support.Common
Imports ARKADManager60.Support.DataUtilities
Imports DataCom.mGlob
Imports DataCom.ADOConstants

#End Region

''' <summary>
''' Connection and report settings come in through IConnectionProperies, and the attribute
''' descriptions come through the constructor. The dictionary keys are the attribute names requested
''' from the directory, while each value's CommonName names the DataTable and its value column.
''' </summary>
Public Class DynamicPropertyValueCollector
    Implements Support.Common.IConnectionProperies

#Region "Data Members .."

    Private strDbCntname As String
    Private strDomainname As String
    Private strPassword As String
    Private strReportName As String
    Private strUsername As String
    Private strAccessDBPath As String
    Private strEnumDBPath As String
    Private strReportTableName As String
    Private strTableAttributeInfo As String
    Private strobjectClass As String
    Private strTempDBPath As String
    Private strReportID As String
    ''' <summary>
    ''' Source tag written with every log entry from this class.
    ''' </summary>
    Private MssgClassName As String = "ARKADDataCOM-DynamicPropertyValueCollector"
    ''' <summary>
    ''' Set only by the constructor. PrepareReport reads its keys and
    ''' CreateDataTableBasedOnAttributeInfo reads its values, so a Nothing dictionary makes
    ''' PrepareReport fail into its Catch and record status "E".
    ''' </summary>
    Private _DynamicAttributes As Generic.Dictionary(Of String, AttributeInfo) = Nothing

#End Region

#Region "Property Related To Connection .."

    ''' <summary>
    ''' Report database: receives the final report table and the tblStatus rows.
    ''' </summary>
    Public Property DataBasePath() As String Implements Support.Common.IConnectionProperies.DataBasePath
        Get
            Return Me.strAccessDBPath
        End Get
        Set(ByVal value As String)
            Me.strAccessDBPath = value
        End Set
    End Property

    ''' <summary>
    ''' Host name used in the tblADEnum filter, in every collected row, and as the server for the
    ''' domain naming context lookup.
    ''' </summary>
    Public Property DCName() As String Implements Support.Common.IConnectionProperies.DCName
        Get
            Return Me.strDbCntname
        End Get
        Set(ByVal value As String)
            Me.strDbCntname = value
        End Set
    End Property

    Public Property DomainName() As String Implements Support.Common.IConnectionProperies.DomainName
        Get
            Return Me.strDomainname
        End Get
        Set(ByVal value As String)
            Me.strDomainname = value
        End Set
    End Property

    ''' <summary>
    ''' Held as plain text and passed to every directory bind and FQDN lookup.
    ''' </summary>
    Public Property PassWord() As String Implements Support.Common.IConnectionProperies.PassWord
        Get
            Return Me.strPassword
        End Get
        Set(ByVal value As String)
            Me.strPassword = value
        End Set
    End Property

    Public Property ReportName() As String Implements Support.Common.IConnectionProperies.ReportName
        Get
            Return Me.strReportName
        End Get
        Set(ByVal value As String)
            Me.strReportName = value
        End Set
    End Property

    Public Property UserName() As String Implements Support.Common.IConnectionProperies.UserName
        Get
            Return Me.strUsername
        End Get
        Set(ByVal value As String)
            Me.strUsername = value
        End Set
    End Property

    ''' <summary>
    ''' Database holding tblADEnum. For the domainDNS class, its tblADEnum is rebuilt before
    ''' collection.
    ''' </summary>
    Public Property EnumDBPath() As String Implements Support.Common.IConnectionProperies.EnumDBPath
        Get
            Return Me.strEnumDBPath
        End Get
        Set(ByVal value As String)
            Me.strEnumDBPath = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the table that the final SELECT INTO creates in the report database.
    ''' </summary>
    Public Property ReportTableName() As String Implements Support.Common.IConnectionProperies.ReportTableName
        Get
            Return Me.strReportTableName
        End Get
        Set(ByVal value As String)
            Me.strReportTableName = value
        End Set
    End Property

    Public Property TableAttributeInfo() As String Implements Support.Common.IConnectionProperies.TableAttributeInfo
        Get
            Return Me.strTableAttributeInfo
        End Get
        Set(ByVal value As String)
            Me.strTableAttributeInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Selects tblADEnum rows by ClassName. "domainDNS" triggers the table rebuild, and
    ''' "foreignSecurityPrincipal" changes the last argument of GetFQDN (both compared
    ''' case-insensitively).
    ''' </summary>
    Public Property ObjectClassLDAPName() As String Implements Support.Common.IConnectionProperies.ObjectClassLDAPName
        Get
            Return Me.strobjectClass
        End Get
        Set(ByVal value As String)
            Me.strobjectClass = value
        End Set
    End Property

    ''' <summary>
    ''' Work database where the per-attribute tables and join tables are built.
    ''' StoreToDatabaseFromDataset deletes the file when it finishes, on success or failure.
    ''' </summary>
    Public Property TemporaryDBPath() As String Implements Support.Common.IConnectionProperies.TemporaryDBPath
        Get
            Return Me.strTempDBPath
        End Get
        Set(ByVal value As String)
            Me.strTempDBPath = value
        End Set
    End Property

    ''' <summary>
    ''' Written to tblStatus as the report ID.
    ''' </summary>
    Public Property UniqueID() As String Implements Support.Common.IConnectionProperies.UniqueID
        Get
            Return Me.strReportID
        End Get
        Set(ByVal value As String)
            Me.strReportID = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The dictionary is kept by reference, so changes made to it before PrepareReport runs are
    ''' seen there.
    ''' </summary>
    Public Sub New(ByVal AttributeInfo As Generic.Dictionary(Of String, AttributeInfo))
        _DynamicAttributes = AttributeInfo
    End Sub

#Region "Data Collection Functions .."

    ''' <summary>
    ''' Declared WithEvents so the dialog's cancel event reaches objStatusUpdater_OnCancelClicked.
    ''' PrepareReport and StoreToDatabaseFromDataset report progress through it, so CollectData must
    ''' have created it first.
    ''' </summary>
    Private WithEvents objStatusUpdater As StatusUpdater = Nothing
    ''' <summary>
    ''' Set only by the cancel handler and never reset. It ends the object loop early and turns
    ''' status "D" into "C".
    ''' </summary>
    Private _blnCancelClicked As Boolean
    Private _ExceptionOccured As Boolean

    ''' <summary>
    ''' IsScheduleMode becomes the dialog's synchronous flag. ShowDialog returns only after the
    ''' dialog closes, which PrepareReport's Finally requests.
    ''' </summary>
    Public Sub CollectData(ByVal IsScheduleMode As Boolean)
        Dim objStatusUpdaterInfo As New StatusUpdaterInfo
        objStatusUpdaterInfo.DataCollectorObject = Me
        objStatusUpdaterInfo.CallBackProcedureName = "PrepareReport"
        objStatusUpdaterInfo.StatusUpdaterType = StatusUpdaterTypeEnum.ShowNormalWithPercantage
        objStatusUpdaterInfo.IsCancelButtonNeeded = True
        objStatusUpdaterInfo.ISSynchronousMode = IsScheduleMode
        objStatusUpdater = New Support.StatusUpdater()
        objStatusUpdater.StatusUpdaterInfo = objStatusUpdaterInfo
        objStatusUpdater.ShowDialog()
    End Sub

    ''' <summary>
    ''' Runs the whole collection. Each path that completes or fails inside the Try writes exactly
    ''' one status row ("D" done, "C" cancelled, "E" error), and the Finally always closes the
    ''' dialog.
    ''' </summary>
    Public Sub PrepareReport()
        Dim adodbconObjectConnection As Object = Nothing
        Dim rsFullDomainObjects As Object = Nothing

        Try

            'Get the desired collection of attributes..
            Dim lst As New Generic.List(Of String)(_DynamicAttributes.Keys)
            ' The attribute names become a String array. The same array limits both the cache
            ' refresh and the property read for every object.
            Dim desiredattributecollection() As String = CType(GetDesiredCollection(lst, CollectionTypeEnum.Array), String())

            ''Adjust the database fully for DOMAIN tblADENum..
            If String.Compare(strobjectClass, "domainDNS", True) = 0 Then
                ' For the domain class, tblADEnum is reduced to a single row describing the domain
                ' itself, so the loop below visits only that object.
                If Not FillDBWithDomainName() Then
                    'Error in filling temp database
                    WriteToLog(0, "Temporary database for domain is not filled with data", MssgClassName, "PrepareReport")
                    ' A failed status row is written on this path, and the Finally block still
                    ' runs and closes the dialog.
                    SetReportCollectionStatus(strDomainname, strDbCntname, strReportID, strReportName, strAccessDBPath, "E")
                    Return 'exit from function
                End If
            End If

            'Create dataset to hold collected data..
            Dim ds As New DataSet
            ' Tables must exist before any values arrive, because FillDataSetWithAttributeDetails
            ' looks them up by name.
            CreateDataTableBasedOnAttributeInfo(ds)

            'Get data from tblADEnum..
            Dim strWhereStatement As String = "[ClassName]=" & Quotes(strobjectClass) & Space(1) & "And [HostName]=" & Quotes(strDbCntname)
            ' With no matching rows the loop is skipped, but the still-empty DataSet goes through
            ' storage and a status is recorded.
            Dim AdEnumRecordCount As Integer = GetRecordCount("tblADEnum", strEnumDBPath, strWhereStatement)
            If AdEnumRecordCount > 0 Then
                objStatusUpdater.ReportProgress("Enumerating directory structure. Please wait...", "", 0)
                If OpenConnection(adodbconObjectConnection, strEnumDBPath) Then
                    Dim Sqlstr As String = "Select * from tblADEnum Where " & strWhereStatement
                    If OpenRecordSet(rsFullDomainObjects, Sqlstr, adodbconObjectConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseServer) Then
                        ' Built from the whole attribute dictionary. Its Parse converts each
                        ' object's raw values into the values stored per attribute.
                        Dim AttributeInfo As New AttributeInfo(_DynamicAttributes)

                        ' Cancelling stops only the collection. Objects gathered so far are still
                        ' stored, and the status becomes "C".
                        Do Until rsFullDomainObjects.Eof = True
                            If _blnCancelClicked Then Exit Do

                            Dim strADsPath As String = rsFullDomainObjects.Fields.Item("ADsPath").Value
                            Dim obname As String = rsFullDomainObjects.Fields.Item("Name").Value
                            objStatusUpdater.ReportProgress("Collecting 'Dynamic Attributes' report for " & Quotes(UCase(strDomainname)), "Processing " & obname, 0)

                            ' 1. OpenDirectoryEntryObject
                            Dim objDirectoryEntry As DirectoryEntry = Nothing
                            ' An object that cannot be bound is skipped without a log entry, and
                            ' the loop moves to the next row.
                            If OpenDirectoryEntryObject(strADsPath, strUsername, strPassword, AuthenticationTypes.Secure, objDirectoryEntry) Then
                              Using objDirectoryEntry
                                ' 2. Get the fully qualified name and the attribute values
                                Dim FQDN As String = DirectoryServiceUtilities.GetFQDN(strADsPath, strUsername, strPassword, String.Compare(strobjectClass, "foreignSecurityPrincipal", True) = 0)
                                Dim dicPropertyValue As Generic.Dictionary(Of String, Object) = Nothing
                                ' A failed cache refresh is logged but not fatal, and the property
                                ' read below is still attempted.
                                Try
                                    objDirectoryEntry.RefreshCache(desiredattributecollection)
                                Catch ex As Runtime.InteropServices.COMException
                                    WriteToLog(Err.Number, "Runtime.InteropServices.COMException on object name - " & obname & Space(1) & ex.Message, MssgClassName, "PrepareReport")
                                Catch ex As Exception
                                    WriteToLog(Err.Number, "On object name - " & obname & Space(1) & ex.Message, MssgClassName, "PrepareReport")
                                End Try
                                ' Values land in dicPropertyValue only when this returns True.
                                ' Otherwise the object contributes no rows to any table.
                                If DirectoryServiceUtilities.GetPropertyResultsForDirectoryEntry(objDirectoryEntry, desiredattributecollection, dicPropertyValue, True) Then
                                    objDirectoryEntry.Dispose()
                                    If Not dicPropertyValue Is Nothing Then
                                        Dim DeriveAttributes As Generic.Dictionary(Of String, Object) = AttributeInfo.Parse(dicPropertyValue, True)
                                        'Now fill the dataset..
                                        FillDataSetWithAttributeDetails(ds, DeriveAttributes, obname, FQDN)
                                    End If
                                End If
                              End Using
                            End If

                            ' Reached on every path that has not thrown, including skipped
                            ' objects, so the loop always advances to the next row.
                            rsFullDomainObjects.MoveNext()
                        Loop
                    End If
                End If
            End If

            '''Now show the report...
            Cursor.Current = Cursors.WaitCursor
            ' A status row is written whether storing returns True or False, or when an exception
            ' reaches the Catch below.
            If StoreToDatabaseFromDataset(ds) Then
                ' Storage succeeded, so the cancel flag alone decides between "D" and "C".
                If Not _blnCancelClicked Then
                    SetReportCollectionStatus(strDomainname, strDbCntname, strReportID, strReportName, strAccessDBPath, "D")
                Else
                    SetReportCollectionStatus(strDomainname, strDbCntname, strReportID, strReportName, strAccessDBPath, "C")
                End If
                ds.Dispose()
            Else
                SetReportCollectionStatus(strDomainname, strDbCntname, strReportID, strReportName, strAccessDBPath, "E")
            End If
            Cursor.Current = Cursors.Default

        Catch Excp As Exception
            ' Any exception from the body ends the run here with status "E". Rows already
            ' collected are not stored.
            WriteToLog(Err.Number, Excp.Message, MssgClassName, "PrepareReport")
            SetReportCollectionStatus(strDomainname, strDbCntname, strReportID, strReportName, strAccessDBPath, "E")
        Finally
            ' Runs after the early Return too, so the enumeration connection and recordset are
            ' released and the dialog is closed on every path.
            CloseConnection(adodbconObjectConnection)
            CloseRecordset(rsFullDomainObjects, True)
            If Not objStatusUpdater Is Nothing Then
                objStatusUpdater.CloseDialog()
            End If
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one row into tblStatus of the given database. The ByRef parameters are only read.
    ''' Any error is logged, and control resumes at L0 so the connection is still closed.
    ''' </summary>
    Public Sub SetReportCollectionStatus(ByRef strDomainName As String, ByRef strHostName As String, ByRef strReportID As String, ByRef strReportName As String, ByRef strReportDBName As String, ByRef strStatus As String)
        'Sets the report collection status for the reports collected..
        On Error GoTo L1
        Dim objAccessCnt As Object = Nothing

        objAccessCnt = CreateObject("ADODB.Connection")
        If OpenConnection(objAccessCnt, strReportDBName) Then
            ' Option 128 is ADO's adExecuteNoRecords, so no recordset is built for the insert.
            objAccessCnt.Execute("Insert into tblStatus ([DomainName], [HostName], [ReportID], [ReportName], [ReportStatus]) " & _
                               "Values(" & Quotes(strDomainName) & "," & Quotes(strHostName) & "," & Quotes(strReportID) & "," & _
                               Quotes(strReportName) & "," & Quotes(strStatus) & ")", , 128)
            CloseConnection(objAccessCnt)
        End If

L0:
        If Not objAccessCnt Is Nothing Then CloseConnection(objAccessCnt)
        Exit Sub
L1:
        WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "SetReportCollectionStatus")
        Resume L0
    End Sub

    ''' <summary>
    ''' Binds an ADSI object by path. With no user name it uses GetObject under the current
    ''' credentials; otherwise it uses OpenDSObject with the given credentials and flag 1. On error
    ''' it returns False and fills varErrorInfo with the error number and description.
    ''' </summary>
    Function ADsOpenObject(ByVal strADsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByRef objBindedObjectReference As Object, ByRef varErrorInfo As Object) As Boolean
        On Error GoTo L1
        ' Stays True unless the handler at L1 runs.
        ADsOpenObject = True
        Dim IDsOpenDSObject As Object
        Dim strBindingUserName As String

        If String.IsNullOrEmpty(strUserName) Then
            strBindingUserName = Environ("USERDOMAIN") & "\" & Environ("USERNAME")
            objBindedObjectReference = GetObject(strADsPath)
        Else
            IDsOpenDSObject = GetObject("LDAP:")
            strBindingUserName = strUserName
            objBindedObjectReference = IDsOpenDSObject.OpenDSObject(strADsPath, strUserName, strPassword, 1)
        End If

L0:
        IDsOpenDSObject = Nothing
        Exit Function

L1:
        Dim nErrorNum As Integer = Err.Number
        Dim strErrorDesc As String = Err.Description
        ADsOpenObject = False
        ' Two elements, indexes 0 and 1.
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = nErrorNum
        varErrorInfo(1) = strErrorDesc
        Resume L0
    End Function

    ''' <summary>
    ''' If the helper returns False, the result stays False, because the return value is never set
    ''' on that path, and strDefaultNamingContext stays empty.
    ''' </summary>
    Function GetDefaultNamingContext(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strDefaultNamingContext As String, ByRef varErrorInfo As Object) As Boolean
        'Purpose:       Gets the DefaultNamingContext based on given server name and credentials
        'Parameters:    strServerName - Server name strUserName - User name
        '               strPassword - Password strDefaultNamingContext - Default naming context.
        '               varErrorInfo - Error information.
        'Returns:       Returns true on success, False otherwise
        On Error GoTo L1
        Dim tmp As String = ""
        strDefaultNamingContext = String.Empty

        If DirectoryNaming.GetNamingContextDistinguishedName(strServerName, strUserName, strPassword, "defaultNamingContext", tmp, varErrorInfo) Then
            strDefaultNamingContext = "LDAP://" & strServerName & "/" & tmp
            GetDefaultNamingContext = True
        End If
L0:
        Exit Function

L1:
        Dim nErrorNum As Integer = Err.Number
        Dim strErrorDesc As String = Err.Description
        WriteToLog(nErrorNum, strErrorDesc, MssgClassName, "GetDefaultNamingContext")
        GetDefaultNamingContext = False
        strDefaultNamingContext = String.Empty
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = nErrorNum
        varErrorInfo(1) = strErrorDesc
        Resume L0
    End Function

    ''' <summary>
    ''' Returns True only after the domain row has been written. Every other path reaches End
    ''' Function and returns the default False, which makes PrepareReport record status "E".
    ''' </summary>
    Private Function FillDBWithDomainName() As Boolean

        Dim adodbconObjectConnection As Object = Nothing
        Dim adoRs As Object = Nothing

        Try
            Dim domainadsPath As String = Nothing
            Dim varErrorInfo As Object = Nothing

            If GetDefaultNamingContext(strDbCntname, strUsername, strPassword, domainadsPath, varErrorInfo) Then
                Dim domainName As String = Nothing
                Dim objDomainObjectInfo As DirectoryEntry = Nothing
                ' Using captures the variable's value on entry, which is Nothing, so it disposes
                ' nothing. The explicit Dispose inside releases the bound entry.
                Using objDomainObjectInfo
                    If OpenDirectoryEntryObject(domainadsPath, strUsername, strPassword, AuthenticationTypes.Secure, objDomainObjectInfo) Then
                        ' If the bind fails, domainName stays Nothing and the row below is still
                        ' written with that name.
                        DirectoryServiceUtilities.GetPropertyResultsForDirectoryEntry(objDomainObjectInfo, New String() {"name"}, domainName, False)
                        objDomainObjectInfo.Dispose()
                    End If
                End Using
                Zap("tblADEnum", strEnumDBPath, "")

                ' Now modify the database values
                If OpenConnection(adodbconObjectConnection, strEnumDBPath) Then
                    ' The condition 1=2 returns no rows, so the recordset opens empty and
                    ' updatable, ready for AddNew without reading existing data.
                    If OpenRecordSet(adoRs, "Select * from tblADEnum where 1=2", adodbconObjectConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseServer) Then
                        adoRs.AddNew()
                        adoRs.Fields.Item("HostName").Value = strDbCntname
                        adoRs.Fields.Item("Name").Value = domainName
                        adoRs.Fields.Item("ADsPath").Value = domainadsPath
                        adoRs.Fields.Item("ClassName").Value = "domainDNS"
                        adoRs.Update()
                        ' Returning inside the Try still runs the Finally, which closes the
                        ' recordset and the connection.
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MssgClassName, "PerformDatabaseAdjustmentForDomainClass")
        Finally
            CloseRecordset(adoRs, True)
            CloseConnection(adodbconObjectConnection)
        End Try
    End Function

    '''
    '''ConsoliateTablesToASingleTable
    ''' 
    ''' 
    ''' This method has been written in consideration with the databases like MS-Access
    ''' which has limitations in the table sizes. It acts on the database file where attributes are stored separately.
    ''' It stores all the joins and attribute information into a single table using Make-Table queries. 
    ''' 
    ''' Process
    ''' --------------------------------------------------------------------
    ''' Until we make a join of all the tables based on the fully qualified name as key we will 
    ''' store it in temp tables called "TemptblDynamic" followed by the join position.
    ''' In the first iteration, we are joining the first two tables.
    ''' In that same iteration we are using the 'INTO' option of SQL so that the JOIN information is stored in a TEMP table called TemptblDynamic1
    ''' In subsequent iterations, we join the previously created TEMP table with the table in that iteration and store it into a new TEMP table.
    ''' The last TEMP table is finally moved into the report table.
    '''
    Private Function StoreToDatabaseFromDataset(ByVal dsToStore As DataSet) As Boolean
        Dim adodbconObjectConnection As Object = Nothing
        Dim adoRs As Object = Nothing
        ' Column shared by every per-attribute table. It is the join condition and the indexed
        ' column at each step.
        Dim desiredjoinkeyname As String = "Fully qualified domain name of object"

        Try
            ' Cancel is disabled from here on, so a cancel can stop collection but never a
            ' half-finished consolidation.
            objStatusUpdater.EnableCancelButton(False)
            objStatusUpdater.ReportProgress("Performing Database Operations ...", "Storing dynamic attributes to database...", 0)

            'Store the dataset tables in database and obtain their table names
            Dim tblnames As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
            ' tblnames is rebuilt inside, one entry per DataTable, mapping table name to attribute
            ' name. If the temporary database cannot be opened, it stays empty.
            FillDatabaseWithDynamicAttributes(dsToStore, tblnames, desiredjoinkeyname)

            objStatusUpdater.ReportProgress("Preparing to consolidate ...", "Gathering dynamic attributes...", 0)

            Dim strFinalTable As String, strTableName As String, strTempTable As String
            Dim strkeyname As String

            ' With three tables A, B and C: position 1 joins A with B's attribute column into
            ' TemptblDynamic1, and position 2 is skipped because B is already joined. Position 3
            ' joins TemptblDynamic1 with C into TemptblDynamic3, which is then moved to the
            ' report.
            If tblnames.Count > 1 Then
                Dim sjoinposition As Integer = 0
                Dim lastExpTime As DateTime = DateTime.Now

                ' Go through each combination of join, store, create index
                For Each kvp As KeyValuePair(Of String, String) In tblnames
                    sjoinposition += 1

                    ' The second table is already joined in the first iteration
                    If sjoinposition <> 2 Then
                        ' Make an explicit table name other than a temp name so that on failure the table and logics can be examined
                        strTempTable = "TemptblDynamic" + sjoinposition.ToString()

                        ' if first time, special tasks for join
                        If sjoinposition = 1 Then
                            Dim tbls = tblnames
                            ' On the first pass the left side is the first table and the right
                            ' side is the second. Later passes use the previous join result as the
                            ' left side.
                            strFinalTable = tbls.Keys(0)
                            strTableName = tbls.Keys(1)
                            strkeyname = tbls.Values(1)
                            tbls = Nothing
                        Else
                            strTableName = kvp.Key
                            strkeyname = kvp.Value
                        End If

                        ' perform join
                        Dim strJoinStmt = GetJoinStateMents(strFinalTable, strTableName, strkeyname, desiredjoinkeyname, strTempDBPath, strTempTable, strDbCntname, strDomainname)
                        ' The join is inner, on the fully qualified name. An object with 2 values
                        ' in one table and 3 in the next yields 6 rows, and an object missing from
                        ' either table is dropped.
                        Dim strSQL As String = "SELECT " & strJoinStmt

                        ExecuteSQLCommand(CurrentPath(strTempDBPath), strSQL, True)

                        ' perform needed index
                        Dim TempIndexStmt = "Create Index " & GetBoundedWord("IDX_" & strTempTable, Nothing) & Space(1) & _
                        "on " & GetBoundedWord(strTempTable, Nothing) & Space(1) & _
                        "(" & GetBoundedWord(desiredjoinkeyname, Nothing) & ")"
                        ExecuteSQLCommand(CurrentPath(strTempDBPath), TempIndexStmt, True)

                        'Update user with progress..
                        Dim strPercentage As String = ((Percentage(tblnames.Count, sjoinposition)).ToString) & Space(1) & "% completed"
                        objStatusUpdater.ReportProgress("Consolidating dynamic attributes ...", strPercentage, 0)

                        ' The result just built becomes the left side of the next join.
                        strFinalTable = strTempTable
                    End If

                Next
                ' After the loop, the last join table is the source for the final copy. With a
                ' single table, that table is copied directly.
                strTableName = strTempTable
            ElseIf tblnames.Count = 1 Then
                strTableName = tblnames.Keys(0)
            End If

            ' Copies every column of the source table into a new table named by ReportTableName in
            ' the report database.
            Dim finalMoveStmt = "SELECT" & Space(1) & GetBoundedWord(strTableName, Nothing) & ".*" & _
                               "INTO" & Space(1) & GetBoundedWord(strReportTableName, Nothing) & Space(1) & _
                               "IN" & Space(1) & Quotes(strAccessDBPath) & Space(1) & _
                                "FROM" & Space(1) & GetBoundedWord(strTableName, Nothing)

            objStatusUpdater.ReportProgress("Preparing final report...", "Please Wait...", 0)

            ExecuteSQLCommand(CurrentPath(strTempDBPath), finalMoveStmt, True)
            Return True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MssgClassName, "ConsolidateToSingleTable")
            Return False
        Finally
            CloseConnection(adodbconObjectConnection)
            CloseRecordset(adoRs, True)

            ' Removing the temporary database also removes every per-attribute and join table. A
            ' later run needs a temporary database whose tables already exist.
            If IO.File.Exists(strTempDBPath) Then
                Kill(strTempDBPath)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses floating division and converts the result to Integer. Percentage(3, 1) gives 33.33,
    ''' which becomes 33, and Percentage(3, 2) gives 66.67, which becomes 67. A BigCount of 0 makes
    ''' the conversion overflow, so the Catch returns 0.
    ''' </summary>
    Public Function Percentage(ByRef BigCount As Integer, ByRef SmallCount As Integer) As Integer
        Try
            Return ((SmallCount / BigCount) * 100)
        Catch
            Return 0
        End Try
    End Function

#Region "DataBase Retun Ftns "

    ''' <summary>
    ''' Copies each DataTable into the same-named table in the temporary database, which must
    ''' already have these columns. tblnames is replaced with a new dictionary mapping table
    ''' name to attribute name. A failed row insert is logged and skipped. Any other exception
    ''' is logged and raised to the caller.
    ''' </summary>
    Private Sub FillDatabaseWithDynamicAttributes(ByVal dsToStore As DataSet, ByRef tblnames As Generic.Dictionary(Of String, String), ByVal idxfieldname As String)

        Dim adodbconObjectConnection As Object = Nothing
        Dim rs As Object = Nothing

        Try
            If OpenConnection(adodbconObjectConnection, strTempDBPath) Then
                Dim strDBTableName, strAttributename As String

                tblnames = New Generic.Dictionary(Of String, String)

                For Each objDT As DataTable In dsToStore.Tables

                    strDBTableName = objDT.TableName
                    ' Removes the "tbl" prefix, so "tblmail" gives "mail". The attribute column
                    ' must carry exactly that name.
                    strAttributename = GetAttributeName(strDBTableName)

                    tblnames.Add(strDBTableName, strAttributename)

                    ' An empty result opens an updatable recordset on the table without reading
                    ' its rows.
                    Dim selectStmt = "Select * from " & _
                                          "[" & strDBTableName & "]" & " Where 1=2"

                    ' OpenRecordSet
                    If OpenRecordSet(rs, selectStmt, adodbconObjectConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseServer) Then
                        For Each dr As DataRow In objDT.Rows
                            Try
                                rs.AddNew()
                                rs("HostName") = dr("HostName")
                                rs("DomainName") = dr("DomainName")
                                rs("Object Name") = dr("Object Name")
                                rs("Fully qualified domain name of object") = dr("Fully qualified domain name of object")
                                ' Only these five columns are copied. The temporary table must
                                ' already have columns with the same names.
                                rs(strAttributename) = dr(strAttributename)
                                rs.Update()
                            Catch ae As Runtime.InteropServices.COMException
                                WriteToLog(Err.Number, "InteropServices.COMException in Db additon of attribute -" & strAttributename & ae.Message, MssgClassName, "StoreToDatabaseFromDataset")
                            End Try
                        Next
                        CloseRecordset(rs, True)
                    End If

                    'Add index on the joining field name
                    Dim strIndexSQL As String = "CREATE INDEX " & GetBoundedWord("IDX_" & strDBTableName, Nothing) & Space(1) & _
                     "on " & GetBoundedWord(strDBTableName, Nothing) & Space(1) & _
                     "(" & GetBoundedWord(idxfieldname, Nothing) & ")"

                    ' Each table is indexed on the join key before the joins that read it begin.
                    adodbconObjectConnection.execute(strIndexSQL, , 128)
                Next

                If Not rs Is Nothing Then
                    CloseRecordset(rs, True)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MssgClassName, "StoreToDatabaseFromDataset")
            ' Rethrowing makes StoreToDatabaseFromDataset return False, which leads to status "E".
            Throw
        Finally
            CloseConnection(adodbconObjectConnection)
            CloseRecordset(rs, True)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Builds the text that follows SELECT: all columns of the first table plus the joining column
    ''' of the second, INTO a named table in the given database, FROM both tables, matched on
    ''' indexFieldName. On an exception it logs and returns Nothing.
    ''' </summary>
    Private Function GetJoinStateMents(ByVal strTable1 As String, ByVal strTable2 As String, joiningfield As String, indexFieldName As String, ByVal strAccessDBPath As String, ByVal ReportTable As String, ByVal servername As String, ByVal domainName As String) As String
        Try
            'Creating StringBuilder Object for the coming statements
            Dim sbJoin As New StringBuilder
            Dim sbTable2 As New StringBuilder
            Dim SelectStr As String

            sbJoin.Append(GetBoundedWord(strTable1, Nothing))
            sbJoin.Append(",")

            sbTable2.Append(GetBoundedWord(strTable1, Nothing))
            sbTable2.Append(".*")
            sbTable2.Append(",")
            sbTable2.Append(GetBoundedWord(strTable2, Nothing))
            sbTable2.Append(".")
            sbTable2.Append(GetBoundedWord(joiningfield, Nothing))
            sbJoin.Append(GetBoundedWord(strTable2, Nothing))

            SelectStr = sbTable2.ToString() & Space(1) & _
                        "INTO" & Space(1) & "[" & ReportTable & "]" & Space(1) & _
                        "IN" & Space(1) & Quotes(strAccessDBPath) & Space(1) & _
                        "FROM" & Space(1) & sbJoin.ToString()

            Dim strChkcond As String = String.Empty
            ' Equality on the same key column in both tables, which makes the comma join act as an
            ' inner join.
            strChkcond = GetBoundedWord(strTable1, Nothing) & "." & GetBoundedWord(indexFieldName, Nothing) & "=" & GetBoundedWord(strTable2, Nothing) & "." & GetBoundedWord(indexFieldName, Nothing)

            SelectStr = SelectStr & Space(1) & "WHERE" & Space(1) & strChkcond
            Return SelectStr
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MssgClassName, "GetJoinStateMents")
        End Try
    End Function

    ''' <summary>
    ''' Builds a WHERE clause comparing the first table's key with every other table's key. For
    ''' tables A, B and C it yields A.key = B.key AND A.key = C.key. It returns False, leaving
    ''' strResult untouched, when there are fewer than two tables.
    ''' </summary>
    Private Function GetDynamicAttributeWhereStatement(ByVal tblNames As Generic.Dictionary(Of String, String), _
                                                       ByVal idxFieldName As String, ByRef strResult As String, _
                                                       ByVal serverName As String, ByVal domainName As String) As Boolean
        Try
            ' Create string builder for the coming satements
            Dim sbWhere As New StringBuilder

            If Not tblNames Is Nothing AndAlso tblNames.Count > 1 Then

                Dim strFirstStmt As String
                Dim sNewJoinPos As Integer = 0

                For Each tbl As KeyValuePair(Of String, String) In tblNames
                    sNewJoinPos += 1

                    If sNewJoinPos = 1 Then
                        strFirstStmt = GetBoundedWord(tbl.Key, Nothing) & "." & GetBoundedWord(idxFieldName, Nothing)
                    Else
                        sbWhere.Append(strFirstStmt)
                        sbWhere.Append("=")
                        sbWhere.Append(GetBoundedWord(tbl.Key, Nothing))
                        sbWhere.Append(".")
                        sbWhere.Append(GetBoundedWord(idxFieldName, Nothing))

                        ' A separator follows every comparison except the last, so the clause
                        ' never ends with AND.
                        If sNewJoinPos <> tblNames.Count Then
                            sbWhere.Append(Space(1))
                            sbWhere.Append("AND")
                            sbWhere.Append(Space(1))
                        End If
                    End If
                Next

                ' Return back the where clause statements
                strResult = sbWhere.ToString

                ' Return in retuning value that something is returned
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MssgClassName, "GetDynamicAttributeWhereStatement")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds one row per value to the table named for each attribute, all rows carrying the same
    ''' host, domain, object name and FQDN. An Object() holding 3 values gives 3 rows, and a Nothing
    ''' value still gives one row so the object is kept in the joins.
    ''' </summary>
    Private Sub FillDataSetWithAttributeDetails(ByRef ds As DataSet, ByVal dicAttributeProperies As Generic.Dictionary(Of String, Object), ByVal objectName As String, ByVal strFullyQualifiedDomainName As String)

        Try
            For Each kvp As KeyValuePair(Of String, Object) In dicAttributeProperies
                ' The attribute names returned by Parse must match the CommonName used to create
                ' the tables. A missing table makes NewRow throw, and the Catch then skips the
                ' remaining attributes of this object.
                Dim dtattribute As DataTable = ds.Tables(GetDBTableName(kvp.Key))
                If kvp.Value IsNot Nothing Then
                    ' Only an exact Object() array is split into rows. Any other value, including
                    ' other array types, is stored as a single row.
                    If kvp.Value.GetType Is GetType(Object()) Then
                        For uintcounter As Integer = 0 To kvp.Value.Length - 1
                            Dim drNew As DataRow = dtattribute.NewRow
                            drNew("HostName") = strDbCntname
                            drNew("DomainName") = strDomainname
                            drNew("Object Name") = objectName
                            drNew("Fully qualified domain name of object") = strFullyQualifiedDomainName
                            drNew(kvp.Key) = kvp.Value(uintcounter)
                            dtattribute.Rows.Add(drNew)
                        Next
                    Else
                        Dim drNew As DataRow = dtattribute.NewRow
                        drNew("HostName") = strDbCntname
                        drNew("DomainName") = strDomainname
                        drNew("Object Name") = objectName
                        drNew("Fully qualified domain name of object") = strFullyQualifiedDomainName
                        drNew(kvp.Key) = kvp.Value
                        dtattribute.Rows.Add(drNew)
                    End If
                Else
                    Dim drNew As DataRow = dtattribute.NewRow
                    drNew("HostName") = strDbCntname
                    drNew("DomainName") = strDomainname
                    drNew("Object Name") = objectName
                    drNew("Fully qualified domain name of object") = strFullyQualifiedDomainName
                    drNew(kvp.Key) = Nothing
                    dtattribute.Rows.Add(drNew)
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MssgClassName, "FillDataSetWithAttributeDetails")
        End Try

    End Sub

    ''' <summary>
    ''' Each table is named "tbl" plus the CommonName and has the four identifying columns and one
    ''' value column. Columns.Add with a name alone creates String columns.
    ''' </summary>
    Private Sub CreateDataTableBasedOnAttributeInfo(ByRef ds As DataSet)

        For Each kvp As KeyValuePair(Of String, AttributeInfo) In _DynamicAttributes
            Dim dynamictable As New DataTable(GetDBTableName(kvp.Value.CommonName))
            With dynamictable.Columns
                .Add("HostName")
                .Add("DomainName")
                .Add("Object Name")
                .Add("Fully qualified domain name of object")
                .Add(kvp.Value.CommonName)
            End With
            ds.Tables.Add(dynamictable)
        Next

    End Sub

    ''' <summary>
    ''' Inverse of GetAttributeName, so "mail" becomes "tblmail" and back again.
    ''' </summary>
    Private Function GetDBTableName(ByVal attributename As String) As String
        Return "tbl" & attributename
    End Function

    Private Function GetAttributeName(ByVal tablename As String) As String
        Return tablename.Remove(0, 3)
    End Function

    ''' <summary>
    ''' Only records the request. The collection loop checks the flag before each object.
    ''' </summary>
    Private Sub objStatusUpdater_OnCancelClicked() Handles objStatusUpdater.OnCancelClicked
        _blnCancelClicked = True
    End Sub
#End Region


End Class
