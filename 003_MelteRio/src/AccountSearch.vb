' Runs a directory search against a domain for one kind of account (computer, user or group),
' builds a query-by-example filter from a list of column, operator and value rows, and writes each
' matching principal as a new row in a report table through ADO. CollectData shows the progress
' dialog and hands it this object as its data collector, then reads back the stored collection
' status. PrepareReport must run before the other worker methods, because it sets the worker and
' progress-info fields that AssignFilterForSearch, EnumerateAccountSearchResult and
' InsertAccountSearchData all report through. The flow is PrepareReport, then
' AssignFilterForSearch and AssignAppropriateFilter, then EnumerateAccountSearchResult, then
' InsertAccountSearchData. Cancellation from the dialog sets mblnCancelled, which the search
' checks between steps and before each row.
Imports ARKADCollectionCOM.Support
Imports ARKADCollectionCOM.Support.Common
Imports System.DirectoryServices.AccountManagement
Imports System.ComponentModel

Public Class AccountSearch
    ''' <summary>
    ''' Passed as the source name to every WriteToLog and SetErrorInfo call in this class, so log
    ''' entries can be traced back here.
    ''' </summary>
    Const CLASS_NAME As String = "EVRENODataCOM.AccountSearch"
    Dim mAccountsSelection As AccountsSelectionEnum
    ''' <summary>
    ''' Set only by the dialog's cancel event. PrepareReport checks it before enumerating and before
    ''' writing status "D", and the insert loops check it at the top of each object.
    ''' </summary>
    Dim mblnCancelled As Boolean
    Dim mstrDBPath As String
    Dim mstrDatabasePath As String
    Dim mstrDCName As String
    Dim mstrDomainName As String
    Dim mstrUserName As String
    Dim mstrPassword As String
    Dim mstrReportTableName As String
    Dim mstrReportID As String
    Dim mstrReportName As String
    ''' <summary>
    ''' Decides which principal type AssignFilterForSearch builds and which set of columns
    ''' InsertAccountSearchData writes; any other value leads to no search at all.
    ''' </summary>
    Dim mobjAccountToSearch As ARKADCollectionCOM.Support.Common.AccountType
    ''' <summary>
    ''' Each entry is a String array read by AssignAppropriateFilter: index 0 holds the column name
    ''' with one extra character at each end, index 1 the operator, and index 2 the value.
    ''' </summary>
    Dim mlstSearchFilter As List(Of String())
    ''' <summary>
    ''' Declared WithEvents, so assigning a new dialog in CollectData also attaches
    ''' objProcessingDlg_onReportCollectionCanceled to that instance.
    ''' </summary>
    Friend WithEvents objProcessingDlg As ARKADUIUtilsCOM60.ProgressDlg
    ''' <summary>
    ''' Shared between all progress calls in one run; PrepareReport creates it fresh and the later
    ''' methods refill it before each UpdateBackGroundWorker call.
    ''' </summary>
    Dim workerProcessDetailInfo As ProcessDetailInfo
    Dim worker As BackgroundWorker
    ''' <summary>
    ''' The total is the number of search results and the count is the number of objects started so
    ''' far; together they give the progress percentage, and both are reset to 0 after every insert
    ''' pass.
    ''' </summary>
    Dim mlongTotalObjects As Long = 0
    Dim mlongObjectCount As Long = 0

    Dim mstrAppPath As String
    Dim mstrInstallFolderPath As String

    ''' <summary> This property contains application path(exe path from where the settings are stored) </summary>
    ''' <value>Relative path from on which settings are stored and retrieved.</value>
    ''' <returns>Returns string(Path)</returns>
    ''' <remarks></remarks>
    Public Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal PathVal As String)
            mstrAppPath = PathVal
            ' Also copies the path into gstrAppPath, so that variable always holds the last value
            ' set through this property.
            gstrAppPath = PathVal
        End Set
    End Property

    Public Property AppInstallFolderPath() As String
        Get
            Return mstrInstallFolderPath
        End Get
        Set(ByVal value As String)
            mstrInstallFolderPath = value
        End Set
    End Property

    ''' <summary> This is the name given to the report for identification purpose </summary>
    ''' <value>Any string max 50 characters are allowed</value>
    ''' <returns>Returns string</returns>
    ''' <remarks></remarks>
    Public Property ReportID() As String
        Get
            Return mstrReportID
        End Get
        Set(ByVal ReportIDVal As String)
            mstrReportID = ReportIDVal
        End Set
    End Property

    ''' <summary> This is the name of the table which will store the data </summary>
    ''' <value>Any string. It cannot contain the special characters like -,." Will accept underscore only</value>
    ''' <returns>Returns string</returns>
    ''' <remarks></remarks>
    Public Property ReportTableName() As String
        Get
            Return mstrReportTableName
        End Get
        Set(ByVal NewTableName As String)
            mstrReportTableName = NewTableName
        End Set
    End Property

    Public Property DataBasePath() As String
        Get
            Return mstrDatabasePath
        End Get
        Set(ByVal DBPathVal As String)
            mstrDatabasePath = DBPathVal
        End Set
    End Property

    ''' <summary> This is the display name of the report. The user friendly name by which name the report will be diplayed to the end user </summary>
    ''' <value>Any string is allowed</value>
    ''' <returns>Returns string</returns>
    ''' <remarks></remarks>
    Public Property ReportName() As String
        Get
            Return mstrReportName
        End Get
        Set(ByVal ReportNameVal As String)
            mstrReportName = ReportNameVal
        End Set
    End Property

    ''' <summary> Constructor for the AccountSearch class.
    ''' Sets the mandatory values for further processing </summary>
    ''' <param name="DCName">string value which contains DC Name to be used for collecting data</param>
    ''' <param name="DomainName">string value which contains domain to be queried</param>
    ''' <param name="UserName">string value which contains username to connect to the remote domain</param>
    ''' <param name="Password">string value which contains password to connect to the remote domain</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal DCName As String, ByVal DomainName As String, ByVal UserName As String, ByVal Password As String)
        ' These four values are kept only for OpenPrincipalContextObject in PrepareReport and for
        ' the report status calls, which key the stored status by domain and DC name.
        mstrDCName = DCName
        mstrDomainName = DomainName
        mstrUserName = UserName
        mstrPassword = Password
    End Sub

    ''' <summary>
    ''' Must be set before PrepareReport runs; a value other than computer, User or Group makes
    ''' AssignFilterForSearch return False, and nothing is searched or written.
    ''' </summary>
    Public Property SelectedAccount() As AccountType
        Get
            Return mobjAccountToSearch
        End Get
        Set(ByVal value As AccountType)
            mobjAccountToSearch = value
        End Set
    End Property

    ''' <summary>
    ''' A list with no entries leaves the principal with no filter values set. A Nothing list makes
    ''' the For Each in AssignFilterForSearch throw, which is logged there and ends the search for
    ''' this run.
    ''' </summary>
    Public Property SearchFilterList() As List(Of String())
        Get
            Return mlstSearchFilter
        End Get
        Set(ByVal value As List(Of String()))
            mlstSearchFilter = value
        End Set
    End Property

    ''' <summary> This function collects the required account information from remote domain </summary>
    ''' <param name="strCollectionStatus">This parameter will return the report collection status</param>
    ''' <param name="lngWndHandle">Parent window handle for which the progress bar will be shown</param>
    ''' <param name="blnRefreshData">Indicates whether the data should be refreshed now or later</param>
    ''' <remarks>Following parameters should be set before calling this function
    ''' <para>Database Path</para>
    ''' <para>Report Table Name</para>
    ''' <para>Report Name</para>
    ''' <para>Report ID</para>
    ''' <para>Forest Name</para>
    ''' <para>Account To Search</para> 
    ''' <para> FilterCondition</para> 
    ''' <para>DCName</para> 
    ''' </remarks>
    Public Function CollectData(ByRef strCollectionStatus As String, ByRef lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        'Initialize the Progress Bar for Background Option
        objProcessingDlg = New ARKADUIUtilsCOM60.ProgressDlg()
        ' The progress bar is turned on here, and InsertAccountSearchData later drives it with
        ' per-object percentages.
        Dim tempProgress As New ProgressDialog
        tempProgress.IncludeProgressBar = True
        objProcessingDlg.ProgressDialog = tempProgress
        ' The dialog gets a reference to this instance, which is how it reaches PrepareReport and
        ' its BackgroundWorker.
        objProcessingDlg.DataCollectorObject = Me
        ' Both the button and its enabled state are turned off, so the dialog offers no cancel
        ' control during this collection.
        objProcessingDlg.ShowCancelButton(False)
        objProcessingDlg.CancelButtonEnabled = False
        objProcessingDlg.ShowDialog(False)
        ' Reads the status only after the dialog call returns, so it sees what PrepareReport or
        ' the cancel handler stored for this table, domain and DC.
        strCollectionStatus = GetReportStatusForPowerSearch(ReportTableName, DataBasePath, mstrDomainName, mstrDCName)
        ' Only the exact text "Done" counts as success; any other status, including empty, makes
        ' CollectData return False while still passing the text back through strCollectionStatus.
        Return strCollectionStatus = "Done"
    End Function

    ''' <summary>
    ''' Worker entry point. It opens a principal context, builds the filter, enumerates the results
    ''' into the table and then stores a collection status: "D" when the run was not cancelled, or
    ''' "E" when an exception reaches the Catch.
    ''' </summary>
    Public Sub PrepareReport(ByRef bckWorker As BackgroundWorker)
        Dim objToSearch As Object = Nothing
        ' Kept in a field so every progress update in the later methods goes to the same worker.
        worker = bckWorker
        workerProcessDetailInfo = New ProcessDetailInfo()
        Dim objPrincipalCtx As PrincipalContext = Nothing
        Dim filterColl As List(Of String()) = Nothing
        Dim strReportCollectionStatus As String
        Dim strDescription As String
        Dim strSubHeader As String
        Dim blnManageProgressBar As Boolean
        Try
            strDescription = "Performing search on " & mstrDomainName
            strSubHeader = ""

            ' Sends a starting progress of 0 before anything touches the directory, so the dialog
            ' shows which domain is being searched.
            GetProcessInfo(strDescription, strSubHeader, blnManageProgressBar, workerProcessDetailInfo, 0)
            UpdateBackGroundWorker(worker, workerProcessDetailInfo, 0)


            ' When the context cannot be opened, the filter and enumeration steps are skipped, but
            ' the status is still set to "D" below unless the run was cancelled.
            If OpenPrincipalContextObject(mstrDCName, mstrUserName, mstrPassword, objPrincipalCtx) Then
                'objtosearch contains the object on which the search is performed
                If AssignFilterForSearch(objPrincipalCtx, SearchFilterList, objToSearch, "Performing search on " & mstrDomainName) Then
                    ' On cancellation the sub returns here, before any results are read, and
                    ' leaves the "C" status written by SetCancelledStatus in place.
                    If mblnCancelled Then
                        Exit Sub
                    End If
                    ' objToSearch is the filled-in principal that AssignFilterForSearch returned;
                    ' it serves as the query example for the search.
                    EnumerateAccountSearchResult(objToSearch)
                End If
            End If
            ' Skipped after a cancellation, so a "C" written by the cancel handler during
            ' enumeration is not overwritten with "D".
            If Not mblnCancelled Then
                strReportCollectionStatus = "D" 'Successfully collected all the data
                Call SetReportCollectionStatusForPowerSearch(mstrDomainName, mstrDCName, DataBasePath, ReportTableName, strReportCollectionStatus)
            End If
            ' The context is disposed only on this success path; it stays alive through
            ' enumeration because the results come from it.
            If objPrincipalCtx IsNot Nothing Then
                objPrincipalCtx.Dispose()
                objPrincipalCtx = Nothing
            End If
        Catch ex As Exception
            ' Logs the failure, then records "E" so that CollectData returns False for this run.
            Call DirectoryHelpers.WriteToLog(Err.Number, ex.Message(), CLASS_NAME, "PrepareReport")
            Call SetReportCollectionStatusForPowerSearch(mstrDomainName, mstrDCName, DataBasePath, ReportTableName, "E")
        End Try
    End Sub

    ''' <summary>
    ''' Creates an empty principal of the selected type bound to the context and applies each filter
    ''' row to it. It returns True when a principal was built, even if single rows failed, because
    ''' the Boolean result of AssignAppropriateFilter is not checked.
    ''' </summary>
    Function AssignFilterForSearch(ByRef objPrincipalCtx As PrincipalContext, ByVal filterCollection As List(Of String()), ByRef objToSearch As Object, ByVal strOverAllDescription As String) As Boolean
        Dim objADUser As UserPrincipal = Nothing
        Dim objADComputer As ComputerPrincipal = Nothing
        Dim objADGroup As GroupPrincipal = Nothing
        Dim filterColl() As String
        Dim strDescription As String
        Dim blnManageProgressBar As Boolean
        strDescription = "Preparing to gather information..."
        objADGroup = Nothing

        ' Reuses the overall description from PrepareReport as the header and shows this step as
        ' the sub-line, with progress 0.
        GetProcessInfo(strOverAllDescription, strDescription, blnManageProgressBar, workerProcessDetailInfo, 0)
        UpdateBackGroundWorker(worker, workerProcessDetailInfo, 0)
        Try
            ' Each branch follows the same steps: build the principal, apply every row in list
            ' order, hand the principal back through objToSearch, and return True.
            Select Case SelectedAccount
                Case AccountType.computer

                    If objADComputer Is Nothing Then
                        objADComputer = New ComputerPrincipal(objPrincipalCtx)
                    End If
                    ' When two rows name the same column, the later row's value overwrites the
                    ' earlier one on the principal.
                    For Each filterColl In filterCollection
                        AssignAppropriateFilter(filterColl, objADComputer)
                    Next
                    objToSearch = objADComputer
                    Return True

                Case AccountType.User

                    If objADUser Is Nothing Then
                        objADUser = New UserPrincipal(objPrincipalCtx)
                    End If
                    For Each filterColl In filterCollection
                        AssignAppropriateFilter(filterColl, objADUser)
                    Next
                    objToSearch = objADUser
                    Return True

                Case AccountType.Group

                    If objADGroup Is Nothing Then
                        objADGroup = New GroupPrincipal(objPrincipalCtx)
                    End If
                    For Each filterColl In filterCollection
                        AssignAppropriateFilter(filterColl, objADGroup)
                    Next
                    objToSearch = objADGroup
                    Return True

                ' No principal is built for other account types; the function then falls through
                ' and returns False.
                Case Else

            End Select
        Catch ex As Exception
            ' Any exception, such as a Nothing filter list, is logged and makes the function
            ' return False, so PrepareReport skips enumeration.
            Call DirectoryHelpers.WriteToLog(Err.Number, ex.Message(), CLASS_NAME, "AssignFilterForSearch")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps one filter row onto a property of the principal through late binding on Object, so a
    ''' column the principal type lacks, such as Email Address on a group, throws, is logged, and
    ''' returns False. Column names that match no Case are ignored, and the function returns True.
    ''' </summary>
    Function AssignAppropriateFilter(ByVal filterColl() As String, ByVal objectToSearch As Object) As Boolean
        Dim strToBeFiltered As String = String.Empty
        Dim strColumnName As String = filterColl(0)
        Dim enmGroupScope As GroupScope
        Dim enmEndDateOperator As MatchType
        Dim enmStartDateOperator As MatchType
        Dim enmBadLogonOperator As MatchType
        Dim enmLastPasswordOperator As MatchType
        Dim enmLockOutOperator As MatchType
        ' These two lines drop the first and last character of the column name, so "[Surname]"
        ' becomes "Surname" before it is matched against the Case labels below.
        strColumnName = strColumnName.Remove(0, 1)
        strColumnName = strColumnName.Remove(strColumnName.Length - 1, 1)
        Try
            Select Case strColumnName
                Case "Object Name"
                    ' String columns pass the operator and value through SetStringFilter and store
                    ' the text it returns as the query-by-example value for that property.
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.Name = strToBeFiltered
                Case "Account Name"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.SamAccountName = strToBeFiltered
                Case "Display Name"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.DisplayName = strToBeFiltered
                Case "Description"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.Description = strToBeFiltered
                Case "Email Address"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.EmailAddress = strToBeFiltered
                Case "Employee Id"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.EmployeeId = strToBeFiltered
                Case "Surname"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.Surname = strToBeFiltered
                Case "Middle Name"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.MiddleName = strToBeFiltered
                Case "First Name"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.GivenName = strToBeFiltered
                Case "Telephone Number"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.VoiceTelephoneNumber = strToBeFiltered
                Case "User Principal Name"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.UserPrincipalName = strToBeFiltered
                Case "Home Directory"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.HomeDirectory = strToBeFiltered
                Case "Home Drive"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.HomeDrive = strToBeFiltered
                Case "Script Path"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.ScriptPath = strToBeFiltered
                Case "Enabled"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    ' Boolean columns need the text from SetStringFilter to parse as True or
                    ' False; any other text makes Convert.ToBoolean throw, which lands in the
                    ' Catch.
                    objectToSearch.Enabled = Convert.ToBoolean(strToBeFiltered)
                Case "Password Never Expires"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.PasswordNeverExpires = Convert.ToBoolean(strToBeFiltered)
                Case "Password Not Required"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.PasswordNotRequired = Convert.ToBoolean(strToBeFiltered)
                Case "Delegation Permitted"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.DelegationPermitted = Convert.ToBoolean(strToBeFiltered)
                Case "Allow Reversible Password Encryption"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.AllowReversiblePasswordEncryption = Convert.ToBoolean(strToBeFiltered)
                Case "Is Security Group"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.IsSecurityGroup = Convert.ToBoolean(strToBeFiltered)
                Case "Smartcard Logon Required"
                    strToBeFiltered = SetStringFilter(filterColl(1), filterColl(2))
                    objectToSearch.SmartcardLogonRequired = Convert.ToBoolean(strToBeFiltered)
                Case "Bad Logon Count"
                    ' Numeric and date columns turn the operator into a MatchType and apply it
                    ' through AdvancedSearchFilter rather than a plain property. For example, a
                    ' value of " 3 " is trimmed and becomes the integer 3.
                    enmBadLogonOperator = SetMatchTypeForDateOrInteger(filterColl(1))
                    strToBeFiltered = Trim(filterColl(2).ToString)
                    objectToSearch.AdvancedSearchFilter.BadLogonCount(Convert.ToInt32(strToBeFiltered), enmBadLogonOperator)
                Case "Group Scope"
                    ' Only the value at index 2 is used here; the operator at index 1 is ignored.
                    enmGroupScope = SetGroupScope(filterColl(2))
                    objectToSearch.GroupScope = enmGroupScope
                Case "Account Expiration Date"
                    enmEndDateOperator = SetMatchTypeForDateOrInteger(filterColl(1))
                    strToBeFiltered = Trim(filterColl(2).ToString)
                    ' An empty or blank value sets the expiration date on the principal to Nothing
                    ' instead of adding a date comparison.
                    If String.IsNullOrEmpty(strToBeFiltered) Then
                        objectToSearch.AccountExpirationDate = Nothing
                    Else
                        ' Dates typed by the user are treated as local time and converted to UTC
                        ' for the directory comparison; InsertAccountSearchData converts stored
                        ' values back with ToLocalTime.
                        objectToSearch.AdvancedSearchFilter.AccountExpirationDate(Convert.ToDateTime(strToBeFiltered).ToUniversalTime(), enmEndDateOperator)
                    End If
                Case "Last Bad Logon"
                    enmStartDateOperator = SetMatchTypeForDateOrInteger(filterColl(1))
                    strToBeFiltered = Trim(filterColl(2).ToString)
                    ' An empty value here is not checked first, so Convert.ToDateTime throws and
                    ' the row is logged as failed; the same holds for the next two date columns.
                    objectToSearch.AdvancedSearchFilter.LastBadPasswordAttempt(Convert.ToDateTime(strToBeFiltered).ToUniversalTime(), enmStartDateOperator)
                Case "Last Password Set Time"
                    enmLastPasswordOperator = SetMatchTypeForDateOrInteger(filterColl(1))
                    strToBeFiltered = Trim(filterColl(2).ToString)
                    objectToSearch.AdvancedSearchFilter.LastPasswordSetTime(Convert.ToDateTime(strToBeFiltered).ToUniversalTime(), enmLastPasswordOperator)
                Case "Account Lockout Time"
                    enmLockOutOperator = SetMatchTypeForDateOrInteger(filterColl(1))
                    strToBeFiltered = Trim(filterColl(2).ToString)
                    objectToSearch.AdvancedSearchFilter.AccountLockoutTime(Convert.ToDateTime(strToBeFiltered).ToUniversalTime(), enmLockOutOperator)
            End Select
        Catch ex As Exception
            ' Returns False after logging, but the caller goes on to apply the remaining rows.
            Call DirectoryHelpers.WriteToLog(Err.Number, ex.Message(), CLASS_NAME, "AssignAppropriateFilter")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs the search with the prepared principal and copies the results into the report table.
    ''' Errors are logged and not thrown again, and both the recordset and the connection are closed
    ''' on every path, including when they were never opened.
    ''' </summary>
    Public Sub EnumerateAccountSearchResult(ByVal objToSearch As Object)
        Dim objDBConnection As Object = Nothing
        Dim results As PrincipalSearchResult(Of Principal) = Nothing
        Dim rsDest As Object = Nothing
        Dim strDescription As String
        Dim strSubHeader As String
        Dim blnManageProgressBar As Boolean
        strDescription = "Enumerating directory structure..."
        strSubHeader = "Please wait..."
        blnManageProgressBar = False

        GetProcessInfo(strDescription, strSubHeader, blnManageProgressBar, workerProcessDetailInfo, 0)
        UpdateBackGroundWorker(worker, workerProcessDetailInfo, 0)
        Try
            ' A result of Nothing skips both the database work and the total, so the progress
            ' stays at its starting value.
            results = SearchAccounts(objToSearch)
            If results IsNot Nothing Then
                ' Counting the results sets the denominator for the per-object percentages before
                ' any row is written.
                mlongTotalObjects = results.Count
                If OpenConnection(objDBConnection, DataBasePath) Then
                    ' An ADO State of zero means the connection is closed, so no recordset is
                    ' opened and nothing is inserted.
                    If objDBConnection.State Then
                        ' The condition 1=2 matches no rows, so this opens an empty recordset that
                        ' still carries the table's columns and serves only for AddNew.
                        OpenRecordSet(rsDest, "Select * from " & ReportTableName & " where 1=2", objDBConnection, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer)
                        InsertAccountSearchData(rsDest, results)
                    End If
                End If
            End If
        Catch ex As Exception
            Call DirectoryHelpers.WriteToLog(Err.Number, ex.Message(), CLASS_NAME, "EnumerateAccountSearchResult")
        End Try
        ' The recordset is closed before the connection it depends on.
        CloseConnection(rsDest)
        CloseConnection(objDBConnection)
    End Sub

    ''' <summary>
    ''' Writes one row per principal in the column layout for the selected account type. Each object
    ''' has its own Try, so a failing object is recorded through SetErrorInfo and the loop moves on
    ''' to the next one.
    ''' </summary>
    Private Sub InsertAccountSearchData(ByRef rsDest As Object, ByRef results As PrincipalSearchResult(Of Principal))
        Dim objUserItem As UserPrincipal
        Dim objComputerItem As ComputerPrincipal
        Dim objGroupItem As GroupPrincipal
        Dim obj As Principal
        Dim strDescription As String
        Dim strSubHeader As String
        Dim blnManageProgressBar As Boolean

        Select Case SelectedAccount
            Case AccountType.computer
                For Each obj In results
                    ' The implicit conversion from Principal relies on the search returning only
                    ' the selected type; it sits outside the Try, so a failure here leaves the
                    ' loop.
                    objComputerItem = obj
                    Try
                        ' Checked before any work on each object, so a cancellation stops at a row
                        ' boundary; rows already committed with Update stay in the table.
                        If mblnCancelled Then
                            Exit For
                        End If
                        ' Counted before the row is written, so objects that later fail still
                        ' advance the progress. For example, with 40 results the first object
                        ' reports count 1 and the last reports 40.
                        mlongObjectCount += 1

                        strDescription = "Performing search on " & mstrDomainName
                        strSubHeader = "Processing " & objComputerItem.Name
                        blnManageProgressBar = True
                        ' Passes the total so the dialog can show a measured progress bar, unlike
                        ' the earlier calls that pass 0.
                        GetProcessInfo(strDescription, strSubHeader, blnManageProgressBar, workerProcessDetailInfo, mlongTotalObjects)

                        'Set new record
                        rsDest.AddNew()
                        ' Columns are filled by name, so the report table must have a column with
                        ' each of these exact names, or the assignment throws for that object.
                        rsDest("Object Name") = objComputerItem.Name
                        rsDest("Account Name") = objComputerItem.SamAccountName
                        rsDest("Display Name") = objComputerItem.DisplayName
                        rsDest("Description") = objComputerItem.Description
                        ' GUID and SID are stored as text; a principal with no Sid would throw
                        ' here and be recorded as a failed object.
                        rsDest("Object GUID") = objComputerItem.Guid.ToString
                        rsDest("Object SID") = objComputerItem.Sid.ToString()
                        rsDest("Distinguished Name") = objComputerItem.DistinguishedName


                        ' When the nullable date has no value, the empty value is written as it
                        ' is; otherwise the UTC value from the directory is converted to local
                        ' time before it is stored.
                        If IsNothing(objComputerItem.LastBadPasswordAttempt) Then
                            rsDest("Last Bad Logon") = objComputerItem.LastBadPasswordAttempt
                        Else

                            rsDest("Last Bad Logon") = objComputerItem.LastBadPasswordAttempt.Value.ToLocalTime()
                        End If
                        If IsNothing(objComputerItem.LastPasswordSet) Then
                            rsDest("Last Password Set Time") = objComputerItem.LastPasswordSet
                        Else
                            rsDest("Last Password Set Time") = objComputerItem.LastPasswordSet.Value.ToLocalTime()
                        End If
                        If IsNothing(objComputerItem.AccountLockoutTime) Then
                            rsDest("Account Lockout Time") = objComputerItem.AccountLockoutTime
                        Else
                            rsDest("Account Lockout Time") = objComputerItem.AccountLockoutTime.Value.ToLocalTime
                        End If
                        If IsNothing(objComputerItem.AccountExpirationDate) Then
                            rsDest("Account Expiration Date") = objComputerItem.AccountExpirationDate
                        Else
                            rsDest("Account Expiration Date") = objComputerItem.AccountExpirationDate.Value.ToLocalTime
                        End If
                        ' Counts and flags are stored as their text form, such as "True" or "0",
                        ' not as typed values.
                        rsDest("Bad Logon Count") = objComputerItem.BadLogonCount.ToString
                        rsDest("Enabled") = objComputerItem.Enabled.ToString
                        rsDest("User Principal Name") = objComputerItem.UserPrincipalName
                        ' Commits this row before progress is reported, so the percentage never
                        ' counts a row that was not written.
                        rsDest.Update()

                        'Update the status line of the dialog box with the current searchResult object
                        UpdateBackGroundWorker(worker, workerProcessDetailInfo, Percentage(mlongTotalObjects, mlongObjectCount))

                    Catch ex As Exception
                        ' The error row is keyed by the object's name, so the report can show
                        ' which principal failed.
                        SetErrorInfo(DataBasePath, mstrDCName, mstrDCName, ReportTableName, objComputerItem.Name, Err.Number, ex.Message(), CLASS_NAME, "PrepareReport")
                    End Try
                Next
            ' Users get the shared columns plus the personal, logon and password columns that only
            ' UserPrincipal has.
            Case AccountType.User
                For Each obj In results
                    objUserItem = obj
                    Try
                        If mblnCancelled Then
                            Exit For
                        End If
                        mlongObjectCount += 1

                        strDescription = "Performing search on " & mstrDomainName
                        strSubHeader = "Processing " & objUserItem.Name
                        blnManageProgressBar = True
                        GetProcessInfo(strDescription, strSubHeader, blnManageProgressBar, workerProcessDetailInfo, mlongTotalObjects)
                        'Set new record
                        rsDest.AddNew()
                        rsDest("Object Name") = objUserItem.Name
                        rsDest("Account Name") = objUserItem.SamAccountName
                        rsDest("Display Name") = objUserItem.DisplayName
                        rsDest("Description") = objUserItem.Description
                        rsDest("Object GUID") = objUserItem.Guid.ToString
                        rsDest("Object SID") = objUserItem.Sid.ToString()
                        rsDest("Distinguished Name") = objUserItem.DistinguishedName

                        ' The same Nothing-or-local-time rule as in the computer branch applies to
                        ' all four user date columns.
                        If IsNothing(objUserItem.LastBadPasswordAttempt) Then
                            rsDest("Last Bad Logon") = objUserItem.LastBadPasswordAttempt
                        Else
                            rsDest("Last Bad Logon") = objUserItem.LastBadPasswordAttempt.Value.ToLocalTime()
                        End If
                        If IsNothing(objUserItem.LastPasswordSet) Then
                            rsDest("Last Password Set Time") = objUserItem.LastPasswordSet
                        Else
                            rsDest("Last Password Set Time") = objUserItem.LastPasswordSet.Value.ToLocalTime()
                        End If
                        If IsNothing(objUserItem.AccountLockoutTime) Then
                            rsDest("Account Lockout Time") = objUserItem.AccountLockoutTime
                        Else
                            rsDest("Account Lockout Time") = objUserItem.AccountLockoutTime.Value.ToLocalTime
                        End If
                        If IsNothing(objUserItem.AccountExpirationDate) Then
                            rsDest("Account Expiration Date") = objUserItem.AccountExpirationDate
                        Else
                            rsDest("Account Expiration Date") = objUserItem.AccountExpirationDate.Value.ToLocalTime
                        End If
                        rsDest("Bad Logon Count") = objUserItem.BadLogonCount.ToString
                        rsDest("Enabled") = objUserItem.Enabled.ToString
                        rsDest("User Principal Name") = objUserItem.UserPrincipalName
                        ' These columns exist only for users; the computer and group branches
                        ' leave them unset.
                        rsDest("Email Address") = objUserItem.EmailAddress
                        rsDest("Employee Id") = objUserItem.EmployeeId

                        rsDest("Surname") = objUserItem.Surname
                        rsDest("Middle Name") = objUserItem.MiddleName
                        rsDest("First Name") = objUserItem.GivenName

                        rsDest("Telephone Number") = objUserItem.VoiceTelephoneNumber
                        rsDest("Password Never Expires") = objUserItem.PasswordNeverExpires.ToString
                        rsDest("Password Not Required") = objUserItem.PasswordNotRequired.ToString
                        rsDest("Home Directory") = objUserItem.HomeDirectory
                        rsDest("Home Drive") = objUserItem.HomeDrive
                        rsDest("Script Path") = objUserItem.ScriptPath
                        rsDest("Delegation Permitted") = objUserItem.DelegationPermitted.ToString
                        rsDest("Allow Reversible Password Encryption") = objUserItem.AllowReversiblePasswordEncryption.ToString
                        rsDest("Smartcard Logon Required") = objUserItem.SmartcardLogonRequired.ToString

                        rsDest.Update()
                        'Update the status line of the dialog box with the current searchResult object
                        UpdateBackGroundWorker(worker, workerProcessDetailInfo, Percentage(mlongTotalObjects, mlongObjectCount))
                    Catch ex As Exception
                        SetErrorInfo(DataBasePath, mstrDCName, mstrDCName, ReportTableName, objUserItem.Name, Err.Number, ex.Message(), CLASS_NAME, "PrepareReport")
                    End Try
                Next
            ' Groups write only the shared identity columns plus scope and security type; no date
            ' or logon columns are filled.
            Case AccountType.Group
                For Each obj In results
                    objGroupItem = obj
                    Try
                        If mblnCancelled Then
                            Exit For
                        End If
                        mlongObjectCount += 1
                        strDescription = "Performing search on " & mstrDomainName
                        strSubHeader = "Processing " & objGroupItem.Name
                        blnManageProgressBar = True
                        GetProcessInfo(strDescription, strSubHeader, blnManageProgressBar, workerProcessDetailInfo, mlongTotalObjects)
                        'Set new record
                        rsDest.AddNew()
                        rsDest("Object Name") = objGroupItem.Name
                        rsDest("Account Name") = objGroupItem.SamAccountName
                        rsDest("Display Name") = objGroupItem.DisplayName
                        rsDest("Description") = objGroupItem.Description
                        rsDest("Object GUID") = objGroupItem.Guid.ToString
                        rsDest("Object SID") = objGroupItem.Sid.ToString()
                        rsDest("Distinguished Name") = objGroupItem.DistinguishedName
                        ' The scope is stored as the enum's name, such as "Global", and not as its
                        ' number.
                        rsDest("Group Scope") = objGroupItem.GroupScope.ToString()
                        rsDest("Is Security Group") = objGroupItem.IsSecurityGroup.ToString
                        rsDest.Update()
                        'Update the status line of the dialog box with the current searchResult object
                        UpdateBackGroundWorker(worker, workerProcessDetailInfo, Percentage(mlongTotalObjects, mlongObjectCount))
                    Catch ex As Exception
                        SetErrorInfo(DataBasePath, mstrDCName, mstrDCName, ReportTableName, objGroupItem.Name, Err.Number, ex.Message(), CLASS_NAME, "PrepareReport")
                    End Try
                Next
        End Select

        ' Resetting both counters after the pass, including after a cancellation, keeps a later
        ' run on the same instance from starting at the old count.
        mlongObjectCount = 0
        mlongTotalObjects = 0
    End Sub

    ''' <summary>
    ''' Raised by the progress dialog. It sets the flag the worker loops poll and at once stores
    ''' status "C", which PrepareReport then leaves in place because it skips the "D" write.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnCancelled = True
        SetCancelledStatus()
    End Sub

    ''' <summary>
    ''' Writes the cancelled status for this domain, DC and table to the same status store that
    ''' CollectData reads after the dialog returns.
    ''' </summary>
    Private Sub SetCancelledStatus()
        Call SetReportCollectionStatusForPowerSearch(mstrDomainName, mstrDCName, DataBasePath, ReportTableName, "C")
    End Sub

End Class
