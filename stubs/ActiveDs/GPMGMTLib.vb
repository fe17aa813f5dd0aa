' Stand-in for the GPMC type library (GPMGMTLib): the search-criteria interface that
' DirectoryHelpers.PrepareSearchCriteria fills.
Namespace GPMGMTLib

    Public Interface GPMSearchCriteria
        Sub Add(ByVal searchProperty As Object, ByVal searchOperation As Object, ByVal value As Object)
    End Interface
End Namespace
