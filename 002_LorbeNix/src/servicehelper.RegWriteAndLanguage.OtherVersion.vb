' Writes string and DWORD values to the registry, wraps a late-bound COM object for encryption and
' decryption, and works out the shared common directory and the UI language code. Both RegWrite
' overloads split a "hive\key\name" path into a key and a value name. They rewrite the key for the
' 32-bit or 64-bit Wow6432Node view, open it through RegHive and write the value. get_commondir
' and get_language read settings through RegRead and, when nothing usable is stored, derive a
' default and persist it with RegWrite. Results are kept in module-level caches, so later calls
' skip registry and API lookups, and every routine runs under On Error Resume Next, so failures
' show up only as empty, Nothing or False results.
Partial Module servicehelper

#Region "reg & crypto"

    Public Function RegWrite(ByVal Pfad As String, ByVal value As String, Optional ByVal LocationHive As BitHives = BitHives.Bit32, Optional ByVal disableAutoDetect As Boolean = False) As Boolean
        ' A failed open or write is swallowed here, so RegWrite stays False unless one of the
        ' SetValue branches sets it True.
        On Error Resume Next
        Dim Wert As String = ""
        Dim comparehelper As String = ""
        Dim RegEdit As Microsoft.Win32.RegistryKey = Nothing
        Dim checkos As Integer = Selravio.Library.SelravioFunctions.getWindowsRunningMode()
        Dim orgpath As String = ""

        ' Example: "HKLM\Software\Selravio\pdf\commondir" gives value name "commondir" and key
        ' "HKLM\Software\Selravio\pdf". A trailing backslash leaves the name empty, which targets
        ' the key's default value.
        If Right(Pfad, 1) <> "\" Then
            Wert = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
            If Wert <> "" Then
                Pfad = Left(Pfad, Len(Pfad) - Len(Wert) - 1)
            End If
        End If

        ' Passing disableAutoDetect = True skips all rewriting and uses Pfad exactly as given,
        ' ignoring LocationHive.
        If disableAutoDetect = False Then
            ' A path already under Wow6432Node\Selravio is first reduced to Software\Selravio. It is
            ' then treated as 32-bit, so the block below re-adds Wow6432Node only on a 64-bit
            ' system.
            If Left(LCase(Pfad), Len("HKLM\Software\Wow6432Node\Selravio\")) = LCase("HKLM\Software\Wow6432Node\Selravio\") Then
                ' "HKLM\" is five characters, so Mid from position 6 for 20 characters picks up
                ' "Software\Wow6432Node" in the caller's own casing, which Replace then matches
                ' exactly; Replace changes every occurrence of that text in the path.
                comparehelper = Mid(Pfad, 6, 20)
                If comparehelper <> "" Then
                    Pfad = Replace(Pfad, comparehelper, "Software")
                End If
                LocationHive = BitHives.Bit32
            End If
            ' Selravio keys are always routed to the 32-bit view, overriding the caller's
            ' LocationHive.
            If Left(LCase(Pfad), Len("HKLM\Software\Selravio\")) = LCase("HKLM\Software\Selravio\") Then
                LocationHive = BitHives.Bit32
            End If
            ' Example on a 64-bit system: "HKLM\Software\Foo" with Bit32 becomes
            ' "HKLM\Software\Wow6432Node\Foo", because Mid(Pfad, 6, 8) takes the eight-character
            ' "Software" segment; paths outside HKLM\Software, or already containing Wow6432Node,
            ' are left alone.
            If LocationHive = BitHives.Bit32 And checkos = 64 Then
                If Left(LCase(Pfad), Len("HKLM\Software\")) = LCase("HKLM\Software\") And InStr(LCase(Pfad), LCase("\Wow6432Node\")) = 0 Then
                    comparehelper = Mid(Pfad, 6, 8)
                    If comparehelper <> "" Then
                        Pfad = Replace(Pfad, comparehelper, "Software\Wow6432Node")
                    End If
                End If
            End If
            ' Reverse case: a 64-bit request on a 32-bit system turns
            ' "HKLM\Software\Wow6432Node\Foo" back into "HKLM\Software\Foo".
            If LocationHive = BitHives.bit64 And checkos = 32 Then
                If Left(LCase(Pfad), Len("HKLM\Software\Wow6432Node\")) = LCase("HKLM\Software\Wow6432Node\") Then
                    comparehelper = Mid(Pfad, 6, 20)
                    If comparehelper <> "" Then
                        Pfad = Replace(Pfad, comparehelper, "Software")
                    End If
                End If
            End If
        End If
        ' orgpath is the rewritten path taken before RegHive is called; the second RegHive attempt
        ' below runs only when Pfad no longer equals this copy after the first call.
        orgpath = Pfad
        ' The third argument True asks RegHive for a writable key; a Nothing result means the key
        ' could not be opened.
        RegEdit = RegHive(Pfad, "", True)
        If RegEdit Is Nothing Then
            If orgpath <> Pfad Then
                RegEdit = RegHive(orgpath, "", True)
                If RegEdit Is Nothing Then
                Else
                    RegEdit.SetValue(Wert, value, Microsoft.Win32.RegistryValueKind.String)
                    RegEdit.Flush()
                    RegWrite = True
                End If
            End If
        Else
            RegEdit.SetValue(Wert, value, Microsoft.Win32.RegistryValueKind.String)
            RegEdit.Flush()
            RegWrite = True
        End If
        ' Flush and Close run on every path, including after a failed open, where On Error Resume
        ' Next absorbs the resulting error.
        RegEdit.Flush()
        RegEdit.Close()
        RegEdit = Nothing
        Err.Clear()
    End Function

    ''' <summary>
    ''' Same path splitting and view rewriting as the string overload; only the stored value kind
    ''' differs, being a DWORD here.
    ''' </summary>
    Public Function RegWrite(ByVal Pfad As String, ByVal value As Integer, Optional ByVal LocationHive As BitHives = BitHives.Bit32, Optional ByVal disableAutoDetect As Boolean = False) As Boolean
        On Error Resume Next
        Dim Wert As String = ""
        Dim comparehelper As String = ""
        Dim RegEdit As Microsoft.Win32.RegistryKey = Nothing
        Dim checkos As Integer = Selravio.Library.SelravioFunctions.getWindowsRunningMode()
        Dim orgpath As String = ""

        If Right(Pfad, 1) <> "\" Then
            Wert = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
            If Wert <> "" Then
                Pfad = Left(Pfad, Len(Pfad) - Len(Wert) - 1)
            End If
        End If

        If disableAutoDetect = False Then
            If Left(LCase(Pfad), Len("HKLM\Software\Wow6432Node\Selravio\")) = LCase("HKLM\Software\Wow6432Node\Selravio\") Then
                comparehelper = Mid(Pfad, 6, 20)
                If comparehelper <> "" Then
                    Pfad = Replace(Pfad, comparehelper, "Software")
                End If
                LocationHive = BitHives.Bit32
            End If
            If Left(LCase(Pfad), Len("HKLM\Software\Selravio\")) = LCase("HKLM\Software\Selravio\") Then
                LocationHive = BitHives.Bit32
            End If
            If LocationHive = BitHives.Bit32 And checkos = 64 Then
                If Left(LCase(Pfad), Len("HKLM\Software\")) = LCase("HKLM\Software\") And InStr(LCase(Pfad), LCase("\Wow6432Node\")) = 0 Then
                    comparehelper = Mid(Pfad, 6, 8)
                    If comparehelper <> "" Then
                        Pfad = Replace(Pfad, comparehelper, "Software\Wow6432Node")
                    End If
                End If
            End If
            If LocationHive = BitHives.bit64 And checkos = 32 Then
                If Left(LCase(Pfad), Len("HKLM\Software\Wow6432Node\")) = LCase("HKLM\Software\Wow6432Node\") Then
                    comparehelper = Mid(Pfad, 6, 20)
                    If comparehelper <> "" Then
                        Pfad = Replace(Pfad, comparehelper, "Software")
                    End If
                End If
            End If
        End If

        orgpath = Pfad
        RegEdit = RegHive(Pfad, "", True)
        If RegEdit Is Nothing Then
            If orgpath <> Pfad Then
                RegEdit = RegHive(orgpath, "", True)
                If RegEdit Is Nothing Then
                Else
                    RegEdit.SetValue(Wert, CStr(value), Microsoft.Win32.RegistryValueKind.DWord)
                    RegEdit.Flush()
                    RegWrite = True
                End If
            End If
        Else
            RegEdit.SetValue(Wert, CLng(value), Microsoft.Win32.RegistryValueKind.DWord)
            RegEdit.Flush()
            RegWrite = True
        End If
        RegEdit.Flush()
        RegEdit.Close()
        RegEdit = Nothing
        Err.Clear()
    End Function

    ''' <summary>
    ''' Encryption goes through a late-bound COM object. If creation, Called_From_DotNET or Encrypt
    ''' fails, the error is logged and Nothing is returned.
    ''' </summary>
    Public Function encrypt(ByVal ClearText As String, ByVal Secret As String) As String
        On Error Resume Next

        Dim oEndecryMod As Object
        oEndecryMod = CreateObject("SelravioCredentials.provider")
        oEndecryMod.Called_From_DotNET()
        ' Err.Number reflects a failure in either CreateObject or Called_From_DotNET, because
        ' Resume Next lets execution reach this check after both calls.
        If Err.Number Then
            Logge.logge("EncModule: " & Err.Description)
        Else
            encrypt = oEndecryMod.Encrypt(ClearText, Secret)
            If Err.Number Then Logge.logge("EncModule: " & Err.Description)
        End If

        oEndecryMod = Nothing
        Err.Clear()
    End Function


    ''' <summary>
    ''' Mirrors encrypt with the same COM object: any failure in creation, Called_From_DotNET or
    ''' decrypt is logged and the result stays Nothing.
    ''' </summary>
    Public Function decrypt(ByVal Crypto As String, ByVal Secret As String) As String
        On Error Resume Next
        Dim oEndecryMod As Object
        oEndecryMod = CreateObject("SelravioCredentials.provider")
        oEndecryMod.Called_From_DotNET()
        If Err.Number Then
            Logge.logge("EncModule: " & Err.Description)
        Else
            decrypt = oEndecryMod.decrypt(Crypto, Secret)
            If Err.Number Then Logge.logge("EncModule: " & Err.Description)
        End If

        oEndecryMod = Nothing
        Err.Clear()
    End Function
#End Region


#Region "language"

    ''' <summary>
    ''' Returns the common directory with a trailing backslash, taken from the cache, the registry
    ''' or a COMMONPROGRAMFILES default, in that order.
    ''' </summary>
    Public Function get_commondir() As String
        On Error Resume Next
        Dim tmpval As String = ""
        ' comdircache is filled only from a non-empty registry value; the environment fallback
        ' below is written to the registry instead, so the next call finds it there and caches it.
        If comdircache = "" Then
            Dim l As String = ""
            l = RegRead("HKLM\Software\selravio\pdf\commondir", BitHives.Bit32)

            If l <> "" Then
                ' Normalising the trailing backslash lets callers append file names directly, e.g.
                ' "C:\X" becomes "C:\X\".
                If Right(l, 1) <> "\" Then l &= "\"
                ' The old folder name is rewritten to selravio, and the corrected path is written
                ' back so later reads get it directly.
                If InStr(l, "DORLERIO S.A.") > 0 Then
                    l = Replace(l, "DORLERIO S.A.", "selravio")
                    RegWrite("HKLM\Software\selravio\pdf\commondir", l, BitHives.Bit32, False)
                End If

                tmpval = l
                comdircache = l
            End If
        Else
            tmpval = comdircache
        End If


        ' Reached when the cache is empty and the registry holds nothing; e.g. "C:\Program
        ' Files\Common Files" becomes "C:\Program Files\Common Files\" plus the vendor subfolder.
        If tmpval = "" Then
            Dim l As String = ""
            l = Environ("COMMONPROGRAMFILES")

            If l <> "" Then
                If Right(l, 1) <> "\" Then l &= "\"
                l &= "Selravio\"
                RegWrite("HKLM\Software\selravio\pdf\commondir", l, BitHives.Bit32, False)
                tmpval = l
            End If
        End If


        ' If the environment variable is also empty, the result is an empty string.
        get_commondir = tmpval
        Err.Clear()
    End Function


    ''' <summary>
    ''' Returns a numeric language code whose hex spelling is kept as text; the mapping yields 0, 1,
    ''' 2, &amp;H410 (1040) or &amp;H413 (1043), while a stored value is returned as found. Lookup
    ''' order is cache, HKCU, HKLM, the user's default language ID, then the install path.
    ''' </summary>
    Public Function get_language() As Long
        On Error Resume Next
        Dim tmp As String
        Dim tmp2 As String
        If get_language_cache = "" Then
            Err.Clear()
            ' CLng raises on an empty or non-numeric read, which the next check turns into an
            ' empty tmp; a stored 1040 becomes the hex string "410".
            tmp = Hex(CLng(RegRead("HKCU\SOFTWARE\Selravio\pdf\language", BitHives.Bit32)))
            If Err.Number Then tmp = ""
            If tmp = "" Then
                Err.Clear()
                tmp = Hex(CLng(RegRead("HKLM\SOFTWARE\Selravio\pdf\language", BitHives.Bit32)))
                If Err.Number Then tmp = ""
            End If
            Err.Clear()

            ' Hex output is upper case without leading zeros, so a LANGID of &H0407 gives "407",
            ' and LCase lets "C07" match "c07". Every If runs, but the keys are distinct, so at
            ' most one assigns tmp.
            If tmp = "" Then
                tmp2 = Hex(get_languageID)
                If LCase(tmp2) = "0c07" Then tmp = "0" 'Österr. Deutsch ermittelt
                If LCase(tmp2) = "c07" Then tmp = "0" 'Österr. Deutsch getestet
                If LCase(tmp2) = "0407" Then tmp = "0" 'Dt Deutsch ermittelt
                If LCase(tmp2) = "407" Then tmp = "0" 'Dt Deutsch getestet
                If LCase(tmp2) = "1407" Then tmp = "0" 'Deutsch Liechtenstein
                If LCase(tmp2) = "1007" Then tmp = "0" 'Deutsch Luxemburg
                If LCase(tmp2) = "0807" Then tmp = "0" 'Deutsch Schweiz
                If LCase(tmp2) = "807" Then tmp = "0" 'Schweiz
                If LCase(tmp2) = "082e" Then tmp = "0" 'Nieder Sorbisch
                If LCase(tmp2) = "82e" Then tmp = "0" 'Sorbisch
                If LCase(tmp2) = "042e" Then tmp = "0" 'Ober Sorbisch
                If LCase(tmp2) = "42e" Then tmp = "0" 'Sorbisch

                If LCase(tmp2) = "0410" Then tmp = "410" 'italienisch
                If LCase(tmp2) = "410" Then tmp = "410" 'italienisch x64
                If LCase(tmp2) = "0810" Then tmp = "410"
                If LCase(tmp2) = "810" Then tmp = "410" 'Schweiz x64
                If LCase(tmp2) = "3" Then tmp = "410" 'Schweiz x86 wow6432fehler

                If LCase(tmp2) = "0416" Then tmp = "2"   'brazil
                If LCase(tmp2) = "416" Then tmp = "2"   'brazil x64
                If LCase(tmp2) = "0816" Then tmp = "2" 'Port
                If LCase(tmp2) = "816" Then tmp = "2" 'Port x64

                If LCase(tmp2) = "0409" Then tmp = "1"   'US-English
                If LCase(tmp2) = "409" Then tmp = "1"    'US-English x64
                If LCase(tmp2) = "0809" Then tmp = "1"   'GB-English
                If LCase(tmp2) = "809" Then tmp = "1"    'GB-English x64
                If LCase(tmp2) = "0c09" Then tmp = "1"   'Ausstral. Englisch ermittelt
                If LCase(tmp2) = "2809" Then tmp = "1"   'Belize
                If LCase(tmp2) = "1009" Then tmp = "1"   'Kanada
                If LCase(tmp2) = "2409" Then tmp = "1"   'Karibik
                If LCase(tmp2) = "3c09" Then tmp = "1"
                If LCase(tmp2) = "4009" Then tmp = "1"   'India
                If LCase(tmp2) = "3809" Then tmp = "1"
                If LCase(tmp2) = "1809" Then tmp = "1"

                If LCase(tmp2) = "2009" Then tmp = "1"
                If LCase(tmp2) = "4409" Then tmp = "1"
                If LCase(tmp2) = "1409" Then tmp = "1"   'New Sealand
                If LCase(tmp2) = "3409" Then tmp = "1"
                If LCase(tmp2) = "4809" Then tmp = "1"
                If LCase(tmp2) = "1c09" Then tmp = "1"   'Süd Afrika
                If LCase(tmp2) = "2c09" Then tmp = "1"   'Trinidad
                If LCase(tmp2) = "3009" Then tmp = "1"   'Zimbabwe

                If LCase(tmp2) = "c09" Then tmp = "1"   'EN-Australia x64
                If LCase(tmp2) = "813" Then tmp = "413"  'NL-Belgium x64
                If LCase(tmp2) = "0813" Then tmp = "413"  'NL-Belgium
                If LCase(tmp2) = "413" Then tmp = "413"  'NL-Netherlands

                ' When no listed LANGID matched, the install folder name decides: \programme\
                ' gives 0, \program files\ gives 1, \programmi\ gives 410, and anything else falls
                ' back to 1.
                If tmp = "" Then
                    If InStr(LCase(GetAppPath()), "\programme\") > 0 Then tmp = "0" : GoTo exit_language
                    If InStr(LCase(GetAppPath()), "\program files\") > 0 Then tmp = "1" : GoTo exit_language
                    If InStr(LCase(GetAppPath()), "\programmi\") > 0 Then tmp = "410" : GoTo exit_language
                    tmp = "1"
                End If
exit_language:
                ' Only newly derived codes are persisted, to both HKCU and HKLM; Val("&H410")
                ' gives 1040, which RegWrite stores as a DWORD, and a later read turns it back
                ' into "410".
                RegWrite("HKCU\SOFTWARE\Selravio\pdf\language", CInt(Val("&H" & tmp)), BitHives.Bit32, False)
                RegWrite("HKLM\SOFTWARE\Selravio\pdf\language", CInt(Val("&H" & tmp)), BitHives.Bit32, False)
            End If

            Err.Clear()
            get_language = Val("&H" & tmp)
            ' The cache holds the hex string rather than the number, so every later call re-parses
            ' it with Val.
            get_language_cache = tmp
        Else
            get_language = Val("&H" & get_language_cache)
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Calls GetUserDefaultLangID once and caches the result as a string, converting it back with
    ''' CLng on later calls; e.g. &amp;H0407 is stored as "1031" and returned as 1031.
    ''' </summary>
    Public Function get_languageID() As Long
        On Error Resume Next
        Dim tmp As Integer
        Dim tmpc As Long
        If get_languageID_cache = "" Then
            tmp = GetUserDefaultLangID()
            tmpc = tmp
            get_languageID_cache = tmp
        Else
            tmpc = CLng(get_languageID_cache)
        End If

        Err.Clear()
        get_languageID = tmpc
    End Function

#End Region

End Module
