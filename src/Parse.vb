Module Parse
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
        ReadBlock(If(parsed, ""))
    End Sub

    ''' <summary>The subprogram that the blocks read belong to, from O&lt;n&gt; to M99; 0 outside one.</summary>
    Private subNumber As Integer

    ''' <summary>
    ''' Reads the block's words (an address letter and its number, outside ( ) comments) into the
    ''' motion state, and gathers the blocks of a subprogram into SubStr.
    ''' </summary>
    Private Sub ReadBlock(ByVal block As String)
        Dim m98, m99 As Boolean
        Dim p, o As Integer
        xvalueold = xvalue : yvalueold = yvalue : zvalueold = zvalue
        xboolean = False : yboolean = False : zboolean = False
        iboolean = False : jboolean = False : kboolean = False
        ivalue = 0 : jvalue = 0 : kvalue = 0
        arcrvalue = Nothing
        For Each word As Match In Regex.Matches(Regex.Replace(block, "\([^)]*\)", ""), "([A-Z])([^A-Z]*)")
            Dim number As String = PurgeNumericInput(word.Groups(2).Value)
            If number = "" Then Continue For
            Dim value As Double = Val(number)
            Select Case word.Groups(1).Value
                Case "G"
                    Select Case CInt(value)
                        Case 0 To 3, 81 To 89
                            For Each g In {0, 1, 2, 3, 81, 82, 83, 84, 85, 86, 87, 88, 89}
                                gboolean(g) = False
                            Next
                            gboolean(CInt(value)) = True
                        Case 80
                            For g = 81 To 89
                                gboolean(g) = False
                            Next
                        Case 17 To 19
                            gboolean(17) = False : gboolean(18) = False : gboolean(19) = False
                            gboolean(CInt(value)) = True
                    End Select
                Case "X" : xvalue = value : xboolean = True
                Case "Y" : yvalue = value : yboolean = True
                Case "Z" : zvalue = value : zboolean = True
                Case "I" : ivalue = value : iboolean = True
                Case "J" : jvalue = value : jboolean = True
                Case "K" : kvalue = value : kboolean = True
                Case "R" : arcrvalue = value : rvalue = value
                Case "M"
                    If value = 98 Then m98 = True
                    If value = 99 Then m99 = True
                Case "P" : p = CInt(value)
                Case "O" : o = CInt(value)
            End Select
        Next
        If Not (gboolean(18) Or gboolean(19)) Then gboolean(17) = True
        If iboolean Or jboolean Or kboolean Then
            arcxc = xvalueold.GetValueOrDefault() + ivalue
            arcyc = yvalueold.GetValueOrDefault() + jvalue
            arczc = zvalueold.GetValueOrDefault() + kvalue
            rvalue = System.Math.Sqrt(ivalue ^ 2 + jvalue ^ 2 + kvalue ^ 2)
        End If
        If m98 Then pvalue = p
        If m99 Then
            subNumber = 0
        ElseIf subNumber > 0 Then
            If SubStr(subNumber) <> "" Then SubStr(subNumber) &= vbCrLf
            SubStr(subNumber) &= block.TrimEnd(ChrW(13), ChrW(10))
            SubContent = True
        End If
        If o > 0 Then subNumber = o
    End Sub
End Module
