' Resolves the UCN string for an inserted smart card, sends action messages and lock or logoff
' commands to user sessions, finds running processes, produces and formats second counts, and
' tidies a registry tile setting. UCN is the most involved part: it takes its value from a
' few-second memory cache, a pipe query to PipeClient, or a COM provider. It keeps the result in
' module-level state (UCNLock, UCNTCache, UCNTCacheSeconds, UCNCache, UCNCardReader) that persists
' between calls. Freshness is judged by comparing SecondsSTR values, and a source counts as fresh
' when the two differ by less than 5. Every routine except the Seconds20xx properties runs under
' On Error Resume Next and checks Err.Number where it matters.
Imports Microsoft.Win32
Imports System.IO
Imports Selravio.Library

Partial Module servicehelper
    ''' <summary>
    ''' Returns "" when no reader or card is present, or when every source fails. With a card
    ''' present it tries these in order: the memory cache if UCNTCacheSeconds is within 5 of now,
    ''' otherwise the pipe; then the COM provider; then the pipe again. The argument is passed to
    ''' the provider for that single lookup only.
    ''' </summary>
    Public ReadOnly Property UCN(Optional ByVal RetrievContainerNameDoNotUseCache As Boolean = False) As String
        Get
            On Error Resume Next
            Dim configstr As String = ""
            Dim lastconfigstr As String = ""
            Dim UCNstr As String = ""
            Dim IsCardReader As Boolean = False
            Dim CachedUCNstr As String = ""
            Dim TmpSeconds As String = ""
            Dim secondsDiff As Integer = 99
            Dim UseCachedUCN As Boolean = False
            Dim PipeUCNstr As String = ""
            Dim PipeSecondsstr As String = ""
            Dim loopCount As Integer = 0

            Logge.logge("finding UCN")

            '' Cache User Code
            If UCNLock Then
                ' Waits while another call holds UCNLock, sleeping 999 ms up to three times (about
                ' 3 s) and leaving early once the lock is released.
                loopCount = 1
                Do
                    Logge.logge("UCNLock is true")
                    System.Threading.Thread.Sleep(999)
                    If UCNLock = False Then
                        Exit Do
                    End If
                    loopCount = loopCount + 1
                Loop While loopCount <= 3
            End If
            UCNLock = False

            If UCNLock = False Then

                UCNLock = True
                ' With no reader, or with a reader but no card, nothing is looked up and
                ' CachedUCNstr stays "", so the property returns an empty string.
                If (MiniCSP.ReaderList.Length > 0) Then
                    Logge.logge("There is at least one Cardreader")
                    If (MiniCSP.CardsAvailable > 0) Then
                        Logge.logge("There is at least one Smartcard")
                        ' Both cached values must be non-empty to try the memory cache. If they
                        ' are present but stale, the first pipe query is skipped and the provider
                        ' is asked directly.
                        If (UCNTCacheSeconds <> "" And UCNTCache <> "") Then
                            TmpSeconds = SecondsSTR()
                            Err.Clear()
                            ' SecondsSTR returns a string, so both sides are converted back to
                            ' Long. For example, now 49530 and stamp 49527 give a difference of 3,
                            ' which is under 5, so the cached value is used.
                            secondsDiff = Math.Abs(CType(TmpSeconds, Long) - CType(UCNTCacheSeconds, Long))
                            If (secondsDiff < 5 And Err.Number = 0) Then
                                UseCachedUCN = True
                                CachedUCNstr = UCNTCache
                                Logge.logge("Using UCN from Cache")
                            End If
                        Else
                            TmpSeconds = SecondsSTR()
                            ' The reply is expected as seconds, underscore, UCN. A reply without
                            ' an underscore, or an empty reply, is ignored and the provider is
                            ' tried next.
                            PipeUCNstr = PipeClient.Main("get:NewUCN")
                            If (PipeUCNstr <> "" And TmpSeconds <> "") Then
                                Logge.logge("Got Pipe UCN: " & PipeUCNstr)
                                If (InStr(PipeUCNstr, "_") > 0) Then
                                    ' Only the text before the first underscore is the timestamp,
                                    ' and everything after it is the UCN, so the UCN may itself
                                    ' contain underscores. For example, "1000_AB_C" gives "1000"
                                    ' and "AB_C", since Len 9 − 4 − 1 = 4.
                                    PipeSecondsstr = Split(PipeUCNstr, "_")(0)
                                    PipeUCNstr = Trim(Right(PipeUCNstr, Len(PipeUCNstr) - Len(PipeSecondsstr) - 1))
                                    PipeSecondsstr = Trim(PipeSecondsstr)
                                    ' Err is cleared right before the conversion so that
                                    ' Err.Number reflects only this subtraction. If the conversion
                                    ' fails, secondsDiff keeps its previous value, so Err.Number is
                                    ' the only reliable rejection.
                                    Err.Clear()
                                    secondsDiff = Math.Abs(CType(TmpSeconds, Long) - CType(PipeSecondsstr, Long))
                                    If (secondsDiff < 5 And Err.Number = 0) Then
                                        UseCachedUCN = True
                                        UCNTCache = PipeUCNstr
                                        UCNCache = PipeUCNstr
                                        CachedUCNstr = PipeUCNstr
                                        Logge.logge("Using UCN from PIPE Cache: " & CachedUCNstr)
                                    Else
                                        Logge.logge("Pipe Cache to old: " & secondsDiff)
                                    End If
                                End If
                            End If
                        End If
                        ' The provider is late-bound through CreateObject and is queried only when
                        ' no cached or pipe value was accepted.
                        If UseCachedUCN = False Then
                            Dim provider As Object = CreateObject("SelravioCredentials.Provider")
                            provider.Called_From_DotNET()
                            If provider.info > 0 Then
                                ' Under Resume Next, a failure in creating the provider or reading
                                ' info falls into this block with Err set, so this check skips the
                                ' lookup.
                                If Err.Number = 0 Then

                                    ' UCNCardReader is a one-shot hint. It is passed in when set
                                    ' and cleared right after the lookup, whatever the result.
                                    If (UCNCardReader <> "") Then
                                        UCNstr = UCNCardReader
                                    End If

                                    ' The provider flag is set only around this single
                                    ' RetrievContainerName call and reset to False straight after
                                    ' it.
                                    provider.RetrievContainerNameDoNotUseCache = RetrievContainerNameDoNotUseCache
                                    CachedUCNstr = provider.RetrievContainerName(UCNstr, configstr, lastconfigstr, IsCardReader)
                                    provider.RetrievContainerNameDoNotUseCache = False
                                    UCNCardReader = ""
                                    ' The provider result is kept only when it is non-empty and
                                    ' IsCardReader is True after the call. Otherwise it is
                                    ' cleared.
                                    If (CachedUCNstr <> "" And IsCardReader = True) Then
                                        Logge.logge("Found CardUCN: " & CachedUCNstr)
                                        ' A result containing "\\.\" is replaced by
                                        ' provider.RealUCN. If RealUCN is empty, raises an error,
                                        ' or still contains "\\.\", the result is dropped and
                                        ' IsCardReader is set to False.
                                        If (InStr(CachedUCNstr, "\\.\") > 0) Then
                                            ' Err is cleared here so that the check below reflects
                                            ' only the RealUCN read.
                                            Err.Clear()
                                            If (provider.RealUCN <> "") Then
                                                If (Err.Number = 0) Then
                                                    CachedUCNstr = provider.RealUCN()
                                                    If (InStr(CachedUCNstr, "\\.\") > 0) Then
                                                        CachedUCNstr = "" : IsCardReader = False
                                                    End If
                                                Else
                                                    Logge.logge(Err.Description)
                                                    CachedUCNstr = "" : IsCardReader = False
                                                End If
                                            Else
                                                CachedUCNstr = "" : IsCardReader = False
                                            End If
                                        End If
                                    Else
                                        CachedUCNstr = ""
                                    End If
                                End If
                            End If
                            provider = Nothing
                            ' If the provider yielded nothing, the pipe is asked once more with
                            ' the same seconds, underscore and UCN parsing and the same window of
                            ' under 5.
                            If CachedUCNstr = "" Then
                                TmpSeconds = SecondsSTR()
                                PipeUCNstr = PipeClient.Main("get:NewUCN")
                                If (PipeUCNstr <> "" And TmpSeconds <> "") Then
                                    Logge.logge("Got Pipe UCN: " & PipeUCNstr)
                                    If (InStr(PipeUCNstr, "_") > 0) Then
                                        PipeSecondsstr = Split(PipeUCNstr, "_")(0)
                                        PipeUCNstr = Trim(Right(PipeUCNstr, Len(PipeUCNstr) - Len(PipeSecondsstr) - 1))
                                        PipeSecondsstr = Trim(PipeSecondsstr)
                                        Err.Clear()
                                        secondsDiff = Math.Abs(CType(TmpSeconds, Long) - CType(PipeSecondsstr, Long))
                                        If (secondsDiff < 5 And Err.Number = 0) Then
                                            UseCachedUCN = True
                                            UCNTCache = PipeUCNstr
                                            UCNCache = PipeUCNstr
                                            CachedUCNstr = PipeUCNstr
                                            Logge.logge("Using UCN from PIPE2 Cache: " & CachedUCNstr)
                                        Else
                                            Logge.logge("Pipe Cache to old: " & secondsDiff)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A reader with no card copies UCNTCache into UCNCache but returns "".
                        UCNCache = UCNTCache
                    End If
                End If

                ' Only a value freshly taken from the provider with a card reader restamps
                ' UCNTCacheSeconds. Values accepted from the pipe update UCNTCache and UCNCache
                ' but leave the old timestamp.
                If (CachedUCNstr <> "" And UseCachedUCN = False And IsCardReader = True) Then
                    UCNCache = CachedUCNstr
                    UCNTCache = CachedUCNstr
                    UCNTCacheSeconds = SecondsSTR()
                End If

                UCNLock = False

            Else
                Logge.logge("UCN using cache")
                CachedUCNstr = UCNCache
                If (Trim(CachedUCNstr) <> "") Then
                    UCNTCacheSeconds = SecondsSTR()
                Else
                    TmpSeconds = SecondsSTR()
                    PipeUCNstr = PipeClient.Main("get:NewUCN")
                    If (PipeUCNstr <> "" And TmpSeconds <> "") Then
                        Logge.logge("Got Pipe UCN2: " & PipeUCNstr)
                        If (InStr(PipeUCNstr, "_") > 0) Then
                            PipeSecondsstr = Split(PipeUCNstr, "_")(0)
                            PipeUCNstr = Trim(Right(PipeUCNstr, Len(PipeUCNstr) - Len(PipeSecondsstr) - 1))
                            PipeSecondsstr = Trim(PipeSecondsstr)
                            Err.Clear()
                            secondsDiff = Math.Abs(CType(TmpSeconds, Long) - CType(PipeSecondsstr, Long))
                            If (secondsDiff < 5 And Err.Number = 0) Then
                                UseCachedUCN = True
                                CachedUCNstr = PipeUCNstr
                                Logge.logge("Using UCN from PIPE3 Cache: " & CachedUCNstr)
                            Else
                                Logge.logge("Pipe Cache to old5: " & secondsDiff)
                            End If
                        End If
                    End If

                End If

            End If

            Logge.logge("Leaving UCN with: " & CachedUCNstr)

            Return CachedUCNstr
        End Get
    End Property
    ''' <summary>
    ''' Returns Seconds(Now) as a string and clears Err, so callers' Err.Number checks start clean.
    ''' </summary>
    Function SecondsSTR() As String
        On Error Resume Next

        Dim ReturnStr As String = Seconds(Now)
        Err.Clear()
        Return ReturnStr
    End Function

    ''' <summary>
    ''' Builds a comparable second count from the formatted date fields rather than from a true
    ''' elapsed time. Months count as 31 days, and only the final year digit contributes.
    ''' </summary>
    Public ReadOnly Property Seconds(ByVal Thetime As Object) As Long
        Get
            On Error Resume Next

            ' The format yields exactly 19 characters. Once the spaces are removed, the digits are
            ' consumed two at a time from the right: seconds, minutes, hours, day, month, then one
            ' year digit.
            Dim str1 As String = Right(Format(Thetime, "yyyy MM dd HH mm ss"), 19)
            Dim StrSeconds As Long = 0
            str1 = Replace(str1, " ", "")
            ' Right returns a string that VB converts implicitly. For a time of 13 45 30, the
            ' first three steps give 30 + 45·60 + 13·3600 = 49530.
            StrSeconds = StrSeconds + Right(str1, 2)
            str1 = Trim(Left(str1, Len(str1) - 2))
            StrSeconds = StrSeconds + Right(str1, 2) * 60
            str1 = Trim(Left(str1, Len(str1) - 2))
            StrSeconds = StrSeconds + Right(str1, 2) * 60 * 60
            str1 = Trim(Left(str1, Len(str1) - 2))
            StrSeconds = StrSeconds + Right(str1, 2) * 60 * 60 * 24
            str1 = Trim(Left(str1, Len(str1) - 2))
            StrSeconds = StrSeconds + Right(str1, 2) * 60 * 60 * 24 * 31
            str1 = Trim(Left(str1, Len(str1) - 2))
            StrSeconds = StrSeconds + Right(str1, 1) * 60 * 60 * 24 * 31 * 12
            str1 = Trim(Left(str1, Len(str1) - 1))

            Err.Clear()
            Return StrSeconds
        End Get
    End Property

    ''' <summary>
    ''' A negative SessionID, the default, is replaced with OOPCache.Session_ID before the message
    ''' is sent.
    ''' </summary>
    Public Sub DoAction(Optional ByVal SessionID As Long = -1, Optional ByVal cardtype As String = "selravio", Optional ByVal Argument As String = "null")
        On Error Resume Next

        If (SessionID < 0) Then SessionID = OOPCache.Session_ID
        Logge.logge("Calling DoAction for Session: " & SessionID)

        ' The message is "doaction:" followed by the session id, cardtype and Argument, separated
        ' by Chr(0). Any reply from the pipe is discarded.
        Call PipeClient.Main("doaction:" & CStr(SessionID) + Chr(0) + cardtype + Chr(0) + Argument)

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Same framing and session fallback as DoAction, with the prefix "stopaction:".
    ''' </summary>
    Public Sub StopAction(Optional ByVal SessionID As Long = -1, Optional ByVal cardtype As String = "selravio", Optional ByVal Argument As String = "null")
        On Error Resume Next

        If (SessionID < 0) Then SessionID = OOPCache.Session_ID
        Logge.logge("Calling StopAction for Session: " & SessionID)

        Call PipeClient.Main("stopaction:" & CStr(SessionID) + Chr(0) + cardtype + Chr(0) + Argument)

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns True only when a launch reports success. After the launch attempt, a non-negative
    ''' session id is always passed to WtsApi.DisconnectSession, whatever the launch result.
    ''' </summary>
    Public Function LaunchLockScreenInSession(ByVal SessionID As Integer, Optional ByVal LaunchInCurrentSession As Boolean = False) As Boolean
        On Error Resume Next

        Dim System32 As String = SelravioFunctions.SystemDir(32)
        Dim System64 As String = SelravioFunctions.SystemDir(64)
        Dim RunDLLPath As String = ""
        Dim WorkDir As String = ""
        ' A negative SessionID forces a local launch in the current process's session.
        If (SessionID < 0) Then LaunchInCurrentSession = True
        Dim retval As Boolean = False
        ' If only one system directory is known, it stands in for the other, so both candidate
        ' paths below are usable.
        If (System32 = "" And System64 <> "") Then System32 = System64
        If (System32 <> "" And System64 = "") Then System64 = System32
        Logge.logge("Going to launch LaunchLockScreenInSession")

        Err.Clear()
        ' The directory string and "RunDll32.exe" are joined without a separator. The 64 directory
        ' is tried first, and WorkDir is set only when the file exists.
        RunDLLPath = System64 + "RunDll32.exe"
        If (File.Exists(RunDLLPath) = False) Then
            RunDLLPath = ""
        Else
            If (Err.Number = 0) Then WorkDir = System64
        End If
        Err.Clear()
        Err.Clear()
        ' The 32 directory is the fallback when the first candidate was missing or no working
        ' directory was set.
        If (RunDLLPath = "" Or WorkDir = "") Then
            Err.Clear()
            RunDLLPath = System32 + "RunDll32.exe"
            If (File.Exists(RunDLLPath) = False) Then
                RunDLLPath = ""
            Else
                If (Err.Number = 0) Then WorkDir = System32
            End If
            Err.Clear()
        End If
        Logge.logge("RunDLLPath: " + RunDLLPath)
        If File.Exists(RunDLLPath) Then
            ' Launching into another session goes through SelravioFunctions.LaunchRunDLLInSession,
            ' and only when a working directory was found.
            If Not LaunchInCurrentSession Then
                If (WorkDir <> "") Then
                    retval = SelravioFunctions.LaunchRunDLLInSession(SessionID, "User32.dll,LockWorkStation", WorkDir)
                End If
            Else
                If (SessionID < 0) Then SessionID = OOPCache.Session_ID
                ' A local launch runs RunDll32 with LockWorkStation directly, and retval is True
                ' when Start reports a new process.
                Dim p As New Process
                p.StartInfo.FileName = RunDLLPath
                p.StartInfo.Arguments = "User32.dll,LockWorkStation"
                If (WorkDir <> "") Then
                    p.StartInfo.WorkingDirectory = WorkDir
                End If
                retval = p.Start()
                p.Dispose()
            End If
        End If
        ' A requested local launch always resolves a negative id to OOPCache.Session_ID, even when
        ' RunDll32 was not found, so the disconnect below still targets that session.
        If LaunchInCurrentSession Then
            If (SessionID < 0) Then SessionID = OOPCache.Session_ID
        End If
        If SessionID > -1 Then Call WtsApi.DisconnectSession(SessionID, False)
        Err.Clear()
        Logge.logge("Leaving launch LaunchLockScreenInSession: " + CStr(retval))
        Err.Clear()

        Return (retval)
    End Function
    ''' <summary>
    ''' Uses the same directory selection as LaunchLockScreenInSession but only launches into the
    ''' given session, and never disconnects it.
    ''' </summary>
    Public Function LaunchLogOffInSession(ByVal SessionID As Integer) As Boolean
        On Error Resume Next

        Dim System32 As String = SelravioFunctions.SystemDir(32)
        Dim System64 As String = SelravioFunctions.SystemDir(64)
        Dim RunDLLPath As String = ""
        Dim WorkDir As String = ""
        Dim retval As Boolean = False
        If (System32 = "" And System64 <> "") Then System32 = System64
        If (System32 <> "" And System64 = "") Then System64 = System32
        Logge.logge("Going to launch LaunchLogOffInSession")

        Err.Clear()
        RunDLLPath = System64 + "RunDll32.exe"
        If (File.Exists(RunDLLPath) = False) Then
            RunDLLPath = ""
        Else
            If (Err.Number = 0) Then WorkDir = System64
        End If
        Err.Clear()
        Err.Clear()
        If (RunDLLPath = "" Or WorkDir = "") Then
            Err.Clear()
            RunDLLPath = System32 + "RunDll32.exe"
            If (File.Exists(RunDLLPath) = False) Then
                RunDLLPath = ""
            Else
                If (Err.Number = 0) Then WorkDir = System32
            End If
            Err.Clear()
        End If
        ' An empty WorkDir means neither RunDll32 path existed, and False is returned without
        ' launching.
        If (WorkDir <> "") Then
            Logge.logge("Going to call user32.dll,ExitWindowsEx")
            retval = SelravioFunctions.LaunchRunDLLInSession(SessionID, "user32.dll,ExitWindowsEx", WorkDir)
        End If
        Err.Clear()
        Logge.logge("Leaving launch LaunchLogOffInSession: " + CStr(retval))
        Err.Clear()

        Return retval
    End Function

    ''' <summary>
    ''' Returns False on an empty process list or a failed enumeration.
    ''' </summary>
    Public Function ProcessExists(ByVal ProcessName As String) As Boolean
        On Error Resume Next

        Dim proclist() As Process = Nothing
        Dim retval As Boolean = False
        Err.Clear()
        proclist = Process.GetProcesses
        For Each proc As Process In proclist
            ' Matching is trimmed and case-insensitive, against either the whole name or the part
            ' before its first dot. For example, "notepad.exe" matches a process whose ProcessName
            ' is "notepad".
            If LCase(Trim(proc.ProcessName)) = LCase(Trim(ProcessName)) Or LCase(Trim(proc.ProcessName)) = LCase(Trim(Split(ProcessName, ".")(0))) Then
                retval = True
                Exit For
            End If
        Next
        Err.Clear()

        Return retval
    End Function

    ''' <summary>
    ''' Whole seconds from the fixed tick count baseDate to now: ticks divided by 10000 give
    ''' milliseconds, then by 1000 give seconds. Integer division truncates, and the result is
    ''' negative if now is earlier.
    ''' </summary>
    Public ReadOnly Property Seconds2000() As Long
        Get
            Dim baseDate As DateTime
            Dim currentTime As DateTime
            baseDate = New DateTime(630822816000000000)
            currentTime = DateTime.Now
            Dim convDiff As Long = (currentTime.Ticks - baseDate.Ticks)
            Return (convDiff \ 10000) \ 1000
        End Get
    End Property
    ''' <summary>
    ''' Same computation as Seconds2000 with a different fixed baseDate.
    ''' </summary>
    Public ReadOnly Property Seconds2010() As Long
        Get
            Dim baseDate As DateTime
            Dim currentTime As DateTime
            baseDate = New DateTime(633979008000000000)
            currentTime = DateTime.Now
            Dim convDiff As Long = (currentTime.Ticks - baseDate.Ticks)
            Return (convDiff \ 10000) \ 1000
        End Get
    End Property
    ''' <summary>
    ''' Same computation again with its own fixed baseDate.
    ''' </summary>
    Public ReadOnly Property Seconds2012() As Long
        Get
            Dim baseDate As DateTime
            Dim currentTime As DateTime
            baseDate = New DateTime(634609728000000000)
            currentTime = DateTime.Now
            Dim convDiff As Long = (currentTime.Ticks - baseDate.Ticks)
            Return (convDiff \ 10000) \ 1000
        End Get
    End Property

    ''' <summary>
    ''' Formats a second count as HH:MM:SS. Hours are padded to at least two digits, so 100 hours or
    ''' more print in full.
    ''' </summary>
    Public ReadOnly Property SecondsToString(ByVal InputSeconds As Long) As String
        Get
            On Error Resume Next

            Dim ReturnStr As String = ""
            Dim Seconds As Integer = 0
            Dim Minutes As Integer = 0
            Dim Hours As Integer = 0

            ' A value outside Int32 range makes Parse fail, Seconds stays 0, and the result is
            ' "00:00:00". Negative values are clamped to 0.
            Seconds = Int32.Parse(InputSeconds)
            If (Seconds < 0) Then Seconds = 0
            ' The quotient is turned into text, any decimal comma is normalised to a dot, and the
            ' integer part is taken. For example, 3725 gives 1.03… → Hours 1, leaving 125. Then
            ' 125/60 gives 2.08… → Minutes 2, leaving 5, for "01:02:05".
            Dim tmp As String = Seconds / 3600.0R
            tmp = Replace(tmp, ",", ".")
            tmp = Split(tmp, ".")(0)
            ' If the text is empty, integer division gives the same whole part.
            If (tmp <> "") Then Hours = CType(tmp, Integer) Else Hours = Seconds \ 3600
            If (Hours < 0) Then Hours = 0
            Seconds = Seconds - (Hours * 60 * 60)
            If (Seconds < 0) Then Seconds = 0
            tmp = Seconds / 60.0R
            tmp = Replace(tmp, ",", ".")
            tmp = Split(tmp, ".")(0)
            If (tmp <> "") Then Minutes = CType(tmp, Integer) Else Minutes = Seconds \ 60
            If (Minutes < 0) Then Minutes = 0
            Seconds = Seconds - (Minutes * 60)
            If (Seconds < 0) Then Seconds = 0

            ReturnStr = Hours.ToString.PadLeft(2, _
                        "0"c) & ":" & Minutes.ToString.PadLeft(2, _
                        "0"c) & ":" & Seconds.ToString.PadLeft(2, _
                        "0"c)
            ReturnStr = Replace(ReturnStr, "-", "0")
            Return ReturnStr
        End Get
    End Property
    ''' <summary>
    ''' Checks the tileImage value under the native key and the Wow6432Node key, then copies a
    ''' surviving value to whichever side is empty.
    ''' </summary>
    Public Sub CheckCredentialTile()
        On Error Resume Next

        Dim TileStr As String
        Dim TileStr64 As String
        ' A missing key or value leaves the string Nothing, which VB compares equal to "", so it
        ' counts as empty.
        TileStr = CStr(Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", False).GetValue("tileImage"))
        TileStr64 = CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP", False).GetValue("tileImage"))
        ' A value is kept only if it contains a backslash and the file exists, or if it is exactly
        ' "selravio" or "default" (case-sensitive). Anything else is removed.
        If (TileStr <> "") Then
            If (InStr(TileStr, "\") > 0) Then
                If Not File.Exists(TileStr) Then
                    TileStr = ""
                    ' The value is emptied before deletion, so it is left blank even if the delete
                    ' fails.
                    Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", True).SetValue("tileImage", "")
                    Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", True).DeleteValue("tileImage")
                End If
            Else
                If (TileStr = "selravio" Or TileStr = "default") Then

                Else
                    TileStr = ""
                    Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", True).SetValue("tileImage", "")
                    Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", True).DeleteValue("tileImage")
                End If
            End If
        End If
        If (TileStr64 <> "") Then
            If (InStr(TileStr64, "\") > 0) Then
                If Not File.Exists(TileStr64) Then
                    TileStr64 = ""
                    Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP", True).SetValue("tileImage", "")
                    Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP", True).DeleteValue("tileImage")
                End If
            Else
                If (TileStr64 = "selravio" Or TileStr64 = "default") Then

                Else
                    TileStr64 = ""
                    Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP", True).SetValue("tileImage", "")
                    Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP", True).DeleteValue("tileImage")
                End If
            End If
        End If
        ' Two different non-empty values are both left untouched. Only a one-sided value is copied
        ' across.
        If (TileStr <> "" Or TileStr64 <> "") Then
            If (TileStr <> TileStr64) Then
                If (TileStr = "" And TileStr64 <> "") Then
                    Registry.LocalMachine.OpenSubKey("Software\Selravio\CP", True).SetValue("tileImage", TileStr64)
                ElseIf (TileStr <> "" And TileStr64 = "") Then
                    Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Selravio\CP", True).SetValue("tileImage", TileStr)
                End If
            End If
        End If

        Err.Clear()
    End Sub
End Module
