' Collects the shared vocabulary of the directory code in one Friend module. It holds LDAP filter
' strings, schema-class and property-set GUIDs, Win32 Declare entry points, and bit-flag constants
' for delegation, trusts, FSMO roles and Insight initialization. It also holds report and tab
' display strings, database file and field names, and enums that copy ADSI, ADO and GPMC numeric
' values. Module members are promoted to the ActiveDirectory namespace, so code there uses them
' unqualified, and the Friend modifier keeps everything, nested enums and interfaces included,
' inside the assembly. Besides constants it holds a few writable Public fields that act as state
' shared by every caller, plus two interfaces for account-status checks and security-principal
' lists.
Imports ARKADCollectionCOM.Support.Common

Namespace ActiveDirectory

    Friend Module ActiveDirectoryConstants

#Region "LDAP Filters"

        ''' <summary>
        ''' Each LDAP_FILTER_ value is a complete parenthesized filter expression that can be passed
        ''' as-is or nested inside an (&amp;...) or (|...) clause; attribute names and values in
        ''' LDAP filters are matched case-insensitively, so the mixed casing of objectCategory and
        ''' objectclass across these lines makes no difference.
        ''' </summary>
        Public Const LDAP_FILTER_OU As String = "(objectCategory=organizationalUnit)"
        Public Const LDAP_FILTER_COMPUTER As String = "(objectCategory=Computer)"
        ''' <summary>
        ''' Both clauses are needed. objectClass=user alone also matches computer objects, whose
        ''' class derives from user, and objectCategory=person alone also matches contacts. The AND
        ''' keeps user accounts, and inetOrgPerson objects also pass because they satisfy both
        ''' clauses.
        ''' </summary>
        Public Const LDAP_FILTER_USER As String = "(&(objectCategory=person)(objectClass=user))"
        Public Const LDAP_FILTER_GROUP As String = "(objectCategory=group)"
        ''' <summary>
        ''' Shares objectCategory=person with the user filter; only the objectClass=contact clause
        ''' separates contacts from user accounts.
        ''' </summary>
        Public Const LDAP_FILTER_CONTACT As String = "(&(objectCategory=person)(objectClass=contact))"
        Public Const LDAP_FILTER_PASSWORD_SETTINGS_OBJECT As String = "(objectClass=msDS-PasswordSettings)"
        ''' <summary>
        ''' The OID 1.2.840.113556.1.4.803 is the LDAP bitwise-AND matching rule, so an object
        ''' matches only when every bit of 532480 is set in userAccountControl. 532480 is
        ''' &amp;H82000, the sum of ADS_UF_SERVER_TRUST_ACCOUNT (&amp;H2000 = 8192) and
        ''' ADS_UF_TRUSTED_FOR_DELEGATION (&amp;H80000 = 524288) from UserAccountFlags below. A
        ''' computer lacking either bit is excluded.
        ''' </summary>
        Public Const LDAP_FILTER_DOMAIN_CONTROLLER As String = "(&(objectclass=computer)(useraccountcontrol:1.2.840.113556.1.4.803:=532480))"
        Public Const LDAP_FILTER_DOMAIN As String = "(objectclass=domain)"
        Public Const LDAP_FILTER_CONTAINER As String = "(objectclass=container)"
        ''' <summary>
        ''' Unlike the LDAP_FILTER_ constants, these are bare class names with no attribute name or
        ''' parentheses, so they cannot be used where a filter expression is expected without being
        ''' wrapped first.
        ''' </summary>
        Public Const CLASS_FILTER_ORGANIZARIONAL_UNIT As String = "organizationalUnit"
        Public Const CLASS_FILTER_SITE As String = "Site"

#End Region

