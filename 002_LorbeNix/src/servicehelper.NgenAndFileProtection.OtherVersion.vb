' Runs housekeeping for a Windows service. It checks whether the process runs as LocalSystem,
' compiles its own executable to a native image with ngen.exe from the current runtime folder,
' finds the ServiceClient.exe path and restricts the permissions on two service executables.
' WorkerThread takes an integer command and either consumes a pending command string from the
' credential service INI file, disconnects sessions, or logs the job to the event log. Every
' routine uses On Error Resume Next and clears Err, so failures never reach the caller.
Imports System.Runtime.InteropServices
Imports System.DirectoryServices
Imports System.Threading
Imports Selravio.Library


Partial Module servicehelper

#Region "Add User Properties for Logon/Logoff Script Home / Profile path"
    Public Enum BitHives
        AutoHive
        BothHives
        Bit32
        bit64
    End Enum



#End Region



    ''' <summary>
    ''' Returns True only when the current Windows identity is the LocalSystem account; every other
    ''' account gives False.
    ''' </summary>
    Public Function IsSystem() As Boolean
        On Error Resume Next

        Dim objIdentity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()

        If (objIdentity.IsSystem) Then
            IsSystem = True
        Else
            IsSystem = False
        End If
        Err.Clear()
    End Function

    Private Sub CallNGEN_ME()
        On Error Resume Next

        Dim app_path As String
        ' The path is trimmed and lowercased, so the comparison with MyPathCache below ignores
        ' case and surrounding spaces.
        app_path = Trim(LCase(System.Reflection.Assembly.GetExecutingAssembly.Location))
        Err.Clear()

        ' Native compilation runs only as SYSTEM and only for a path that differs from
        ' MyPathCache. MyPathCache is set before CallNGEN runs, so the same executable is not
        ' compiled twice in this process, even when the compile fails.
        If app_path <> "" And LCase(Trim(MyPathCache)) <> LCase(Trim(app_path)) And IsSystem() Then
            If System.IO.File.Exists(app_path) Then
                'ok
                If Err.Number = 0 Then
                    ' This is a substring test: ".exe" may appear anywhere in the path.
                    If InStr(LCase(app_path), ".exe") > 0 Then
                        'ok
                        If Err.Number = 0 Then
                            MyPathCache = app_path
                            ' ###########################################################################################
                            ' #do re-compile NGEN for speed performance 
                            CallNGEN(app_path)
                            ' ###########################################################################################
                            Err.Clear()
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Sub

    Private Sub CallNGEN(ByVal TobeCompiled As String)
        On Error Resume Next

        Dim dir As String = ""
        Dim ngen As String = ""
        Dim NGEN32 As Process = Nothing
        Dim path As String = ""

        ' Repeats the caller's guards, so this routine can also be called directly with any path.
        If TobeCompiled <> "" And InStr(LCase(TobeCompiled), ".exe") > 0 Then
            If System.IO.File.Exists(TobeCompiled) Then
                If Err.Number = 0 Then
                    path = TobeCompiled
                    ' The runtime directory belongs to the CLR that is running now, so the
                    ' ngen.exe found there matches that runtime.
                    dir = System.Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory

                    ngen = System.IO.Path.Combine(dir, "ngen.exe")
                    Err.Clear()

                    If System.IO.File.Exists(ngen) Then
                        NGEN32 = New Process
                        NGEN32.StartInfo.FileName = ngen
                        ' Chr(34) puts quotes around the path, so a path with spaces reaches ngen
                        ' as a single argument.
                        NGEN32.StartInfo.Arguments = "install " & Chr(34) & path & Chr(34)
                        NGEN32.Start()
                        ' WaitForExit blocks the calling thread until ngen has finished, which can
                        ' take a long time.
                        NGEN32.WaitForExit() 'wait for exit due to heavy load
                        NGEN32.Dispose()

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks for ServiceClient.exe in SelravioPath first, then in the folder of this assembly.
    ''' </summary>
    Public Sub WarmUpServiceClient()
        On Error Resume Next

        Dim TargetExecutable As String = ""
        Dim NormalPath = System.Reflection.Assembly.GetExecutingAssembly().Location

        Err.Clear()
        ' SelravioPath is joined without a separator here, so it must already end with a backslash
        ' for this check to find the file.
        If System.IO.File.Exists(SelravioPath & "ServiceClient.exe") Then
            If Err.Number = 0 Then
                TargetExecutable = SelravioPath & "ServiceClient.exe"
            End If

        ElseIf NormalPath <> "" Then
            ' Drops the last path segment and adds the client name, e.g. "C:\Svc\LorbeNix.exe"
            ' becomes "C:\Svc\ServiceClient.exe".
            NormalPath = (Left(NormalPath, Len(NormalPath) - Len(Split(NormalPath, "\", -1)(UBound(Split(NormalPath, "\", -1)))))) & "ServiceClient.exe"
            Err.Clear()

            If System.IO.File.Exists(NormalPath) Then
                If Err.Number = 0 Then
                    TargetExecutable = NormalPath
                End If
            End If
        End If

        Err.Clear()

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Restricts the two service executables that exist under SelravioPath; an empty path does
    ''' nothing and errors are swallowed.
    ''' </summary>
    Public Sub ProtectServiceFiles()
        On Error Resume Next

        Dim LocalPath = SelravioPath

        ' An empty SelravioPath skips both files. Otherwise a trailing backslash is added when it
        ' is missing, e.g. "C:\Svc" becomes "C:\Svc\".
        If LocalPath <> "" Then
            If Right(LocalPath, 1) <> "\" Then
                LocalPath = LocalPath & "\"
            End If
            ' Each executable is checked on its own, so a missing LorbeNix.exe does not stop
            ' ACardSVC.exe from being restricted.
            If System.IO.File.Exists(LocalPath & "LorbeNix.exe") Then
                SelravioFunctions.SetPermissionsFile_PowerUserONLY(LocalPath & "LorbeNix.exe")
            End If

            If System.IO.File.Exists(LocalPath & "ACardSVC.exe") Then
                SelravioFunctions.SetPermissionsFile_PowerUserONLY(LocalPath & "ACardSVC.exe")
            End If
        End If
        Err.Clear()
    End Sub


End Module

''' <summary>
''' Holds one integer job command per instance. run performs the job synchronously on whichever
''' thread calls it.
''' </summary>
Public Class WorkerThread

    Private JobCommand As Integer
    ''' <summary>
    ''' Each DoWork overload has its own plain Boolean flag, so that overload ignores a nested call
    ''' on the same instance. The flags are not synchronized between threads.
    ''' </summary>
    Private DoWorkLock1 As Boolean = False
    Private DoWorkLock2 As Boolean = False
    Private DoWorkLock3 As Boolean = False

    Sub New(ByVal Command As Integer)
        On Error Resume Next
        JobCommand = Command
        Err.Clear()
    End Sub

    Public Sub run()
        Call DoWork()
    End Sub

    Private Sub DoWork()
        On Error Resume Next

        ' Because errors resume at the next line, execution still reaches the reset below after a
        ' failure inside the Select.
        If Not DoWorkLock1 Then
            DoWorkLock1 = True
            Dim r As String = ""

            Select Case JobCommand

                Case ServiceUserCommands.Command_RestoreCredentials
                    r = ""

                    ' Reads the pending command, up to 1024 characters, from the credential
                    ' service INI file. It then blanks and deletes both "command" and
                    ' "commandlock", so each stored command is consumed once.
                    r = inihandler.ReadValue("global", "command", "", servicehelper.CredentialServiceIni(), 1024)
                    inihandler.WriteValue("global", "command", "", servicehelper.CredentialServiceIni())
                    inihandler.DeleteKey("global", "command", servicehelper.CredentialServiceIni())

                    inihandler.WriteValue("global", "commandlock", "", servicehelper.CredentialServiceIni())
                    inihandler.DeleteKey("global", "commandlock", servicehelper.CredentialServiceIni())
                    If r <> "" Then
                        ' A non-empty command string goes to the string overload, which only
                        ' writes it to the event log.
                        Call DoWork(r)
                    End If
                    r = ""

                Case ServiceUserCommands.Command_DisconnectSessions

                    ' Disconnects the sessions of a fixed account name that is written into the
                    ' code.
                    SelravioFunctions.DisconnectSessions("jdoe", "")

                Case Else

                    ' Any other integer command is sent to the integer overload and logged there.
                    DoWork(JobCommand)

            End Select

            DoWorkLock1 = False

        End If
        Err.Clear()

    End Sub

    Private Sub DoWork(ByVal CommandSTR As String) 'Sample overloading of the function
        On Error Resume Next
        If Not DoWorkLock2 Then
            DoWorkLock2 = True
            ' The managed thread id is included in the log entry, so entries can be matched to the
            ' worker that wrote them.
            servicehelper.WriteEventLog("Doing Job Command: " & CommandSTR & " in Thread: " & System.Threading.Thread.CurrentThread.ManagedThreadId, "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
            DoWorkLock2 = False

        End If

        Err.Clear()
    End Sub
    Private Sub DoWork(ByVal CommandNumber As Integer)
        On Error Resume Next

        If Not DoWorkLock3 Then
            DoWorkLock3 = True
            servicehelper.WriteEventLog("Doing Job Number: " & CommandNumber & " in Thread: " & System.Threading.Thread.CurrentThread.ManagedThreadId, "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
            DoWorkLock3 = False
        End If

        Err.Clear()
    End Sub

End Class
