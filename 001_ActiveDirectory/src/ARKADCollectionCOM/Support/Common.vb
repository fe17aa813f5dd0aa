Imports System.IO
Imports System.Environment
Imports System.Runtime.Serialization.Formatters.Soap
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.DirectoryServices
Imports System.Management
Imports System.Xml
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports ActiveDirectory

Namespace ARKADCollectionCOM.Support
Public Class Common
    '''*******************************************************************************************
    '''   Module Name             :   General_Code/Common
    '''   Description             :   The purpose of this module is to hold frequently used 
    '''                               variables, function etc, strings..
    '''*******************************************************************************************
    Private Const c_strModuleName As String = "ARKAD.Support.Common"

#Region "Common strings and constants"

    ' Shared Information for WriteToLog Sub
    Public Const COMPANY_SHORT_NAME As String = "Pelvera"
    Public Const PRODUCT_LONG_NAME As String = "ARK for Active Directory"
    Public Const PRODUCT_SHORT_NAME As String = "ARKAD"
    Public Const PRODUCT_SHORT_VERSION As String = "9.0"
    Public Const PRODUCT_VERSION_NUMBER As String = "9.0.00"
    ''' <summary>
    ''' The caption is assembled from the product constants as "&lt;long name&gt; (&lt;short
    ''' name&gt;) v9.0". It also heads each new error log.
    ''' </summary>
    Public Const DefaultCaption As String = PRODUCT_LONG_NAME & " (" & PRODUCT_SHORT_NAME & ") v" & PRODUCT_SHORT_VERSION
    Public Const COPYRIGHT As String = "Copyright (c) 2006 - 2017 Pelvera Software Systems Private Limited. All Rights Reserved."
    ''' <summary>
    ''' The log file is placed in the data folder that CurrentPath resolves.
    ''' </summary>
    Public Const ERROR_LOG_FILE_NAME As String = "ARKADErrorLog.Log"
 
    ' Following constants are with respect to the XML Settings Files
    Public Const XML_SETTINGS_FOLDER_NAME As String = "Configuration Settings"
    Public Const SERVER_SETTINGS_FILE_NAME As String = "ServerSettings.XML"
    Public Const CONNECTION_MGR_SETTINGS_FILE_NAME As String = "ConnectionMGRSettings.XML"
    Public Const AZURECONNECTION_MGR_SETTINGS_FILE_NAME As String = "AzureConnectionMGRSettings.XML"
    Public Const CUSTOMQUERY_SETTINGS_FILE_NAME As String = "CustomQuerySettings.XML"


    ' Description : User Can use Permissions Related reports as Evaluate version so defined the
    '                 record count as constant
    Public Const ARKAD_EVAL_RECORD_COUNT As Integer = 10

    ' Constants that represent StartUp Wizard Settings.
    '       Also defines the Permissions related reports category name                       
    ''' <summary>
    ''' the Name of Xml file used to store STARTUP Wizard Related values
    ''' </summary>
    ''' <remarks></remarks>
    Public Const STARTUP_SETTINGS_FILE_NAME As String = "StartupSettings.XML"

    ' Description    : Constant that defines Permissions based reports category name corresponding of "Security" Permissions Analyzer
    ''' <summary>
    ''' Contains the Permissions Related reports fall under in "Security Permission" category
    ''' </summary>
    ''' <remarks></remarks>
    Public Const PERMISSIONS_REPORT_CATEGORY_NAME_SECURITY As String = "Security Permissions"

    ' Description    : Constant that defines Permissions based reports category name corresponding
    '                         to "Auditing" Permissions Analyzer
    ''' <summary>
    ''' Contains the Auditing Permissions Related reports fall under in "AuditingPermission" category
    ''' </summary>
    ''' <remarks></remarks>
    Public Const PERMISSIONS_REPORT_CATEGORY_NAME_AUDITING As String = "Auditing Permissions"

    'Added for Builtin Security Reports
    Public Const BUILTIN_SECURITY_REPPRTS As String = "Security Reports"
    Public Const BUILTIN_AUDITING_REPPRTS As String = "Auditing Reports"

    ' All data base's Extension and name is stored as a constants

    Public Const DB_NAME_EXTENSION As String = "ark"
    ''' <summary>
    ''' Every report database name below is built from DB_NAME_EXTENSION, for example "domains.ark".
    ''' Changing the extension renames all of them.
    ''' </summary>
    Public Const DB_NAME_DOMAINS_REPORT_DATABASE As String = "domains." & DB_NAME_EXTENSION
    Public Const DB_NAME_COMPUTER_ACCOUNTS_REPORT_DATABASE As String = "computers." & DB_NAME_EXTENSION
    Public Const DB_NAME_CONTACTS_REPORT_DATABASE As String = "contacts." & DB_NAME_EXTENSION
    Public Const DB_NAME_GROUPS_REPORT_DATABASE As String = "groups." & DB_NAME_EXTENSION
    Public Const DB_NAME_ORGANIZATIONAL_UNITS_REPORT_DATABASE As String = "ous." & DB_NAME_EXTENSION
    Public Const DB_NAME_RSOP_REPORT_DATABASE As String = "rsop." & DB_NAME_EXTENSION
    Public Const DB_NAME_SITES_REPORT_DATABASE As String = "sites." & DB_NAME_EXTENSION
    Public Const DB_NAME_USERS_REPORT_DATABASE As String = "users." & DB_NAME_EXTENSION
    Public Const DB_NAME_GROUP_POLICY_OBJECTS_REPORT_DATABASE As String = "gpos." & DB_NAME_EXTENSION
    Public Const DB_NAME_WMI_FILTERS_REPORT_DATABASE As String = "wmifilters." & DB_NAME_EXTENSION

    ''' <summary>
    ''' This is the only database name not built from DB_NAME_EXTENSION. It keeps its own ".src"
    ''' extension.
    ''' </summary>
    Public Const DB_NAME_PERMISSIONS_REPORTS_DATABASE As String = "ARKADPermissionsRpt.src"
    Public Const DB_NAME_PASSWORD_SETTINGS_OBJECTS_REPORT_DATABSE As String = "psos." & DB_NAME_EXTENSION     ' Database name for PSOs
    Public Const DB_NAME_STARTER_GPOS_OBJECTS_REPORT_DATABSE As String = "startergpos." & DB_NAME_EXTENSION  ' Database name for Starter GPOs
    Public Const DB_NAME_FOREIGN_SECURITY_PRINCIPALS_REPORT_DATABSE As String = "fsps." & DB_NAME_EXTENSION
    Public Const DB_NAME_QUICK_SECURITY_REPORT_DATABSE As String = "quicksec." & DB_NAME_EXTENSION
    Public Const DB_NAME_PERMISSIONS_LOAD_DATABASE As String = "permissionsload." & DB_NAME_EXTENSION

    ' constant representing Power Search module
    Public Const DB_NAME_POWERSEARCH_REPORT_DATABASE As String = "powersearch." & DB_NAME_EXTENSION

    'constant representing Terminal services reports
    Public Const DB_NAME_TERMINAL_SERVICE_DATABASE As String = "terminalservice." & DB_NAME_EXTENSION

    'CompareReports
    Public Const DB_NAME_COMPARE_REPORTS_DATABASE As String = "ARKADCompareReports." & DB_NAME_EXTENSION

    'Account Search Report
    Public Const DB_NAME_ACCOUNTSEARCH_REPORT_DATABASE As String = "accountsearch." & DB_NAME_EXTENSION

    Public Const STANDARD_LICENSE_TYPE As String = "Standard License"
    Public Const ADVANCED_LICENSE_TYPE As String = "Advanced License"
    Public Const CUSTOM_LDAP_QUERIES As String = "<Right click for new query>"

    ''' <summary>
    ''' the constants represent delegation control 
    ''' (flag representing operations)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DELEGATION_CONTROL_USER_FULL_CONTROL As Integer = &H8000
    ''' <summary>
    ''' &amp;H8000 is 32768, which exceeds the Int16 maximum of 32767. So these flags, and the two
    ''' after it, are Integer and sit above every Int16 flag.
    ''' </summary>
    Public Const DELEGATION_CONTROL_GROUP_FULL_CONTROL As Integer = &H10000
    Public Const DELEGATION_CONTROL_INETORGPERSON_FULL_CONTROL As Integer = &H20000

    ''' <summary>
    ''' Each Int16 flag is a distinct power of two, so they can be OR-combined. 16384 is the largest
    ''' power of two an Int16 can hold.
    ''' </summary>
    Public Const DELEGATION_CONTROL_CREATE_DELETE_USER_OBJECTS As Int16 = 1
    Public Const DELEGATION_CONTROL_USER_READ_WRITE_PWDLASTSET As Int16 = 2
    Public Const DELEGATION_CONTROL_USER_RESET_PASSWORD As Int16 = 4
    Public Const DELEGATION_CONTROL_USER_READ_ALL_PROPERTIES As Int16 = 8
    Public Const DELEGATION_CONTROL_CREATE_DELETE_GROUP_OBJECTS As Int16 = 16
    Public Const DELEGATION_CONTROL_READ_WRITE_MEMBERS As Int16 = 32
    Public Const DELEGATION_CONTROL_READ_WRITE_GPOPTIONS As Int16 = 64
    Public Const DELEGATION_CONTROL_READ_WRITE_GPLINK As Int16 = 128
    ' for rsop delegation classy
    Public Const DELEGATION_CONTROL_GENERATE_RESULTANT_SET_OF_POLICY_PLANNING As Int16 = 256
    Public Const DELEGATION_CONTROL_GENERATE_RESULTANT_SET_OF_POLICY_LOGGING As Int16 = 512
    'new access added in 2003 for inetOrgPerson Account Management
    Public Const DELEGATION_CONTROL_INETORGPERSON_READ_WRITE_PWDLASTSET As Int16 = 2048
    Public Const DELEGATION_CONTROL_INETORGPERSON_RESET_PASSWORD As Int16 = 4096
    Public Const DELEGATION_CONTROL_INETORGPERSON_READ_ALL_PROPERTIES As Int16 = 8192
    ''' <summary>
    ''' 1024 appears after 8192 here, but it is still a unique bit in the sequence.
    ''' </summary>
    Public Const DELEGATION_CONTROL_CREATE_DELETE_INETORGPERSON_OBJECTS As Int16 = 1024
    Public Const DELEGATION_CONTROL_CREATE_COMPUTER_OBJECTS As Int16 = 16384
    '-----------------------------------------------------------------------------------------------------------------------
    ' Names of Active Directory classes.
    '-----------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' to define object class 
    ''' </summary>
    ''' <remarks></remarks>
    Public Const LDAP_DISPLAY_NAME_USER As String = "user"
    Public Const LDAP_DISPLAY_NAME_COMPUTER As String = "computer"
    Public Const LDAP_DISPLAY_NAME_CONTACT As String = "contact"
    Public Const LDAP_DISPLAY_NAME_ORGANIZATIONAL_UNIT As String = "organizationalUnit"
    Public Const LDAP_DISPLAY_NAME_GROUP As String = "group"
    Public Const LDAP_DISPLAY_NAME_SITE As String = "site"
    Public Const LDAP_DISPLAY_NAME_DOMAIN As String = "domainDNS"
    Public Const LDAP_DISPLAY_NAME_FOREIGN_SECURITY_PRINCIPALS As String = "foreignSecurityPrincipal"

    ''' <summary>
    ''' This constant is used  in a function to determine the password is expired or not 
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ERROR_CODE_LOGON_FAILURE As Int32 = -2147023570

    ''' <summary>
    ''' It is used as constant in function which is used to determine the large date is set to never expire
    ''' </summary>
    ''' <remarks></remarks>
    Public Const LARGE_INTEGER_NEVER As String = "Never"
    ''' <summary>
    '''  Added for assigning node name specifically
    ''' </summary>
    ''' <remarks></remarks>
    Public Const QUICK_REPORT_NODE_SECURITY As String = "Security"
    ''' <summary>
    ''' these constants used as strings in creating report
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DELEGATION_CREATE_DELETE_AND_MANAGE_USER_ACCOUNTS As String = "Create, delete, and manage user accounts"
    Public Const DELEGATION_CREATE_DELETE_AND_MANAGE_GROUPS As String = "Create, delete and manage groups"
    Public Const DELEGATION_RESET_USER_PASSWORDS_AND_FORCE_PASSWORD_CHANGE_AT_NEXT As String = "Reset user passwords and force password change at next logon"
    Public Const DELEGATION_RESET_USER_PASSWORDS_ON_USER_ACCOUNTS As String = "Reset user passwords on user accounts (For Windows Server 2000 only)"
    Public Const DELEGATION_READ_ALL_USER_INFORMATION As String = "Read all user information"
    Public Const DELEGATION_MODIFY_THE_MEMBERSHIP_OF_A_GROUP As String = "Modify the membership of a group"
    Public Const DELEGATION_JOIN_A_COMPUTER_TO_THE_DOMAIN As String = "Join a computer to the domain"
    Public Const DELEGATION_MANAGE_GROUP_POLICY_LINKS As String = "Manage Group Policy links"
    Public Const DELEGATION_GENERATE_RESULTANT_SET_OF_POLICY_PLANNING As String = "Generate Resultant Set of Policy (Planning)"
    Public Const DELEGATION_GENERATE_RESULTANT_SET_OF_POLICY_LOGGING As String = "Generate Resultant Set of Policy (Logging)"
    Public Const DELEGATION_CREATE_DELETE_AND_MANAGE_INETORGPERSON_ACCOUNTS As String = "Create, delete, and manage inetOrgPerson accounts"
    Public Const DELEGATION_RESET_INETORGPERSON_PASSWORDS_AND_FORCE_PASSWORD_CHANGE_AT_NEXT_LOGON As String = "Reset inetOrgPerson passwords and force password change at next logon"
    Public Const DELEGATION_READ_ALL_INETORGPERSON_INFORMATION As String = "Read all inetOrgPerson information"
    Public Const DELEGATION_CREATE_DELETE_AND_MANAGE_MSI_WMI_SOM_OBJECTS As String = "Create, delete, and manage WMI filters (For Windows Server 2008 and its successive versions only)"
    Public Const G_FULL_CONTROL As String = "Full Control"
    Public Const G_READ As String = "Read"
    Public Const G_WRITE As String = "Write"
    Public Const G_READ_ALL_PROPERTIES As String = "Read All Properties"
    Public Const G_READ_PERMISSIONS As String = "Read Permissions"
    Public Const G_MODIFY_PERMISSIONS As String = "Modify Permissions"
    Public Const G_MODIFY_OWNER As String = "Modify Owner"
    Public Const G_WRITE_ALL_PROPERTIES As String = "Write all Properties"
    Public Const G_ALL_VALIDATED_WRITES As String = "All Validated Writes"
    Public Const G_ALL_EXTENDED_RIGHTS As String = "All Extended Rights"
    Public Const G_LIST_CONTENTS As String = "List Contents"
    Public Const G_DELETE As String = "Delete"
    Public Const G_DELETE_SUBTREE As String = "Delete SubTree"
    Public Const G_DELETE_ALL_CHILD_OBJECTS As String = "Delete All Child Objects"
    Public Const G_CREATE_ALL_CHILD_OBJECTS As String = "Create All Child Objects"
    Public Const PERMISSION_TYPE_GENERAL As String = "Special Permissions"
    Public Const PERMISSION_TYPE_EXTENDED_RIGHTS As String = "Extended-Rights"
    Public Const PERMISSION_TYPE_PROPERTY_SPECIFIC As String = "Property-Specific"
    Public Const PERMISSION_TYPE_CREATION_DELETION_SPECIFIC As String = "Creation/Deletion-Specific"
    Public Const PERMISSION_TYPE_COMMON_TASKS As String = "Common Tasks"
    Public Const PERMISSION_TYPE_ADVANCED As String = "Special(Advanced) Permissions"
    Public Const PERMISSION_TYPE_VALIDATED_WRITES As String = "Validated Writes"
    Public Const PERMISSION_TYPE_BASIC As String = "General Permissions"
    'Common strings for Pwd never expire,last password set time
    Public Const DURATION_DAYS As String = "day(s)"
    Public Const DURATION_WEEKS As String = "week(s)"
    Public Const DURATION_MONTHS As String = "month(s)"
    Public Const DURATION_YEARS As String = "year(s)"

    'Config file name 
    Public Const CONFIG_FILE As String = "ARKADCONFIGMANAGER.xml"

    ' Application data folder names for all users
    Public Const APPDATA_FOLDER As String = "ARKAD"
    ''' <summary>
    ''' The version folder is part of the default data path under common application data. It is
    ''' also part of the Documents fallback, as "ARKAD 9.x".
    ''' </summary>
    Public Const APPDATA_FOLDER_VERSION As String = "9.x"

    Public Const USER_OBJECT As String = "User"
    Public Const GROUP_OBJECT As String = "Group"
    Public Const COMPUTER_OBJECT As String = "Computer"
    Public Const CONTACT_OBJECT As String = "Contact"
    Public Const ORGANIZATIONAL_UNIT_OBJECT As String = "Organizational Unit"

    'CLSID /GUID for User and Group Objects
    Public Const GUID_USER_OBJECT As String = "BF967ABA-0DE6-11D0-A285-00AA003049E2"
    Public Const GUID_GROUP_OBJECT As String = "BF967A9C-0DE6-11D0-A285-00AA003049E2"
    Public Const GUID_COMPUTER_OBJECT As String = "BF967A86-0DE6-11D0-A285-00AA003049E2"
    Public Const GUID_CONTACT_OBJECT As String = "5CB41ED0-0E4C-11D0-A286-00AA003049E2"
    Public Const GUID_ORGANIZATIONAL_UNIT_OBJECT As String = "BF967AA5-0DE6-11D0-A285-00AA003049E2"
    Public Const GUID_PHONE_AND_MAIL_OPTIONS As String = "E45795B2-9455-11D1-AEBD-0000F80367C1"

    'Power Search
    'Start of Code changes added for POWER SEARCH MODULE 
    Public Const POWERSEARCH_TEXT_ACCOUNTS_SELECTION As String = "Accounts selection type"
    Public Const POWERSEARCH_TEXT_ACCOUNTS_FILTER As String = "Accounts filters"
    Public Const POWERSEARCH_TYPE_GENERAL As String = "All objects"
    Public Const POWERSEARCH_TYPE_SPECIFIC_OBJECTS As String = "Specific Objects"
    Public Const POWERSEARCH_SCOPE_GENERAL_SELECTED_CONTAINER As String = "Selected container"
    Public Const POWERSEARCH_SCOPE_GENERAL_ENTIRE_DOMAIN As String = "Entire domain"
    Public Const POWERSEARCH_ACCOUNT_SELECTION_ALL_ACCOUNTS As String = "All accounts"
    Public Const POWERSEARCH_ACCOUNT_SELECTION_BUILT_IN_SECURITY_PRINCIPALS As String = "Buit-in security principals"
    Public Const POWERSEARCH_ACCOUNT_SELECTION_SPECIFIC_ACCOUNTS As String = "Specific accounts"

    'These constants represent the system filters used in Power Search Modules
    'To filter user objects
    Public Const FILTER_USER_OBJECT As String = "(&(objectCategory=person)(objectClass=user))"

    Public Const FILTER_GROUP_OBJECT As String = "(objectCategory=group)"

    Public Const FILTER_COMPUTER_OBJECT As String = "(objectCategory=computer)"

    ''' <summary>
    ''' Users and contacts share objectCategory=person, and objectClass tells them apart. The user
    ''' filter above pairs the two for the same reason, since computers also carry objectClass user.
    ''' </summary>
    Public Const FILTER_CONTACT_OBJECT As String = "(&(objectCategory=person)(objectClass=contact))"

    Public Const FILTER_ORGANIZATIONAL_UNIT_OBJECT As String = "(objectClass=organizationalUnit)"

    Public Const SEARCH_TYPE_SPECIFIC As String = "Specific"
    Public Const SEARCH_TYPE_GENERAL As String = "General"
    'End of Code changes added for POWER SEARCH MODULE 

    'Start of Code changes added for ACCOUNT SEARCH

    Public Const POWER_SEARCH_REPORT_ID As String = "psearch"
    Public Const ACCOUNT_SEARCH_REPORT_ID As String = "asearch"

    'End of Code changes added for ACCOUNT SEARCH

    Public Shared ACTIVE_DIRECTORY_CONSTRUCTED_ATTRIBUTES As String() = New String() {"canonicalName", "tokenGroups"}
    Public Const DEFAULT_CALLBACK_PROCEDURE_NAME As String = "PrepareReport"

