Imports System.Drawing.Bitmap
Imports System.Drawing.Color
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Pipes
Imports System.Reflection
Imports System.ServiceProcess
Imports System.ServiceProcess.ServiceController
Imports System.text.regularexpressions
Imports System.Web
Imports Microsoft.Win32
Imports LorbeNix.Logge
Imports LorbeNix.OOPCache
Imports LorbeNix.GlobalVars
Imports LorbeNix.PipeClient
Imports Selravio.Library.SelravioFunctions
Imports Selravio.Library.WinsAPI
Imports Selravio.Library.ServicesAPI
Imports Selravio.Library.WtsApi
Imports Selravio.Library.WTSENUMERATE_SESSION_INFO


Partial Module servicehelper
    ''' <summary>
    ''' One-shot provider name for the next card lookup: when non-blank it is passed to
    ''' RetrievContainerName in place of an empty provider, and it is cleared after every provider
    ''' call whether or not that call found anything.
    ''' </summary>
    Public UCNCardReader As String
    ''' <summary>
    ''' Last UCN accepted from the provider, from a fresh pipe reply, or copied from UCNTCache on a
    ''' cache hit.
    ''' </summary>
    Private UCNCache As String
    ''' <summary>
    ''' Busy flag for the UCN getter: set while a lookup runs so that concurrent callers wait before
    ''' starting their own.
    ''' </summary>
    Private UCNLock As Boolean
    ''' <summary>
    ''' Timed cache of the UCN, read back only while UCNTCacheSeconds is less than 5 seconds old.
    ''' </summary>
    Private UCNTCache As String
    ''' <summary>
    ''' Time in SecondsSTR format at which UCNTCache was last filled from the provider; it stays
    ''' empty until the first provider hit.
    ''' </summary>
    Private UCNTCacheSeconds As String

    ''' <summary>
    ''' Resolves the current card UCN in a fixed order: the timed cache, then the pipe (only when no
    ''' timed cache is set), then the COM provider, then the pipe again. The result is "" when there
    ''' is no reader, no card, or no source gives an acceptable value.
    ''' </summary>
    Public ReadOnly Property UCN(Optional ByVal RetrievContainerNameDoNotUseCache As Boolean = False) As String
        Get

        On Error Resume Next
        Dim eleprovider As String = ""
        Dim containername As String = ""
        Dim seccontainername As String = ""
        Dim userid As Boolean = False
        Dim cacheucn As String = ""
        Dim cacheSeconds As String = ""
        ' Starts above the 5-second window, so a CLng that fails and leaves delta unassigned
        ' cannot pass as fresh.
        Dim delta As Integer = 99
        Dim scanCompleted As Boolean = False
        Dim pipereturn As String = ""
        Dim pipeSeconds As String = ""
        Dim lI As Integer = 0


        Logge("finding UCN")
        UCN = ""
        ' Waits for another lookup for at most three sleeps of 999 ms (lI runs 1, 2, 3, then exits
        ' at 4) before carrying on.
        If UCNLock = True Then
            lI = 1
            Do
                logge("UCNLock is true")
                Threading.Thread.Sleep(999)
                If UCNLock = False Then Exit Do
                lI = lI + 1
                If lI > 3 Then
                    Exit Do
                End If
            Loop
        End If

        ' The flag is forced off after the wait, so a holder that never releases it cannot block
        ' later callers for more than about 3 seconds.
        UCNLock = False

        If UCNLock = False Then
            UCNLock = True
            ' With no reader or no card the provider and pipe are not asked at all, and the
            ' property returns "".
            If ReaderList.Length > 0 Then
                Logge("There is at least one Cardreader")
                If CardsAvailable > 0 Then
                    Logge("There is at least one Smartcard")
                    ' A timed cache that exists but is 5 or more seconds old falls through to the
                    ' provider without asking the pipe first.
                    If UCNTCacheSeconds <> "" And UCNTCache <> "" Then
                        cacheSeconds = SecondsSTR()
                        Err.Clear()
                        ' If CLng fails, Resume Next skips the assignment but leaves Err set, so
                        ' the Err.Number check below rejects the cache.
                        delta = Math.Abs(CLng(cacheSeconds) - CLng(UCNTCacheSeconds))
                        If delta < 5 And Err.Number = 0 Then
                            scanCompleted = True
                            cacheucn = UCNTCache
                            Logge("Using UCN from Cache")
                        End If
                    Else
                        cacheSeconds = SecondsSTR()

                        ' The pipe answer is expected as "<seconds>_<ucn>", where the seconds are
                        ' in SecondsSTR format.
                        pipereturn = PipeClient.Main("get:NewUCN")
                        If pipereturn <> "" And cacheSeconds <> "" Then
                            logge("Got Pipe UCN: " & pipereturn)
                            ' Example: with the reply "142251628_ABC" and cacheSeconds
                            ' "142251630", pipeSeconds is "142251628" and the UCN is the text
                            ' after the first underscore, "ABC". The delta is 2, so the reply is
                            ' accepted. A reply with no underscore is ignored.
                            If InStr(pipereturn, "_") > 0 Then
                                pipeSeconds = Split(pipereturn, "_")(0)
                                pipereturn = Trim(right(pipereturn, Len(pipereturn) - Len(pipeSeconds) - 1))
                                pipeSeconds = Trim(pipeSeconds)
                                Err.Clear()
                                delta = Math.Abs(CLng(cacheSeconds) - CLng(pipeSeconds))
                                If delta < 5 And Err.Number = 0 Then
                                    scanCompleted = True
                                    UCNTCache = pipereturn
                                    UCNCache = pipereturn
                                    cacheucn = pipereturn
                                    logge("Using UCN from PIPE Cache: " & cacheucn)
                                Else
                                    logge("Pipe Cache to old: " & delta)
                                End If
                            End If
                        End If
                    End If

                    ' Reached when the cache and the pipe gave nothing fresh; the COM provider is
                    ' then queried through late binding.
                    If scanCompleted = False Then

                        ' If the ProgID cannot be created, Resume Next leaves appl as Nothing, and
                        ' every later member call only sets Err.
                        Dim appl = CreateObject("SelravioCredentials.Provider")
                        appl.Called_From_DotNET()


                        ' An error while evaluating this condition resumes inside the block, so
                        ' Err.Number is checked again before anything uses the result.
                        If appl.info > 0 Then
                            If Err.Number = 0 Then

                                If UCNCardReader <> "" Then
                                    eleprovider = UCNCardReader
                                End If
                                ' The no-cache flag is set on the provider only for this one call
                                ' and reset right after it.
                                appl.RetrievContainerNameDoNotUseCache = RetrievContainerNameDoNotUseCache
                                cacheucn = appl.RetrievContainerName(eleprovider, containername, seccontainername, userid)
                                appl.RetrievContainerNameDoNotUseCache = False

                                UCNCardReader = ""

                                ' A name is kept only if userid is True after the call; otherwise
                                ' cacheucn is blanked.
                                If cacheucn <> "" And userid Then
                                    logge("Found CardUCN: " & cacheucn)
                                    ' A result containing "\\.\" is replaced by appl.RealUCN. An
                                    ' empty RealUCN, an error reading it, or a RealUCN that still
                                    ' contains "\\.\" discards the result and clears userid.
                                    If InStr(cacheucn, "\\.\") > 0 Then
                                        Err.Clear()
                                        If appl.RealUCN <> "" Then
                                            If Err.Number = 0 Then
                                                cacheucn = appl.RealUCN
                                                If InStr(cacheucn, "\\.\") > 0 Then
                                                    cacheucn = ""
                                                    userid = False
                                                End If
                                            Else
                                                logge(Err.Description)
                                                cacheucn = ""
                                                userid = False
                                            End If
                                        Else
                                            cacheucn = ""
                                            userid = False
                                        End If
                                    End If
                                Else
                                    cacheucn = ""
                                End If
                            End If
                        End If


                        appl = Nothing
                        ' If the provider gave nothing, the pipe is asked again with the same
                        ' 5-second freshness rule. An accepted reply fills both caches but does
                        ' not set UCNTCacheSeconds.
                        If cacheucn = "" Then

                            cacheSeconds = SecondsSTR()

                            pipereturn = PipeClient.Main("get:NewUCN")
                            If pipereturn <> "" And cacheSeconds <> "" Then
                                logge("Got Pipe UCN: " & pipereturn)
                                If InStr(pipereturn, "_") > 0 Then
                                    pipeSeconds = Split(pipereturn, "_")(0)
                                    pipereturn = Trim(right(pipereturn, Len(pipereturn) - Len(pipeSeconds) - 1))
                                    pipeSeconds = Trim(pipeSeconds)
                                    Err.Clear()
                                    delta = Math.Abs(CLng(cacheSeconds) - CLng(pipeSeconds))
                                    If delta < 5 And Err.Number = 0 Then
                                        scanCompleted = True
                                        UCNTCache = pipereturn
                                        UCNCache = pipereturn
                                        cacheucn = pipereturn
                                        logge("Using UCN from PIPE2 Cache: " & cacheucn)
                                    Else
                                        logge("Pipe Cache to old: " & delta)
                                    End If
                                End If
                            End If

                        End If

                    Else

                        ' On a timed-cache hit, UCNCache is brought in line with UCNTCache.
                        UCNCache = UCNTCache

                    End If

                End If
            End If

            ' Only a provider result stamps UCNTCacheSeconds, so the 5-second reuse window is
            ' counted from the last provider read and not from pipe replies.
            If cacheucn <> "" And scanCompleted = False And userid = True Then

                UCNCache = cacheucn
                UCNTCache = cacheucn
                UCNTCacheSeconds = SecondsSTR()
            End If

            ' Releases the busy flag so that waiting callers can stop their loop early.
            UCNLock = False

        Else

            ' Returns UCNCache when it is non-blank and restarts its timer. Otherwise it asks the
            ' pipe, but a fresh reply there is returned without being stored in any cache field.
            logge("UCN using cache")

            cacheucn = UCNCache
            If Trim(cacheucn) <> "" Then
                UCNTCacheSeconds = SecondsSTR()

            Else

                cacheSeconds = SecondsSTR()

                pipereturn = PipeClient.Main("get:NewUCN")
                If pipereturn <> "" And cacheSeconds <> "" Then
                    logge("Got Pipe UCN2: " & pipereturn)
                    If InStr(pipereturn, "_") > 0 Then
                        pipeSeconds = Split(pipereturn, "_")(0)
                        pipereturn = Trim(right(pipereturn, Len(pipereturn) - Len(pipeSeconds) - 1))
                        pipeSeconds = Trim(pipeSeconds)
                        Err.Clear()
                        delta = Math.Abs(CLng(cacheSeconds) - CLng(pipeSeconds))
                        If delta < 5 And Err.Number = 0 Then
                            scanCompleted = True
                            cacheucn = pipereturn
                            logge("Using UCN from PIPE3 Cache: " & cacheucn)
                        Else
                            logge("Pipe Cache to old5: " & delta)
                        End If
                    End If
                End If

            End If
        End If

        ' Assigning the property name sets the return value; every path ends here.
        UCN = cacheucn
        logge("Leaving UCN with: " & cacheucn)

    Exit Property
        End Get
    End Property


    ''' <summary>
    ''' Any error inside Seconds is swallowed there, so this normally returns digits only. It is
    ''' used for the 5-second freshness checks in UCN.
    ''' </summary>
    Public Function SecondsSTR() As String
        'Just creating the time as the number of seconds in string format

        On Error Resume Next
        SecondsSTR = Seconds(Now())
        Err.Clear()
    End Function


    ''' <summary>
    ''' Folds a date into a single count by giving each field a fixed weight: 60 per minute, 86,400
    ''' per day, 31 days per month, 12 such months per year. Only the last digit of the year is
    ''' counted.
    ''' </summary>
    Public ReadOnly Property Seconds(ByVal Thetime) As Long
        Get
        'Counting in seconds the Thetime.
        On Error Resume Next
        ' The format yields 19 characters such as "2024 05 03 10 20 30", which become
        ' "20240503102030" once the spaces are removed.
        Dim lSTR As String = Right(Format(Thetime, "yyyy MM dd HH mm ss"), 19)
        Dim lSeconds As Long = 0
        lSTR = Replace(lSTR, " ", "")

        ' Example for 2024-05-03 10:20:30: 30 + 20*60 + 10*3600 + 3*86400 + 5*2678400 + 4*32140800
        ' = 142251630. Each step below takes the last two digits and then drops them.
        lSeconds = lSeconds + Right(lSTR, 2)
        lSTR = Trim(Left(lSTR, Len(lSTR) - 2))
        lSeconds = lSeconds + Right(lSTR, 2) * 60
        lSTR = Trim(Left(lSTR, Len(lSTR) - 2))
        lSeconds = lSeconds + Right(lSTR, 2) * 60 * 60
        lSTR = Trim(Left(lSTR, Len(lSTR) - 2))
        lSeconds = lSeconds + Right(lSTR, 2) * 60 * 60 * 24
        lSTR = Trim(Left(lSTR, Len(lSTR) - 2))
        lSeconds = lSeconds + Right(lSTR, 2) * 60 * 60 * 24 * 31
        lSTR = Trim(Left(lSTR, Len(lSTR) - 2))
        ' After month, day, hour, minute and second are removed, only the year remains, and just
        ' its final digit is multiplied by 32140800.
        lSeconds = lSeconds + Right(lSTR, 1) * 60 * 60 * 24 * 31 * 12
        lSTR = Trim(Left(lSTR, Len(lSTR) - 1))

        Seconds = lSeconds
        Err.Clear()
        End Get
    End Property


    ''' <summary>
    ''' Asks the pipe server to run an action in a user session. A negative SessionID means
    ''' Session_ID. The pipe reply is ignored.
    ''' </summary>
    Public Sub DoAction(Optional ByVal SessionID As Long = -1, Optional ByVal cardtype As String = "selravio",
                        Optional Argument As String = "null")
        On Error Resume Next

        If SessionID < 0 Then
            SessionID = Session_ID
        End If
        logge("Calling DoAction for Session: " & SessionID)

        ' Message layout: "doaction:<id>", a NUL character, the card type, a NUL character, then
        ' the argument. For example, "doaction:3" NUL "selravio" NUL "null".
        Call PipeClient.Main("doaction:" & SessionID & Chr(0) & cardtype & Chr(0) & Argument)

        Err.Clear()

    End Sub

    ''' <summary>
    ''' Counterpart of DoAction that sends the same NUL-separated layout with the "stopaction:"
    ''' prefix.
    ''' </summary>
    Public Sub StopAction(Optional ByVal SessionID As Long = -1, Optional ByVal cardtype As String = "selravio",
                        Optional Argument As String = "null")
        On Error Resume Next

        If SessionID < 0 Then
            SessionID = Session_ID
        End If
        logge("Calling StopAction for Session: " & SessionID)

        Call PipeClient.Main("stopaction:" & SessionID & Chr(0) & cardtype & Chr(0) & Argument)

        Err.Clear()

    End Sub

    ''' <summary>
    ''' Locks a session by running RunDll32 with User32.dll,LockWorkStation, and then disconnects
    ''' that session. The result is True only when LaunchRunDLLInSession reports success; a direct
    ''' local launch leaves it False.
    ''' </summary>
    Public Function LaunchLockScreenInSession(ByVal SessionID As Integer, Optional ByVal LaunchInCurrentSession As Boolean = False) As Boolean

        On Error Resume Next

        Dim SysDir As String = SystemDir(32)
        Dim SysDir64 As String = SystemDir(64)
        Dim Runfile As String = ""
        Dim CurDirectory As String = ""

        ' A negative SessionID always switches to launching in the current process context.
        If SessionID < 0 Then
            LaunchInCurrentSession = True
        End If


        LaunchLockScreenInSession = False


        ' When one system directory lookup is empty, the other is used for both, so one lookup is
        ' enough.
        If SysDir = "" And SysDir64 <> "" Then SysDir = SysDir64
        If SysDir <> "" And SysDir64 = "" Then SysDir64 = SysDir



        Logge("Going to launch LaunchLockScreenInSession")

        Err.Clear()
        ' The directory string is joined directly to the file name, so SystemDir must return it
        ' with a trailing separator. The 64-bit location is tried first.
        Runfile = SysDir64 & "RunDll32.exe"
        If Not System.IO.File.Exists(Runfile) Then
            Runfile = ""
        ElseIf Err.Number = 0 Then
            CurDirectory = SysDir64
        End If

        Err.Clear()
        Err.Clear()
        ' The 32-bit directory is tried only when the 64-bit RunDll32 was not found.
        If Runfile = "" Or CurDirectory = "" Then
            Err.Clear()
            Runfile = SysDir & "RunDll32.exe"
            If Not System.IO.File.Exists(Runfile) Then
                Runfile = ""
            ElseIf Err.Number = 0 Then
                CurDirectory = SysDir
            End If

            Err.Clear()
        End If


        Logge("RunDLLPath: " & Runfile)
        If System.IO.File.Exists(Runfile) Then

            ' Other sessions go through LaunchRunDLLInSession, which needs a working directory.
            ' The current session uses a plain Process.Start that does not wait for exit.
            If Not LaunchInCurrentSession Then
                If CurDirectory <> "" Then
                    LaunchLockScreenInSession = LaunchRunDLLInSession(SessionID, "User32.dll,LockWorkStation", CurDirectory)
                End If
            Else
                If SessionID < 0 Then
                    SessionID = Session_ID
                End If

                Dim lockProcess As System.Diagnostics.Process
                lockProcess = New System.Diagnostics.Process()

                lockProcess.StartInfo.FileName = Runfile
                lockProcess.StartInfo.Arguments = "User32.dll,LockWorkStation"
                If CurDirectory <> "" Then
                    lockProcess.StartInfo.WorkingDirectory = CurDirectory
                End If

                LaunchLockScreenInSession = lockProcess.Start()
                lockProcess.Dispose()
            End If

        End If


        If LaunchInCurrentSession Then
            If SessionID < 0 Then
                SessionID = Session_ID
            End If
        End If


        ' The disconnect runs for any non-negative session id even if no RunDll32 was found or the
        ' launch failed. In current-session mode a negative id has been replaced by Session_ID
        ' here.
        If SessionID > -1 Then
            Call DisconnectSession(SessionID, False)
        End If


        Err.Clear()
        Logge("Leaving launch LaunchLockScreenInSession: " & LaunchLockScreenInSession)


        Err.Clear()

    End Function
    ''' <summary>
    ''' Logs a session off by running user32.dll,ExitWindowsEx through LaunchRunDLLInSession. It
    ''' uses the same 64-bit then 32-bit RunDll32 search as the lock routine, but has no
    ''' current-session branch.
    ''' </summary>
    Public Function LaunchLogOffInSession(ByVal SessionID As Integer) As Boolean

        On Error Resume Next

        Dim SysDir As String = SystemDir(32)
        Dim SysDir64 As String = SystemDir(64)
        Dim Runfile As String = ""
        Dim CurDirectory As String = ""

        LaunchLogOffInSession = False


        If SysDir = "" And SysDir64 <> "" Then SysDir = SysDir64
        If SysDir <> "" And SysDir64 = "" Then SysDir64 = SysDir

        Logge("Going to launch LaunchLogOffInSession")


        Err.Clear()
        Runfile = SysDir64 & "RunDll32.exe"
        If Not System.IO.File.Exists(Runfile) Then
            Runfile = ""
        ElseIf Err.Number = 0 Then
            CurDirectory = SysDir64
        End If

        Err.Clear()
        Err.Clear()
        If Runfile = "" Or CurDirectory = "" Then
            Err.Clear()
            Runfile = SysDir & "RunDll32.exe"
            If Not System.IO.File.Exists(Runfile) Then
                Runfile = ""
            ElseIf Err.Number = 0 Then
                CurDirectory = SysDir
            End If

            Err.Clear()
        End If

        ' With no RunDll32 found in either directory, nothing is launched and False is returned.
        If CurDirectory <> "" Then
            Logge("Going to call user32.dll,ExitWindowsEx")

            LaunchLogOffInSession = LaunchRunDLLInSession(SessionID, "user32.dll,ExitWindowsEx", CurDirectory)
        End If


        Err.Clear()
        Logge("Leaving launch LaunchLogOffInSession: " & LaunchLogOffInSession)


        Err.Clear()

    End Function


    ''' <summary>
    ''' Checks the whole process snapshot by name, ignoring case and surrounding blanks, and stops
    ''' at the first match.
    ''' </summary>
    Public Function ProcessExists(ByVal ProcessName As String) As Boolean

        'This function runs synchronously
        On Error Resume Next

        Dim processlist As System.Diagnostics.Process() = Nothing

        Dim RetVal = False

        Err.Clear()

        processlist = System.Diagnostics.Process.GetProcesses()

        For Each eProcesses As System.Diagnostics.Process In processlist

            ' The name also matches without its extension, cut at the first dot: "notepad.exe"
            ' matches "notepad", and "my.app.exe" is compared as "my".
            If LCase(Trim(eProcesses.ProcessName)) = LCase(Trim(ProcessName)) Or LCase(Trim(eProcesses.ProcessName)) =
                LCase(Trim(Split(ProcessName, ".")(0))) Then

                RetVal = True : Exit For

            End If

        Next


        Err.Clear()

        Return RetVal

    End Function
    ''' <summary>
    ''' Seconds since the constructed base date in local time. The division is integer division, so
    ''' partial seconds are dropped.
    ''' </summary>
    Public ReadOnly Property Seconds2000() As Long
        Get
            Dim lSeconds As Long = 0

            Dim d20 As New Date(630822816000000000) '1. jan 2000 00:00
            Dim dNow As Date = Date.Now
            ' Ticks are 100 ns units, so dividing by 10,000 gives milliseconds and dividing by
            ' 1,000 more gives seconds.
            Dim Ticks As Long = dNow.Ticks - d20.Ticks
            lSeconds = Ticks \ 10000 \ (1000)

            Return lSeconds
        End Get
    End Property

    ''' <summary>
    ''' Same tick arithmetic as Seconds2000, measured from a later base date.
    ''' </summary>
    Public ReadOnly Property Seconds2010() As Long
        Get
            Dim lSeconds As Long = 0

            Dim d20 As New Date(633979008000000000) '1. jan 2010 00:00
            Dim dNow As Date = Date.Now
            Dim Ticks As Long = dNow.Ticks - d20.Ticks
            lSeconds = Ticks \ 10000 \ (1000)

            Return lSeconds
        End Get
    End Property
    ''' <summary>
    ''' Same tick arithmetic as Seconds2000, measured from the base date in its comment.
    ''' </summary>
    Public ReadOnly Property Seconds2012() As Long
        Get
            Dim lSeconds As Long = 0

            Dim d20 As New Date(634609728000000000) '1. jan 2012 00:00
            Dim dNow As Date = Date.Now
            Dim Ticks As Long = dNow.Ticks - d20.Ticks
            lSeconds = Ticks \ 10000 \ (1000)

            Return lSeconds
        End Get
    End Property


    ''' <summary>
    ''' Formats a second count as HH:MM:SS, with at least two digits per field. Hours are not
    ''' wrapped, so 360000 gives "100:00:00", and negative input gives "00:00:00".
    ''' </summary>
    Public ReadOnly Property SecondsToString(ByVal InputSeconds As Long) As String
        Get

        On Error Resume Next

        Dim lSeconds As Integer = 0
        Dim lHours As Integer = 0
        Dim lMinuttes As Integer = 0


        Dim lOutput As String = ""

        ' Values outside Integer range make Parse fail; Resume Next then leaves lSeconds at 0, and
        ' the output is "00:00:00".
        lSeconds = Integer.Parse(InputSeconds)

        If lSeconds < 0 Then lSeconds = 0

        ' This is floating division: 3725 / 3600 is about 1.0347. Either decimal separator is
        ' normalised to "." and the whole part "1" is kept, which truncates.
        Dim tstr As String = lSeconds / 3600

        tstr = Replace(tstr, ",", ".")
        tstr = Split(tstr, ".")(0)


        If tstr <> "" Then
            lHours = CInt(tstr)
        Else
            lHours = lSeconds \ 3600
        End If

        If lHours < 0 Then
            lHours = 0
        End If

        ' Continuing the example, 3725 - 3600 leaves 125, which gives 2 minutes and 5 seconds, so
        ' the output is "01:02:05".
        lSeconds = lSeconds - (lHours * 60 * 60)

        If lSeconds < 0 Then lSeconds = 0

        tstr = lSeconds / 60

        tstr = Replace(tstr, ",", ".")
        tstr = Split(tstr, ".")(0)


        If tstr <> "" Then
            lMinuttes = CInt(tstr)
        Else
            lMinuttes = lSeconds \ 60
        End If

        If lMinuttes < 0 Then
            lMinuttes = 0
        End If

        lSeconds = lSeconds - (lMinuttes * 60)
        If lSeconds < 0 Then
            lSeconds = 0
        End If

        lOutput = (lHours.ToString().PadLeft(2, "0") & ":" & lMinuttes.ToString().PadLeft(2, "0") & ":" & lSeconds.ToString().PadLeft(2, "0"))
        ' Any stray minus sign in the text becomes a 0.
        lOutput = Replace(lOutput, "-", "0")

        Return lOutput

        End Get
    End Property


    ''' <summary>
    ''' Keeps the tileImage value in the native and the Wow6432Node Selravio CP keys valid and in
    ''' step. Valid values are an existing file path or exactly "selravio" or "default"; anything
    ''' else is blanked and then deleted.
    ''' </summary>
    Public Sub CheckCredentialTile()

        On Error Resume Next

        ' If a key is missing, OpenSubKey returns Nothing, the GetValue call fails under Resume
        ' Next, and the value is treated as empty.
        Dim SelravioCPx64 As String = CStr(Registry.LocalMachine.OpenSubKey("Software\Selravio\CP",
                                                                          False).GetValue("tileImage"))
        Dim SelravioCPx86 As String = CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP",
                                                                          False).GetValue("tileImage"))


        ' A value containing a backslash is treated as a path and removed if the file is gone. A
        ' value without one must match one of the two keywords, including case.
        If SelravioCPx64 <> "" Then
            If InStr(SelravioCPx64, "\") > 0 Then
                If Not System.IO.File.Exists(SelravioCPx64) Then
                    SelravioCPx64 = ""
                    Call Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", True).SetValue("tileImage", "")
                    Call Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", True).DeleteValue("tileImage")
                End If
            Else
                If SelravioCPx64 = "selravio" Or SelravioCPx64 = "default" Then
                Else
                    SelravioCPx64 = ""
                    Call Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", True).SetValue("tileImage", "")
                    Call Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", True).DeleteValue("tileImage")
                End If
            End If
        End If

        ' The same validation applied to the 32-bit view.
        If SelravioCPx86 <> "" Then
            If InStr(SelravioCPx86, "\") > 0 Then
                If Not System.IO.File.Exists(SelravioCPx86) Then
                    SelravioCPx86 = ""

                    Call Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP",
                                                          True).SetValue("tileImage", "")
                    Call Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP", True).DeleteValue(
                        "tileImage")
                End If
            Else
                If SelravioCPx86 = "selravio" Or SelravioCPx86 = "default" Then
                Else
                    SelravioCPx86 = ""
                    Call Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP",
                                                          True).SetValue("tileImage", "")
                    Call Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP", True).DeleteValue(
                        "tileImage")
                End If
            End If
        End If


        ' Copies only when exactly one view holds a valid value. Two different valid values are
        ' both left as they are, and a copy into a missing key fails silently.
        If Not (SelravioCPx64 = "" And SelravioCPx86 = "") Then
            If SelravioCPx64 <> SelravioCPx86 Then

                If SelravioCPx64 = "" And SelravioCPx86 <> "" Then
                    'Copy
                    Call Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", True).SetValue("tileImage", SelravioCPx86)
                ElseIf SelravioCPx64 <> "" And SelravioCPx86 = "" Then
                    'Copy
                    Call Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP", True).SetValue("tileImage",
                                                                                                           SelravioCPx64)
                End If

            End If
        End If


        Err.Clear()

    End Sub

End Module
