' Sends commands to a local named-pipe server and returns its one-line reply. StartProc and LogOff
' build NUL-separated command strings prefixed with a verb and hand them to Main. Main encrypts
' the text, connects, writes one line, reads one line, and decrypts a reply marked "encrypted:".
' On Error Resume Next suppresses failures, which then yield no result.
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Pipes
Imports System.Security.Permissions
Imports System.Security.Principal

Imports Microsoft.Win32
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices


Class PipeClient
    ''' <summary>
    ''' Must match the name the server listens on.
    ''' </summary>
    Private Const PipeName As String = "SelravioCPMPipe"


    Public Shared Sub StartProc(ByVal Commandline As String, ByVal Workingdir As String, Optional ByVal SessionID As Integer = -1, Optional ByVal DisplayWindow As Boolean = True, Optional ByVal alternativePipe As String = "")

        On Error Resume Next
        ' All three checks are needed, and SessionID defaults to -1, so nothing is sent unless the
        ' caller passes a session.
        If Commandline <> "" And Workingdir <> "" And SessionID > -1 Then
            Logge.logge("StartProc: " + Commandline)
            ' For example, "cmd.exe", "C:\", 1 and True become "start:cmd.exe", NUL, "C:\", NUL,
            ' "1", NUL, "true".
            Main("start:" & Trim(Commandline) & Chr(0) & Trim(Workingdir) & Chr(0) & Trim(SessionID) & Chr(0) & LCase(Trim(DisplayWindow)))
        End If
        Err.Clear()

    End Sub
    Public Shared Sub LogOff(ByVal SessionID As Integer, ByVal ActionID As Integer)

        On Error Resume Next
        If SessionID > -1 Then
            Logge.logge("Pipe LogOff:")
            Main("logoff:" & Trim(SessionID) & Chr(0) & Trim(ActionID))
        End If
        Err.Clear()

    End Sub


    Public Shared Function Main(ByVal SendString As String) As String

        On Error Resume Next
        Dim Result As String = ""
        If Trim(SendString) <> "" Then
            Logge.logge("PipeClient SendString: " + SendString)
            Dim clientStream As New NamedPipeClientStream("localhost", PipeName, PipeDirection.InOut, PipeOptions.None)

            SendString = "encrypted:" & servicehelper.encrypt(SendString, "YOUR_PIPE_KEY")
            ' Waits up to 999 ms. On timeout the exception is skipped and IsConnected stays False.
            clientStream.Connect(999)

            If clientStream.IsConnected Then
                Dim ssw As New StreamWriter(clientStream)
                ssw.AutoFlush = True
                ' Swapping CRLF for a token keeps the message on one line for the server's line
                ' read.
                If InStr(SendString, vbCrLf) > 0 Then
                    SendString = Replace(SendString, vbCrLf, "{{{vbcrlf}}}")
                End If
                ssw.WriteLine(SendString)
                ssw = Nothing

                Dim ssr As New StreamReader(clientStream)

                Result = ssr.ReadLine()
                If InStr(Result, "{{{vbcrlf}}}") > 0 Then
                    Result = Replace(Result, "{{{vbcrlf}}}", vbCrLf)
                End If

                ' The reply is decrypted only when it carries the 10-character prefix; plain
                ' replies pass through.
                If servicehelper.Left(Result, 10) = "encrypted:" Then
                    Result = servicehelper.Right(Result, Len(Result) - 10)
                    Result = servicehelper.decrypt(Result, "YOUR_PIPE_KEY")
                End If


                ' Tokens restored from the decrypted text become real line breaks here.
                If InStr(Result, "{{{vbcrlf}}}") > 0 Then
                    Result = Replace(Result, "{{{vbcrlf}}}", vbCrLf)
                End If
                Logge.logge("Pipe Client Received: " + Result)

                ' Assigned only when connected; otherwise the function returns Nothing.
                Main = Result

                ssr = Nothing
            Else
                Logge.logge("Pipe Could not be connected")
            End If
            clientStream.Dispose()
        End If
    End Function
End Class
