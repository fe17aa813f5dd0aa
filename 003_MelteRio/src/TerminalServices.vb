' Collects the Terminal Services settings of every user account in an Active Directory domain and
' writes one row per account into a database table, while a StatusUpdater dialog shows progress.
' The caller sets the write-only properties and then calls CollectData, which gives the dialog
' this object, the GetTerminalServicesReports callback name and a synchronous flag.
' GetTerminalServicesReports finds the default naming context, searches for user objects and
' appends rows through a late-bound recordset, passing each account's native Terminal Services
' object to StoreTerminalUserDetails. The dialog's cancel event sets a shared flag that the loop
' checks before each account, and the run's outcome is recorded as status D, C or E.
Imports ARKADCollectionCOM.Support
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory

Public Class TerminalServices

#Region " Private / Friend Members Declaration"

    ''' <summary>
    ''' Passed as the module argument to every log and error entry.
    ''' </summary>
    Private Const strModuleName As String = "EVRENODataCOM.TerminalServices"

    ''' <summary>
    ''' Used for the naming-context lookup and written into each row and status record.
    ''' </summary>
    Private strHostName As String
    Private strDomainName As String

    ''' <summary>
    ''' Used both for the naming-context lookup and for binding the default container.
    ''' </summary>
    Private strUserName As String
    Private strPassword As String

    ''' <summary>
    ''' These four values are set only through the write-only properties and are used without
    ''' checks, so they must be set before CollectData runs.
    ''' </summary>
    Private strDatabasePath As String
    Private strTableName As String
    Private strReportName As String
    Private strUniqueID As String

    ''' <summary>
    ''' Declared WithEvents so that objStatusUpdater_OnCancelClicked is wired to each new dialog
    ''' CollectData creates.
    ''' </summary>
    Private WithEvents objStatusUpdater As StatusUpdater = Nothing

    ''' <summary>
    ''' Written by the cancel handler and read once per account in the collection loop.
    ''' </summary>
    Private boolCancel As Boolean
    ''' <summary>
    ''' Keeps the RSAT failure log entry to one per instance; it is never reset, so later runs on
    ''' the same instance do not log it again.
    ''' </summary>
    Private boolRSATError As Boolean = False
    ''' <summary>
    ''' Must match the public method name GetTerminalServicesReports, since this string is what the
    ''' status updater receives as its callback.
    ''' </summary>
    Private strCallBackProcedure As String = "GetTerminalServicesReports"

#End Region

#Region " Constructor "

    Public Sub New(ByVal HostName As String, ByVal DomainName As String, ByVal UserName As String, ByVal Password As String)

        strHostName = HostName
        strDomainName = DomainName

        strUserName = UserName
        strPassword = Password


    End Sub

#End Region

#Region " Public Methods "

    Public WriteOnly Property AppPath() As String
        Set(ByVal value As String)
            ' Writes a shared value on ActiveDirectoryConstants instead of an instance field, so
            ' the setting applies to every instance.
            ActiveDirectoryConstants.gstrAppPath = value
        End Set
    End Property

    Public WriteOnly Property DatabasePath() As String
        Set(ByVal value As String)
            strDatabasePath = value
        End Set
    End Property

    Public WriteOnly Property TableName() As String
        Set(ByVal value As String)
            strTableName = value
        End Set
    End Property

    Public WriteOnly Property ReportName() As String
        Set(ByVal value As String)
            strReportName = value
        End Set
    End Property

    Public WriteOnly Property UniqueID() As String
        Set(ByVal value As String)
            strUniqueID = value
        End Set
    End Property

    ''' <summary>
    ''' Collects the Terminal Services settings of the user accounts and stores the data into the database
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CollectData(ByVal IsScheduleMode As Boolean)
        ' A fresh dialog for each run, and the cancel flag is cleared so a cancel from an earlier
        ' run does not stop this one.
        objStatusUpdater = New StatusUpdater()
        boolCancel = False
        Dim objStatusUpdaterInfo As New StatusUpdaterInfo

        objStatusUpdaterInfo.DataCollectorObject = Me
        objStatusUpdaterInfo.CallBackProcedureName = strCallBackProcedure
        objStatusUpdaterInfo.StatusUpdaterType = Common.StatusUpdaterTypeEnum.ShowProgressBarWithPercentage
        objStatusUpdaterInfo.IsCancelButtonNeeded = True
        ' Schedule mode asks the updater to run synchronously.
        objStatusUpdaterInfo.ISSynchronousMode = IsScheduleMode

        objStatusUpdater.StatusUpdaterInfo = objStatusUpdaterInfo
        objStatusUpdater.ShowDialog()
    End Sub

