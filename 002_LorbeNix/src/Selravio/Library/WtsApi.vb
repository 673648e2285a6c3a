Imports System.Runtime.InteropServices
Imports System.Text

Namespace Global.Selravio.Library
    ''' <summary>
    ''' Terminal Services (WTS) session helpers: list sessions, read one session, disconnect or log
    ''' off a session and start a process as the user of a session. No member throws.
    ''' </summary>
    Public Class WtsApi
        Private Shared ReadOnly WTS_CURRENT_SERVER_HANDLE As IntPtr = IntPtr.Zero
        Private Const WTSWinStationName As Integer = 6
        Private Const WTSUserName As Integer = 5
        Private Const WTSDomainName As Integer = 7
        Private Const WTSConnectState As Integer = 8
        Private Const MAXIMUM_ALLOWED As Integer = &H2000000
        Private Const SecurityImpersonation As Integer = 2
        Private Const TokenPrimary As Integer = 1
        Private Const CREATE_UNICODE_ENVIRONMENT As Integer = &H400
        Private Const STARTF_USESHOWWINDOW As Integer = &H1
        Private Const SW_HIDE As Short = 0
        Private Const SW_SHOW As Short = 5

        Public Enum WTS_CONNECTSTATE_CLASS
            WTSActive = 0
            WTSConnected
            WTSConnectQuery
            WTSShadow
            WTSDisconnected
            WTSIdle
            WTSListen
            WTSReset
            WTSDown
            WTSInit
        End Enum

        ''' <summary>
        ''' One session. UserName and UserDomain are "" when no user is signed in.
        ''' </summary>
        Public Class WtsSession
            Public SessionId As Integer
            Public StationName As String = ""
            Public ConnectionState As WTS_CONNECTSTATE_CLASS
            Public UserName As String = ""
            Public UserDomain As String = ""
        End Class

        <StructLayout(LayoutKind.Sequential)>
        Private Structure WTS_SESSION_INFO
            Public SessionId As Integer
            Public pWinStationName As IntPtr
            Public State As Integer
        End Structure

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Structure STARTUPINFO
            Public cb As Integer
            Public lpReserved As String
            Public lpDesktop As String
            Public lpTitle As String
            Public dwX, dwY, dwXSize, dwYSize, dwXCountChars, dwYCountChars, dwFillAttribute, dwFlags As Integer
            Public wShowWindow As Short
            Public cbReserved2 As Short
            Public lpReserved2, hStdInput, hStdOutput, hStdError As IntPtr
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Private Structure PROCESS_INFORMATION
            Public hProcess, hThread As IntPtr
            Public dwProcessId, dwThreadId As Integer
        End Structure

        <DllImport("wtsapi32.dll", CharSet:=CharSet.Unicode)> Private Shared Function WTSEnumerateSessionsW(hServer As IntPtr, Reserved As Integer, Version As Integer, ByRef ppSessionInfo As IntPtr, ByRef pCount As Integer) As Boolean
        End Function
        <DllImport("wtsapi32.dll", CharSet:=CharSet.Unicode)> Private Shared Function WTSQuerySessionInformationW(hServer As IntPtr, SessionId As Integer, WTSInfoClass As Integer, ByRef ppBuffer As IntPtr, ByRef pBytesReturned As Integer) As Boolean
        End Function
        <DllImport("wtsapi32.dll")> Friend Shared Sub WTSFreeMemory(pMemory As IntPtr)
        End Sub
        <DllImport("wtsapi32.dll")> Private Shared Function WTSDisconnectSession(hServer As IntPtr, SessionId As Integer, bWait As Boolean) As Boolean
        End Function
        <DllImport("wtsapi32.dll")> Private Shared Function WTSLogoffSession(hServer As IntPtr, SessionId As Integer, bWait As Boolean) As Boolean
        End Function
        <DllImport("wtsapi32.dll")> Private Shared Function WTSQueryUserToken(SessionId As Integer, ByRef phToken As IntPtr) As Boolean
        End Function
        <DllImport("kernel32.dll", EntryPoint:="WTSGetActiveConsoleSessionId")> Private Shared Function NativeWTSGetActiveConsoleSessionId() As Integer
        End Function
        <DllImport("kernel32.dll")> Private Shared Function CloseHandle(hObject As IntPtr) As Boolean
        End Function
        <DllImport("advapi32.dll")> Private Shared Function DuplicateTokenEx(hExistingToken As IntPtr, dwDesiredAccess As Integer, lpTokenAttributes As IntPtr, ImpersonationLevel As Integer, TokenType As Integer, ByRef phNewToken As IntPtr) As Boolean
        End Function
        <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, EntryPoint:="CreateProcessAsUserW")> Private Shared Function CreateProcessAsUser(hToken As IntPtr, lpApplicationName As String, lpCommandLine As StringBuilder, lpProcessAttributes As IntPtr, lpThreadAttributes As IntPtr, bInheritHandles As Boolean, dwCreationFlags As Integer, lpEnvironment As IntPtr, lpCurrentDirectory As String, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Boolean
        End Function
        <DllImport("userenv.dll")> Private Shared Function CreateEnvironmentBlock(ByRef lpEnvironment As IntPtr, hToken As IntPtr, bInherit As Boolean) As Boolean
        End Function
        <DllImport("userenv.dll")> Private Shared Function DestroyEnvironmentBlock(lpEnvironment As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' All sessions on this machine. Returns an empty array on failure, never Nothing.
        ''' </summary>
        Public Shared Function GetSessions() As WtsSession()
            Dim list As New List(Of WtsSession)
            Dim pInfo As IntPtr = IntPtr.Zero
            Dim count As Integer = 0
            Try
                If WTSEnumerateSessionsW(WTS_CURRENT_SERVER_HANDLE, 0, 1, pInfo, count) Then
                    Dim size As Integer = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
                    For i As Integer = 0 To count - 1
                        Dim si As WTS_SESSION_INFO = CType(Marshal.PtrToStructure(IntPtr.Add(pInfo, i * size), GetType(WTS_SESSION_INFO)), WTS_SESSION_INFO)
                        Dim s As New WtsSession
                        s.SessionId = si.SessionId
                        s.StationName = If(Marshal.PtrToStringUni(si.pWinStationName), "")
                        s.ConnectionState = CType(si.State, WTS_CONNECTSTATE_CLASS)
                        s.UserName = QueryString(si.SessionId, WTSUserName)
                        s.UserDomain = QueryString(si.SessionId, WTSDomainName)
                        list.Add(s)
                    Next
                End If
            Catch
                list.Clear()
            Finally
                If pInfo <> IntPtr.Zero Then FreeMemory(pInfo)
            End Try
            Return list.ToArray()
        End Function

        ''' <summary>
        ''' One session. On failure the SessionId is set, the strings are "" and the state is WTSDown.
        ''' </summary>
        Public Shared Function GetSession(SessionID As Integer) As WtsSession
            On Error Resume Next
            Dim s As New WtsSession
            s.SessionId = SessionID
            s.ConnectionState = WTS_CONNECTSTATE_CLASS.WTSDown
            s.StationName = QueryString(SessionID, WTSWinStationName)
            s.UserName = QueryString(SessionID, WTSUserName)
            s.UserDomain = QueryString(SessionID, WTSDomainName)
            Dim p As IntPtr = IntPtr.Zero
            Dim n As Integer = 0
            If WTSQuerySessionInformationW(WTS_CURRENT_SERVER_HANDLE, SessionID, WTSConnectState, p, n) Then
                If n >= 4 Then s.ConnectionState = CType(Marshal.ReadInt32(p), WTS_CONNECTSTATE_CLASS)
                FreeMemory(p)
            End If
            Return s
        End Function

        ''' <summary>
        ''' The session attached to the physical console.
        ''' </summary>
        Public Shared Function GetActiveSession() As WtsSession
            Return GetSession(WTSGetActiveConsoleSessionId())
        End Function

        ''' <summary>
        ''' Console session id, or -1 (&amp;HFFFFFFFF) when no session is attached or the call fails.
        ''' </summary>
        Public Shared Function WTSGetActiveConsoleSessionId() As Integer
            Try
                Return NativeWTSGetActiveConsoleSessionId()
            Catch
                Return -1
            End Try
        End Function

        Public Shared Function DisconnectSession(SessionID As Integer, Wait As Boolean) As Boolean
            On Error Resume Next
            DisconnectSession = WTSDisconnectSession(WTS_CURRENT_SERVER_HANDLE, SessionID, Wait)
        End Function

        Public Shared Function LogoffSession(SessionID As Integer, Wait As Boolean) As Boolean
            On Error Resume Next
            LogoffSession = WTSLogoffSession(WTS_CURRENT_SERVER_HANDLE, SessionID, Wait)
        End Function

        ''' <summary>
        ''' Starts CommandLine as the user of the session on winsta0\default. An unquoted leading
        ''' "....exe " path is quoted first. Returns the new process id, or 0 on failure.
        ''' </summary>
        Public Shared Function StartProcessInSession(SessionID As Integer, CommandLine As String, WorkingDirectory As String, ShowWindow As Boolean) As Integer
            Dim hUser As IntPtr = IntPtr.Zero, hPrimary As IntPtr = IntPtr.Zero, env As IntPtr = IntPtr.Zero
            Dim pi As New PROCESS_INFORMATION
            Try
                Dim p As Integer = CommandLine.ToLowerInvariant().IndexOf(".exe ")
                If p > 0 AndAlso Not CommandLine.StartsWith("""") Then CommandLine = """" & CommandLine.Substring(0, p + 4) & """" & CommandLine.Substring(p + 4)
                If Not WTSQueryUserToken(SessionID, hUser) Then Return 0
                If Not DuplicateTokenEx(hUser, MAXIMUM_ALLOWED, IntPtr.Zero, SecurityImpersonation, TokenPrimary, hPrimary) Then Return 0
                If Not CreateEnvironmentBlock(env, hPrimary, False) Then env = IntPtr.Zero
                Dim si As New STARTUPINFO
                si.cb = Marshal.SizeOf(GetType(STARTUPINFO))
                si.lpDesktop = "winsta0\default"
                si.dwFlags = STARTF_USESHOWWINDOW
                si.wShowWindow = If(ShowWindow, SW_SHOW, SW_HIDE)
                If String.IsNullOrEmpty(WorkingDirectory) Then WorkingDirectory = Nothing
                If CreateProcessAsUser(hPrimary, Nothing, New StringBuilder(CommandLine), IntPtr.Zero, IntPtr.Zero, False, CREATE_UNICODE_ENVIRONMENT, env, WorkingDirectory, si, pi) Then Return pi.dwProcessId
                Return 0
            Catch
                Return 0
            Finally
                If env <> IntPtr.Zero Then DestroyEnvironmentBlock(env)
                CloseH(pi.hThread) : CloseH(pi.hProcess) : CloseH(hPrimary) : CloseH(hUser)
            End Try
        End Function

        ''' <summary>
        ''' A string session value, "" on failure.
        ''' </summary>
        Private Shared Function QueryString(SessionID As Integer, InfoClass As Integer) As String
            On Error Resume Next
            QueryString = ""
            Dim p As IntPtr = IntPtr.Zero
            Dim n As Integer = 0
            If WTSQuerySessionInformationW(WTS_CURRENT_SERVER_HANDLE, SessionID, InfoClass, p, n) Then
                QueryString = If(Marshal.PtrToStringUni(p), "")
                FreeMemory(p)
            End If
        End Function

        Private Shared Sub FreeMemory(p As IntPtr)
            On Error Resume Next
            WTSFreeMemory(p)
        End Sub

        Private Shared Sub CloseH(h As IntPtr)
            On Error Resume Next
            If h <> IntPtr.Zero Then CloseHandle(h)
        End Sub
    End Class
End Namespace
