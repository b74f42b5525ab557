''' <summary>The jobs that face the editor, run on the stand-ins in stubs/.</summary>
Public Class EditorTests
    ''' <summary>
    ''' The numeric ID 1001 keeps the reseller notice off, as the notice test below shows.
    ''' </summary>
    Private Const Post As String = "0. Reseller ID? 1001" & vbLf & "67. Regex? Y" & vbLf & "68. Strings? Y" & vbLf

    ''' <summary>
    ''' The F: line names the source file, and results are saved next to it, so src must exist; that
    ''' line is not counted, so G1 Y10 is numbered 3.
    ''' </summary>
    Private Shared Function SourceProgram(ByVal run As BackplotRun) As String
        Directory.CreateDirectory(Path.Combine(run.Temp, "src"))
        Return "F:" & Path.Combine(run.Temp, "src", "prog.nc") & vbLf & "G0 X0 Y0" & vbLf & "G1 X10" & vbLf & "G1 Y10" & vbLf
    End Function

    <Theory>
    <InlineData("74. Extension? .nc1", ".nc1")>
    <InlineData("", ".bpx")>
    Public Sub SavesTheResultNextToTheSourceAndOpensItInTheEditor(ByVal postLine As String, ByVal extension As String)
        Using run As New BackplotRun()
            ' With item 74 the result is saved as prog.nc1, without it as prog.bpx; no part.bpx is
            ' left in temp, and standard output shows the saved path, then its text.
            Assert.Equal(137, run.Run(Post & "71. Save? Y" & vbLf & postLine & vbLf, SourceProgram(run)))
            Dim saved = Path.Combine(run.Temp, "src", "prog" & extension)
            Dim text = File.ReadAllText(saved)
            Assert.StartsWith("RPXHEADERSTART", text)
            Assert.Contains("3:G1 Y10", text)
            Assert.False(File.Exists(Path.Combine(run.Temp, "part.bpx")))
            Assert.Contains(saved & vbLf & text, run.Output)
        End Using
    End Sub

    <Theory>
    <InlineData("ACME Posts crlfPhone 555", "support contact:" & vbCrLf & vbCrLf & "ACME Posts " & vbCrLf & "Phone 555" & vbCrLf)>
    <InlineData("", "support contact:" & vbCrLf & vbCrLf & "JalleTec LLC" & vbCrLf & "PO Box 100")>
    <InlineData("1001", Nothing)>
    Public Sub ShowsTheResellerNoticeUnlessTheIdIsNumeric(ByVal id As String, ByVal notice As String)
        Using run As New BackplotRun()
            ' A non-numeric ID is shown once after "Powered by", each crlf in it becoming a line
            ' break; an empty ID falls back to a built-in contact.
            run.Run("0. Reseller ID? " & id & vbLf & "? " & vbLf, "G0 X0" & vbLf)
            If notice Is Nothing Then
                Assert.DoesNotContain("Powered by", run.Errors)
            Else
                Assert.Single(Text.RegularExpressions.Regex.Matches(run.Errors, "Powered by"))
                Assert.Contains(notice, run.Errors)
            End If
        End Using
    End Sub

    ''' <summary>Answers the per-line formatting dialogs with the keys given, one a dialog.</summary>
    Private Shared Function AnswerDialogs(ByVal keys As String) As String
        ' For each space-separated key, waits up to 60 s for a visible Formatting window, exiting
        ' 1 if none comes, which cuts the answer list short; then presses the key every half
        ' second, at most 40 times, until the window is gone. Keys must not contain a single
        ' quote.
        Dim script = "for k in " & keys & "; do id=$(timeout 60 xdotool search --sync --onlyvisible --name Formatting | head -n 1); [ -n ""$id"" ] || exit 1; " &
                     "for i in $(seq 40); do xdotool getwindowname $id >/dev/null 2>&1 || break; xdotool key --window $id $k 2>/dev/null; sleep 0.5; done; echo answered $k; done"
        Using xdotool = Process.Start(New ProcessStartInfo("bash", "-c '" & script & "'") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim answered = xdotool.StandardOutput.ReadToEnd()
            xdotool.WaitForExit()
            Return answered
        End Using
    End Function

    <Theory>
    <InlineData("DEBUGX", False, "")>
    <InlineData("DEBUGXT", True, "")>
    <InlineData("DEBUGX", False, "71. Save? Y")>
    Public Sub DebugModeAsksForEachLineUntilNoAndSavesNextToTheSource(ByVal id As String, ByVal copiesInput As Boolean, ByVal postLine As String)
        Using run As New BackplotRun()
            Dim answered As String = Nothing
            ' whileRunning runs once BackplotX has started, so Return answers the first line's
            ' dialog and n the second, which ends the run with exit code 0.
            Assert.Equal(0, run.Run(Post.Replace("1001", id) & postLine & vbLf, SourceProgram(run), whileRunning:=Sub() answered = AnswerDialogs("Return n")))
            Assert.Equal("answered Return" & vbLf & "answered n" & vbLf, answered)
            Assert.Contains("INPUT FILE = part.tmp", run.Errors)
            Assert.Contains("COMPLETED SUCCESSFULLY", run.Errors)
            Assert.Contains("3:G1 Y10", File.ReadAllText(Path.Combine(run.Temp, "src", "prog.bpx")))
            ' Only DEBUGXT also copies the input next to the source as prog.tmp.
            Assert.Equal(copiesInput, File.Exists(Path.Combine(run.Temp, "src", "prog.tmp")))
        End Using
    End Sub

    <Fact>
    Public Sub WritesTheOverridesForTheRunningEditorOnly()
        Dim registry = Microsoft.Win32.Registry.CurrentUser
        ' Starts from no editNC11 key; False means no error when it is missing.
        registry.DeleteSubKeyTree("Software\editNC11", False)
        Using run As New BackplotRun(editorName:="editNC11")
            ' The child gets the test's own HOME, so it sees the same current-user registry this
            ' test reads after the run.
            run.Home = Environment.GetEnvironmentVariable("HOME")
            run.Run("0. ID? 1" & vbLf & "1000. Arc? 3" & vbLf & "1001. A? 1" & vbLf & "1002. B? 2" & vbLf & "1003. Lathe? 0" & vbLf, "G0 X0" & vbLf)
        End Using
        Try
            Dim backplot = registry.OpenSubKey("Software\editNC11\backplot")
            Assert.Equal(3, backplot.GetValue("ArcOverride"))
            Assert.Equal(1, backplot.GetValue("AAxisYN"))
            ' Items 1000 to 1003 set these values; B? 2 leaves BAxisYN unwritten.
            Assert.Null(backplot.GetValue("BAxisYN"))
            Assert.Equal(0, backplot.GetValue("LatheOpts"))
            Assert.Null(registry.OpenSubKey("Software\editNC12\backplot"))
        Finally
            registry.DeleteSubKeyTree("Software\editNC11", False)
        End Try
    End Sub

    <Fact>
    Public Sub DeletesTheHandOffFileNamedAsTheOutput()
        Using run As New BackplotRun()
            File.WriteAllText(Path.Combine(run.Temp, "part.rpin"), "G0 X0" & vbLf)
            ' The output name given, part.rpin, names a hand-off file that BackplotX deletes; the
            ' result still goes to part.bpx.
            Assert.Equal(137, run.Run(Post, "G0 X0" & vbLf, outputName:="part.rpin"))
            Assert.False(File.Exists(Path.Combine(run.Temp, "part.rpin")))
            Assert.True(File.Exists(Path.Combine(run.Temp, "part.bpx")))
        End Using
    End Sub
End Class
