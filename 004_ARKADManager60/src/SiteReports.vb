''' <summary>
''' The reports of the forest's sites.
''' </summary>
Public Class Site
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=site)", CONFIGURATION_PARTITION, "CN=Sites", "Location", "location", "Managed By", "managedBy")
    End Sub
End Class

''' <summary>
''' The reports of the servers of the sites.
''' </summary>
Public Class Server
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=server)", CONFIGURATION_PARTITION, "CN=Sites", "DNS name", "dNSHostName", "Computer", "serverReference")
    End Sub
End Class

''' <summary>
''' The reports of the sites' NTDS site settings.
''' </summary>
Public Class NTDSSite
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=nTDSSiteSettings)", CONFIGURATION_PARTITION, "CN=Sites",
                   "Inter-site topology generator", "interSiteTopologyGenerator", "Options", "options")
    End Sub
End Class

''' <summary>
''' The reports of the domain controllers' NTDS settings (nTDSDSA).
''' </summary>
Public Class NTDSServer
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=nTDSDSA)", CONFIGURATION_PARTITION, "CN=Sites",
                   "Options", "options", "Functional level", "msDS-Behavior-Version", "Hosted partitions", "msDS-hasMasterNCs")
    End Sub
End Class

''' <summary>
''' The reports of the sites' licensing settings.
''' </summary>
Public Class LicensingSite
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=licensingSiteSettings)", CONFIGURATION_PARTITION, "CN=Sites", "Site licensing server", "siteServer")
    End Sub
End Class

''' <summary>
''' The reports of the site links.
''' </summary>
Public Class SiteLink
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=siteLink)", CONFIGURATION_PARTITION, "CN=Sites",
                   "Cost", "cost", "Replication interval", "replInterval", "Sites", "siteList", "Options", "options")
    End Sub
End Class

''' <summary>
''' The reports of the site link bridges.
''' </summary>
Public Class SiteLinkBridge
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=siteLinkBridge)", CONFIGURATION_PARTITION, "CN=Sites", "Site links", "siteLinkList")
    End Sub
End Class

''' <summary>
''' The reports of the inter-site transports (IP, SMTP).
''' </summary>
Public Class IntersiteTransport
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=interSiteTransport)", CONFIGURATION_PARTITION, "CN=Sites",
                   "Transport library", "transportDLLName", "Options", "options")
    End Sub
End Class