#End Region

    ''' <summary>
    ''' Used to get common path for all users
    ''' </summary>
    ''' <remarks></remarks>
    Private Declare Function SHGetFolderPath Lib "shell32.dll" (ByVal p0 As IntPtr, ByVal p1 As Int32, ByVal p2 As IntPtr, ByVal p3 As Int32, ByVal p4 As Text.StringBuilder) As Int32

    ''' <summary>
    ''' Contains the Path of Configuration file for Application Data
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared mstrAppdataConfigurationFilePath As String = String.Empty

    ''' <summary>
    ''' True while CurrentPathofAppData is logging an empty path, so the logging does not re-enter it
    ''' </summary>
    ''' <remarks></remarks>
    <ThreadStatic()> Private Shared mblnLoggingEmptyAppDataPath As Boolean

    ''' <summary>
    ''' Contains Attributes Name and Remarks for Account search filter attributes
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared attributesCollection As Dictionary(Of String, String()) = New Dictionary(Of String, String())

    'Function    : opens directory entry(object) and returns if the operation is successfull
    Public Shared Function OpenDirectoryEntryObject(ByVal ADsPath As String, ByVal strUserName As String, ByVal strPassword As String, _
                                                    ByVal AuthenticationMode As AuthenticationTypes, ByRef objDirectoryEntry As DirectoryEntry) As Boolean
        Try
            ' A null or empty path returns False by falling out of the function. objDirectoryEntry
            ' keeps whatever the caller passed.
            If Not String.IsNullOrEmpty(ADsPath) Then
                ' An empty user name binds with the current security context. The password and
                ' AuthenticationMode are then ignored.
                If strUserName = "" Then
                    objDirectoryEntry = New DirectoryEntry(ADsPath)
                Else
                    objDirectoryEntry = New DirectoryEntry(ADsPath, strUserName, strPassword, AuthenticationMode)
                End If
                ' Constructing a DirectoryEntry does not contact the directory. True means the
                ' object was built, not that the path exists or the credentials work.
                Return True
            End If
        Catch ex As Exception
            ' The log records the path and user name, never the password.
            WriteToLog(c_strModuleName, "OpenDirectoryEntryObject" _
                      & "  Binding to the object path '" & ADsPath & "'" _
                      & " using credential '" & strUserName & "'" _
                      , Err.Description, 0)
            Return False
        End Try
    End Function
    ''function added to get the administration resource based on the passing FunctionName and PSObject
    ''if need to add a case statement .we need to add it in this function itself

    Public Shared Function GetAdministrationResource(ByVal FunctionName As String, ByVal psobj As System.Management.Automation.PSObject) As String

        Dim objData As String = Nothing
        If FunctionName = "ServiceInformation" Then
            Dim serviceinfo As List(Of Microsoft.Online.Administration.ServiceInformation)
            serviceinfo = psobj.Properties("ServiceInformation").Value
            If serviceinfo.Count > 0 Then
                Dim strserviceinfo As System.Text.StringBuilder = New System.Text.StringBuilder()
                For i As Integer = 0 To serviceinfo.Count - 1
                    ' Values are joined with "||". Instances "a" and "b" give "a||b" once the
                    ' trailing separator is trimmed.
                    strserviceinfo.Append(serviceinfo(i).ServiceInstance & "||")
                Next
                objData = strserviceinfo.ToString
                strserviceinfo.Clear()
                ' TrimEnd drops every trailing pipe. A last value that itself ends in "|" loses it
                ' too.
                objData = objData.TrimEnd("|")
            End If

        ElseIf FunctionName = "ServiceInstanceInformation" Then
            Dim serviceinstanceinfo As List(Of Microsoft.Online.Administration.ServiceInstanceInformation)
            serviceinstanceinfo = psobj.Properties("ServiceInstanceInformation").Value
            If serviceinstanceinfo.Count > 0 Then
                Dim strserviceinstanceinfo As System.Text.StringBuilder = New System.Text.StringBuilder()
                For serviceinstanceinfoIndex As Integer = 0 To serviceinstanceinfo.Count - 1
                    strserviceinstanceinfo.Append(serviceinstanceinfo(serviceinstanceinfoIndex).ServiceInstance & "||")
                Next
                objData = strserviceinstanceinfo.ToString
                strserviceinstanceinfo.Clear()
                objData = objData.TrimEnd("|")
            End If
        ElseIf FunctionName = "AuthorizedServices" Then
            Dim AuthorizedServices As List(Of Microsoft.Online.Administration.AuthorizedService)
            AuthorizedServices = psobj.Properties("AuthorizedServices").Value
            If AuthorizedServices.Count > 0 Then
                Dim strAuthorizedServices As System.Text.StringBuilder = New System.Text.StringBuilder()
                For AuthorizedServicesindex As Integer = 0 To AuthorizedServices.Count - 1
                    strAuthorizedServices.Append(AuthorizedServices(AuthorizedServicesindex) & "||")
                Next
                objData = strAuthorizedServices.ToString
                strAuthorizedServices.Clear()
                objData = objData.TrimEnd("|")
            End If
        End If
        ' Nothing is returned for an unrecognised FunctionName or an empty list.
        Return objData
    End Function
    'Function    : Creates Directory searcher object  and returns if the operation is successfull
    Public Shared Function OpenDirectorySearcher(ByVal objDirectoryEntry As DirectoryEntry, ByVal SearchScopeMode As SearchScope, _
                                                       ByVal PropertiesToLoad() As String, ByVal FilterString As String, _
                                                       ByRef objDirectorySearcher As DirectorySearcher) As Boolean
        Dim objException As Exception
        Try
            objDirectorySearcher = New DirectorySearcher(objDirectoryEntry)
            With objDirectorySearcher
                .SearchScope = SearchScopeMode
                ' A Nothing PropertiesToLoad makes AddRange throw. That is caught, logged, and
                ' returns False.
                .PropertiesToLoad.AddRange(PropertiesToLoad)
                ' A non-zero PageSize turns on paged search. Results beyond the server's size
                ' limit then still come back, 1000 per page.
                .PageSize = 1000
                .Filter = FilterString

            End With
            Return True
        Catch objException
            WriteToLog(c_strModuleName, "OpenDirectorySearcher", Err.Description, 0)
            Return False
        End Try
    End Function
    'Function to write to log
    Public Shared Sub WriteToLog(ByVal strModuleName As String, ByVal strFunctionName As String, ByVal strErrorMessage As String, Optional ByVal ErrorNumber As Long = 0, Optional ByVal ErrLogFileName As String = "")

        Dim objDefinedSW As IO.StreamWriter = Nothing
        ' With no explicit file, the log goes to ARKADErrorLog.Log in the CurrentPath data folder.
        If (String.IsNullOrEmpty(ErrLogFileName)) Then
            ErrLogFileName = CurrentPath(Common.ERROR_LOG_FILE_NAME)
        End If

        ' Every failure while writing the log is swallowed. Logging never throws to the caller, so
        ' a lost log entry goes unnoticed.
        Try
            ' The header is written only when the file does not exist yet. Existing logs are only
            ' appended to.
            If Not System.IO.File.Exists(ErrLogFileName) Then
                InitializeErrorLog(ErrLogFileName)
            End If

            objDefinedSW = IO.File.AppendText(ErrLogFileName)

            If (ErrorNumber = 0) Then

                ' A line looks like "<Now>
                ' ARKAD.Support.Common-OpenDirectorySearcher<TAB>message". A non-zero error number
                ' adds a tab-separated column before the message.
                objDefinedSW.WriteLine(Now.ToString & Space(3) & strModuleName & "-" & strFunctionName & vbTab & strErrorMessage)

            Else

                objDefinedSW.WriteLine(Now.ToString & Space(3) & strModuleName & "-" & strFunctionName & vbTab & ErrorNumber & vbTab & strErrorMessage)

            End If

            ' Flush and Close run only on success. If a write throws, the Finally block closes
            ' the writer.
            objDefinedSW.Flush()
            objDefinedSW.Close()

        Catch Ex As Exception

        Finally
            If objDefinedSW IsNot Nothing Then
                objDefinedSW.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' This Function is used to Initialize the Error Log File with Header As per specification
    ''' </summary>
    ''' <param name="ErrorLogFileName">Error Log file Name with path. Optional</param>
    ''' <remarks></remarks>
    Public Shared Sub InitializeErrorLog(ByVal ErrorLogFileName As String)
        ' Resume Next skips any failing step, so a log may start with a partial header or none at
        ' all.
        On Error Resume Next

        ' Define the Variables
        Dim strOSName As String = "", strOSSP As String = "", strOSLanguage As String = ""
        ' The writer opens with create/overwrite semantics. This is only reached when the file is
        ' missing.
        Dim objErrorLog As IO.StreamWriter

        ' Open the Error Log File with Overwrite option
        objErrorLog = New IO.StreamWriter(ErrorLogFileName)

        ' Write the Header Information
        objErrorLog.WriteLine(Space(24) & DefaultCaption)
        objErrorLog.WriteLine("-----------------------------------------------------------------------------------------------------------")
        objErrorLog.WriteLine(COPYRIGHT)
        objErrorLog.WriteLine("-----------------------------------------------------------------------------------------------------------")

        ' Try get the Operating System properties 
        If GetOperatingSystemProperties(strOSName, strOSSP, strOSLanguage) Then

            ' Successfully retrived the operating system properties. Write it into the Error Log
            objErrorLog.WriteLine("System Information:")
            objErrorLog.WriteLine("Server Name: " & Environment.MachineName)
            objErrorLog.WriteLine("OS: " & strOSName)
            objErrorLog.WriteLine("Service Pack: " & strOSSP)
            objErrorLog.WriteLine("Language: " & strOSLanguage)
            objErrorLog.WriteLine("-----------------------------------------------------------------------------------------------------------")
        Else

            ' Failed getting the operating system properties. Write the limited information
            objErrorLog.WriteLine("System Information:")
            ' This is the fallback when WMI fails. Environment.OSVersion stands in for name and
            ' service pack, and no language line is written.
            objErrorLog.WriteLine("Server Name: " & Environment.MachineName)
            objErrorLog.WriteLine("OS & Service Pack: " & Environment.OSVersion.ToString())
            objErrorLog.WriteLine("-----------------------------------------------------------------------------------------------------------")
        End If

        ' Close the Error Log
        objErrorLog.Close()
    End Sub


    ''' <summary>
    ''' This Function is used to Get the Operating System Properties (Name, Service Pack and Language)
    ''' </summary>
    ''' <param name="strOSName">Operating System Name. Optional</param>
    ''' <param name="strOSServicePack">Operating System Service Pack. Optional</param>
    ''' <param name="strOSLanguage">Operating System Language. Optional</param>
    ''' <returns>True on Success and False on failure</returns>
    ''' <remarks></remarks>
    Public Shared Function GetOperatingSystemProperties(ByRef strOSName As String, ByRef strOSServicePack As String, ByRef strOSLanguage As String) As Boolean
        Dim objWMIObject As Object = Nothing

        Try
            ' Get the WMI Object
            If WMIOpenObject(String.Empty, "\root\cimv2", String.Empty, String.Empty, objWMIObject) Then
                ' WMI Object retrival success. Get the operating system properties
                For Each objCollection In objWMIObject.ExecQuery("Select * from Win32_OperatingSystem")
                    ' If several rows come back, the last one wins. The service pack is rendered
                    ' "major.minor", for example "1.0". OSLanguage is copied as WMI returns it.
                    strOSName = objCollection.Caption & Space(1) & objCollection.Version
                    strOSLanguage = objCollection.OSLanguage
                    strOSServicePack = objCollection.ServicePackMajorVersion & "." & objCollection.ServicePackMinorVersion
                Next objCollection
                ' True is returned even when the query yields no rows, leaving the ByRef strings
                ' unchanged. A failed WMI connection skips this and returns False, the Boolean
                ' default.
                Return True
            End If
        Catch Ex As Exception
            Return False
        Finally
            objWMIObject = Nothing
        End Try
    End Function

    ''' <summary>
    ''' This Function is used to connect to a WMI name space
    ''' </summary>
    ''' <param name="strHostName">computer name</param>
    ''' <param name="strWMINameSpace">wmi name space</param>
    ''' <param name="strUserName">user name</param>
    ''' <param name="strPassword">password</param>
    ''' <param name="objBindedObjectReference">object binding by wmi name space</param>
    ''' <returns>True on Success and False on failure</returns>
    ''' <remarks></remarks>
    Public Shared Function WMIOpenObject(ByVal strHostName As String, ByVal strWMINameSpace As String, _
                                         ByVal strUserName As String, ByVal strPassword As String, ByRef objBindedObjectReference As Object) As Boolean

        ' With Resume Next nothing throws out of this function. Err.Number is the only failure
        ' signal, so it is cleared before each ConnectServer call.
        On Error Resume Next
        Dim blnFunctionReturn As Boolean = True, blnIsReturnValue As Boolean = True
        Dim objWMIlocator As Object

        ' Create the WMI Object
        objWMIlocator = CreateObject("WbemScripting.SWbemLocator")
        If Not (objWMIlocator Is Nothing) Then
            ' Create the binding with the WMI Object
            Err.Clear()
            objBindedObjectReference = objWMIlocator.ConnectServer(strHostName, strWMINameSpace, strUserName, strPassword)
            ' On this one error code, the call is retried against the local machine with no host
            ' and no credentials. Any other non-zero error is kept and makes the result False.
            If Err.Number = -2147217308 Then
                Err.Clear()
                ' Make binding with the WMI namespace only
                objBindedObjectReference = objWMIlocator.ConnectServer(, strWMINameSpace, Nothing, Nothing)
            End If
            If Err.Number <> 0 Then blnIsReturnValue = False
            ' Set the impersonation level.
            If Not objBindedObjectReference Is Nothing Then
                ' The impersonation level is set on whichever connection succeeded, the first call
                ' or the retry.
                objBindedObjectReference.Security_.ImpersonationLevel = 3
            End If
        End If
        Return blnIsReturnValue
    End Function

    ''' <summary>
    ''' Represent Comman Settings Path for the Application 
    ''' </summary>
    ''' <param name="strFileName">FileName as Input argument</param>
    ''' <returns>The Final Path</returns>
    ''' <remarks></remarks>
    Public Shared Function ApplicationSettingsPath(ByRef strFileName As String) As String

        ' If CurrentPathofAppData returns "", Path.Combine yields the bare file name. That name
        ' then resolves against the process's current directory.
        Dim strFinalPath As String
        Dim strProductPath As String = String.Empty

        ' Make use of the Common Application Data folder. 
        strProductPath = CurrentPathofAppData(XML_SETTINGS_FOLDER_NAME)

        ' Try get the "Configuration Settings" Folder Path and concatinate with file name
        strFinalPath = System.IO.Path.Combine(strProductPath, strFileName)

        ' Return the final path
        Return strFinalPath

    End Function

    ' Get the data path stored in the installer state file
    Public Shared Function RetrieveDataFromInstallState(ByVal propertyName As String) As String
        ' Function used to retrieve the data from installstate file
        ' propertyName - name Product Installation Directors
        Dim strReturnMessage As String
        Dim strDestinationPath As String = String.Empty
        Dim strInstallStateFullPath As String

        Try
            'some initializations
            strReturnMessage = String.Empty
            ' This default path is used unless the installer state supplies the property. It is
            ' built from COMPANY_SHORT_NAME, APPDATA_FOLDER and APPDATA_FOLDER_VERSION under
            ' common application data, for example "...\<company>\ARKAD\9.x".
            strDestinationPath = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _
                                                      COMPANY_SHORT_NAME, APPDATA_FOLDER, APPDATA_FOLDER_VERSION) 'Setting default value

            'get the installstate file path
            strInstallStateFullPath = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "ARKADInstaller.InstallState")

            If System.IO.File.Exists(strInstallStateFullPath) Then

                Dim objFileStream As IO.Stream = Nothing
                Dim blnValueRetrived As Boolean = False
                Dim objFormatter As SoapFormatter
                Dim objHashTable As Hashtable

                Try
                    'the installstate file exists. so we will open it and read the required data
                    objFileStream = New IO.FileStream(strInstallStateFullPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
                    objFormatter = New SoapFormatter()
                    objHashTable = DirectCast(objFormatter.Deserialize(objFileStream), Hashtable)

                    If Not objHashTable Is Nothing And objHashTable.ContainsKey("_reserved_nestedSavedStates") Then
                        ' The installer state keeps nested saved states as an array of
                        ' dictionaries. The first dictionary that contains the property wins, and
                        ' later ones are not read.
                        Dim objDictionaryCollection As IDictionary() = DirectCast(objHashTable("_reserved_nestedSavedStates"), IDictionary())

                        If Not objDictionaryCollection Is Nothing Then
                            'get each dictionary object
                            For Each objDictionary As IDictionary In objDictionaryCollection
                                'check whether the value what we are searching contains in this dictionary
                                If objDictionary.Contains(propertyName) Then
                                    'value found. so we get it and break the loop

                                    strDestinationPath = objDictionary(propertyName).ToString()
                                    blnValueRetrived = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    'we could not retrieve the data from installstate file
                    'so we will set the erro message 
                    If Not blnValueRetrived Then
                        strReturnMessage = String.Format("The INSTALLSTATE file '{0}' does not contain '{1}' information.", strInstallStateFullPath, propertyName)
                    End If

                    ' Exit Try skips the Catch and jumps to the Return below. That returns either
                    ' the value found or the default set at the top.
                    Exit Try
                Catch ex As Exception
                    'some exception occured
                    'so store tha message and set the default path

                    strReturnMessage = ex.Message

                    'setting default value
                    strDestinationPath = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _
                                                            COMPANY_SHORT_NAME, APPDATA_FOLDER, APPDATA_FOLDER_VERSION)
                Finally
                    ' clean up section
                    If Not objFileStream Is Nothing Then
                        objFileStream.Close()
                        objFileStream = Nothing
                    End If
                    objFormatter = Nothing
                    objHashTable = Nothing
                End Try

            Else
                'if the installstate file does not exists, we will set default value
                strReturnMessage = String.Format("The INSTALLSTATE file '{0}' is not found in the installation folder.", strInstallStateFullPath)

                'setting default value
                strDestinationPath = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _
                                                        COMPANY_SHORT_NAME, APPDATA_FOLDER, APPDATA_FOLDER_VERSION)
            End If

            'return the path
            Return strDestinationPath
        Catch outEx As Exception
            ' if error takes place then
            ' return error message with default destination path
            strReturnMessage = outEx.Message
            ' Same default as above, with the folder written out literally. It has the same value
            ' as APPDATA_FOLDER.
            strDestinationPath = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), COMPANY_SHORT_NAME, "ARKAD", APPDATA_FOLDER_VERSION)

            Return strDestinationPath

        End Try
    End Function

    ''' <summary>
    ''' gets the path for storing application settings
    ''' </summary>
    ''' <param name="strFileName">filename of which path is needed </param>
    ''' <returns>returns the complete path including filename </returns>
    ''' <remarks></remarks>
    Public Shared Function CurrentPath(ByRef strFileName As String) As String


        ' The data folder comes from the configuration file, or from its fallbacks. Callers must
        ' handle the "" returned when that path is empty.
        Dim strLogPath As String = RetrieveDataFromConfiguration()

        'if string emtpy than something  terrible went wrong 
        If String.IsNullOrEmpty(strLogPath) Then
            WriteToLog(c_strModuleName, "CurrentPath", "Configuration state file returning empty path")
            Return ""

        Else
            'else get the final combined path for data .
            Return IO.Path.Combine(strLogPath, strFileName)
        End If
    End Function

    ''' <summary>
    ''' Represent Comman Settings Path for the Application 
    ''' </summary>
    ''' <param name="strFileName">FileName as Input argument</param>
    ''' <returns>The Final Path</returns>
    ''' <remarks></remarks>
    Public Shared Function CurrentPathofAppData(ByRef strFileName As String) As String

        ' RetrieveDataFromInstallState falls back to a default path on every failure. So this is
        ' empty only when the state file holds an empty "ProgramData" value.
        Dim strLogPath As String = RetrieveDataFromInstallState("ProgramData")

        'if string emtpy than something  terrible went wrong 
        If String.IsNullOrEmpty(strLogPath) Then
            If Not mblnLoggingEmptyAppDataPath Then
                mblnLoggingEmptyAppDataPath = True
                Try
                    WriteToLog(c_strModuleName, "CurrentPath", "Installer state file returning empty path")
                Finally
                    mblnLoggingEmptyAppDataPath = False
                End Try
            End If
            Return ""

        Else
            'else get the final combined path for data .
            Return IO.Path.Combine(strLogPath, strFileName)
        End If
    End Function

    ''' <summary>
    ''' path for reading configuration manage file 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Property ConfigurationFilePath() As String
        Get
            ' An empty cache means the path is not resolved yet. If resolution itself yields an
            ' empty string, it is attempted again on every read.
            If (mstrAppdataConfigurationFilePath = String.Empty) Then
                mstrAppdataConfigurationFilePath = CurrentPathofAppData(CONFIG_FILE)
            End If

            Return mstrAppdataConfigurationFilePath
        End Get
        Set(ByVal value As String)
            ' Setting a path overrides the cached one. Setting String.Empty forces the next read
            ' to resolve it again.
            mstrAppdataConfigurationFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' Function used to get the data path from configuration file
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RetrieveDataFromConfiguration() As String

        Dim strDataPath As String = String.Empty
        Dim strErrorMessage As String = String.Empty

        Try

            'check config file exists 
            If System.IO.File.Exists(ConfigurationFilePath) Then

                ' ProductConfig is read right after this call, so the two must stay in this order.
                ProductConfiguration.ConfigurationManager.Deserialize()

                'check the config file path ends with "ARKAD"
                If ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath.EndsWith("ARKAD", StringComparison.InvariantCultureIgnoreCase) Then
                    strDataPath = ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath
                    Exit Try
                Else
                    strDataPath = System.IO.Path.Combine(ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath, "ARKAD")
                    Exit Try
                End If
            Else
                'if config file does not exists then set value from SHGetFolderPath with 46 as optput value
                Dim strBuilder As New System.Text.StringBuilder(300)
                Dim CSIDL_COMMON_APPDATA As Int32 = 46

                ' CSIDL_COMMON_APPDATA asks for the all-users application data folder. This is
                ' used only when the configuration file is absent.
                SHGetFolderPath(IntPtr.Zero, CSIDL_COMMON_APPDATA, IntPtr.Zero, 0, strBuilder)

                strDataPath = System.IO.Path.Combine(strBuilder.ToString, "ARKAD")
            End If
        Catch outEx As Exception
            'some blank exception then set default value
            strErrorMessage = outEx.Message
            ' This fallback differs from the other defaults. It uses the user's Documents folder
            ' plus "ARKAD 9.x", not the common application data folder.
            strDataPath = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal), "ARKAD" & Space(1) & APPDATA_FOLDER_VERSION)

        End Try

        Return strDataPath

    End Function

#Region "Database Operations"
    ''' <summary>
    ''' Function to access the OLE DB ,
    ''' to get the all the table as list from the particular database specifed by path 
    ''' </summary>
    ''' <param name="strDBPath">the database path that you wanted to query on</param>
    ''' <returns> returns the  Table name as list object 
    ''' </returns>
    ''' <remarks></remarks>
    Public Function GetTablesFromDataBase(ByVal strDBPath As String) As List(Of String)

        Dim objOleDbconn As OleDb.OleDbConnection = Nothing
        Dim ListToReturn As List(Of String) = Nothing
        Try

            'this block of statement check we have connection to get table .
            'if have than get all the table in the db
            If DirectoryHelpers.OpenOLEDBConnection(objOleDbconn, strDBPath) Then
                'getting the tables of the database
                Dim dtData As DataTable = objOleDbconn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, _
                                                                           New Object() {Nothing, _
                                                                                         Nothing, _
                                                                                         Nothing, _
                                                                                         "TABLE"})
                ' The schema rows are already in dtData, so the connection can close before they
                ' are walked.
                DirectoryHelpers.CloseOLEDBConnection(objOleDbconn)

                ' The fourth restriction, "TABLE", limits the schema to user tables. Views and
                ' system tables are not listed.
                If dtData IsNot Nothing Then
                    ListToReturn = New List(Of String)

                    For Each drTable As DataRow In dtData.Rows
                        ListToReturn.Add(CStr(drTable("TABLE_NAME")))
                    Next

                End If
            End If

            ' checking the data base contains atleast one table if yes than
            ' return the list else return nothing
            If ListToReturn IsNot Nothing AndAlso ListToReturn.Count > 0 Then
                ' Only a non-empty list is returned. No tables, a failed open or an exception all
                ' give Nothing, never an empty list.
                Return ListToReturn
            End If

        Catch ex As Exception
            WriteToLog(c_strModuleName, "GetTablesFromDataBase", ex.Message)
            Return Nothing
        Finally
            ' Return has already taken the list reference, so clearing the local here does not
            ' affect what the caller gets.
            ListToReturn = Nothing
            If objOleDbconn IsNot Nothing Then
                DirectoryHelpers.CloseOLEDBConnection(objOleDbconn)
            End If
        End Try
    End Function

    ''' <summary>
    ''' This function called to check whether the table exists 
    ''' </summary>
    ''' <param name="strDBName">database path</param>
    ''' <param name="strTableName">table name</param>
    ''' <returns>true if table exists / else false</returns>
    ''' <remarks></remarks>
    Public Shared Function TableExists(ByVal strDBName As String, ByVal strTableName As String) As Boolean


        Dim objAdoxCatalog As Object
        Dim objAdoxTable As Object
        Dim objConn As Object = Nothing
        Dim blnTableExists As Boolean = False

        ' An empty database name returns False without connecting.
        If Len(strDBName) <> 0 Then
            If DirectoryHelpers.OpenConnection(objConn, strDBName) Then
                objAdoxCatalog = CreateObject("ADOX.Catalog")
                objAdoxTable = CreateObject("ADOX.Table")
                objAdoxCatalog.ActiveConnection = objConn

                'Look for the table
                For Each objAdoxTable In objAdoxCatalog.Tables
                    ' Only ADOX entries of type "table" count, and names compare
                    ' case-insensitively. The loop keeps going after a match.
                    If LCase(objAdoxTable.Type) = "table" Then
                        If LCase(objAdoxTable.Name) = LCase(strTableName) Then
                            blnTableExists = True
                        End If
                    End If
                Next
                DirectoryHelpers.CloseConnection(objConn)
            End If
            objAdoxTable = Nothing
            objAdoxCatalog = Nothing
            objConn = Nothing
        End If

        Return blnTableExists
    End Function

    Public Shared Sub CreateDB(ByVal Path As String)

        If DirectoryHelpers.CreateMDB(Path) = False Then
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' This sub checks if a database name already exists
    ''' </summary>
    ''' <param name="strDBName">databse name </param>
    ''' <returns>True if database exists; False otherwise</returns>
    ''' <remarks></remarks>
    Public Shared Function CheckDBName(ByVal strDBName As String) As Boolean

        Dim blnDataBaseName As Boolean = False

        Try
            ' Dir returns "" when nothing matches. Hidden, system and read-only files also count
            ' as existing. Dir accepts wildcards, so a pattern is True when any file matches.
            If (Len(Trim(Dir(strDBName, vbHidden Or vbSystem Or vbReadOnly)))) = 0 Then
                blnDataBaseName = False
                Exit Try
            Else
                blnDataBaseName = True
            End If
        Catch ex As Exception
            blnDataBaseName = False
        Finally
            CheckDBName = blnDataBaseName
        End Try
    End Function
