' Collects tenant data over PowerShell and stores it in report tables: partner information through
' the MSOnline module, and the unified audit log through a remote Exchange Online session.
' AuditLog reads the saved report settings row and turns its user, event and date-range filters
' into lists and a UTC window. It then hands them to CollectAuditLog, which builds the
' Search-UnifiedAuditLog command once and prepares the report table. CollectedAuditLogToDataBase
' then invokes that same pipeline page after page, passing each page to WriteToDataBase, which
' maps it to a DataTable and calls InsertAuditLogValues for parameterized inserts. Every stage
' polls the shared mblnCancelReport flag and returns early when it is set, and progress is
' reported only when IsScheduleTask is false.
Imports System.Collections.ObjectModel
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Text
Imports ARKADCollectionCOM.Support
Imports ARKADCollectionCOM

Partial Public Class AzureReportCollection

    Private cb As String

    ''' <summary>
    ''' Fills the table named by gstrTableName with one row per record returned by
    ''' Get-MsolPartnerInformation. Stored credentials for gstrUsername are required; if none are
    ''' found, the reason is logged and nothing is collected. Errors raised inside the session are
    ''' logged under "Partner Information" and swallowed, so callers never see an exception.
    ''' </summary>
    Public Sub collectPartnerInformation()
        Dim statusMessage As String = "Collecting Company Information..."

        If Not IsScheduleTask Then

            objStatusUpdater.ReportProgress(statusMessage, "Preparing to collect report...", 0)
        End If

        Dim objTable As New DataTable
        Dim tstrErrDetails As String = vbNullString
        Dim lngCount As Integer = 0


        ' Validation and the credential lookup happen before any session object is built, so a
        ' failed check leaves nothing to clean up.
        If Not ValidateInput() Then Exit Sub

        Dim tstrProfileUserName As String = gstrUsername
        Dim tstrPassword As [String] = Nothing
        tstrPassword = ProfileManagerBase.GetPasswordForProfile(gstrUsername)

        ProfileManagerBase.GetProfiles()


        ' An empty or missing password counts as absent credentials; gstrFaultStage keeps the
        ' reason for code that reads it later.
        If String.IsNullOrEmpty(tstrPassword) Then
            gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
            DirectoryHelpers.WriteToLog(0, gstrFaultStage, strReportType, "User")
            Exit Sub
        End If

        'to get DataBase and field properties-these function are commonly used
        GetResultedTable(gstrTableName, objTable)
        Dim EmailID As String = Nothing

        'Establish Windows Powershell Session
        Dim ConnectionUri As New Uri("https://outlook.office365.com/powershell-liveid/")
        ' The plain password is copied character by character into a SecureString because
        ' PSCredential only accepts a SecureString.
        Dim EnteredPassword As New Security.SecureString
        For Each c As Char In tstrPassword
            EnteredPassword.AppendChar(c)
        Next
        Dim Creds As New PSCredential(tstrProfileUserName, EnteredPassword)
        ' The Exchange configuration name selects the remote endpoint; certificate checks stay on,
        ' redirects are capped at four, and the open and operation timeouts are 50000 milliseconds
        ' each.
        Dim CnnInfo As New WSManConnectionInfo(ConnectionUri, "http://schemas.microsoft.com/powershell/Microsoft.Exchange", Creds)

        CnnInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
        CnnInfo.ProxyAccessType = System.Management.Automation.Remoting.ProxyAccessType.IEConfig
        CnnInfo.SkipRevocationCheck = False
        CnnInfo.SkipCACheck = False
        CnnInfo.SkipCNCheck = False
        CnnInfo.MaximumConnectionRedirectionCount = 4
        CnnInfo.OpenTimeout = 50000
        CnnInfo.OperationTimeout = 50000

        Dim exchSession As Runspace = RunspaceFactory.CreateRunspace(CnnInfo)
        Dim pipeline As PowerShell = Nothing

        Try
            If Not IsScheduleTask Then

                objStatusUpdater.ReportProgress(statusMessage, "Establishing connection with Azure AD...", 0)
            End If

            ' The session actually used is a local runspace with the MSOnline module imported; it
            ' replaces the runspace created from the connection info above, and the credential
            ' reaches the service through Connect-MsolService instead.
            Dim connectionConfiguration As InitialSessionState = InitialSessionState.CreateDefault()

            connectionConfiguration.ImportPSModule(New [String]() {"MSOnline"})
            exchSession = RunspaceFactory.CreateRunspace(connectionConfiguration)

            exchSession.Open()

            '---------------------------------------------------------------------

            If mblnCancelReport = True Then
                Exit Sub
            End If


            ' Connect-MsolService and the later query share one runspace, because the sign-in made
            ' by the first call is held in that runspace's session state.
            pipeline = PowerShell.Create()
            Dim commandet As New System.Management.Automation.PSCommand()
            commandet.AddCommand("Connect-MsolService")
            commandet.AddParameter("Credential", Creds)
            pipeline.Commands = commandet
            pipeline.Runspace = exchSession
            pipeline.Invoke()

            Dim policyCmd As New System.Management.Automation.PSCommand()
            policyCmd.AddCommand("Get-MsolPartnerInformation")

            pipeline.Commands = policyCmd
            pipeline.Runspace = exchSession
            DirectoryHelpers.WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Collect Partner Inforamtion")

            ' Invoke blocks until every partner object has been returned into the collection,
            ' which is why the runspace can be closed before the rows are read.
            Dim results As Collection(Of PSObject) = pipeline.Invoke()


            If mblnCancelReport Then
                Exit Sub
            End If

            ' The session is released before row processing; the variables are set to Nothing so
            ' the Finally block does not close or dispose them a second time.
            exchSession.Close()
            exchSession.Dispose()
            exchSession = Nothing
            pipeline.Dispose()
            pipeline = Nothing
            Creds = Nothing
            Dim PartnerSupportEmails As New List(Of String)
            ' With no results objTable stays empty, but InsertintoTables is still called below.
            If (Not results Is Nothing AndAlso results.Count > 0) Then
                DirectoryHelpers.WriteToLog(0, "Collected Collect Partner Inforamtion Report count of " & results.Count, "Azure Report collection", "Partner Information")
                For Each result As PSObject In results
                    If mblnCancelReport Then
                        Exit Sub
                    End If


                    ' Progress names the partner only when the name is not DBNull; the row is
                    ' added either way.
                    If (IsDBNull(result.Properties("PartnerCompanyName").Value)) Then
                    ElseIf Not IsScheduleTask Then

                        objStatusUpdater.ReportProgress(statusMessage, "Collecting report for " & result.Properties("PartnerCompanyName").Value & "...", 0)
                    End If


                    ' Rows are addressed by lngCount, which must equal the index of the row just
                    ' added; it advances once per result at the end of the loop.
                    objTable.Rows.Add()
                    objTable.Rows(lngCount)("Name") = result.Properties("PartnerCompanyName").Value
                    objTable.Rows(lngCount)("Company Type") = result.Properties("CompanyType").Value
                    objTable.Rows(lngCount)("Contracts") = result.Properties("Contracts").Value
                    objTable.Rows(lngCount)("DAP Enabled") = result.Properties("DapEnabled").Value
                    If Not (IsDBNull(result.Properties("PartnerSupportEmails").Value)) Then
                        Dim SupportEmailList As New List(Of String)
                        Dim tempsupportEmails As New StringBuilder
                        Dim supportmails As [String] = Nothing
                        ' The property value is used as a List(Of String). Entries are joined with
                        ' ", " and the trailing separator is trimmed, so ["a","b"] becomes "a, b,
                        ' " and then "a, b". An empty list leaves supportmails as Nothing.
                        SupportEmailList = result.Properties("PartnerSupportEmails").Value
                        If SupportEmailList.Count > 0 Then
                            For i As Integer = 0 To SupportEmailList.Count - 1 Step +1
                                tempsupportEmails.Append(SupportEmailList(i) & ", ")
                            Next
                            supportmails = tempsupportEmails.ToString()
                            tempsupportEmails.Clear()
                            supportmails = supportmails.TrimEnd(","c, " "c)
                        End If
                        objTable.Rows(lngCount)("Partner Support Email") = supportmails
                    Else
                        objTable.Rows(lngCount)("Partner Support Email") = Nothing
                    End If
                    If Not (IsDBNull(result.Properties("PartnerSupportTelephones").Value)) Then
                        Dim PartnerSupportTelephone As New List(Of String)
                        Dim tempsupportTelephone As New StringBuilder
                        Dim TempTelephone As [String] = Nothing
                        ' Telephones follow the same join-and-trim rule as the support emails.
                        PartnerSupportTelephone = result.Properties("PartnerSupportTelephones").Value
                        If PartnerSupportTelephone.Count > 0 Then
                            For i As Integer = 0 To PartnerSupportTelephone.Count - 1 Step +1
                                tempsupportTelephone.Append(PartnerSupportTelephone(i) & ", ")
                            Next
                            TempTelephone = tempsupportTelephone.ToString()
                            tempsupportTelephone.Clear()
                            TempTelephone = TempTelephone.TrimEnd(","c, " "c)
                        End If
                        objTable.Rows(lngCount)("Partner Support Telephones") = TempTelephone
                    Else
                        objTable.Rows(lngCount)("Partner Support Telephones") = Nothing
                    End If
                    objTable.Rows(lngCount)("Partner Commerce URL") = result.Properties("PartnerCommerceURL").Value
                    objTable.Rows(lngCount)("Partner Support URL") = result.Properties("PartnerSupportURL").Value

                    lngCount += 1
                Next

            End If
            ' All rows are written in one call after the loop; a cancel seen inside the loop exits
            ' before this, so no partial partner set is inserted.
            InsertintoTables(gstrTableName, objTable)
            If mblnCancelReport Then

                Exit Sub
            End If
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Partner Information")
            Exit Sub
        Finally
            ' Finally also runs on every early Exit Sub inside Try, so cancellation paths still
            ' release the runspace and pipeline.
            objTable = Nothing
            If Not exchSession Is Nothing Then
                exchSession.Close()
                exchSession.Dispose()
                exchSession = Nothing
            End If
            If Not pipeline Is Nothing Then
                pipeline.Dispose()
                pipeline = Nothing
            End If
            Creds = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Runs Search-UnifiedAuditLog over a remote Exchange Online session for the given operations,
    ''' optional user ids and date window, and stores every returned page into
    ''' SelectedReportTableName. An empty ListOfUsers omits the UserIds filter so every user is
    ''' searched, while ListofOperation is always passed, even when empty.
    ''' </summary>
    Public Sub CollectAuditLog(ByVal ListOfUsers As List(Of String), ByVal ListofOperation As List(Of String), ByVal FromDate As DateTime, ByVal ToDate As DateTime)

        Dim objTable As New DataTable
        Dim EmailID As String = Nothing
        Dim tstrErrDetails As String = vbNullString

        If Not ValidateInput() Then Exit Sub

        Dim statusMessage As String = "Collecting Audit Report..."

        Dim tstrProfileUserName As String = gstrUsername
        Dim tstrPassword As [String] = Nothing
        tstrPassword = ProfileManagerBase.GetPasswordForProfile(gstrUsername)

        ProfileManagerBase.GetProfiles()


        If String.IsNullOrEmpty(tstrPassword) Then
            gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
            DirectoryHelpers.WriteToLog(0, gstrFaultStage, strReportType, "User")
            Exit Sub
        End If
        If Not IsScheduleTask Then

            objStatusUpdater.ReportProgress(statusMessage, "Preparing to collect report...", 0)
        End If

        ' Cancellation is checked before any connection is made, so a report cancelled at this
        ' point opens no session.
        If mblnCancelReport = True Then

            Exit Sub
        End If

        'Establish Windows Powershell Session
        Dim ConnectionUri As New Uri("https://outlook.office365.com/powershell-liveid/")
        Dim EnteredPassword As New Security.SecureString
        For Each c As Char In tstrPassword
            EnteredPassword.AppendChar(c)
        Next
        Dim Creds As New PSCredential(tstrProfileUserName, EnteredPassword)
        ' Unlike the partner collection, this remote runspace is the one actually opened, so the
        ' credential travels with the WSMan connection under Basic authentication.
        Dim CnnInfo As New WSManConnectionInfo(ConnectionUri, "http://schemas.microsoft.com/powershell/Microsoft.Exchange", Creds)

        CnnInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
        CnnInfo.ProxyAccessType = System.Management.Automation.Remoting.ProxyAccessType.IEConfig
        CnnInfo.SkipRevocationCheck = False
        CnnInfo.SkipCACheck = False
        CnnInfo.SkipCNCheck = False
        CnnInfo.MaximumConnectionRedirectionCount = 4
        CnnInfo.OpenTimeout = 50000
        CnnInfo.OperationTimeout = 50000

        Dim exchSession As Runspace = RunspaceFactory.CreateRunspace(CnnInfo)

        Dim pipeline As PowerShell = Nothing

        Try
            If Not IsScheduleTask Then


                objStatusUpdater.ReportProgress(statusMessage, "Establishing connection with Azure AD...", 0)
            End If

            ' Open connects to the remote endpoint; a failure throws and is logged by the Catch
            ' below.
            exchSession.Open()

            '---------------------------------------------------------------------


            If mblnCancelReport = True Then

                Exit Sub
            End If

            pipeline = PowerShell.Create()
            Dim policyCmd As New PSCommand()
            policyCmd.AddCommand("Search-UnifiedAuditLog")
            policyCmd.AddParameter("StartDate", [String].Format(FromDate))
            policyCmd.AddParameter("EndDate", [String].Format(ToDate))
            Dim selectedEvents As Array = ListofOperation.ToArray
            policyCmd.AddParameter("Operations", selectedEvents)
            If ListOfUsers.Count > 0 Then
                Dim SelectedUsers As Array = ListOfUsers.ToArray
                policyCmd.AddParameter("Userids", SelectedUsers)
            End If
            ' SessionId ties repeated invocations of this same command together. With
            ' ReturnLargeSet and ResultSize 1000, the service returns results in pages of up to
            ' 1000, and each Invoke yields the next page. Ticks of the current time keep the id
            ' distinct per run.
            policyCmd.AddParameter("SessionId", DateTime.Now.Ticks.ToString())
            policyCmd.AddParameter("SessionCommand", "ReturnLargeSet")
            policyCmd.AddParameter("ResultSize", 1000)

            pipeline.Commands = policyCmd
            pipeline.Runspace = exchSession
            If mblnCancelReport = True Then

                Exit Sub
            End If

            If Not IsScheduleTask Then


                objStatusUpdater.ReportProgress(statusMessage, "Preparing to collect audit log into database...", 0)
            End If

            ' This schema, with CreationDate typed as DateTime, is passed to
            ' StoreReportintoDatabase before any data is fetched; the rows written later come from
            ' WriteToDataBase's own table.
            objTable.Columns.Add("RecordType", Type.[GetType]("System.String"))

            objTable.Columns.Add("CreationDate", Type.GetType("System.DateTime"))
            objTable.Columns.Add("UserIds", Type.GetType("System.String"))
            objTable.Columns.Add("Operations", Type.GetType("System.String"))
            objTable.Columns.Add("AuditData", Type.GetType("System.String"))
            objTable.Columns.Add("ResultIndex", Type.GetType("System.String"))
            objTable.Columns.Add("ResultCount", Type.GetType("System.String"))
            objTable.Columns.Add("Identity", Type.[GetType]("System.String"))
            objTable.Columns.Add("IsValid", Type.[GetType]("System.String"))
            objTable.Columns.Add("ObjectState", Type.[GetType]("System.String"))

            StoreReportintoDatabase(TenantName, SelectedReportTableName, objTable)
            If mblnCancelReport = True Then

                Exit Sub
            End If



            ' The empty collection and zero count are the starting state for the paging recursion;
            ' the first Invoke result replaces the collection.
            Dim collectionObj As New Collection(Of PSObject)
            Dim count As Integer = 0
            If Not IsScheduleTask Then


                objStatusUpdater.ReportProgress(statusMessage, "Collecting Audit Data...", 0)
            End If
            CollectedAuditLogToDataBase(pipeline, collectionObj, count)


        Catch ex As Exception
            DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "User")
            Exit Sub
        Finally
            objTable = Nothing
            If Not exchSession Is Nothing Then
                exchSession.Close()
                exchSession.Dispose()
                exchSession = Nothing
            End If
            If Not pipeline Is Nothing Then
                pipeline.Dispose()
                pipeline = Nothing
            End If
            Creds = Nothing
        End Try
    End Sub



    ''' <summary>
    ''' Fetches one page by invoking the prepared pipeline, writes it, and recurses until the
    ''' running total reaches the ResultCount carried on the page's first record. CollectedObj and
    ''' CurrentCount are ByVal, so the total lives only in the recursion arguments. Example:
    ''' ResultCount 2500 gives pages of 1000, 1000 and 500, totals 1000, 2000 and 2500, and then it
    ''' stops. An empty page ends the recursion.
    ''' </summary>
    Public Sub CollectedAuditLogToDataBase(ByVal PowerShell As Management.Automation.PowerShell, ByVal CollectedObj As Collections.ObjectModel.Collection(Of Management.Automation.PSObject), ByVal CurrentCount As Integer)

        If mblnCancelReport Then
            Exit Sub
        End If
        CollectedObj = PowerShell.Invoke()
        If mblnCancelReport Then
            Exit Sub
        End If
        Dim TotalCount As Integer
        If CollectedObj.Count > 0 Then
            CurrentCount = CurrentCount + CollectedObj.Count
            WriteToDataBase(CollectedObj)
            Try
                ' If ResultCount cannot be read, the error is logged and TotalCount stays 0;
                ' paging then continues until an empty page comes back, since a positive running
                ' total never equals 0.
                TotalCount = CollectedObj(0).Properties("ResultCount").Value
                DirectoryHelpers.WriteToLog(0, "Total Count of Audit Log report " & TotalCount, "Azure report Collection", "Collect Audit log to database")
            Catch ex As Exception
                DirectoryHelpers.WriteToLog(0, ex.Message, "Azure report Collection", "Collect Audit log to database")

            End Try

            ' CurrentCount is positive after any non-empty page, so in practice this reduces to
            ' the total not yet being reached.
            If CurrentCount <> TotalCount And CurrentCount <> 0 Then
                CollectedAuditLogToDataBase(PowerShell, CollectedObj, CurrentCount)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Copies one page of audit records into a DataTable of string columns named after the record
    ''' properties, then inserts it with InsertAuditLogValues. Each property goes into the column of
    ''' the same name. An exception here is not caught in this method; it propagates through
    ''' CollectedAuditLogToDataBase to CollectAuditLog, which logs it.
    ''' </summary>
    Public Sub WriteToDataBase(ByVal results As Collection(Of System.Management.Automation.PSObject))
        Dim lngCount As Integer
        Dim objTable As New DataTable
        Dim strValue As String = Nothing

        objTable.Columns.Add("RecordType", Type.[GetType]("System.String"))

        objTable.Columns.Add("CreationDate", Type.[GetType]("System.String"))
        objTable.Columns.Add("UserIds", Type.[GetType]("System.String"))
        objTable.Columns.Add("Operations", Type.[GetType]("System.String"))
        objTable.Columns.Add("AuditData", Type.[GetType]("System.String"))
        objTable.Columns.Add("ResultIndex", Type.[GetType]("System.String"))
        objTable.Columns.Add("ResultCount", Type.[GetType]("System.String"))
        objTable.Columns.Add("Identity", Type.[GetType]("System.String"))
        objTable.Columns.Add("IsValid", Type.[GetType]("System.String"))
        objTable.Columns.Add("ObjectState", Type.[GetType]("System.String"))
        For Each result As PSObject In results

            ' Cancelling partway through a page returns before InsertAuditLogValues, so nothing
            ' from this page is written.
            If mblnCancelReport Then
                Exit Sub
            End If


            objTable.Rows.Add()


            For Each resultProperty As PSPropertyInfo In result.Properties


                If mblnCancelReport Then
                    Exit Sub
                End If
                ' A Name property only drives the progress text here.
                If resultProperty.Name = "Name" Then
                    If Not IsScheduleTask Then
                        objStatusUpdater.ReportProgress(strReportType, "Collecting Report for """ & resultProperty.Value & """", 0)
                    End If

                End If
                If resultProperty.Name = "AuditData" Then
                    ' SplitValues fills strValue from the raw AuditData text; an empty or null
                    ' result is stored as an empty string rather than DBNull.
                    SplitValues(resultProperty.Value.ToString(), strValue)

                    If String.IsNullOrEmpty(strValue) Then
                        objTable.Rows(lngCount)(resultProperty.Name) = ""
                    Else
                        objTable.Rows(lngCount)(resultProperty.Name) = strValue
                    End If
                ElseIf resultProperty.Name = "CreationDate" Then
                    Dim CreationDate As New DateTime
                    ' The CreationDate text is parsed by ConvertoDateTime and converted to local
                    ' time before being stored in the string column.
                    CreationDate = ConvertoDateTime(resultProperty.Value.ToString())
                    objTable.Rows(lngCount)(resultProperty.Name) = CreationDate.ToLocalTime

                Else
                    objTable.Rows(lngCount)(resultProperty.Name) = resultProperty.Value
                End If

            Next

            ' Keeps lngCount equal to the index of the next row that Rows.Add will create.
            lngCount = lngCount + 1
        Next
        DirectoryHelpers.WriteToLog(0, "Total Log Count carried on this iteration " & objTable.Rows.Count, "Azure Report Collection", "Write To Database")
        InsertAuditLogValues(objTable)
    End Sub

    ''' <summary>
    ''' Inserts each row of Tableval into SelectedReportTableName through ADODB, one parameterized
    ''' INSERT per row. Column names are taken in order and bracketed, each with one ? marker, so
    ''' three columns A, B, C yield "[A],[B],[C]" and "?,?,?". Nothing is written unless the
    ''' database check passes and the table already exists.
    ''' </summary>
    Public Sub InsertAuditLogValues(ByVal Tableval As DataTable)
        Dim collist As New List(Of String)
        Dim ValueList As StringBuilder
        Dim CommaValueList As StringBuilder
        Dim ColumnsValue As String = Nothing
        Dim RowValues As String = Nothing
        Dim strRowValues As String = Nothing
        Dim strDBPath As String = Nothing
        Dim con = Nothing
        Dim ColValue As String = Nothing
        Dim ParamList As New StringBuilder()
        Dim InsertCmd As ADODB.Command = Nothing
        collist = New List(Of String)()
        ValueList = New StringBuilder()
        CommaValueList = New StringBuilder()
        ColumnsValue = Nothing
        RowValues = Nothing
        strRowValues = Nothing
        For ColumnLoop As Integer = 0 To Tableval.Columns.Count - 1
            ColValue = Tableval.Columns(ColumnLoop).ToString()
            collist.Add(ColValue)
            ValueList.Append("[" & ColValue & "],")
            ParamList.Append("?,")
        Next
        ColumnsValue = ValueList.ToString()
        ColumnsValue = ColumnsValue.TrimEnd(","c)  '//to remove the last comma
        Dim ParamMarkers As String = ParamList.ToString().TrimEnd(","c)
        GetDataBaseLocation(strDBPath)

        Try
            If CheckDB(strDBPath) AndAlso Common.TableExists(strDBPath, SelectedReportTableName) Then
                If DirectoryHelpers.OpenConnection(con, strDBPath) Then

                    'Append values to the insert statement
                    For row As Integer = 0 To Tableval.Rows.Count - 1
                        If mblnCancelReport = True Then 'When report is canceled this returns true. Then exit from the report.

                            Exit Sub
                        End If
                        ' This quoted, comma-joined copy of the row, with inner quotes doubled, is
                        ' used only by the filter below; the insert itself binds the values as
                        ' parameters.
                        For Each strColl In collist
                            ColValue = Tableval.Rows(row)(strColl).ToString.Replace("""", """""")
                            CommaValueList.Append("""" & ColValue & """,")

                        Next
                        strRowValues = CommaValueList.ToString()
                        strRowValues = strRowValues.TrimEnd(","c)
                        ' Rows whose text mentions both the password initial-auth logon and a
                        ' successful result status are skipped. The match ignores case because the
                        ' row text is lowercased. The builder must be cleared before continuing,
                        ' or the next row would inherit this text.
                        If strRowValues.ToLower.Contains("passwordlogoninitialauthusingpassword") AndAlso strRowValues.ToLower.Contains("resultstatus: success") Then

                            strRowValues = Nothing
                            CommaValueList.Clear()
                            Continue For
                        End If

                        InsertCmd = New ADODB.Command()
                        InsertCmd.ActiveConnection = con
                        InsertCmd.CommandText = "Insert Into [" & SelectedReportTableName & "] (" & ColumnsValue & ") Values (" & ParamMarkers & ")"
                        For Each strColl In collist
                            ColValue = Tableval.Rows(row)(strColl).ToString()
                            ' Each value is bound as a long Unicode text parameter sized to its
                            ' length, with a minimum size of 1 so an empty string still gives a
                            ' valid parameter.
                            InsertCmd.Parameters.Append(InsertCmd.CreateParameter("", ADODB.DataTypeEnum.adLongVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(ColValue.Length, 1), ColValue))
                        Next
                        InsertCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        InsertCmd = Nothing
                        CommaValueList.Clear()
                    Next


                    ' On normal completion the connection closes here; on an exception the Catch
                    ' closes it instead, and rows inserted before the failure stay written.
                    DirectoryHelpers.CloseConnection(con)

                End If

            End If

        Catch ex As Exception
            If Not (con Is Nothing) Then
                DirectoryHelpers.CloseConnection(con)
            End If
            DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "StoreReportintodatabase-Connection")
        Finally

            If Not collist Is Nothing Then
                collist.Clear()
                collist = Nothing
            End If
            If Not ValueList Is Nothing Then
                ValueList.Clear()
                ValueList = Nothing
            End If

            If Not CommaValueList Is Nothing Then
                CommaValueList.Clear()
                CommaValueList = Nothing
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Finds the first settings row whose Report Name equals gstrReportNodeValue, turns its filters
    ''' into user and operation lists and a date window, and starts CollectAuditLog.
    ''' </summary>
    Public Sub AuditLog(ByVal PropertyTable As DataTable)
        Dim Reports As Boolean
        Dim Listofuser As New List(Of String)
        Dim ListofOperations As New List(Of String)
        Dim ListOfEvents As New List(Of String)
        Dim EventScope As String
        Dim UserScope As String = Nothing
        Dim ScopeName As String = Nothing
        Dim FilterName As String
        Dim FromDate As DateTime
        Dim ToDate As DateTime
        Dim SelectedUsers As String
        Dim SelectedEvents As String
        Dim FilterList As String = Nothing
        Dim TempDate As String = Nothing
        FromDate = Nothing
        ToDate = Nothing
        For sno As Integer = 0 To PropertyTable.Rows.Count - 1 Step +1
            ' Only the first row whose Report Name equals gstrReportNodeValue is used.
            If PropertyTable.Rows(sno)("Report Name") = gstrReportNodeValue Then
                Reports = PropertyTable.Rows(sno)("User FilterName")
                FilterName = PropertyTable.Rows(sno)("DateRange FilterName")
                If Reports = True Then
                Else
                    If Not IsDBNull(PropertyTable.Rows(sno)("Selected Users")) Then
                        SelectedUsers = PropertyTable.Rows(sno)("Selected Users")
                    End If

                End If

                SelectedEvents = PropertyTable.Rows(sno)("Selected Events")
                FilterList = PropertyTable.Rows(sno)("From Date")
                TempDate = PropertyTable.Rows(sno)("To Date")
                Exit For
            End If
        Next

        If mblnCancelReport Then
            Exit Sub
        End If
        ' With the user filter flag set, Listofuser stays empty, which later leaves out the
        ' UserIds parameter so all users are searched.
        If Reports = True Then

        Else
            If String.IsNullOrEmpty(SelectedUsers) Then
            Else
                splittingProperty(SelectedUsers, Listofuser)

            End If

        End If
        If mblnCancelReport Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(SelectedEvents) Then
        Else
            splittingProperty(SelectedEvents, ListofOperations)
            For Each abc As String In ListofOperations
                ' Selected Events entries have the form "Group/Operation"; only the text after the
                ' first slash is passed on as the operation name, so each entry needs a slash.
                ListOfEvents.Add(abc.Split("/"c)(1))
            Next

        End If
        If mblnCancelReport Then
            Exit Sub
        End If
        ' Filter names containing On or Between use the stored dates, widened to whole UTC days: a
        ' From date on day D starts at 00:00:01, and a To date on day E ends at 23:59:59 plus 59
        ' ms. Other filter names are resolved by GetFromDateandToDate.
        If FilterName.Contains("On") Or FilterName.Contains("Between") Then
            FromDate = ConvertoDateTime(FilterList)
            ToDate = ConvertoDateTime(TempDate)
            FromDate = New DateTime(FromDate.Year, FromDate.Month, FromDate.Day, 0, 0, 1, 0, DateTimeKind.Utc)
            ToDate = New DateTime(ToDate.Year, ToDate.Month, ToDate.Day, 23, 59, 59, 59, DateTimeKind.Utc)
        Else


            GetFromDateandToDate(FilterName, FromDate, ToDate)
        End If
        CollectAuditLog(Listofuser, ListOfEvents, FromDate, ToDate)


    End Sub

#Region "Properties"

    ''' <summary>
    ''' Loads the tblAuditLogSettings rows from the settings file at SettingsPath into
    ''' ResultedTable, which is passed ByRef so the helper can replace it.
    ''' </summary>
    Public Sub GetProperties(ByRef ResultedTable As DataTable)
        Common.GetDataFromXML(SettingsPath, ResultedTable, "tblAuditLogSettings") '-get Properties from settings.xml - commonly used function
    End Sub
#End Region

    ''' <summary>
    ''' Splits on '?' and appends the non-empty pieces to PropertyList without clearing it first, so
    ''' "a??b?" adds "a" and "b". The empty pieces come from doubled or trailing separators.
    ''' </summary>
    Protected Sub splittingProperty(ByVal strValue As String, ByRef PropertyList As List(Of String))
        Dim strarray() As [String]
        'Splits the collection
        strarray = strValue.Split("?"c)

        For Each item As [String] In strarray
            If item = "" Then
                Continue For
            End If
            PropertyList.Add(item)

        Next
    End Sub
End Class
