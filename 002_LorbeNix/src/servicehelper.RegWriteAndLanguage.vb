Imports System.IO.Compression
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports Microsoft.Win32.SafeHandles
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.CodeDom.Compiler
Imports Selravio.Library

Partial Module servicehelper
    ''' <summary>
    ''' Writes string and DWORD registry values with 32/64-bit path rewriting, wraps an installed
    ''' COM provider for encryption and decryption, and works out the shared program folder and the
    ''' interface language. get_commondir and get_language each read their setting through RegRead.
    ''' When it is empty they derive a value and save it with RegWrite, so later runs find it
    ''' stored. Three module-level strings cache results for the life of the process, and an empty
    ''' string means "not yet computed". Every routine runs under On Error Resume Next and clears
    ''' Err before returning, so failures show only as empty, zero, Nothing or False results.
    ''' </summary>
    Private comdircache As String
    ''' <summary>
    ''' Holds the chosen language code as hex digit text such as "0", "1" or "410"; get_language
    ''' parses it back with an &amp;H prefix.
    ''' </summary>
    Private get_language_cache As String
    ''' <summary>
    ''' Holds the user default language ID as decimal text, as written by get_languageID.
    ''' </summary>
    Private get_languageID_cache As String

    ''' <summary>
    ''' Splits the last path segment off as the value name, rewrites the key path for the requested
    ''' registry view and the running bitness, then stores the value as REG_SZ. Example: on 64-bit
    ''' Windows with Bit32, "HKLM\Software\Foo\Bar" writes value "Bar" under
    ''' "HKLM\Software\Wow6432Node\Foo". Returns True only when SetValue was reached.
    ''' </summary>
    Public Function RegWrite(Pfad As String, value As String, Optional LocationHive As BitHives = BitHives.Bit32, Optional disableAutoDetect As Boolean = False) As Boolean
        On Error Resume Next
        Dim ValueName As String = "", SubPart As String = "", TmpKey As RegistryKey = Nothing
        Dim WindowsMode As Integer = SelravioFunctions.getWindowsRunningMode()
        Dim Pfad2 As String = ""

        ' A trailing backslash leaves ValueName empty, so SetValue targets the key's default value.
        If Right(Pfad, 1) <> "\" Then
            ValueName = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
            If ValueName <> "" Then Pfad = Left(Pfad, Len(Pfad) - Len(ValueName) - 1)
        End If

        If disableAutoDetect = False Then
            ' A path already under the redirected vendor branch is folded back to plain Software
            ' and forced to the 32-bit view, so the block below adds Wow6432Node exactly once on
            ' 64-bit systems. Mid(Pfad, 6, 20) is the 20 characters after "HKLM\", which here are
            ' "Software\Wow6432Node".
            If Left(LCase(Pfad), Len("HKLM\Software\Wow6432Node\Selravio\")) = LCase("HKLM\Software\Wow6432Node\Selravio\") Then
                SubPart = Mid(Pfad, 6, 20)
                If SubPart <> "" Then Pfad = Replace(Pfad, SubPart, "Software")
                LocationHive = BitHives.Bit32
            End If
            ' Keys under the vendor's own Software branch always use the 32-bit view unless
            ' disableAutoDetect is set.
            If Left(LCase(Pfad), Len("HKLM\Software\Selravio\")) = LCase("HKLM\Software\Selravio\") Then
                LocationHive = BitHives.Bit32
            End If
            ' getWindowsRunningMode is compared only with 64 and 32; any other value skips both
            ' rewrites.
            If LocationHive = BitHives.Bit32 And WindowsMode = 64 Then

                If Left(LCase(Pfad), Len("HKLM\Software\")) = LCase("HKLM\Software\") And InStr(LCase(Pfad), LCase("\Wow6432Node\")) = 0 Then
                    ' Mid(Pfad, 6, 8) takes "Software" in the caller's own casing; Replace is
                    ' case-sensitive and replaces every occurrence of that text in the path.
                    SubPart = Mid(Pfad, 6, 8)
                    If SubPart <> "" Then Pfad = Replace(Pfad, SubPart, "Software\Wow6432Node")
                End If
            End If
            ' On 32-bit Windows a 64-bit request has the Wow6432Node segment stripped, giving the
            ' plain Software path.
            If LocationHive = BitHives.bit64 And WindowsMode = 32 Then
                If Left(LCase(Pfad), Len("HKLM\Software\Wow6432Node\")) = LCase("HKLM\Software\Wow6432Node\") Then
                    SubPart = Mid(Pfad, 6, 20)
                    If SubPart <> "" Then Pfad = Replace(Pfad, SubPart, "Software")
                End If
            End If
        End If
        Pfad2 = Pfad
        ' The key is requested writable; a Nothing result means no value is written and the
        ' function returns False.
        TmpKey = RegHive(Pfad, "", True)

        If TmpKey Is Nothing Then
            If Pfad2 <> Pfad Then
                TmpKey = RegHive(Pfad2, "", True)
                If TmpKey Is Nothing Then
                Else
                    TmpKey.SetValue(ValueName, value, RegistryValueKind.String)
                    TmpKey.Flush()
                    RegWrite = True
                End If
            End If
        Else
            TmpKey.SetValue(ValueName, value, RegistryValueKind.String)
            TmpKey.Flush()
            RegWrite = True
        End If
        TmpKey.Flush()
        TmpKey.Close()
        TmpKey = Nothing
        Err.Clear()
    End Function

    ''' <summary>
    ''' Same path rewriting as the string overload, so numbers land under the same keys, but the
    ''' value is stored as REG_DWORD.
    ''' </summary>
    Public Function RegWrite(Pfad As String, value As Integer, Optional LocationHive As BitHives = BitHives.Bit32, Optional disableAutoDetect As Boolean = False) As Boolean
        On Error Resume Next
        Dim ValueName As String = "", SubPart As String = "", TmpKey As RegistryKey = Nothing
        Dim WindowsMode As Integer = SelravioFunctions.getWindowsRunningMode()
        Dim Pfad2 As String = ""

        If Right(Pfad, 1) <> "\" Then
            ValueName = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
            If ValueName <> "" Then Pfad = Left(Pfad, Len(Pfad) - Len(ValueName) - 1)
        End If

        If disableAutoDetect = False Then
            If Left(LCase(Pfad), Len("HKLM\Software\Wow6432Node\Selravio\")) = LCase("HKLM\Software\Wow6432Node\Selravio\") Then
                SubPart = Mid(Pfad, 6, 20)
                If SubPart <> "" Then Pfad = Replace(Pfad, SubPart, "Software")
                LocationHive = BitHives.Bit32
            End If
            If Left(LCase(Pfad), Len("HKLM\Software\Selravio\")) = LCase("HKLM\Software\Selravio\") Then
                LocationHive = BitHives.Bit32
            End If
            If LocationHive = BitHives.Bit32 And WindowsMode = 64 Then

                If Left(LCase(Pfad), Len("HKLM\Software\")) = LCase("HKLM\Software\") And InStr(LCase(Pfad), LCase("\Wow6432Node\")) = 0 Then
                    SubPart = Mid(Pfad, 6, 8)
                    If SubPart <> "" Then Pfad = Replace(Pfad, SubPart, "Software\Wow6432Node")
                End If
            End If
            If LocationHive = BitHives.bit64 And WindowsMode = 32 Then
                If Left(LCase(Pfad), Len("HKLM\Software\Wow6432Node\")) = LCase("HKLM\Software\Wow6432Node\") Then
                    SubPart = Mid(Pfad, 6, 20)
                    If SubPart <> "" Then Pfad = Replace(Pfad, SubPart, "Software")
                End If
            End If
        End If
        Pfad2 = Pfad
        TmpKey = RegHive(Pfad, "", True)

        If TmpKey Is Nothing Then
            If Pfad2 <> Pfad Then
                TmpKey = RegHive(Pfad2, "", True)
                If TmpKey Is Nothing Then
                Else
                    TmpKey.SetValue(ValueName, CStr(value), RegistryValueKind.DWord)
                    TmpKey.Flush()
                    RegWrite = True
                End If
            End If
        Else
            TmpKey.SetValue(ValueName, CLng(value), RegistryValueKind.DWord)
            TmpKey.Flush()
            RegWrite = True
        End If
        TmpKey.Flush()
        TmpKey.Close()
        TmpKey = Nothing
        Err.Clear()
    End Function

    ''' <summary>
    ''' Creates the COM provider by ProgID through late binding on every call and calls
    ''' Called_From_DotNET before encrypting. If creation or that call fails, the error text is
    ''' logged and the result is Nothing. An error raised by Encrypt itself is logged the same way
    ''' and also leaves Nothing.
    ''' </summary>
    Public Function encrypt(ClearText As String, Secret As String) As String
        On Error Resume Next
        Dim mApp As Object = CreateObject("SelravioCredentials.provider")
        mApp.Called_From_DotNET()
        If Err.Number <> 0 Then
            Logge.logge("EncModule: " & Err.Description)
        Else
            encrypt = mApp.Encrypt(ClearText, Secret)
            If Err.Number <> 0 Then Logge.logge("EncModule: " & Err.Description)
        End If
        mApp = Nothing
        Err.Clear()
    End Function

    ''' <summary>
    ''' Mirrors encrypt using the provider's decrypt method, with the same logging and the same
    ''' Nothing result on failure.
    ''' </summary>
    Public Function decrypt(Crypto As String, Secret As String) As String
        On Error Resume Next
        Dim mApp As Object = CreateObject("SelravioCredentials.provider")
        mApp.Called_From_DotNET()
        If Err.Number <> 0 Then
            Logge.logge("EncModule: " & Err.Description)
        Else
            decrypt = mApp.decrypt(Crypto, Secret)
            If Err.Number <> 0 Then Logge.logge("EncModule: " & Err.Description)
        End If
        mApp = Nothing
        Err.Clear()
    End Function

    ''' <summary>
    ''' Returns the shared folder path, always ending in a backslash. The first non-empty registry
    ''' value is cached in comdircache. When the setting is empty, the path is built from
    ''' COMMONPROGRAMFILES plus a fixed subfolder and written to the registry, but it is not cached,
    ''' so the next call reads that stored value.
    ''' </summary>
    Public Function get_commondir() As String
        On Error Resume Next
        Dim ddir As String = ""
        Dim mddir As String
        If comdircache = "" Then
            mddir = ""
            mddir = RegRead("HKLM\Software\selravio\pdf\commondir", BitHives.Bit32)
            If mddir <> "" Then
                If Right(mddir, 1) <> "\" Then
                    mddir = mddir & "\"
                End If
                ' A path containing this fixed segment has it replaced, and the result is saved
                ' back so later reads get the replaced form directly.
                If InStr(mddir, "DORLERIO S.A.") > 0 Then
                    mddir = Replace(mddir, "DORLERIO S.A.", "selravio")
                    RegWrite("HKLM\Software\selravio\pdf\commondir", mddir)
                End If
                ddir = mddir
                comdircache = mddir
            End If
        Else
            ddir = comdircache
        End If
        If ddir = "" Then
            mddir = Environ("COMMONPROGRAMFILES")
            ' An empty COMMONPROGRAMFILES leaves ddir empty, and the empty string is returned.
            If mddir <> "" Then
                If Right(mddir, 1) <> "\" Then
                    mddir = mddir & "\"
                End If
                mddir &= "Selravio\"
                RegWrite("HKLM\Software\selravio\pdf\commondir", mddir)
                ddir = mddir
            End If
        End If
        Err.Clear()

        Return ddir
    End Function

    ''' <summary>
    ''' Chooses a language code in priority order: the HKCU setting, the HKLM setting, a mapping of
    ''' the user's language ID, then a guess from the install path. Stored values are read as
    ''' numbers and turned into hex text, so a stored 1040 becomes "410" and is returned as
    ''' &amp;H410 = 1040. The chosen code is cached as hex text.
    ''' </summary>
    Public Function get_language() As Long
        On Error Resume Next
        'nur als Backup
        Dim sprache As String, ui As String

        If get_language_cache = "" Then
            Err.Clear()
            ' A missing or non-numeric value makes CLng raise, and the error check turns that into
            ' an empty code so the next source is tried. A stored 0 gives "0", which counts as
            ' found.
            sprache = Hex(CLng(RegRead("HKCU\SOFTWARE\Selravio\pdf\language", BitHives.Bit32)))
            If Err.Number <> 0 Then sprache = ""
            If sprache = "" Then
                Err.Clear()
                sprache = Hex(CLng(RegRead("HKLM\SOFTWARE\Selravio\pdf\language", BitHives.Bit32)))
                If Err.Number <> 0 Then sprache = ""
            End If
            Err.Clear()

            If sprache = "" Then

                'kein speziflilager Selravio benutzter Sprachcode hat greifen
                ui = Hex(get_languageID())

                ' ui is the hex text of the user's language ID with no leading zeros; for example
                ' 0x409 gives "409", which maps to "1". Each match overwrites sprache, so the last
                ' matching test wins, and IDs not listed leave sprache empty.
                If LCase(ui) = "0c07" Then sprache = "0"
                If LCase(ui) = "c07" Then sprache = "0" 'Österreich
                If LCase(ui) = "0407" Then sprache = "0" 'deutsch (Standard)
                If LCase(ui) = "407" Then sprache = "0"
                If LCase(ui) = "1407" Then sprache = "0"
                If LCase(ui) = "1007" Then sprache = "0"
                If LCase(ui) = "0807" Then sprache = "0" 'schweiz deutsch
                If LCase(ui) = "807" Then sprache = "0"
                If LCase(ui) = "082e" Then sprache = "0"
                If LCase(ui) = "82e" Then sprache = "0"
                If LCase(ui) = "042e" Then sprache = "0"
                If LCase(ui) = "42e" Then sprache = "0"
                'italienisch
                If LCase(ui) = "0410" Then sprache = "410"
                If LCase(ui) = "410" Then sprache = "410"
                If LCase(ui) = "0810" Then sprache = "410"
                If LCase(ui) = "810" Then sprache = "410"
                If LCase(ui) = "3" Then sprache = "410"
                'portugiesisch
                If LCase(ui) = "0416" Then sprache = "2"
                If LCase(ui) = "416" Then sprache = "2"
                If LCase(ui) = "0816" Then sprache = "2"
                If LCase(ui) = "816" Then sprache = "2"
                'englisch
                If LCase(ui) = "0409" Then sprache = "1"
                If LCase(ui) = "409" Then sprache = "1"
                If LCase(ui) = "0809" Then sprache = "1"
                If LCase(ui) = "809" Then sprache = "1"
                If LCase(ui) = "0c09" Then sprache = "1"
                If LCase(ui) = "2809" Then sprache = "1"
                If LCase(ui) = "1009" Then sprache = "1"
                If LCase(ui) = "2409" Then sprache = "1"
                If LCase(ui) = "3c09" Then sprache = "1"
                If LCase(ui) = "4009" Then sprache = "1"
                If LCase(ui) = "3809" Then sprache = "1"
                If LCase(ui) = "1809" Then sprache = "1"
                If LCase(ui) = "2009" Then sprache = "1"
                If LCase(ui) = "4409" Then sprache = "1"
                If LCase(ui) = "1409" Then sprache = "1"
                If LCase(ui) = "3409" Then sprache = "1"
                If LCase(ui) = "4809" Then sprache = "1"
                If LCase(ui) = "1c09" Then sprache = "1"
                If LCase(ui) = "2c09" Then sprache = "1"
                If LCase(ui) = "3009" Then sprache = "1"
                If LCase(ui) = "c09" Then sprache = "1"
                If LCase(ui) = "813" Then sprache = "413"
                If LCase(ui) = "0813" Then sprache = "413"
                If LCase(ui) = "413" Then sprache = "413"
                ' Path fallback: the folder-name text found in the application path picks the
                ' code, and any unrecognised path defaults to "1".
                If sprache = "" Then
                    If InStr(LCase(GetAppPath()), "\programme\") > 0 Then
                        sprache = "0"
                    ElseIf InStr(LCase(GetAppPath()), "\program files\") > 0 Then
                        sprache = "1"
                    ElseIf InStr(LCase(GetAppPath()), "\programmi\") > 0 Then
                        sprache = "410"
                    Else
                        sprache = "1"
                    End If
                End If
                ' The derived code is saved as a DWORD in both hives, so the next process stops at
                ' the first registry read; "410" is written as 1040.
                RegWrite("HKCU\SOFTWARE\Selravio\pdf\language", CInt(Val("&H" & sprache)))
                RegWrite("HKLM\SOFTWARE\Selravio\pdf\language", CInt(Val("&H" & sprache)))
            End If
            Err.Clear()
            get_language = CLng(Val("&H" & sprache))
            get_language_cache = sprache
        Else
            ' Once the cache is set, no registry or locale lookups happen for the rest of the
            ' process.
            get_language = CLng(Val("&H" & get_language_cache))
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Calls GetUserDefaultLangID only on the first call and caches the result as decimal text;
    ''' later calls parse the cache with CLng.
    ''' </summary>
    Public Function get_languageID() As Long
        On Error Resume Next
        Dim userloc As Integer
        If get_languageID_cache = "" Then
            userloc = GetUserDefaultLangID()
            get_languageID = userloc
            get_languageID_cache = CStr(userloc)

        Else
            get_languageID = CLng(get_languageID_cache)
        End If

        Err.Clear()
    End Function


End Module
