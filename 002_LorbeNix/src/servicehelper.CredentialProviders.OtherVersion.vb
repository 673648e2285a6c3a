' Makes a Windows logon credential provider usable and controls which other providers Windows
' shows. It first checks that a COM automation object answers, re-registering its executable if
' needed. It then looks for the provider DLL in the two system folders and writes or removes the
' registry entries that make Windows load it. It also switches a fixed set of four other provider
' keys on or off from registry and INI flags. RegisterCredentialProvider runs the COM check first
' and RegisterProvider last; UnRegisterCredentialProvider re-enables the other providers before
' deleting its keys. Every routine runs under On Error Resume Next and clears Err before
' returning, so failures never reach the caller.
Imports System.Threading
Imports System.IO

Partial Module servicehelper

    ''' <summary>
    ''' Gets a working late-bound object by trying a CreateObject probe, re-registering the
    ''' executable and probing again, then calls CheckDLLs on it. Once
    ''' CheckAndRegisterCOMObjectsDone is set, later calls do nothing.
    ''' </summary>
    Public Sub CheckAndRegisterCOMObjects()
        On Error Resume Next
        Dim obj As Object = Nothing
        Dim DLLWorking As Boolean = False
        Dim path As String = ""

        If Not CheckAndRegisterCOMObjectsDone Then

            ' The flag is set before any work, so a failed probe or registration is not retried on
            ' the next call and a nested call returns at once.
            CheckAndRegisterCOMObjectsDone = True

            ' An empty SelravioPath skips the re-registration step, leaving only the second probe.
            Dim programpath As String = SelravioPath

            ' Clearing here means Err.Number below reflects only the CreateObject call and the
            ' info read.
            Err.Clear()

            obj = CreateObject("SelravioCredentials.Provider")

            ' Under Resume Next, an error raised inside an If condition continues with the
            ' statement inside the block, so a failed CreateObject (obj is Nothing) still reaches
            ' this line; the Err.Number test is what rejects that case.
            If obj.info > 0 Then
                If Err.Number = 0 Then DLLWorking = True
            End If

            Err.Clear()
            ' This resets the probe result, so the executable is re-registered below whatever the
            ' first probe found.
            DLLWorking = False

            'naja was dann?
            'registrieren in der aktuellen Version!!!


            If Not DLLWorking Then
                ' Releases any object from the first probe before the executable runs.
                obj = Nothing

                If programpath <> "" Then
                    ' Ensures a trailing separator, e.g. "C:\Prog" gives
                    ' "C:\Prog\SelravioCredentials.exe".
                    If Right(programpath, 1) <> "\" Then programpath = programpath & "\"
                    path = programpath & "SelravioCredentials.exe"
                    If File.Exists(path) Then


                        'Im Manager war da exe -regserver vorher fand aber nie statt naja:)
                        Dim pro = New Process()
                        ' The executable is run from the program folder with /regserver and that
                        ' folder as its working directory.
                        pro.StartInfo.FileName = path
                        pro.StartInfo.Arguments = "/regserver"
                        pro.StartInfo.WorkingDirectory = programpath

                        ' Start does not wait for the process to finish. The 999 ms pause gives
                        ' registration time before the second probe, and if it takes longer the
                        ' probe fails and CheckDLLs is skipped.
                        pro.Start()
                        Thread.Sleep(999)
                        pro = Nothing

                    End If
                End If
            End If

            If Not DLLWorking Then
                obj = Nothing

                Err.Clear()

                ' Second probe, judged by the same rule: info above 0 and no error raised.
                obj = CreateObject("SelravioCredentials.Provider")

                If obj.info > 0 Then
                    If Err.Number = 0 Then DLLWorking = True
                End If
            End If

            If DLLWorking Then
                ' CheckDLLs is reached only when the second probe passed; otherwise the object is
                ' just released.
                obj.CheckDLLs()
            End If

            obj = Nothing
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Finds the provider DLL in the 32-bit or the 64-bit system folder and installs it if it is in
    ''' neither. It then clears the DoNotUseAgain flag and, when the DLL exists and the CSP flags
    ''' allow it, writes the provider, filter and COM entries for both GUIDs.
    ''' </summary>
    Public Sub RegisterCredentialProvider()
        On Error Resume Next
        Dim found As Boolean
        ' Each folder value is later turned into a full DLL path; a blank value disables every
        ' check for that folder.
        Dim SystemPath32 As String = Selravio.Library.SelravioFunctions.SystemDir(32)
        Dim SystemPath64 As String = Selravio.Library.SelravioFunctions.SystemDir(64)
        found = False

        ' The COM object is checked and registered before any DLL or registry work here.
        CheckAndRegisterCOMObjects()

        'System32 untersuchen
        If Not found Then
            If Trim(SystemPath32) <> "" Then
                If Right(SystemPath32, 1) <> "\" Then SystemPath32 = SystemPath32 & "\"
                ' From here SystemPath32 holds the full DLL path, e.g. "C:\Windows\System32"
                ' becomes "C:\Windows\System32\SelravioCredentialProvider.dll". The re-check after
                ' installation relies on this. A blank path stays blank and is skipped both times.
                SystemPath32 = SystemPath32 & "SelravioCredentialProvider.dll"
                Err.Clear()
                ' Under Resume Next, File.Exists is trusted only when no error was raised by the
                ' call.
                If File.Exists(SystemPath32) Then
                    If Err.Number = 0 Then
                        ' found is set True once the DLL exists. Every later check and the
                        ' installation step are then skipped.
                        found = True
                    End If
                End If
            End If
        End If

        'syswow untersuchen
        If Not found Then
            ' The second folder is searched only when the first did not have the DLL. Example: if
            ' the 32-bit folder has it, SystemPath64 stays a bare folder and is never checked.
            If Trim(SystemPath64) <> "" Then
                If Right(SystemPath64, 1) <> "\" Then SystemPath64 = SystemPath64 & "\"
                SystemPath64 = SystemPath64 & "SelravioCredentialProvider.dll"
                Err.Clear()
                If File.Exists(SystemPath64) Then
                    If Err.Number = 0 Then
                        found = True
                    End If
                End If
            End If
        End If

        'wenn dll nicht existiert die dlls installieren
        If Not found Then
            ' Runs only when neither folder had the DLL, and so only then are both paths full file
            ' paths for the re-check that follows.
            InstallCredentialProviderDLLs()
        End If

        'noch einmal check
        'syswow & system32 untersuchen
        If Not found Then
            ' The re-check reuses the paths built above and does not rebuild them.
            If Trim(SystemPath32) <> "" Then
                Err.Clear()
                If File.Exists(SystemPath32) Then
                    If Err.Number = 0 Then
                        found = True
                    End If
                End If
            End If
        End If

        If Not found Then
            If Trim(SystemPath64) <> "" Then
                Err.Clear()
                If File.Exists(SystemPath64) Then
                    If Err.Number = 0 Then
                        found = True
                    End If
                End If
            End If
        End If

        'credential provider und die cp filter nicht registrieren wenn er noch nicht installiert ist 
        'bzw die dll noch nicht im system vorhanden ist 
        'oder aber noch versionsminus ist
        If Trim(RegRead("HKLM\Software\Selravio\CSP\DoNotUseAgain", BitHives.Bit32)) = "1" Then
            ' The flag is first overwritten with 0 and then deleted. If the delete fails silently,
            ' the value no longer reads "1".
            RegWrite("HKLM\Software\Selravio\CSP\DoNotUseAgain", 0, BitHives.Bit32, False)
            Dim appKey As Microsoft.Win32.RegistryKey
            ' If RegHive returns Nothing, the three calls that follow raise errors that Resume
            ' Next skips.
            appKey = RegHive("Software\Selravio\CSP", "HKLM", True)
            appKey.DeleteValue("DoNotUseAgain")
            appKey.Flush()
            appKey.Close()
            appKey = Nothing
        End If


        ' found is True here only if the DLL was found in one of the two system folders.
        ' Registration also needs CredentialProvider = "1" and CredentialProviderNoAuto not "1".
        ' Both GUIDs are entered as provider, as filter and as an in-process COM server with the
        ' Apartment threading model.
        If found Then
            If RegRead("HKLM\Software\Selravio\CSP\CredentialProvider", BitHives.Bit32) = "1" Then
                If RegRead("HKLM\Software\Selravio\CSP\CredentialProviderNoAuto", BitHives.Bit32) <> "1" Then
                    Logge.logge("Registering CP dll")
                    ' Each GUID gets five entries: a provider key, a filter key, a CLSID key, an
                    ' InprocServer32 file name and a threading model. Only the bare DLL name is
                    ' written, so loading relies on the normal DLL search, which covers the system
                    ' folders checked above.
                    RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\", "SelravioCredentialProvider", BitHives.AutoHive, False)
                    RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\", "SelravioCredentialProvider", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\", "SelravioCredentialProvider", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\InprocServer32\", "SelravioCredentialProvider.dll", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\InprocServer32\ThreadingModel", "Apartment", BitHives.AutoHive, False)

                    ' The second GUID is registered under the same conditions; its registration
                    ' rests only on the presence of the first DLL.
                    RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\", "SelravioUICredentials", BitHives.AutoHive, False)
                    RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\", "SelravioUICredentials", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\", "SelravioUICredentials", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\InprocServer32\", "SelravioUICredentials.dll", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\InprocServer32\ThreadingModel", "Apartment", BitHives.AutoHive, False)
                End If
            End If
        End If

        'wenn dll nicht registriert werden soll (deaktiviert oder noch nicht intalliert hier gibt es keine neuregistrierung der cp)
        RegisterProvider()

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Removes both GUIDs from the provider, filter and CLSID keys and deletes the DLL from both
    ''' system folders. This runs only when CredentialProvider and CredentialProviderAutoRemove are
    ''' both "1"; UninstallAll set to True makes both tests pass.
    ''' </summary>
    Public Sub UnRegisterCredentialProvider()
        On Error Resume Next
        Dim SystemPath32 As String = Selravio.Library.SelravioFunctions.SystemDir(32)
        Dim SystemPath64 As String = Selravio.Library.SelravioFunctions.SystemDir(64)

        If RegRead("HKLM\Software\Selravio\CSP\CredentialProvider", BitHives.Bit32) = "1" Or UninstallAll = True Then
            If RegRead("HKLM\Software\Selravio\CSP\CredentialProviderAutoRemove", BitHives.Bit32) = "1" Or UninstallAll = True Then
                ' Either passing condition also satisfies EnableOtherCredentialProvider's own test
                ' (CredentialProviderAutoRemove = "1" or UninstallAll), so the other providers are
                ' switched back on before this one is removed.
                EnableOtherCredentialProvider()
                Logge.logge("unRegistering CP dll")
                ' Every entry is first blanked. If a key deletion below fails, nothing is left
                ' pointing at the DLL.
                RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\", "", BitHives.AutoHive, False)
                RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\", "", BitHives.AutoHive, False)
                RegWrite("HKCR\CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\", "", BitHives.AutoHive, False)
                RegWrite("HKCR\CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\InprocServer32\", "", BitHives.AutoHive, False)
                RegWrite("HKCR\CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\InprocServer32\ThreadingModel", "", BitHives.AutoHive, False)

                RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\", "", BitHives.AutoHive, False)
                RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\", "", BitHives.AutoHive, False)
                RegWrite("HKCR\CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\", "", BitHives.AutoHive, False)
                RegWrite("HKCR\CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\InprocServer32\", "", BitHives.AutoHive, False)
                RegWrite("HKCR\CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\InprocServer32\ThreadingModel", "", BitHives.AutoHive, False)

                'HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}
                'eigentliche provder mit filter

                'HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters
                'provider filter

                Dim appKey As Microsoft.Win32.RegistryKey
                ' Each key is opened anew and closed after a single deletion. A failed open only
                ' skips that one step.
                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers", "HKLM", True)
                appKey.DeleteSubKey("{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}")
                appKey.Flush()
                appKey.Close()
                appKey = Nothing

                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers", "HKLM", True)
                appKey.DeleteSubKey("{781A7B48-79A7-4fcf-92CC-A6977171F1A8}")
                appKey.Flush()
                appKey.Close()
                appKey = Nothing

                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters", "HKLM", True)
                appKey.DeleteSubKey("{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}")
                appKey.Flush()
                appKey.Close()
                appKey = Nothing

                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters", "HKLM", True)
                appKey.DeleteSubKey("{781A7B48-79A7-4fcf-92CC-A6977171F1A8}")
                appKey.Flush()
                appKey.Close()
                appKey = Nothing


                ' RegistryKey.DeleteSubKey fails on a key that still has subkeys, so the order
                ' matters: first the ThreadingModel value, then InprocServer32, and only then the
                ' CLSID key itself.
                appKey = RegHive("CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\InprocServer32", "HKCR", True)
                appKey.DeleteValue("ThreadingModel")
                appKey.Flush()
                appKey.Close()
                appKey = Nothing

                appKey = RegHive("CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\InprocServer32", "HKCR", True)
                appKey.DeleteValue("ThreadingModel")
                appKey.Flush()
                appKey.Close()
                appKey = Nothing

                appKey = RegHive("CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}", "HKCR", True)
                appKey.DeleteSubKey("InprocServer32")
                appKey.Flush()
                appKey.Close()
                appKey = Nothing

                appKey = RegHive("CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}", "HKCR", True)
                appKey.DeleteSubKey("InprocServer32")
                appKey.Flush()
                appKey.Close()
                appKey = Nothing

                ' By now each CLSID key has lost its InprocServer32 subkey, so it can be deleted.
                appKey = RegHive("CLSID", "HKCR", True)
                appKey.DeleteSubKey("{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}")
                appKey.Flush()
                appKey.Close()
                appKey = Nothing

                appKey = RegHive("CLSID", "HKCR", True)
                appKey.DeleteSubKey("{781A7B48-79A7-4fcf-92CC-A6977171F1A8}")
                appKey.Flush()
                appKey.Close()
                appKey = Nothing

                ' The full DLL path is built the same way as in RegisterCredentialProvider. The
                ' DLL is deleted only where it exists and the existence check raised no error.
                If Trim(SystemPath32) <> "" Then
                    If Right(SystemPath32, 1) <> "\" Then SystemPath32 = SystemPath32 & "\"
                    SystemPath32 = SystemPath32 & "SelravioCredentialProvider.dll"
                    Err.Clear()
                    If File.Exists(SystemPath32) Then
                        If Err.Number = 0 Then
                            File.Delete(SystemPath32)
                        End If
                    End If
                End If

                If Trim(SystemPath64) <> "" Then
                    If Right(SystemPath64, 1) <> "\" Then SystemPath64 = SystemPath64 & "\"
                    SystemPath64 = SystemPath64 & "SelravioCredentialProvider.dll"
                    Err.Clear()
                    If File.Exists(SystemPath64) Then
                        If Err.Number = 0 Then
                            File.Delete(SystemPath64)
                        End If
                    End If
                End If
            End If
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Matches the current user's DisableChangePassword policy to the value set under the CSP key,
    ''' writing only when the two differ.
    ''' </summary>
    Public Sub CheckChangePassword()
        On Error Resume Next
        Dim OfficialStatus As String
        Dim actualStatus As String
        OfficialStatus = Trim(RegRead("HKLM\Software\Selravio\CSP\DisableChangePassword", BitHives.Bit32))
        ' HKCU here is the hive of the account this code runs under.
        actualStatus = Trim(RegRead("HKCU\Software\Microsoft\Windows\CurrentVersion\Policies\System\DisableChangePassword", BitHives.Bit32))

        ' Any value other than "0" or "1" is read as "1" for the set value and as "0" for the
        ' current one. Example: both values missing gives "1" against "0", so 1 is written.
        If OfficialStatus <> "1" And OfficialStatus <> "0" Then OfficialStatus = "1"
        If actualStatus <> "1" And actualStatus <> "0" Then actualStatus = "0"

        Select Case OfficialStatus
            Case "0"
                If actualStatus <> "0" Then 'enabled
                    RegWrite("HKCU\Software\Microsoft\Windows\CurrentVersion\Policies\System\DisableChangePassword", 0, BitHives.AutoHive, False)
                    'in vielen anleitungen wurde gesagt dass man unknown_password_change_policy setzen soll
                End If
            Case "1"
                If actualStatus <> "1" Then 'enabled
                    RegWrite("HKCU\Software\Microsoft\Windows\CurrentVersion\Policies\System\DisableChangePassword", 1, BitHives.AutoHive, False)
                    'in vielen anleitungen wurde gesagt dass man unknown_password_change_policy setzen soll
                End If
        End Select

        Err.Clear()
    End Sub


    ''' <summary>
    ''' Sets scforceoption to 0 in the 64-bit registry view only.
    ''' </summary>
    Private Sub DisableSmartCardOnly()
        On Error Resume Next

        RegWrite("HKLM\Software\Microsoft\Windows\CurrentVersion\Policies\System\scforceoption", 0, BitHives.bit64, False)

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Sets DisableCAD to 0 under both the Winlogon and the Policies\System paths, which requires
    ''' Ctrl+Alt+Del at logon. HKLM is written in both registry views; HKCU is written in the 64-bit
    ''' view only. CheckCredentialTile always runs first.
    ''' </summary>
    Public Sub RequireCTRLALTDEL(Optional ByVal UseHKLM As Boolean = True)
        On Error Resume Next

        CheckCredentialTile()

        If UseHKLM Then
            ' The smart-card setting is reset only in the HKLM branch.
            DisableSmartCardOnly()
            RegWrite("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\DisableCAD", 0, BitHives.bit64, False)
            RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System\DisableCAD", 0, BitHives.bit64, False)
            RegWrite("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\DisableCAD", 0, BitHives.Bit32, False)
            RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System\DisableCAD", 0, BitHives.Bit32, False)
        Else
            RegWrite("HKCU\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\DisableCAD", 0, BitHives.bit64, False)
            RegWrite("HKCU\SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System\DisableCAD", 0, BitHives.bit64, False)
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Disables the four listed providers when the flags allow it and otherwise hands over to
    ''' EnableOtherCredentialProvider. The lock flag makes a nested call return at once, and it is
    ''' released on every path because errors resume.
    ''' </summary>
    Public Sub DisableOtherCredentialProvider()
        On Error Resume Next
        Dim appKey As Microsoft.Win32.RegistryKey = Nothing
        If Not DisableOtherCredentialProviderLock = True Then
            DisableOtherCredentialProviderLock = True

            ' Ctrl+Alt+Del is required whichever branch follows.
            RequireCTRLALTDEL(True)

            ' AllowUP comes from the Generic section of UserPass.ini in the program folder,
            ' defaults to "0" and is not trimmed, unlike the registry values.
            Dim AllowUP As String = ReadValue("Generic", "AllowUP", "0", SelravioPath & "UserPass.ini", 1024)
            Dim SelravioCredentialProviderEnabled As String = Trim(RegRead("HKLM\Software\Selravio\CSP\CP", BitHives.Bit32))
            Dim DisableCP As String = Trim(RegRead("HKLM\Software\Selravio\CSP\DisableCP", BitHives.Bit32))
            Dim HH As String = Trim(RegRead("HKLM\Software\Selravio\CSP\HH", BitHives.Bit32))
            Dim CPautoRem As String = Trim(RegRead("HKLM\Software\Selravio\CSP\CredentialProviderAutoRemove", BitHives.Bit32))

            ' HH = "1" disables on its own. Otherwise CP must be "1" and AllowUP, DisableCP and
            ' CredentialProviderAutoRemove must not be "1". Example: CP "1" with the rest empty
            ' disables; the same with DisableCP "1" goes to the Else branch.
            If ((AllowUP <> "1") And SelravioCredentialProviderEnabled = "1" And (DisableCP <> "1") And (CPautoRem <> "1")) Or HH = "1" Then

                ' This HKU .DEFAULT value is set to 1 in both the disable and the enable routine.
                appKey = RegHive(".DEFAULT\Software\Selravio\CP", "HKU", True)
                If Not appKey Is Nothing Then
                    appKey.SetValue("CredentialProviderFilter", 1)
                    appKey.Flush()
                    appKey.Close()
                End If
                appKey = Nothing

                ' Each provider key gets a Disabled value of 1. A key that RegHive cannot open is
                ' skipped by the Nothing check.
                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{8bf9a910-a8ff-457f-999f-a5ca10b4a885}", "HKLM", True)
                If Not appKey Is Nothing Then
                    appKey.SetValue("Disabled", 1)
                    appKey.Flush()
                    appKey.Close()
                End If
                appKey = Nothing

                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{25CBB996-92ED-457e-B28C-4774084BD562}", "HKLM", True)
                If Not appKey Is Nothing Then
                    appKey.SetValue("Disabled", 1)
                    appKey.Flush()
                    appKey.Close()
                End If
                appKey = Nothing

                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{6f45dc1e-5384-457a-bc13-2cd81b0d28ed}", "HKLM", True)
                If Not appKey Is Nothing Then
                    appKey.SetValue("Disabled", 1)
                    appKey.Flush()
                    appKey.Close()
                End If
                appKey = Nothing

                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{AC3AC249-E820-4343-A65B-377AC634DC09}", "HKLM", True)
                If Not appKey Is Nothing Then
                    appKey.SetValue("Disabled", 1)
                    appKey.Flush()
                    appKey.Close()
                End If
                appKey = Nothing

            Else
                ' The Else branch is the exact negation of the non-HH condition above, so
                ' EnableOtherCredentialProvider's test always passes here unless its own lock is
                ' held.
                EnableOtherCredentialProvider()
            End If
            DisableOtherCredentialProviderLock = False
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Clears the Disabled value from the same four provider keys when AllowUP is "1", CP is not
    ''' "1", DisableCP or CredentialProviderAutoRemove is "1", or UninstallAll is set. A separate
    ''' lock flag guards against a nested call.
    ''' </summary>
    Public Sub EnableOtherCredentialProvider()
        On Error Resume Next
        Dim appKey As Microsoft.Win32.RegistryKey = Nothing

        If Not EnableOtherCredentialProviderLock = True Then
            EnableOtherCredentialProviderLock = True

            Dim SelravioCredentialProviderEnabled As String = Trim(RegRead("HKLM\Software\Selravio\CSP\CP", BitHives.Bit32))
            Dim DisableCP As String = Trim(RegRead("HKLM\Software\Selravio\CSP\DisableCP", BitHives.Bit32))
            Dim AllowUP As String = ReadValue("Generic", "AllowUP", "0", SelravioPath & "UserPass.ini", 1024)
            Dim CPautoRem As String = Trim(RegRead("HKLM\Software\Selravio\CSP\CredentialProviderAutoRemove", BitHives.Bit32))

            If AllowUP = "1" Or (SelravioCredentialProviderEnabled <> "1") Or DisableCP = "1" Or CPautoRem = "1" Or UninstallAll = True Then

                appKey = RegHive(".DEFAULT\Software\Selravio\CP", "HKU", True)
                If Not appKey Is Nothing Then
                    appKey.SetValue("CredentialProviderFilter", 1)
                    appKey.Flush()
                    appKey.Close()
                End If
                appKey = Nothing

                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{8bf9a910-a8ff-457f-999f-a5ca10b4a885}", "HKLM", True)
                If Not appKey Is Nothing Then
                    ' Writing 0 before the delete means the provider is still left enabled if the
                    ' delete fails silently.
                    appKey.SetValue("Disabled", 0)
                    appKey.DeleteValue("Disabled")
                    appKey.Flush()
                    appKey.Close()
                End If
                appKey = Nothing

                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{25CBB996-92ED-457e-B28C-4774084BD562}", "HKLM", True)
                If Not appKey Is Nothing Then
                    appKey.SetValue("Disabled", 0)
                    appKey.DeleteValue("Disabled")
                    appKey.Flush()
                    appKey.Close()
                End If
                appKey = Nothing

                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{6f45dc1e-5384-457a-bc13-2cd81b0d28ed}", "HKLM", True)
                If Not appKey Is Nothing Then
                    appKey.SetValue("Disabled", 0)
                    appKey.DeleteValue("Disabled")
                    appKey.Flush()
                    appKey.Close()
                End If
                appKey = Nothing

                appKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{AC3AC249-E820-4343-A65B-377AC634DC09}", "HKLM", True)
                If Not appKey Is Nothing Then
                    appKey.SetValue("Disabled", 0)
                    appKey.DeleteValue("Disabled")
                    appKey.Flush()
                    appKey.Close()
                End If
                appKey = Nothing

            End If
            EnableOtherCredentialProviderLock = False
        End If
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Asks the SelravioCPM service to stop, then kills matching helper processes in every session.
    ''' ServiceController.Stop returns without waiting for the service to reach the stopped state.
    ''' </summary>
    Public Sub StopService()
        On Error Resume Next

        Dim sc As New System.ServiceProcess.ServiceController("SelravioCPM")
        sc.Stop()
        sc = Nothing
        Dim pr() As Process = System.Diagnostics.Process.GetProcesses
        Dim pro As Diagnostics.Process

        ' Process.ProcessName has no extension, so each match comes from the bare-name half of the
        ' test. A Kill that fails (access denied, process already gone) is skipped by Resume Next.
        For Each pro In pr
            If LCase(pro.ProcessName) = "creator.exe" Or LCase(pro.ProcessName) = "creator" Then pro.Kill()
            If LCase(pro.ProcessName) = "certinstaller.exe" Or LCase(pro.ProcessName) = "certinstaller" Then pro.Kill()
            If LCase(pro.ProcessName) = "aloahapopup.exe" Or LCase(pro.ProcessName) = "aloahapopup" Then pro.Kill()
            If LCase(pro.ProcessName) = "aloahacredentials.exe" Or LCase(pro.ProcessName) = "aloahacredentials" Then pro.Kill()
            If LCase(pro.ProcessName) = "credentialprovider.exe" Or LCase(pro.ProcessName) = "credentialprovider" Then pro.Kill()
            If LCase(pro.ProcessName) = "aloahacrypt.exe" Or LCase(pro.ProcessName) = "aloahacrypt" Then pro.Kill()
            If LCase(pro.ProcessName) = "aloahawinlogonstatus.exe" Or LCase(pro.ProcessName) = "aloahawinlogonstatus" Then pro.Kill()
            If LCase(pro.ProcessName) = LCase("DataFormSession.exe") Or LCase(pro.ProcessName) = LCase("DataFormSession") Then pro.Kill()
        Next
        pro = Nothing
        pr = Nothing
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Start returns without waiting for the service to run, and an error, such as the service
    ''' already running, is cleared.
    ''' </summary>
    Public Sub StartService()
        On Error Resume Next
        Dim sc As New System.ServiceProcess.ServiceController("SelravioCPM")
        sc.Start()
        sc = Nothing
        Err.Clear()
    End Sub

End Module
