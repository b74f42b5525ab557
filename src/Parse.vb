Partial Module Parse
    ''' <summary>
    ''' Value type, copied on assignment; Dim fields here are Public, defaulting to zero.
    ''' </summary>
    Public Structure Point
        Dim x As Double
        Dim y As Double
        Dim z As Double
    End Structure
End Module
