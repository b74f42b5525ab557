''' <summary>Parse reading each block: the DXF export (post line 66) and the M98 merge (post line 64).</summary>
Public Class BlockTests
    ''' <summary>
    ''' ID 1 is numeric, so no reseller notice shows; regular expressions and string rules are on,
    ''' and each test appends its own post lines.
    ''' </summary>
    Private Const Post As String = "0. ID? 1" & vbLf & "67. Regex? Y" & vbLf & "68. Strings? Y" & vbLf

    ''' <summary>Runs the program with the DXF export on and lists the entities of Desktop/part.dxf, one line each.</summary>
    Private Shared Function DxfEntities(ByVal postLines As String, ByVal program As String, Optional ByVal setUp As Action(Of BackplotRun) = Nothing) As String()
        Using run As New BackplotRun()
            ' The run's HOME starts empty, and BackplotX writes the export to Desktop/part.dxf
            ' under it.
            Directory.CreateDirectory(Path.Combine(run.Home, "Desktop"))
            setUp?.Invoke(run)
            run.Run(Post & "66. DXF? Y" & vbLf & postLines, program)
            Dim lines = File.ReadAllLines(Path.Combine(run.Home, "Desktop", "part.dxf"))
            Dim entities As New List(Of String)
            ' DXF lines come in group-code/value pairs; stopping at Length - 2 keeps i + 1 in
            ' range when the count is odd.
            For i = 0 To lines.Length - 2 Step 2
                Dim code = lines(i).Trim(), value = lines(i + 1).Trim()
                ' Only these four entity names open a record; other 0 groups are skipped, and
                ' layer names (group 8) are left out.
                If code = "0" AndAlso {"POINT", "LINE", "ARC", "CIRCLE"}.Contains(value) Then
                    entities.Add(value)
                ElseIf entities.Count > 0 AndAlso code <> "0" AndAlso code <> "8" Then
                    ' Parsed and printed in the invariant culture and rounded to 3 places; adding
                    ' 0.0 makes a negative zero print as 0.
                    entities(entities.Count - 1) &= " " & code & "=" & (System.Math.Round(Double.Parse(value, Globalization.CultureInfo.InvariantCulture), 3) + 0.0).ToString(Globalization.CultureInfo.InvariantCulture)
                End If
            Next
            Return entities.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub ExportsTheMotionAsDxfEntities()
        ' In DXF, 10/20/30 is the point or centre, 11/21/31 a line's end, 40 the radius, 50/51 the
        ' counter-clockwise start and end angles, and 210/220/230 the normal; the X99 in
        ' parentheses is not read.
        Dim program = String.Join(vbLf,
            "G0 X0 Y0 Z0 (X99 START)",
            "G1 X10",
            "G2 X20 Y0 I5 J0",
            "G0 X0 Y0",
            "G3 X5 Y5 R5",
            "G2 X15 Y5 R-10",
            "G01 X 20 Y0",
            "G2 X20 Y0 I-5 J0",
            "G81 X30 Y30 Z-5 R1",
            "G80",
            "X40",
            "G0 X0 Y0 Z0",
            "G18 G2 X10 Z0 I5 K0",
            "G19 G3 Y10 Z0 J5 K0",
            "G18 G2 X0 Z0 R-5.5",
            "G19 G2 Y0 Z0 R-5.5")
        ' G2 X15 Y5 R-10 from (5,5): chord 10 and radius 10 put the centre 8.66 above the chord's
        ' midpoint, at (10,13.66), the long way round, so clockwise 240 to 300 is written 300 to
        ' 240; an arc ending where it starts becomes a CIRCLE.
        Assert.Equal({
            "POINT 10=0 20=0 30=0",
            "LINE 10=0 20=0 30=0 11=10 21=0 31=0",
            "ARC 10=15 20=0 30=0 40=5 50=360 51=180",
            "POINT 10=0 20=0 30=0",
            "ARC 10=0 20=5 30=0 40=5 50=270 51=360",
            "ARC 10=10 20=13.66 30=0 40=10 50=300 51=240",
            "LINE 10=15 20=5 30=0 11=20 21=0 31=0",
            "CIRCLE 10=15 20=0 30=0 40=5",
            "POINT 10=30 20=30 30=-5",
            "POINT 10=0 20=0 30=0",
            "ARC 10=5 20=0 30=0 40=5 50=180 51=360 210=0 220=-1 230=0",
            "ARC 10=5 20=0 30=10 40=5 50=180 51=360 210=1 220=0 230=0",
            "ARC 10=5 20=2.291 30=-10 40=5.5 50=335.38 51=204.62 210=0 220=-1 230=0",
            "ARC 10=5 20=-2.291 30=0 40=5.5 50=155.38 51=24.62 210=1 220=0 230=0"}, DxfEntities("", program))
    End Sub

    <Fact>
    Public Sub ExportsTheSameDxfUnderACommaLocaleAndFromAnotherFolder()
        Assert.Equal({"POINT 10=5 20=5 30=0", "ARC 10=10 20=13.66 30=0 40=10 50=300 51=240"},
                     DxfEntities("", "G0 X5 Y5 Z0" & vbLf & "G2 X15 Y5 R-10", Sub(run)
                                                                               ' Under a comma locale the DXF must still use
                                                                               ' periods, which the invariant parse needs; from
                                                                               ' Home, part.tmp is not in the working folder.
                                                                               run.Locale = "de_DE.UTF-8"
                                                                               run.WorkingFolder = run.Home
                                                                           End Sub))
    End Sub

    <Fact>
    Public Sub PutsLatheEntitiesOnYZero()
        ' On a lathe Y is dropped: Y7 and Y3 come out as 20=0 and 21=0.
        Dim program = String.Join(vbLf, "G0 X0 Y7 Z0", "G1 X10 Y3 Z-5", "G18 G3 X20 Z-15 R10")
        Assert.Equal({
            "POINT 10=0 20=0 30=0",
            "LINE 10=0 20=0 30=0 11=10 21=0 31=-5",
            "ARC 10=10 20=-15 30=0 40=10 50=0 51=90 210=0 220=-1 230=0"}, DxfEntities("50. Machine? LATHE" & vbLf, program))
    End Sub

    <Fact>
    Public Sub MergesSubprogramCallsIntoTheBpx()
        ' M98 P100 and M98 P1 become the lines between O100 or O1 and M99; P200 has no O200, so
        ' its call stays, and the subprograms stay after M30.
        Dim program = String.Join(vbLf, "G0 X0 Y0", "M98 P100", "G0 X50", "M98 P1", "M98 P100", "M98 P200", "M30", "O1", "G1 Z-1", "M99", "O100", "G1 X10 (SIDE)", "G1 Y10", "M99")
        Using run As New BackplotRun()
            Assert.Equal(137, run.Run(Post & "64. Merge? Y" & vbLf & "69. Synch? N" & vbLf, program))
            ' With sync off the lines carry no numbers or header; they end in CRLF, and the file
            ' ends with one more bare line feed.
            Assert.Equal(String.Join(vbCrLf, "G0 X0 Y0", "G1 X10 (SIDE)", "G1 Y10", "G0 X50", "G1 Z-1", "G1 X10 (SIDE)", "G1 Y10", "M98 P200", "M30", "O1", "G1 Z-1", "M99", "O100", "G1 X10 (SIDE)", "G1 Y10", "M99", "") & vbLf,
                         run.ReadTemp("part.bpx"))
        End Using
    End Sub
End Class