#End Region

#Region "Users and Computers"

    Public Sub GetTerminalServicesReports()
        Dim objConnection As Object
        Dim objRecordset As Object
        Dim strValue As String
        Dim objDefaultContainerEntry As System.DirectoryServices.DirectoryEntry = Nothing
        Dim objResult As Object
        Dim objSearchResult As SearchResultCollection

        Dim intRowCount As Integer
        Dim intCounter As Integer
        Dim strSID As String
        Dim strObjectName As String
        Dim strADsPath As String
        Dim objByteGUID As Byte()
        Dim strGUID As String
        Dim objADObject As TSUSEREXLib.IADsTSUserEx

        ' This prefix is reused in every progress message, with the percentage appended inside the
        ' loop.
        Dim strStatusMessage As String = String.Format("Collecting Terminal Services Reports for '{0}'.", strDomainName.ToUpper)

        objStatusUpdater.ReportProgress(strStatusMessage, "Please wait ...", 0)

        ' Cancel stays disabled during the directory lookup and search; it is enabled only once
        ' results exist, because the flag is only checked inside the loop.
        objStatusUpdater.EnableCancelButton(False)

        objDefaultContainerEntry = Nothing
        objConnection = Nothing
        objRecordset = Nothing

        Try
            strValue = String.Empty
            objResult = Nothing

            'Get default naming context
            If GetDefaultNamingContext(strHostName, strUserName, strPassword, strValue, objResult) = True Then

                'Open default container directory
                If OpenDirectoryEntryObject(strValue, strUserName, strPassword, AuthenticationTypes.Secure, objDefaultContainerEntry) = True Then

                    objStatusUpdater.ReportProgress(strStatusMessage, "Enumerating directory structure ...", 0)

                    'Search for the user accounts
                    objSearchResult = CType(SearchTheDirectory(objDefaultContainerEntry, "(&(objectCategory=person)(objectClass=user))", 1000, TimeSpan.FromMinutes(2), New String() {"name", "objectSID", "objectGUID", "canonicalName", "distinguishedName"}, Nothing), SearchResultCollection)
                    ' The container is no longer needed once the search returns; setting it to
                    ' Nothing stops the Finally block from disposing it a second time.
                    objDefaultContainerEntry.Dispose()
                    objDefaultContainerEntry = Nothing

                    ' Using disposes the result collection on every exit path, including a cancel
                    ' or an exception.
                    Using objSearchResult
                        If Not objSearchResult Is Nothing Then

                            'Get the total count of entries fetched
                            intRowCount = objSearchResult.Count

                            objStatusUpdater.EnableCancelButton(True)

                            ' The query's Where 1=2 returns no rows, so the recordset is opened
                            ' only to get the table's columns and to append new rows.
                            If OpenConnection(objConnection, strDatabasePath) = True Then
                                If OpenRecordSet(objRecordset, _
                                                 String.Format("Select * From [{0}] Where 1=2", strTableName), _
                                                 objConnection, _
                                                 CursorType.adOpenDynamic, _
                                                 LockType.adLockPessimistic, _
                                                 AdoUseLocation.adUseServer) = True Then

                                    'Initialize the counter
                                    intCounter = 0

                                    ' intCounter counts the accounts started so far and is passed
                                    ' with intRowCount to Percentage; for example, the 50th of 250
                                    ' accounts passes (250, 50).
                                    For Each searchResult As SearchResult In objSearchResult
                                        'Check for User's option to Cancel the operations
                                        If boolCancel = True Then
                                            ' Leaving the loop stops work on the remaining
                                            ' accounts; rows already appended stay in the table
                                            ' and the run is marked C.
                                            Exit For
                                        End If
                                        intCounter = intCounter + 1

                                        'Get NT name 
                                        strObjectName = searchResult.Properties("name")(0)

                                        'Get string SID
                                        GetStringSID(TryCast(searchResult.Properties("objectSID")(0), Byte()), strSID)

                                        'Get the Object GUID
                                        objByteGUID = TryCast(searchResult.Properties("objectGUID")(0), Byte())

                                        'Get string GUID
                                        GetStringGUID(objByteGUID, strGUID)

                                        'Get the ADsPath
                                        If searchResult.Properties.Contains("canonicalName") Then
                                            ' canonicalName is used when the result contains it;
                                            ' otherwise the distinguished name fills the same
                                            ' column.
                                            strADsPath = searchResult.Properties("canonicalName")(0)
                                        Else
                                            strADsPath = searchResult.Properties("distinguishedName")(0)
                                        End If

                                        'Reporting the progress
                                        objStatusUpdater.ReportProgress(String.Format("{0} ({1} % completed.)", strStatusMessage, Percentage(intRowCount, intCounter)), "Processing: " & strObjectName, 0)

                                        Dim objUserEntry As DirectoryEntry = searchResult.GetDirectoryEntry()
                                        ' TryCast gives Nothing when the native object lacks
                                        ' IADsTSUserEx, which StoreTerminalUserDetails treats as
                                        ' an RSAT configuration failure.
                                        objADObject = TryCast(objUserEntry.NativeObject, TSUSEREXLib.IADsTSUserEx)

                                        'Store the Terminal User details into the database file
                                        StoreTerminalUserDetails(objADObject, _
                                                                 objRecordset, _
                                                                 strObjectName, _
                                                                 strGUID, _
                                                                 strSID, _
                                                                 strADsPath)

                                        ' Each account's entry is disposed inside the loop so
                                        ' entries do not pile up over a large directory.
                                        objADObject = Nothing
                                        objUserEntry.Dispose()
                                    Next

                                    ' The Finally block calls these close routines again on every
                                    ' path, including this one.
                                    CloseRecordset(objRecordset, True)
                                    CloseConnection(objConnection)

                                    ' D is recorded when the loop ran to the end, C when the user
                                    ' cancelled.
                                    If boolCancel = False Then
                                        'Update the collection status
                                        SetReportCollectionStatus(strDomainName, strHostName, strUniqueID, strReportName, strDatabasePath, "D")
                                    Else
                                        'Update the collection status
                                        SetReportCollectionStatus(strDomainName, strHostName, strUniqueID, strReportName, strDatabasePath, "C")
                                    End If
                                End If
                            End If
                        End If
                    End Using
                End If
            Else
                'Check for NULL value
                If Not objResult Is Nothing Then
                    'Error occured while opening the default naming context
                    WriteToLog(objResult(0), "Error occured while retreiving DefaultNamingContext", strModuleName, "GetTerminalServicesReports")
                    ' objResult holds the failure details from GetDefaultNamingContext; its first
                    ' two elements are passed on as the error number and description.
                    SetErrorInfo(strDatabasePath, strHostName, strHostName, strUniqueID, "Error occured while retreiving DefaultNamingContext", objResult(0), objResult(1), strModuleName, "GetTerminalServicesReports")
                End If
            End If
        Catch ex As Exception
            ' Any exception in the run is logged, sets status E, and is recorded as error
            ' information.
            WriteToLog(Err.Number, ex.Message, strModuleName, "GetTerminalServicesReports")

            'Update the report status based on the exception thrown
            SetReportCollectionStatus(strDomainName, strHostName, strUniqueID, strReportName, strDatabasePath, "E")

            SetErrorInfo(strDatabasePath, strHostName, strHostName, strUniqueID, "Error occured.", Err.Number, ex.Message, strModuleName, "GetTerminalServicesReports")
        Finally
            ' This is non-Nothing only if an exception struck before the search had run and the
            ' container had been released.
            If Not objDefaultContainerEntry Is Nothing Then
                objDefaultContainerEntry.Dispose()
            End If

            CloseRecordset(objRecordset, True)
            CloseConnection(objConnection)

            ' The dialog is closed on every outcome, which ends the run for the caller of
            ' CollectData.
            If Not objStatusUpdater Is Nothing Then
                objStatusUpdater.CloseDialog()
            End If
        End Try

    End Sub