#End Region

#Region "Data Operations"

    ' This sub gets start-up settings from XML
    Public Shared Function GetDataFromXML(ByVal XMLFilePath As String, ByRef dtStartUpTable As DataTable, ByVal strTableName As String) As Boolean

        Dim dsStartUpData As DataSet = Nothing
        Dim dtStartUpInfo As DataTable = Nothing

        Try
            If Not System.IO.File.Exists(XMLFilePath) Then
                Return False
            Else
                dsStartUpData = New DataSet
                dsStartUpData.ReadXml(XMLFilePath)
                dtStartUpInfo = dsStartUpData.Tables(strTableName)
                dsStartUpData.Dispose()
                dsStartUpData = Nothing

                ' A missing file, a missing table or a table with no rows all return False.
                ' dtStartUpTable is assigned only when True is returned.
                If dtStartUpInfo IsNot Nothing AndAlso dtStartUpInfo.Rows.Count > 0 Then
                    dtStartUpTable = dtStartUpInfo
                    dtStartUpInfo.Dispose()
                    dtStartUpInfo = Nothing
                    Return True
                End If
            End If
        Catch ex As Exception
            WriteToLog(c_strModuleName, "GetStartUpSettingsFromXML", ex.Message)
            Return False
        Finally
            If dsStartUpData IsNot Nothing Then
                dsStartUpData.Dispose()
                dsStartUpData = Nothing
            End If
            If dtStartUpInfo IsNot Nothing Then
                dtStartUpInfo.Dispose()
                dtStartUpInfo = Nothing
            End If
        End Try

    End Function


