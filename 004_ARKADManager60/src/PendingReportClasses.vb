' Declarations of the report classes that ARKADSchedule (005) names and that later issues write
' (11: the Active Directory object classes; 13: ADSummaryReport, TerminalServices). Only what
' compiling 005 needs; each class leaves this file when it is written.

Public Class OrganizationalUnit : Inherits ADObjectInfoBase : End Class
Public Class Domain : Inherits ADObjectInfoBase : End Class
Public Class Site : Inherits ADObjectInfoBase : End Class
Public Class User : Inherits ADObjectInfoBase : End Class
Public Class Group : Inherits ADObjectInfoBase
    Public Sub New(ByVal blnSecurity As Boolean)
    End Sub
End Class
Public Class Contact : Inherits ADObjectInfoBase : End Class
Public Class RSoPReport : Inherits ADObjectInfoBase : End Class
Public Class GroupPolicyObject : Inherits ADObjectInfoBase : End Class
Public Class WMIFilter : Inherits ADObjectInfoBase : End Class
Public Class PasswordSettingsObject : Inherits ADObjectInfoBase : End Class
Public Class StarterGPO : Inherits ADObjectInfoBase : End Class
Public Class ForeignSecurityPrincipal : Inherits ADObjectInfoBase : End Class
Public Class Server : Inherits ADObjectInfoBase : End Class
Public Class NTDSSite : Inherits ADObjectInfoBase : End Class
Public Class NTDSServer : Inherits ADObjectInfoBase : End Class
Public Class LicensingSite : Inherits ADObjectInfoBase : End Class
Public Class SiteLink : Inherits ADObjectInfoBase : End Class
Public Class SiteLinkBridge : Inherits ADObjectInfoBase : End Class
Public Class IntersiteTransport : Inherits ADObjectInfoBase : End Class

Public Class ADSummaryReport : Inherits ADObjectInfoBase
    Public Function Collect(ByRef strCollectionStatus As String, ByVal strObjectName As String, ByVal strReportID As String, ByVal strDatabaseName As String, ByVal lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function
    Public ReadOnly Property Query(ByVal strReportID As String) As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class

Public Class TerminalServices
    Public Sub New(ByVal strHostName As String, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String)
    End Sub
    Public Property AppPath As String
    Public Property ReportID As String
    Public Property DatabasePath As String
    Public Function CheckDB(ByVal strDBName As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function CollectData(ByRef strErrorMessage As String, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function
    Public ReadOnly Property DefaultQuery As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class