#End Region

#Region " Events "

    ''' <summary>
    ''' Handles the click event of the cancel button in the status updater 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub objStatusUpdater_OnCancelClicked() Handles objStatusUpdater.OnCancelClicked
        ' Only sets the flag; the account in progress still finishes, and the loop stops before
        ' the next one.
        boolCancel = True
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Stores the Terminal user details into database file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StoreTerminalUserDetails(ByVal objusrADsObject As TSUSEREXLib.IADsTSUserEx, _
                                         ByVal objRecordset As Object, _
                                         ByVal strObjectName As String, _
                                         ByVal strObjectGUID As String, _
                                         ByVal strObjectSID As String, _
                                         ByVal strADsPath As String)

        ' Errors from AddNew or Update are logged here and do not reach the loop, so the remaining
        ' accounts are still processed.
        Try
            'store the user account details
            objRecordset.Addnew

            ' Identity columns are set before the Terminal Services reads, so the row still holds
            ' them if those reads fail.
            objRecordset("DomainName") = strDomainName
            objRecordset("HostName") = strHostName

            objRecordset("Object Name") = strObjectName
            objRecordset("Object GUID") = strObjectGUID
            objRecordset("Object SID") = strObjectSID
            objRecordset("Fully qualified domain name of object") = strADsPath

            ' Any error while reading the Terminal Services properties is ignored, and Update
            ' still saves whichever columns were set before the failure.
            Try
                ' When the object is Nothing, the row is saved with only the identity columns
                ' filled.
                If objusrADsObject IsNot Nothing Then
                    With objusrADsObject
                        objRecordset("Terminal Services Profile Path") = .TerminalServicesProfilePath
                        objRecordset("Terminal Services Home Directory") = .TerminalServicesHomeDirectory
                        objRecordset("Terminal Services Home Drive") = .TerminalServicesHomeDrive

                        objRecordset("Allow Logon") = .AllowLogon
                        objRecordset("Enable Remote Control") = .EnableRemoteControl
                        objRecordset("Max Disconnection Time") = .MaxDisconnectionTime
                        objRecordset("Max Connection Time") = .MaxConnectionTime
                        objRecordset("Max Idle Time") = .MaxIdleTime
                        objRecordset("Broken Connection Action") = .BrokenConnectionAction
                        objRecordset("Reconnection Action") = .ReconnectionAction
                        objRecordset("Terminal Services Initial Program") = .TerminalServicesInitialProgram
                        objRecordset("Terminal Services Work Directory") = .TerminalServicesWorkDirectory

                        objRecordset("Connect Client Drives At Logon") = .ConnectClientDrivesAtLogon
                        objRecordset("Connect Client Printers At Logon") = .ConnectClientPrintersAtLogon
                        objRecordset("Default To Main Printer") = .DefaultToMainPrinter

                    End With
                ElseIf Not boolRSATError Then
                    ' Logged on the first missing object only; boolRSATError suppresses the
                    ' message for later accounts.
                    WriteToLog(0, "Object Not Created - RSAT configuration failed.", strModuleName, "StoreTerminalUserDetails")
                    boolRSATError = True
                End If

            Catch ex As Exception
            End Try

            'Update the user details into the recordset
            objRecordset.Update()

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, strModuleName, "StoreTerminalUserDetails")
        End Try

    End Sub

#End Region

End Class
