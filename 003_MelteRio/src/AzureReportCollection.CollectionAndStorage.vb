' Collects Azure AD report data into one database file per tenant, and turns audit records into
' readable text. PrepareReport runs as the callback of the progress dialog that CollectData opens.
' It either writes a custom audit-log table through GetProperties and CollectAuditLogReport, or
' uses ReportNodeName to call a Collect* gate that decides whether the matching report routine
' runs. Every database step first calls GetDataBaseLocation, so all of them share the file named
' after TenantName. StoreReportintoDatabase uses CheckDB and CreateMDB to make that file and adds
' a table whose columns mirror a DataTable, which InsertintoTables can then fill. SplitValues is
' standalone string work that turns one JSON-like audit record into "Key: Value" lines.
Imports System.Data.OleDb
Imports System.Text
Imports MelteRio.Support.ReportHelper

Partial Public Class AzureReportCollection

    ''' <summary>
    ''' Flattens one audit record such as {"Operation":"X","ResultStatus":"Success",...} into lines
    ''' in FinalString. The plain fields come first as "Key: Value". Then ExtendedProperties, Actor
    ''' and Target each print a header line with the array name, followed by their entries. Keys
    ''' found in ListArray, compared lower-cased, are dropped.
    ''' </summary>
    Public Sub SplitValues(ByVal RawData As String, ByRef FinalString As String)
        ' Under On Error Resume Next a failing statement is skipped and execution continues with
        ' the next one, so a malformed record still reaches the FinalString assignment with
        ' whatever was built so far.
        On Error Resume Next
        Dim ArrUserAuditLine() As String = Nothing
        Dim UserValueList As New List(Of String)
        Dim SubActor As String = Nothing
        Dim userList As New List(Of String)
        Dim UserActor As New Dictionary(Of String, List(Of String))
        Dim SubActorKey As String = Nothing
        Dim actorList As New List(Of String)
        Dim UserActorValues As New Dictionary(Of String, List(Of String))
        Dim SubTarget As String = Nothing
        Dim targetList As New List(Of String)
        Dim UserTarget As New Dictionary(Of String, List(Of String))
        Dim ExtendedActorproperty As String = Nothing
        Dim Actorproperty As String = Nothing
        Dim Targetproperty As String = Nothing
        Dim targetStart, targetEnd As Integer
        Dim ActorIndex, TargetIndex As Integer
        ' Lower-case keys to omit. Both the plain fields and the ExtendedProperties entries are
        ' tested against this array, so adding a name here hides it in both sections.
        Dim ListArray() As String = {"category", "tenantname", "operationsarray", "result index", "result count", "identity", "sessionindex",
                                     "current date", "creationtime", "id", "operation", "organizationid", "recordtype", "userkey", "usertype", "version", "workload",
                                     "clientip", "userid", "eventsource", "listitemuniqueid", "site", "useragent", "webid", "azureactivedirectoryeventtype", "actorcontextid",
                                     "intersystemsid", "intrasystemid", "targetcontextid", "currentdate", "collecteddate", "creation date", "userarray"}

        Dim SubValues() As String = Nothing
        Dim FinalActor As String = Nothing
        Dim FinalActorData As String = Nothing
        Dim FinalTarget As String = Nothing
        ' TrimStart and TrimEnd remove every leading "{" and trailing "}" but nothing inside, so
        ' the nested arrays stay for the extraction steps below.
        RawData = RawData.TrimStart("{"c)
        RawData = RawData.TrimEnd("}"c)
        If RawData.Contains("ExtendedProperties") Then
            ' Each array is cut out from its "Name":[{ marker through the first "}]" still in
            ' RawData, and the +2 keeps that closing pair. Because the search always takes the
            ' first close that remains, removing each extracted segment is what lets the next
            ' block find its own close. A segment is cut correctly only when its array is the
            ' first one left in the string.
            targetStart = RawData.IndexOf("""ExtendedProperties"":[{")
            targetEnd = RawData.IndexOf("}]")
            ExtendedActorproperty = RawData.Substring(targetStart, (targetEnd - targetStart) + 2)
            RawData = RawData.Remove(targetStart, (targetEnd - targetStart) + 2)
        End If
        If RawData.Contains("Actor") Then
            targetStart = RawData.IndexOf("""Actor"":[{")
            targetEnd = RawData.IndexOf("}]")
            Actorproperty = RawData.Substring(targetStart, (targetEnd - targetStart) + 2)
            RawData = RawData.Remove(targetStart, (targetEnd - targetStart) + 2)
        End If
        If RawData.Contains("Target") Then
            targetStart = RawData.IndexOf("""Target"":[{")
            targetEnd = RawData.IndexOf("}]")
            Targetproperty = RawData.Substring(targetStart, (targetEnd - targetStart) + 2)
            RawData = RawData.Remove(targetStart, (targetEnd - targetStart) + 2)
        End If

        ' What remains is split on commas into key/value pieces.
        ArrUserAuditLine = RawData.Split(","c)
        For Each UserValue As String In ArrUserAuditLine
            If UserValue = "" Then
                Continue For
            End If

            ' Example: "Operation":"UserLoggedIn" becomes Operation:UserLoggedIn and is skipped,
            ' because "operation" is in ListArray. "ResultStatus":"Success" becomes the output
            ' line "ResultStatus: Success".
            UserValue = UserValue.Replace("""", "")
            UserValue = UserValue.Trim()
            SubValues = UserValue.Split(":"c)
            ' An empty key is never looked up in ListArray, so a piece such as ":x" is always
            ' kept.
            If String.IsNullOrEmpty(SubValues(0)) Then
            Else
                If ListArray.Contains(SubValues(0).ToLower) Then
                    Continue For
                End If
            End If
            ' The space added after each colon is what produces the "Key: Value" form in the
            ' output.
            UserValue = UserValue.Replace(":", ": ")
            UserValueList.Add(UserValue)
        Next
        ArrUserAuditLine = Nothing

        ' The ExtendedProperties segment holds Name/Value pairs. The steps below rejoin them so
        ' that each pair becomes one "Name:Value" entry.
        If String.IsNullOrEmpty(ExtendedActorproperty) Then
        Else
            FinalActor = ExtendedActorproperty.Replace("""", "")
            FinalActor = FinalActor.Replace("{", "")
            FinalActor = FinalActor.Replace("[", "")
            FinalActor = FinalActor.Replace("}", "")
            FinalActor = FinalActor.Replace("]", "")
            FinalActor = FinalActor.Replace("=>", "")
            ' SubActor is the text before the first colon, which is the array name. Every
            ' occurrence of it is then removed, leaving only the pairs.
            SubActor = FinalActor.Split(":"c)(0)
            FinalActor = FinalActor.Replace(SubActor, "")
            ArrUserAuditLine = FinalActor.Split(","c)
            Dim BuildActor As New StringBuilder()
            Dim FinalActorValue As String
            FinalActorValue = Nothing
            ' Worked example: :Name:UserAgent,Value:X,Name:RequestType,Value:Login splits into
            ' four pieces. The loop turns them into ?UserAgent, :X, ?RequestType and :Login, which
            ' the builder joins as ?UserAgent:X?RequestType:Login.
            For Each EachActor As String In ArrUserAuditLine
                If EachActor = "" Then
                    Continue For
                Else
                    EachActor = EachActor.TrimStart(":"c)
                    EachActor = EachActor.TrimStart("?"c)
                    EachActor = EachActor.Trim()
                    EachActor = EachActor.TrimStart(","c)
                    EachActor = EachActor.Replace(",", "")
                    EachActor = EachActor.Replace("Name:", "?")
                    EachActor = EachActor.Replace("Value", "")
                    BuildActor.Append(EachActor)
                End If
            Next
            FinalActorValue = BuildActor.ToString()
            ArrUserAuditLine = Nothing
            ' The "?" put in place of each "Name:" marks where one pair starts. In the example,
            ' splitting on it yields UserAgent:X and RequestType:Login, and UserAgent is then
            ' dropped by ListArray.
            ArrUserAuditLine = FinalActorValue.Split("?"c)

            For Each ExtendedValue As String In ArrUserAuditLine
                If ExtendedValue = "" Then
                    Continue For
                End If

                ExtendedValue = ExtendedValue.Replace("""", "")
                ExtendedValue = ExtendedValue.Trim()
                SubValues = ExtendedValue.Split(":"c)
                If String.IsNullOrEmpty(SubValues(0)) Then
                Else
                    If ListArray.Contains(SubValues(0).ToLower) Then
                        Continue For
                    End If
                End If
                ExtendedValue = ExtendedValue.Replace(":", ": ")
                userList.Add(ExtendedValue)
            Next

            ' The array name becomes the dictionary key, and the output loop prints it as the
            ' header line above its entries.
            UserActor.Add(SubActor, userList)
        End If
        ArrUserAuditLine = Nothing
        If String.IsNullOrEmpty(Actorproperty) Then
        Else
            FinalActorData = Actorproperty.Replace("""", "")
            FinalActorData = FinalActorData.Replace("{", "")
            FinalActorData = FinalActorData.Replace("[", "")
            FinalActorData = FinalActorData.Replace("}", "")
            FinalActorData = FinalActorData.Replace("]", "")
            FinalActorData = FinalActorData.Replace("=>", "")
            ' The same stripping as above reduces the actor array to pieces such as ID:u1 and
            ' Type:5, kept in their original order.
            SubActorKey = FinalActorData.Split(":"c)(0)
            FinalActorData = FinalActorData.Replace(SubActorKey, "")
            ArrUserAuditLine = FinalActorData.Split(","c)
            ' The actor entry is the piece just before the first Type:5, or before Type:1 when
            ' there is no Type:5. Example: pieces [:ID:abc, Type:0, ID:u1, Type:5] give index 3,
            ' so piece 2 yields the line ActorID:u1. A match at index 0 has no piece before it, so
            ' nothing is added.
            ActorIndex = Array.IndexOf(ArrUserAuditLine, "Type:5")
            If ActorIndex = -1 Then
                ActorIndex = Array.IndexOf(ArrUserAuditLine, "Type:1")
            End If
            If ActorIndex <> 0 Then
                ' TrimStart drops the colon that the first piece keeps after the array name is
                ' removed.
                actorList.Add("Actor" & ArrUserAuditLine(ActorIndex - 1).TrimStart(":"c))
            End If
            ' The Actor key is added even when actorList is empty, so the header line can be
            ' printed with no entry under it.
            UserActorValues.Add(SubActorKey, actorList)
        End If
        ArrUserAuditLine = Nothing
        If String.IsNullOrEmpty(Targetproperty) Then
        Else
            FinalTarget = Targetproperty.Replace("""", "")
            FinalTarget = FinalTarget.Replace("{", "")
            FinalTarget = FinalTarget.Replace("[", "")
            FinalTarget = FinalTarget.Replace("}", "")
            FinalTarget = FinalTarget.Replace("]", "")
            FinalTarget = FinalTarget.Replace("=>", "")
            SubTarget = FinalTarget.Split(":"c)(0)
            FinalTarget = FinalTarget.Replace(SubTarget, "")
            ArrUserAuditLine = FinalTarget.Split(","c)
            ' Target looks only for Type:5 and needs a piece before the match. When no entry is
            ' found, UserTarget is set to Nothing, so unlike Actor no Target header is printed at
            ' all.
            TargetIndex = Array.IndexOf(ArrUserAuditLine, "Type:5")
            If TargetIndex > 0 Then
                targetList.Add("Target" & ArrUserAuditLine(TargetIndex - 1).TrimStart(":"c))
            End If
            If targetList.Count > 0 Then
                UserTarget.Add(SubTarget, targetList)
            Else
                UserTarget = Nothing
            End If
        End If

        ' The output order is fixed: plain fields, then the ExtendedProperties block, then Actor,
        ' then Target, one item per line.
        Dim builder As New StringBuilder()
        For Each item As String In UserValueList
            builder.AppendLine(item)
        Next

        ' ExtendedPropery
        If UserActor Is Nothing Then
        Else
            For Each Kvp As KeyValuePair(Of String, List(Of String)) In UserActor
                builder.AppendLine(Kvp.Key)
                For Each item As String In Kvp.Value
                    builder.AppendLine(item)
                Next
            Next
        End If

        If UserActorValues Is Nothing Then
        Else
            For Each Kvp As KeyValuePair(Of String, List(Of String)) In UserActorValues
                builder.AppendLine(Kvp.Key)
                For Each item As String In Kvp.Value
                    builder.AppendLine(item)
                Next
            Next
        End If

        ' Only UserTarget can be Nothing here, because the two dictionaries above are created with
        ' New and never reassigned.
        If UserTarget Is Nothing Then
        Else
            For Each Kvp As KeyValuePair(Of String, List(Of String)) In UserTarget
                builder.AppendLine(Kvp.Key)
                For Each item As String In Kvp.Value
                    builder.AppendLine(item)
                Next
            Next
        End If
        FinalString = builder.ToString()

    End Sub

    ''' <summary>
    ''' Writes the pending changes in dataTableValues to the named table of the tenant database. The
    ''' OleDbCommandBuilder derives the insert, update and delete commands from the "Select *"
    ''' schema. Update applies them according to each row's RowState, so only Added, Modified or
    ''' Deleted rows reach the table. The function returns True after Update; on any exception it
    ''' logs the error and returns False.
    ''' </summary>
    Public Function InsertintoTables(ByVal Tablename As String, ByVal dataTableValues As DataTable) As Boolean

        Dim dbLocation As String = Nothing
        Dim dtNewData As New DataTable
        Dim adminDetailsadapter As OleDb.OleDbDataAdapter
        Dim CmdBuilder As OleDb.OleDbCommandBuilder
        Dim AccessDatabaseConnectionstring As String = Nothing
        Dim flag As Boolean = False
        Try
            GetDataBaseLocation(dbLocation)
            ' AzureConnectionDB is put in front of the file path that GetDataBaseLocation returns.
            AccessDatabaseConnectionstring = AzureConnectionDB & dbLocation
            Using conn As New OleDbConnection(AccessDatabaseConnectionstring)
                conn.Open()
                adminDetailsadapter = New OleDb.OleDbDataAdapter("Select * from [" & Tablename & "]", conn)
                CmdBuilder = New OleDb.OleDbCommandBuilder(adminDetailsadapter)
                ' Bracket quoting lets the generated commands use table and column names that
                ' contain spaces or reserved words.
                CmdBuilder.QuotePrefix = "["
                CmdBuilder.QuoteSuffix = "]"
                adminDetailsadapter.Update(dataTableValues)
                InsertintoTables = True
                conn.Close()
            End Using

        Catch ex As Exception
            WriteToLog(0, ex.Message, "Azure Report collection", "Insert Into Tables")
        End Try
    End Function

    Public Function ValidateInput() As Boolean
        Dim flag As Boolean = False
        ' gstrUsername must be set by a tenant connection before any collection. Otherwise the user
        ' is told to connect, and gstrFaultStage records why.
        If String.IsNullOrEmpty(gstrUsername) Then

            MessageBox.Show("Connect with any tenant in Tools -> Configuration Settings Wizard.", "Azure AD", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.gstrFaultStage = "No AD Selected"
            flag = False
        Else
            flag = True
        End If

        ' True only when gstrUsername holds text.
        ValidateInput = flag

    End Function
    ''' <summary>
    ''' Makes sure the tenant database file exists and contains TableName, creating the table from
    ''' DataGrid's column names when it is absent. An existing table is reused as it is. The
    ''' databaseName argument is overwritten by GetDataBaseLocation, so the tenant file is what gets
    ''' used.
    ''' </summary>
    Public Function StoreReportintoDatabase(ByVal databaseName As String, ByVal TableName As String, Optional ByVal DataGrid As DataTable = Nothing) As Boolean
        ' 'M|Steps to create a report

        Dim blnReturn As Boolean = False

        Try
            Dim OBJ As Object = Nothing
            Dim sbSQLString As New StringBuilder
            Dim sbStringValue As String = Nothing
            Dim strFirstName As String = Nothing
            Dim strLastName As String = Nothing
            Dim darkMdb As String = Nothing
            ' Columns named CreationDate or WhenCreated become DateTime and all others LongText.
            ' Example: columns Name and CreationDate build "[Name] LongText,[CreationDate]
            ' DateTime," and the trailing comma is trimmed below. If DataGrid is left as Nothing
            ' this loop throws, and the outer Catch returns False.
            For columnIndex As Integer = 0 To DataGrid.Columns.Count - 1
                strFirstName = DataGrid.Columns(columnIndex).ToString
                If strFirstName = "CreationDate" Or strFirstName = "WhenCreated" Then
                    sbSQLString.Append("[" & strFirstName & "] DateTime,")
                Else
                    sbSQLString.Append("[" & strFirstName & "] LongText,")
                End If

            Next
            sbStringValue = sbSQLString.ToString()
            sbStringValue = sbStringValue.TrimEnd(","c)
            GetDataBaseLocation(darkMdb)
            databaseName = darkMdb
            Try
                ' CheckDB creates the file when it is missing. TableExists then decides between
                ' reusing the table and creating it.
                If CheckDB(darkMdb) Then
                    If ARKADCollectionCOM.Support.Common.TableExists(darkMdb, TableName) Then
                        blnReturn = True
                    Else
                        ' When OpenConnection returns True, OBJ runs CREATE TABLE with
                        ' adExecuteNoRecords, because the statement returns no rows. A False
                        ' result leaves blnReturn False.
                        If OpenConnection(OBJ, darkMdb) Then
                            'create table ReportInfo (ColumnList)

                            OBJ.[execute]("create table [" & TableName & "] (" & sbStringValue & ")", , ExecuteOptionEnum.adExecuteNoRecords)

                            CloseConnection(OBJ) 'close the connection.
                            blnReturn = True
                        End If
                    End If
                End If
            Catch ex As Exception
                ' OBJ is closed only if it was assigned, so a failure in CheckDB or TableExists
                ' never touches a connection.
                If OBJ IsNot Nothing Then
                    CloseConnection(OBJ)
                End If
                blnReturn = False
                WriteToLog(0, ex.Message, Me.strReportType, "StoreReportintodatabase-Connection")
            End Try
        Catch ex As Exception
            blnReturn = False
            WriteToLog(0, ex.Message, Me.strReportType, "StoreReportintodatabase")
        End Try

        StoreReportintoDatabase = blnReturn

    End Function

    ''' <summary>
    ''' Builds the tenant database path as folder &amp; "\" &amp; TenantName &amp; ".ark"; for
    ''' example, TenantName tenant1 gives a file named tenant1.ark. Every database method in this
    ''' class gets its file from here, so each tenant's data sit in their own file.
    ''' </summary>
    Public Sub GetDataBaseLocation(ByRef DataBaseLocation As String)
        'storedata is nothing
        DataBaseLocation = Nothing
        Dim storeData As String = Nothing
        ' The folder is requested from CurrentPath("") when ISEmpty reports the trimmed storeData
        ' as empty.
        If ISEmpty(Trim(storeData)) Then
            storeData = CurrentPath("")
        End If

        DataBaseLocation = storeData & "\" & TenantName & ".ark"
    End Sub

    ''' <summary>
    ''' Returns True when the file at strDBName exists or after CreateMDB has been asked to create
    ''' it. Dir with the Hidden, ReadOnly and System flags also matches files that carry those
    ''' attributes, and an empty result means no file was found.
    ''' </summary>
    Public Function CheckDB(ByVal strDBName As String) As Boolean
        Dim blnRetValue As Boolean = False

        Try
            ' blnRetValue is set True before the check, so only an exception makes the result
            ' False.
            blnRetValue = True
            If Len(Trim(Dir(strDBName, FileAttribute.Hidden Or FileAttribute.ReadOnly Or FileAttribute.System))) = 0 Then
                'create if empty
                If CreateMDB(strDBName) Then
                    'return boolean value
                    Return True
                End If
            End If
        Catch ex As Exception
            'set the boolean value to be false
            blnRetValue = False
        Finally
            'return the boolean value
            CheckDB = blnRetValue
        End Try

    End Function

    ''' <summary>
    ''' Creates an empty Jet 4.0 database at strPath through a late-bound ADOX.Catalog. Returns
    ''' False and logs the error on any exception.
    ''' </summary>
    Public Function CreateMDB(ByVal strPath As String) As Boolean

        'M|Creating a MDB Database file

        Dim objjrocatalog As Object
        Dim blnretValue As Boolean
        Try

            blnretValue = True
            'create data
            objjrocatalog = CreateObject("ADOX.Catalog")
            objjrocatalog.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath)
            ' The catalog's connection is closed right after creation, so the new file is not left
            ' open for the callers that open it next.
            objjrocatalog.ActiveConnection.Close()
            objjrocatalog = Nothing

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "AzureReportSelection", "CreateMDB")
            blnretValue = False
        End Try

        CreateMDB = blnretValue


    End Function
    ''' <summary>
    ''' Rebuilds the custom audit-log table from ResultedTable once ValidateReportName accepts it. A
    ''' database that fails CheckDBName is created first, and any earlier rows are removed before
    ''' AuditLog writes the new ones.
    ''' </summary>
    Public Sub CollectAuditLogReport(ByVal ResultedTable As DataTable)

        Dim SecondFinalValueList As New List(Of String)
        Dim dbLocation As String = Nothing



        ' When ValidateReportName returns False, the audit report is logged as missing and nothing is
        ' written.
        If ValidateReportName(ResultedTable) Then
        Else
            WriteToLog(0, "Azure audit log custom Report doesnot exists in Database might get deleted", "Collect Audit Log report", "Azure Report Collection")
            Exit Sub
        End If

        GetDataBaseLocation(dbLocation)
        If ARKADCollectionCOM.Support.Common.CheckDBName(dbLocation) Then
            ' DeleteTableRows runs only when the table already exists. AuditLog runs in every branch.
            If ARKADCollectionCOM.Support.Common.TableExists(dbLocation, gstrTableName) Then
                DirectoryHelpers.DeleteTableRows(gstrTableName, dbLocation)
                AuditLog(ResultedTable)
            Else
                AuditLog(ResultedTable)
            End If
        Else
            ARKADCollectionCOM.Support.Common.CreateDB(dbLocation)
            If ARKADCollectionCOM.Support.Common.TableExists(dbLocation, gstrTableName) Then
                DirectoryHelpers.DeleteTableRows(gstrTableName, dbLocation)
                AuditLog(ResultedTable)
            Else
                AuditLog(ResultedTable)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Decides whether the Azure users report may be built. When a fresh collection is needed,
    ''' because the parent table is missing or BlnRefresh is set, it returns the result of
    ''' User(UserName). When the table exists and no refresh is asked for, it returns True so the
    ''' stored data are reused. A missing database is created first through CreateDB.
    ''' </summary>
    Public Function CollectUserReport() As Boolean
        Dim FinalResult As Boolean = True
        Dim dblocation As String = Nothing
        GetDataBaseLocation(dblocation)
        If ARKADCollectionCOM.Support.Common.CheckDBName(dblocation) Then
            If ARKADCollectionCOM.Support.Common.TableExists(dblocation, gstrparentTableName) Then
                If BlnRefresh Then
                    If User(Me.UserName) Then
                        FinalResult = True
                    Else
                        FinalResult = False
                    End If
                Else
                    FinalResult = True
                End If
            Else
                If User(Me.UserName) Then
                    FinalResult = True
                Else
                    FinalResult = False
                End If
            End If
        Else
            ' FinalResult starts True, so when the table exists and BlnRefresh is False this
            ' branch also returns True.
            ARKADCollectionCOM.Support.Common.CreateDB(dblocation)
            If ARKADCollectionCOM.Support.Common.TableExists(dblocation, gstrparentTableName) Then
                If BlnRefresh Then
                    If User(Me.UserName) Then
                        FinalResult = True
                    Else
                        FinalResult = False
                    End If
                End If
            Else
                If User(Me.UserName) Then
                    FinalResult = True
                Else
                    FinalResult = False
                End If
            End If
        End If


        CollectUserReport = FinalResult
    End Function

    ''' <summary>
    ''' The same gate as CollectUserReport, but around Group(UserName). FinalResult starts False and
    ''' there is no branch for a missing database, so when CheckDBName fails nothing is collected
    ''' and False is returned.
    ''' </summary>
    Public Function CollectGroupReport() As Boolean
        Dim FinalResult As Boolean = False
        Dim dblocatio As String = Nothing
        GetDataBaseLocation(dblocatio)
        If ARKADCollectionCOM.Support.Common.CheckDBName(dblocatio) Then
            If ARKADCollectionCOM.Support.Common.TableExists(dblocatio, gstrparentTableName) Then
                If BlnRefresh Then
                    If Group(Me.UserName) Then
                        FinalResult = True
                    Else
                        FinalResult = False
                    End If
                Else
                    FinalResult = True
                End If
            Else
                If Group(Me.UserName) Then
                    FinalResult = True
                Else
                    FinalResult = False

                End If

            End If
        End If
        CollectGroupReport = FinalResult
    End Function
    ''' <summary>
    ''' Follows CollectGroupReport's pattern around Contacts(), so a missing database also gives
    ''' False.
    ''' </summary>
    Public Function CollectContactReports() As Boolean

        Dim FinalResult As Boolean = False
        Dim dblocation As String = Nothing
        GetDataBaseLocation(dblocation)
        If ARKADCollectionCOM.Support.Common.CheckDBName(dblocation) Then
            If ARKADCollectionCOM.Support.Common.TableExists(dblocation, gstrparentTableName) Then
                If BlnRefresh Then
                    If Me.Contacts() Then
                        FinalResult = True
                    Else
                        FinalResult = False
                    End If
                Else
                    FinalResult = True
                End If
            Else
                If Contacts() Then
                    FinalResult = True
                Else
                    FinalResult = False

                End If
            End If
        End If
        CollectContactReports = FinalResult
    End Function
    ''' <summary>
    ''' Runs User(UserName) when the parent table is absent or BlnRefresh is set. Its result is
    ''' discarded, and a missing database leads to no work.
    ''' </summary>
    Public Sub CollectDomainReports()
        Dim GetDB As String = Nothing
        GetDataBaseLocation(GetDB)
        If ARKADCollectionCOM.Support.Common.CheckDBName(GetDB) Then
            If ARKADCollectionCOM.Support.Common.TableExists(GetDB, gstrparentTableName) Then
                If Me.BlnRefresh Then
                    Me.User(Me.UserName)


                End If
            Else
                Me.User(Me.UserName)

            End If
        End If
    End Sub
    ''' <summary>
    ''' The same gate as CollectGroupReport around TenantInformation(). PrepareReport builds the
    ''' tenant report only when this returns True.
    ''' </summary>
    Public Function CollectTenantInformation() As Boolean
        Dim blnResult As Boolean = False
        Dim DataDB As String = Nothing
        GetDataBaseLocation(DataDB)
        If ARKADCollectionCOM.Support.Common.CheckDBName(DataDB) Then
            If ARKADCollectionCOM.Support.Common.TableExists(DataDB, gstrparentTableName) Then
                If Me.BlnRefresh Then
                    If Me.TenantInformation() Then

                        blnResult = True

                    Else
                        blnResult = False
                    End If

                Else
                    blnResult = True
                End If
            Else
                If Me.TenantInformation() Then

                    blnResult = True

                Else
                    blnResult = False
                End If

            End If
        End If
        Return blnResult
    End Function

    ''' <summary>
    ''' Shows the progress dialog that drives collection. The StatusUpdater receives this object and
    ''' the method name "PrepareReport" as its callback, so that string must match the method name.
    ''' A cancel button and a percentage display are requested, and IsScheduleTask is passed as the
    ''' synchronous-mode flag.
    ''' </summary>
    Public Sub CollectData()
        objStatusUpdater = New ARKADCollectionCOM.Support.StatusUpdater
        Dim StatusUpdaterInfo = New ARKADCollectionCOM.Support.StatusUpdaterInfo
        StatusUpdaterInfo.DataCollectorObject = Me
        StatusUpdaterInfo.CallBackProcedureName = "PrepareReport"
        StatusUpdaterInfo.StatusUpdaterType = ARKADCollectionCOM.Support.Common.StatusUpdaterTypeEnum.ShowNormalWithPercantage
        StatusUpdaterInfo.IsCancelButtonNeeded = True
        StatusUpdaterInfo.ISSynchronousMode = IsScheduleTask
        Me.objStatusUpdater.StatusUpdaterInfo = StatusUpdaterInfo
        objStatusUpdater.ShowDialog()
    End Sub
    ''' <summary>
    ''' Callback that the status dialog runs. A custom report loads its rows through GetProperties
    ''' and writes them only if there are any. Otherwise the node name picks a report: Users,
    ''' Groups, Contacts and TenantInformation pass through their Collect* gate first, while Domains
    ''' and Roles are built directly.
    ''' </summary>
    Public Sub PrepareReport()
        Try
            If IsCustomReport Then
                Dim uTable As New DataTable()
                GetProperties(uTable)
                If uTable.Rows.Count > 0 Then
                    CollectAuditLogReport(uTable)
                End If
                ' Clearing the flag makes the next run follow ReportNodeName.
                IsCustomReport = False
            Else

                Dim ReportDBLocation As String = Nothing
                ' A node name that matches no Case falls through and nothing is collected.
                Select Case Me.ReportNodeName
                    Case "AzureUsers"
                        If CollectUserReport() Then
                            AzureUserReport()
                        End If
                    Case "AzureGroups"
                        If CollectGroupReport() Then
                            AzureGroupReport()
                        End If
                    Case "AzureContacts"
                        If CollectContactReports() Then
                            AzureContactReport()
                        End If
                    Case "AzureDomains"
                        AzureDomainReport()
                    Case "AzureRoles"
                        AzureRoleReport()
                    Case "TenantInformation"
                        If CollectTenantInformation() Then
                            AzureTenantInformation()
                        End If
                End Select




            End If
        Catch ex As Exception
            WriteToLog(0, ex.Message, "PrepareReport", "Azure Report Collection")
        Finally
            ' Closes the dialog and clears objStatusUpdater whether or not collection failed, so
            ' CollectData creates a fresh updater for the next run.
            If objStatusUpdater IsNot Nothing Then
                objStatusUpdater.CloseDialog()
                objStatusUpdater = Nothing
            End If
        End Try


    End Sub


End Class
