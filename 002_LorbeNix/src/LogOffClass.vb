''' <summary>
''' Carries out a session action for one session. The constructor stores a string array. run reads a
''' session ID and an action code from the first two entries, then disconnects, logs off, shuts down
''' or reboots. Afterwards it clears the pending action flag held in OOPCache for that session.
''' </summary>
Public Class LogOffClass
    Private ParaCache() As String

    Public Sub New(Para() As String)
        ParaCache = Para
    End Sub

    Public Sub run()
        On Error Resume Next
        Dim MySessionID As Integer = -1
        Dim MyAction As Integer = 1

        ' If either entry is missing or not numeric, the error is skipped and the default stays. A
        ' bad ID stays -1 and skips everything, while a bad action stays 1, which means
        ' disconnect.
        MySessionID = CType(ParaCache(0), Integer)
        MyAction = CType(ParaCache(1), Integer)

        If MySessionID > -1 Then
            If MyAction > 0 Then
                ' Only codes 1 to 4 act; action 7, for example, skips straight to the flag reset
                ' below.
                If MyAction < 5 Then
                    Call Threading.Thread.Sleep(1000)

                    Select Case MyAction

                        Case 1
                            Call Selravio.Library.WtsApi.DisconnectSession(MySessionID, False)
                        Case 2
                            Call Selravio.Library.SelravioFunctions.KillAppsFromSession(MySessionID)
                            Call Selravio.Library.WtsApi.LogoffSession(MySessionID, False)
                        Case 3
                            Call Selravio.Library.SelravioFunctions.KillAppsFromSession(MySessionID)
                            Call Selravio.Library.UserApi.ExitWindows(Selravio.Library.UserApi.ExitOptions.ShutDown)
                        Case 4
                            Call Selravio.Library.SelravioFunctions.KillAppsFromSession(MySessionID)
                            Call Selravio.Library.UserApi.ExitWindows(Selravio.Library.UserApi.ExitOptions.Reboot)

                    End Select

                End If
            End If

            ' This runs for any valid session ID even when no action was taken, turning a pending
            ' "true" ActionSub into a StopActionSub request and clearing it.
            If OOPCache.ActionSub(MySessionID) = "true" Then
                OOPCache.StopActionSub(MySessionID) = "true"
                OOPCache.ActionSub(MySessionID) = ""
            End If
        End If
        Err.Clear()
    End Sub

End Class
