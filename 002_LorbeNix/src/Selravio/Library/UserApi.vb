Imports System.Runtime.InteropServices
Imports System.Security.Principal

Namespace Global.Selravio.Library
    ''' <summary>
    ''' Ends the Windows session or the machine (ExitWindowsEx) after enabling the shutdown privilege.
    ''' </summary>
    Public Class UserApi
        Private Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
        Private Const TOKEN_QUERY As Integer = &H8
        Private Const SE_PRIVILEGE_ENABLED As Integer = &H2
        Private Const SE_SHUTDOWN_NAME As String = "SeShutdownPrivilege"
        Private Const SHTDN_REASON_MAJOR_OTHER As Integer = 0

        <Flags> Public Enum ExitOptions As Integer
            LogOff = 0
            Shutdown = 1
            Reboot = 2
            Force = 4
            Poweroff = 8
            ForceIfHung = &H10
        End Enum
        ''' <summary>
        ''' TOKEN_PRIVILEGES with one LUID_AND_ATTRIBUTES entry; Pack 4 puts the LUID at offset 4 (16 bytes).
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=4)>
        Private Structure TOKEN_PRIVILEGES
            Public PrivilegeCount As Integer
            Public Luid As Long
            Public Attributes As Integer
        End Structure
        <DllImport("advapi32.dll")> Private Shared Function OpenProcessToken(ProcessHandle As IntPtr, DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As Boolean
        End Function
        <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, EntryPoint:="LookupPrivilegeValueW")> Private Shared Function LookupPrivilegeValue(lpSystemName As String, lpName As String, ByRef lpLuid As Long) As Boolean
        End Function
        <DllImport("advapi32.dll")> Private Shared Function AdjustTokenPrivileges(TokenHandle As IntPtr, DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES, BufferLength As Integer, PreviousState As IntPtr, ReturnLength As IntPtr) As Boolean
        End Function
        <DllImport("kernel32.dll")> Private Shared Function CloseHandle(hObject As IntPtr) As Boolean
        End Function
        <DllImport("user32.dll")> Private Shared Function ExitWindowsEx(uFlags As Integer, dwReason As Integer) As Boolean
        End Function

        Public Shared Function ExitWindows(Options As ExitOptions) As Boolean
            On Error Resume Next
            Dim hToken As IntPtr = IntPtr.Zero, id As Long = 0
            If OpenProcessToken(Process.GetCurrentProcess().Handle, TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, hToken) Then
                If LookupPrivilegeValue(Nothing, SE_SHUTDOWN_NAME, id) Then
                    Dim tp As New TOKEN_PRIVILEGES With {.PrivilegeCount = 1, .Luid = id, .Attributes = SE_PRIVILEGE_ENABLED}
                    AdjustTokenPrivileges(hToken, False, tp, 0, IntPtr.Zero, IntPtr.Zero)
                End If
                CloseHandle(hToken)
            End If
            ExitWindows = ExitWindowsEx(CInt(Options), SHTDN_REASON_MAJOR_OTHER)
        End Function
    End Class

    Public Class UserProcess
        Public Shared Sub TerminateProcess(ProcessID As Integer)
            On Error Resume Next
            Process.GetProcessById(ProcessID).Kill()
        End Sub
    End Class

    Public Class Utilities
        Public Shared Function IsRunningElevated() As Boolean
            On Error Resume Next
            IsRunningElevated = New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
        End Function
    End Class
End Namespace