#Region "Common Declarations"

        ''' <summary>
        ''' Both overloads bind to the ANSI entry point FormatMessageA and differ only in the type
        ''' of lpSource, String or Long; the compiler picks one from the argument type at each call.
        ''' A Declare without an Ansi or Unicode modifier marshals strings as ANSI, which matches
        ''' the A entry point.
        ''' </summary>
        Public Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByRef lpSource As String, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As Integer) As Integer
        Public Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByRef lpSource As Long, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As Integer) As Integer
        ''' <summary>
        ''' These four are writable Public fields, not Const, initialized from AccessRights, so any
        ''' code in the assembly can reassign them and every later reader sees the new value. Their
        ''' starting values are distinct bits, &amp;H1, &amp;H2, &amp;H10 and &amp;H100;
        ''' read-all-properties Or all-extended-rights gives &amp;H110.
        ''' </summary>
        Public CREATE_ALL_CHILD_OBJECTS_PERMISSION As AccessRights = AccessRights.ADS_RIGHT_DS_CREATE_CHILD
        Public DELETE_ALL_CHILD_OBJECTS_PERMISSION As AccessRights = AccessRights.ADS_RIGHT_DS_DELETE_CHILD
        Public Read_All_Properties As AccessRights = AccessRights.ADS_RIGHT_DS_READ_PROP
        Public All_Extended_Rights As AccessRights = AccessRights.ADS_RIGHT_DS_CONTROL_ACCESS

        ' Global constants 
        Public Const FORMAT_MESSAGE_ALLOCATE_BUFFER As Short = &H100S
        ''' <summary>
        ''' For FormatMessage, &amp;H1000 makes the system message table the source for the message
        ''' id, and &amp;H100 from the line above makes the API allocate the output buffer itself.
        ''' The S suffix types these literals as Short; they widen unchanged when passed to the
        ''' Integer dwFlags parameter.
        ''' </summary>
        Public Const FORMAT_MESSAGE_FROM_SYSTEM As Short = &H1000S
        ''' <summary>
        ''' &amp;H800 is the language id built from primary language 0 in the low ten bits and
        ''' sublanguage 2 shifted left by ten: 2 × 1024 = 2048 = &amp;H800, the system-default
        ''' language.
        ''' </summary>
        Public Const LANG_SYSTEM_DEFAULT As Short = &H800S
        Public Const GPMC_NOTE As String = "However, for generating Security, Auditing and Deleted Objects reports GPMC is not required."
        ''' <summary>
        ''' The two ids tell the directory enumerator and the GPMC enumerator apart; they are 1 and
        ''' 2, so an id of 0 names neither.
        ''' </summary>
        Public Const ENUMERATOR_ID_AD_ENUM_COMPONENT As Short = 1
        Public Const ENUMERATOR_ID_GPMC_COMPONENT As Short = 2
        Public Const DC_FLAG_USE_THIS_DC As Short = 0
        ''' <summary>
        ''' 429 is the Visual Basic run-time error number raised when a COM component cannot be
        ''' created, for example by CreateObject, so comparing Err.Number with it detects a
        ''' component that is missing or not registered.
        ''' </summary>
        Public Const ERROR_COMPONENT_CREATION_FAILED As Short = 429


        ''' <summary>
        ''' Well-known relative identifiers of built-in domain groups: &amp;H201 to &amp;H206 are
        ''' decimal 513 to 518. A group's SID is the domain SID with this RID as its last
        ''' sub-authority, so a domain SID S-1-5-21-a-b-c with &amp;H201 gives S-1-5-21-a-b-c-513.
        ''' </summary>
        Public Const DOMAIN_GROUP_RID_USERS As Integer = &H201
        Public Const DOMAIN_GROUP_RID_GUESTS As Integer = &H202
        Public Const DOMAIN_GROUP_RID_COMPUTERS As Integer = &H203
        Public Const DOMAIN_GROUP_RID_CONTROLLERS As Integer = &H204
        Public Const DOMAIN_GROUP_RID_CERT_ADMINS As Integer = &H205
        Public Const DOMAIN_GROUP_RID_SCHEMA_ADMINS As Integer = &H206
        ''' <summary>
        ''' A Short -1 widens to Integer -1 (&amp;HFFFFFFFF), not to 65535, so it still compares
        ''' equal with an Integer handle holding -1.
        ''' </summary>
        Public Const INVALID_MEMBERINFO_HANDLE_VALUE As Short = -1
        ''' <summary>
        ''' Same value as the ADSI ADS_SECURE_AUTHENTICATION bind flag, which requests authenticated
        ''' binding instead of a simple bind.
        ''' </summary>
        Public Const ADS_SECURE_AUTHENTICATION As Short = &H1

        'For GUID conversions.

        Public Const MAX_GUIDLEN As Integer = 40

        ' Name constants

        Public Const DB_NAME_SETTINGS_DATABASE As String = "ARKADSettings.src"
        ''' <summary>
        ''' These are bare file names with no folder part, so a caller has to join each with a
        ''' directory before opening it. The module-wide gstrAppPath field below is a String that
        ''' starts as Nothing until some code assigns it.
        ''' </summary>
        Public Const DB_NAME_DOMAINS_LIST_DATABASE As String = "ARKADMain.lst"
        Public Const DB_NAME_AD_ENUMERATION_DATABASE As String = "ARKADEnum.ark"
        Public Const DB_NAME_TEMP_SCHEDULE_DATABASE As String = "ARKADTmpScheduleInfo.ark"


        'Global variables
        Public gstrAppPath As String


        ' Report Status Constants

        Public Const REPORT_STATUS_NOT_COLLECTED As String = "Not collected"
        ''' <summary>
        ''' Display texts and one-letter stored codes pair up as Done/D, Canceled/C and Error/E;
        ''' REPORT_STATUS_NOT_COLLECTED has no one-letter counterpart.
        ''' </summary>
        Public Const REPORT_STATUS_COLLECTED As String = "Done"
        Public Const REPORT_STATUS_CANCELED As String = "Canceled"
        Public Const REPORT_STATUS_ERROR As String = "Error"
        Public Const DB_REPORT_STATUS_COLLECTED As String = "D"
        Public Const DB_REPORT_STATUS_CANCELED As String = "C"
        Public Const DB_REPORT_STATUS_ERROR As String = "E"

        ''' <summary>
        ''' Equal to AdoExecuteOptions.adExecuteNoRecords (&amp;H80 = 128) further down. Enum
        ''' members are not promoted into scope, so an unqualified adExecuteNoRecords always means
        ''' this Short constant, and the enum member must be written qualified.
        ''' </summary>
        Public Const adExecuteNoRecords As Short = 128

#End Region

#Region "ActiveDS Constants"

        ' Schema class GUIDs
        Public Const GUID_PASSWORDLASTSET_PROPERTY As String = "{BF967A0A-0DE6-11D0-A285-00AA003049E2}"
        ''' <summary>
        ''' GUIDs in this group and the class list below are written with braces and upper-case hex.
        ''' A plain string comparison against a GUID taken from an ACE or the schema succeeds only
        ''' if that value has been normalized to the same braces and case.
        ''' </summary>
        Public Const GUID_RESET_PASSWORD As String = "{00299570-246D-11D0-A768-00AA006E0529}"

        Public Const GUID_USER_OBJECT As String = "{BF967ABA-0DE6-11D0-A285-00AA003049E2}"
        Public Const GUID_MEMBER_PROPERTY As String = "{BF9679C0-0DE6-11D0-A285-00AA003049E2}"
        Public Const GUID_GPOPTIONS_PROPERTY As String = "{F30E3BBF-9FF0-11D1-B603-0000F80367C1}"
        Public Const GUID_GPLINKS_PROPERTY As String = "{F30E3BBE-9FF0-11D1-B603-0000F80367C1}"
        Public Const GUID_GROUP_OBJECT As String = "{BF967A9C-0DE6-11D0-A285-00AA003049E2}"

        'Constants for GUIDs. Note that GUIDs for schema classes have been sourced from MSDN

        Public Const GUID_INETORGPERSON_OBJECT As String = "{4828CC14-1437-45BC-9B07-AD6F015E5F28}"
        ''' <summary>
        ''' Class GUIDs such as these are the schemaIDGUID values that an object-specific ACE
        ''' carries in its ObjectType or InheritedObjectType field, restricting the entry to one
        ''' object class.
        ''' </summary>
        Public Const GUID_ACCOUNT_OBJECT As String = "{2628A46A-A6AD-4AE0-B854-2B12D9FE6F9E}"
        Public Const GUID_ACS_RESOURCE_LIMITS_OBJECT As String = "{2E899B04-2834-11D3-91D4-0000F87A57D4}"
        Public Const GUID_APPLICATION_VERSION_OBJECT As String = "{DDC790AC-AF4D-442A-8F0F-A1D4CAA7DD92}"
        Public Const GUID_CERTIFICATION_AUTHORITY_OBJECT As String = "{3FDFEE50-47F4-11D1-A9C3-0000F80367C1}"
        Public Const GUID_COMPUTER_OBJECT As String = "{BF967A86-0DE6-11D0-A285-00AA003049E2}"
        Public Const GUID_CONNECTION_POINT_OBJECT As String = "{5CB41ECF-0E4C-11D0-A286-00AA003049E2}"
        Public Const GUID_CONTACT_OBJECT As String = "{5CB41ED0-0E4C-11D0-A286-00AA003049E2}"
        Public Const GUID_DOCUMENT_OBJECT As String = "{39BAD96D-C2D6-4BAF-88AB-7E4207600117}"
        Public Const GUID_DOCUMENT_SERIES_OBJECT As String = "{7A2BE07C-302F-4B96-BC90-0795D66885F8}"
        Public Const GUID_DOMAIN_RELATED_OBJECT As String = "{8BFD2D3D-EFDA-4549-852C-F85E137AEDC6}"
        Public Const GUID_DYNAMIC_OBJECT As String = "{66D51249-3355-4C1F-B24E-81F252ACA23B}"
        Public Const GUID_FRIENDLY_COUNTRY_OBJECT As String = "{C498F152-DC6B-474A-9F52-7CDBA3D7D351}"
        Public Const GUID_GROUP_POLICY_CONTAINER_OBJECT As String = "{F30E3BC2-9FF0-11D1-B603-0000F80367C1}"
        Public Const GUID_GROUP_OF_UNIQUE_NAMES_OBJECT As String = "{0310A911-93A3-4E21-A7A3-55D85AB2C48B}"
        Public Const GUID_INTELLIMIRROR_GROUP_OBJECT As String = "{07383086-91DF-11D1-AEBC-0000F80367C1}"
        Public Const GUID_INTELLIMIRROR_SCP_OBJECT As String = "{07383085-91DF-11D1-AEBC-0000F80367C1}"
        Public Const GUID_MS_COM_PARTITION_OBJECT As String = "{C9010E74-4E58-49F7-8A89-5E3E2340FCF8}"
        Public Const GUID_MS_COM_PARTITION_SET_OBJECT As String = "{250464AB-C417-497A-975A-9E0D459A7CA1}"
        Public Const GUID_MS_DS_APP_CONFIGURATION_OBJECT As String = "{90DF3C3E-1854-4455-A5D7-CAD40D56657A}"
        Public Const GUID_MS_DS_APP_DATA_OBJECT As String = "{9E67D761-E327-4D55-BC95-682F875E2F8E}"
        Public Const GUID_MS_DS_AZ_ADMIN_MANAGER_OBJECT As String = "{CFEE1051-5F28-4BAE-A863-5D0CC18A8ED1}"
        Public Const GUID_MS_DS_AZ_APPLICATION_OBJECT As String = "{DDF8DE9B-CBA5-4E12-842E-28D8B66F75EC}"
        Public Const GUID_MS_DS_AZ_OPERATION_OBJECT As String = "{860ABE37-9A9B-4FA4-B3D2-B8ACE5DF9EC5}"
        Public Const GUID_MS_DS_AZ_ROLE_OBJECT As String = "{8213EAC9-9D55-44DC-925C-E9A52B927644}"
        Public Const GUID_MS_DS_AZ_SCOPE_OBJECT As String = "{4FEAE054-CE55-47BB-860E-5B12063A51DE}"
        Public Const GUID_MS_DS_AZ_TASK_OBJECT As String = "{1ED3A473-9B1B-418A-BFA0-3A37B95A5306}"
        Public Const GUID_MS_DS_QUOTA_CONTAINER_OBJECT As String = "{DA83FC4F-076F-4AEA-B4DC-8F4DAB9B5993}"
        Public Const GUID_MS_DS_QUOTA_CONTROL_OBJECT As String = "{DE91FC26-BD02-4B52-AE26-795999E96FC7}"
        Public Const GUID_MS_IEEE80211_POLICY_OBJECT As String = "{7B9A2D92-B7EB-4382-9772-C3E0F9BAAF94}"
        Public Const GUID_MS_PKI_ENTERPRISE_OLD_OBJECT As String = "{37CFD85C-6719-4AD8-8F9E-8678BA627563}"
        Public Const GUID_MS_PKI_KEY_RECOVERY_AGENT_OBJECT As String = "{26CCF238-A08E-4B86-9A82-A8C9AC7EE5CB}"
        Public Const GUID_MS_PKI_PRIVATE_KEY_RECOVERY_AGENT_OBJECT As String = "{1562A632-44B9-4A7E-A2D3-E426C96A3ACC}"
        Public Const GUID_MS_TAPI_RT_CONFERENCE_OBJECT As String = "{CA7B9735-4B2A-4E49-89C3-99025334DC94}"
        Public Const GUID_MS_TAPI_RT_PERSON_OBJECT As String = "{53EA1CB5-B704-4DF9-818F-5CB4EC86CAC1}"
        Public Const GUID_MS_WMI_INT_RANGE_PARAM_OBJECT As String = "{50CA5D7D-5C8B-4EF3-B9DF-5B66D491E526}"
        Public Const GUID_MS_WMI_INT_SET_PARAM_OBJECT As String = "{292F0D9A-CF76-42B0-841F-B650F331DF62}"
        Public Const GUID_MS_WMI_MERGEABLE_POLICY_TEMPLATE_OBJECT As String = "{07502414-FDCA-4851-B04A-13645B11D226}"
        Public Const GUID_MS_WMI_OBJECT_ENCODING_OBJECT As String = "{55DD81C9-C312-41F9-A84D-C6ADBDF1E8E1}"
        Public Const GUID_MS_WMI_POLICY_TEMPLATE_OBJECT As String = "{E2BC80F1-244A-4D59-ACC6-CA5C4F82E6E1}"
        Public Const GUID_MS_WMI_POLICY_TYPE_OBJECT As String = "{595B2613-4109-4E77-9013-A3BB4EF277C7}"
        Public Const GUID_MS_WMI_RANGE_PARAM_OBJECT As String = "{45FB5A57-5018-4D0F-9056-997C8C9122D9}"
        Public Const GUID_MS_WMI_REAL_RANGE_PARAM_OBJECT As String = "{6AFE8FE2-70BC-4CCE-B166-A96F7359C514}"
        Public Const GUID_MS_WMI_RULE_OBJECT As String = "{3C7E6F83-DD0E-481B-A0C2-74CD96EF2A66}"
        Public Const GUID_MS_WMI_SHADOW_OBJECT As String = "{F1E44BDF-8DD3-4235-9C86-F91F31F5B569}"
        Public Const GUID_MS_WMI_SIMPLE_POLICY_TEMPLATE_OBJECT As String = "{6CC8B2B5-12DF-44F6-8307-E74F5CDEE369}"
        Public Const GUID_MS_WMI_SOM_OBJECT As String = "{AB857078-0142-4406-945B-34C9B6B13372}"
        Public Const GUID_MS_WMI_STRING_SET_PARAM_OBJECT As String = "{0BC579A2-1DA7-4CEA-B699-807F3B9D63A4}"
        Public Const GUID_MS_WMI_UINT_RANGE_PARAM_OBJECT As String = "{D9A799B2-CEF3-48B3-B5AD-FB85F8DD3214}"
        Public Const GUID_MS_WMI_UINT_SET_PARAM_OBJECT As String = "{8F4BEB31-4E19-46F5-932E-5FA03C339B1D}"
        Public Const GUID_MS_WMI_UNKNOWN_RANGE_PARAM_OBJECT As String = "{B82AC26B-C6DB-4098-92C6-49C18A3336E1}"
        Public Const GUID_MS_WMI_WMIGPO_OBJECT As String = "{05630000-3927-4EDE-BF27-CA91F275C26F}"
        Public Const GUID_MS_MQ_CONFIGURATION_OBJECT As String = "{9A0DC344-C100-11D1-BBC5-0080C76670C0}"
        Public Const GUID_MS_MQ_GROUP_OBJECT As String = "{46B27AAC-AAFA-4FFB-B773-E5BF621EE87B}"
        Public Const GUID_MS_MQ_QUEUE_OBJECT As String = "{9A0DC343-C100-11D1-BBC5-0080C76670C0}"
        Public Const GUID_ORGANIZATIONAL_UNIT_OBJECT As String = "{BF967AA5-0DE6-11D0-A285-00AA003049E2}"
        Public Const GUID_PRINT_QUEUE_OBJECT As String = "{BF967AA8-0DE6-11D0-A285-00AA003049E2}"
        Public Const GUID_RFC822_LOCAL_PART_OBJECT As String = "{B93E3A78-CBAE-485E-A07B-5EF4AE505686}"
        Public Const GUID_ROOM_OBJECT As String = "{7860E5D2-C8B0-4CBB-BD45-D9455BEB9206}"
        Public Const GUID_SIMPLE_SECURITY_OBJECT As String = "{5FE69B0B-E146-4F15-B0AB-C1E5D488E094}"
        Public Const GUID_SITE_OBJECT As String = "{BF967AB3-0DE6-11D0-A285-00AA003049E2}"
        Public Const GUID_SITE_LINK_OBJECT As String = "{D50C2CDE-8951-11D1-AEBC-0000F80367C1}"
        Public Const GUID_SITE_LINK_BRIDGE_OBJECT As String = "{D50C2CDF-8951-11D1-AEBC-0000F80367C1}"
        Public Const GUID_SITES_CONTAINER_OBJECT As String = "{7A4117DA-CD67-11D0-AFFF-0000F80367C1}"
        Public Const GUID_SUBNET_OBJECT As String = "{B7B13124-B82E-11D0-AFEE-0000F80367C1}"
        Public Const GUID_SUBNET_CONTAINER_OBJECT As String = "{B7B13125-B82E-11D0-AFEE-0000F80367C1}"
        Public Const GUID_TRUSTED_DOMAIN_OBJECT As String = "{BF967AB8-0DE6-11D0-A285-00AA003049E2}"
        Public Const GUID_VOLUME_OBJECT As String = "{BF967ABB-0DE6-11D0-A285-00AA003049E2}"

        'Constants for Property Sets . Note that GUIDs for Property Sets have been sourced from MSDN

        Public Const PROPERTY_SET_GUID_DNS_HOST_NAME_ATTRIBUTES As String = "72E39547-7B18-11D1-ADEF-00C04FD8D5CD"
        ''' <summary>
        ''' Property-set GUIDs are stored without braces, unlike the class GUIDs above, so code
        ''' matching an ACE ObjectType against both lists must add or strip braces first. An ACE
        ''' granting READ_PROP or WRITE_PROP with a property-set GUID as ObjectType covers every
        ''' attribute in that set.
        ''' </summary>
        Public Const PROPERTY_SET_GUID_DOMAIN_OTHER_PARAMETERS As String = "B8119FD0-04F6-4762-AB7A-4986C76B3F9A"
        Public Const PROPERTY_SET_GUID_DOMAIN_PASSWORD As String = "C7407360-20BF-11D0-A768-00AA006E0529"
        Public Const PROPERTY_SET_GUID_EMAIL_INFORMATION As String = "E45795B2-9455-11D1-AEBD-0000F80367C1"
        Public Const PROPERTY_SET_GUID_GENERAL_INFORMATION As String = "59BA2F42-79A2-11D0-9020-00C04FC2D3CF"
        Public Const PROPERTY_SET_GUID_MEMBERSHIP As String = "BC0AC240-79A9-11D0-9020-00C04FC2D4CF"
        Public Const PROPERTY_SET_GUID_MS_TS_GATEWAYACCESS As String = "CCC2DC7D-A6AD-4A7A-8846-C04E3CC53501"
        Public Const PROPERTY_SET_GUID_PERSONAL_INFORMATION As String = "77B5B886-944A-11D1-AEBD-0000F80367C1"
        Public Const PROPERTY_SET_GUID_PRIVATE_INFORMATION As String = "91E647DE-D96F-4B70-9557-D63FF4F3CCD8"
        Public Const PROPERTY_SET_GUID_PUBLIC_INFORMATION As String = "E48D0154-BCF8-11D1-8702-00C04FB96050"
        Public Const PROPERTY_SET_GUID_RAS_INFORMATION As String = "037088F8-0AE1-11D2-B422-00A0C968F939"
        Public Const PROPERTY_SET_GUID_TERMINAL_SERVER_LICENSE_SERVER As String = "5805BC62-BDC9-4428-A5E2-856A0F4C185E"
        Public Const PROPERTY_SET_GUID_USER_ACCOUNT_RESTRICTIONS As String = "4C164200-20C0-11D0-A768-00AA006E0529"
        Public Const PROPERTY_SET_GUID_USER_LOGON As String = "5F202010-79A5-11D0-9020-00C04FC2D4CF"
        Public Const PROPERTY_SET_GUID_WEB_INFORMATION As String = "E45795B3-9455-11D1-AEBD-0000F80367C1"

#End Region

#Region "API Definitions"

        ''' <summary>
        ''' ANYSIZE_ARRAY, SE_SECURITY_NAME, SE_PRIVILEGE_ENABLED and TOKEN_ADJUST_PRIVILEGES are
        ''' the Win32 values used with AdjustTokenPrivileges. TOKEN_PRIVILEGES declares its
        ''' privilege array with ANYSIZE_ARRAY = 1 element, and the token must be opened with
        ''' TOKEN_ADJUST_PRIVILEGES (&amp;H20) before a privilege can be enabled.
        ''' </summary>
        Public Const ANYSIZE_ARRAY As Short = 1

        ''' <summary>
        ''' SeSecurityPrivilege must be enabled in the caller's token before a SACL can be read or
        ''' written. Without it, requests that include ADS_SECURITY_INFO_SACL or
        ''' ACCESS_SYSTEM_SECURITY fail with access denied.
        ''' </summary>
        Public Const SE_SECURITY_NAME As String = "SeSecurityPrivilege"

        Public Const SE_PRIVILEGE_ENABLED As Short = &H2S

        Public Const TOKEN_ADJUST_PRIVILEGES As Short = &H20S

        ''' <summary>
        ''' Same bit as AccessRights.ADS_RIGHT_ACCESS_SYSTEM_SECURITY below: the access right for
        ''' reading or changing a SACL.
        ''' </summary>
        Public Const ACCESS_SYSTEM_SECURITY As Integer = &H1000000

        ''' <summary>
        ''' 983551 is &amp;HF01FF. Its high part &amp;HF0000 is DELETE + READ_CONTROL + WRITE_DAC +
        ''' WRITE_OWNER (&amp;H10000 + &amp;H20000 + &amp;H40000 + &amp;H80000). Its low part
        ''' &amp;H1FF is the nine DS rights &amp;H1 through &amp;H100 of AccessRights below. It is
        ''' the Or of those thirteen members.
        ''' </summary>
        Public Const FULL_CONTROL_PERMISSION As Integer = 983551
        Public Const READ_PERMISSION As Boolean = True
        Public Const WRITE_PERMISSION As Boolean = True

        ''' <summary>
        ''' Braced like the schema GUIDs. As an extended right, it appears in an ACE as ObjectType
        ''' together with ADS_RIGHT_DS_CONTROL_ACCESS, not with property read or write rights.
        ''' </summary>
        Public Const GUID_APPLY_GROUP_POLICY As String = "{EDACFD8F-FFB3-11D1-B41D-00A0C968F939}"

        ''' <summary>
        ''' StringFromGUID2 writes the braced string form of the GUID into the buffer at lpstrClsId.
        ''' cbMax is the buffer capacity in wide characters. It returns the number of characters
        ''' written, terminator included, or 0 when the buffer is too small. A braced GUID is 38
        ''' characters plus the null, 39, so MAX_GUIDLEN's 40 is enough.
        ''' </summary>
        Public Declare Function StringFromGUID2 Lib "ole32.dll" (ByRef rguid As Object, ByVal lpstrClsId As Integer, ByVal cbMax As Short) As Integer

        ''' <summary>
        ''' cbName and cbReferencedDomainName are in-out. On entry they give the buffer sizes. On
        ''' return they hold the characters written, or the required sizes when the call fails for a
        ''' short buffer, so the caller can retry with larger buffers. peUse receives a SID_NAME_USE
        ''' value, numbered like the SidType enum below.
        ''' </summary>
        Public Declare Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidA" (ByVal lpSystemName As String, ByRef Sid As Long, ByVal name As String, ByRef cbName As Integer, ByVal ReferencedDomainName As String, ByRef cbReferencedDomainName As Integer, ByRef peUse As Short) As Integer

        ''' <summary>
        ''' This overload takes the SID as a Byte() and returns Boolean. It differs from the one
        ''' above in the type of the SID parameter, and that difference is what lets both Declare
        ''' statements share one name.
        ''' </summary>
        Public Declare Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidA" (ByVal systemName As String, ByVal psid As Byte(), ByVal accountName As String, ByRef cbAccount As Integer, ByVal domainName As String, ByRef cbDomainName As Integer, ByRef use As Integer) As Boolean

        ''' <summary>
        ''' GetInputState returns nonzero when mouse or keyboard messages are waiting in the calling
        ''' thread's queue, a cheap check a long loop can make to decide whether to let the UI run.
        ''' </summary>
        Public Declare Function GetInputState Lib "user32" () As Integer

#End Region

#Region "Delegation Control Constants"

        ' Application specific delegation control constants

        Public Const DELEGATION_CONTROL_CREATE_DELETE_USER_OBJECTS As Short = &H1S
        ''' <summary>
        ''' Every delegation constant is a distinct single bit, from &amp;H1 up to &amp;H200000, so
        ''' a set of delegated tasks is the Or of its bits and one task is tested with And.
        ''' Create/delete users (&amp;H1) Or reset user password (&amp;H4) gives 5, and 5 And
        ''' &amp;H4 is nonzero.
        ''' </summary>
        Public Const DELEGATION_CONTROL_USER_READ_WRITE_PWDLASTSET As Short = &H2S
        Public Const DELEGATION_CONTROL_USER_RESET_PASSWORD As Short = &H4S
        Public Const DELEGATION_CONTROL_USER_READ_ALL_PROPERTIES As Short = &H8S

        Public Const DELEGATION_CONTROL_CREATE_DELETE_GROUP_OBJECTS As Short = &H10S
        Public Const DELEGATION_CONTROL_READ_WRITE_MEMBERS As Short = &H20S
        Public Const DELEGATION_CONTROL_READ_WRITE_GPOPTIONS As Short = &H40S
        Public Const DELEGATION_CONTROL_READ_WRITE_GPLINK As Short = &H80S

        Public Const DELEGATION_CONTROL_GENERATE_RESULTANT_SET_OF_POLICY_PLANNING As Short = &H100S
        Public Const DELEGATION_CONTROL_GENERATE_RESULTANT_SET_OF_POLICY_LOGGING As Short = &H200S

        Public Const DELEGATION_CONTROL_CREATE_DELETE_INETORGPERSON_OBJECTS As Short = &H400S
        Public Const DELEGATION_CONTROL_INETORGPERSON_READ_WRITE_PWDLASTSET As Short = &H800S
        Public Const DELEGATION_CONTROL_INETORGPERSON_RESET_PASSWORD As Short = &H1000S
        Public Const DELEGATION_CONTROL_INETORGPERSON_READ_ALL_PROPERTIES As Short = &H2000S

        Public Const DELEGATION_CONTROL_CREATE_COMPUTER_OBJECTS As Short = &H4000S

        ''' <summary>
        ''' From here on the type is Integer, not Short, because &amp;H8000 exceeds the largest
        ''' positive Short (&amp;H7FFF). A mask holding any of these bits must therefore be an
        ''' Integer, and the Short bits above widen into it unchanged.
        ''' </summary>
        Public Const DELEGATION_CONTROL_USER_FULL_CONTROL As Integer = &H8000
        Public Const DELEGATION_CONTROL_GROUP_FULL_CONTROL As Integer = &H10000
        Public Const DELEGATION_CONTROL_INETORGPERSON_FULL_CONTROL As Integer = &H20000
        Public Const DELEGATION_CONTROL_WRITE_INETORGPERSON_PWD_LAST_SET As Integer = &H40000
        Public Const DELEGATION_CONTROL_WRITE_USER_PWD_LAST_SET As Integer = &H80000

        Public Const DELEGATION_CONTROL_CREATE_DELETE_MSWMI_SOM_OBJECTS As Integer = &H100000
        Public Const DELEGATION_CONTROL_MSWMI_SOM_FULL_CONTROL As Integer = &H200000

