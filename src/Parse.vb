Partial Module Parse
    ''' <summary>
    ''' Value type, copied on assignment; Dim fields here are Public, defaulting to zero.
    ''' </summary>
    Public Structure Point
        Dim x As Double
        Dim y As Double
        Dim z As Double
    End Structure

    Public lineloc As Long
    Public original As String
    Public output As String
    Public parsed As String

    Public pvalue As Integer
    Public SLCnt As Integer
    Public SubLineCNT(9999) As String
    Public SubContent As Boolean
    Public SubStr(9999) As String

    Public dxfoutput, dxfoutput2 As String
    Public clipoutput, showoutput As String
    Public showON As Boolean

    ''' <summary>
    ''' Motion state of the current block. The axis values stay Nothing until the axis is first
    ''' programmed.
    ''' </summary>
    Public gboolean(99) As Boolean
    Public xvalue, yvalue, zvalue, xvalueold, yvalueold, zvalueold As Double?
    Public rvalue As Double
    Public arcrvalue As Double?
    Public arcxc, arcyc, arczc, arcsweep, chord As Double
    Public ivalue, jvalue, kvalue As Double
    Public iword, jword, kword As String
    Public dxfmotion, xboolean, yboolean, zboolean, iboolean, jboolean, kboolean As Boolean

    ''' <summary>
    ''' Applies the post's regular-expression rules in slot order and leaves the result in output.
    ''' A rule without a replacement deletes its matches.
    ''' </summary>
    Public Sub RegexSR(ByVal value As String, ByVal value2 As String)
        ErrorTask = 1
        output = If(value, "")
        For i As Integer = 1 To UBound(regexstr)
            If regexstr(i) <> "" Then output = Regex.Replace(output, regexstr(i), If(regexreplace(i), ""))
        Next
    End Sub

    ''' <summary>
    ''' Applies the string substitutions, then removes the suppression strings, and leaves the
    ''' result in parsed.
    ''' </summary>
    Public Sub FindReplaceS(ByVal value As String, ByVal value2 As String)
        ErrorTask = 2
        parsed = value
        For i As Integer = 1 To UBound(FindS)
            If FindS(i) <> "" Then parsed = Replace(parsed, FindS(i), ReplaceS(i))
        Next
        For i As Integer = 1 To UBound(SSStr)
            If SSStr(i) <> "" Then parsed = Replace(parsed, SSStr(i), "")
        Next
    End Sub
End Module
