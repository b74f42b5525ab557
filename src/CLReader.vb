Option Strict Off
Option Explicit On
Module CLReader
	Function Entry(ByVal Position As Integer, ByVal txt As String, ByVal delim As String) As String
		'********************************************************************************************
		'*** Entry(Position, Text$, Delimeter$) - Returns an entry from a delimeted string
		'********************************************************************************************
		'
		'PARAMETERS:
		'   Position     - The placehold of the desired substring
		'   Text         - The text to be searched by the delimeter
		'   Delimeter    - The delimeter that seperates that substrings
		'
		On Error Resume Next
		
		
		Dim Pointer, Begin As Integer
		Dim Count As Integer
		Dim Data As String
		
		Data = ""
		Count = 1
		Begin = 1
		' The extra space makes the last position a flush point, so the final entry is returned
		' without a trailing delimiter; the space itself is excluded because End stops one before
		' it.
		txt = txt & " " 
		
		For Pointer = 1 To Len(txt)
			If (Mid(txt,Pointer, 1) = delim) Or (Pointer=Len(txt)) Then 
				Dim End_Renamed As Integer
				End_Renamed = Pointer - 1
				'if end > begin then we had something Else we had nothing between two delimeters
				If (End_Renamed - Begin) < 0 Then
					Data = "" 
					Begin = Pointer + 1
					If Count = Position Then Exit For
				Else
					' Example: Entry(2, "a / b /c", "/") returns "b" after trimming.
					Data = Trim(Mid(txt,Begin, (End_Renamed-Begin) + 1))
					If Count = Position Then
						Entry = Data
						Exit Function
					End If
					Begin = Pointer + 1
				End If
				Count = Count + 1
				End If
		Next Pointer
		
		Entry = Data
		
	End Function
	
	Function NumEntries(ByVal txt As String, ByVal delim As String) As Integer
		'********************************************************************************************
		'*** NumEntries(txt, Delimeter$) - Returns the number of entries in a delimeted string
		'********************************************************************************************
		'
		'PARAMETERS:
		'   Text  - The text to be searched
		'   Delimeter   - The delimeter that seperates that substrings
		'
		On Error Resume Next
		
		
		Dim Pointer, count As Integer
		
		count = 1
		' Windows as long as the delimiter are compared from the first character, so "/a/b" gives
		' 3, with the empty text before the first slash as entry 1.
		For Pointer = 1 To Len(txt)
			If (Mid(txt,Pointer, Len(delim)) = delim) Then count = count + 1
		Next Pointer
		NumEntries = count
	End Function
	
	
	Function NumEntries1(ByVal txt As String, ByVal delim As String) As Integer
		'********************************************************************************************
		'*** NumEntries(txt, Delimeter$) - Returns the number of entries in a delimeted string
		'********************************************************************************************
		'
		'PARAMETERS:
		'   Text  - The text to be searched
		'   Delimeter   - The delimeter that seperates that substrings
		'
		On Error Resume Next
		
		
		Dim Pointer, count As Integer
		
		count = 1
		' The result is occurrences plus one: "a/b/c" gives 3, an empty string gives 1.
		For Pointer = 1 To Len(txt)
			If (Mid(txt,Pointer, 1) = delim) Then count = count + 1
		Next Pointer
		NumEntries1 = count
	End Function
	
	
	Function NumEntries2(ByVal txt As String, ByVal delim As String) As Integer
		'********************************************************************************************
		'*** NumEntries(txt, Delimeter$) - Returns the number of entries in a delimeted string
		'********************************************************************************************
		'
		'PARAMETERS:
		'   Text  - The text to be searched
		'   Delimeter   - The delimeter that seperates that substrings
		'
		On Error Resume Next
		
		
		Dim Pointer, count As Integer
		
		count = 1
		For Pointer = 2 To Len(txt)
			If (Mid(txt,Pointer, 2) = delim) Then count = count + 1
		Next Pointer
		NumEntries2 = count
	End Function
	
	Sub ParseCommandLine()
		'get the first word from the command line invoking this screen
		'it is used by the screen to figure out what record it needs to edit

		'Add more parameters as nessasary
		On Error Resume Next


		Dim i, begin, temp, finish As Integer
		Dim cmdline As String
		Dim param As String

		' Entry 1 is the text before the first slash, so switches start at entry 2.
		For i = 2 To NumEntries(Command, "/")
			' Only the first word after the slash is the switch name: "/PARAM1 foo" gives
			' "PARAM1".
			param = Trim(Entry(1, Entry(i, Command, "/"), " "))



			For temp = 1 To Len(Command)
				If Mid(Command, temp, Len(param)) = param Then
					begin = temp
					' Running to Len + 1 lets the end of the command line close the last switch's
					' value.
					For finish = temp + (Len(param)) To Len(Command) + 1
						If (Mid(Command, finish, 1) = "/") Or (finish = Len(Command) + 1) Then
							' The value is the trimmed text between the switch name and the next
							' slash, "foo" above.
							cmdline = Trim(Mid(Command, begin + Len(param), finish - begin - Len(param)))
							Exit For
						End If
					Next 
					Exit For
				End If
			Next 


			' UCase makes switch names case-insensitive.
			Select Case UCase(param)
				Case "PARAM1"
					MsgBox("PARAM1",MsgBoxStyle.OkOnly)
				Case "PARAM2"
					MsgBox("PARAM2",MsgBoxStyle.OkOnly)
				Case "PARAM3"
					MsgBox("PARAM3",MsgBoxStyle.OkOnly)
			End Select

		Next 

	End Sub
End Module
