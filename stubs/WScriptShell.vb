' Stand-in for the Windows Script Host's WScript.Shell object, a COM object that Mono cannot
' create. CreateObject("WScript.Shell") finds this class by its ProgId. Only Popup is here.
<Runtime.InteropServices.ProgId("WScript.Shell")>
Public Class WScriptShell
    ''' <summary>
    ''' Shows the text under the title in a small window with an OK button, and writes both to
    ''' standard error. Returns 1 when OK is pressed, or -1 when secondsToWait have passed.
    ''' </summary>
    Public Function Popup(ByVal text As String, Optional ByVal secondsToWait As Integer = 0,
                          Optional ByVal title As String = "", Optional ByVal type As Integer = 0) As Integer
        Console.Error.WriteLine(title & vbLf & text)
        Dim result As Integer = -1
        Using window As New Form With {.Text = title, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                       .TopMost = True, .StartPosition = FormStartPosition.CenterScreen}
            Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(10)}
            Dim ok As New Button With {.Text = "OK"}
            panel.Controls.Add(New Label With {.Text = text, .AutoSize = True})
            panel.Controls.Add(ok)
            window.Controls.Add(panel)
            window.AcceptButton = ok
            AddHandler ok.Click, Sub()
                                     result = 1
                                     window.Close()
                                 End Sub
            Dim timer As New Timer With {.Interval = System.Math.Max(secondsToWait, 1) * 1000, .Enabled = secondsToWait > 0}
            AddHandler timer.Tick, Sub() window.Close()
            window.ShowDialog()
            timer.Dispose()
        End Using
        Return result
    End Function
End Class
