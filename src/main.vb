' Formats a CNC program for backplotting. It reads settings from a post file, passes each line of
' a temporary input file through the configured parse scans, and writes the joined result to a
' .bpx file in the temp folder. Settings land in CfgReader before the input loop starts, and later
' steps read those flags, so the config read must come first. Per-line state flows through Parse's
' shared members and this module's public fields, and sub-program calls counted during the loop
' are expanded only after all lines are read. Afterwards it can write a DXF, fill the clipboard,
' move the results beside the source file and open them in the editor, and then it kills its own
' process.
Option Explicit On

Imports System
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports System.Diagnostics


''BEGIN INPUT PARAMETERS AND PASS THEM TO PARSECODE
Module main

    ''' <summary>
    ''' Win32 key-state query, polled once per input line; only a nonzero result is tested, never
    ''' the individual bits.
    ''' </summary>
    Public Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Short

    Private MacroSID(10) As Boolean

    ''' <summary>
    ''' Set to 6 by the Catch; the DEBUGX report after the Try checks it to choose between the
    ''' success and failure messages.
    ''' </summary>
    Public ErrorLevel As Integer
    Public ErrorTask As Integer
    ''' <summary>
    ''' Counter of the input line being processed, shown in the exception popup so the failing line
    ''' can be found.
    ''' </summary>
    Public lineLocate As Long
    Public lineCount As Long
    Public readText() As String
    Public readFile As String
    Public Original_Decimal_Symbol As String
    Private Header As String
    Private Trailer As String
    ''' <summary>
    ''' Destination folder for the finished .dxf file.
    ''' </summary>
    Public DesktopPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
    Public InputFile As String
    Public linenumber As String
    Public ResellerID As String
    ''' <summary>
    ''' Use counts per sub-program number, indexed 0 to 9999. The input loop adds one per M98 line
    ''' at the index in Parse.pvalue, and the merge step replaces calls that many times. An index
    ''' outside that range throws and ends the run in the Catch.
    ''' </summary>
    Public SubPUse(9999) As Integer
    Public SubCNT As Integer
    Public SubCNT2 As Integer
    Public SubPCNT As Integer
    Public SubPCNT2 As Integer
    ''' <summary>
    ''' Held as Object, so each &amp; or + with it converts at run time. GetTempPath ends with a
    ''' separator, so file names are appended directly, e.g. "&lt;temp&gt;part7.tmp".
    ''' </summary>
    Public tempPath As Object = IO.Path.GetTempPath()
    Public OutputFile As String
    Public DXFOutputFile As String
    Public ErrorMsg As String
    Public cfgFile As String
    Public cl0 As String
    Public cl1 As String
    Public cl2 As String
    Public cl3 As String
    ''' <summary>
    ''' Base name of this run's temp files, taken from cl0; unlike the local tmpFName it is not
    ''' changed by an F: line.
    ''' </summary>
    Public TempFName As String
    Public OrigFName As String
    Public OrigPath As String
    Public OrigFNameONLY As String
    Public OrigFNameEXT As String

    <STAThread>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)> Sub Main()
        Try
            Dim fStr As String
            Dim lnCount As Long
            Dim iStr As String
            Dim iStrBPX As String
            Dim debugExit As Boolean = False
            Dim oStr As String
            Dim exitoff As Boolean = True
            Dim workspace As String
            Dim emerge As Boolean = False
            Dim sw1 As New Stopwatch()
            Dim sw2 As New Stopwatch()
            Dim sw3 As New Stopwatch()
            Dim sw4 As New Stopwatch()
            Dim line As String
            Dim linecnt As Long
            Dim reader As System.IO.StreamReader
            Dim writer As System.IO.StreamWriter
            Dim mworkspace As String

            Dim msgR As Integer

            ' The arc maths writes numbers as text and reads them back with Val, which takes only
            ' "." as the decimal separator, so the program runs in the invariant culture.
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture

            workspace = Application.StartupPath
            ' Folder that holds the editor executable, one level above the program's own; e.g.
            ' "C:\Tools\BackplotX" becomes "C:\Tools". This Replace is case-sensitive.
            mworkspace = Replace(Application.StartupPath, "\BackplotX", "")

            ' Processing continues only while an editNC editor process is running. Otherwise a
            ' 2-second system-modal notice is shown and this process is killed.
            If Not (exitoff And (Hardware.IsProcessRunning("editNC") Or Hardware.IsProcessRunning("editNC11") Or Hardware.IsProcessRunning("editNC12") Or Hardware.IsProcessRunning("editNC13"))) AndAlso Not emerge Then
                ErrorLevel = 0
                CreateObject("WScript.Shell").Popup("BackplotX™" & vbCrLf & "(C)opyright 2025 JalleTec LLC" & vbCrLf & "www.jalleTec.example", 2, "BackPlotX Exception Error" & Str(ErrorLevel) & "          ", 4096)
                Process.GetCurrentProcess().Kill()
            End If

            sw1.Restart()

            ' Command-line entries 1 to 4 as returned by CLReader.Entry with "/" as separator. cl0
            ' supplies only the base name of the temp input, cl1 names the post file under the
            ' posts folder, and cl2 is the output path checked and deleted near the end.
            cl0 = CLReader.Entry(1, Command(), "/")
            cl1 = CLReader.Entry(2, Command(), "/")
            cl2 = CLReader.Entry(3, Command(), "/")
            cl3 = CLReader.Entry(4, Command(), "/")

            ' The input is the .tmp of that name in the temp folder, or else the .RPIN; e.g. cl0
            ' "D:\jobs\part7.nc" gives "<temp>part7.tmp", and the result goes to
            ' "<temp>part7.bpx".
            Dim tmpFName = IO.Path.GetFileNameWithoutExtension(cl0)
            iStr = CStr(tempPath & tmpFName) & ".tmp"
            If Not IO.File.Exists(iStr) Then iStr = CStr(tempPath & tmpFName) & ".RPIN"
            iStrBPX = CStr(tempPath & tmpFName) & ".bpx"

            ''Global Variable
            TempFName = tmpFName

            Dim postpath As String = workspace & "\posts\" & cl1
            sw2.Restart()
            ' Opens the post file on channel 1, which stays open until one of the FileClose(1)
            ' calls after the main work or in the Catch. Only lines containing "?" are handed to
            ' CfgReader.CfgParse; the others are skipped.
            FileOpen(1, postpath, OpenMode.Input, OpenAccess.Default, OpenShare.Default)
            Do While Not EOF(1)
                lnCount = lnCount + 1

                fStr = LineInput(1)
                If InStr(fStr, "?") Then
                    CfgReader.CfgParse(fStr)
                End If
            Loop
            sw2.Stop()

            ' A CustomID containing DEBUGX, DEBUGXT included, turns on a 2-second popup of the
            ' paths in use.
            If InStr(CfgReader.CustomID, "DEBUGX") > 0 Then CreateObject("WScript.Shell").Popup("Formatted by <" & cl1 & ">" & vbCrLf & vbCrLf & "INPUT FILE = " & cl0 & vbCrLf & "CFG FILE = " & cl1 & vbCrLf & "OUTPUT FILE = " & cl2, 2, "BackPlotX™ DEBUG", 4096)

            If Not IO.File.Exists(iStr) Then iStr = CStr(tempPath & tmpFName) & ".RPIN"
            reader = New System.IO.StreamReader(iStr)
            ' The .bpx writer holds the file until it is closed after the DXF step, and that close
            ' must happen before the file is moved at the end.
            writer = New System.IO.StreamWriter(iStrBPX)
            Dim OUTSTR As New StringBuilder
            ' Last input line at which each C:, S:, E: or B: marker was seen; each stays 0 if its
            ' marker never appears, and all four are written to the sync header.
            Dim BPXC As Long = 0
            Dim BPXS As Long = 0
            Dim BPXE As Long = 0
            Dim BPXB As Long = 0

            lineLocate = 0

            Do While reader.EndOfStream <> True
                line = reader.ReadLine
                Dim escPressed As Boolean = GetAsyncKeyState(Keys.Escape) <> 0
                Dim ctrlpressed As Boolean = GetAsyncKeyState(Keys.ControlKey) <> 0
                Dim shiftpressed As Boolean = GetAsyncKeyState(Keys.ShiftKey) <> 0
                Dim altpressed As Boolean = GetAsyncKeyState(Keys.Menu) <> 0
                Dim XPressed As Boolean = GetAsyncKeyState(Keys.X) <> 0

                ' GetAsyncKeyState is nonzero when the key is down or was pressed since the
                ' previous poll. No skips the rest of the loop, so the line just read is left out
                ' of the output. Yes stops reading and writes what was built so far.
                If XPressed Then
                    msgR = MsgBox("X Escape Key Pressed, Do you want to Exit?" & vbCrLf & vbCrLf &
                          Space(30) & "Reading Line#" & Str(linecnt), MsgBoxStyle.YesNo Or MsgBoxStyle.SystemModal, "BackPlotX Powered by BackplotX IS RUNNING")

                    Select Case msgR
                        Case MsgBoxResult.No
                            Continue Do
                        Case MsgBoxResult.Yes
                            Exit Do
                        Case MsgBoxResult.Cancel
                        Case Else
                            'do nothing
                    End Select
                End If

                ' A line containing "F:" carries the source file path. Its parts are stored for
                ' naming the outputs: "F:C:\jobs\part7.nc" gives OrigFName "part7.nc",
                ' OrigFNameONLY "part7", OrigFNameEXT ".nc" and OrigPath "C:\jobs". The next line
                ' is read in its place, so the F: line never reaches the output and does not
                ' advance the counter.
                If InStr(line, "F:") > 0 Then
                    Dim spos As String = Replace(line, "F:", "")
                    Dim fn As String = IO.Path.GetFileName(spos)
                    tmpFName = IO.Path.GetFileNameWithoutExtension(spos)
                    Dim fext As String = IO.Path.GetExtension(spos)
                    Dim ppath As String = IO.Path.GetDirectoryName(spos)
                    OrigFName = fn
                    OrigFNameONLY = tmpFName
                    OrigFNameEXT = fext
                    OrigPath = ppath
                    line = ""
                    line = reader.ReadLine
                End If

                '''''REMOVING THE HEADER FROM THE RPP TO AVOID DDL VIOLATION
                If CfgReader.remheaderboolean = True And InStr(line, CfgReader.remheaderstr) = 0 Then
                    line = Nothing
                Else
                    line = line
                    CfgReader.remheaderboolean = False
                End If

                linecnt = linecnt + 1
                lineLocate = linecnt

                ' Markers are matched anywhere in the line, so "BC:" also matches "C:" and sets
                ' both BPXB and BPXC. For example, "BS:" on the seventh input line sets BPXB and
                ' BPXS to 7.
                If CfgReader.SynchON AndAlso (InStr(line, "C:") > 0 Or InStr(line, "S:") > 0 Or InStr(line, "E:") > 0 Or InStr(line, "B:") > 0) Then
                    If InStr(line, "BC:") > 0 Then BPXB = linecnt : BPXC = linecnt
                    If InStr(line, "BS:") > 0 Then BPXB = linecnt : BPXS = linecnt
                    If InStr(line, "BE:") > 0 Then BPXB = linecnt : BPXE = linecnt
                    If InStr(line, "C:") > 0 Then BPXC = linecnt
                    If InStr(line, "S:") > 0 Then BPXS = linecnt
                    If InStr(line, "E:") > 0 Then BPXE = linecnt
                    If InStr(line, "B:") > 0 Then BPXB = linecnt
                End If

                '''''HERE WE ARE STANDARDIZING THE C:|S:|E: TO BE INPUT INTO THE PARSER
                If InStr(line, "C:") > 0 Then
                    line = Replace(line, "C:", ":")
                End If
                If InStr(line, ":") > 0 Then line = Replace(line, ":", "")
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Parse.lineloc = linecnt
                lineCount = Parse.lineloc
                ' Parse.original keeps the line as it was before scanning, for the debug popup and
                ' as the result when RunScan(1) is off.
                Parse.original = line
                Dim out1 As String
                Dim out2 As String

                out1 = line
                out2 = line

                ' The first scan's output gets a vbCrLf and one pass of collapsing doubled breaks.
                ' Append at the end of the loop adds no separator, so line breaks in OUTSTR come
                ' only from text such as this appended vbCrLf.
                If CfgReader.RunScan(1) = True Then
                    sw3.Start()
                    Parse.RegexSR(line, "")
                    out1 = Parse.output
                    sw3.Stop()
                    out1 = out1 & vbCrLf
                    If InStr(out1, vbCrLf & vbCrLf) Then
                        out1 = Replace(out1, vbCrLf & vbCrLf, vbCrLf)
                    End If
                    line = out1
                Else
                    line = Parse.original
                End If

                ' The second scan works on the first scan's result when that scan ran. Collapsing
                ' three breaks and then two reduces runs of up to four to one: four become two
                ' after the first Replace and one after the second.
                If CfgReader.RunScan(2) = True Then

                    sw4.Start()
                    Parse.FindReplaceS(line, "")
                    line = Parse.parsed

                    line = Replace(line, vbCrLf & vbCrLf & vbCrLf, vbCrLf)
                    line = Replace(line, vbCrLf & vbCrLf, vbCrLf)
                    out2 = line
                    sw4.Stop()
                Else
                    line = line
                End If
                ''''COMPILATION OF SUBS
                If CfgReader.MergeSubs = True Then
                    ' Each line with M98 adds one use to the sub number in Parse.pvalue. It also
                    ' stores linecnt - 1, as text with Str's leading space, in the next SubLineCNT
                    ' slot.
                    If InStr(line, "M98") > 0 Then

                        SubPUse(Parse.pvalue) = SubPUse(Parse.pvalue) + 1
                        Parse.SLCnt = Parse.SLCnt + 1
                        Parse.SubLineCNT(Parse.SLCnt) = Str(linecnt - 1)
                    End If
                End If
                ' Shows each line before and after both scans. Answering No sets debugExit, which
                ' stops the popups for the remaining lines while processing goes on.
                If InStr(CfgReader.CustomID, "DEBUGX") > 0 And debugExit = False Then
                    ''message if debugXmode is on and debug off
                    ''FOR DEBUG FUNCTION
                    If InStr(out1, vbCrLf) = 0 Then
                        out1 = out1 & vbCrLf
                    End If
                    If InStr(out2, vbCrLf) = 0 Then
                        out2 = out2 & vbCrLf
                    End If

                    msgR = MsgBox("Formatted by <" & cl1 & ">" & vbCrLf & vbCrLf & "Original " & Str(linecnt) & ": " & Parse.original & vbCrLf & vbCrLf & "RunScan(1) = " & out1 & "RunScan(2) = " & out2 & vbCrLf & "CONTINUE?", MsgBoxStyle.YesNo Or MsgBoxStyle.SystemModal, "BackPlotX™ Formatting")

                    Select Case msgR
                        Case MsgBoxResult.No
                            debugExit = True
                        Case MsgBoxResult.Yes
                            debugExit = False
                        Case MsgBoxResult.Cancel
                            debugExit = False
                        Case Else
                            'do nothing
                    End Select
                    ''END FOR DEBUG FUNCTION

                End If

                ''' DXF CREATOR

                If CfgReader.DXFOutON Then DxfWriter.DxfOut()
                ' With SynchON each line is prefixed with its counter: Str(12) gives " 12", so
                ' "G01 X1." is stored as "12:G01 X1." after Trim.
                If CfgReader.SynchON Then OUTSTR.Append(Trim(Str(linecnt) & ":" & line)) Else OUTSTR.Append(Trim(line))
            Loop

            ''''IF SUBS ARE MERGED
            If CfgReader.MergeSubs = True Then
                ' Walks sub numbers 1 to 9999 in ascending order once the whole file is read, so
                ' every call site is already in OUTSTR.
                If Parse.SubContent Then
                    Dim SubCNT4 As Integer = 1
                    Do
                        ' Each pass replaces every call at once; a call to P1 leaves M98 P12 alone.
                        ' Later passes change text only if an inserted body calls the same number
                        ' again. Bodies are inserted in ascending number order, so a call to a
                        ' higher number inside a body is expanded later if that number is in use.
                        If Parse.SubStr(SubCNT4) <> "" And SubPUse(SubCNT4) <> 0 Then
                            For x = 1 To SubPUse(SubCNT4)
                                Parse.SubStr(SubCNT4) = Trim(Parse.SubStr(SubCNT4))
                                ' Replacing through a match evaluator inserts the body literally,
                                ' so "$" sequences in it are not read as group references. Both
                                ' spellings are replaced, with and without a space before P.
                                OUTSTR = New StringBuilder(Regex.Replace(OUTSTR.ToString(), "M98P" & Trim(Str(SubCNT4)) & "(?!\d)", Function(m) Trim(Parse.SubStr(SubCNT4))))
                                OUTSTR = New StringBuilder(Regex.Replace(OUTSTR.ToString(), "M98 P" & Trim(Str(SubCNT4)) & "(?!\d)", Function(m) Trim(Parse.SubStr(SubCNT4))))
                                If InStr(CfgReader.CustomID, "DEBUGX") > 0 Then CreateObject("WScript.Shell").Popup("Formatted by <" & cl1 & ">" & vbCrLf & vbCrLf & "Sub" & Str(SubCNT4) & vbCrLf & Parse.SubStr(SubCNT4), 2, "BackPlotX™ Sub String Formatting", 4096)
                            Next x
                        End If
                        SubCNT4 = SubCNT4 + 1
                    Loop Until SubCNT4 > 9999
                End If
            End If

            ' The .bpx starts with the optional RPXBYPASSED line and sync header, followed by all
            ' formatted lines in one WriteLine. Header values are the last marker lines found, or
            ' 0.
            If CfgReader.RPXBYPASSED Then writer.WriteLine("RPXBYPASSED")

            If CfgReader.SynchON = True Then
                writer.WriteLine("RPXHEADERSTART")
                writer.WriteLine("C=" & Trim(BPXC))
                writer.WriteLine("S=" & Trim(BPXS))
                writer.WriteLine("E=" & Trim(BPXE))
                writer.WriteLine("B=" & Trim(BPXB))
                writer.WriteLine("RPXHEADEREND")
            End If

            writer.WriteLine(OUTSTR)

            '''BEGIN DXF SAVE
            If CfgReader.DXFOutON Then
                ' UTF-8 without a byte-order mark. The file holds a 999 comment group and a single
                ' ENTITIES section wrapped around the entity text gathered in Parse.dxfoutput.
                Dim encoding = New System.Text.UTF8Encoding(False)
                Dim dxfoutputF As String = CStr(tempPath) & TempFName & ".dxf1"
                Dim dxfoutput As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(dxfoutputF, False, encoding)
                dxfoutput.WriteLine("999")
                dxfoutput.WriteLine("BACKPLOTX DXF")
                dxfoutput.WriteLine("0")
                dxfoutput.WriteLine("SECTION")
                dxfoutput.WriteLine("2")
                dxfoutput.WriteLine("ENTITIES")
                ' Adding "(EOF)" and removing it together with a preceding vbCrLf strips one
                ' trailing break; "...LINE" & vbCrLf becomes "...LINE", so WriteLine leaves no
                ' blank line before the closing 0/ENDSEC pair.
                Parse.dxfoutput = Parse.dxfoutput & "(EOF)"
                Parse.dxfoutput = Replace(Parse.dxfoutput, vbCrLf & "(EOF)", Nothing)
                dxfoutput.WriteLine(Parse.dxfoutput)
                dxfoutput.WriteLine("0")
                dxfoutput.WriteLine("ENDSEC")
                dxfoutput.WriteLine("0")
                dxfoutput.WriteLine("EOF")
                dxfoutput.Close()
            End If
            ' Closing flushes the .bpx and releases it, which the move and copy at the end need.
            reader.Close()
            writer.Close()

            '''clipboard and Show
            If CfgReader.ClipBoardON = True Then 'clipboard side
                If InStr(CfgReader.CustomID, "DEBUG") Then
                    Parse.clipoutput = oStr
                End If
                Parse.clipoutput = Parse.clipoutput

                ' A space is inserted after each BPXERROR in the clipboard text.
                If InStr(Parse.clipoutput, "BPXERROR") > 0 Then Parse.clipoutput = Replace(Parse.clipoutput, "BPXERROR", "BPXERROR ")
                If Parse.clipoutput <> Nothing Then
                    My.Computer.Clipboard.SetText(Parse.clipoutput)
                    ' When the given output path does not exist, cl2 falls back to the temp .rpin,
                    ' which is deleted to the Recycle Bin; cancelling that delete throws and ends
                    ' in the Catch. Windows paths ignore case, so ".rpin" names the same file as
                    ' ".RPIN".
                    If Not IO.File.Exists(cl2) Then cl2 = CStr(tempPath + TempFName + ".rpin")

                    If IO.File.Exists(CStr(tempPath) & TempFName & ".rpin") Then My.Computer.FileSystem.DeleteFile(cl2, UIOption.OnlyErrorDialogs, RecycleOption.SendToRecycleBin, UICancelOption.ThrowException)

                    CreateObject("WScript.Shell").Popup("Formatted by <" & cl1 & ">" & vbCrLf & vbCrLf & "Clipboard Text Available to Paste", 2, "BackPlotX™ Clipboard Utility", 4096)

                Else
                    My.Computer.Clipboard.Clear()
                    CreateObject("WScript.Shell").Popup("Formatted by <" & cl1 & ">" & vbCrLf & vbCrLf & "Clipboard Text EMPTY", 2, "BackPlotX™ Clipboard Utility", 4096)
                End If
            End If

            ' The same fallback and delete run when the clipboard is off. After an earlier delete
            ' the Exists check fails, so nothing more is removed.
            If Not IO.File.Exists(cl2) Then cl2 = CStr(tempPath + TempFName + ".rpin")
            If IO.File.Exists(CStr(tempPath) & TempFName & ".rpin") Then My.Computer.FileSystem.DeleteFile(cl2, UIOption.OnlyErrorDialogs, RecycleOption.SendToRecycleBin, UICancelOption.ThrowException)

            '''''
            ''SHOW SECTION
            If Parse.showON Then
                ' Only an empty show output produces a popup here. A CustomID containing DEBUG,
                ' DEBUGX included, first replaces that output with oStr.
                If InStr(CfgReader.CustomID, "DEBUG") Then
                    Parse.showoutput = oStr
                End If
                Parse.showoutput = Parse.showoutput
                If Parse.showoutput = Nothing Then
                    ''ONLY IF SHOW PARAMETER IS ON DOES MSGBOX DISPLAY
                    CreateObject("WScript.Shell").Popup("Formatted by <" & cl1 & ">" & vbCrLf & vbCrLf & "Show EMPTY", 2, "BackPlotX™ Show Utility", 4096)
                End If
            End If

            ' Output handling runs only if cl2 still names an existing file after the deletes
            ' above, or if a .dxf1 was written.
            If IO.File.Exists(cl2) Or IO.File.Exists(CStr(tempPath) & TempFName & ".dxf1") Then 'the process io file is by pass the cfg file.

                ' With the save on, the move below still needs the .bpx, so debug copies it.
                If InStr(CfgReader.CustomID, "DEBUGX") > 0 And Not CfgReader.BPXOUTPUT Then My.Computer.FileSystem.MoveFile(CStr(tempPath) & TempFName & ".bpx", OrigPath & "\" & OrigFNameONLY & ".bpx", True)
                If InStr(CfgReader.CustomID, "DEBUGX") > 0 And CfgReader.BPXOUTPUT Then My.Computer.FileSystem.CopyFile(CStr(tempPath) & TempFName & ".bpx", OrigPath & "\" & OrigFNameONLY & ".bpx", True)
                ''''SAVE BPX AFTER PROCESSING IF REQUESTED
                If CfgReader.BPXOUTPUT = True Then My.Computer.FileSystem.MoveFile(CStr(tempPath) & TempFName & ".bpx", OrigPath & "\" & OrigFNameONLY & CfgReader.BPXEXT, True)

                ' Both branches start the same editor executable from mworkspace with the saved
                ' file, quoted so that a path with spaces stays one argument; between them they
                ' run whenever BPXOUTPUT is set.
                If CfgReader.BPXOUTPUT = True And Not CfgReader.BPXEXT = ".bpx" Then
                    Process.Start(mworkspace & "\editNC13.exe", " """ & OrigPath & "\" & OrigFNameONLY & CfgReader.BPXEXT & """ ")
                End If
                If CfgReader.BPXOUTPUT = True And CfgReader.BPXEXT = ".bpx" Then
                    Process.Start(mworkspace & "\editNC13.exe", " """ & OrigPath & "\" & OrigFNameONLY & CfgReader.BPXEXT & """ ")
                End If
                ''''SAVE TMP AFTER PROCESSING IF NEED
                If IO.File.Exists(CStr(tempPath) & TempFName & ".tmp") And InStr(CfgReader.CustomID, "DEBUGXT") > 0 Then
                    My.Computer.FileSystem.CopyFile(CStr(tempPath) & TempFName & ".tmp", OrigPath & "\" & OrigFNameONLY & ".tmp", True)
                End If
                If Not IO.File.Exists(CStr(tempPath) & TempFName & ".tmp") And InStr(CfgReader.CustomID, "DEBUGXT") > 0 Then
                    My.Computer.FileSystem.CopyFile(CStr(tempPath) & TempFName & ".RPIN", OrigPath & "\" & OrigFNameONLY & ".RPIN", True)
                End If
                If CfgReader.DXFOutON = True Then
                    ' The DXF is named from tmpFName, which after an F: line is the source file's
                    ' base name rather than the temp name.
                    My.Computer.FileSystem.MoveFile(CStr(tempPath) & TempFName & ".dxf1", DesktopPath & "\" & tmpFName & ".dxf", True)
                End If
            End If

            sw1.Stop()

        Catch ex As Exception
            ' Application.Exit does not stop this method, so execution continues after End Try,
            ' where ErrorLevel 6 selects the failure report.
            ErrorLevel = 6
            CreateObject("WScript.Shell").Popup("Formatted by <" & cl1 & ">" & vbCrLf & vbCrLf & "BackplotX Exception" & vbCrLf & "Line" & Str(lineLocate) & vbCrLf & "Parse" & Str(ErrorTask), 3, "BackPlotX™", 4096)
            FileClose(1)
            Application.Exit()
        End Try

        ' Reports the outcome by ErrorLevel, with a 1-second popup for success and a 2-second one
        ' for failure.
        If InStr(CfgReader.CustomID, "DEBUGX") > 0 Then
            If ErrorLevel <> 6 Then
                CreateObject("WScript.Shell").Popup("Formatted by <" & cl1 & ">" & vbCrLf & vbCrLf & "COMPLETED SUCCESSFULLY", 1, "BackPlotX™ ", 4096)
            Else
                CreateObject("WScript.Shell").Popup("Formatted by <" & cl1 & ">" & vbCrLf & vbCrLf & "COMPLETED NOT SUCCESSFULL", 2, "BackPlotX™ ", 4096)
            End If
            FileClose(1)
            Application.Exit()
            Exit Sub
        End If
        ' Ends by killing its own process. DEBUGX runs leave through Exit Sub above instead.
        FileClose(1)
        ' Mono keeps registry writes in memory for up to 3 seconds, so the editor overrides are
        ' saved before the process kills itself.
        For Each editorKey In {"Software\editNC11\backplot", "Software\editNC12\backplot"}
            ' OpenSubKey returns Nothing for a missing key, and the ?. operator then skips the
            ' Flush.
            My.Computer.Registry.CurrentUser.OpenSubKey(editorKey)?.Flush()
        Next
        Process.GetCurrentProcess().Kill()
        Application.Exit()

    End Sub

End Module
