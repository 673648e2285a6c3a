Imports Selravio.Library

''' <summary>
''' Watches card readers and cards for signed-in users. When one goes missing it prompts the user in
''' their session, then locks, logs off or ends Windows if the card does not return.
''' </summary>
Public Class CSPThread
    Public LastRdrState() As SCARD_READERSTATE
    Public LastCardCount As Integer = 0
    Private ReaderLost As Boolean = False
    Private AskCard2bePutBackLock As Boolean = False
    Private CardLoggedOnUser As Integer = 0
    Private RemoveAction As Action = Action.DoNothing
    Public Readers() As String
    Public Users() As String
    Public DoMonitor As Boolean = False
    Private WroteEventLog As Boolean = False
    Private ActiveSessions As Integer = 0
    Private ConnectedUser As Integer = 0
    Private LoggedOnUsers As Integer = 0
    Private DoActionConsoleLock As Boolean = False
    Private RunLock As String = ""

    Private Shared Sub logge(ByVal Text As String)
        Global.LorbeNix.Logge.logge(Text)
    End Sub

    ''' <summary>
    ''' The values match the numbers in Remove_Action.
    ''' </summary>
    Private Enum Action
        DoNothing = 0
        LockScreen = 1
        LogOff = 2
        PowerOff = 3
        ShutDown = 4
        Reboot = 5
    End Enum

    Public Sub Run()
        On Error Resume Next
        Dim RCount As Integer = 0
        Dim ATRok As Boolean = False
        Dim MyATR As String = ""
        Dim MyATRlisted As String = ""
        Dim MonitorKerberosStarted As Boolean = False
        RemoveAction = servicehelper.Remove_Action
        ' RunLock makes a second call return at once while a loop is running. It is cleared only
        ' after the loop ends. Nothing runs while a forced answer is set.
        If OOPCache.ForceAskCard2bePutBackAnswer <> "true" And RunLock <> "true" Then
            RunLock = "true"
            Threading.Thread.Sleep(999)
            Call servicehelper.WriteEventLog("Starting Card Monitor: " & RemoveAction, "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
            Call logge("Starting Card Monitor: " & RemoveAction)
            Do While (servicehelper.ShutDownWorkerThreads = False)
                Err.Clear()
                ' UserToBeMonitored can be Nothing. Reading Length then raises an error, and the
                ' count is set to 0.
                CardLoggedOnUser = servicehelper.UserToBeMonitored.Length
                If Err.Number <> 0 Then
                    CardLoggedOnUser = Nothing
                    Err.Clear()
                End If
                If CardLoggedOnUser > 0 Then
                    If servicehelper.ShutDownWorkerThreads = False Then
                        SelravioFunctions.StartCredentialProvider(servicehelper.UserToBeMonitored, servicehelper.SelravioPath)
                        DoMonitor = True
                        Call logge("UserToBeMonitored: " & Join(servicehelper.UserToBeMonitored, ", "))
                    End If
                Else
                    Call logge("CardLogonUser is 0")
                    Dim MyUserList() As String = SelravioFunctions.Logged_On_Users()
                    ' When the first user list is empty, the second lookup is tried.
                    If MyUserList.Length = 0 Then MyUserList = SelravioFunctions.LoggedOnUsers(True)
                    If LCase(Trim(PipeClient.Main("get:CardLogon"))) = "true" Then
                        Call logge("Found CardLogon")
                        DoMonitor = True
                    ElseIf LCase(Trim(PipeClient.Main("get:MonitorKerberos"))) = "true" Then
                        DoMonitor = True
                        Call logge("Found MonitorKerberos")
                    ElseIf LCase(Trim(PipeClient.Main("get:MonitorI2C"))) = "true" Then
                        DoMonitor = True
                        Call logge("Found MonitorI2C")
                    Else
                        DoMonitor = False
                        Call Threading.Thread.Sleep(999)
                    End If
                    If DoMonitor = True Then Call logge("DoMonitor = True")
                    If servicehelper.ShutDownWorkerThreads = False Then
                        Call logge("servicehelper.ShutDownWorkerThreads = False: " & Join(MyUserList, ", "))
                        Call logge("Going to ShutDownWorkerThreads: " & Join(MyUserList, ", ") & " " & servicehelper.SelravioPath)
                        Call SelravioFunctions.StartCredentialProvider(MyUserList, servicehelper.SelravioPath)
                        Call logge("ShutDownWorkerThreads finished")
                    End If
                End If
                Err.Clear()
                ' A Remove_Action of DoNothing (0) turns monitoring off. It is read again on every
                ' pass below, so a changed setting takes effect within about a second.
                If RemoveAction > Action.DoNothing And DoMonitor = True And servicehelper.ShutDownWorkerThreads = False Then
                    If servicehelper.ShutDownWorkerThreads = False Then
                        Err.Clear()
                        ActiveSessions = SelravioFunctions.ActiveSessions
                        If Err.Number <> 0 Then
                            ActiveSessions = 0
                        End If
                        Err.Clear()
                        If ActiveSessions > 0 And servicehelper.ShutDownWorkerThreads = False Then
                            Call logge("ActiveSessions: " & ActiveSessions)
                            Err.Clear()
                            ConnectedUser = SelravioFunctions.ConnectedUser(True)
                            If Err.Number <> 0 Then ConnectedUser = 0
                            Err.Clear()
                            ' This runs only when a user is connected and the pipe does not answer
                            ' "true" for CardLogon.
                            If ConnectedUser > 0 And Not PipeClient.Main("get:CardLogon") = "true" Then
                                Call logge("ConnectedUser: " & ConnectedUser)
                                Users = SelravioFunctions.LoggedOnUsers(True)
                                Err.Clear()
                                LoggedOnUsers = SelravioFunctions.LoggedOnUsers(True).Length
                                If Err.Number <> 0 Then LoggedOnUsers = 0
                                If LoggedOnUsers > 0 Then
                                    Call logge("LoggedOnUsers: " & Join(Users, ", "))
                                End If
                                ReaderLost = False
                                MonitorKerberosStarted = True
                                If MonitorKerberosStarted = False Then
                                    Err.Clear()
                                    If ReaderCount() > 0 And servicehelper.ShutDownWorkerThreads = False Then
                                        If MiniCSP.CardsAvailable > 0 Then
                                            If WroteEventLog = False Then
                                                WroteEventLog = True
                                                Call servicehelper.WriteEventLog("Card Monitor starts monitoring: " & MiniCSP.CardsAvailable, "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
                                                Call logge("Card Monitor starts monitoring: " & MiniCSP.CardsAvailable)
                                            End If
                                            ATRok = False
                                            MyATR = ""
                                            For RCount = 0 To (ReaderCount() - 1)
                                                MyATR = MiniCSP.ATR(RCount)
                                                If Trim(MyATR) <> "" Then Call logge("ATR found: " & MyATR)
                                                ' This one ATR is accepted directly. Any other ATR
                                                ' needs value "1" in the AllowedATRs section of
                                                ' Userpass.ini. The key is the ATR in upper case
                                                ' with spaces removed, for example "3b 0a ff" gives
                                                ' "3B0AFF".
                                                If LCase(Trim(MyATR)) = LCase(Trim("3B 04 49 32 43 2E")) Then
                                                    ATRok = True
                                                    Exit For
                                                End If
                                                MyATRlisted = ""
                                                MyATRlisted = inihandler.ReadValue("AllowedATRs", UCase(Replace(MyATR, " ", "")), "", servicehelper.SelravioPath & "Userpass.ini", 1024)
                                                If MyATRlisted = "1" Then
                                                    Call logge("Found allowed non I2C Card with ATR: " & MyATR)
                                                    ATRok = True
                                                    Exit For
                                                End If
                                            Next
                                            ' When no accepted card is found, DoNothing lets
                                            ' DoActionConsole use the configured Remove_Action.
                                            If ATRok = False Then
                                                Call logge("Could not find any i2c card!")
                                                Call DoActionConsole(Action.DoNothing)
                                            Else
                                                Call logge("Found an i2c or PKI card")
                                            End If
                                            Call Threading.Thread.Sleep(999)
                                        Else
                                            Call logge("NO Cards inserted anymore")
                                            Call DoActionConsole(Action.DoNothing)
                                            If servicehelper.ShutDownWorkerThreads = False Then Call Threading.Thread.Sleep(999)
                                        End If
                                    Else
                                        ' ReaderLost is set before the call so DoActionConsole
                                        ' passes it on and the prompt is skipped. The lost-reader
                                        ' action is used instead of Remove_Action.
                                        ReaderLost = True
                                        Call logge("No Card Reader connected anymore")
                                        Call DoActionConsole(servicehelper.Remove_Action_LostReader)
                                        If servicehelper.ShutDownWorkerThreads = False Then Call Threading.Thread.Sleep(999)
                                    End If
                                Else
                                    If servicehelper.ShutDownWorkerThreads = False Then Call Threading.Thread.Sleep(999)
                                End If
                            Else
                                If servicehelper.ShutDownWorkerThreads = False Then Call Threading.Thread.Sleep(999)
                            End If
                        Else
                            If servicehelper.ShutDownWorkerThreads = False Then Call Threading.Thread.Sleep(999)
                        End If
                    Else
                        If servicehelper.ShutDownWorkerThreads = False Then Call Threading.Thread.Sleep(999)
                    End If
                Else
                    RemoveAction = servicehelper.Remove_Action
                    If servicehelper.ShutDownWorkerThreads = False Then Call Threading.Thread.Sleep(999)
                End If
                ' Sleeps are skipped once shutdown is requested, so the loop ends within one pass.
                If servicehelper.ShutDownWorkerThreads = True Then
                    Exit Do
                End If
            Loop
            Call servicehelper.WriteEventLog("Stopping Card Monitor", "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
            Call logge("Stopping Card Monitor")
            Call UnloadLogModule()
            RunLock = ""
        End If
        Err.Clear()
    End Sub

    Private Sub DoActionConsole(Optional ByVal ForceAction As Action = Action.DoNothing)
        On Error Resume Next
        ' The lost-reader flag is taken and cleared before the lock check. So it is used up even
        ' when this call is skipped.
        Dim MyReaderLost As Boolean = ReaderLost
        ReaderLost = False
        ' A call made while another is running is skipped and logged. The flag is cleared at the
        ' end, and On Error Resume Next lets errors in between fall through to that reset.
        If DoActionConsoleLock = False Then
            DoActionConsoleLock = True
            Call logge("Entering DoActionConsole")
            RemoveAction = servicehelper.Remove_Action
            ' DoNothing (0) keeps the configured Remove_Action, while any other value overrides
            ' it.
            If ForceAction > Action.DoNothing Then RemoveAction = ForceAction
            ' Lock and log off need an active session with a connected user. Values above 2 (power
            ' off, shut down, reboot) go to the ElseIf with no session check.
            If (RemoveAction = Action.LockScreen Or RemoveAction = Action.LogOff) And SelravioFunctions.ActiveSessions > 0 And SelravioFunctions.ConnectedUser(True) > 0 And servicehelper.ShutDownWorkerThreads = False Then
                Call logge("DoActionConsole action: " & RemoveAction)
                Err.Clear()
                Dim ws() As WtsApi.WtsSession = WtsApi.GetSessions()
                If ws.Length > 0 Then
                    If servicehelper.ShutDownWorkerThreads = False Then
                        If Err.Number = 0 Then
                            Dim i As Integer
                            For i = LBound(ws) To UBound(ws)
                                If ws(i).ConnectionState = WtsApi.WTS_CONNECTSTATE_CLASS.WTSActive Or ws(i).ConnectionState = WtsApi.WTS_CONNECTSTATE_CLASS.WTSConnected Then
                                    If ws(i).UserName <> "" Then
                                        If servicehelper.ShutDownWorkerThreads = False Then
                                            ' The action is always sent to the active console
                                            ' session, whichever entry matched here.
                                            If WtsApi.WTSGetActiveConsoleSessionId = i Or LCase(ws(i).StationName) = "s" Or LCase(ws(i).StationName) = "c" Then
                                                If LCase(ws(i).StationName) <> "r" Then
                                                    If servicehelper.ShutDownWorkerThreads = False Then
                                                        Call ActionSub(WtsApi.WTSGetActiveConsoleSessionId, RemoveAction, MyReaderLost)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            ElseIf RemoveAction > Action.LogOff And servicehelper.ShutDownWorkerThreads = False Then
                Call logge("DoActionConsole action: " & RemoveAction)
                Call ActionSub(WtsApi.WTSGetActiveConsoleSessionId, RemoveAction, MyReaderLost)
            End If
            DoActionConsoleLock = False
            Call logge("Leaving DoActionConsole")
        Else
            Call logge("Skipping locked DoActionConsole")
        End If
        Err.Clear()
    End Sub

    Public Sub ActionSub(ByVal aSession_ID As Integer, ByVal RAction As Integer, Optional ByVal ReaderLost As Boolean = False)
        On Error Resume Next
        Dim UserPath As String = ""
        ' MSGBoxInstead "1" replaces lock and log off with a message box showing the action
        ' number. Cases 3 to 5 ignore it.
        Dim DoMsgBoxInstead As String = Trim(servicehelper.RegRead("HKLM\Software\Selravio\MSGBoxInstead", servicehelper.BitHives.Bit32))
        ' The per-session flag keeps a second action for the same session from starting while one
        ' runs. Both flags are reset to "false" when it finishes.
        If OOPCache.ActionSub(aSession_ID) <> "true" Then
            OOPCache.ActionSub(aSession_ID) = "true"
            Dim ws As WtsApi.WtsSession = WtsApi.GetSession(aSession_ID)
            Call logge("Entering ActionSub (" & RAction & ") for Session: " & aSession_ID)
            Select Case RAction
                Case Action.LockScreen
                    If AskCard2bePutBack(aSession_ID, german.TranslateIt("Locking Screen"), ReaderLost) Then
                        If ws.ConnectionState = WtsApi.WTS_CONNECTSTATE_CLASS.WTSActive Or ws.ConnectionState = WtsApi.WTS_CONNECTSTATE_CLASS.WTSConnected Then
                            Call servicehelper.WriteEventLog("LockScreen: " & ws.UserDomain & "\" & ws.UserName & " in Session: " & aSession_ID, "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
                            If DoMsgBoxInstead <> "1" Then
                                ' The lock screen is launched in the session first, and then the
                                ' session is disconnected.
                                Call servicehelper.LaunchLockScreenInSession(ws.SessionId, False)
                                Call WtsApi.DisconnectSession(ws.SessionId, False)
                            Else
                                MsgBox(RAction)
                            End If
                        End If
                    Else
                        Call logge("AskCard2bePutBack is false, not locking")
                    End If
                Case Action.LogOff
                    If AskCard2bePutBack(aSession_ID, german.TranslateIt("Logging Off"), ReaderLost) Then
                        UserPath = ws.UserName
                        If UserPath <> "" Then
                            If ws.UserDomain <> "" Then
                                UserPath = ws.UserDomain & "\" & UserPath
                            End If
                            Call servicehelper.RemoveUser(UserPath)
                        End If
                        If DoMsgBoxInstead <> "1" Then
                            Call WtsApi.LogoffSession(aSession_ID, False)
                            Call servicehelper.WriteEventLog("LogOff: " & ws.UserDomain & "\" & ws.UserName & " in Session: " & aSession_ID, "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
                            Call servicehelper.LaunchLogOffInSession(ws.SessionId)
                            Call SelravioFunctions.KillAppsFromSession(ws.SessionId)
                        Else
                            MsgBox(RAction)
                        End If
                    Else
                        Call logge("AskCard2bePutBack is false, not LOGGING OFF")
                    End If
                Case Action.PowerOff
                    If AskCard2bePutBack(aSession_ID, german.TranslateIt("Powering Off"), ReaderLost) Then
                        Call servicehelper.WriteEventLog("PowerOff", "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
                        Call SelravioFunctions.KillAppsFromSession(ws.SessionId)
                        ' ForceIfHung lets Windows end programs that do not answer, so they cannot
                        ' hold up the power off.
                        Call UserApi.ExitWindows(UserApi.ExitOptions.Poweroff Or UserApi.ExitOptions.ForceIfHung)
                    Else
                        Call logge("AskCard2bePutBack is false, not POWERING OFF")
                    End If
                Case Action.ShutDown
                    If AskCard2bePutBack(aSession_ID, german.TranslateIt("Shutting Down"), ReaderLost) Then
                        Call servicehelper.WriteEventLog("ShutDown", "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
                        Call SelravioFunctions.KillAppsFromSession(ws.SessionId)
                        Call UserApi.ExitWindows(UserApi.ExitOptions.Shutdown Or UserApi.ExitOptions.ForceIfHung)
                    Else
                        Call logge("AskCard2bePutBack is false, not SHUTTING DOWN")
                    End If
                Case Action.Reboot
                    If AskCard2bePutBack(aSession_ID, german.TranslateIt("Rebooting"), ReaderLost) Then
                        Call servicehelper.WriteEventLog("Reboot", "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
                        Call SelravioFunctions.KillAppsFromSession(ws.SessionId)
                        Call UserApi.ExitWindows(UserApi.ExitOptions.Reboot Or UserApi.ExitOptions.ForceIfHung)
                    Else
                        Call logge("AskCard2bePutBack is false, not REBOOTING")
                    End If
            End Select
            Call logge("Leaving ActionSub")
            OOPCache.StopActionSub(aSession_ID) = "false"
            OOPCache.ActionSub(aSession_ID) = "false"
        Else
            Call logge("ActionSub already active")
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns True when the action should be done, and False when the card came back, the user
    ''' left or the prompt was skipped.
    ''' </summary>
    Private Function AskCard2bePutBack(ByVal SessionID As Integer, Optional ByVal ActionString As String = "", Optional ByVal CardReaderWasLost As Boolean = False) As Boolean
        On Error Resume Next
        Dim UserPath As String = ""
        Dim StandardHive As String = Trim(servicehelper.RegRead("HKLM\Software\Selravio\RKK\StandardHive", servicehelper.BitHives.Bit32))
        Dim i As Integer = 0
        Dim LogOffTimeOut As Integer = servicehelper.LogOffTimeOut
        Dim MyServiceClientProcess As Integer = 0
        Dim MyActionSession As WtsApi.WtsSession = WtsApi.GetSession(SessionID)
        Dim Factor As Integer = 2 'how often will it check in one second? here: * 0.5 second
        Dim Looper As Integer = 1 'how much seconds in total, will be corrected below
        Dim MaxLoop As Integer = 1 'what is the longest time it is allowed to run
        Dim RunningSeconds As Long = 0
        Dim RunningSecondsUser As Long = 0
        Dim RunningFoundUser As Boolean = False
        UserPath = MyActionSession.UserName

        Call logge("Entering AskCard2bePutBack " & MyActionSession.UserName & " in Session: " & SessionID)
        ' A lost reader or a forced answer skips the prompt and returns True at once. ExitLooper
        ' is set so a prompt loop running in another call leaves and returns False.
        If CardReaderWasLost = True Or OOPCache.ForceAskCard2bePutBackAnswer = "true" Then
            AskCard2bePutBack = True
            OOPCache.ExitLooper = True
            Call logge("CardReader was lost or forced action, do action right away")
        Else
            OOPCache.ExitLooper = False
            Call PipeClient.Main("add:StopForm:false")
            ActionString = german.TranslateIt(Trim(ActionString))
            If ActionString = "" Then
                ActionString = german.TranslateIt("Attention!")
            End If
            ActionString = " " & ActionString
            AskCard2bePutBack = True
            ' Only one prompt runs at a time across all sessions. A call that finds the lock held,
            ' shutdown requested or StopActionSub already "true" returns False, so no action is
            ' done.
            If AskCard2bePutBackLock = False And servicehelper.ShutDownWorkerThreads = False And OOPCache.StopActionSub(SessionID) <> "true" Then
                AskCard2bePutBackLock = True
                If SessionID > -1 And OOPCache.StopActionSub(SessionID) <> "true" Then 'if SessionID is used for a signed in user
                    Err.Clear()
                    LogOffTimeOut = servicehelper.LogOffTimeOut
                    ' The timeout is kept in 1..60 seconds, with 10 when the value is below 1 or
                    ' cannot be read. Example: 0 gives 10 and 90 gives 60.
                    If LogOffTimeOut < 1 Or Err.Number <> 0 Then LogOffTimeOut = 10
                    If LogOffTimeOut > 60 Then LogOffTimeOut = 60
                    Err.Clear()
                    ' The start time is stored per session so each pass can compute how long the
                    ' prompt has been shown.
                    OOPCache.AskCardToBePutBackStartSeconds2012(SessionID) = servicehelper.Seconds2012
                    Dim ServiceClientFile As String = servicehelper.SelravioPath & "ServiceClient.exe"
                    If IO.File.Exists(ServiceClientFile) = False Then ServiceClientFile = ""
                    ' When ServiceClient.exe is missing no process is started. The Else branch
                    ' further down then returns True, so the action runs without a prompt.
                    If ServiceClientFile <> "" Then
                        Call logge("Trying to start: " & ServiceClientFile & ActionString)
                        MyServiceClientProcess = WtsApi.StartProcessInSession(SessionID, ServiceClientFile & ActionString, servicehelper.SelravioPath, True)
                    Else
                        MyServiceClientProcess = Nothing
                        Call logge("Could not find " & servicehelper.SelravioPath & "ServiceClient.exe")
                        Call servicehelper.WriteEventLog("Could not find " & servicehelper.SelravioPath, "", EventLogEntryType.Error, 0)
                        AskCard2bePutBack = True
                    End If

                    If MyServiceClientProcess > 0 Then
                        Call logge("Service Client Started")
                        If LogOffTimeOut > 60 Then LogOffTimeOut = 60
                        ' Three seconds are added so the loop keeps running a little after the
                        ' user is gone. That leaves time for a log off or lock to finish. Example:
                        ' a timeout of 10 becomes 13.
                        LogOffTimeOut = LogOffTimeOut + 3 'at least run 3 more seconds after user is not logged in anymore, should be enought time to log off or lock
                        Do
                            Call logge("Looper0: " & Str(Looper) & " MaxLoop: " & MaxLoop & " Factor: " & Factor)
                            ' Looper and MaxLoop both start at 1, so by default only one pass
                            ' runs. After it Looper is 2, the loop leaves here, and the result
                            ' stays True, so the action is done.
                            If Looper <= MaxLoop Then
                                Looper = Looper + 1
                                Call logge("Going to loop: " & (LogOffTimeOut * Factor))
                                ' Each pass sleeps LogOffTimeOut * Factor + 1 times for 1000 /
                                ' Factor ms. With 13 and Factor 2 that is 27 sleeps of 500 ms,
                                ' about 13.5 seconds.
                                For i = 0 To (LogOffTimeOut * Factor)
                                    Err.Clear()
                                    ' StopActionSub "true" means the card came back. The result
                                    ' turns False, so no action is done, and the splash for this
                                    ' session is removed.
                                    If OOPCache.StopActionSub(SessionID) = "true" Then
                                        Call logge("OOPCache.StopActionSub is true, probably card found")
                                        AskCard2bePutBack = False
                                        Call PipeClient.Main("add:Splash" & SessionID & ":false")
                                        Call PipeClient.Main("remove:Splash" & SessionID)
                                        Exit For
                                    End If
                                    Call logge("Going to sleep: " & (1000 / Factor))
                                    ' 1000 / Factor is a Double, 500 here, and it is converted to
                                    ' Integer milliseconds.
                                    System.Threading.Thread.Sleep(1000 / Factor)
                                Next
                                If AskCard2bePutBack = True Then
                                    Call logge("AskCard2bePutBack will do action: " & AskCard2bePutBack)
                                Else
                                    Call logge("AskCard2bePutBack will not do action: " & AskCard2bePutBack)
                                End If
                                RunningSeconds = servicehelper.Seconds2012
                                RunningSecondsUser = (RunningSeconds - OOPCache.AskCardToBePutBackStartSeconds2012(SessionID))
                                Call logge("Looper1: " & Str(Looper) & " MaxLoop: " & MaxLoop & " Factor: " & Factor)

                                If AskCard2bePutBack = False Then
                                    Looper = MaxLoop + 1
                                    OOPCache.MaxTime(SessionID) = ""
                                    Call PipeClient.Main("add:NewUCN")
                                    Exit Do
                                Else
                                    ' MaxTime "true" extends this prompt to LogOffTimeOutFactor *
                                    ' 2 passes. It is cleared so it is taken only once.
                                    If OOPCache.MaxTime(SessionID) = "true" Then
                                        OOPCache.MaxTime(SessionID) = ""
                                        MaxLoop = (servicehelper.LogOffTimeOutFactor * 2)
                                        Call logge("Doing extra loops (maxtime): " & MaxLoop)
                                    End If
                                    If RunningSecondsUser > 0 Then
                                        Err.Clear()
                                        Call logge("Looper now running " & RunningSecondsUser & " Seconds and LogOffTimeOut: " & LogOffTimeOut)
                                        ' Looper catches up with the real elapsed time, so time
                                        ' already spent counts against MaxLoop. Example: 40
                                        ' seconds elapsed with a timeout of 13 gives 40 \ 13 = 3,
                                        ' and a Looper of 2 becomes 3.
                                        If (CInt(RunningSecondsUser) \ LogOffTimeOut) > Looper Then
                                            If Err.Number = 0 Then
                                                Err.Clear()
                                                RunningSecondsUser = CInt(RunningSecondsUser)
                                                If Err.Number = 0 And RunningSecondsUser > 0 Then
                                                    Looper = CInt(RunningSecondsUser) \ LogOffTimeOut
                                                End If
                                            End If
                                        End If
                                    End If
                                    Call logge("Looper2: " & Str(Looper) & " MaxLoop: " & MaxLoop & " Factor: " & Factor)
                                End If
                            Else
                                Call logge("Maxloop to small: " & MaxLoop)
                                Exit Do
                            End If
                            Err.Clear()
                            ' An empty user name, or an error reading it, means the session has no
                            ' user anymore. The loop leaves and returns False.
                            If Trim(MyActionSession.UserName) = "" Then
                                Call logge("Going to leave AskCard2bePutBack since session username is empty")
                                AskCard2bePutBack = False
                                Looper = MaxLoop + 1
                                Exit Do
                            ElseIf Err.Number <> 0 Then
                                Call logge("Going to leave AskCard2bePutBack since session username is empty")
                                AskCard2bePutBack = False
                                Looper = MaxLoop + 1
                                Exit Do
                            Else
                                Call logge("Session User: " & MyActionSession.UserName)
                            End If
                            Err.Clear()
                            ' ExitLooper is reset when taken, so it stops only this one loop.
                            If OOPCache.ExitLooper = True Then
                                OOPCache.ExitLooper = False
                                Call logge("Going to leave AskCard2bePutBack since ExitLooper = True")
                                AskCard2bePutBack = False
                                Looper = MaxLoop + 1
                                Exit Do
                            Else
                                Call logge("ExitLooper = False")
                            End If
                            Err.Clear()
                            ' When the user is no longer found in any session the user is already
                            ' gone. The loop returns False instead of acting.
                            If Trim(UserPath) <> "" Then
                                Dim MyWTSSessions() As WtsApi.WtsSession = WtsApi.GetSessions()
                                If MyWTSSessions.Length > 0 Then
                                    If Err.Number = 0 Then
                                        RunningFoundUser = False
                                        For Each wts As WtsApi.WtsSession In MyWTSSessions
                                            If LCase(Trim(UserPath)) = LCase(Trim(wts.UserName)) Then
                                                RunningFoundUser = True
                                                Exit For
                                            End If
                                        Next
                                        If RunningFoundUser = False Then
                                            Call logge("Going to leave AskCard2bePutBack since user not found in any session")
                                            AskCard2bePutBack = False
                                            Looper = MaxLoop + 1
                                            Exit Do
                                        End If
                                    End If
                                End If
                            End If
                        Loop
                        ' This runs on every way out of the loop. It clears ExitLooper and ends
                        ' the prompt process started in the user's session.
                        OOPCache.ExitLooper = False
                        If MyServiceClientProcess <> 0 Then
                            Call logge("Terminating ServiceClient")
                            Call UserProcess.TerminateProcess(MyServiceClientProcess)
                        End If
                    Else
                        AskCard2bePutBack = True
                        Call logge("Could not start " & servicehelper.SelravioPath & "ServiceClient.exe")
                        Call servicehelper.WriteEventLog("Could not start " & servicehelper.SelravioPath & "ServiceClient.exe", "", EventLogEntryType.Error, 0)
                        AskCard2bePutBack = True
                    End If
                Else
                    AskCard2bePutBack = False
                End If
                AskCard2bePutBackLock = False
            Else
                AskCard2bePutBack = False
                Call logge("skipping everything")
            End If
            ' StopActionSub is reset so a stale stop does not cancel the next prompt for this
            ' session.
            OOPCache.StopActionSub(SessionID) = "false"
        End If
        Call logge("Leaving AskCard2bePutBack")
        Err.Clear()
    End Function

    Private Function ReaderCount() As Integer
        On Error Resume Next
        Dim C As Integer = 0
        Err.Clear()
        Readers = MiniCSP.ReaderList
        Err.Clear()
        ' The count is UBound + 1, for example 2 readers give UBound 1 and a count of 2. It is 0
        ' when the first entry is empty or UBound fails.
        If Readers(0) <> "" Then
            Err.Clear()
            C = UBound(Readers)
            If Err.Number = 0 Then
                C = C + 1
                Call logge("Readers: " & Join(Readers, ", "))
            Else
                C = 0
            End If
        Else
            C = 0
        End If
        Err.Clear()
        ReaderCount = C
    End Function
End Class
