Imports System.IO
Imports System.IO.Pipes
Imports System.Threading
Imports Selravio.Library

''' <summary>
''' The service's end of the pipe "SelravioCPMPipe" that PipeClient talks to: one line in, one line
''' out, both "encrypted:" + servicehelper.encrypt with line breaks sent as {{{vbcrlf}}}. get:, add:
''' and remove: work on the store OOPCache uses; start:, logoff:, doaction: and stopaction: act for
''' a session. One client is served at a time.
''' </summary>
Public Class PipeServer
    Private Const PipeName As String = "SelravioCPMPipe"
    Private Const PipeKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
    Private Monitor As CSPThread
    Private Running As Boolean = False
    Private Listener As Thread

    Public Sub New(ByVal CardMonitor As CSPThread)
        Monitor = CardMonitor
    End Sub

    Public Sub Start()
        Running = True
        Listener = New Thread(AddressOf Listen) With {.IsBackground = True}
        Listener.Start()
    End Sub

    ''' <summary>
    ''' Ends the listener; a last connection of its own wakes it from waiting.
    ''' </summary>
    Public Sub [Stop]()
        Running = False
        Try
            Using Wake As New NamedPipeClientStream(".", PipeName, PipeDirection.InOut)
                Wake.Connect(999)
            End Using
        Catch ex As Exception
        End Try
        Listener.Join(2000)
    End Sub

    ''' <summary>
    ''' The next listener is opened before a reply goes out, so the pipe never closes between two
    ''' clients and a client waiting meanwhile is served next.
    ''' </summary>
    Private Sub Listen()
        Dim Pipe As NamedPipeServerStream = Nothing
        Do While Running
            Try
                If Pipe Is Nothing Then Pipe = New NamedPipeServerStream(PipeName, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances)
                Pipe.WaitForConnection()
                Using Connected As NamedPipeServerStream = Pipe
                    Pipe = Nothing
                    If Running Then
                        Pipe = New NamedPipeServerStream(PipeName, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances)
                        Dim Request As String = New StreamReader(Connected).ReadLine()
                        Dim Writer As New StreamWriter(Connected) With {.AutoFlush = True}
                        Writer.WriteLine("encrypted:" & servicehelper.encrypt(Answer(Request).Replace(vbCrLf, "{{{vbcrlf}}}"), PipeKey))
                    End If
                End Using
            Catch ex As Exception
                Logge.logge("PipeServer: " & ex.Message)
            End Try
        Loop
        If Pipe IsNot Nothing Then Pipe.Dispose()
    End Sub

    ''' <summary>
    ''' Carries out one request line as PipeClient sends it and gives the reply text.
    ''' </summary>
    Public Function Answer(ByVal Request As String) As String
        On Error Resume Next
        Answer = ""
        Request = Replace(Request, "{{{vbcrlf}}}", vbCrLf)
        If servicehelper.Left(Request, 10) = "encrypted:" Then Request = servicehelper.decrypt(servicehelper.Right(Request, Len(Request) - 10), PipeKey)
        Request = Replace(Request, "{{{vbcrlf}}}", vbCrLf)
        Dim Command As String = LCase(Split(Request, ":")(0))
        Dim Argument As String = Mid(Request, Len(Command) + 2)
        Dim Parts() As String = Split(Argument, vbNullChar)
        Logge.logge("PipeServer Received: " & Command)
        Select Case Command
            Case "get"
                Answer = OOPCache.Value(Argument)
            Case "add"
                SyncLock OOPCache.Stack
                    OOPCache.Stack.AddToStack(Argument)
                End SyncLock
            Case "remove"
                SyncLock OOPCache.Stack
                    OOPCache.Stack.RemoveFromStack(Argument)
                End SyncLock
            Case "start"
                Answer = CStr(WtsApi.StartProcessInSession(CInt(Parts(2)), Parts(0), Parts(1), CBool(Parts(3))))
            Case "logoff"
                Call New Thread(AddressOf New LogOffClass(Parts).run).Start()
            Case "doaction"
                Call New Thread(AddressOf DoAction).Start(CInt(Parts(0)))
            Case "stopaction"
                OOPCache.StopActionSub(CInt(Parts(0))) = "true"
        End Select
        Err.Clear()
    End Function

    ''' <summary>
    ''' The card-removal action for a session, as a card pulled at the console would trigger it.
    ''' </summary>
    Private Sub DoAction(ByVal SessionID As Object)
        Monitor.ActionSub(SessionID, servicehelper.Remove_Action)
    End Sub
End Class
