''' <summary>
''' Each instance carries one job number fixed by the constructor, and run is the only entry point
''' that dispatches it.
''' </summary>
Public Class WorkerThread

    ''' <summary>
    ''' 130 pulls a queued command string from the ini file, 131 disconnects sessions for
    ''' "demo.user", and any other number is only written to the event log as a numbered job.
    ''' </summary>
    Private JobCommand As Integer

    Sub New(ByVal Command As Integer)
        MyBase.New()

        On Error Resume Next

        JobCommand = Command

        Err.Clear()
    End Sub

    Public Sub run()
        DoWork()
    End Sub


    ''' <summary>
    ''' Each DoWork overload has its own flag, so a call that re-enters the same overload while it
    ''' is busy is skipped without notice; because of On Error Resume Next an error still falls
    ''' through to the reset line, and later calls run again.
    ''' </summary>
    Dim DoWorkLock1 As Boolean = False
    Dim DoWorkLock2 As Boolean = False
    Dim DoWorkLock3 As Boolean = False


    Private Sub DoWork()
        On Error Resume Next

        If DoWorkLock1 = False Then
            DoWorkLock1 = True
            Dim CommandSTR As String = ""

            Select Case JobCommand

                Case 130
                    CommandSTR = ""

                    ' The command is read first, with at most 1024 characters, and both the
                    ' command and commandlock keys are then blanked and deleted, so a later 130
                    ' job cannot pick up the same command again.
                    CommandSTR = inihandler.ReadValue("global", "command", "", servicehelper.CredentialServiceIni, 1024)
                    inihandler.WriteValue("global", "command", "", servicehelper.CredentialServiceIni)
                    inihandler.DeleteKey("global", "command", servicehelper.CredentialServiceIni)
                    inihandler.WriteValue("global", "commandlock", "", servicehelper.CredentialServiceIni)
                    inihandler.DeleteKey("global", "commandlock", servicehelper.CredentialServiceIni)


                    ' An empty read means no command was queued, so nothing is logged.
                    If CommandSTR <> "" Then
                        Call DoWork(CommandSTR)
                    End If

                    CommandSTR = ""
                Case 131
                    Selravio.Library.SelravioFunctions.DisconnectSessions("demo.user", "")
                Case Else
                    ' JobCommand is an Integer, so this goes to the numeric overload.
                    Call DoWork(JobCommand)
            End Select


            DoWorkLock1 = False
        End If

        Err.Clear()
    End Sub

    Private Sub DoWork(ByVal CommandSTR As String)
        On Error Resume Next

        If DoWorkLock2 = False Then
            DoWorkLock2 = True
            ' The command text is only recorded together with the current managed thread id; no
            ' other action is taken on it.
            servicehelper.WriteEventLog("Doing Job Command: " & CommandSTR & " in Thread: " & System.Threading.Thread.CurrentThread.ManagedThreadId, "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)

            DoWorkLock2 = False
        End If

        Err.Clear()
    End Sub
    Private Sub DoWork(ByVal CommandNumber As Integer)
        On Error Resume Next

        If DoWorkLock3 = False Then
            DoWorkLock3 = True
            servicehelper.WriteEventLog("Doing Job Number: " & CommandNumber & " in Thread: " & System.Threading.Thread.CurrentThread.ManagedThreadId, "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)

            DoWorkLock3 = False
        End If

        Err.Clear()
    End Sub
End Class
