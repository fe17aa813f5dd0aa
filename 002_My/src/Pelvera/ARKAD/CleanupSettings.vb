' Groups four public Boolean flags, each False by default, covering cleanup choices and
' uninstalling the product.
Namespace Pelvera.ARKAD
Public Class CleanupSettings
#Region " Variables "
    Public CleanupScheduleTasks As Boolean = False
    Public CleanupStoredProfiles As Boolean = False
    Public CleanupWorkerFiles As Boolean = False
    Public UninstallProduct As Boolean = False
#End Region
End Class
End Namespace
