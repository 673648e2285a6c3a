Imports Selravio.Library

Partial Module servicehelper

    Private RegisterActiveXServerLock As Boolean
    Private InstallCredentialProviderDLLsLock As Boolean

    ''' <summary>
    ''' Removes clogger.txt from the roots of c: and d:, and up to 100 alocsp.*.plog.txt files from
    ''' both the system folder and its SysWOW64 counterpart. Nothing is deleted unless
    ''' Utilities.IsRunningElevated returns True and neither the pdf nor the CSP debug registry
    ''' value (32-bit view) equals "1", so setting either flag keeps every log. Resume Next swallows
    ''' every failure.
    ''' </summary>
    Public Sub DeletePlogTxt()
        On Error Resume Next
        Dim sysdir As String = System.Environment.SystemDirectory
        Err.Clear()

        If Utilities.IsRunningElevated() = True And sysdir <> "" Then
            Logge.logge("Entering DeletePlogTxt")

            ' Adds a trailing backslash so file names can be appended directly, e.g.
            ' "C:\Windows\System32" becomes "C:\Windows\System32\".
            If Right(sysdir, 1) <> "\" Then
                sysdir = sysdir & "\"
            End If

            Err.Clear()
            Dim debug As String = ""

            ' Any value other than exactly "1", including an empty or missing one, lets the
            ' cleanup go ahead.
            debug = RegRead("HKLM\Software\Selravio\pdf\debug", BitHives.Bit32)
            If debug <> "1" Then
                debug = RegRead("HKLM\Software\Selravio\CSP\debug", BitHives.Bit32)
                If debug <> "1" Then

                    ' Under Resume Next a failing condition, such as Dir on an absent drive, still
                    ' falls into the block, so Err.Number is tested before Kill.
                    If Dir("c:\clogger.txt") <> "" Then
                        If Err.Number = 0 Then Kill("c:\clogger.txt")
                    End If


                    Err.Clear()
                    If Dir("d:\clogger.txt") <> "" Then
                        If Err.Number = 0 Then Kill("d:\clogger.txt")
                    End If


                    Err.Clear()
                    Dim fileName As String = ""

                    ' A wildcard Dir starts an enumeration that the parameterless Dir() calls
                    ' below continue. The loop stops after 100 matches, so with 150 matching files
                    ' the last 50 remain until a later call.
                    fileName = Dir(sysdir & "alocsp.*.plog.txt")
                    If fileName <> "" And Err.Number = 0 Then
                        Dim cou As Long = 1
                        While cou <= 100
                            Err.Clear()
                            ' Each match is re-checked in lower case, so only names that really
                            ' end in ".plog.txt" are deleted, whatever the wildcard returned.
                            If Right(LCase(fileName), 9) = ".plog.txt" Then
                                Kill(sysdir & fileName)
                            End If
                            Err.Clear()
                            ' A failing Dir() or an empty result ends the scan; a Kill error was
                            ' already cleared above, so a failed delete does not stop the loop.
                            fileName = Dir()
                            If Err.Number <> 0 Then
                                Exit While
                            Else
                                If fileName = "" Then Exit While
                            End If
                            cou = cou + 1
                        End While
                    End If


                    Err.Clear()
                    ' The path is lowercased first, so the "system32" match ignores case:
                    ' "C:\Windows\System32\" becomes "c:\windows\SysWOW64\". If the path holds no
                    ' "system32", the same folder is scanned a second time.
                    sysdir = Replace(LCase(sysdir), "system32", "SysWOW64")
                    fileName = Dir(sysdir & "alocsp.*.plog.txt")
                    If fileName <> "" And Err.Number = 0 Then
                        Dim cou As Long = 1
                        While cou <= 100
                            Err.Clear()
                            If Right(LCase(fileName), 9) = ".plog.txt" Then
                                Kill(sysdir & fileName)
                            End If

                            Err.Clear()
                            fileName = Dir()
                            If Err.Number <> 0 Then
                                Exit While
                            Else
                                If fileName = "" Then Exit While
                            End If
                            cou = cou + 1
                        End While
                    End If


                End If
            End If
        End If
        ' Logged on every call, even when the elevated branch was skipped and no "Entering" line
        ' was written.
        Logge.logge("Leaving DeletePlogTxt")
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Launches three helper executables with /regserver, imports a licence key from key.txt or the
    ''' registry into the COM provider, and asks the provider to check its DLL registration;
    ''' RegisterProvider runs last in every case. Each executable is taken from the install folder
    ''' when present, otherwise from the common folder named in the registry.
    ''' </summary>
    Public Sub RegisterActiveXServer()
        On Error Resume Next

        Dim sysdir As String = ""
        sysdir = SelravioPath
        Dim commondir As String = ""
        ' The pdf common folder is read first; the CSP one is used only when this is blank after
        ' trimming.
        commondir = RegRead("HKLM\Software\Selravio\pdf\commondir", BitHives.Bit32)
        commondir = Trim(commondir)
        Dim obj As Object = Nothing
        Dim key As String = ""
        If RegisterActiveXServerLock = False Then
            RegisterActiveXServerLock = True


            If commondir = "" Then
                commondir = RegRead("HKLM\Software\Selravio\csp\commondir", BitHives.Bit32)
                commondir = Trim(commondir)
            End If

            If commondir <> "" Then
                If Right(commondir, 1) <> "\" Then
                    commondir = commondir & "\"
                End If
            End If
            ' An empty path stays empty, and the bare file name is then tested against the current
            ' directory.
            If sysdir <> "" Then
                If Right(sysdir, 1) <> "\" Then
                    sysdir = sysdir & "\"
                End If
            End If


            '*** register the credential provider
            Dim tt As String = ""
            Err.Clear()
            tt = "SelravioCredentials.exe"
            Err.Clear()
            ' File.Exists does not throw, so Err.Number stays 0 and the inner branch runs; the
            ' common-folder copy is tried when the install-folder copy is absent.
            If System.IO.File.Exists(sysdir & tt) = True Then


                If Err.Number = 0 Then
                    Err.Clear()

                    If System.IO.File.Exists(sysdir & tt) = True Then
                        If Err.Number = 0 Then
                            ' Process.Start returns without waiting, so registration runs
                            ' alongside the rest of this method, including the CreateObject calls
                            ' below.
                            System.Diagnostics.Process.Start(sysdir & tt, "/regserver")
                        End If
                    End If
                Else
                    Err.Clear()

                    If System.IO.File.Exists(commondir & tt) = True Then
                        If Err.Number = 0 Then
                            System.Diagnostics.Process.Start(commondir & tt, "/regserver")
                        End If
                    End If
                End If
            Else
                Err.Clear()

                If System.IO.File.Exists(commondir & tt) = True Then
                    If Err.Number = 0 Then
                        System.Diagnostics.Process.Start(commondir & tt, "/regserver")
                    End If
                End If
            End If
            ' The install path is reloaded and normalised before each executable; nothing changes
            ' it in between, so each pass yields the same path.
            sysdir = SelravioPath
            If sysdir <> "" Then
                If Right(sysdir, 1) <> "\" Then
                    sysdir = sysdir & "\"
                End If
            End If

            Err.Clear()
            Err.Clear()
            tt = "CertInstaller.exe"
            Err.Clear()
            If System.IO.File.Exists(sysdir & tt) = True Then


                If Err.Number = 0 Then
                    Err.Clear()
                    If System.IO.File.Exists(sysdir & tt) = True Then
                        If Err.Number = 0 Then
                            System.Diagnostics.Process.Start(sysdir & tt, "/regserver")
                        End If
                    End If
                Else
                    Err.Clear()
                    If System.IO.File.Exists(commondir & tt) = True Then
                        If Err.Number = 0 Then
                            System.Diagnostics.Process.Start(commondir & tt, "/regserver")
                        End If
                    End If
                End If
            Else
                Err.Clear()
                If System.IO.File.Exists(commondir & tt) = True Then
                    If Err.Number = 0 Then
                        System.Diagnostics.Process.Start(commondir & tt, "/regserver")
                    End If
                End If
            End If
            sysdir = SelravioPath
            If sysdir <> "" Then
                If Right(sysdir, 1) <> "\" Then
                    sysdir = sysdir & "\"
                End If
            End If

            Err.Clear()
            Err.Clear()
            tt = "Creator.exe"
            Err.Clear()
            If System.IO.File.Exists(sysdir & tt) = True Then


                If Err.Number = 0 Then
                    Err.Clear()
                    If System.IO.File.Exists(sysdir & tt) = True Then
                        If Err.Number = 0 Then
                            System.Diagnostics.Process.Start(sysdir & tt, "/regserver")
                        End If
                    End If
                Else
                    Err.Clear()
                    If System.IO.File.Exists(commondir & tt) = True Then
                        If Err.Number = 0 Then
                            System.Diagnostics.Process.Start(commondir & tt, "/regserver")
                        End If
                    End If
                End If
            Else
                Err.Clear()
                If System.IO.File.Exists(commondir & tt) = True Then
                    If Err.Number = 0 Then
                        System.Diagnostics.Process.Start(commondir & tt, "/regserver")
                    End If
                End If
            End If
            sysdir = SelravioPath
            If sysdir <> "" Then
                If Right(sysdir, 1) <> "\" Then
                    sysdir = sysdir & "\"
                End If
            End If
            Err.Clear()
            Err.Clear()
            ' key.txt is read, cleaned and deleted, so a key left there is used only once.
            ' Example: a file holding AB CD plus a line break, or ABCD wrapped in double quotes,
            ' yields ABCD.
            If System.IO.File.Exists(sysdir & "key.txt") = True Then
                key = Trim(System.IO.File.ReadAllText(sysdir & "key.txt"))
                If key <> "" Then
                    key = Replace(key, vbLf, "")
                    key = Replace(key, vbCr, "")
                    key = Replace(key, """", "")
                    key = Replace(key, vbNullChar, "")
                    key = Trim(Replace(key, " ", ""))
                End If
                System.IO.File.Delete(sysdir & "key.txt")
            End If


            key = Trim(key)
            ' The registry value is used only when the file was absent or cleaned down to nothing.
            If key = "" Then
                key = Trim(RegRead("HKLM\Software\Selravio\key", BitHives.Bit32))
            End If

            If key <> "" Then
                ' The stored registry value is blanked as soon as a key is found from either
                ' source, before the provider receives it. The key is then cleaned the same way as
                ' the file text, since a registry copy may carry the same stray characters.
                RegWrite("HKLM\Software\Selravio\key", "", BitHives.Bit32, False)

                key = Replace(key, vbLf, "")
                key = Replace(key, vbCr, "")
                key = Replace(key, """", "")
                key = Replace(key, vbNullChar, "")
                key = Trim(Replace(key, " ", ""))
            End If
            key = Trim(key)
            If key <> "" Then
                Logge.logge("Found Key")

                Err.Clear()
                ' If CreateObject fails, the member calls raise errors that Resume Next skips. An
                ' error while reading info still lets the If body run, so Err.Number is checked
                ' before save_key. The key is saved only when info is positive.
                obj = CreateObject("SelravioCredentials.Provider")
                obj.Called_From_DotNET()
                If obj.info > 0 Then
                    If Err.Number = 0 Then
                        obj.save_key(key)
                    End If
                End If
                obj = Nothing
            End If
            obj = Nothing


            ' This second provider instance is created on every pass through the guarded block,
            ' whether or not a key was found.
            obj = CreateObject("SelravioCredentials.Provider")
            obj.Called_From_DotNET()
            obj.CheckDLLRegistration()
            obj = Nothing
        End If
        ' Sits outside the guard, so the ini seeding in RegisterProvider runs on every call.
        RegisterProvider()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Writes "true" to, or removes, DisableUserName under the CSP key in both the 32-bit and
    ''' 64-bit registry views, based on [Generic] in UserPass.ini and on ForceOn. ForceOn 1 writes
    ''' "true", 2 removes the value, and any other number keeps the ini outcome. Later rules
    ''' override earlier ones: EnableUserName beats DisableUserName, which beats the
    ''' AllowUP/AllowI2C result, and ForceOn beats them all.
    ''' </summary>
    Public Sub DisableUserNameField(Optional ForceOn As Integer = 0)
        On Error Resume Next
        ' DisableUserName True together with alreadyDisabled False marks the value for removal at the end;
        ' alreadyDisabled True keeps a freshly written "true" from being removed.
        Dim DisableUserName As Boolean = False
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Dim alreadyDisabled As Boolean = False
        Err.Clear()
        ' Creates the vendor key and its CSP subkey under Software first, so the writes and
        ' deletes below have a key to work on.
        key = RegHive("Software", "HKLM", True)
        key.CreateSubKey("Selravio")
        key.Flush()
        key.Close()
        key = Nothing
        key = RegHive("Software\Selravio", "HKLM", True)
        key.CreateSubKey("CSP")
        key.Flush()
        key.Close()
        key = Nothing

        Err.Clear()
        If System.IO.File.Exists(SelravioPath & "UserPass.ini") Then
            If Err.Number = 0 Then
                ' With AllowUP at its default "0", ForceI2c "1" rewrites AllowI2C to "1" in the
                ' ini, and AllowI2C "1" writes "true". Any other AllowUP, or AllowI2C not "1",
                ' marks the value for removal.
                If inihandler.ReadValue("Generic", "AllowUP", "0", SelravioPath & "UserPass.ini", 1024) = "0" Then
                    If inihandler.ReadValue("Generic", "ForceI2c", "0", SelravioPath & "UserPass.ini", 1024) = "1" Then
                        inihandler.WriteValue("Generic", "AllowI2C", "1", SelravioPath & "UserPass.ini")
                    End If
                    If inihandler.ReadValue("Generic", "AllowI2C", "0", SelravioPath & "UserPass.ini", 1024) = "1" Then
                        RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.Bit32, False)
                        RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.bit64, True)
                    Else
                        DisableUserName = True
                    End If
                Else
                    DisableUserName = True
                End If
                ' Example: AllowUP 0, AllowI2C 0 and DisableUserName 1 first mark removal; this
                ' block then clears the mark and writes "true", so the value ends as "true".
                If inihandler.ReadValue("Generic", "DisableUserName", "0", SelravioPath & "UserPass.ini", 1024) = "1" Then
                    DisableUserName = False
                    alreadyDisabled = True
                    RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.Bit32, False)
                    RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.bit64, True)
                End If
                ' Checked last among the ini keys, so when both DisableUserName and EnableUserName
                ' are "1" the value is removed.
                If inihandler.ReadValue("Generic", "EnableUserName", "0", SelravioPath & "UserPass.ini", 1024) = "1" Then
                    DisableUserName = True
                    alreadyDisabled = False
                    RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.Bit32, False)
                    RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.bit64, True)
                End If
            End If
        End If

        ' ForceOn is applied after the ini, so it wins. Without UserPass.ini and with ForceOn 0,
        ' the existing registry value is left untouched.
        If ForceOn = 1 Then
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.Bit32, False)
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.bit64, True)
            DisableUserName = False
            alreadyDisabled = True
        End If

        If ForceOn = 2 Then
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.Bit32, False)
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.bit64, True)
            DisableUserName = True
            alreadyDisabled = False
        End If
        ' The value is blanked in both views before the deletes, so it no longer holds "true" even
        ' if a delete fails. If a key cannot be opened, the Flush and Close calls on it fail
        ' silently under Resume Next.
        If DisableUserName = True And alreadyDisabled = False Then
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.Bit32, False)
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.bit64, True)
            Err.Clear()
            key = RegHive("SOFTWARE\Selravio\CSP\", "HKLM", True)
            If key IsNot Nothing Then
                If Err.Number = 0 Then
                    key.DeleteValue("DisableUserName")
                End If
            End If
            key.Flush()
            key.Close()
            key = Nothing

            Err.Clear()
            key = RegHive("SOFTWARE\Wow6432Node\Selravio\CSP\", "HKLM", True)
            If key IsNot Nothing Then
                If Err.Number = 0 Then
                    key.DeleteValue("DisableUserName")
                End If
            End If
            key.Flush()
            key.Close()
            key = Nothing


            Err.Clear()
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Calls InstallFiles and then KillInterceptor on a new CADStop. Any exception is swallowed,
    ''' and KillInterceptor still runs if InstallFiles failed.
    ''' </summary>
    Public Sub InstallCadStop()
        On Error Resume Next
        Dim cad As New CADStop
        cad.InstallFiles()
        cad.KillInterceptor()
        cad = Nothing
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Copies the credential provider DLLs from the install folder into the system folders,
    ''' installing missing ones and overwriting older ones, always under the one target name in
    ''' createName. On a single-folder or 32-bit system only the 32-bit build is used. Otherwise the
    ''' 32-bit build goes to the 32-bit folder and the _64 build to the 64-bit one.
    ''' DisableUserNameField runs first on every unguarded call.
    ''' </summary>
    Public Sub InstallCredentialProviderDLLs()
        On Error Resume Next
        Dim windir32 As String = SelravioFunctions.SystemDir(32)
        Dim windir64 As String = SelravioFunctions.SystemDir(64)
        Dim selravioDir As String = SelravioPath
        Dim n32 As String = "SelravioCredentialProvider.dll"

        Dim n64 As String = "SelravioCredentialProvider_64.dll"
        Dim createName As String = "SelravioCredentialProvider.dll"

        ' When only one system folder is known, it is used for both; the two paths are then equal,
        ' which selects the single-folder branch.
        If windir32 = "" And windir64 <> "" Then
            windir32 = windir64
        End If
        If windir64 = "" And windir32 <> "" Then
            windir64 = windir32
        End If
        If InstallCredentialProviderDLLsLock = False Then
            InstallCredentialProviderDLLsLock = True

            DisableUserNameField()
            Err.Clear()
            ' All three folders must be known; otherwise nothing is copied, but the guard is still
            ' released below.
            If windir32 <> "" And windir64 <> "" And selravioDir <> "" Then
                If Right(windir32, 1) <> "\" Then windir32 = windir32 & "\"
                If Right(windir64, 1) <> "\" Then windir64 = windir64 & "\"
                If Right(selravioDir, 1) <> "\" Then selravioDir = selravioDir & "\"

                If windir32 = windir64 Or SelravioFunctions.getWindowsRunningMode() = 32 Then
                    If System.IO.File.Exists(windir32 & createName) = True And System.IO.File.Exists(selravioDir & n32) Then
                        Dim sourceTime As Date = System.IO.File.GetLastWriteTime(selravioDir & n32)
                        Dim targetTime As Date = System.IO.File.GetLastWriteTime(windir32 & createName)
                        Err.Clear()
                        ' Date.Compare is positive only when the source is newer. Example: a
                        ' source written at 10:05 and a target at 10:00 gives 1, so the target is
                        ' overwritten; equal times give 0, so nothing is copied.
                        If Date.Compare(sourceTime, targetTime) >= 1 Then


                            If Err.Number = 0 Then
                                Logge.logge("Updating: " & windir32 & createName)
                                System.IO.File.Copy(selravioDir & n32, windir32 & createName, True)
                            End If
                        End If
                    End If
                Else
                    If System.IO.File.Exists(windir32 & createName) = True And System.IO.File.Exists(selravioDir & n32) Then
                        Dim sourceTime As Date = System.IO.File.GetLastWriteTime(selravioDir & n32)
                        Dim targetTime As Date = System.IO.File.GetLastWriteTime(windir32 & createName)
                        Err.Clear()
                        If Date.Compare(sourceTime, targetTime) >= 1 Then


                            If Err.Number = 0 Then
                                Logge.logge("Updating: " & windir32 & createName)
                                System.IO.File.Copy(selravioDir & n32, windir32 & createName, True)
                            End If
                        End If
                    End If
                    ' The source here is the _64 build, but the target keeps the same file name
                    ' used in the 32-bit folder.
                    If System.IO.File.Exists(windir64 & createName) = True And System.IO.File.Exists(selravioDir & n64) Then
                        Dim sourceTime As Date = System.IO.File.GetLastWriteTime(selravioDir & n64)
                        Dim targetTime As Date = System.IO.File.GetLastWriteTime(windir64 & createName)
                        Err.Clear()
                        If Date.Compare(sourceTime, targetTime) >= 1 Then
                            If Err.Number = 0 Then
                                Logge.logge("Updating: " & windir64 & createName)
                                System.IO.File.Copy(selravioDir & n64, windir64 & createName, True)
                            End If
                        End If
                    End If
                End If

                ' The install phase handles only targets that are still missing, so File.Copy is
                ' called without the overwrite flag.
                If windir32 = windir64 Or SelravioFunctions.getWindowsRunningMode() = 32 Then
                    If System.IO.File.Exists(windir32 & createName) = False Then
                        If System.IO.File.Exists(selravioDir & n32) Then
                            Logge.logge("Installing: " & windir32 & createName)
                            System.IO.File.Copy(selravioDir & n32, windir32 & createName)
                        End If
                    End If
                Else
                    If System.IO.File.Exists(windir64 & createName) = False Then
                        If System.IO.File.Exists(selravioDir & n64) Then
                            Logge.logge("Installing: " & windir64 & createName)
                            System.IO.File.Copy(selravioDir & n64, windir64 & createName)
                        End If
                    End If
                    If System.IO.File.Exists(windir32 & createName) = False Then
                        If System.IO.File.Exists(selravioDir & n32) Then
                            Logge.logge("Installing: " & windir32 & createName)
                            System.IO.File.Copy(selravioDir & n32, windir32 & createName)
                        End If
                    End If
                End If

            End If

            ' Resume Next lets execution reach this line even after a failed copy, so the guard is
            ' always released.
            InstallCredentialProviderDLLsLock = False
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Seeds four [Kerberos] entries in UserPass.ini with "1" when auto-registration is on. That is
    ''' set either by AutoRegisterProvider=1 in the ini or, failing that, by the HH value under the
    ''' CSP registry key in the 32-bit view.
    ''' </summary>
    Private Sub RegisterProvider()
        On Error Resume Next
        Dim setting As String = ""
        setting = Trim(inihandler.ReadValue("Generic", "AutoRegisterProvider", "0", SelravioPath & "UserPass.ini", 1024))
        If setting <> "1" Then
            setting = Trim(RegRead("HKLM\Software\Selravio\CSP\HH", BitHives.Bit32))
        End If
        If setting = "1" Then
            setting = ""
            ' Each entry is read with an empty default and written only when blank or missing, so
            ' an existing "0" is kept and a missing entry becomes "1".
            setting = Trim(inihandler.ReadValue("Kerberos", "Smart Card Base Cryptographic Service Provider", "", SelravioPath & "UserPass.ini", 1024))
            If setting = "" Then
                inihandler.WriteValue("Kerberos", "Smart Card Base Cryptographic Service Provider", "1", SelravioPath & "UserPass.ini")
            End If
            setting = ""
            setting = Trim(inihandler.ReadValue("Kerberos", "Microsoft Base Smart Card Crypto Provider", "", SelravioPath & "UserPass.ini", 1024))
            If setting = "" Then
                inihandler.WriteValue("Kerberos", "Microsoft Base Smart Card Crypto Provider", "1", SelravioPath & "UserPass.ini")
            End If
            setting = ""
            setting = Trim(inihandler.ReadValue("Kerberos", "Datakey M 330", "", SelravioPath & "UserPass.ini", 1024))
            If setting = "" Then
                inihandler.WriteValue("Kerberos", "Datakey M 330", "1", SelravioPath & "UserPass.ini")
            End If
            setting = ""
            setting = Trim(inihandler.ReadValue("Kerberos", "eToken Base Cryptographic Provider", "", SelravioPath & "UserPass.ini", 1024))
            If setting = "" Then
                inihandler.WriteValue("Kerberos", "eToken Base Cryptographic Provider", "1", SelravioPath & "UserPass.ini")
            End If
            setting = ""
        End If
        Err.Clear()
    End Sub

End Module