#End Region

#Region "Need To be sorted"

    'function added to get  collection in desired collection Array or GenericList
    Public Shared Function GetDesiredCollection(ByVal collection As Object, ByVal collectionType As CollectionTypeEnum) As Object
        Dim objRetCollection As Object = Nothing
        Try
            ' A Nothing collection, or CollectionTypeEnum.None, gives Nothing.
            If collection IsNot Nothing Then
                Select Case collectionType
                    Case CollectionTypeEnum.Array
                        ' ToArray is late-bound, so the object must expose it, as List(Of T) does.
                        ' Otherwise the call throws and Nothing is returned.
                        objRetCollection = collection.toArray()
                    Case Common.CollectionTypeEnum.GenericList
                        ' The input must be an array of a reference type. Array covariance lets
                        ' String() pass, while an Integer() array fails the cast and yields
                        ' Nothing.
                        Dim objCollectionList As Object() = DirectCast(collection, Object())
                        objRetCollection = New List(Of Object)(objCollectionList)
                End Select
                Return objRetCollection
            End If
        Catch ex As Exception
            WriteToLog(c_strModuleName, "ConvertToDesiredCollection", ex.Message)
            Return Nothing
        End Try
        Return Nothing
    End Function
    'function added to map ARKAD UI object to LDAP Display Name constant
    Public Shared Function GetLDAPDisplayNameForARKADObjectDisplayName(ByVal strARKADDisplayName As String) As String
        Dim strLDAPClassName As String = String.Empty

        ' Matching is case-insensitive and accepts both the plural UI names and the singular
        ' object names. Unknown names give String.Empty, not Nothing.
        Select Case LCase(strARKADDisplayName)
            Case LCase("Domain")
                Return LDAP_DISPLAY_NAME_DOMAIN

            Case LCase("Sites"), LCase("Site")
                Return LDAP_DISPLAY_NAME_SITE

            Case LCase("Organizational Units"), LCase("OrganizationalUnit")
                Return LDAP_DISPLAY_NAME_ORGANIZATIONAL_UNIT

            Case LCase("Computer Accounts"), LCase("ComputerAccount")
                Return LDAP_DISPLAY_NAME_COMPUTER

            Case LCase("Users"), LCase(USER_OBJECT)
                Return LDAP_DISPLAY_NAME_USER

            Case LCase("Groups"), LCase(GROUP_OBJECT)
                Return LDAP_DISPLAY_NAME_GROUP

            Case LCase("Contacts"), LCase(CONTACT_OBJECT)
                Return LDAP_DISPLAY_NAME_CONTACT

            Case LCase("Foreign Security Principals"), LCase("ForeignSecurityPrincipal")
                Return LDAP_DISPLAY_NAME_FOREIGN_SECURITY_PRINCIPALS
        End Select

        Return String.Empty

    End Function


    Public Shared Function ExecuteSQLCommand(ByVal strDBName As String, ByVal strQuery As String, ByRef blnAsynExecute As Boolean) As Boolean
        On Error GoTo ErrInExecuteSQLCommand

        Dim objConn As Object = Nothing
        Dim objError As Object ' This variable will store the error returned by ADO
        Dim blnExecuted As Boolean = False
        Dim objReturnValue As Boolean

        ' A blank or whitespace-only database name returns False without opening a connection.
        If DirectoryHelpers.ISEmpty(Trim(strDBName)) Then

            GoTo ExitFromExecuteSQlCommand

        End If
        If DirectoryHelpers.OpenConnection(objConn, strDBName) Then

            ' In the synchronous path, a failing execute raises a run-time error and jumps to the
            ' handler. No records are requested in either path.
            If (Not blnAsynExecute) Then
                objConn.execute(strQuery, , ActiveDirectoryConstants.AdoExecuteOptions.adExecuteNoRecords)
                blnExecuted = True
            Else
                ' In the asynchronous path, execute returns at once. The wait loop below is the
                ' only thing that holds the function until the query finishes.
                objConn.execute(strQuery, , ActiveDirectoryConstants.AdoExecuteOptions.adAsyncExecute Or ActiveDirectoryConstants.AdoExecuteOptions.adExecuteNoRecords)

                ' The loop runs only while State equals exactly open plus executing. Any other
                ' value, closed included, ends it. DoEvents runs only when GetInputState reports
                ' pending input, so UI handlers can fire mid-query and re-enter the caller.
                ' Callers must tolerate that re-entry.
                While objConn.State = (ActiveDirectoryConstants.AdoStateFlags.adStateOpen Or ActiveDirectoryConstants.AdoStateFlags.adStateExecuting)
                    If ActiveDirectoryConstants.GetInputState() <> 0 Then
                        System.Windows.Forms.Application.DoEvents()
                    End If
                End While
                ' Only the asynchronous path reads the connection's Errors collection. Each entry
                ' is logged with its own number, and any entry at all makes the result False.
                If objConn.Errors.Count > 0 Then
                    For Each objError In objConn.Errors

                        WriteToLog(c_strModuleName, "ExecuteSQLCommand", objError.Description, objError.Number)
                    Next objError
                    blnExecuted = False
                Else
                    blnExecuted = True
                End If
            End If
        End If

