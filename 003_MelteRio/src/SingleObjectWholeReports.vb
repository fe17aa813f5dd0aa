Imports System.Collections.ObjectModel

''' <summary>The collection of the reports run on one object (Reports.colObjectInstantReports).</summary>
Public Class SingleObjectWholeReports
    Inherits Collection(Of Object)
End Class