#End Region

#Region "Report Constants"

        Public Const REPORT_FIELD_LEN As Short = 90
        ''' <summary>
        ''' 100 nanoseconds is 1E-7 seconds, so multiplying a count of 100-nanosecond intervals by
        ''' this gives seconds: 864,000,000,000 intervals × 0.0000001 = 86,400 seconds, which is
        ''' SECONDS_IN_DAY.
        ''' </summary>
        Public Const ONE_HUNDRED_NANOSECOND As Double = 0.0000001
        ''' <summary>
        ''' 86400 = 24 × 3600. It is Integer rather than Short because it exceeds 32767, while the
        ''' hour and minute counts fit in a Short.
        ''' </summary>
        Public Const SECONDS_IN_DAY As Integer = 86400
        Public Const SECONDS_IN_HOUR As Short = 3600
        Public Const SECONDS_IN_MINUTE As Short = 60
        Public Const TIMEQ_FOREVER As Integer = 10675199

        ''' <summary>
        ''' BIDIRECTIONAL 3 equals INBOUND 1 Or OUTBOUND 2, so (direction And 1) is nonzero for both
        ''' inbound and two-way trusts; 0 means the trust is disabled.
        ''' </summary>
        Public Const TRUST_DIRECTION_DISABLED As Short = 0
        Public Const TRUST_DIRECTION_INBOUND As Short = 1
        Public Const TRUST_DIRECTION_OUTBOUND As Short = 2
        Public Const TRUST_DIRECTION_BIDIRECTIONAL As Short = 3

        ''' <summary>
        ''' Trust types are enumerated values, not bits, so they are compared with = rather than
        ''' tested with And.
        ''' </summary>
        Public Const TRUST_TYPE_DOWNLEVEL As Short = 1
        Public Const TRUST_TYPE_UPLEVEL As Short = 2
        Public Const TRUST_TYPE_MIT As Short = 3
        Public Const TRUST_TYPE_DCE As Short = 4

        ''' <summary>
        ''' Trust attributes are single bits that can occur together in one value; a
        ''' forest-transitive trust that also uses RC4 has &amp;H8 Or &amp;H80 = &amp;H88.
        ''' </summary>
        Public Const TRUST_ATTRIBUTE_NON_TRANSITIVE As Short = &H1S
        Public Const TRUST_ATTRIBUTE_UPLEVEL_ONLY As Short = &H2S
        Public Const TRUST_ATTRIBUTE_QUARANTINED_DOMAIN As Short = &H4S
        Public Const TRUST_ATTRIBUTE_FOREST_TRANSITIVE As Short = &H8S
        Public Const TRUST_ATTRIBUTE_CROSS_ORGANIZATION As Short = &H10S
        Public Const TRUST_ATTRIBUTE_WITHIN_FOREST As Short = &H20S
        Public Const TRUST_ATTRIBUTE_TREAT_AS_EXTERNAL As Short = &H40S
        Public Const TRUST_ATTRIBUTE_TRUST_USES_RC4_ENCRYPTION As Short = &H80S
        ''' <summary>
        ''' These two bits lie beyond the Short range, so they are Integer, and an attribute mask
        ''' tested against them must be at least an Integer.
        ''' </summary>
        Public Const TRUST_ATTRIBUTE_TREE_PARENT As Integer = &H400000
        Public Const TRUST_ATTRIBUTE_TREE_ROOT As Integer = &H800000

        ''' <summary>
        ''' Each role is its own power of two, so the roles held by one server add into a single
        ''' mask: RID master plus PDC emulator is 3, and all five roles are 31.
        ''' </summary>
        Public Const FSMO_ROLE_RID_MASTER As Short = 1
        Public Const FSMO_ROLE_PDC_EMULATOR As Short = 2
        Public Const FSMO_ROLE_INFRASTRUCTURE_MASTER As Short = 4
        Public Const FSMO_ROLE_SCHEMA_MASTER As Short = 8
        Public Const FSMO_ROLE_DOMAIN_NAMING_MASTER As Short = 16

        ''' <summary>
        ''' Bit 1 of the options attribute on a domain controller's NTDS Settings object; the server
        ''' is a global catalog when (options And 1) = 1.
        ''' </summary>
        Public Const NTDSDSA_OPT_IS_GC As Short = 1

        ''' <summary>
        ''' As an Integer, the literal &amp;H8000500D is negative (-2147463155), the signed form a
        ''' COM HRESULT takes, so it can be compared directly with Err.Number or a COMException's
        ''' ErrorCode.
        ''' </summary>
        Public Const ERROR_PROPERTY_NOT_FOUND As Integer = &H8000500D

        ''' <summary>
        ''' Internal class names and the display names further down pair up by suffix (DOMAINS,
        ''' USERS and so on). Only Domain is spelled the same in both lists, so one must not be used
        ''' where the other is expected. ComputerAccount and Computer are two separate class names.
        ''' </summary>
        Public Const OBJECT_CLASS_NAME_DOMAINS As String = "Domain"
        Public Const OBJECT_CLASS_NAME_ORGANIZATIONAL_UNITS As String = "OrganizationalUnit"
        Public Const OBJECT_CLASS_NAME_COMPUTER_ACCOUNTS As String = "ComputerAccount"
        Public Const OBJECT_CLASS_NAME_SITES As String = "Site"
        Public Const OBJECT_CLASS_NAME_USERS As String = "User"
        Public Const OBJECT_CLASS_NAME_GROUPS As String = "Group"
        Public Const OBJECT_CLASS_NAME_CONTACTS As String = "Contact"
        Public Const OBJECT_CLASS_NAME_RSOP As String = "RSoPReport"
        Public Const OBJECT_CLASS_NAME_GPOS As String = "GroupPolicyObject"
        Public Const OBJECT_CLASS_NAME_COMPUTERS As String = "Computer"
        Public Const OBJECT_CLASS_NAME_CONTAINERS As String = "Container"

        Public Const POWERSEARCH_TYPE_GENERAL As String = "All objects"
        Public Const POWERSEARCH_TYPE_SPECIFIC_OBJECTS As String = "Specific Objects"
        Public Const POWERSEARCH_SCOPE_GENERAL_SELECTED_CONTAINER As String = "Selected container"
        Public Const POWERSEARCH_SCOPE_GENERAL_ENTIRE_DOMAIN As String = "Entire domain"

        ''' <summary>
        ''' The trailing digit of each category id, 1 for security and 2 for auditing, matches the
        ''' Security = 1 and Auditing = 2 values of PermissionsReportType and
        ''' BuiltinSecurityReportType below.
        ''' </summary>
        Public Const PERMISSIONS_REPORT_CATEGORY_ID_SECURITY As String = "PermissionsReport1"
        Public Const PERMISSIONS_REPORT_CATEGORY_ID_AUDITING As String = "PermissionsReport2"
        Public Const BUILTIN_REPORT_CATEGORY_ID_SECURITY As String = "BRSecurityReport1"
        Public Const BUILTIN_REPORT_CATEGORY_ID_AUDITING As String = "BRSecurityReport2"

        ''' <summary>
        ''' The six operator phrases form three positive and negative pairs; each negative text is
        ''' the positive one with "does not" added, so the texts must be matched whole, not by
        ''' prefix.
        ''' </summary>
        Public Const FILTER_OPERATOR_STARTS_WITH As String = "starts with"
        Public Const FILTER_OPERATOR_ENDS_WITH As String = "ends with"
        Public Const FILTER_OPERATOR_DOES_NOT_START_WITH As String = "does not start with"
        Public Const FILTER_OPERATOR_DOES_NOT_END_WITH As String = "does not end with"
        Public Const FILTER_OPERATOR_CONTAINS As String = "contains"
        Public Const FILTER_OPERATOR_DOES_NOT_CONTAIN As String = "does not contain"

        Public Const OBJECT_DISPLAY_NAME_DOMAINS As String = "Domain"
        Public Const OBJECT_DISPLAY_NAME_ORGANIZATIONAL_UNITS As String = "Organizational Units"
        Public Const OBJECT_DISPLAY_NAME_COMPUTER_ACCOUNTS As String = "Computer Accounts"
        Public Const OBJECT_DISPLAY_NAME_SITES As String = "Sites"
        Public Const OBJECT_DISPLAY_NAME_USERS As String = "Users"
        Public Const OBJECT_DISPLAY_NAME_GROUPS As String = "Groups"
        Public Const OBJECT_DISPLAY_NAME_CONTACTS As String = "Contacts"
        Public Const OBJECT_DISPLAY_NAME_RSOP As String = "RSoP"
        Public Const OBJECT_DISPLAY_NAME_GPOS As String = "Group Policy Objects"
        Public Const OBJECT_DISPLAY_NAME_WMI_FILTERS As String = "WMI Filters"
        Public Const OBJECT_DISPLAY_NAME_PSOS As String = "Password Settings Objects"
        Public Const OBJECT_DISPLAY_NAME_STARTER_GPOS As String = "Starter GPOs"
        Public Const OBJECT_DISPLAY_NAME_FOREIGN_SECURITY_PRINCIPALS As String = "Foreign Security Principals"

        Public Const OBJECT_CLASS_NAME_WMI_FILTERS As String = "WMIFilter"
        Public Const OBJECT_CLASS_NAME_PSOS As String = "PasswordSettingsObject"
        Public Const OBJECT_CLASS_NAME_STARTER_GPOS As String = "StarterGPO"
        Public Const OBJECT_CLASS_NAME_FOREIGN_SECURITY_PRINCIPALS As String = "ForeignSecurityPrincipal"

        ''' <summary>
        ''' Each field name is already wrapped in square brackets, so it can go straight into SQL
        ''' text even where it contains spaces, as the object-name and FQDN fields do.
        ''' </summary>
        Public Const DB_DOMAIN_NAME_FIELD As String = "[DomainName]"
        Public Const DB_HOST_NAME_FIELD As String = "[HostName]"
        Public Const DB_FQDN_FIELD As String = "[Fully qualified domain name of object]"
        Public Const DB_OBJECT_NAME_FIELD As String = "[Object Name]"
        Public Const DB_ACCOUNT_NAME_FIELD As String = "[Name]"
        Public Const DB_DOMAIN_NAME_REPORT_DISPLAY_FIELD As String = "[Domain Name]"

        ''' <summary>
        ''' Inside a VB string literal, "" is one double-quote character, so this string holds nine
        ''' characters: \ / : * ? " &lt; &gt; |.
        ''' </summary>
        Public Const FILE_NAME_INVALID_CHARACTERS As String = "\/:*?""<>|"

#End Region

#Region "Insight Constants"

        ''' <summary>
        ''' Each Insight init flag is a distinct bit from 1 to 64, and a mask includes a step when
        ''' (mask And flag) is nonzero.
        ''' </summary>
        Public Const INSIGHT_INITFLAG_SET_BASIC_INFO As Short = 1
        Public Const INSIGHT_INITFLAG_SET_DEFAULT_PARAMS As Short = 2
        Public Const INSIGHT_INITFLAG_SET_PARAM_INFO As Short = 4
        Public Const INSIGHT_INITFLAG_SET_PRIMARY_REPORT_INFO As Short = 8
        Public Const INSIGHT_INITFLAG_SET_SOURCE_SQL_WITH_PARAM_INFO As Short = 16
        Public Const INSIGHT_INITFLAG_SET_REPORT_ITEM_DISPLAY_SQL As Short = 32
        Public Const INSIGHT_INITFLAG_SET_REPORT_ITEM_DETAIL_SQL_WITH_PARAM_INFO As Short = 64
        ''' <summary>
        ''' 127 = 1 + 2 + 4 + 8 + 16 + 32 + 64, every Insight init flag at once.
        ''' </summary>
        Public Const INSIGHT_INIT_ALL As Short = 127

        Public Const INSIGHT_INIT_PARAM_INFO As Short = 84 'INSIGHT_INITFLAG_SET_PARAM_INFO + INSIGHT_INITFLAG_SET_SOURCE_SQL_WITH_PARAM_INFO + INSIGHT_INITFLAG_SET_REPORT_ITEM_DETAIL_SQL_WITH_PARAM_INFO

        Public Const PARAMETER_NAME_FROM As String = "From"
        Public Const PARAMETER_NAME_TO As String = "To"
        Public Const PARAMETER_NAME_COUNT As String = "N"
        Public Const PARAMETER_NAME_CONTAINER As String = "Container Name"
        Public Const PARAMETER_NAME_INCLUDE_SUBCONTAINERS As String = "Includesubcontainers"

        Public Const DEFAULT_TIME_STAMP_DATE_OFFSET As Short = -7
        Public Const DEFAULT_USER_LOGON_DATE_OFFSET As Short = -1

        ''' <summary>
        ''' These two are writable fields, not Const, so any code in the assembly can change them
        ''' and all later readers see the change. They start at 0 and 1.
        ''' </summary>
        Public DEFAULT_TIME_STAMP_DATE_OFFSET_TYPE As Short = 0
        Public DEFAULT_USER_LOGON_DATE_OFFSET_TYPE As Short = 1

        ''' <summary>
        ''' vbCrLf is itself a constant, so the concatenation is still a valid Const expression; the
        ''' two line breaks leave a blank line before the question.
        ''' </summary>
        Public Const INSIGHT_REPORT_ERROR_ALERT As String = "Data for some of the Insight report(s) has not been collected yet. Data Collection will now start. This may take several minutes to complete depending on number of objects in the directory. " & vbCrLf & vbCrLf & "Do you wish to proceed?"

        Public Const TOP_VALUE As Short = 5

        ''' <summary>
        ''' Tab captions are plain strings, and several share words while differing exactly, such as
        ''' "Audit" and "Auditing" or "Security" and "Security Permissions", so lookups by caption
        ''' must use the exact constant.
        ''' </summary>
        Public Const TAB_NAME_GENERAL As String = "General"
        Public Const TAB_NAME_MANAGED_BY As String = "Managed By"
        Public Const TAB_NAME_OBJECT As String = "Object"
        Public Const TAB_NAME_SECURITY As String = "Security"
        Public Const TAB_NAME_AUDITING As String = "Auditing"
        Public Const TAB_NAME_GROUP_POLICY As String = "Group Policy"
        Public Const TAB_NAME_DELEGATED_PERMISSIONS As String = "Delegated Permissions"
        Public Const TAB_NAME_INSIGHT_SUMMARY As String = "Insight Summary"
        Public Const TAB_NAME_INSIGHT_DETAIL As String = "Insight Details"
        Public Const TAB_NAME_MEMBERS As String = "Members"
        Public Const TAB_NAME_MEMBER_OF As String = "Member Of"
        Public Const TAB_NAME_OPERATING_SYSTEM As String = "Operating System"
        Public Const TAB_NAME_LOCATION As String = "Location"
        Public Const TAB_NAME_ADDRESS As String = "Address"
        Public Const TAB_NAME_TELEPHONES As String = "Telephones"
        Public Const TAB_NAME_ORGANIZATION As String = "Organization"
        Public Const TAB_NAME_PASSWORD As String = "Password"
        Public Const TAB_NAME_ACCOUNT_LOCKOUT As String = "Account Lockout"
        Public Const TAB_NAME_KERBEROS As String = "Kerberos"
        Public Const TAB_NAME_AUDIT As String = "Audit"
        Public Const TAB_NAME_USER_RIGHTS_ASSIGNMENT As String = "User Rights Assignment"
        Public Const TAB_NAME_EVENT_LOG As String = "EventLog"
        Public Const TAB_NAME_RESTRICTED_GROUPS As String = "Restricted Groups"
        Public Const TAB_NAME_SYSTEM_SERVICES As String = "System Services"
        Public Const TAB_NAME_REGISTRY As String = "Registry"
        Public Const TAB_NAME_FILE_SYSTEM As String = "File System"
        Public Const TAB_NAME_IP_SECURITY As String = "IP Security"

        Public Const TAB_NAME_RSOP_GPOS As String = "RSoP GPOs"
        Public Const TAB_NAME_RSOP_GPLINKS As String = "RSoP GPLinks"
        Public Const TAB_NAME_ACCOUNT As String = "Account"
        Public Const TAB_NAME_PROFILE As String = "Profile"
        Public Const TAB_NAME_ADDITIONAL_ACCOUNT_INFO As String = "Additional Account Info"
        Public Const TAB_NAME_DELETED_OBJECTS As String = "Deleted Objects"
        Public Const TAB_NAME_ADDITIONAL_ATTRIBUTES As String = "Additional Attributes"
        Public Const TAB_NAME_DIAL_IN As String = "Dial-in"
        Public Const TAB_NAME_QUERIES As String = "Queries"
        Public Const TAB_NAME_SECURITY_FILTERING As String = "Security Filtering"
        Public Const TAB_NAME_LINKS As String = "Links"
        Public Const TAB_NAME_SOM_LINKS As String = "SOM Links"

        Public Const TAB_NAME_SECURITY_PERMISSIONS As String = "Security Permissions"
        Public Const TAB_NAME_AUDITING_PERMISSIONS As String = "Auditing Permissions"
        Public Const TAB_NAME_LOCKOUT_SETTINGS As String = "Lockout Settings"
        Public Const TAB_NAME_PASSWORD_SETTINGS As String = "Password Settings"
        Public Const TAB_NAME_EFFECTIVE_PSO As String = "Effective PSO"
        ''' <summary>
        ''' VB allows a constant to refer to one declared later in the same scope, so
        ''' TAB_NAME_GPO_COMMENT resolves to "Comment", and changing TAB_NAME_COMMENT changes both.
        ''' </summary>
        Public Const TAB_NAME_GPO_COMMENT As String = TAB_NAME_COMMENT
        Public Const TAB_NAME_COMMENT As String = "Comment"
        Public Const TAB_NAME_DELEGATION As String = "Delegation"

        ' Name constants

        Public Const DB_NAME_CUSTOM_QUERY_DATABASE As String = "ARKADCustomQuery.src"
        ''' <summary>
        ''' Like the earlier database names, these are bare file names; the prefix and resource
        ''' names that follow are plain identifiers with no extension.
        ''' </summary>
        Public Const DB_NAME_PERMISSIONS_REPORTS_DATABASE As String = "ARKADPermissionsRpt.src"
        Public Const DB_NAME_BUILTIN_REPORTS_DATABASE As String = "ARKADBRRpt.ark"
        Public Const DATABASE_GROUPS_PREFIX As String = "Grps"
        Public Const RESOURCE_NAME_VOLATILE_SCHEDULE_INFO As String = "TempScheduleInfo"
        Public Const RESOURCE_NAME_AD_ENUMERATION As String = "ADEnum"
        Public Const RESOURCE_NAME_ARKAD_SETTINGS As String = "Settings"

        Public Const RESOURCE_NAME_DOMAIN_LIST As String = "DomainList"
        Public Const RESOURCE_NAME_SERVER_LIST As String = "ServerList"
        Public Const RESOURCE_NAME_PERMISSIONS_REPORTS As String = "PermissionsReports"
        Public Const RESOURCE_NAME_BUILTIN_REPORTS As String = "BuiltinReports"
        Public Const RESOURCE_NAME_CUSTOMQUERY As String = "CustomQuery"
        Public Const RESOURCE_NAME_CUSTOM_REPORTS As String = "CustomReports"

#End Region

#Region "GPMC Related Enumerations"

        ' Search Object types for Group policy search
        Public Enum SearchObjectKind
            ''' <summary>
            ''' Numbering starts at 1, so the default value 0 of an uninitialized SearchObjectKind
            ''' variable matches none of the three kinds.
            ''' </summary>
            SearchObjectTypeGPOs = 1
            SearchObjectTypeWMIFilters = 2
            SearchObjectTypeSOMs = 3
        End Enum

        ''' <summary>
        ''' Unknown is -1 so that Equals can be 0. An uninitialized variable of this type therefore
        ''' holds Equals, not Unknown, and must be set explicitly to mean "unknown".
        ''' </summary>
        Public Enum GpmSearchOperator
            GPMSearchOperatorUnknown = -1
            GPMSearchOperatorEquals = 0
            GPMSearchOperatorContains = 1
            GPMSearchOperatorNotContains = 2
            GPMSearchOperatorNotEquals = 3
        End Enum

        ''' <summary>
        ''' 65792 is &amp;H10100 and 65536 is &amp;H10000, so the read permission differs from the
        ''' apply permission by &amp;H100.
        ''' </summary>
        Public Enum GpmPermission
            GPMPermissionGPORead = 65792
            GPMPermissionGPOApply = 65536
        End Enum

        Public Enum StarterGpoType
            StarterGPOTypeSystem = 0
            StarterGPOTypeCustom = 1
        End Enum

        ''' <summary>
        ''' As with GpmSearchOperator, Unknown is -1, so the default value 0 of an unset variable is
        ''' GPMSearchPropGPOPermissions.
        ''' </summary>
        Public Enum GpmSearchProperty
            GPMSearchPropUnknown = -1
            GPMSearchPropGPOPermissions = 0
            GPMSearchPropGPOEffectivePermissions = 1
            GPMSearchPropGPODisplayName = 2
            GPMSearchPropGPOWMIFilter = 3
            GPMSearchPropGPOID = 4
            GPMSearchPropGPOComputerExtensions = 5
            GPMSearchPropGPOUserExtensions = 6
            GPMSearchPropSOMLinks = 7
            GPMSearchPropGPODomain = 8
            GPMSearchPropBackupMostRecent = 9
        End Enum

        ''' <summary>
        ''' Site 0, Domain 1 and OU 2 are numbered the same as ContainerType below, so a cast
        ''' between the two enums keeps the meaning.
        ''' </summary>
        Public Enum GpmSomType
            GPMSOMTypeSite = 0
            GPMSOMTypeDomain = 1
            GPMSOMTypeOU = 2
        End Enum

        ''' <summary>
        ''' The three values are consecutive (197888, +1, +2), not separate bits, so they cannot be
        ''' combined with Or.
        ''' </summary>
        Public Enum StarterGpoPermission
            permStarterGPORead = 197888
            permStarterGPOEdit = 197889
            permStarterGPOFullControl = 197890
        End Enum

#End Region

#Region "Search Related Enumerations"

        ''' <summary>
        ''' No explicit values, so the members are 0, 1 and 2 in order; inserting a member changes
        ''' the numbers of those after it, and any stored numeric value would then change meaning.
        ''' </summary>
        Public Enum DateInterval
            DateIntervalDay
            DateIntervalMonth
            DateIntervalQuarter
        End Enum

        ''' <summary>
        ''' The default value 0 of an unset ScanOption is EntireDomain, not Unknown (-1).
        ''' </summary>
        Public Enum ScanOption
            ScanOptionUnknown = -1
            ScanOptionEntireDomain = 0
            ScanOptionSelectedContainers = 1
        End Enum

        ''' <summary>
        ''' Base 0, OneLevel 1 and SubTree 2 equal AdsScope's ADS_SCOPE_BASE, ONELEVEL and SUBTREE,
        ''' so a level converts to a search scope by a plain cast.
        ''' </summary>
        Public Enum ContainerLevel
            ContainerLevelBase = 0
            ContainerLevelOneLevel = 1
            ContainerLevelSubTree = 2
        End Enum

        Public Enum ContainerType
            ContainerTypeSite = 0
            ContainerTypeDomain = 1
            ContainerTypeOU = 2
        End Enum

        Public Enum FilterOutputFormat
            FilterConditionOutputFormatString = 0
            FilterConditionOutputFormatArray = 1
        End Enum

#End Region

#Region "Insight Related Enumerations"

        ''' <summary>
        ''' Indicates the type of Insight Report being processed
        ''' </summary>
        Public Enum InsightReportType
            ''' <summary>
            ''' Implicit numbering gives these six members 0 to 5 in order; reordering or inserting
            ''' members shifts the values of those that follow.
            ''' </summary>
            InsightRepTypeReportItem
            InsightRepTypeTotalItemsCount
            InsightRepTypeConditionBasedItemsCount
            InsightRepTypeListOfPropertyNameAndValuePair
            InsightRepTypeConditionBasedPropertyNameAndValuePair
            InsightRepTypeListOfOnlyPropertyValue
        End Enum

        ''' <summary>
        ''' Unknown is 0, so an unset ParamType reads as Unknown. Unlike ParameterType below, where
        ''' 0 means Numeric, a cast between the two enums changes meaning.
        ''' </summary>
        Public Enum ParamType
            ParamTypeUnknown = 0
            ParamTypeDateRangePeriod = 1
            ParamTypeNumericSingleValued = 2
            ParamTypeStringContainerSelection = 3
        End Enum

#End Region

#Region "AD Related Enumerations"

        ''' <summary>
        ''' To indicate Input option for the dc name
        ''' </summary>
        Public Enum DcNameInputOption
            ''' <summary>
            ''' Unknown is -1, and the members without explicit values follow it, so SpecifiedDC is
            ''' 0 and SelectedDC is 1; an unset variable is therefore SpecifiedDC.
            ''' </summary>
            DCNameInputOptionUnknown = -1
            DCNameInputOptionSpecifiedDC
            DCNameInputOptionSelectedDC
        End Enum

        ''' <summary>
        ''' 5 and 6 are the same numbers as AceKind's ADS_ACETYPE_ACCESS_ALLOWED_OBJECT and
        ''' ADS_ACETYPE_ACCESS_DENIED_OBJECT.
        ''' </summary>
        Public Enum AccessControlType
            Allow = 5
            Deny = 6
        End Enum

        ''' <summary>
        ''' Unknown is 0 in both report-type enums, so an unset value reads as Unknown rather than
        ''' as Security.
        ''' </summary>
        Public Enum BuiltinSecurityReportType
            BuiltinSecurityReportTypeUnknown = 0
            BuiltinSecurityReportTypeSecurity = 1
            BuiltinSecurityReportTypeAuditing = 2
        End Enum

        Public Enum PermissionsReportType
            PermissionsReportTypeUnknown = 0
            PermissionsReportTypeSecurity = 1
            PermissionsReportTypeAuditing = 2
        End Enum

        Public Enum MonikerType2
            MonikerTypeLDAP = 0
            MonikerTypeGC = 1
        End Enum

        ''' <summary>
        ''' The brackets let the keyword Explicit serve as a member name; it is written [explicit]
        ''' wherever it is used unqualified.
        ''' </summary>
        Public Enum InheritanceMode
            inherited = -1
            [explicit] = 0
            both = 1
        End Enum

        ''' <summary>
        ''' The values 1 to 9 follow the Win32 SID_NAME_USE numbering returned through
        ''' LookupAccountSid's use argument. There is no 0 member, so an unset SidType is not a
        ''' valid type.
        ''' </summary>
        Public Enum SidType
            SidTypeUser = 1
            SidTypeGroup = 2
            SidTypeDomain = 3
            SidTypeAlias = 4
            SidTypeWellKnownGroup = 5
            SidTypeDeletedAccount = 6
            SidTypeInvalid = 7
            SidTypeUnknown = 8
            SidTypeComputer = 9
        End Enum

        ''' <summary>
        ''' All nine values, 0 to 8, are explicit, so reordering the members does not change any
        ''' number.
        ''' </summary>
        Public Enum ObjectListFilter
            ListAll = 0
            ListForInsightReports = 1
            ListForObjectBasedCustomReports = 2
            ListForObjectBasedForestReports = 3
            ListForObjectBasedPermissionsReports = 4
            ListForObjectBasedBuiltinReports = 5
            ListForObjectADSummary = 6
            ListForObjectQuickReports = 7
            ListForObjectCustomQuery = 8
        End Enum

#End Region

#Region "Other Enumerations"

        ''' <summary>
        ''' Indicates the Windows OS Version
        ''' </summary>
        Public Enum OsVersion
            ''' <summary>
            ''' Each value is the major version × 100 + minor version: 5.2 gives 5 × 100 + 2 = 502,
            ''' and 6.0 gives 600. Ordering comparisons such as &gt;= OSVersionWin2003 therefore
            ''' follow release order.
            ''' </summary>
            OSVersionUnknown = 0
            OSVersionWinNT = 400
            OSVersionWin2000 = 500
            OSVersionWinXP = 501
            OSVersionWin2003 = 502
            OSVersionWin2008 = 600

        End Enum

        ' Purpose: To Specify the type of the parameter

        Public Enum ParameterType
            ''' <summary>
            ''' Implicit values 0, 1 and 2; ParameterTypeNumeric shares the number 0 with
            ''' ParamTypeUnknown, so these values must not be mixed with ParamType.
            ''' </summary>
            ParameterTypeNumeric
            ParameterTypeDate
            ParameterTypeContainerSelection
        End Enum

        ''' <summary>
        ''' Flags for ADsBuildStructuredQuery
        ''' </summary>
        Public Enum DateValueFormatFlags

            ''' <summary>
            ''' Indicates that the date value needs to be enclosed within # when the filter expression is converted to the MQL format. This is the default value. Translator overrides this value with FCP_FLAG_DATE_VALUE_FORMAT_SQL_COMPATIBLE.
            ''' </summary>
            FCP_FLAG_DATE_VALUE_FORMAT_DATE = &H1

            ''' <summary>
            ''' Indicates that the date value needs to be enclosed within single quotes when the filter expression is converted to the MQL format.
            ''' </summary>
            FCP_FLAG_DATE_VALUE_FORMAT_ANSI_STRING = &H2

            ''' <summary>
            ''' Indicates that the date value needs to be enclosed within single quotes when the filter expression is converted to the MQL format.
            ''' </summary>
            FCP_FLAG_DATE_VALUE_FORMAT_SQL_COMPATIBLE = &H4

            ''' <summary>
            ''' By default, the pattern operator () is translated to the corresponding LDAP filter operators. This flag indicates that the operator should not be translated. If only a string is passed to the formatString parameter to ADsFormatConditionalProperty or ADsBuildStructuredQuery, the method formats the string and returns it unchanged. This is the default behavior. However, on some platforms if only a string is passed, the method implements a translation based on the operator symbol instead of simply returning the string.
            ''' </summary>
            FCP_FLAG_SKIP_PATTERN_OPERATOR_TRANSLATION = &H8

            ''' <summary>
            ''' By default, the pattern operator () is translated to the corresponding LDAP filter operators. This flag indicates that the operator should be translated to the corresponding SQL operator.
            ''' </summary>
            FCP_FLAG_PATTERN_OPERATOR_FORMAT_SQL = &H10

        End Enum

#End Region

#Region "ADO specific enumerations"

        ''' <summary>
        ''' The values match the ADO LockTypeEnum numbers, so they can be passed wherever ADO
        ''' expects a lock type.
        ''' </summary>
        Public Enum LockType
            adLockReadOnly = 1
            adLockPessimistic = 2
            adLockOptimistic = 3
            adLockBatchOptimistic = 4
        End Enum

        ''' <summary>
        ''' These are separate bits that combine with Or: adAsyncExecute Or adExecuteNoRecords gives
        ''' &amp;H90.
        ''' </summary>
        Public Enum AdoExecuteOptions
            adAsyncExecute = &H10
            adAsyncFetch = &H20
            adAsyncFetchNonBlocking = &H40
            adExecuteNoRecords = &H80
            adExecuteStream = &H400
        End Enum

        ''' <summary>
        ''' A recordset or connection state can hold several bits at once. Open while executing is 1
        ''' Or 4 = 5, so a test for "executing" must use And, not =.
        ''' </summary>
        Public Enum AdoStateFlags
            adStateClosed = 0
            adStateOpen = 1
            adStateConnecting = 2
            adStateExecuting = 4
            adStateFetching = 8
        End Enum

        ''' <summary>
        ''' Match the ADO CursorTypeEnum numbers; forward-only is 0, so it is also what an unset
        ''' variable holds.
        ''' </summary>
        Public Enum CursorType
            adOpenForwardOnly = 0
            adOpenKeyset = 1
            adOpenDynamic = 2
            adOpenStatic = 3
        End Enum

        ''' <summary>
        ''' The values start at 1 as in ADO's CursorLocationEnum, so an unset variable holds 0,
        ''' which is not a member.
        ''' </summary>
        Public Enum AdoUseLocation
            adUseNone = 1
            adUseServer = 2
            adUseClient = 3
        End Enum

#End Region

#Region "ADSI specific enumerations"

        ''' <summary>
        ''' The inherit and audit bits combine in one ACE flags value; a container ACE that passes
        ''' down to children but does not apply to the container itself carries &amp;H2 Or &amp;H8 =
        ''' &amp;HA.
        ''' </summary>
        Public Enum AceFlags
            ADS_ACEFLAG_INHERIT_ACE = &H2
            ADS_ACEFLAG_NO_PROPAGATE_INHERIT_ACE = &H4
            ADS_ACEFLAG_INHERIT_ONLY_ACE = &H8
            ADS_ACEFLAG_INHERITED_ACE = &H10
            ''' <summary>
            ''' &amp;H1F covers the five low bits, 1 through &amp;H10, and is used as a mask to keep
            ''' the inheritance bits of a flags value.
            ''' </summary>
            ADS_ACEFLAG_VALID_INHERIT_FLAGS = &H1F
            ADS_ACEFLAG_SUCCESSFUL_ACCESS = &H40
            ADS_ACEFLAG_FAILED_ACCESS = &H80
        End Enum

        ''' <summary>
        ''' Combine with Or to say which parts of a security descriptor to read or write: owner,
        ''' group and DACL give 7, and adding the SACL (8) gives 15, which needs SeSecurityPrivilege
        ''' enabled.
        ''' </summary>
        Public Enum SecurityInfoFlags
            ADS_SECURITY_INFO_OWNER = &H1
            ADS_SECURITY_INFO_GROUP = &H2
            ADS_SECURITY_INFO_DACL = &H4
            ADS_SECURITY_INFO_SACL = &H8
        End Enum

        ''' <summary>
        ''' userAccountControl is a bit set of these flags. A normal account that is disabled holds
        ''' &amp;H200 Or &amp;H2 = &amp;H202 = 514, and (value And ADS_UF_ACCOUNTDISABLE) is then
        ''' nonzero.
        ''' </summary>
        Public Enum UserAccountFlags
            ADS_UF_SCRIPT = &H1
            ADS_UF_ACCOUNTDISABLE = &H2
            ADS_UF_HOMEDIR_REQUIRED = &H8
            ADS_UF_LOCKOUT = &H10
            ADS_UF_PASSWD_NOTREQD = &H20
            ADS_UF_PASSWD_CANT_CHANGE = &H40
            ADS_UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED = &H80
            ADS_UF_TEMP_DUPLICATE_ACCOUNT = &H100
            ADS_UF_NORMAL_ACCOUNT = &H200
            ADS_UF_INTERDOMAIN_TRUST_ACCOUNT = &H800
            ADS_UF_WORKSTATION_TRUST_ACCOUNT = &H1000
            ADS_UF_SERVER_TRUST_ACCOUNT = &H2000
            ADS_UF_DONT_EXPIRE_PASSWD = &H10000
            ADS_UF_MNS_LOGON_ACCOUNT = &H20000
            ADS_UF_SMARTCARD_REQUIRED = &H40000
            ADS_UF_TRUSTED_FOR_DELEGATION = &H80000
            ADS_UF_NOT_DELEGATED = &H100000
            ADS_UF_USE_DES_KEY_ONLY = &H200000
            ADS_UF_DONT_REQUIRE_PREAUTH = &H400000
            ADS_UF_PASSWORD_EXPIRED = &H800000
            ADS_UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION = &H1000000
            ADS_UF_PARTIAL_SECRETS_ACCOUNT = &H4000000
        End Enum

        ''' <summary>
        ''' groupType is a scope bit plus the security bit. A global security group is
        ''' &amp;H80000000 Or &amp;H2, which as a signed Integer is -2147483646.
        ''' </summary>
        Public Enum GroupTypeFlags
            ADS_GROUP_TYPE_GLOBAL_GROUP = &H2
            ADS_GROUP_TYPE_DOMAIN_LOCAL_GROUP = &H4
            ''' <summary>
            ''' Same value as ADS_GROUP_TYPE_DOMAIN_LOCAL_GROUP. Converting 4 back to a name returns
            ''' one of the two, and which one is not specified.
            ''' </summary>
            ADS_GROUP_TYPE_LOCAL_GROUP = &H4
            ADS_GROUP_TYPE_UNIVERSAL_GROUP = &H8
            ''' <summary>
            ''' &amp;H80000000 is a negative Integer (-2147483648), so a test must use (groupType
            ''' And ADS_GROUP_TYPE_SECURITY_ENABLED) &lt;&gt; 0, not &gt; 0.
            ''' </summary>
            ADS_GROUP_TYPE_SECURITY_ENABLED = &H80000000
        End Enum

        ''' <summary>
        ''' Standard rights sit at &amp;H10000 to &amp;H100000, ACCESS_SYSTEM_SECURITY at
        ''' &amp;H1000000, generic rights in the top four bits, and directory-service rights in the
        ''' low nine bits.
        ''' </summary>
        Public Enum AccessRights
            ADS_RIGHT_DELETE = &H10000
            ADS_RIGHT_READ_CONTROL = &H20000
            ADS_RIGHT_WRITE_DAC = &H40000
            ADS_RIGHT_WRITE_OWNER = &H80000
            ADS_RIGHT_SYNCHRONIZE = &H100000
            ADS_RIGHT_ACCESS_SYSTEM_SECURITY = &H1000000
            ''' <summary>
            ''' &amp;H80000000 makes GENERIC_READ a negative Integer, so any test for it must use
            ''' And and &lt;&gt; 0.
            ''' </summary>
            ADS_RIGHT_GENERIC_READ = &H80000000
            ADS_RIGHT_GENERIC_WRITE = &H40000000
            ADS_RIGHT_GENERIC_EXECUTE = &H20000000
            ADS_RIGHT_GENERIC_ALL = &H10000000
            ''' <summary>
            ''' The nine DS rights, &amp;H1 to &amp;H100, add up to &amp;H1FF, the low part of
            ''' FULL_CONTROL_PERMISSION.
            ''' </summary>
            ADS_RIGHT_DS_CREATE_CHILD = &H1
            ADS_RIGHT_DS_DELETE_CHILD = &H2
            ADS_RIGHT_ACTRL_DS_LIST = &H4
            ADS_RIGHT_DS_SELF = &H8
            ADS_RIGHT_DS_READ_PROP = &H10
            ADS_RIGHT_DS_WRITE_PROP = &H20
            ADS_RIGHT_DS_DELETE_TREE = &H40
            ADS_RIGHT_DS_LIST_OBJECT = &H80
            ADS_RIGHT_DS_CONTROL_ACCESS = &H100
        End Enum

        ''' <summary>
        ''' On an object-type ACE these bits say which GUID fields are meaningful: &amp;H1 for
        ''' ObjectType, &amp;H2 for InheritedObjectType, and both together is 3.
        ''' </summary>
        Public Enum ObjectTypeFlags
            ADS_FLAG_OBJECT_TYPE_PRESENT = &H1
            ADS_FLAG_INHERITED_OBJECT_TYPE_PRESENT = &H2
        End Enum

        ''' <summary>
        ''' The values match ADSI's ADS_OPTION_ENUM numbers used with GetOption and SetOption on an
        ''' object-options interface.
        ''' </summary>
        Public Enum AdsOption
            ADS_OPTION_SERVERNAME = 0
            ADS_OPTION_REFERRALS = 1
            ADS_OPTION_PAGE_SIZE = 2
            ADS_OPTION_SECURITY_MASK = 3
            ADS_OPTION_MUTUAL_AUTH_STATUS = 4
            ADS_OPTION_QUOTA = 5
            ADS_OPTION_PASSWORD_PORTNUMBER = 6
            ADS_OPTION_PASSWORD_METHOD = 7
        End Enum

        ''' <summary>
        ''' BASE reads only the named object, ONELEVEL its direct children, and SUBTREE the object
        ''' and all descendants.
        ''' </summary>
        Public Enum AdsScope
            ADS_SCOPE_BASE = 0
            ADS_SCOPE_ONELEVEL = 1
            ADS_SCOPE_SUBTREE = 2
        End Enum

        ''' <summary>
        ''' DISALLOW_DELETE occupies the top bit, so its Integer value is negative and tests must
        ''' use And rather than a sign or magnitude comparison.
        ''' </summary>
        Public Enum SystemFlags
            ADS_SYSTEMFLAG_DISALLOW_DELETE = &H80000000
            ADS_SYSTEMFLAG_CONFIG_ALLOW_RENAME = &H40000000
            ADS_SYSTEMFLAG_CONFIG_ALLOW_MOVE = &H20000000
            ADS_SYSTEMFLAG_CONFIG_ALLOW_LIMITED_MOVE = &H10000000
            ADS_SYSTEMFLAG_DOMAIN_DISALLOW_RENAME = &H8000000
            ADS_SYSTEMFLAG_DOMAIN_DISALLOW_MOVE = &H4000000
            ''' <summary>
            ''' CR_NTDS_NC and ATTR_NOT_REPLICATED share &amp;H1. The bit's meaning depends on
            ''' whether the systemFlags value was read from a cross-reference object or from an
            ''' attribute definition.
            ''' </summary>
            ADS_SYSTEMFLAG_CR_NTDS_NC = &H1
            ADS_SYSTEMFLAG_CR_NTDS_DOMAIN = &H2
            ADS_SYSTEMFLAG_ATTR_NOT_REPLICATED = &H1
            ADS_SYSTEMFLAG_ATTR_IS_CONSTRUCTED = &H4
        End Enum

        ''' <summary>
        ''' Types 5 to 8 are object ACEs, which carry ObjectType and InheritedObjectType GUIDs
        ''' governed by ObjectTypeFlags; types 0 to 2 carry no GUIDs.
        ''' </summary>
        Public Enum AceKind
            ADS_ACETYPE_ACCESS_ALLOWED = 0
            ADS_ACETYPE_ACCESS_DENIED = 1
            ADS_ACETYPE_SYSTEM_AUDIT = 2
            ADS_ACETYPE_ACCESS_ALLOWED_OBJECT = 5
            ADS_ACETYPE_ACCESS_DENIED_OBJECT = 6
            ADS_ACETYPE_SYSTEM_AUDIT_OBJECT = 7
            ADS_ACETYPE_SYSTEM_ALARM_OBJECT = 8
        End Enum

#End Region

#Region "IAccountStatus Interface"

        ''' <summary>
        ''' Nested in a Friend module, this Public interface is still reachable only from within the
        ''' assembly, so only types there can implement it.
        ''' </summary>
        Public Interface IAccountStatus

            ''' <summary>
            ''' The two GetAccountStatus overloads differ by parameter list: one returns an Integer
            ''' status, the other a String when asked to convert. Their Optional ByRef parameters
            ''' let an implementation hand back the last logon date or the masked status when the
            ''' caller supplies a variable.
            ''' </summary>
            Function GetAccountStatus(Optional ByRef LastLogon As DateTime = Nothing) As Integer

            Function GetAccountStatus(ByVal IsConvertToString As Boolean, Optional ByRef MaskedAccountStatus As Integer = 0) As String

            Function IsAccountUnknown() As Boolean

            ''' <summary>
            ''' LastLogon is ByRef and Optional, so a caller that passes a variable can receive a
            ''' value written by the implementation, while a caller that omits it gets nothing back.
            ''' </summary>
            Function IsAccountInActive(Optional ByRef LastLogon As DateTime = Nothing) As Triad

            Function IsAccountExpired() As Triad

            Function IsAccountDisabled() As Triad

            Property InactiveThresholdDate() As DateTime

            ''' <summary>
            ''' The two read-only flags, GetErrorDetails and FillErrorBag form the error-reporting
            ''' side of the contract: an implementation records description and detail strings with
            ''' FillErrorBag and returns them as a Dictionary(Of String, String).
            ''' </summary>
            ReadOnly Property IsExceptionOccured() As Boolean
            ReadOnly Property IsUnknown() As Boolean
            Function GetErrorDetails() As Dictionary(Of String, String)
            Sub FillErrorBag(ByVal ErrorDescription As String, ByVal ErrorInfo As String)

        End Interface

#End Region

#Region "ISecurityPrincipalLists Interface"

        ''' <summary>
        ''' Like IAccountStatus, this interface is confined to the assembly by its Friend module.
        ''' Two of its lists are List(Of String), and the domain controller list is a String()
        ''' array.
        ''' </summary>
        Public Interface ISecurityPrincipalLists

            ''' <summary>
            ''' Gets an array of well known security principals
            ''' </summary>
            ''' <value>
            ''' Array of well known security principals
            ''' </value>
            ''' <remarks>
            ''' This array needs be static and needs to be maintained manually to reflect any changes in the 
            ''' group membership of a well known security principal/builtin group.
            ''' </remarks>
            ReadOnly Property WellKnownSecurityPrincipals() As System.Collections.Generic.List(Of String)

            ''' <summary>
            ''' Gets the list of builtin security principals 
            ''' </summary>
            ''' <value>
            ''' Builtin user accounts and groups
            ''' </value>
            ReadOnly Property BuiltinSecurityPrincipals() As System.Collections.Generic.List(Of String)

            ''' <summary>
            ''' Gets the list of all DCs in the current domain.
            ''' </summary>
            ''' <value>
            ''' List of DCs in the current domain or domain controlled created using ARKAD 
            ''' </value>
            ''' <remarks>
            ''' This property is set on Domains root node selection in ADBrowser. This is required to
            ''' enable and disable the user selection checkBox of DC objects in current domain or domain controller 
            ''' created using ARKAD.
            ''' </remarks>
            ReadOnly Property DomainControllersList() As String()

        End Interface

#End Region

    End Module

End Namespace