ExitFromExecuteSQlCommand:
        objReturnValue = blnExecuted
        If Not objConn Is Nothing Then DirectoryHelpers.CloseConnection(objConn)

        Return objReturnValue

ErrInExecuteSQLCommand:
        ' The error comes first, then the query text, so the failing statement can be read
        ' straight from the log.
        WriteToLog(c_strModuleName, "ExecuteSQLCommand", Err.Description, Err.Number)
        WriteToLog(c_strModuleName, "ExecuteSQLCommand", strQuery, 0)

        blnExecuted = False
        ' Resuming at the exit label closes the connection on the error path too. The function
        ' then returns False.
        Resume ExitFromExecuteSQlCommand
    End Function


    'Added Function to Get the Directory Object Enumeration Value in String Format
    Public Shared Function ParseDirectoryObjectEnum(ByVal Representation As DirectoryObjectRepresentation) As String
        Select Case Representation
            Case DirectoryObjectRepresentation.Name
                Return "name"
            Case DirectoryObjectRepresentation.DistinguishedName
                Return "distinguishedName"
            Case DirectoryObjectRepresentation.GUID
                Return "objectGUID"
            Case DirectoryObjectRepresentation.SID
                Return "objectSid"
            ' None maps to "name" just as Name does. Numeric values outside the enum give Nothing.
            Case DirectoryObjectRepresentation.None
                Return "name"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Poplulate the object collcetion - attributesCollection dictionary
    ''' For Account search filter attributes 
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SetAttributesListForAccountsSearch()
        ' Populate the object collection for Object details related attributes
        'Object Details
        attributesCollection("[Object Name]") = New String() {"[Object Name]", 1, "GE"}
        'Account Name
        attributesCollection("[Account Name]") = New String() {"[Account Name]", 1, "GE"}
        'Display Name
        attributesCollection("[Display Name]") = New String() {"[Display Name]", 1, "GE"}
        'Description        
        attributesCollection("[Description]") = New String() {"[Description]", 1, "GE"}
        'Email Address
        attributesCollection("[Email Address]") = New String() {"[Email Address]", 1, "U"}
        'Personal Info
        'Employee Id
        attributesCollection("[Employee Id]") = New String() {"[Employee Id]", 1, "U"}
        'Last name
        attributesCollection("[Surname]") = New String() {"[Surname]", 1, "U"}
        'Middle Initial
        attributesCollection("[Middle Name]") = New String() {"[Middle Name]", 1, "U"}
        'First Name
        attributesCollection("[First Name]") = New String() {"[First Name]", 1, "U"}
        'Telephone Number
        attributesCollection("[Telephone Number]") = New String() {"[Telephone Number]", 1, "U"}
        'Env Section
        'Home Directory
        attributesCollection("[Home Directory]") = New String() {"[Home Directory]", 1, "U"}
        'Home Drive
        attributesCollection("[Home Drive]") = New String() {"[Home Drive]", 1, "U"}
        'Script path
        attributesCollection("[Script Path]") = New String() {"[Script Path]", 1, "U"}
        'Account Flags
        'Password Never Expires
        attributesCollection("[Password Never Expires]") = New String() {"[Password Never Expires]", 4, "U"}
        'Password  Not Required
        attributesCollection("[Password Not Required]") = New String() {"[Password Not Required]", 4, "U"}
        'Delegation Permitted
        attributesCollection("[Delegation Permitted]") = New String() {"[Delegation Permitted]", 4, "U"}
        'Allow Reversible Password Encryption
        attributesCollection("[Allow Reversible Password Encryption]") = New String() {"[Allow Reversible Password Encryption]", 4, "U"}
        'Smartcard Logon Required
        attributesCollection("[Smartcard Logon Required]") = New String() {"[Smartcard Logon Required]", 4, "U"}
        'Account Status
        'UPN
        attributesCollection("[User Principal Name]") = New String() {"[User Principal Name]", 1, "A"}
        'Enabled
        attributesCollection("[Enabled]") = New String() {"[Enabled]", 4, "A"}
        'Bad Logon Count
        attributesCollection("[Bad Logon Count]") = New String() {"[Bad Logon Count]", 2, "A"}
        'Account Expiration Date
        attributesCollection("[Account Expiration Date]") = New String() {"[Account Expiration Date]", 3, "A"}
        'Last Bad Log on
        attributesCollection("[Last Bad Logon]") = New String() {"[Last Bad Logon]", 3, "A"}
        'Last Password Set Time 
        attributesCollection("[Last Password Set Time]") = New String() {"[Last Password Set Time]", 3, "A"}
        'Account Lockout Time
        attributesCollection("[Account Lockout Time]") = New String() {"[Account Lockout Time]", 3, "A"}
        ' Populate the object collcetion for Group related attributes
        'Is Security Group
        attributesCollection("[Is Security Group]") = New String() {"[Is Security Group]", 4, "G"}
        'Group Scope
        attributesCollection("[Group Scope]") = New String() {"[Group Scope]", 2, "G"}

    End Sub

#End Region

#Region "Types"

    Friend Interface IStartUpTableCreator
        Sub CreateStartUpTables(ByVal OleDBConnection As Object)
    End Interface

    Public Enum AccessControlType As Integer
        Allow = 1
        Deny = 2
    End Enum

    Public Enum AccountType As Integer
        Computer = 1
        User = 2
        Group = 3
    End Enum

    Public Enum AccountsSelectionEnum As Integer
        AllAccounts = 1
        SpecificAccounts = 2
        BuiltinSecurityPrincipals = 3
    End Enum

    ''' <summary>
    ''' The values are distinct powers of two, so statuses can be OR-combined. None (0) means no
    ''' flag is set.
    ''' </summary>
    Public Enum AccountsStatus As Integer
        None = 0
        Disabled = 1
        Inactive = 2
        Expired = 4
        Unknown = 8
        Active = 16
    End Enum

    ''' <summary>
    ''' The second element of each attributesCollection entry holds one of these values as text: 1
    ''' string, 2 numeric, 3 date, 4 boolean. Renumbering would change what those entries mean.
    ''' </summary>
    Public Enum AttributeTypeEnum As Integer
        StringField = 1
        NumericField = 2
        DateField = 3
        BolleanField = 4
    End Enum

    Public Enum BothCase As Integer
        Present = 100
        Absent = 101
    End Enum

    Public Enum CloseReason As Integer
        PlannedClosing = -1
        ClosedByUser = 1
        UnusualClosing = 2
    End Enum

    Public Enum CollectionTypeEnum As Integer
        None = 0
        Array = 1
        GenericList = 2
    End Enum

    Public Enum CreateDelete As Integer
        Create = 3
        Delete = 4
    End Enum

    Public Enum DCEnumerationLocation As Integer
        DefaultNamingContext = 0
        PartitionsContainer = 1
    End Enum

    Public Enum DirectoryBindEnum As Integer
        DirectoryServices = 0
        Context = 1
    End Enum

    ''' <summary>
    ''' ParseDirectoryObjectEnum turns these into attribute names. Name and None both map to "name".
    ''' </summary>
    Public Enum DirectoryObjectRepresentation As Integer
        None = 0
        Name = 1
        GUID = 2
        SID = 3
        DistinguishedName = 4
    End Enum

    Public Enum DurationEnum As Integer
        None = 0
        Milliseconds = 1
        Seconds = 2
        Minutes = 3
        Hours = 4
        Days = 5
        Weeks = 6
        Months = 7
        Years = 8
    End Enum

    Public Interface IBuiltInPowerSearchMGR
        ReadOnly Property BuiltinPowerSearchReports() As Dictionary(Of String, String)
        Function CheckDB() As Boolean
        Function GetReportDetails(ByVal ReportID As String) As PowerSearchSettings
    End Interface

    Public Interface IConnectionProperies
        Property UserName() As String
        Property PassWord() As String
        Property DCName() As String
        Property DomainName() As String
        Property DataBasePath() As String
        Property ReportName() As String
    End Interface

    Public Interface IPowerSearchAccountsSelection
        Property AccountsFilter() As Integer
        Property AccountSelectionType() As Common.AccountsSelectionEnum
        Property IncludeGroupMembership() As Boolean
        Property ExcludeBuiltinSecurityPrincipals() As Boolean
        Property InactiveAccountDuration() As Integer
        Property InactiveAccountDenomination() As Common.DurationEnum
    End Interface

    Public Interface IPowerSearchWizardEdit
        Sub FillView()
    End Interface

    Public Interface ISchemaAttributeRelatedReport
        Default ReadOnly Property GetSchemaAttributesStatus(ByVal strDataBasePath As String, ByVal strReportID As String, ByVal strDomainName As String, ByVal strHostName As String) As String
        Function CollectSchemaAttributes(ByVal strDCName As String, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassWord As String, ByVal strObjectClassName As String, ByVal strReportID As String, ByVal strDBPath As String, Optional ByVal blnRefreshData As Boolean = False, Optional ByVal blnSchedule As Boolean = False) As Boolean
    End Interface

    Public Enum LicenseTypeEnum As Integer
        LicenseTypeUnknown = -1
        LicenseTypeStandard = 0
        LicenseTypeAdvanced = 1
    End Enum

    Public Delegate Sub OnEnableCancelButton(ByVal blnEnable As Boolean)
    Public Delegate Sub OnProcessCompleted()
    Public Delegate Sub OnProcessStatusUpdate(ByVal strOverallDescription As String, ByVal strCurrentDescription As String, ByVal iProcessedItems As Integer)

    Public Enum PermissionAssignmentEnum As Integer
        Inherited = -1
        Explicit = 0
        Both = 1
    End Enum

    Public Enum ReadWrite As Integer
        Read = 1
        Write = 2
    End Enum

    Public Enum ReportFieldTypeEnum As Integer
        FieldTypeUnknown = -1
        FieldTypeText = 0
        FieldTypeBoolean = 1
        FieldTypeNumeric = 2
        FieldTypeDate = 3
        FieldTypeEqualsOrNotEqualsType = 4
        FieldTypeMemo = 5
    End Enum

    Public Enum ReportTypeEnum As Integer
        ReportTypeUnknown = -1
        ReportTypeObjectReport = 0
        ReportTypeInsightReport = 1
        ReportTypeObjectBasedCustomReport = 2
        ReportTypeObjectBasedForestReport = 3
        ReportTypeObjectBasedPermissionsReport = 4
        ReportTypeObjectBasedBuiltinReport = 5
        ReportTypeObjectBasedADSummary = 6
        ReportTypeObjectQuickReports = 7
        ReportTypeObjectBasedCustomQuery = 8
        ReportTypePowerSearch = 9
        ReportTypeCustomLDAPQueries = 10
        ReportTypeAccountSearch = 11
        ReportTypeTerminalServicesReport = 12
        ReportTypeAzureUsers = 13
        ReportTypeAzureGroups = 14
        ReportTypeAzureContacts = 15
        ReportTypeAzureDomain = 16
        ReportTypeAzureRoles = 17
        ReportTypeAzureTenantInformation = 18
        ReportTypeAzureAuditLog = 19
        NonReport = 20
        ''' <summary>Kinds of insight report items, read as bit flags by the report managers.</summary>
        ReportTypeInsight = 1
        ReportTypeUserDefined = 2
    End Enum

    Public Enum StatusUpdaterTypeEnum As Integer
        ShowProgressBarWithPercentage = 0
        ShowNormalWithPercantage = 1
        ShowMarqueeOnly = 2
    End Enum

    Public Delegate Sub TotalCount(ByVal iTotalCount As Integer)

    Public Enum Triad As Integer
        Yes = 0
        No = 1
        Undetermined = 2
    End Enum

    Public Enum WizardEditModeEnum As Integer
        ModeCreate = 0
        ModeEdit = 1
        ModeNormal = -1
    End Enum

    Public Enum enumSourceControl As Integer
        SourceControlTreeView = 0
        SourceControlGrid = 1
    End Enum

#End Region

End Class

End Namespace
