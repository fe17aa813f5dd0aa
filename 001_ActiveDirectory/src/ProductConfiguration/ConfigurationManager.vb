Imports System.IO
Imports System.Xml.Serialization
Imports ARKADCollectionCOM.Support

Namespace ProductConfiguration
''' <summary>
''' The product's configuration file, ARKADCONFIGMANAGER.xml in the common application data folder:
''' &lt;ProductConfig&gt;&lt;CommonAppDataPath&gt;...&lt;/CommonAppDataPath&gt;&lt;/ProductConfig&gt;.
''' </summary>
Public Class ProductConfig
    Public Property CommonAppDataPath As String
End Class

Public NotInheritable Class ConfigurationManager

    Private Sub New()
    End Sub

    ''' <summary>The configuration read by the last Deserialize.</summary>
    Public Shared Property ProductConfig As ProductConfig

    ''' <summary>Reads the configuration file whose path Common resolved (Common.CONFIG_FILE).</summary>
    Public Shared Sub Deserialize()
        Using reader As New StreamReader(Common.mstrAppdataConfigurationFilePath)
            ProductConfig = CType(New XmlSerializer(GetType(ProductConfig)).Deserialize(reader), ProductConfig)
        End Using
    End Sub
End Class
End Namespace
