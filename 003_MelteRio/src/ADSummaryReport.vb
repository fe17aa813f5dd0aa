' Counts objects in Active Directory for one of several summary reports and writes the counts as
' rows into a report table, using recordsets opened through DirectoryHelpers. CollectData copies
' the report parameters into fields, builds the account name and shows a progress dialog that is
' given this object as its data collector. PrepareReport reads those fields, picks one collector
' from the object class name (and, for groups, from the report ID), runs it, closes the dialog and
' records a collection status. Each collector opens a connection and an empty recordset, gets the
' domain's LDAP path, runs DirectorySearcher queries and appends one row per category, OU or
' group. Cancelling reaches the collectors through the dialog's event, which sets a flag that
' their loops check between items after handling pending window input.
Imports Microsoft.VisualBasic
Imports System
Imports System.DirectoryServices
Imports System.Management.Automation
Imports ActiveDirectory


''' <summary>
''' Each run's state lives in instance fields and is overwritten by the next CollectData call, so
''' one instance should run one report at a time. CollectData resets the cancel and completion flags
''' at the start of every run.
''' </summary>
Public Class ADSummaryReport

    ''' <summary>
    ''' Source name passed to WriteToLog and SetErrorInfo, so log entries from every collector here
    ''' carry the same class label.
    ''' </summary>
    Private Const CLASS_NAME As String = "ADSummaryReport"
    Private Const DOMAIN_SUMMARY_REPORT_ID As String = "DomainSummary"
    Private Const ORG_UNIT_SUMMARY_REPORT_ID As String = "OUSummary"
    Private Const COMPUTER_SUMMARY_REPORT_ID As String = "ComputerSummary"
    ''' <summary>
    ''' Compared with m_ReportID in both PrepareReport and GetReportName to choose between the two
    ''' group reports. A report ID that matches neither constant, paired with class name Group, runs
    ''' no collector and gets no report name.
    ''' </summary>
    Private Const GROUP_GENERAL_SUMMARY_REPORT_ID As String = "GroupGeneralSummary"
    Private Const GROUP_MEMBER_SUMMARY_REPORT_ID As String = "GroupMembersSummary"

    Private m_AppPath As String
    ''' <summary>
    ''' User name exactly as the caller set it. The DirectoryEntry binds and the ADsOpenObject
    ''' member binds use this raw value, not the domain-qualified m_strConnectAs. When it is empty,
    ''' each DirectoryEntry is built without credentials and binds with the process's own security
    ''' context.
    ''' </summary>
    Private m_ConnectAsUser As String
    ''' <summary>
    ''' Written into the DomainName column of every row, shown in the progress text, passed to the
    ''' status log, and put in front of the user name in CollectData when that name has no domain
    ''' part.
    ''' </summary>
    Private m_DomainName As String
    Private m_HostName As String
    ''' <summary>
    ''' Used only together with a non-empty m_ConnectAsUser; when the user name is empty the
    ''' DirectoryEntry binds are built without it.
    ''' </summary>
    Private m_ConnectAsPassword As String
    Private m_LogFileName As String
    ''' <summary>
    ''' Account name given to GetDefaultNamingContext, built in CollectData. For example, domain
    ''' CORP and user svc give CORP\svc, while a user already written as OTHER\svc stays as it is.
    ''' </summary>
    Private m_strConnectAs As String
    ''' <summary>
    ''' Drives the Select Case in PrepareReport and the name returned by GetReportName; the values
    ''' matched there are Domain, OrganizationalUnit, Group and ComputerAccount.
    ''' </summary>
    Private m_ObjectClassName As String
    ''' <summary>
    ''' Decides which group report runs when the class is Group, and is passed to SetErrorInfo and
    ''' SetReportCollectionStatus as the report identity.
    ''' </summary>
    Private m_ReportID As String
    ''' <summary>
    ''' Passed to each collector and from there to OpenConnection, so it selects the database the
    ''' rows go into.
    ''' </summary>
    Private m_ReportDBName As String
    ''' <summary>
    ''' Table named in the SELECT that opens the empty recordset, so its columns must match the
    ''' names each collector assigns, such as DomainName, HostName, Description and Value.
    ''' </summary>
    Private m_ReportTableName As String
    Private m_lngWndHandle As Integer
    ''' <summary>
    ''' Set to True only by the dialog's cancel event and reset to False by CollectData. The
    ''' collectors read it once per category, OU, group or group member.
    ''' </summary>
    Private m_blnIsCancelled As Boolean
    ''' <summary>
    ''' Set True in PrepareReport only when no cancel was seen; it decides between status D and C.
    ''' </summary>
    Private m_blnIsReportCompleted As Boolean
    ''' <summary>
    ''' Copied from the report database name in CollectData; it is where bind errors and the final
    ''' collection status are recorded.
    ''' </summary>
    Private m_strReportAuditDBName As String

    ' progress dialog object
    Private WithEvents objProcessingDlg As ARKADUIUtilsCOM60.ProgressDlg

    '####################################################################
    ' Procedure     :   AppPath (Property)
    ' Inputs        :   None
    ' Outputs       :   None
    ' Remarks       :   The Application path of EVRENOConfig (AD DC Reports).mdb
    ' Purpose       :   OS level compatability.
    '####################################################################
    Public Property AppPath() As String
        Get
            Return m_AppPath
        End Get
        Set(ByVal value As String)
            m_AppPath = value
            ' The setter also changes the shared ActiveDirectoryConstants path, which affects every
            ' user of it in the process, not only this instance.
            ActiveDirectoryConstants.gstrAppPath = value
        End Set
    End Property

    '####################################################################
    ' Procedure     :   ErrorLogFile (Write-only Property) 
    ' Inputs        :   LogPath - Path and file name of the Error Log File to use
    '               
    ' Remarks       :   The default is the Error Log file for the Application path
    '                   of EVRENOConfig (AD DC Reports).mdb i.e. MelteRio.log
    '####################################################################
    Public WriteOnly Property ErrorLogFile() As String
        Set(ByVal LogPath As String)
            ' Only stores the path. The value is not passed to DirectoryHelpers.WriteToLog by any
            ' code in this class.
            m_LogFileName = LogPath
        End Set
    End Property


    '####################################################################
    ' Procedure     :   HostName (Write-only Property) 
    ' Inputs        :   Value - DC Name.
    '               
    ' Remarks       :   Sets the DC Name.
    '####################################################################

    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            ' Set this before a report runs, because GetDefaultNamingContext, the row columns and
            ' the per-member LDAP paths all read m_HostName.
            m_HostName = Value
        End Set
    End Property

    '####################################################################
    ' Procedure     :   ConnectAsPassword (Write-only) 
    '               
    ' Remarks       :   The password of the user account to connect as
    '####################################################################

    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            m_ConnectAsPassword = Value
        End Set
    End Property

    '####################################################################
    ' Procedure     :   DomainName (Write-only Property)
    ' Inputs        :   Value - Win NT style format of domain name
    ' Outputs       :   None
    ' Remarks       :   Sets the domain name
    '####################################################################

    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            ' When this is set and the user name has no backslash, CollectData builds the account
            ' name as Domain\User.
            m_DomainName = Value
        End Set
    End Property

    '####################################################################
    ' Procedure     :   ConnectAsUser (Write-only Property) 
    ' Inputs        :   Value - user name of the user account to connect as
    '               
    ' Remarks       :   The user name must be in the form of 'User or 'Domain\User'
    '####################################################################

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            ' The value is kept in its raw form; only m_strConnectAs gets the domain prefix.
            m_ConnectAsUser = Value
        End Set
    End Property

    '####################################################################
    ' Procedure     :   CollectData            
    ' Remarks       :   Will begin the collection process.
    '####################################################################

    Public Sub CollectData(ByRef strReportID As String, ByRef strObjectClassName As String, ByRef strReportDBName As String, ByRef strReportTableName As String, ByRef lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean)

        ' Under Resume Next a failing statement is skipped and the next one runs, so a failure
        ' while building the dialog does not reach the caller as an exception; it shows up only as
        ' a dialog that is missing or only partly set up.
        On Error Resume Next

        ' The arguments are copied into fields because the collection itself runs in
        ' PrepareReport, which takes no parameters and reads everything from these fields.
        m_ReportID = strReportID
        m_ObjectClassName = strObjectClassName
        m_ReportDBName = strReportDBName
        m_lngWndHandle = lngWndHandle
        ' Both flags are reset on every run, so a cancel from an earlier report on the same
        ' instance does not carry over into this one.
        m_blnIsCancelled = False
        m_blnIsReportCompleted = False
        ' Bind errors and the final status go to the same database the report rows are written to.
        m_strReportAuditDBName = m_ReportDBName
        m_ReportTableName = strReportTableName
        ' The user as given, or none, unless the domain prefix is added below.
        m_strConnectAs = m_ConnectAsUser
        ' Trim treats a user or domain made only of spaces as empty. Example: user svc and domain
        ' CORP give CORP\svc; user OTHER\svc stays unchanged because it already has a backslash;
        ' an empty user leaves m_strConnectAs empty whatever the domain is.
        If Len(Trim(m_ConnectAsUser)) <> 0 Then
            If Len(Trim(m_DomainName)) <> 0 Then
                If Not m_ConnectAsUser.Contains("\") Then
                    m_strConnectAs = m_DomainName & "\" & m_ConnectAsUser
                End If

            End If
        End If

        ' The dialog is created only once per instance and reused on later runs. Because it is
        ' declared WithEvents, its cancel event stays wired to
        ' objProcessingDlg_onReportCollectionCanceled.
        If objProcessingDlg Is Nothing Then
            objProcessingDlg = New ARKADUIUtilsCOM60.ProgressDlg()
        End If

        Dim objTemp As Object

        ' The inner ProgressDialog is attached only when the wrapper does not already have one, so
        ' a reused wrapper keeps its existing window object.
        If objProcessingDlg.ProgressDialog Is Nothing Then
            objProcessingDlg.ProgressDialog = New ProgressDialog()
        End If

        ' The dialog is given this object as its data collector. The cancel button is shown but
        ' disabled; it stays disabled until a collector enables it just before its searches begin.
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = False

        'If it is Execute mode show the processing dialog
        objProcessingDlg.ShowDialog(IsScheduleMode)

' Normal exit path: the temporary object reference is released before leaving.
ExitHandler:
        objTemp = Nothing
        Exit Sub

        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "DataCOM CollecData - Error")
        Resume ExitHandler

    End Sub

    '####################################################################
    ' Procedure     :   PrepareReport
    '               
    ' Remarks       :   Prepares the report
    '####################################################################

    Public Sub PrepareReport()

        ' PrepareReport uses objProcessingDlg and the fields set by CollectData, so CollectData
        ' has to run on this instance first. Under Resume Next, failures inside a collector are
        ' skipped rather than raised, and they do not stop the status from being logged
        ' afterwards.
        On Error Resume Next

        Dim strFinalLoggedDBName As String
        Dim strCollectionStatus As String

        ' Disable the cancel button
        objProcessingDlg.EnableCancelButton(False)
        ' The cancel button stays disabled while the dialog shows the preparing text; each
        ' collector turns it back on once its connection work starts.
        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        ' Set the cursor to default
        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default

        'Get the report name
        strFinalLoggedDBName = GetReportName(m_ObjectClassName, m_ReportID)

        ' The collector is chosen by exact match on the class name. An unknown class name, or
        ' class Group with a report ID that matches neither group constant, runs no collector; the
        ' dialog is still closed and status D is logged, because the cancel flag was never set.
        Select Case m_ObjectClassName

            Case "Domain"
                ' Every collector receives the report database name in its strReportTableName
                ' parameter and passes it to OpenConnection; the table it writes to comes from
                ' m_ReportTableName instead.
                CollectDomain(m_ReportDBName, m_strConnectAs)
            Case "OrganizationalUnit"
                CollectOrganizationalUnit(m_ReportDBName, m_strConnectAs)
            Case "Group"
                If m_ReportID = GROUP_GENERAL_SUMMARY_REPORT_ID Then
                    CollectGroupGeneral(m_ReportDBName, m_strConnectAs)
                ElseIf m_ReportID = GROUP_MEMBER_SUMMARY_REPORT_ID Then
                    CollectGroupMember(m_ReportDBName, m_strConnectAs)
                End If
            Case "ComputerAccount"
                CollectComputerAccount(m_ReportDBName, m_strConnectAs)

        End Select

        'close the processing dialog
        objProcessingDlg.CloseDialog()

        ' A run counts as completed only when no cancel event arrived before this point. Errors
        ' skipped under Resume Next do not change this.
        If Not m_blnIsCancelled Then
            'if the user did not cancel the operation then
            m_blnIsReportCompleted = True
        End If

        'Set collection status as collected
        strCollectionStatus = "D"

        ' Worked case: a user who cancels during the third category sets m_blnIsCancelled, so
        ' m_blnIsReportCompleted stays False and status C is logged instead of D. Rows already
        ' written for the first two categories remain in the table.
        If Not m_blnIsReportCompleted Then
            strCollectionStatus = "C"
        End If

        'write entry to log status table
        DirectoryHelpers.SetReportCollectionStatus(m_DomainName, m_HostName, m_ReportID, strFinalLoggedDBName, m_strReportAuditDBName, strCollectionStatus)

        'Change the cursor
        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor

    End Sub
    '####################################################################
    ' Procedure     :   GetReportName
    ' Inputs        :   strObjectClassName - Name of the Object Class  
    '                   strReportID - Object Report Title
    ' Remarks       :   This function returns the report name
    '####################################################################

    Public Function GetReportName(ByRef strObjectClassName As String, ByRef strReportID As String) As String

        ' Maps the class name and report ID to the display name used in progress text, error logs
        ' and the status entry. Example: Group with GroupMembersSummary gives Groups-Members
        ' Summary. Any other combination returns Nothing, because no branch assigns the result.
        Select Case strObjectClassName

            Case "Domain"
                GetReportName = "Domain Summary"
            Case "OrganizationalUnit"
                GetReportName = "Organizational Units Summary"
            Case "Group"
                If strReportID = GROUP_GENERAL_SUMMARY_REPORT_ID Then
                    GetReportName = "Groups-General Summary"
                ElseIf strReportID = GROUP_MEMBER_SUMMARY_REPORT_ID Then
                    GetReportName = "Groups-Members Summary"
                End If
            Case "ComputerAccount"
                GetReportName = "Computers Summary"

        End Select

    End Function

    '####################################################################
    ' Procedure     :   CollectDomain
    ' Inputs        :   strReportTableName - Report Table Name
    '                   strConnectAs - Login domain and user name
    ' Remarks       :   This sub routine collects the data for Domain Report
    '####################################################################

    Private Sub CollectDomain(ByVal strReportTableName As String, ByVal strConnectAs As String)

        ' Counts six object categories across the whole domain and writes one row per category
        ' with DomainName, HostName, Description and Value. Under Resume Next a failing step is
        ' skipped rather than ending the sub, so the closing calls at the bottom are always
        ' reached.
        On Error Resume Next

        Dim strSQL As String
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim strLDAPPath As String
        Dim strObjectCategory As String
        Dim strDescription As String
        Dim vErrorSource As Object
        Dim strFilter As String
        Dim asFilterString() As String
        Dim lInfoCategory As Long
        Dim objDESearcher As DirectorySearcher
        Dim objSearchResults As SearchResultCollection
        Dim de As DirectoryEntry

        With objProcessingDlg
            'Set the report item description in the dialog
            .SetReportDescription("Collecting '" & GetReportName(m_ObjectClassName, m_ReportID) & "' report for '" & m_DomainName & "'")
        End With

        ' Cancel is enabled only now, so a click can be processed from here on through the
        ' DoEvents calls inside the category loop.
        objProcessingDlg.EnableCancelButton(True)

        'open the connection
        If (DirectoryHelpers.OpenConnection(objConn, strReportTableName)) Then
            'Create the sql
            strSQL = "SELECT * FROM " & m_ReportTableName & " WHERE 1=2"
            ' The WHERE 1=2 condition is never true, so the recordset opens with no rows and
            ' serves only to add new rows with the table's columns. It is forward-only, optimistic
            ' and server-side.
            If (DirectoryHelpers.OpenRecordSet(objRS, strSQL, objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer)) Then

                'Get the ldap path

                If GetDefaultNamingContext(m_HostName, m_strConnectAs, m_ConnectAsPassword, strLDAPPath, vErrorSource) Then
                    'Build the Array of Filter expression
                    asFilterString = {"(Objectcategory=foreignsecurityprincipal);Foreign Security Principals", _
                                      "(Objectcategory=OrganizationalUnit);Organizational Units", _
                                      "(Objectcategory=Computer);Computers", _
                                      "(&(Objectcategory=person)(objectclass=user));Users", _
                                      "(Objectcategory=group);Groups", _
                                      "(&(Objectcategory=person)(objectclass=contact));Contacts"}

                    ' Each filter entry has the form filter;label. The label picks the Description
                    ' text and the progress message, and only the part before the semicolon is
                    ' sent to the server.
                    strObjectCategory = String.Empty
                    If Not String.IsNullOrEmpty(m_ConnectAsUser) Then
                        ' Binds with the raw user name and password when a user is set; otherwise
                        ' no credentials are given and the bind uses the current security context.
                        de = New DirectoryEntry(strLDAPPath, m_ConnectAsUser, m_ConnectAsPassword)
                    Else
                        de = New DirectoryEntry(strLDAPPath)
                    End If

                    ' The search starts at the domain naming context with the default subtree
                    ' scope, so objects at any depth are counted. Only cn and name are loaded
                    ' because results are only counted. PageSize 1000 turns on paged searching, so
                    ' the count covers every match rather than just the first page.
                    objDESearcher = New DirectorySearcher(de)
                    objDESearcher.PropertiesToLoad.AddRange(New String() {"cn", "name"})
                    objDESearcher.PageSize = 1000

                    'Start listing items
                    For Each strFilter In asFilterString
                        ' The counter is reset before the cancel check, and cancel is checked once
                        ' per category. A cancel therefore takes effect between searches, never
                        ' during a FindAll.
                        lInfoCategory = 0
                        'Check for the cancel flag
                        If m_blnIsCancelled Then
                            Exit For
                        End If

                        'if there are any events in the queue, do them
                        If (ActiveDirectoryConstants.GetInputState() <> False) Then
                            ' Pending window input is handled only when GetInputState reports
                            ' some. This is what lets a click on the dialog's cancel button raise
                            ' the event that sets m_blnIsCancelled.
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        'Get the object category string
                        strObjectCategory = strFilter.Substring(strFilter.IndexOf(";") + 1)
                        'Get the filter string
                        strFilter = strFilter.Remove(strFilter.IndexOf(";"))

                        'Show the object category in the label
                        objProcessingDlg.SetReportItemDescription("Enumerating  " & strObjectCategory & " in " & m_DomainName & "...")
                        ' Example split: (Objectcategory=group);Groups gives the label Groups and
                        ' the filter (Objectcategory=group). The loop variable is reassigned, but
                        ' the array entry itself is left unchanged.
                        objDESearcher.Filter = strFilter

                        'FindAll the search result
                        objSearchResults = objDESearcher.FindAll()

                        ' The count is obtained by enumerating the results one by one, since only
                        ' the total is needed.
                        For Each sr As SearchResult In objSearchResults
                            lInfoCategory = lInfoCategory + 1

                        Next

                        ' Err is cleared here, so the check after Update sees only failures from
                        ' filling and saving this row, not errors left over from the search.
                        Err.Clear()

                        'Add the Object count
                        'Fill the record set with the data to be written
                        objRS.AddNew()
                        ' Every label in the filter array has a matching branch here, so each row
                        ' gets a description for its own category.
                        If strObjectCategory = "Users" Then
                            strDescription = "Total number of Users"
                        ElseIf strObjectCategory = "Groups" Then
                            strDescription = "Total number of Groups"
                        ElseIf strObjectCategory = "Computers" Then
                            strDescription = "Total number of Computers"
                        ElseIf strObjectCategory = "Organizational Units" Then
                            strDescription = "Total number of Organizational Units"
                        ElseIf strObjectCategory = "Contacts" Then
                            strDescription = "Total number of Contacts"
                        ElseIf strObjectCategory = "Foreign Security Principals" Then
                            strDescription = "Total number of Foreign Security Principals"
                        End If

                        objRS("DomainName") = m_DomainName
                        objRS("HostName") = m_HostName
                        objRS("Description") = strDescription
                        ' Value holds the number of objects found for this category, for example
                        ' 42 users.
                        objRS("Value") = lInfoCategory

                        objRS.Update()
                        ' A failed Update is logged, and CancelUpdate drops the pending row so it
                        ' does not block the next AddNew. The loop then moves on to the next
                        ' category.
                        If Err.Number <> 0 Then
                            DirectoryHelpers.WriteToLog(Err.Number, Err.Description, CLASS_NAME, GetReportName(m_ObjectClassName, m_ReportID))
                            objRS.CancelUpdate()
                        End If
                        lInfoCategory = 0
                        ' Each category's results are disposed before the next FindAll, so only
                        ' one result set is open at a time.
                        objSearchResults.Dispose()
                    Next

                    ' The searcher and the root entry are released once, after every category has
                    ' been processed or the loop was cancelled.
                    objDESearcher.Dispose()
                    de.Dispose()

                Else

                    'log the error message
                    DirectoryHelpers.SetErrorInfo(m_strReportAuditDBName, _
                                  m_HostName, _
                                  m_HostName, _
                                  m_ReportID, _
                                  "Bind to: " & strLDAPPath, _
                                  vErrorSource(0), _
                                  vErrorSource(1), _
                                  CLASS_NAME, _
                                  GetReportName(m_ObjectClassName, m_ReportID))

                    If DirectoryHelpers.IsCriticalErrorCode(vErrorSource(0)) Then
                    End If

                    If Not IsNothing(vErrorSource) Then
                        vErrorSource = Nothing
                    End If

                End If

            End If

        End If

        'close the record set and connection and clean the mem
        DirectoryHelpers.CloseRecordset(objRS, True)
        ' These closing calls run on every path, including when the connection, the recordset or
        ' the naming-context lookup failed. objRS and objConn start as Nothing to cover those
        ' cases.
        DirectoryHelpers.CloseConnection(objConn)
        If Not IsNothing(vErrorSource) Then
            vErrorSource = Nothing
        End If

    End Sub


    '####################################################################
    ' Procedure     :   CollectOrganizationalUnit
    ' Inputs        :   strReportTableName - Report Table Name
    '                   strConnectAs - Login domain and user name
    ' Remarks       :   This sub routine collects the data for OrganizationalUnit Report
    '####################################################################

    Private Sub CollectOrganizationalUnit(ByVal strReportTableName As String, ByVal strConnectAs As String)

        ' Writes one row per organizational unit with its name, canonical name, distinguished name
        ' and the number of its direct children in each category. Each OU gets its own bind and
        ' searcher, so the number of LDAP searches grows with the number of OUs times six.
        On Error Resume Next

        Dim strSQL As String
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim strLDAPPath As String
        Dim vErrorSource As Object
        Dim strFilter As String
        Dim strFilterString As String
        Dim lInfoCategory As Long
        Dim canonicalname As String
        Dim OU_Name As String
        Dim objOUdeSearcher As DirectorySearcher
        Dim objOUdeSearchResults As SearchResultCollection
        Dim objMemberDESearcher As DirectorySearcher
        Dim objMemberSearchResults As SearchResultCollection
        Dim objMemberentry As DirectoryEntry
        Dim de As DirectoryEntry
        Dim strObjectCategory As String
        Dim strADsPath As String
        Dim lngUserCount As Long
        Dim lngContactCount As Long
        Dim lngGroupCount As Long
        Dim lngComputerCount As Long
        Dim lngOUCount As Long
        Dim lngAllObjectCount As Long
        Dim strObjectNameForProgress As String
        Dim intLoopCount As Integer
        Dim asMemberFilterString() As String
        With objProcessingDlg
            'Set the report item description in the dialog
            .SetReportDescription("Collecting '" & GetReportName(m_ObjectClassName, m_ReportID) & "' report for '" & m_DomainName & "'")
        End With

        objProcessingDlg.EnableCancelButton(True)

        'open the connection
        If (DirectoryHelpers.OpenConnection(objConn, strReportTableName)) Then
            'Create the sql
            strSQL = "SELECT * FROM " & m_ReportTableName & " WHERE 1=2"
            If (DirectoryHelpers.OpenRecordSet(objRS, strSQL, objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer)) Then
                'Get the ldap path
                If GetDefaultNamingContext(m_HostName, m_strConnectAs, m_ConnectAsPassword, strLDAPPath, vErrorSource) Then
                    ' Matches every OU in the domain, including nested ones, because the outer
                    ' search uses the default subtree scope.
                    strFilterString = "(objectCategory=OrganizationalUnit)"

                    strObjectCategory = String.Empty
                    'DE defination
                    If Not String.IsNullOrEmpty(m_ConnectAsUser) Then
                        de = New DirectoryEntry(strLDAPPath, m_ConnectAsUser, m_ConnectAsPassword)
                    Else
                        de = New DirectoryEntry(strLDAPPath)
                    End If
                 
                    objOUdeSearcher = New DirectorySearcher(de)
                    ' ADsPath is loaded so each OU can be bound directly for counting its
                    ' children; canonicalname and distinguishedName fill the two name columns.
                    objOUdeSearcher.PropertiesToLoad.AddRange(New String() {"Name", "canonicalname", "distinguishedName", "ADsPath"})
                    objOUdeSearcher.PageSize = 1000

                    If (ActiveDirectoryConstants.GetInputState() <> False) Then
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    'Show the object category in the label
                    objProcessingDlg.SetReportItemDescription("Enumerating Organizational Units and its Members details in " & m_DomainName & " ...")
                    objOUdeSearcher.Filter = strFilterString

                    'FindAll the search result
                    objOUdeSearchResults = objOUdeSearcher.FindAll()
                    intLoopCount = objOUdeSearchResults.Count()
                    strObjectNameForProgress = ""
                    OU_Name = ""
                    canonicalname = ""
                    lInfoCategory = 0
                    Err.Clear()
                    ' One row per OU found. The cancel flag is checked at the start of each OU, so
                    ' a cancel stops before the next OU and keeps the rows already written.
                    For Each sr As SearchResult In objOUdeSearchResults
                        lInfoCategory = 0
                        'Check for the cancel flag
                        If m_blnIsCancelled Then
                            Exit For
                        End If

                        'if there are any events in the queue, do them
                        If (ActiveDirectoryConstants.GetInputState() <> False) Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' Name is the first choice for the row's Object Name and the progress
                        ' text; cn is used only when Name comes back empty.
                        strObjectNameForProgress = sr.Properties("Name")(0).ToString()

                        If String.IsNullOrEmpty(strObjectNameForProgress) Then
                            strObjectNameForProgress = sr.Properties("cn")(0).ToString()
                        End If

                        ' When canonicalname is missing, the distinguished name goes into the
                        ' fully qualified name column instead.
                        If sr.Properties.Contains("canonicalname") Then
                            canonicalname = sr.Properties("canonicalname")(0).ToString()
                        Else
                            canonicalname = sr.Properties("distinguishedName")(0).ToString()
                        End If

                        If sr.Properties.Contains("distinguishedName") Then
                            OU_Name = sr.Properties("distinguishedName")(0).ToString()
                        End If

                        'Get the object category string start
                        If sr.Properties.Contains("ADsPath") Then
                            ' The per-category counters are reset for each OU, so a row holds only
                            ' that OU's own counts.
                            lngAllObjectCount = 0
                            lngUserCount = 0
                            lngGroupCount = 0
                            lngOUCount = 0
                            lngContactCount = 0
                            lngComputerCount = 0
                            strADsPath = sr.Properties("ADsPath")(0).ToString()
                            ' The member search is rooted at the OU itself, using the same
                            ' credential rule as the domain bind.
                            objMemberentry = New DirectoryEntry()
                            If Not String.IsNullOrEmpty(m_ConnectAsUser) Then
                                objMemberentry = New DirectoryEntry(strADsPath, m_ConnectAsUser, m_ConnectAsPassword)
                            Else
                                objMemberentry = New DirectoryEntry(strADsPath)
                            End If
                            ' The All entry comes first and has an empty filter part, so its label
                            ' splits off but the searcher's filter is left untouched for it.
                            asMemberFilterString = {";All", _
                                                  "(Objectcategory=OrganizationalUnit);Organizational Units", _
                                                  "(Objectcategory=Computer);Computers", _
                                                  "(&(Objectcategory=person)(objectclass=user));Users", _
                                                  "(Objectcategory=group);Groups", _
                                                  "(&(Objectcategory=person)(objectclass=contact));Contacts"}

                            objMemberDESearcher = New DirectorySearcher(objMemberentry)
                            objMemberDESearcher.PropertiesToLoad.AddRange(New String() {"cn", "name"})
                            objMemberDESearcher.PageSize = 1000
                            ' OneLevel counts only direct children. Example: an OU holding 3 users
                            ' and one child OU that holds 5 users gives All 4, Users 3 and OUs 1;
                            ' the 5 inner users are counted only on the child OU's own row.
                            objMemberDESearcher.SearchScope = SearchScope.OneLevel
                            For Each strFilter In asMemberFilterString
                                lInfoCategory = 0
                                strObjectCategory = String.Empty
                                'Get the object category string
                                strObjectCategory = strFilter.Substring(strFilter.IndexOf(";") + 1)
                                'Get the filter string
                                strFilter = strFilter.Remove(strFilter.IndexOf(";"))

                                'Show the object category in the label
                                objProcessingDlg.SetReportItemDescription("Enumerating " & strObjectCategory & " objects in " & strObjectNameForProgress & "...")

                                ' On a fresh searcher the filter is still the DirectorySearcher
                                ' default, (objectClass=*), so the All pass counts every direct
                                ' child of any class. If the All entry were moved later in the
                                ' list, it would reuse the previous entry's filter instead.
                                If Not String.IsNullOrEmpty(strFilter) Then
                                    objMemberDESearcher.Filter = strFilter
                                End If
                                'FindAll the search result
                                objMemberSearchResults = objMemberDESearcher.FindAll()

                                For Each smr As SearchResult In objMemberSearchResults
                                    lInfoCategory = lInfoCategory + 1
                                Next
                                ' Maps each label to its counter; the All count ends up in the
                                ' Total number of members column.
                                If strObjectCategory = "Users" Then
                                    lngUserCount = lInfoCategory
                                ElseIf strObjectCategory = "Groups" Then
                                    lngGroupCount = lInfoCategory
                                ElseIf strObjectCategory = "Computers" Then
                                    lngComputerCount = lInfoCategory
                                ElseIf strObjectCategory = "Organizational Units" Then
                                    lngOUCount = lInfoCategory
                                ElseIf strObjectCategory = "Contacts" Then
                                    lngContactCount = lInfoCategory
                                ElseIf strObjectCategory = "All" Then
                                    lngAllObjectCount = lInfoCategory
                                End If
                                ' Each filter's results are disposed before the next search on the
                                ' same OU.
                                objMemberSearchResults.Dispose()
                            Next
                            objMemberentry.Dispose()
                        End If

                        'Add the Object count

                        'Fill the record set with the data to be written
                        objRS.AddNew()
                        objRS("DomainName") = m_DomainName
                        objRS("HostName") = m_HostName
                        objRS("Object Name") = strObjectNameForProgress
                        objRS("Fully qualified domain name of object") = canonicalname
                        objRS("Distinguished Name") = OU_Name
                        ' The total comes from the All search and covers children of every class,
                        ' so it can be larger than the sum of the five category columns.
                        objRS("Total number of members") = lngAllObjectCount
                        objRS("Number of User members") = lngUserCount
                        objRS("Number of Group members") = lngGroupCount
                        objRS("Number of OU members") = lngOUCount
                        objRS("Number of Computer members") = lngComputerCount
                        objRS("Number of Contact members") = lngContactCount


                        objRS.Update()
                        ' As in the domain report, a failed save is logged and the pending row is
                        ' dropped. The OU loop then continues with the next OU.
                        If Err.Number <> 0 Then
                            DirectoryHelpers.WriteToLog(Err.Number, Err.Description, CLASS_NAME, GetReportName(m_ObjectClassName, m_ReportID))
                            objRS.CancelUpdate()
                        End If

                    Next

                    intLoopCount = 0
                    ' The outer results, searcher and domain entry are released after all OUs have
                    ' been processed or the loop was cancelled.
                    objOUdeSearchResults.Dispose()
                    objOUdeSearcher.Dispose()
                    de.Dispose()
                Else

                    'log the error message
                    DirectoryHelpers.SetErrorInfo(m_strReportAuditDBName, _
                                  m_HostName, _
                                  m_HostName, _
                                  m_ReportID, _
                                  "Bind to: " & strLDAPPath, _
                                  vErrorSource(0), _
                                  vErrorSource(1), _
                                  CLASS_NAME, _
                                  GetReportName(m_ObjectClassName, m_ReportID))

                    If DirectoryHelpers.IsCriticalErrorCode(vErrorSource(0)) Then
                    End If

                    If Not IsNothing(vErrorSource) Then
                        vErrorSource = Nothing
                    End If

                End If
                
            End If

        End If

        'close the record set and connection and clean the mem

        DirectoryHelpers.CloseRecordset(objRS, True)
        DirectoryHelpers.CloseConnection(objConn)
        If Not IsNothing(vErrorSource) Then
            vErrorSource = Nothing
        End If

    End Sub

    '####################################################################
    ' Procedure     :   CollectGroupMember
    ' Inputs        :   strReportTableName - Report Table Name
    '                   strConnectAs - Login domain and user name
    ' Remarks       :   This sub routine collects the data for group report
    '####################################################################

    Private Sub CollectGroupMember(ByVal strReportTableName As String, ByVal strConnectAs As String)

        ' Writes one row per group with its total member count and the split into users, groups,
        ' computers and contacts. Members come from two sources: the group's member attribute, and
        ' accounts whose primary group is this group, which GetGroupMember adds.
        On Error Resume Next

        Dim strSQL As String
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim strLDAPPath As String
        Dim vErrorSource As Object
        Dim asFilterString As String
        Dim canonicalname As String
        Dim GroupName As String
        Dim lngMemberCount As Integer
        Dim lngUserCount As Long
        Dim lngContactCount As Long
        Dim lngGroupCount As Long
        Dim lngComputerCount As Long
        Dim strObjectClass As String
        Dim objDESearcher As DirectorySearcher
        Dim objSearchResults As SearchResultCollection
        Dim objMemberEntry As Object
        Dim de As DirectoryEntry
        Dim strObjectNameForProgress As String

        With objProcessingDlg
            'Set the report item description in the dialog
            .SetReportDescription("Collecting '" & GetReportName(m_ObjectClassName, m_ReportID) & "' report for '" & m_DomainName & "'")
        End With

        objProcessingDlg.EnableCancelButton(True)

        'open the connection
        If (DirectoryHelpers.OpenConnection(objConn, strReportTableName)) Then
            'Create the sql
            strSQL = "SELECT * FROM " & m_ReportTableName & " WHERE 1=2"
            If (DirectoryHelpers.OpenRecordSet(objRS, strSQL, objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer)) Then
                'Get the ldap path
                If GetDefaultNamingContext(m_HostName, m_strConnectAs, m_ConnectAsPassword, strLDAPPath, vErrorSource) Then
                    'Build the Array of Filter expression
                    asFilterString = "(objectCategory=group)"
                    strObjectClass = String.Empty
                    'DE defination
                    If Not String.IsNullOrEmpty(m_ConnectAsUser) Then
                        de = New DirectoryEntry(strLDAPPath, m_ConnectAsUser, m_ConnectAsPassword)
                    Else
                        de = New DirectoryEntry(strLDAPPath)
                    End If
                    objDESearcher = New DirectorySearcher(de)
                    ' primaryGroupToken is loaded so each group's token can be matched against
                    ' members' primaryGroupID. member holds the distinguished names of the listed
                    ' members.
                    objDESearcher.PropertiesToLoad.AddRange(New String() {"cn", "name", "member", "primaryGroupToken", "canonicalname", "distinguishedName"})
                    de.RefreshCache(New String() {"primaryGroupToken"})
                    objDESearcher.PageSize = 1000

                    If (ActiveDirectoryConstants.GetInputState() <> False) Then
                        System.Windows.Forms.Application.DoEvents()
                    End If

                    'Show the object category in the label
                    objProcessingDlg.SetReportItemDescription("Enumerating Group Members details...")
                    objDESearcher.Filter = asFilterString

                    'FindAll the search result
                    objSearchResults = objDESearcher.FindAll()
                    strObjectNameForProgress = ""
                    GroupName = ""
                    canonicalname = ""
                    Err.Clear()
                    ' All five counters are reset before the cancel check, so a row never mixes
                    ' counts from two groups.
                    For Each sr As SearchResult In objSearchResults
                        lngMemberCount = 0
                        lngUserCount = 0
                        lngGroupCount = 0
                        lngContactCount = 0
                        lngComputerCount = 0
                        'Check for the cancel flag
                        If m_blnIsCancelled Then
                            Exit For
                        End If

                        'if there are any events in the queue, do them
                        If (ActiveDirectoryConstants.GetInputState() <> False) Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' name is preferred for the row and progress text; cn is used only when
                        ' name is empty.
                        strObjectNameForProgress = sr.Properties("name")(0).ToString()

                        If String.IsNullOrEmpty(strObjectNameForProgress) Then
                            strObjectNameForProgress = sr.Properties("cn")(0).ToString()
                        End If
                        objProcessingDlg.SetReportItemDescription("Enumerating '" & strObjectNameForProgress & "' members details...")
                        ' The canonical name falls back to the distinguished name, as in the OU
                        ' report.
                        If sr.Properties.Contains("canonicalname") Then
                            canonicalname = sr.Properties("canonicalname")(0).ToString()
                        Else
                            canonicalname = sr.Properties("distinguishedName")(0).ToString()
                        End If

                        If sr.Properties.Contains("distinguishedName") Then
                            GroupName = sr.Properties("distinguishedName")(0).ToString()
                        End If
                        'Group Member Category
                        If sr.Properties.Contains("member") Then

                            ' Each value of member is a distinguished name. Exit For below leaves
                            ' only this member loop, so a cancelled group still gets its
                            ' primary-group count and a row with partial counts before the outer
                            ' loop stops at the next group.
                            For Each member As String In sr.Properties("member")
                                ' The total rises for every listed value before the bind, so
                                ' members that fail to bind or have another class still count
                                ' toward the total but not toward any category.
                                lngMemberCount = lngMemberCount + 1
                                ' Err is cleared for each member, so one failed bind does not
                                ' carry into the next member or into the row's Update check.
                                Err.Clear()
                                'Check for the cancel flag
                                If m_blnIsCancelled Then
                                    Exit For
                                End If

                                'if there are any events in the queue, do them
                                If (ActiveDirectoryConstants.GetInputState() <> False) Then
                                    System.Windows.Forms.Application.DoEvents()
                                End If

                                ''Binding the AD Object
                                If DirectoryHelpers.ADsOpenObject("LDAP://" & m_HostName & "/" & member, m_ConnectAsUser, m_ConnectAsPassword, objMemberEntry, Nothing) Then
                                    strObjectClass = objMemberEntry.Class()

                                    ' String.Compare with ignoreCase True makes the class match
                                    ' case-insensitive, so User and user count the same.
                                    If String.Compare(strObjectClass, "user", True) = 0 Then
                                        lngUserCount = lngUserCount + 1
                                    ElseIf String.Compare(strObjectClass, "computer", True) = 0 Then
                                        lngComputerCount = lngComputerCount + 1
                                    ElseIf String.Compare(strObjectClass, "group", True) = 0 Then
                                        lngGroupCount = lngGroupCount + 1
                                    ElseIf String.Compare(strObjectClass, "contact", True) = 0 Then
                                        lngContactCount = lngContactCount + 1
                                    End If
                                    objMemberEntry.Dispose()
                                End If


                            Next
                            ' Active Directory does not list primary-group members in the member
                            ' attribute, so GetGroupMember adds them from a primaryGroupID search.
                            ' Example: 3 listed members (2 users, 1 group) plus 5 users whose
                            ' primary group this is give total 8, users 7 and groups 1.
                            GetGroupMember(de, CInt(sr.Properties("primaryGroupToken")(0).ToString()), lngMemberCount, lngUserCount, lngGroupCount, lngComputerCount, lngContactCount)
                        Else
                            ' The same call runs when the group has no member attribute at all, so
                            ' a group whose only members are primary-group accounts still gets
                            ' non-zero counts.
                            GetGroupMember(de, CInt(sr.Properties("primaryGroupToken")(0).ToString()), lngMemberCount, lngUserCount, lngGroupCount, lngComputerCount, lngContactCount)

                        End If


                        'Add the Object count

                        'Fill the record set with the data to be written
                        objRS.AddNew()
                        objRS("DomainName") = m_DomainName
                        objRS("HostName") = m_HostName
                        objRS("Object Name") = strObjectNameForProgress
                        objRS("Fully qualified domain name of object") = canonicalname
                        ' The Distinguished Name column keeps the value from the last group that
                        ' had one if a group lacks the attribute, because GroupName is set only
                        ' when the property is present.
                        objRS("Distinguished Name") = GroupName
                        objRS("Total number of members") = lngMemberCount
                        objRS("Number of User members") = lngUserCount
                        objRS("Number of Group members") = lngGroupCount
                        objRS("Number of Computer members") = lngComputerCount
                        objRS("Number of Contact members") = lngContactCount

                        objRS.Update()
                        ' A failed save is logged and the pending row dropped; the next group is
                        ' still processed.
                        If Err.Number <> 0 Then
                            DirectoryHelpers.WriteToLog(Err.Number, Err.Description, CLASS_NAME, GetReportName(m_ObjectClassName, m_ReportID))
                            objRS.CancelUpdate()
                        End If

                    Next

                    ' Search resources are released after every group has been processed or the
                    ' loop was cancelled.
                    objSearchResults.Dispose()
                    objDESearcher.Dispose()
                    de.Dispose()
                Else

                    'log the error message
                    DirectoryHelpers.SetErrorInfo(m_strReportAuditDBName, _
                                  m_HostName, _
                                  m_HostName, _
                                  m_ReportID, _
                                  "Bind to: " & strLDAPPath, _
                                  vErrorSource(0), _
                                  vErrorSource(1), _
                                  CLASS_NAME, _
                                  GetReportName(m_ObjectClassName, m_ReportID))

                    If DirectoryHelpers.IsCriticalErrorCode(vErrorSource(0)) Then
                    End If

                    If Not IsNothing(vErrorSource) Then
                        vErrorSource = Nothing
                    End If

                End If
            End If

        End If

        'close the record set and connection and clean the mem

        DirectoryHelpers.CloseRecordset(objRS, True)
        DirectoryHelpers.CloseConnection(objConn)
        If Not IsNothing(vErrorSource) Then
            vErrorSource = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Adds to the caller's counters, through ByRef, every object whose primaryGroupID equals
    ''' lngPrimaryToken, searching the whole subtree under objDotnetEntry. Each match is bound
    ''' separately to read its class, so the cost is one bind per primary-group member.
    ''' </summary>
    Private Sub GetGroupMember(ByRef objDotnetEntry As DirectoryEntry, ByVal lngPrimaryToken As Integer, ByRef lngMemberCount As Long, ByRef lngUserCount As Long, ByRef lngGroupCount As Long, ByRef lngComputerCount As Long, ByRef lngContactCount As Long)
        On Error Resume Next

        Dim strFilterString As String
        Dim searchPrimaryGroupCountResults As SearchResultCollection
        Dim searchPrimaryGroupCount As SearchResult
        Dim objMemberGroupEntry As DirectoryEntry
        Dim strObjectTypeCategory As String
        ' Example: a token of 1200 gives the filter (primaryGroupID=1200).
        strFilterString = "(primaryGroupID=" & lngPrimaryToken & ")"
        ' A new searcher is built for each group, rooted at the entry passed in;
        ' CollectGroupMember passes its domain-root entry.
        Dim objGroupMemberDirectorySearcher As New DirectorySearcher(objDotnetEntry)
        objGroupMemberDirectorySearcher.PropertiesToLoad.AddRange(New String() {"cn", "distinguishedname"})
        objGroupMemberDirectorySearcher.PageSize = 1000
        objGroupMemberDirectorySearcher.Filter = strFilterString
        searchPrimaryGroupCountResults = objGroupMemberDirectorySearcher.FindAll()

        For Each searchPrimaryGroupCount In searchPrimaryGroupCountResults
            objMemberGroupEntry = New DirectoryEntry()
            If Not String.IsNullOrEmpty(m_ConnectAsUser) Then
                ' Each match is bound on the chosen host by its distinguished name, with the same
                ' credential rule used elsewhere, so that SchemaClassName can be read.
                objMemberGroupEntry = New DirectoryEntry("LDAP://" & m_HostName & "/" & searchPrimaryGroupCount.Properties("distinguishedname")(0).ToString(), m_ConnectAsUser, m_ConnectAsPassword)
            Else
                objMemberGroupEntry = New DirectoryEntry("LDAP://" & m_HostName & "/" & searchPrimaryGroupCount.Properties("distinguishedname")(0).ToString())
            End If
            strObjectTypeCategory = objMemberGroupEntry.SchemaClassName
            ' The class name is lower-cased before comparing, so the match ignores case, just like
            ' the String.Compare checks in the caller.
            If strObjectTypeCategory.ToLower() = "user" Then
                lngUserCount = lngUserCount + 1
            ElseIf strObjectTypeCategory.ToLower() = "computer" Then
                lngComputerCount = lngComputerCount + 1
            ElseIf strObjectTypeCategory.ToLower() = "group" Then
                lngGroupCount = lngGroupCount + 1
            ElseIf strObjectTypeCategory.ToLower() = "contact" Then
                lngContactCount = lngContactCount + 1
            End If
            ' The total rises for every match, including classes outside the four counted
            ' categories.
            lngMemberCount = lngMemberCount + 1
        Next

    End Sub

    '####################################################################
    ' Procedure     :   CollectGroupGeneral
    ' Inputs        :   strReportTableName - Report Table Name
    '                   strConnectAs - Login domain and user name
    ' Remarks       :   This sub routine collects the data for group report
    '####################################################################

    Private Sub CollectGroupGeneral(ByVal strReportTableName As String, ByVal strConnectAs As String)

        ' Writes six rows of group counts for the whole domain: all groups, security,
        ' distribution, domain local, universal and global. It uses the same filter;label loop as
        ' the domain report.
        On Error Resume Next

        Dim strSQL As String
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim strLDAPPath As String
        Dim strObjectCategory As String
        Dim strDescription As String
        Dim vErrorSource As Object
        Dim strFilter As String
        Dim asFilterString() As String
        Dim lInfoCategory As Long
        Dim objDESearcher As DirectorySearcher
        Dim objSearchResults As SearchResultCollection
        Dim de As DirectoryEntry

        With objProcessingDlg
            'Set the report item description in the dialog
            .SetReportDescription("Collecting '" & GetReportName(m_ObjectClassName, m_ReportID) & "' report for '" & m_DomainName & "'")
        End With

        objProcessingDlg.EnableCancelButton(True)

        'open the connection
        If (DirectoryHelpers.OpenConnection(objConn, strReportTableName)) Then
            'Create the sql
            strSQL = "SELECT * FROM " & m_ReportTableName & " WHERE 1=2"
            If (DirectoryHelpers.OpenRecordSet(objRS, strSQL, objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer)) Then
                'Get the ldap path
                If GetDefaultNamingContext(m_HostName, m_strConnectAs, m_ConnectAsPassword, strLDAPPath, vErrorSource) Then
                    'Build the Array of Filter expression
                    asFilterString = {"(objectCategory=group);Groups", _
                                      "(&(objectCategory=group)(groupType:1.2.840.113556.1.4.803:=2147483648));Security Groups", _
                                      "(&(objectCategory=group)(!(groupType:1.2.840.113556.1.4.803:=2147483648)));Distribution Groups", _
                                      "(&(objectCategory=group)(groupType:1.2.840.113556.1.4.803:=4));Domain local Groups", _
                                      "(&(objectCategory=group)(groupType:1.2.840.113556.1.4.803:=8));Universal Groups", _
                                      "(&(objectCategory=group)(groupType:1.2.840.113556.1.4.803:=2));Global Groups"}
                    strObjectCategory = String.Empty
                    'DE defination
                    If Not String.IsNullOrEmpty(m_ConnectAsUser) Then
                        de = New DirectoryEntry(strLDAPPath, m_ConnectAsUser, m_ConnectAsPassword)
                    Else
                        de = New DirectoryEntry(strLDAPPath)
                    End If
                    objDESearcher = New DirectorySearcher(de)
                    objDESearcher.PropertiesToLoad.AddRange(New String() {"cn", "name"})
                    ' PageSize 1000 makes the search paged, so groups beyond the server's
                    ' single-page limit are still counted.
                    objDESearcher.PageSize = 1000

                    'Start listing items

                    For Each strFilter In asFilterString
                        ' The counter is reset per category; cancel is checked between categories
                        ' only.
                        lInfoCategory = 0
                        'Check for the cancel flag
                        If m_blnIsCancelled Then
                            Exit For
                        End If

                        'if there are any events in the queue, do them
                        If (ActiveDirectoryConstants.GetInputState() <> False) Then
                            ' Handles pending input so that a cancel click can set the flag
                            ' checked above.
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        'Get the object category string
                        strObjectCategory = strFilter.Substring(strFilter.IndexOf(";") + 1)

                        'Get the filter string
                        strFilter = strFilter.Remove(strFilter.IndexOf(";"))

                        'Show the object category in the label
                        objProcessingDlg.SetReportItemDescription("Enumerating  " & strObjectCategory & " in " & m_DomainName & "...")

                        ' The groupType filters use the bitwise-AND matching rule
                        ' 1.2.840.113556.1.4.803, which matches when all bits of the given value
                        ' are set. Security groups test the 2147483648 bit and distribution groups
                        ' test its negation, so the two counts add up to the Groups row. Example:
                        ' 10 groups with 7 security gives 3 distribution.
                        objDESearcher.Filter = strFilter

                        'FindAll the search result
                        objSearchResults = objDESearcher.FindAll()

                        ' Results are only counted; the loaded cn and name values are not read.
                        For Each sr As SearchResult In objSearchResults

                            lInfoCategory = lInfoCategory + 1

                        Next
                        ' Clearing here limits the Update check below to errors from filling and
                        ' saving this row.
                        Err.Clear()
                        'Add the Object count

                        'Fill the record set with the data to be written
                        objRS.AddNew()
                        ' Each of the six labels has its own description, so the Description
                        ' column says which count the Value holds.
                        If strObjectCategory = "Groups" Then
                            strDescription = "Total number of Groups"
                        ElseIf strObjectCategory = "Security Groups" Then
                            strDescription = "Total number of Security Groups"
                        ElseIf strObjectCategory = "Distribution Groups" Then
                            strDescription = "Total number of Distribution Groups"
                        ElseIf strObjectCategory = "Domain local Groups" Then
                            strDescription = "Total number of Domain local Groups"
                        ElseIf strObjectCategory = "Universal Groups" Then
                            strDescription = "Total number of Universal Groups"
                        ElseIf strObjectCategory = "Global Groups" Then
                            strDescription = "Total number of Global Groups"
                        End If


                        objRS("DomainName") = m_DomainName
                        objRS("HostName") = m_HostName
                        objRS("Description") = strDescription
                        objRS("Value") = lInfoCategory

                        objRS.Update()
                        ' A failed save is logged and the pending row dropped before the next
                        ' category.
                        If Err.Number <> 0 Then
                            DirectoryHelpers.WriteToLog(Err.Number, Err.Description, CLASS_NAME, GetReportName(m_ObjectClassName, m_ReportID))
                            objRS.CancelUpdate()
                        End If

                        lInfoCategory = 0
                        objSearchResults.Dispose()

                    Next

                    objDESearcher.Dispose()
                    de.Dispose()
                    
                Else

                    'log the error message
                    DirectoryHelpers.SetErrorInfo(m_strReportAuditDBName, _
                                  m_HostName, _
                                  m_HostName, _
                                  m_ReportID, _
                                  "Bind to: " & strLDAPPath, _
                                  vErrorSource(0), _
                                  vErrorSource(1), _
                                  CLASS_NAME, _
                                  GetReportName(m_ObjectClassName, m_ReportID))

                    If DirectoryHelpers.IsCriticalErrorCode(vErrorSource(0)) Then
                    End If

                    If Not IsNothing(vErrorSource) Then
                        vErrorSource = Nothing
                    End If

                End If
                
            End If

        End If

        'close the record set and connection and clean the mem

        DirectoryHelpers.CloseRecordset(objRS, True)
        DirectoryHelpers.CloseConnection(objConn)
        If Not IsNothing(vErrorSource) Then
            vErrorSource = Nothing
        End If

    End Sub
    
    '####################################################################
    ' Procedure     :   CollectComputerAccount
    ' Inputs        :   strReportTableName - Report Table Name
    '                   strConnectAs - Login domain and user name
    ' Remarks       :   This sub routine collects the data for Computer Account Report
    '####################################################################

    Private Sub CollectComputerAccount(ByVal strReportTableName As String, ByVal strConnectAs As String)
        ' Writes one row for the total number of computers and one row per distinct
        ' operatingSystem value with the number of computers reporting it. The list of operating
        ' systems is read first by a separate search in GetAllOperatingSystemName, which is why
        ' computers are searched once more than there are rows.
        On Error Resume Next
        Dim strSQL As String
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim strLDAPPath As String
        Dim strDescription As String
        Dim vErrorSource As Object
        Dim strFilter As String
        Dim lInfoCategory As Long
        Dim strObjectClass As String
        Dim objDESearcher As DirectorySearcher
        Dim objSearchResults As SearchResultCollection
        Dim de As DirectoryEntry

        With objProcessingDlg
            'Set the report item description in the dialog
            .SetReportDescription("Collecting '" & GetReportName(m_ObjectClassName, m_ReportID) & "' report for '" & m_DomainName & "'")
        End With

        objProcessingDlg.EnableCancelButton(True)

        'open the connection
        If (DirectoryHelpers.OpenConnection(objConn, strReportTableName)) Then
            'Create the sql
            strSQL = "SELECT * FROM " & m_ReportTableName & " WHERE 1=2"
            If (DirectoryHelpers.OpenRecordSet(objRS, strSQL, objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer)) Then

                'Get the ldap path

                If GetDefaultNamingContext(m_HostName, m_strConnectAs, m_ConnectAsPassword, strLDAPPath, vErrorSource) Then

                    strObjectClass = String.Empty

                    Dim OS_Search As List(Of String) = New List(Of String)
                    Dim OS_filter As List(Of String) = New List(Of String)
                    ' The names come back without duplicates, in the order first seen; each
                    ' becomes one extra filter after the overall Computers entry.
                    OS_Search = GetAllOperatingSystemName(strLDAPPath)
                    ' The overall entry counts every computer object, including ones with no
                    ' operatingSystem value; those appear in no per-OS row.
                    OS_filter.Add("(objectclass=computer);Computers")
                    For ooa As Integer = 0 To OS_Search.Count() - 1
                        ' Characters special in LDAP filters are escaped as hex. Backslash is done
                        ' first so the backslashes added by the later escapes are not escaped
                        ' again. Example: OS (x64) becomes operatingSystem=OS \28x64\29, while the
                        ' label after the semicolon keeps the raw text.
                        OS_filter.Add("(&(objectCategory=computer)(operatingSystem=" + OS_Search(ooa).Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29") + "));" & OS_Search(ooa) & "")
                    Next
                    ' The same credential rule as in the other collectors: raw user and password
                    ' when a user is set, otherwise the current security context.
                    If Not String.IsNullOrEmpty(m_ConnectAsUser) Then
                        de = New DirectoryEntry(strLDAPPath, m_ConnectAsUser, m_ConnectAsPassword)
                    Else
                        de = New DirectoryEntry(strLDAPPath)
                    End If
                    objDESearcher = New DirectorySearcher(de)
                    ' PageSize 1000 makes the searches paged, so computers beyond a single page of
                    ' results are still counted.
                    objDESearcher.PropertiesToLoad.AddRange(New String() {"cn", "name", "operatingSystem"})
                    objDESearcher.PageSize = 1000

                    'Start listing items
                    For Each strFilter In OS_filter
                        ' Reset per filter; cancel is checked between filters, so a long list of
                        ' operating systems can be stopped between rows.
                        lInfoCategory = 0
                        'Check for the cancel flag
                        If m_blnIsCancelled Then
                            Exit For
                        End If

                        'if there are any events in the queue, do them
                        If (ActiveDirectoryConstants.GetInputState() <> False) Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        'Get the object category string
                        strObjectClass = strFilter.Substring(strFilter.IndexOf(";") + 1)

                        'Get the filter string
                        strFilter = strFilter.Remove(strFilter.IndexOf(";"))

                        'Show the object category in the label
                        objProcessingDlg.SetReportItemDescription("Enumerating Computers in " & m_DomainName & "...")
                        ' The progress text is the same for every filter, so it does not show
                        ' which operating system is being counted.
                        objDESearcher.Filter = strFilter

                        'FindAll the search result
                        objSearchResults = objDESearcher.FindAll()

                        For Each sr As SearchResult In objSearchResults
                            lInfoCategory = lInfoCategory + 1
                        Next
                        Err.Clear()
                        'Add the Object count
                        'Fill the record set with the data to be written
                        objRS.AddNew()
                        ' The Computers label gives Total number of Computers; any other label
                        ' gives, for example, Total number of Computers running OS (x64).
                        If strObjectClass = "Computers" Then
                            strDescription = "Total number of " & strObjectClass
                        Else
                            strDescription = "Total number of Computers running " & strObjectClass
                        End If

                        objRS("DomainName") = m_DomainName
                        objRS("HostName") = m_HostName
                        objRS("Description") = strDescription
                        objRS("Value") = lInfoCategory

                        objRS.Update()
                        ' A failed save is logged and the pending row dropped; counting continues
                        ' with the next operating system.
                        If Err.Number <> 0 Then
                            DirectoryHelpers.WriteToLog(Err.Number, Err.Description, CLASS_NAME, GetReportName(m_ObjectClassName, m_ReportID))
                            objRS.CancelUpdate()
                        End If

                        lInfoCategory = 0
                        objSearchResults.Dispose()

                    Next
                    ' Released after all filters have run or the loop was cancelled.
                    objDESearcher.Dispose()
                    de.Dispose()
                    OS_Search = Nothing
                    OS_filter = Nothing
                Else
                    'log the error message
                    DirectoryHelpers.SetErrorInfo(m_strReportAuditDBName, _
                                                          m_HostName, _
                                                          m_HostName, _
                                                          m_ReportID, _
                                                          "Bind to: " & strLDAPPath, _
                                                          vErrorSource(0), _
                                                          vErrorSource(1), _
                                                          CLASS_NAME, _
                                                          GetReportName(m_ObjectClassName, m_ReportID))

                    If DirectoryHelpers.IsCriticalErrorCode(vErrorSource(0)) Then
                    End If

                    If Not IsNothing(vErrorSource) Then
                        vErrorSource = Nothing
                    End If

                End If

            End If

        End If

        'close the record set and connection and clean the mem

        DirectoryHelpers.CloseRecordset(objRS, True)
        DirectoryHelpers.CloseConnection(objConn)
        If Not IsNothing(vErrorSource) Then
            vErrorSource = Nothing
        End If


    End Sub
    ''' <summary>
    ''' Returns the distinct operatingSystem values of all computer objects under strDCADsPath. It
    ''' uses objProcessingDlg for progress text, so it expects CollectData to have created the
    ''' dialog. Distinct uses the default string comparison, so values that differ only in case
    ''' produce separate entries and, in CollectComputerAccount, separate rows.
    ''' </summary>
    Public Function GetAllOperatingSystemName(ByVal strDCADsPath As String) As List(Of String)
        On Error Resume Next
        Dim objResultCollection As SearchResultCollection
        Dim objResult As SearchResult
        Dim Strarr As String()
        Dim OperatinSystem_list As List(Of String) = New List(Of String)
        Dim OperatinSystem_Objectlist As List(Of String) = New List(Of String)
        ' A single filter;label entry split the same way as in the collectors, so the loop below
        ' runs once.
        Strarr = {"(objectclass=computer);Computers"}
        Dim de As DirectoryEntry
        ' The same credential rule as the collectors, so the OS list and the later counts are read
        ' under the same account.
        If Not String.IsNullOrEmpty(m_ConnectAsUser) Then
            de = New DirectoryEntry(strDCADsPath, m_ConnectAsUser, m_ConnectAsPassword)
        Else
            de = New DirectoryEntry(strDCADsPath)
        End If
        Dim objADsearch As DirectorySearcher = New DirectorySearcher(de)
        objADsearch.PropertiesToLoad.AddRange({"operatingSystem"})
        ' Paging lets the list include the operating system of every computer, not just those on
        ' the first page.
        objADsearch.PageSize = 1000

        For Each ugch As String In Strarr
            If (ActiveDirectoryConstants.GetInputState() <> False) Then
                System.Windows.Forms.Application.DoEvents()
            End If
            ugch = ugch.Remove(ugch.IndexOf(";"))

            'Show the object category in the label
            objProcessingDlg.SetReportItemDescription("Enumerating Computers in " & m_DomainName & "...")
            objADsearch.Filter = ugch

            'FindAll the search result
            objResultCollection = objADsearch.FindAll()
            For Each objResult In objResultCollection
                ' A computer with no operatingSystem value makes this statement fail; under Resume
                ' Next it is skipped, so such computers add nothing to the list.
                OperatinSystem_list.Add(objResult.Properties("operatingsystem")(0).ToString)

            Next
            ' Distinct keeps the first occurrence of each value in enumeration order. Example:
            ' values A, B, A, C give A, B, C.
            OperatinSystem_Objectlist = OperatinSystem_list.Distinct().ToList()
            objResultCollection.Dispose()
        Next
        objADsearch.Dispose()
        de.Dispose()
        ' The result list starts out empty, so when no computer has an operatingSystem value the
        ' caller writes only the overall Computers row.
        Return OperatinSystem_Objectlist
    End Function

    '####################################################################
    ' Procedure     :   objProcessingDlg_onReportCollectionCanceled
    '               
    ' Remarks       :   Handles event raised by the processing dialog
    '####################################################################

    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled

        ' The flag only takes effect when a collector loop next checks it, and the event itself
        ' can only be handled while a loop lets pending input through with DoEvents.
        m_blnIsCancelled = True

    End Sub

End Class
