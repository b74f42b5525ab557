Option Explicit On

Module CfgReader
    Public CustomID As String
    Public ResellerID As String
    Public RunScan(2) As Boolean
    Public RunScanBoolean(2) As Boolean

    Public FindPS(200) As String
    Public FindPSO(200) As String
    Public ReplacePS(200) As String

    Public FindS(200) As String
    Public FindSO(200) As String
    Public ReplaceS(200) As String

    Public SSStr(200) As String

    Public rscnt1 As Integer      'regexstr count
    Public rscnt2 As Integer      'string substitution count
    Public rscnt3 As Integer
    Public rscnt4 As Integer      'string suppression

    Public SynchON As Boolean = True
    Public RPXBYPASSED As Boolean = False
    Public BPXOUTPUT As Boolean = False
    Public BPXOUTPUTE As Boolean = False
    Public updateON As Boolean = False

    Public cfgnum As Integer
    Public cfglabel As String
    Public cfgstring As String
    Public comment As String
    Public commentvalue As String
    Public macro As String
    Public macrovalue As String
    Public solve As String
    Public solvevalue As String
    Public timeword As String
    Public timeformat As String
    Public timevalue As String

    Public dateword As String
    Public dateformat As String
    Public datevalue As String

    Public arctype As String
    Public machinetype As String

    Public firstchar(36) As String      'bug fix -changed 25 to 36 11/15/23
    Public charformat(36) As String     'bug fix -changed 25 to 36 11/15/23
    Public charformat2(36) As String    'bug fix -changed 25 to 36 11/15/23
    Public charmath(36) As String       'bug fix -changed 25 to 36 11/15/23

    Public regexstr(400) As String     'regular expression strings (ucbrowse compliant)
    Public regexreplace(400) As String

    Public gcodereplace(200) As String
    Public mcodereplace(200) As String

    Public StripComment1 As Boolean
    Public StripComment2 As Boolean
    Public StripComment3 As Boolean
    Public SeqnoOn As Boolean
    Public SeqnoOn1 As Boolean          'original on status
    Public SpaceOn As Boolean           'flips each display new line
    Public SpaceOn1 As Boolean          'original on status
    Public Spaces As String             '9/13/23 bugfix for line spacing

    Public SetARCijk0 As Boolean
    Public BPXEXT As String
    Public MergeSubs As Boolean
    Public MergeRepeats As Boolean
    Public DXFOutON As Boolean
    Public ClipBoardON As Boolean

    'used for CFG file generation checksum
    Public remheaderboolean As Boolean
    Public remheaderstr As String

    ''' <summary>
    ''' Parses one config line per call into these module-level settings, so state builds up across
    ''' calls. A line reads "number. label? value": "104. Swap? G0, G1" splits into "104", "Swap"
    ''' and "G0, G1".
    ''' </summary>
    Public Sub CfgParse(ByVal value As Object)
        'converts *.cfg file to all rule types
        Dim sr() As String      'substrings parsed portion of cfgline
        ' Only ". " and "? " split, so decimals such as "4.3" stay whole.
        Dim splitdelimiter() As String = {". ", "? "}  '6/22/23 - added insert(s) to change delimiters in CfgV13.0.
        Dim i As Integer, tcnt As Integer
        Dim cfgln As String, cfgln1 As String

        'get a config line
        cfgln = CStr(value)
        'split into substrings
        sr = value.Split(splitdelimiter, StringSplitOptions.RemoveEmptyEntries)
        tcnt = 1
        ' Every call clears this flag, whatever the line holds.
        ClipBoardON = False

        ' A line with nothing between its delimiters, such as "? ", runs no case.
        cfgnum = -1
        For Each cfgln1 In sr
            Console.WriteLine(cfgln1)
            'initialize cfg variables
            cfglabel = ""
            cfgstring = ""
            'parse the value and look for cfg data
            If InStr(cfgln, ". ") < 6 And InStr(cfgln, "?") And cfgln <> "" Then
                ' Val returns 0 for a non-numeric part, which sends the line to case 0.
                If tcnt = 1 Then cfgnum = CInt(Val(Trim(cfgln1)))
                If tcnt = 2 Then cfglabel = Trim(cfgln1)
                If tcnt = 3 Then cfgstring = Trim(cfgln1)
            Else
                cfgnum = -1
                cfglabel = ""
                cfgstring = ""
            End If
            tcnt = tcnt + 1
        Next

REDOSWITCH:
        '-------------------- SELECT STATEMENT -----------------------
        Select Case cfgnum
            Case 0
                'reseller ID for custom config files, if used
                CustomID = cfgstring
                ' Any non-empty ID ends up as ResellerID; only an empty one falls back to the
                ' built-in contact block.
                If IsNumeric(CustomID) Then ResellerID = CustomID Else ResellerID = ""
                If CustomID <> "" And IsNumeric(CustomID) = False Then ResellerID = CustomID
                If Len(ResellerID) = 0 Then ResellerID = ""
                If ResellerID <> "" Then ResellerID = vbCrLf & vbCrLf & ResellerID
                If ResellerID = "" Then ResellerID = vbCrLf & vbCrLf & "JalleTec LLC" & vbCrLf &
                                "PO Box 100" & vbCrLf & "Anytown, ST 00000" & vbCrLf &
                                "Ph (555)555-0100" & vbCrLf & "www.vendor.example" &
                                vbCrLf & "sales@vendor.example"

                ' Literal "crlf" in the ID becomes a line break, so multi-line contact text fits
                ' on one config line.
                If InStr(ResellerID, "crlf") > 0 Then ResellerID = Replace(ResellerID, "crlf", vbCrLf)

                ' A numeric ID suppresses the popup; an empty or non-numeric ID shows it.
                If CustomID = "" Or IsNumeric(CustomID) = 0 Then
                    ' The popup closes itself after 2 seconds; 4096 makes it system modal so it
                    ' stays on top.
                    CreateObject("WScript.Shell").Popup("Powered by Re-Post" & ChrW(8482) & " Technology" & vbCrLf &
                                                        "For machine template support contact:" & ResellerID & vbCrLf &
                                                        vbCrLf &
                                                        "BackPlotX" & ChrW(8482) & " is a product of JalleTec LLC (vendor.example)" & vbCrLf &
                                                        "Copyright 2023 by JalleTec LLC USA", 2, "BackPlotX" & ChrW(8482) & " Custom Machine Template", 0 + 4096)
                End If
            Case 1 To 26            'first char replacment rules
                'string conversion rules
                If InStr(cfgstring, ",") > 0 And cfgstring <> "" Then
                    cfgstring = Trim(cfgstring)
                    ' With a comma the format is the text after it: "X, 0.000" gives "X" and
                    ' "0.000".
                    firstchar(cfgnum) = CStr(cfgstring.Chars(0))
                    i = InStr(cfgstring, ",")
                    charformat(cfgnum) = Trim(Right(cfgstring, Len(cfgstring) - i))
                    charformat2(cfgnum) = charformat(cfgnum)
                Else
                    cfgstring = Trim(cfgstring)
                    ' Left gives "" for a rule without a value, which then takes the default
                    ' format.
                    firstchar(cfgnum) = Left(cfgstring, 1)
                    charformat(cfgnum) = cfgstring
                    ' Without a comma every occurrence of the first character is removed, so
                    ' "X0.000" gives "0.000".
                    charformat(cfgnum) = Replace(charformat(cfgnum), firstchar(cfgnum), "")
                    charformat2(cfgnum) = charformat(cfgnum)
                End If
                ' An empty string equals Nothing in VB, so an empty format also takes this
                ' default. Its three sections cover positive, negative and zero: 1.5 shows as
                ' "1.5" and 0 as "0".
                If charformat(cfgnum) = Nothing Then
                    charformat(cfgnum) = "######.######;-######.######;0"
                    charformat2(cfgnum) = charformat(cfgnum)
                End If
            Case 27 To 36            'first char math replacements
                'string conversion rules
                If InStr(cfgstring, ",") > 0 And cfgstring <> "" Then
                    cfgstring = Trim(cfgstring)
                    firstchar(cfgnum) = CStr(cfgstring.Chars(0))
                    ' Math rules split at the first space, not the comma, then drop the first
                    ' character: "A, *2" gives "*2". These rules get no default format.
                    i = InStr(cfgstring, " ")
                    charformat(cfgnum) = Trim(Right(cfgstring, Len(cfgstring) - i))
                    charformat(cfgnum) = Replace(charformat(cfgnum), firstchar(cfgnum), "")
                    charformat2(cfgnum) = charformat(cfgnum)
                Else
                    firstchar(cfgnum) = Left(cfgstring, 1)
                    charformat(cfgnum) = cfgstring
                    charformat(cfgnum) = Replace(charformat(cfgnum), firstchar(cfgnum), "")
                    charformat2(cfgnum) = charformat(cfgnum)
                End If
            Case 37 To 38           'no idea ????? probably nothing.... 7/12/23
            Case 50
                'default machine type reset
                machinetype = "MILL"
                If cfgstring <> "" Then machinetype = Trim(cfgstring)
            Case 51 'used for bpx file first line save "unrecognized config line" - 4/15/23
            Case 52 'used for bpx file first line save "unrecognized config line" - 4/15/23 
            Case 53
                'default turn space returns on or off
                SpaceOn = True
                ' Flag values are compared exactly and case-sensitively. Only "Y" turns these on,
                ' so "y" or "yes" turns them off.
                If cfgstring = "Y" Then
                    SpaceOn = True
                    SpaceOn1 = True
                    Spaces = Space(1)
                Else
                    SpaceOn = False
                    SpaceOn1 = False
                    Spaces = Space(0)
                End If
            Case 54
                'default turn code sequence numbers on or off
                SeqnoOn = True
                If cfgstring = "Y" Then
                    SeqnoOn = True
                Else
                    SeqnoOn = False
                End If
            Case 55 'no idea .... probably nothing
            Case 56 'no idea .... probably nothing
            Case 57 'no idea .... probably nothing
            Case 58
                'default strip comments from - Default
                StripComment1 = False
                If cfgstring = "Y" Then
                    StripComment1 = True
                Else
                    StripComment1 = False
                End If
            Case 59
                'default strip comments from - Reserved
                StripComment2 = False
                If cfgstring = "Y" Then
                    StripComment2 = True
                Else
                    StripComment2 = False
                End If
            Case 60
                'default strip comments from - digit label
                StripComment3 = False
                If cfgstring = "Y" Then
                    StripComment3 = True
                Else
                    StripComment3 = False
                End If
            Case 61 'no idea .... probably nothing
            Case 62
                'ARC command format I, IJ or IK
                arctype = "I"
                If cfgstring <> "" Then
                    arctype = Trim(cfgstring)
                End If
            Case 63
                'OPTION TO SET ARC IJ OR IK = 0
                If Trim(cfgstring) = "Y" Then
                    SetARCijk0 = True
                Else
                    SetARCijk0 = False
                End If
            Case 64
                'OPTION TO MERGE SUBRUTINES BEFORE PROCESSING - default is on
                If Trim(cfgstring) = "Y" Then
                    MergeSubs = True
                Else
                    MergeSubs = False
                End If
            Case 65
                'OPTION TO MERGE REPEATS BEFORE PROCESSING - default is on
                If Trim(cfgstring) = "Y" Then
                    MergeRepeats = True
                Else
                    MergeRepeats = False
                End If
            Case 66
                'OPTION TO OUTPUT DXF FILE AFTER CONVERSION TO SVG
                If Trim(cfgstring) = "Y" Then
                    DXFOutON = True
                Else
                    DXFOutON = False
                End If
            Case 67
                'SCAN PROGRAM FOR ERRORS - default is on
                If Trim(cfgstring) = "N" Then
                    RunScan(1) = False
                Else
                    RunScan(1) = True
                End If
            Case 68
                'SCAN FOR CORRECT M AND G CODES - default is on
                If Trim(cfgstring) = "N" Then
                    RunScan(2) = False
                Else
                    RunScan(2) = True
                End If
            Case 69
                'SYNCH SORTBOX OFF OR ON
                If Trim(cfgstring) = "N" Then
                    SynchON = False
                Else
                    SynchON = True
                End If
            Case 70
                'TURN RPX PROCESSOR ON OR OFF - added 4/15/23
                If Trim(cfgstring) = "Y" Then
                    RPXBYPASSED = True
                Else
                    RPXBYPASSED = False
                End If
            Case 71
                'TURN BPX OUTPUT ON OR OFF  - added 4/15/23
                If Trim(cfgstring) = "Y" Then
                    BPXOUTPUT = True
                Else
                    BPXOUTPUT = False
                End If
            Case 72
                'SUPRESS BPX HEADER FROM FILE A REMAX FOR EXAMPLE - added 11/5/23
                If Trim(cfgstring) <> vbNullString Then
                    remheaderboolean = True
                    remheaderstr = Trim(cfgstring)
                Else
                    remheaderboolean = False
                    remheaderstr = Nothing
                End If
            Case 73
                'TURN BPXE OUTPUT ON OR OFF  - added 10/18/23
                If Trim(cfgstring) = "Y" Then
                    BPXOUTPUTE = True
                Else
                    BPXOUTPUTE = False
                End If
            Case 74
                'SET BPX DEFAULT EXTENTION  - added 8/31/23 added into cfg file option 11/15/23
                If InStr(cfgstring, ".") > 0 And Len(cfgstring) > 0 Then
                    cfgstring = Trim(cfgstring)
                    BPXEXT = cfgstring
                Else
                    BPXEXT = ".bpx"
                End If
            Case 100 To 499
                'regular expression search & replace macros
                rscnt1 = rscnt1 + 1
                ' The slot is cfgnum - 99, so 100 maps to 1 and 499 to 400.
                regexstr(cfgnum - 100 + 1) = ""
                regexreplace(cfgnum - 100 + 1) = ""
                If cfgnum >= 100 And cfgnum <= 499 And InStr(cfgln, ".") < 6 And
                    InStr(cfgln, "?") And cfgstring <> "" Then 'remove crap from table (1st five lines)
                    cfgstring = Trim(cfgstring)
                    ' Splits at the first comma, so the pattern cannot hold a comma but the
                    ' replacement can. With no comma the replacement is Nothing.
                    i = InStr(cfgstring, ",")
                    If i Then regexreplace(cfgnum - 100 + 1) = Trim(Right(cfgstring, Len(cfgstring) - i))
                    If i Then regexstr(cfgnum - 100 + 1) = Trim(Left(cfgstring, i - 1))
                    If i = 0 Then regexstr(cfgnum - 100 + 1) = Trim(cfgstring)
                    If i = 0 Then regexreplace(cfgnum - 100 + 1) = Nothing
                End If
            Case 500 To 699
                'string substitutions
                rscnt2 = rscnt2 + 1
                If cfgnum >= 500 And cfgnum <= 699 And InStr(cfgln, ".") < 6 And
                    InStr(cfgln, "?") And cfgstring <> "" Then 'remove crap from table (1st five lines)
                    cfgstring = Trim(cfgstring)
                    i = InStr(cfgstring, ",")
                    ' Maps 500 to 699 onto slots 1 to 200. Slots are not cleared first, so an
                    ' empty value keeps the earlier entry.
                    If i Then ReplaceS(cfgnum - 500 + 1) = Trim(Right(cfgstring, Len(cfgstring) - i))
                    If i Then FindS(cfgnum - 500 + 1) = Trim(Left(cfgstring, i - 1))
                    If i = 0 Then FindS(cfgnum - 500 + 1) = Trim(cfgstring)
                    If i = 0 Then ReplaceS(cfgnum - 500 + 1) = Nothing
                End If
            Case 700 To 899
                'string suppression rules
                rscnt4 = rscnt4 + 1
                If cfgnum >= 700 And cfgnum <= 899 And InStr(cfgln, ".") < 6 And
                    InStr(cfgln, "?") And cfgstring <> "" Then 'remove crap from table (1st five lines)
                    cfgstring = Trim(cfgstring)
                    ' Keeps the whole trimmed value; 700 to 899 map onto slots 1 to 200.
                    If cfgstring <> "" Then SSStr(cfgnum - 700 + 1) = Trim(Right(cfgstring, Len(cfgstring)))
                End If
            Case 1000
                'ARC OVERRIDE SETTING IN EDITNC
                If InStr(cfgln, ".") < 6 And
                    InStr(cfgln, "?") And cfgstring <> "" Then 'remove crap from table (1st five lines)
                    ' Only the exact strings "0" to "4" pass; anything else leaves the registry
                    ' untouched.
                    If cfgstring = "0" Or cfgstring = "1" Or cfgstring = "2" Or cfgstring = "3" Or cfgstring = "4" Then
                        ' The value goes only to editors that are running, and both keys are
                        ' written when both run. An Integer is stored as a DWORD.
                        Dim num As Integer = CInt(Val(Trim(cfgstring)))
                        'CHECK IF EDITNC IS RUNNNG
                        If IsProcessRunning("editNC11") = True Then
                            'UPDATE EDITNC VIA REGISTRY
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\editNC11\backplot", "ArcOverride", num)
                        End If
                        If IsProcessRunning("editNC12") = True Then
                            'UPDATE EDITNC VIA REGISTRY
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\editNC12\backplot", "ArcOverride", num)
                        End If
                    End If
                End If
            Case 1001
                'A-AXIS OVERRIDE MODE
                If InStr(cfgln, ".") < 6 And
                    InStr(cfgln, "?") And cfgstring <> "" Then 'remove crap from table (1st five lines)
                    ' Only "0" or "1" pass for the axis and lathe modes.
                    If cfgstring = "0" Or cfgstring = "1" Then
                        Dim num As Integer = CInt(Val(Trim(cfgstring)))
                        'CHECK IF EDITNC IS RUNNNG
                        If IsProcessRunning("editNC11") = True Then
                            'UPDATE EDITNC VIA REGISTRY
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\editNC11\backplot", "AAxisYN", num)
                        End If
                        If IsProcessRunning("editNC12") = True Then
                            'UPDATE EDITNC VIA REGISTRY
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\editNC12\backplot", "AAxisYN", num)
                        End If
                    End If
                End If
            Case 1002
                'B-AXIS OVERRIDE MODE
                If InStr(cfgln, ".") < 6 And
                    InStr(cfgln, "?") And cfgstring <> "" Then 'remove crap from table (1st five lines)
                    If cfgstring = "0" Or cfgstring = "1" Then
                        Dim num As Integer = CInt(Val(Trim(cfgstring)))
                        'CHECK IF EDITNC IS RUNNNG
                        If IsProcessRunning("editNC11") = True Then
                            'UPDATE EDITNC VIA REGISTRY
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\editNC11\backplot", "BAxisYN", num)
                        End If
                        If IsProcessRunning("editNC12") = True Then
                            'UPDATE EDITNC VIA REGISTRY
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\editNC12\backplot", "BAxisYN", num)
                        End If
                    End If
                End If
            Case 1003
                'LATHE MODE 2D/3D
                If InStr(cfgln, ".") < 6 And
                    InStr(cfgln, "?") And cfgstring <> "" Then 'remove crap from table (1st five lines)
                    If cfgstring = "0" Or cfgstring = "1" Then
                        Dim num As Integer = CInt(Val(Trim(cfgstring)))
                        'CHECK IF EDITNC IS RUNNNG
                        If IsProcessRunning("editNC11") = True Then
                            'UPDATE EDITNC VIA REGISTRY
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\editNC11\backplot", "LatheOpts", num)
                        End If
                        If IsProcessRunning("editNC12") = True Then
                            'UPDATE EDITNC VIA REGISTRY
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\editNC12\backplot", "LatheOpts", num)
                        End If
                    End If
                End If
        End Select

        'set to default value
        If BPXEXT = Nothing Then BPXEXT = ".bpx"
    End Sub
End Module
