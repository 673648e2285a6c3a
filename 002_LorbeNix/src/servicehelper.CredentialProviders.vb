Imports System.IO
Imports Microsoft.Win32

Partial Module servicehelper

    Public UninstallAll As Boolean
    Private DisableOtherCredentialProviderLock As Boolean
    Private EnableOtherCredentialProviderLock As Boolean
    Private CheckAndRegisterCOMObjectsDone As Boolean

    ''' <summary>
    ''' Makes sure the SelravioCredentials.Provider COM server answers. It probes by ProgID, runs
    ''' SelravioCredentials.exe /regserver from the install folder, probes again and, when the
    ''' object answers, has it run CheckDLLs. Every error is swallowed, so callers get no result
    ''' and must not assume the server is registered afterwards.
    ''' </summary>
    Public Sub CheckAndRegisterCOMObjects()
        On Error Resume Next
        Dim provider As Object = Nothing
        Dim found As Boolean = False
        Dim exePath As String = ""

        ' The flag is set before any step runs, so the work happens once per process and a
        ' failed attempt is not retried on later calls.
        If Not CheckAndRegisterCOMObjectsDone Then
            CheckAndRegisterCOMObjectsDone = True
            Dim installPath As String = SelravioPath

            Err.Clear()
            ' A probe counts as success only when the object's info is above 0 and no error is
            ' pending. Under On Error Resume Next, an error raised in an If test resumes at
            ' the first statement inside the block. Without the inner Err.Number check, a
            ' failed CreateObject that leaves provider as Nothing would still set found.
            provider = CreateObject("SelravioCredentials.Provider")
            If provider.info > 0 Then
                If Err.Number = 0 Then
                    found = True
                End If
            End If
            Err.Clear()
            found = False

            If Not found Then
                provider = Nothing
                ' An empty install path skips the registration step, since the exe path would
                ' otherwise be relative to the service's working directory.
                If installPath <> "" Then
                    ' The separator is added only when missing, so "C:\App" and "C:\App\" both
                    ' give "C:\App\SelravioCredentials.exe".
                    If Right(installPath, 1) <> "\" Then
                        installPath &= "\"
                    End If
                    exePath = installPath & "SelravioCredentials.exe"
                    If File.Exists(exePath) Then
                        ' The process is started without waiting for it to exit. The fixed 999
                        ' ms pause below is all the time the server gets to register itself
                        ' before the second probe.
                        Dim p As New Process()
                        p.StartInfo.FileName = exePath
                        p.StartInfo.Arguments = "/regserver"
                        p.StartInfo.WorkingDirectory = installPath
                        p.Start()
                        System.Threading.Thread.Sleep(999)
                        p = Nothing
                    End If
                End If
            End If

            ' The second probe uses the same success test. A server that registers more slowly
            ' than the pause above reads as not found here, and CheckDLLs is then skipped.
            If Not found Then
                provider = Nothing
                Err.Clear()
                provider = CreateObject("SelravioCredentials.Provider")
                If provider.info > 0 Then
                    If Err.Number = 0 Then
                        found = True
                    End If
                End If
            End If

            ' CheckDLLs is called only on an object that passed a probe. The reference is
            ' released afterwards either way.
            If found Then
                provider.CheckDLLs()
            End If
            provider = Nothing
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Ensures the COM server and looks for SelravioCredentialProvider.dll in the SystemDir(32)
    ''' directory, then the SystemDir(64) one. It calls InstallCredentialProviderDLLs only when
    ''' neither holds the file, then writes the registration for both CLSIDs if the CSP settings
    ''' ask for it. RegisterProvider runs at the end whether or not the DLL was found. Errors
    ''' are swallowed throughout.
    ''' </summary>
    Public Sub RegisterCredentialProvider()
        On Error Resume Next
        Dim found As Boolean = False
        Dim dir32 As String = Selravio.Library.SelravioFunctions.SystemDir(32)
        Dim dir64 As String = Selravio.Library.SelravioFunctions.SystemDir(64)

        ' This runs before the DLL checks. After its first call in a process it returns at
        ' once.
        CheckAndRegisterCOMObjects()

        If Not found Then
            ' A blank directory is skipped so the probe never becomes the root-relative path
            ' "\SelravioCredentialProvider.dll".
            If Trim(dir32) <> "" Then
                If Right(dir32, 1) <> "\" Then
                    dir32 &= "\"
                End If
                dir32 &= "SelravioCredentialProvider.dll"
                Err.Clear()
                If File.Exists(dir32) Then
                    If Err.Number = 0 Then
                        found = True
                    End If
                End If
            End If
        End If

        ' The 64-bit directory is probed only when the 32-bit one lacked the DLL; one hit is
        ' enough.
        If Not found Then
            If Trim(dir64) <> "" Then
                If Right(dir64, 1) <> "\" Then
                    dir64 &= "\"
                End If
                dir64 &= "SelravioCredentialProvider.dll"
                Err.Clear()
                If File.Exists(dir64) Then
                    If Err.Number = 0 Then
                        found = True
                    End If
                End If
            End If
        End If

        ' InstallCredentialProviderDLLs is called only when neither directory held the DLL.
        If Not found Then
            InstallCredentialProviderDLLs()
        End If

        ' The earlier probes appended the file name to dir32 and dir64, so both are fetched
        ' again. Without this, the second probes would test paths like
        ' ...\SelravioCredentialProvider.dll\SelravioCredentialProvider.dll.
        dir32 = Selravio.Library.SelravioFunctions.SystemDir(32)
        dir64 = Selravio.Library.SelravioFunctions.SystemDir(64)

        ' The same two probes run again after the install attempt, and found then decides
        ' whether the registration below is written.
        If Not found Then
            If Trim(dir32) <> "" Then
                If Right(dir32, 1) <> "\" Then
                    dir32 &= "\"
                End If
                dir32 &= "SelravioCredentialProvider.dll"
                Err.Clear()
                If File.Exists(dir32) Then
                    If Err.Number = 0 Then
                        found = True
                    End If
                End If
            End If
        End If

        If Not found Then
            If Trim(dir64) <> "" Then
                If Right(dir64, 1) <> "\" Then
                    dir64 &= "\"
                End If
                dir64 &= "SelravioCredentialProvider.dll"
                Err.Clear()
                If File.Exists(dir64) Then
                    If Err.Number = 0 Then
                        found = True
                    End If
                End If
            End If
        End If

        ' A DoNotUseAgain value of "1" is cleared whenever this method runs, whether or not
        ' the DLL was found. It is first overwritten with 0, so the flag no longer reads "1"
        ' even if the deletion below fails.
        If Trim(RegRead("HKLM\Software\Selravio\CSP\DoNotUseAgain", BitHives.Bit32)) = "1" Then
            RegWrite("HKLM\Software\Selravio\CSP\DoNotUseAgain", 0, BitHives.Bit32, False)
            ' If RegHive yields Nothing, the calls on cspKey raise errors that On Error
            ' Resume Next passes over.
            Dim cspKey As RegistryKey = RegHive("Software\Selravio\CSP", "HKLM", True)
            cspKey.DeleteValue("DoNotUseAgain")
            cspKey.Flush()
            cspKey.Close()
            cspKey = Nothing
        End If

        ' Registration needs three things: the DLL found, CredentialProvider set to "1" and
        ' CredentialProviderNoAuto not set to "1". For example, DLL found, CredentialProvider
        ' "1" and NoAuto "1" writes nothing, yet RegisterProvider below still runs.
        If found Then
            If RegRead("HKLM\Software\Selravio\CSP\CredentialProvider", BitHives.Bit32) = "1" Then
                If RegRead("HKLM\Software\Selravio\CSP\CredentialProviderNoAuto", BitHives.Bit32) <> "1" Then
                    Logge.logge("Registering CP dll")
                    ' Each CLSID gets the same five entries. There is a key under Credential
                    ' Providers and one under Credential Provider Filters, then an HKCR CLSID
                    ' key whose InprocServer32 names the DLL with Apartment threading for COM
                    ' to load in-process. UnRegisterCredentialProvider removes these entries
                    ' one by one, so any entry added here must be added there too.
                    RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\", "SelravioCredentialProvider", BitHives.AutoHive, False)
                    RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\", "SelravioCredentialProvider", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\", "SelravioCredentialProvider", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\InprocServer32\", "SelravioCredentialProvider.dll", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\InprocServer32\ThreadingModel", "Apartment", BitHives.AutoHive, False)
                    RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\", "SelravioUICredentials", BitHives.AutoHive, False)
                    RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\", "SelravioUICredentials", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\", "SelravioUICredentials", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\InprocServer32\", "SelravioUICredentials.dll", BitHives.AutoHive, False)
                    RegWrite("HKCR\CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\InprocServer32\ThreadingModel", "Apartment", BitHives.AutoHive, False)
                End If
            End If
        End If

        ' RegisterProvider is called on every path, including when nothing was registered
        ' above.
        RegisterProvider()

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Removes what RegisterCredentialProvider wrote and deletes SelravioCredentialProvider.dll
    ''' from both system directories. Errors are swallowed, so a partial removal is invisible to
    ''' the caller.
    ''' </summary>
    Public Sub UnRegisterCredentialProvider()
        On Error Resume Next
        Dim dir32 As String = Selravio.Library.SelravioFunctions.SystemDir(32)
        Dim dir64 As String = Selravio.Library.SelravioFunctions.SystemDir(64)

        ' With UninstallAll set, both tests pass. Otherwise CredentialProvider and
        ' CredentialProviderAutoRemove must both be "1". For example, CredentialProvider "1",
        ' AutoRemove "0" and UninstallAll False removes nothing.
        If RegRead("HKLM\Software\Selravio\CSP\CredentialProvider", BitHives.Bit32) = "1" Or UninstallAll Then
            If RegRead("HKLM\Software\Selravio\CSP\CredentialProviderAutoRemove", BitHives.Bit32) = "1" Or UninstallAll Then
                ' EnableOtherCredentialProvider is called before any entry is touched.
                EnableOtherCredentialProvider()
                Logge.logge("unRegistering CP dll")
                ' Every value is blanked before the keys are deleted. A key that survives a
                ' failed deletion then holds an empty string instead of the provider name.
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

                ' Deletion goes leaf-first because RegistryKey.DeleteSubKey refuses a key that
                ' still has subkeys, so ThreadingModel and InprocServer32 go before their
                ' CLSID key. Each key is reopened from its parent and closed right after. A
                ' missing key or a Nothing from RegHive raises an error that is passed
                ' over, so a second run still reaches the end.
                Dim key As RegistryKey = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers", "HKLM", True)
                key.DeleteSubKey("{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}")
                key.Flush()
                key.Close()
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers", "HKLM", True)
                key.DeleteSubKey("{781A7B48-79A7-4fcf-92CC-A6977171F1A8}")
                key.Flush()
                key.Close()
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters", "HKLM", True)
                key.DeleteSubKey("{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}")
                key.Flush()
                key.Close()
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Provider Filters", "HKLM", True)
                key.DeleteSubKey("{781A7B48-79A7-4fcf-92CC-A6977171F1A8}")
                key.Flush()
                key.Close()
                key = Nothing

                key = RegHive("CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}\InprocServer32", "HKCR", True)
                key.DeleteValue("ThreadingModel")
                key.Flush()
                key.Close()
                key = Nothing

                key = RegHive("CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}\InprocServer32", "HKCR", True)
                key.DeleteValue("ThreadingModel")
                key.Flush()
                key.Close()
                key = Nothing

                key = RegHive("CLSID\{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}", "HKCR", True)
                key.DeleteSubKey("InprocServer32")
                key.Flush()
                key.Close()
                key = Nothing

                key = RegHive("CLSID\{781A7B48-79A7-4fcf-92CC-A6977171F1A8}", "HKCR", True)
                key.DeleteSubKey("InprocServer32")
                key.Flush()
                key.Close()
                key = Nothing

                key = RegHive("CLSID", "HKCR", True)
                key.DeleteSubKey("{E8B2A609-F0EA-4b2d-98C2-153AF0427A95}")
                key.Flush()
                key.Close()
                key = Nothing

                key = RegHive("CLSID", "HKCR", True)
                key.DeleteSubKey("{781A7B48-79A7-4fcf-92CC-A6977171F1A8}")
                key.Flush()
                key.Close()
                key = Nothing

                ' The DLL is deleted from each system directory that has it. The
                ' blank-directory check keeps the path from becoming
                ' "\SelravioCredentialProvider.dll", and a failed delete is passed over like
                ' every other error here.
                If Trim(dir32) <> "" Then
                    If Right(dir32, 1) <> "\" Then
                        dir32 &= "\"
                    End If
                    dir32 &= "SelravioCredentialProvider.dll"
                    Err.Clear()
                    If File.Exists(dir32) Then
                        If Err.Number = 0 Then
                            File.Delete(dir32)
                        End If
                    End If
                End If

                If Trim(dir64) <> "" Then
                    If Right(dir64, 1) <> "\" Then
                        dir64 &= "\"
                    End If
                    dir64 &= "SelravioCredentialProvider.dll"
                    Err.Clear()
                    If File.Exists(dir64) Then
                        If Err.Number = 0 Then
                            File.Delete(dir64)
                        End If
                    End If
                End If
            End If
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Brings the HKCU DisableChangePassword policy in line with the product's own
    ''' DisableChangePassword setting, writing only when the two differ.
    ''' </summary>
    Public Sub CheckChangePassword()
        On Error Resume Next
        Dim policySetting As String = Trim(RegRead("HKLM\Software\Selravio\CSP\DisableChangePassword", BitHives.Bit32))
        Dim currentValue As String = Trim(RegRead("HKCU\Software\Microsoft\Windows\CurrentVersion\Policies\System\DisableChangePassword", BitHives.Bit32))

        ' Anything other than "0" or "1", including a missing value, counts as "1". By
        ' default, changing the password is therefore disabled.
        If Not policySetting = "1" And Not policySetting = "0" Then
            policySetting = "1"
        End If
        ' A missing or odd current value counts as "0". For example, product value absent and
        ' HKCU value absent give "1" against "0", so 1 is written; product "0" with HKCU
        ' absent writes nothing.
        If Not currentValue = "1" And Not currentValue = "0" Then
            currentValue = "0"
        End If

        Select Case policySetting
            Case "0"
                If currentValue <> "0" Then
                    RegWrite("HKCU\Software\Microsoft\Windows\CurrentVersion\Policies\System\DisableChangePassword", 0, BitHives.AutoHive, False)
                End If
            Case "1"
                If currentValue <> "1" Then
                    RegWrite("HKCU\Software\Microsoft\Windows\CurrentVersion\Policies\System\DisableChangePassword", 1, BitHives.AutoHive, False)
                End If
        End Select

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Setting scforceoption to 0 in the 64-bit view turns off the Windows policy that requires
    ''' a smart card for interactive logon.
    ''' </summary>
    Private Sub DisableSmartCardOnly()
        On Error Resume Next
        RegWrite("HKLM\Software\Microsoft\Windows\CurrentVersion\Policies\System\scforceoption", 0, BitHives.bit64, False)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Calls CheckCredentialTile, then normalizes the product's AllowDisableCAD setting, and
    ''' only when that setting is "1" writes DisableCAD as 0. UseHKLM chooses machine-wide keys,
    ''' written in both registry views together with DisableSmartCardOnly, or current-user keys
    ''' in the 64-bit view only.
    ''' </summary>
    Public Sub RequireCTRLALTDEL(Optional ByVal UseHKLM As Boolean = True)
        On Error Resume Next
        Dim allowDisable As String = ""

        CheckCredentialTile()

        allowDisable = Trim(RegRead("HKLM\Software\Selravio\CSP\AllowDisableCAD", BitHives.Bit32))
        ' A missing or odd AllowDisableCAD is stored back as 0, so later calls find "0" there.
        ' In that case nothing else is written.
        If Not allowDisable = "1" And Not allowDisable = "0" Then
            allowDisable = "0"
            RegWrite("HKLM\Software\Selravio\CSP\AllowDisableCAD", 0, BitHives.Bit32, False)
        End If

        ' DisableCAD goes under both Winlogon and Policies\System. In Windows, a value of 0
        ' means Ctrl+Alt+Del is required before sign-in.
        If allowDisable = "1" Then
            If UseHKLM Then
                DisableSmartCardOnly()
                RegWrite("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\DisableCAD", 0, BitHives.bit64, False)
                RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System\DisableCAD", 0, BitHives.bit64, False)
                ' The same two values are written to the 32-bit view as well, so both registry
                ' views agree.
                RegWrite("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\DisableCAD", 0, BitHives.Bit32, False)
                RegWrite("HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System\DisableCAD", 0, BitHives.Bit32, False)
            Else
                ' The current-user branch skips DisableSmartCardOnly and writes only the
                ' 64-bit view.
                RegWrite("HKCU\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\DisableCAD", 0, BitHives.bit64, False)
                RegWrite("HKCU\SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System\DisableCAD", 0, BitHives.bit64, False)
            End If
        End If

        Err.Clear()
    End Sub

    Public Sub DisableOtherCredentialProvider()
        On Error Resume Next
        Dim key As RegistryKey = Nothing

        If Not DisableOtherCredentialProviderLock Then
            DisableOtherCredentialProviderLock = True
            RequireCTRLALTDEL(True)

            ' AllowUP comes from the Generic section of UserPass.ini in the install folder,
            ' with "0" when it is absent.
            Dim allowUserPass As String = inihandler.ReadValue("Generic", "AllowUP", "0", SelravioPath & "UserPass.ini", 1024)
            Dim cpEnabled As String = Trim(RegRead("HKLM\Software\Selravio\CSP\CP", BitHives.Bit32))
            Dim disableCp As String = Trim(RegRead("HKLM\Software\Selravio\CSP\DisableCP", BitHives.Bit32))
            Dim hhSetting As String = Trim(RegRead("HKLM\Software\Selravio\CSP\HH", BitHives.Bit32))
            Dim autoRemove As String = Trim(RegRead("HKLM\Software\Selravio\CSP\CredentialProviderAutoRemove", BitHives.Bit32))

            ' And binds tighter than Or, so hhSetting "1" alone satisfies this test. Otherwise
            ' AllowUP must not be "1", CP must be "1", and neither DisableCP nor
            ' CredentialProviderAutoRemove may be "1". For example, AllowUP "1" with HH "1"
            ' still takes this branch.
            If Not allowUserPass = "1" And cpEnabled = "1" And Not disableCp = "1" And Not autoRemove = "1" Or hhSetting = "1" Then
                key = RegHive(".DEFAULT\Software\Selravio\CP", "HKU", True)
                ' RegHive may yield Nothing, hence the check before each write. Each of
                ' the four provider keys below gets Disabled set to 1.
                If key IsNot Nothing Then
                    key.SetValue("CredentialProviderFilter", 1)
                    key.Flush()
                    key.Close()
                End If
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{8bf9a910-a8ff-457f-999f-a5ca10b4a885}", "HKLM", True)
                If key IsNot Nothing Then
                    key.SetValue("Disabled", 1)
                    key.Flush()
                    key.Close()
                End If
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{25CBB996-92ED-457e-B28C-4774084BD562}", "HKLM", True)
                If key IsNot Nothing Then
                    key.SetValue("Disabled", 1)
                    key.Flush()
                    key.Close()
                End If
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{6f45dc1e-5384-457a-bc13-2cd81b0d28ed}", "HKLM", True)
                If key IsNot Nothing Then
                    key.SetValue("Disabled", 1)
                    key.Flush()
                    key.Close()
                End If
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{AC3AC249-E820-4343-A65B-377AC634DC09}", "HKLM", True)
                If key IsNot Nothing Then
                    key.SetValue("Disabled", 1)
                    key.Flush()
                    key.Close()
                End If
                key = Nothing
            Else
                ' Any combination of settings that fails the test above hands over to
                ' EnableOtherCredentialProvider.
                EnableOtherCredentialProvider()
            End If

            DisableOtherCredentialProviderLock = False
        End If

        Err.Clear()
    End Sub

    Public Sub EnableOtherCredentialProvider()
        On Error Resume Next
        Dim key As RegistryKey = Nothing

        If Not EnableOtherCredentialProviderLock Then
            EnableOtherCredentialProviderLock = True

            Dim cpEnabled As String = Trim(RegRead("HKLM\Software\Selravio\CSP\CP", BitHives.Bit32))
            Dim disableCp As String = Trim(RegRead("HKLM\Software\Selravio\CSP\DisableCP", BitHives.Bit32))
            Dim allowUserPass As String = inihandler.ReadValue("Generic", "AllowUP", "0", SelravioPath & "UserPass.ini", 1024)
            Dim autoRemove As String = Trim(RegRead("HKLM\Software\Selravio\CSP\CredentialProviderAutoRemove", BitHives.Bit32))

            ' Any one reason is enough: AllowUP "1", CP not "1", DisableCP "1",
            ' CredentialProviderAutoRemove "1", or UninstallAll. For example, CP "1" with
            ' everything else unset leaves the provider keys untouched.
            If allowUserPass = "1" Or Not cpEnabled = "1" Or disableCp = "1" Or autoRemove = "1" Or UninstallAll Then
                key = RegHive(".DEFAULT\Software\Selravio\CP", "HKU", True)
                If key IsNot Nothing Then
                    key.SetValue("CredentialProviderFilter", 1)
                    key.Flush()
                    key.Close()
                End If
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{8bf9a910-a8ff-457f-999f-a5ca10b4a885}", "HKLM", True)
                If key IsNot Nothing Then
                    ' Disabled is set to 0 before it is deleted, so the provider reads as
                    ' enabled even if the deletion fails.
                    key.SetValue("Disabled", 0)
                    key.DeleteValue("Disabled")
                    key.Flush()
                    key.Close()
                End If
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{25CBB996-92ED-457e-B28C-4774084BD562}", "HKLM", True)
                If key IsNot Nothing Then
                    key.SetValue("Disabled", 0)
                    key.DeleteValue("Disabled")
                    key.Flush()
                    key.Close()
                End If
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{6f45dc1e-5384-457a-bc13-2cd81b0d28ed}", "HKLM", True)
                If key IsNot Nothing Then
                    key.SetValue("Disabled", 0)
                    key.DeleteValue("Disabled")
                    key.Flush()
                    key.Close()
                End If
                key = Nothing

                key = RegHive("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{AC3AC249-E820-4343-A65B-377AC634DC09}", "HKLM", True)
                If key IsNot Nothing Then
                    key.SetValue("Disabled", 0)
                    key.DeleteValue("Disabled")
                    key.Flush()
                    key.Close()
                End If
                key = Nothing
            End If

            EnableOtherCredentialProviderLock = False
        End If

        Err.Clear()
    End Sub

End Module
