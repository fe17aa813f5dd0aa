' Stand-in for the product's licensing (the licence key check), which can't be had here. It
' always refuses: no key, setting, date, file or class makes it pass.
Public Module Licensing

    ''' <summary>The licence check the task runners make before they run a task: always False.</summary>
    Public Function CheckEval() As Boolean
        Return False
    End Function

End Module
