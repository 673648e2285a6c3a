Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports LorbeNix

Namespace Global.Selravio.Library
    ''' <summary>
    ''' System folders, sessions and users, file permissions and process helpers of the service.
    ''' Session work goes through WtsApi and therefore needs Windows.
    ''' </summary>
    Public Module SelravioFunctions

        ''' <summary>
        ''' 32: the 32-bit system folder (SysWOW64 on a 64-bit Windows); 64: the native System32, seen
        ''' as Sysnative from a 32-bit process. Ends in "\"; "" when there is no such folder.
        ''' </summary>
        Public Function SystemDir(ByVal Bits As Integer) As String
            On Error Resume Next
            Dim sDir As String = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)
            If Bits = 64 Then
                If Not Environment.Is64BitOperatingSystem Then Return ""
                sDir = Environment.GetFolderPath(Environment.SpecialFolder.System)
                If Not Environment.Is64BitProcess Then sDir = Environment.GetFolderPath(Environment.SpecialFolder.Windows) & "\Sysnative"
            End If
            If sDir = "" Or Not IO.Directory.Exists(sDir) Then Return ""
            Return sDir & "\"
        End Function

        Public Function getWindowsRunningMode() As Integer
            Return If(Environment.Is64BitOperatingSystem, 64, 32)
        End Function

        <DllImport("wtsapi32.dll", CharSet:=CharSet.Unicode)> Private Function WTSEnumerateProcessesW(hServer As IntPtr, Reserved As Integer, Version As Integer, ByRef ppProcessInfo As IntPtr, ByRef pCount As Integer) As Boolean
        End Function

        ''' <summary>
        ''' Ends the programs of a session, as wtsapi32 lists them (WTS_PROCESS_INFO: session id,
        ''' process id, name, SID), before it is logged off or Windows goes down. System processes
        ''' and the service itself are spared.
        ''' </summary>
        Public Sub KillAppsFromSession(ByVal SessionID As Integer)
            On Error Resume Next
            Dim Spared() As String = {"system", "idle", "smss.exe", "csrss.exe", "wininit.exe", "winlogon.exe", "services.exe", "lsass.exe", "svchost.exe", "dwm.exe", "fontdrvhost.exe", "logonui.exe"}
            Dim pInfo As IntPtr = IntPtr.Zero, Count As Integer = 0, OwnID As Integer = Process.GetCurrentProcess.Id
            If WTSEnumerateProcessesW(IntPtr.Zero, 0, 1, pInfo, Count) Then
                For i As Integer = 0 To Count - 1
                    Dim pEntry As IntPtr = IntPtr.Add(pInfo, i * (8 + 2 * IntPtr.Size))
                    Dim ProcessID As Integer = Marshal.ReadInt32(pEntry, 4)
                    Dim ProcessName As String = LCase(Marshal.PtrToStringUni(Marshal.ReadIntPtr(pEntry, 8)))
                    If Marshal.ReadInt32(pEntry) = SessionID And ProcessID <> OwnID And Array.IndexOf(Spared, ProcessName) = -1 Then Process.GetProcessById(ProcessID).Kill()
                Next
                WtsApi.WTSFreeMemory(pInfo)
            End If
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Lets Users change a shared ini file.
        ''' </summary>
        Public Sub SetPermissionsFile(ByVal FilePath As String)
            Dim fs As FileSecurity = IO.File.GetAccessControl(FilePath)
            fs.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing), FileSystemRights.Modify, AccessControlType.Allow))
            IO.File.SetAccessControl(FilePath, fs)
        End Sub

        ''' <summary>
        ''' Lets Users change the folder and everything in it.
        ''' </summary>
        Public Sub SetPermissionsDirectory(ByVal DirPath As String)
            Dim ds As DirectorySecurity = IO.Directory.GetAccessControl(DirPath)
            ds.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing), FileSystemRights.Modify, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))
            IO.Directory.SetAccessControl(DirPath, ds)
        End Sub

        ''' <summary>
        ''' Only SYSTEM, Administrators and Power Users may change the file; Users may read and run it.
        ''' </summary>
        Public Sub SetPermissionsFile_PowerUserONLY(ByVal FilePath As String)
            Dim fs As FileSecurity = IO.File.GetAccessControl(FilePath)
            fs.PurgeAccessRules(New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing))
            fs.PurgeAccessRules(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing))
            fs.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing), FileSystemRights.ReadAndExecute, AccessControlType.Allow))
            For Each sid As WellKnownSidType In {WellKnownSidType.LocalSystemSid, WellKnownSidType.BuiltinAdministratorsSid, WellKnownSidType.BuiltinPowerUsersSid}
                fs.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(sid, Nothing), FileSystemRights.FullControl, AccessControlType.Allow))
            Next
            IO.File.SetAccessControl(FilePath, fs)
        End Sub

        ''' <summary>
        ''' "DOMAIN\user" of every session that has a user; never Nothing.
        ''' </summary>
        Public Function LoggedOnUsers(ByVal WithDomain As Boolean) As String()
            Dim Users As New List(Of String)
            For Each ws As WtsApi.WtsSession In WtsApi.GetSessions()
                Dim UserPath As String = ws.UserName
                If WithDomain And ws.UserDomain <> "" Then UserPath = ws.UserDomain & "\" & UserPath
                If ws.UserName <> "" And Not Users.Contains(UserPath) Then Users.Add(UserPath)
            Next
            Return Users.ToArray()
        End Function

        Public Function Logged_On_Users() As String()
            Return LoggedOnUsers(True)
        End Function

        ''' <summary>
        ''' Starts the credential provider program of the install folder when users are to be
        ''' watched and it is not running yet.
        ''' </summary>
        Public Sub StartCredentialProvider(ByVal Users() As String, ByVal SelravioPath As String)
            On Error Resume Next
            If Users.Length > 0 And IO.File.Exists(SelravioPath & "SelravioCredentials.exe") And Not servicehelper.ProcessExists("SelravioCredentials.exe") Then
                Process.Start(SelravioPath & "SelravioCredentials.exe")
            End If
            Err.Clear()
        End Sub

        Public ReadOnly Property ActiveSessions As Integer
            Get
                Return Array.FindAll(WtsApi.GetSessions(), Function(ws) ws.ConnectionState = WtsApi.WTS_CONNECTSTATE_CLASS.WTSActive).Length
            End Get
        End Property

        ''' <summary>
        ''' Number of active or connected sessions with a user.
        ''' </summary>
        Public Function ConnectedUser(ByVal WithUser As Boolean) As Integer
            Return Array.FindAll(WtsApi.GetSessions(), Function(ws) (ws.ConnectionState = WtsApi.WTS_CONNECTSTATE_CLASS.WTSActive Or ws.ConnectionState = WtsApi.WTS_CONNECTSTATE_CLASS.WTSConnected) And (ws.UserName <> "" Or Not WithUser)).Length
        End Function

        ''' <summary>
        ''' Runs WorkingDirectory &amp; "RunDll32.exe " &amp; Arguments on the user's desktop of the
        ''' session; True when it started.
        ''' </summary>
        Public Function LaunchRunDLLInSession(ByVal SessionID As Integer, ByVal Arguments As String, ByVal WorkingDirectory As String) As Boolean
            Return WtsApi.StartProcessInSession(SessionID, WorkingDirectory & "RunDll32.exe " & Arguments, WorkingDirectory, True) > 0
        End Function

        ''' <summary>
        ''' Disconnects every session of the user; a blank domain matches any.
        ''' </summary>
        Public Sub DisconnectSessions(ByVal UserName As String, ByVal Domain As String)
            For Each ws As WtsApi.WtsSession In WtsApi.GetSessions()
                If LCase(ws.UserName) = LCase(UserName) And (Domain = "" Or LCase(ws.UserDomain) = LCase(Domain)) Then WtsApi.DisconnectSession(ws.SessionId, False)
            Next
        End Sub

        ''' <summary>
        ''' Bytes as hex pairs with spaces, e.g. "3B 04 49".
        ''' </summary>
        Public Function ByteArrayToString(ByVal Bytes() As Byte) As String
            Return BitConverter.ToString(Bytes).Replace("-", " ")
        End Function
    End Module
End Namespace
