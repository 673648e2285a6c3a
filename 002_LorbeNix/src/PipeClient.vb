Imports System.IO
Imports System.IO.Pipes


Class PipeClient

	Private Const PipeName As String = "SelravioCPMPipe"

	''' <summary>
	''' Sends nothing unless the command line and working directory are non-empty and SessionID is 0
	''' or more, so the default of -1 makes the call do nothing.
	''' </summary>
	Public Shared Sub StartProc(Commandline As String, Workingdir As String, Optional SessionID As Integer = -1, Optional DisplayWindow As Boolean = True, Optional alternativePipe As String = "")
		On Error Resume Next
		If Commandline <> "" And Workingdir <> "" And SessionID > -1 Then
			Logge.logge("StartProc: " & Commandline)
			' The fields are joined with null characters. For example, " cmd.exe ", "C:\", 2 and
			' True give "start:cmd.exe", NUL, "C:\", NUL, "2", NUL, "true", because LCase turns
			' the Boolean's "True" into "true".
			Main("start:" & Trim(Commandline) & vbNullChar & Trim(Workingdir) & vbNullChar & Trim(SessionID) & vbNullChar & LCase(Trim(DisplayWindow)))
		End If
		Err.Clear()
	End Sub

	Public Shared Sub LogOff(SessionID As Integer, ActionID As Integer)
		On Error Resume Next
		If SessionID > -1 Then
			Logge.logge("Pipe LogOff:")
			' For example, session 3 and action 1 give "logoff:3", NUL, "1".
			Main("logoff:" & Trim(SessionID) & vbNullChar & Trim(ActionID))
		End If
		Err.Clear()
	End Sub

	''' <summary>
	''' Encrypts the whole command, sends it as one line, reads one reply line and decrypts the
	''' reply when it has the prefix. Main is set only after a reply has been read.
	''' </summary>
	Public Shared Function Main(SendString As String) As String
		On Error Resume Next
		Dim result As String = ""

		If Trim(SendString) <> "" Then
			Logge.logge("PipeClient SendString: " & SendString)
			Dim pipeStream = New NamedPipeClientStream(".", PipeName, PipeDirection.InOut, PipeOptions.None)
			SendString = "encrypted:" & servicehelper.encrypt(SendString, "ENCRYPTION_KEY_PLACEHOLDER")
			' Waits up to 999 ms. Under On Error Resume Next, a timeout falls through to the
			' IsConnected test, which logs the failure.
			pipeStream.Connect(999)
			If pipeStream.IsConnected Then
				Dim ssw As New StreamWriter(pipeStream)
				ssw.AutoFlush = True
				' Line breaks are swapped for a marker so that WriteLine sends the message as a
				' single line.
				If InStr(SendString, vbCrLf) > 0 Then
					SendString = Replace(SendString, vbCrLf, "{{{vbcrlf}}}")
				End If
				ssw.WriteLine(SendString)
				ssw = Nothing
				Dim ssr = New StreamReader(pipeStream)
				result = ssr.ReadLine()
				If InStr(result, "{{{vbcrlf}}}") > 0 Then
					result = Replace(result, "{{{vbcrlf}}}", vbCrLf)
				End If
				' Len minus 10 strips exactly the ten-character prefix. The marker is restored
				' before and after decryption, so line breaks in either layer come back.
				If servicehelper.Left(result, 10) = "encrypted:" Then
					result = servicehelper.Right(result, Len(result) - 10)
					result = servicehelper.decrypt(result, "ENCRYPTION_KEY_PLACEHOLDER")
				End If
				If InStr(result, "{{{vbcrlf}}}") > 0 Then
					result = Replace(result, "{{{vbcrlf}}}", vbCrLf)
				End If
				Logge.logge("Pipe Client Received: " & result)
				Main = result
				ssr = Nothing
			Else
				Logge.logge("Pipe Could not be connected")
			End If
			pipeStream.Dispose()
		End If
	End Function

End Class
