''' <summary>The format job: the post's rules applied to each line, and the .bpx that comes out.</summary>
Public Class FormatTests
    Private Const Post As String =
        "0. Reseller ID? 1001" & vbLf &
        "67. Regular expressions? Y" & vbLf &
        "68. String rules? Y" & vbLf &
        "100. Block numbers? N\d+\s*" & vbLf &
        "500. Rapid? G00, G0" & vbLf &
        "700. Suppress? %" & vbLf
    ''' <summary>
    ''' The header records the numbers of the C:, S:, E: and B: lines; S, E and B stay as a letter
    ''' before the text.
    ''' </summary>
    Private Const Input As String =
        "%" & vbLf &
        "N10 G00 X0 Y0" & vbLf &
        "C:N20 G01 X10" & vbLf &
        "S:N30 X20" & vbLf &
        "E:N40 X30" & vbLf &
        "B:N50 X40" & vbLf &
        "N60 G00 Z5" & vbLf

    ''' <summary>
    ''' Sync off drops header and numbers; a header ending at X20 blanks the lines before it and
    ''' sets C to 0.
    ''' </summary>
    <Theory>
    <InlineData("", "RPXHEADERSTART|C=3|S=4|E=5|B=6|RPXHEADEREND|1:|2:G0 X0 Y0|3:G01 X10|4:SX20|5:EX30|6:BX40|7:G0 Z5||")>
    <InlineData("70. Bypassed? Y", "RPXBYPASSED|RPXHEADERSTART|C=3|S=4|E=5|B=6|RPXHEADEREND|1:|2:G0 X0 Y0|3:G01 X10|4:SX20|5:EX30|6:BX40|7:G0 Z5||")>
    <InlineData("69. Synch? N", "|G0 X0 Y0|G01 X10|SX20|EX30|BX40|G0 Z5||")>
    <InlineData("72. Header ends at? X20", "RPXHEADERSTART|C=0|S=4|E=5|B=6|RPXHEADEREND|1:|2:|3:|4:SX20|5:EX30|6:BX40|7:G0 Z5||")>
    <InlineData("499. Last regular expression? X40, X44", "RPXHEADERSTART|C=3|S=4|E=5|B=6|RPXHEADEREND|1:|2:G0 X0 Y0|3:G01 X10|4:SX20|5:EX30|6:BX44|7:G0 Z5||")>
    <InlineData("9. I word without a value?", "RPXHEADERSTART|C=3|S=4|E=5|B=6|RPXHEADEREND|1:|2:G0 X0 Y0|3:G01 X10|4:SX20|5:EX30|6:BX40|7:G0 Z5||")>
    Public Sub WritesTheBpxThroughThePostsRules(ByVal postLine As String, ByVal expected As String)
        Using run As New BackplotRun()
            Assert.Equal(137, run.Run(Post & postLine & vbLf, Input))
            ' CRLF is replaced before LF so each becomes one bar; the trailing || is the final
            ' CRLF plus a bare LF.
            Assert.Equal(expected, run.ReadTemp("part.bpx").Replace(vbCrLf, "|").Replace(vbLf, "|"))
        End Using
    End Sub

    <Fact>
    Public Sub RefusesToRunWithoutAnEditor()
        Using run As New BackplotRun(editorName:=Nothing)
            run.Run(Post, Input)
            Assert.Contains("BackPlotX Exception Error 0", run.Errors)
            Assert.False(File.Exists(Path.Combine(run.Temp, "part.bpx")))
        End Using
    End Sub

    <Fact>
    Public Sub NamesTheFailingPassInTheExceptionPopup()
        Using run As New BackplotRun()
            Assert.Equal(137, run.Run(Post & "101. Broken? G(" & vbLf, Input))
            Assert.Contains("BackplotX Exception" & vbLf & "Line 1" & vbLf & "Parse 1", run.Errors.Replace(vbCr, ""))
            Assert.Equal("", run.ReadTemp("part.bpx"))
        End Using
    End Sub
End Class
