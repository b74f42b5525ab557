Imports System.IO.Ports
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Module Hardware


    Public Function IsProcessRunning(ByVal name As String) As Boolean
        For Each clsProcess As Process In Process.GetProcesses()
            ' This is a case-sensitive prefix match, so "note" also matches "notepad". Under Mono a
            ' process that ends before its name is read throws, and is passed over.
            Try
                If clsProcess.ProcessName.StartsWith(name) Then
                    Return True
                End If
            Catch ex As InvalidOperationException
            End Try
        Next
        Return False
    End Function

    Public Function ShowDriveInfo(ByVal drvpath)
        Dim objFSO
        Dim objDrive
        Dim strDrive
        strDrive = "Unknown"

        'Create a File System Object
        objFSO = CreateObject("Scripting.FileSystemObject")

        'Get the drive object based on the path.
        objDrive = objFSO.GetDrive(objFSO.GetDriveName(objFSO.GetAbsolutePathName(drvpath)))

        'Switch-case is to store the DriveType corresponding string to strDrive based on the DriveType of the input drive.
        Select Case objDrive.DriveType
            Case 0
                strDrive = "Unknown"
            Case 1
                strDrive = "Removable"
            Case 2
                strDrive = "Fixed"
            Case 3
                strDrive = "Network"
            Case 4
                strDrive = "CD-ROM"
            Case 5
                strDrive = "RAM Disk"
        End Select


        'Return the string containing the drive information.
        ' A drive that is not ready, such as an empty card reader, has no serial number to read.
        If Not objDrive.IsReady Then Return "Drive " & objDrive.DriveLetter & ": - " & strDrive
        Return "Drive " & objDrive.DriveLetter & ": - " & strDrive & "<BR>" & "SN: " & objDrive.SerialNumber
    End Function

    Public Function GetDriveSerialNumber() As String
        Dim fso As Object
        Dim d As Object
        Dim n As Long
        fso = CreateObject("Scripting.FileSystemObject")
        ' Uses the drive that holds the application's base directory, so the serial changes if the
        ' program runs from another volume.
        d = fso.GetDrive(fso.GetDriveName(System.AppDomain.CurrentDomain.BaseDirectory))
        If d.IsReady Then
            n = d.SerialNumber
        Else
            n = -1
        End If
        d = Nothing
        fso = Nothing
        ' A drive that is not ready gives -1, which Hex on a Long renders as "FFFFFFFFFFFFFFFF".
        GetDriveSerialNumber = Hex(n)
    End Function

    Public Function CpuId() As String
        Dim strComputerName As String
        strComputerName = "."

        Dim objWMIService1 As Object = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & strComputerName & "\root\cimv2")
        Dim objItems As Object = objWMIService1.ExecQuery("Select * from Win32_Processor")
        Dim objItem As Object

        Dim ids As String = ""
        For Each objItem In CType(objItems, IEnumerable)
            ids = ids & ", " & objItem.ProcessorId
        Next
        ' Drops the leading ", " added before the first ID, so two processors give "A, B". If WMI
        ' returns no processors, the result is an empty string.
        If (ids.Length > 0) Then ids = ids.Substring(2)

        Return ids
    End Function

    Public Function SystemSerialNumber() As String
        Dim objWMIService As Object = GetObject("WinMgmts:")
        Dim objItems As Object = objWMIService.InstancesOf("Win32_BaseBoard")
        Dim objItem As Object
        Dim result As String = ""
        For Each objItem In CType(objItems, IEnumerable)
            result &= ", " & objItem.SerialNumber
        Next
        ' Same trimming as CpuId. An empty string means no baseboard instance was returned.
        If (result.Length > 0) Then result = result.Substring(2)
        Return result
    End Function

    Function getMD5Hash(ByVal strToHash As String) As String
        Dim md5Obj As New MD5CryptoServiceProvider
        ' Characters outside ASCII are encoded as "?" before hashing.
        Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)

        bytesToHash = md5Obj.ComputeHash(bytesToHash)

        Dim strResult As String = ""

        For Each b As Byte In bytesToHash
            ' "x2" writes two lowercase hex digits per byte, so the 16-byte digest becomes 32
            ' characters.
            strResult += b.ToString("x2")
        Next
        Return strResult
    End Function

End Module
