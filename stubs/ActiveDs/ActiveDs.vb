' Stand-in for the ActiveDs (Active DS Type Library) value interfaces that
' ActiveDirectoryObjectParser casts directory values to.
Namespace ActiveDs

    Public Interface IADsLargeInteger
        Property HighPart As Integer
        Property LowPart As Integer
    End Interface

    Public Interface IADsDNWithString
        Property StringValue As String
        Property DNString As String
    End Interface

    Public Interface IADsDNWithBinary
        Property BinaryValue As Object
        Property DNString As String
    End Interface
End Namespace
