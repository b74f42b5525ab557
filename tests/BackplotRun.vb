<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs BackplotX.exe as its own process, the way the editor starts it: the input in a new temp
''' folder (TMPDIR and, unless another is set, the working folder), a new HOME, MONO_IOMAP=all, the
''' locale given, if any, and the display that the tests run under. The editor stand-in runs until
''' Dispose unless no editor is named.
''' </summary>
Public Class BackplotRun
    Implements IDisposable

    Public Shared ReadOnly ExeFolder As String = GetType(BackplotRun).Assembly.GetCustomAttributes(GetType(Reflection.AssemblyMetadataAttribute), False) _
        .Cast(Of Reflection.AssemblyMetadataAttribute)().First(Function(a) a.Key = "BackplotXFolder").Value
    Public ReadOnly Temp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "bpx-" & Guid.NewGuid().ToString("N"))).FullName
    Public Home As String = Directory.CreateDirectory(Path.Combine(Temp, "home")).FullName
    Public WorkingFolder As String = Temp
    Public Locale As String
    Public Output As String
    Public Errors As String
    Private ReadOnly editor As Process
    Private ReadOnly postName As String = "test-" & Guid.NewGuid().ToString("N") & ".cfg"

    Public Sub New(Optional ByVal editorName As String = "editNC13")
        If editorName IsNot Nothing Then editor = Process.Start(New ProcessStartInfo(Path.Combine(ExeFolder, editorName & ".exe")) With {.UseShellExecute = False})
    End Sub

    ''' <summary>Writes the post and the input, runs BackplotX on them and returns its exit code.</summary>
    Public Function Run(ByVal post As String, ByVal input As String, Optional ByVal outputName As String = "part.tmp",
                        Optional ByVal whileRunning As Action = Nothing) As Integer
        Dim postPath = Path.Combine(ExeFolder, "posts", postName)
        File.WriteAllText(postPath, post)
        File.WriteAllText(Path.Combine(Temp, "part.tmp"), input)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(ExeFolder, "BackplotX.exe") & """ part.tmp/" & postName & "/" & outputName) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = WorkingFolder}
        info.EnvironmentVariables("TMPDIR") = Temp & "/"
        info.EnvironmentVariables("HOME") = Home
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        If Locale IsNot Nothing Then info.EnvironmentVariables("LC_ALL") = Locale
        Try
            Using backplot = Process.Start(info)
                Dim out = backplot.StandardOutput.ReadToEndAsync()
                Dim err = backplot.StandardError.ReadToEndAsync()
                If whileRunning IsNot Nothing Then whileRunning()
                If Not backplot.WaitForExit(120000) Then backplot.Kill()
                Output = out.Result
                Errors = err.Result
                Return backplot.ExitCode
            End Using
        Finally
            File.Delete(postPath)
        End Try
    End Function

    Public Function ReadTemp(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(Temp, name))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If editor IsNot Nothing AndAlso Not editor.HasExited Then editor.Kill()
        editor?.WaitForExit()
        Directory.Delete(Temp, True)
    End Sub
End Class
