' Install-time upkeep for a credential provider and its helper programs, kept in a shared module.
' DeletePlogTxt removes debug log files when both debug flags are off. RegisterActiveXServer
' starts helper executables with /regserver, moves a key from a text file or the registry into a
' COM object, and then calls RegisterProvider. RegisterProvider fills in Kerberos entries in the
' INI file. DisableUserNameField sets or removes the DisableUserName registry value from INI
' settings and a force argument, and InstallCredentialProviderDLLs calls it before copying newer
' or missing provider DLLs into the system folders. Every routine runs under On Error Resume Next,
' so failures surface only through Err.Number checks after chosen calls.
Imports System.DirectoryServices
Imports System.ServiceProcess.ServiceController
Imports System.Security.AccessControl
Imports Selravio.Library.Utilities
Imports Selravio.Library.SelravioFunctions

Partial Module servicehelper

    ''' <summary>
    ''' Deletes log files only when the process is elevated and both the pdf and CSP debug registry
    ''' values differ from "1"; a missing value reads as something other than "1" and so counts as
    ''' off.
    ''' </summary>
    Public Sub DeletePlogTxt()
        On Error Resume Next
        ' Holds the native system folder, for example C:\Windows\System32; it gets a trailing
        ' backslash and is later rewritten to the SysWOW64 folder for the second search.
        Dim tstring As String = System.Environment.SystemDirectory
        Dim tfile As String = ""
        Dim wildcard As Long = 0

        Err.Clear()
        ' VB's And evaluates both sides, so IsRunningElevated is always called; when it is False
        ' nothing is deleted, but the "Leaving" log line below is still written.
        If IsRunningElevated() And tstring <> "" Then
            Logge.logge("Entering DeletePlogTxt")
            If Right(tstring, 1) <> "\" Then
                tstring = tstring + "\"
            End If
            Err.Clear()
            If RegRead("HKLM\Software\Selravio\pdf\debug", BitHives.Bit32) <> "1" Then
                'pdf debug is off so delete log files...
                If RegRead("HKLM\Software\Selravio\CSP\debug", BitHives.Bit32) <> "1" Then
                    'CSP debug is off so delete log files...
                    'Delete old file c:\clogger.txt
                    tfile = Dir("c:\clogger.txt")
                    If tfile <> "" And Err.Number = 0 Then
                        Kill("c:\clogger.txt")
                    End If
                    Err.Clear()
                    tfile = Dir("d:\clogger.txt")
                    ' If drive d: is not ready, Dir raises, and Resume Next leaves tfile holding
                    ' "clogger.txt" from the c: check; the Err.Number test stops that stale name
                    ' from causing a Kill on d:.
                    If tfile <> "" And Err.Number = 0 Then
                        Kill("d:\clogger.txt")
                    End If
                    Err.Clear()
                    ' Dir with a pattern returns only the first matching file name, without its
                    ' folder, so the folder is prefixed again in Kill; later Dir() calls with no
                    ' argument continue the same search.
                    tfile = Dir(tstring + "alocsp.*.plog.txt")
                    If tfile <> "" And Err.Number = 0 Then
                        ' At most 100 matches are handled per folder on each call; any files left
                        ' over are found on a later call.
                        For wildcard = 1 To 100
                            Err.Clear()
                            ' Only names ending in ".plog.txt" are deleted, compared in lower
                            ' case, so the wildcard match is checked again here before Kill.
                            If Right(LCase(tfile), 9) = ".plog.txt" Then
                                Kill(tstring + tfile)
                            End If
                            Err.Clear()
                            ' Dir() returns "" once the search is exhausted; that, or any error
                            ' from it, ends the loop.
                            tfile = Dir()
                            If Err.Number = 0 Then
                                If tfile = "" Then
                                    Exit For
                                Else
                                    Continue For
                                End If
                            Else
                                Exit For
                            End If
                        Next
                    End If
                    Err.Clear()
                    ' Lower-casing first lets the match on "system32" succeed, for example
                    ' "C:\Windows\System32\" becomes "c:\windows\SysWOW64\"; where that folder
                    ' does not exist, Dir finds nothing or raises, and both skip the loop.
                    tstring = Replace(LCase(tstring), "system32", "SysWOW64")
                    tfile = Dir(tstring + "alocsp.*.plog.txt")
                    If tfile <> "" And Err.Number = 0 Then
                        For wildcard = 1 To 100
                            Err.Clear()
                            If Right(LCase(tfile), 9) = ".plog.txt" Then
                                Kill(tstring + tfile)
                            End If
                            Err.Clear()
                            tfile = Dir()
                            If Err.Number = 0 Then
                                If tfile = "" Then
                                    Exit For
                                Else
                                    Continue For
                                End If
                            Else
                                Exit For
                            End If
                        Next
                    End If

                End If
            End If
        End If

        Logge.logge("Leaving DeletePlogTxt")
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Each of three helper executables is started with /regserver from the install path, a fixed
    ''' local folder, or the common directory. A key is then handed to the credentials COM object,
    ''' and RegisterProvider runs last. The lock flag is set before the work and is not cleared in
    ''' this routine, so later calls skip directly to RegisterProvider while it stays True.
    ''' </summary>
    Public Sub RegisterActiveXServer()
        'Lock resource
        On Error Resume Next
        'really need to hunt for the dll...
        'look in Selravio Folder

        Dim strSelravioPath As String = SelravioPath

        ' The common directory is the fallback location for the executables; the pdf value is read
        ' first and the csp value only when it is empty.
        Dim tstring As String = Trim(RegRead("HKLM\Software\Selravio\pdf\commondir", BitHives.Bit32))
        Dim tprog As String = ""
        Dim tObjref As Object = Nothing
        Dim tkey As String = ""

        If RegisterActiveXServerLock = False Then
            RegisterActiveXServerLock = True

            If tstring = "" Then
                tstring = Trim(RegRead("HKLM\Software\Selravio\csp\commondir", BitHives.Bit32))
            End If

            If tstring <> "" Then
                If Right(tstring, 1) <> "\" Then
                    tstring = tstring + "\"
                End If
            End If
            ' An empty path is left empty, so a check such as IO.File.Exists(strSelravioPath &
            ' tprog) then tests the bare file name against the current directory.
            If strSelravioPath <> "" Then
                If Right(strSelravioPath, 1) <> "\" Then
                    strSelravioPath = strSelravioPath + "\"
                End If
            End If

            Err.Clear()
            tprog = "SelravioCredentials.exe"
            ' Only where no SelravioPath is set is this fixed local folder looked in; an installed
            ' program is never replaced by a file that any user can put there.
            If strSelravioPath = "" AndAlso IO.File.Exists("c:\mysink\csp\credentialprovider\" & tprog) Then
                strSelravioPath = "c:\mysink\csp\credentialprovider\"
            End If

            Err.Clear()
            ' Lookup order: start from the install path when the file is there; otherwise, or when
            ' Err was set by the existence check, try the common directory.
            If IO.File.Exists(strSelravioPath & tprog) Then
                If Err.Number = 0 Then
                    Err.Clear()
                    If IO.File.Exists(strSelravioPath & tprog) Then
                        If Err.Number = 0 Then
                            ' Process.Start returns without waiting, so registration runs
                            ' alongside the steps that follow; nothing here waits for it before
                            ' CreateObject below.
                            System.Diagnostics.Process.Start((strSelravioPath & tprog), "/regserver")
                        End If
                    End If
                Else
                    Err.Clear()
                    If IO.File.Exists(tstring & tprog) Then
                        If Err.Number = 0 Then
                            System.Diagnostics.Process.Start((tstring & tprog), "/regserver")
                        End If
                    End If

                End If
            Else
                Err.Clear()
                If IO.File.Exists(tstring & tprog) Then
                    If Err.Number = 0 Then
                        System.Diagnostics.Process.Start((tstring & tprog), "/regserver")
                    End If
                End If
            End If

            'Now Do Cert Installer
            strSelravioPath = SelravioPath
            ' Re-read from SelravioPath because the block above may have replaced the local copy
            ' with the fixed credential-provider folder.
            If strSelravioPath <> "" Then
                If Right(strSelravioPath, 1) <> "\" Then
                    strSelravioPath = strSelravioPath + "\"
                End If
            End If
            Err.Clear()
            Err.Clear()
            tprog = "CertInstaller.exe"
            ' This fixed folder is not the one used for the credentials executable, and it is
            ' again used only when SelravioPath is empty.
            If strSelravioPath = "" AndAlso IO.File.Exists("c:\mysink\csp\" & tprog) Then
                strSelravioPath = "c:\mysink\csp\"
            End If

            Err.Clear()
            If IO.File.Exists(strSelravioPath & tprog) Then
                If Err.Number = 0 Then
                    Err.Clear()
                    If IO.File.Exists(strSelravioPath & tprog) Then
                        If Err.Number = 0 Then
                            System.Diagnostics.Process.Start((strSelravioPath & tprog), "/regserver")
                        End If
                    End If
                Else
                    Err.Clear()
                    If IO.File.Exists(tstring & tprog) Then
                        If Err.Number = 0 Then
                            System.Diagnostics.Process.Start((tstring & tprog), "/regserver")
                        End If
                    End If

                End If
            Else
                Err.Clear()
                If IO.File.Exists(tstring & tprog) Then
                    If Err.Number = 0 Then
                        System.Diagnostics.Process.Start((tstring & tprog), "/regserver")
                    End If
                End If
            End If

            'Now Do printer monitor (inserter)
            strSelravioPath = SelravioPath
            If strSelravioPath <> "" Then
                If Right(strSelravioPath, 1) <> "\" Then
                    strSelravioPath = strSelravioPath + "\"
                End If
            End If
            Err.Clear()
            Err.Clear()
            tprog = "Creator.exe"
            ' Same lookup as above, with its own fixed folder for the printer-monitor executable.
            If strSelravioPath = "" AndAlso IO.File.Exists("C:\mysink\pdf\printermonitor\" & tprog) Then
                strSelravioPath = "C:\mysink\pdf\printermonitor\"
            End If

            Err.Clear()
            If IO.File.Exists(strSelravioPath & tprog) Then
                If Err.Number = 0 Then
                    Err.Clear()
                    If IO.File.Exists(strSelravioPath & tprog) Then
                        If Err.Number = 0 Then
                            System.Diagnostics.Process.Start((strSelravioPath & tprog), "/regserver")
                        End If
                    End If
                Else
                    Err.Clear()
                    If IO.File.Exists(tstring & tprog) Then
                        If Err.Number = 0 Then
                            System.Diagnostics.Process.Start((tstring & tprog), "/regserver")
                        End If
                    End If

                End If
            Else
                Err.Clear()
                If IO.File.Exists(tstring & tprog) Then
                    If Err.Number = 0 Then
                        System.Diagnostics.Process.Start((tstring & tprog), "/regserver")
                    End If
                End If
            End If

            ' Re-read again so the key file is looked for in the configured path, not in a fixed
            ' folder chosen above.
            strSelravioPath = SelravioPath
            If strSelravioPath <> "" Then
                If Right(strSelravioPath, 1) <> "\" Then
                    strSelravioPath = strSelravioPath + "\"
                End If
            End If

            Err.Clear()
            Err.Clear()
            ' Cleaning example: file text ` "AB CD"` plus CRLF becomes `"AB CD"` plus CRLF after
            ' Trim, `"AB CD"` after the CR and LF removals, AB CD without quotes, and ABCD once
            ' spaces are removed.
            If IO.File.Exists(strSelravioPath + "key.txt") Then
                tkey = Trim(IO.File.ReadAllText(strSelravioPath + "key.txt"))
                If tkey <> "" Then
                    tkey = Replace(tkey, vbLf, "")
                    tkey = Replace(tkey, vbCr, "")
                    tkey = Replace(tkey, """", "")
                    tkey = Replace(tkey, vbNullChar, "")
                    tkey = Trim(Replace(tkey, " ", ""))

                End If
                ' The file is deleted even when it held nothing usable, so a key placed in the
                ' file is consumed by one call.
                IO.File.Delete(strSelravioPath + "key.txt")
            End If
            tkey = Trim(tkey)
            ' The registry value is used only when the file gave no key.
            If tkey = "" Then
                tkey = Trim(RegRead("HKLM\Software\Selravio\key", BitHives.Bit32))
            End If
            If tkey <> "" Then
                ' The registry value is blanked whenever any key was found, including one from the
                ' file, so the key is kept only by the COM object after this step.
                RegWrite("HKLM\Software\Selravio\key", "", BitHives.Bit32, False)
                tkey = Replace(tkey, vbLf, "")
                tkey = Replace(tkey, vbCr, "")
                tkey = Replace(tkey, """", "")
                tkey = Replace(tkey, vbNullChar, "")
                tkey = Trim(Replace(tkey, " ", ""))
            End If
            tkey = Trim(tkey)
            If tkey <> "" Then
                Logge.logge("Found Key")
                Err.Clear()
                ' Late-bound COM creation; if it fails, tObjref stays Nothing and the calls that
                ' follow fail silently.
                tObjref = CreateObject("SelravioCredentials.Provider")
                tObjref.Called_From_DotNET()

                ' save_key is called only when the object's info property is greater than zero.
                If tObjref.info > 0 Then
                    ' Under On Error Resume Next, an error while evaluating the If condition above
                    ' continues at the next statement inside the block, so this check is what
                    ' stops save_key after a failed creation or property read.
                    If Err.Number = 0 Then
                        tObjref.save_key(tkey)
                    End If
                End If
                tObjref = Nothing
            End If

            'Now run CheckDLLRegistration in  case this process fixes things..
            tObjref = Nothing
            ' Runs whether or not a key was found.
            tObjref = CreateObject("SelravioCredentials.Provider")
            tObjref.Called_From_DotNET()
            tObjref.CheckDLLRegistration()
            tObjref = Nothing
        End If

        ' Outside the lock, so the Kerberos entries are checked on every call.
        RegisterProvider()

        Err.Clear()

    End Sub

    ''' <summary>
    ''' ForceOn 0 decides from UserPass.ini, 1 sets DisableUserName to "true", and 2 removes it. A
    ''' True DisableUsername flag means the value is removed at the end, unless alreadydisabled is
    ''' True.
    ''' </summary>
    Public Sub DisableUserNameField(Optional ByVal ForceOn As Integer = 0)


        On Error Resume Next
        Dim DisableUsername As Boolean = False
        Dim tkeyhive As Microsoft.Win32.RegistryKey = Nothing
        Dim alreadydisabled As Boolean = False

        Err.Clear()

        ' Makes sure Software\Selravio\CSP exists so the CSP key can be opened below.
        tkeyhive = RegHive("Software", "HKLM", True)
        tkeyhive.CreateSubKey("Selravio")
        tkeyhive.Flush()
        tkeyhive.Close()
        tkeyhive = Nothing

        tkeyhive = RegHive("Software\Selravio", "HKLM", True)
        tkeyhive.CreateSubKey("CSP")
        tkeyhive.Flush()
        tkeyhive.Close()
        tkeyhive = Nothing

        'SOFTWARE\Selravio\CSP\DisableUserName

        Err.Clear()
        ' With no INI file and ForceOn 0, both flags stay False and the registry value is left as
        ' it is.
        If IO.File.Exists(SelravioPath & "UserPass.ini") Then
            If Err.Number = 0 Then
                ' A missing AllowUP reads as "0". Example: AllowUP "0" with AllowI2C "1" writes
                ' "true", while AllowUP "1" marks the value for removal.
                If inihandler.ReadValue("Generic", "AllowUP", "0", SelravioPath & "UserPass.ini", 1024) = "0" Then
                    ' ForceI2c writes AllowI2C=1 into the file, so the check just below, and every
                    ' later run, sees it.
                    If inihandler.ReadValue("Generic", "ForceI2c", "0", SelravioPath & "UserPass.ini", 1024) = "1" Then
                        inihandler.WriteValue("Generic", "AllowI2C", "1", SelravioPath & "UserPass.ini")
                    End If
                    If inihandler.ReadValue("Generic", "AllowI2C", "0", SelravioPath & "UserPass.ini", 1024) = "1" Then
                        ' Written in both the 32-bit and the 64-bit registry views so that either
                        ' bitness of reader finds the same setting.
                        RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.Bit32, False)
                        RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.bit64, True)
                    Else
                        DisableUsername = True
                    End If
                Else
                    DisableUsername = True
                End If
                ' DisableUserName=1 overrides the AllowUP/AllowI2C result.
                If inihandler.ReadValue("Generic", "DisableUserName", "0", SelravioPath & "UserPass.ini", 1024) = "1" Then
                    DisableUsername = False
                    alreadydisabled = True
                    RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.Bit32, False)
                    RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.bit64, True)
                End If

                ' Read after DisableUserName, so when both are "1" EnableUserName wins and the
                ' value is removed.
                If inihandler.ReadValue("Generic", "EnableUserName", "0", SelravioPath & "UserPass.ini", 1024) = "1" Then
                    DisableUsername = True
                    alreadydisabled = False
                    RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.Bit32, False)
                    RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.bit64, True)
                End If
            End If
        End If

        ' Applied after the INI settings, so a forced value always overrides the file.
        If ForceOn = 1 Then
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.Bit32, False)
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "true", BitHives.bit64, True)
            DisableUsername = False
            alreadydisabled = True
        End If
        If ForceOn = 2 Then
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.Bit32, False)
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.bit64, True)
            DisableUsername = True
            alreadydisabled = False
        End If


        ' The value is first blanked in both views and then deleted, so it ends up empty where the
        ' delete fails and absent where it succeeds.
        If DisableUsername And Not alreadydisabled Then
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.Bit32, False)
            RegWrite("HKLM\SOFTWARE\Selravio\CSP\DisableUserName", "", BitHives.bit64, True)

            Err.Clear()
            tkeyhive = RegHive("SOFTWARE\Selravio\CSP\", "HKLM", True)
            If tkeyhive IsNot Nothing Then
                If Err.Number = 0 Then
                    tkeyhive.DeleteValue("DisableUserName")
                End If
            End If
            tkeyhive.Flush()
            tkeyhive.Close()
            tkeyhive = Nothing

            Err.Clear()
            ' Wow6432Node is the 32-bit view of HKLM\SOFTWARE on 64-bit Windows, so this removes
            ' the value written with Bit32.
            tkeyhive = RegHive("SOFTWARE\Wow6432Node\Selravio\CSP\", "HKLM", True)
            If tkeyhive IsNot Nothing Then
                If Err.Number = 0 Then
                    tkeyhive.DeleteValue("DisableUserName")
                End If
            End If
            tkeyhive.Flush()
            tkeyhive.Close()
            tkeyhive = Nothing

            Err.Clear()
        End If


        Err.Clear()
    End Sub

    ''' <summary>
    ''' Creates a CADStop object and calls InstallFiles before KillInterceptor; errors are
    ''' swallowed, so a failed step does not stop the next one.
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
    ''' Copies the 32-bit and 64-bit provider DLLs from the install path into the system folders
    ''' under a single file name. Existing files are replaced only by newer sources, and missing
    ''' ones are installed.
    ''' </summary>
    Public Sub InstallCredentialProviderDLLs()

        On Error Resume Next

        Dim foundos32 As String = SystemDir(32)
        Dim foundos64 As String = SystemDir(64)
        Dim sourcedir As String = SelravioPath
        Dim srcfile32 As String = "SelravioCredentialProvider.dll"
        Dim srcfile64 As String = "SelravioCredentialProvider_64.dll"
        Dim dstfile As String = "SelravioCredentialProvider.dll"


        'More accurate reading of the 32 and 64 bit folders.
        If foundos32 = "" And foundos64 <> "" Then
            ' If only one system folder is known, it is used for both; the two paths then match
            ' and the single-folder branch below is taken.
            foundos32 = foundos64
        End If
        If foundos64 = "" And foundos32 <> "" Then
            foundos64 = foundos32
        End If

        ' Reentrancy guard; errors never leave the routine, so once it passes this point the flag
        ' is cleared at the end.
        If InstallCredentialProviderDLLsLock = True Then
            Exit Sub
        Else
            InstallCredentialProviderDLLsLock = True
        End If

        '0 - Disable Username Multi Credential Configuration
        'This would need to be done before userinit is killed - I think at a later stage of the provider starting
        'is ready. But while userinit is running should do the trick as well.
        DisableUserNameField(0)

        Err.Clear()
        ' Only where no SelravioPath is set, and this fixed folder holds the _x64 build, are both
        ' source DLLs taken from there.
        If sourcedir = "" AndAlso IO.File.Exists("c:\mysink\csp\credentialprovider\SelravioCredentialProvider_x64.dll") Then
            If Err.Number = 0 Then
                sourcedir = "c:\mysink\csp\credentialprovider\"
                srcfile64 = "SelravioCredentialProvider_x64.dll"
            End If
        End If


        ' Nothing is copied unless both system folders and the source folder are known.
        If foundos32 <> "" And foundos64 <> "" And sourcedir <> "" Then
            If Right(foundos32, 1) <> "\" Then
                foundos32 = foundos32 + "\"
            End If
            If Right(foundos64, 1) <> "\" Then
                foundos64 = foundos64 + "\"
            End If
            If Right(sourcedir, 1) <> "\" Then
                sourcedir = sourcedir + "\"
            End If
            ' A single system folder, or 32-bit Windows, gets only the 32-bit build.
            If foundos32 = foundos64 Or getWindowsRunningMode() = 32 Then
                If IO.File.Exists(foundos32 & dstfile) Then
                    If IO.File.Exists(sourcedir & srcfile32) Then
                        Dim dt As Date = IO.File.GetLastWriteTime(sourcedir & srcfile32)
                        Dim ft As Date = IO.File.GetLastWriteTime(foundos32 & dstfile)
                        Err.Clear()
                        ' Only a strictly newer source replaces the installed file. Example:
                        ' source written 10:05 and installed copy 10:00 is overwritten; equal
                        ' times are left alone.
                        If dt > ft Then
                            If Err.Number = 0 Then
                                Logge.logge("Updating: " & foundos32 & dstfile)
                                IO.File.Copy(sourcedir & srcfile32, foundos32 & dstfile, True)
                            End If
                        End If
                    End If
                End If
            Else
                ' On 64-bit Windows the two builds go to their own folders, both under the name in
                ' dstfile.
                If IO.File.Exists(foundos32 & dstfile) Then
                    If IO.File.Exists(sourcedir & srcfile32) Then
                        Dim dt As Date = IO.File.GetLastWriteTime(sourcedir & srcfile32)
                        Dim ft As Date = IO.File.GetLastWriteTime(foundos32 & dstfile)
                        Err.Clear()
                        If dt > ft Then
                            If Err.Number = 0 Then
                                Logge.logge("Updating: " & foundos32 & dstfile)
                                IO.File.Copy(sourcedir & srcfile32, foundos32 & dstfile, True)
                            End If
                        End If
                    End If
                End If
                If IO.File.Exists(foundos64 & dstfile) Then
                    If IO.File.Exists(sourcedir & srcfile64) Then
                        Dim dt As Date = IO.File.GetLastWriteTime(sourcedir & srcfile64)
                        Dim ft As Date = IO.File.GetLastWriteTime(foundos64 & dstfile)
                        Err.Clear()
                        If dt > ft Then
                            If Err.Number = 0 Then
                                Logge.logge("Updating: " & foundos64 & dstfile)
                                IO.File.Copy(sourcedir & srcfile64, foundos64 & dstfile, True)
                            End If
                        End If
                    End If
                End If
            End If
            ' The install pass runs after the update pass, so a file installed in this call is not
            ' compared again; Copy without overwrite fails silently if the target has appeared in
            ' the meantime.
            If foundos32 = foundos64 Or getWindowsRunningMode() = 32 Then
                If Not IO.File.Exists(foundos32 & dstfile) Then
                    If IO.File.Exists(sourcedir & srcfile32) Then
                        Logge.logge("Installing: " & foundos32 & dstfile)
                        ' File.Copy keeps the source's last-write time, so on the next call the
                        ' update pass sees equal times and does not copy again.
                        IO.File.Copy(sourcedir & srcfile32, foundos32 & dstfile)
                    End If
                End If
            Else
                If Not IO.File.Exists(foundos64 & dstfile) Then
                    If IO.File.Exists(sourcedir & srcfile64) Then
                        Logge.logge("Installing: " & foundos64 & dstfile)
                        IO.File.Copy(sourcedir & srcfile64, foundos64 & dstfile)
                    End If
                End If

                If Not IO.File.Exists(foundos32 & dstfile) Then
                    If IO.File.Exists(sourcedir & srcfile32) Then
                        Logge.logge("Installing: " & foundos32 & dstfile)
                        IO.File.Copy(sourcedir & srcfile32, foundos32 & dstfile)
                    End If
                End If
            End If
        End If

        ' Cleared on every path through the routine after the guard, because errors are resumed
        ' rather than raised.
        InstallCredentialProviderDLLsLock = False

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Runs only when AutoRegisterProvider in the INI file, or the HH registry value, is "1". It
    ''' then writes "1" for each of four Kerberos provider entries that are missing or blank.
    ''' </summary>
    Private Sub RegisterProvider()
        On Error Resume Next
        'Make sure the Kerberos Section is Filled Out

        Dim regkey As String = ""

        'if enabled then do it

        regkey = Trim(inihandler.ReadValue("Generic", "AutoRegisterProvider", "0", SelravioPath & "UserPass.ini", 1024))
        ' The registry value is consulted only when the INI setting is not "1".
        If regkey <> "1" Then
            regkey = Trim(RegRead("HKLM\Software\Selravio\CSP\HH", BitHives.Bit32))
        End If
        If regkey = "1" Then
            'Create Keyspaces in INI if necessary
            regkey = ""
            regkey = Trim(inihandler.ReadValue("Kerberos", "Smart Card Base Cryptographic Service Provider", "", SelravioPath & "UserPass.ini", 1024))
            ' The default "" makes a missing entry read as blank; an existing value, even "0", is
            ' kept, so a provider switched off by hand stays off.
            If regkey = "" Then
                inihandler.WriteValue("Kerberos", "Smart Card Base Cryptographic Service Provider", "1", SelravioPath & "UserPass.ini")
            End If

            regkey = ""
            regkey = Trim(inihandler.ReadValue("Kerberos", "Microsoft Base Smart Card Crypto Provider", "", SelravioPath & "UserPass.ini", 1024))
            If regkey = "" Then
                inihandler.WriteValue("Kerberos", "Microsoft Base Smart Card Crypto Provider", "1", SelravioPath & "UserPass.ini")
            End If
            regkey = ""
            regkey = Trim(inihandler.ReadValue("Kerberos", "Datakey M 330", "", SelravioPath & "UserPass.ini", 1024))
            If regkey = "" Then
                inihandler.WriteValue("Kerberos", "Datakey M 330", "1", SelravioPath & "UserPass.ini")
            End If
            regkey = ""
            regkey = Trim(inihandler.ReadValue("Kerberos", "eToken Base Cryptographic Provider", "", SelravioPath & "UserPass.ini", 1024))
            If regkey = "" Then
                inihandler.WriteValue("Kerberos", "eToken Base Cryptographic Provider", "1", SelravioPath & "UserPass.ini")
            End If
            regkey = ""
        End If

        Err.Clear()
    End Sub


End Module
