' Stand-in for Microsoft.VisualBasic.Compatibility.VB6 (Visual Basic 6 compatibility library):
' FixedLengthString and the Support members the parts call.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    ''' <summary>A string buffer of a fixed number of characters, padded with spaces.</summary>
    Public Class FixedLengthString
        Private ReadOnly m_Length As Integer
        Private m_Value As String

        Public Sub New(ByVal length As Integer)
            m_Length = length
            m_Value = New String(" "c, length)
        End Sub

        Public Property Value As String
            Get
                Return m_Value
            End Get
            Set(ByVal newValue As String)
                m_Value = If(newValue, String.Empty).PadRight(m_Length).Substring(0, m_Length)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return m_Value
        End Function
    End Class

    Public Module Support
        ''' <summary>A shallow copy of the array.</summary>
        Public Function CopyArray(ByVal sourceArray As Array) As Array
            If sourceArray Is Nothing Then Return Nothing
            Return CType(sourceArray.Clone(), Array)
        End Function

        Public Function Format(ByVal expression As Object, Optional ByVal style As String = "") As String
            Return Strings.Format(expression, style)
        End Function
    End Module
End Namespace
