Imports Microsoft.Win32
Imports System.IO
Imports Selravio.Library

Partial Module servicehelper

    ''' <summary>
    ''' Deletes the RKK subkey under CSP in both registry views, but only during a full uninstall,
    ''' when HH and SmartLogin both read "1" in the 32-bit view and neither PDFSuite nor
    ''' CardConnector reads "1"; the service is stopped before anything is deleted.
    ''' </summary>
    Public Sub RemoveSelravioRegistry()
        ' Under Resume Next a failing statement is skipped and only Err.Number records it, so the
        ' Err.Clear and Err.Number pairs below decide which steps count as having run.
        On Error Resume Next
        Dim hive As RegistryKey = Nothing
        If UninstallAll Then
            Dim Success As String = Trim(RegRead("HKLM\Software\Selravio\CSP\HH", BitHives.Bit32))
            Dim SmartLogin As String = Trim(RegRead("HKLM\Software\Selravio\CSP\SmartLogin", BitHives.Bit32))
            If Trim(Success) = "1" And Trim(SmartLogin) = "1" Then
                Dim CardConnector As String = Trim(RegRead("HKLM\Software\Selravio\CSP\CardConnector", BitHives.Bit32))
                Dim LPDF As String = Trim(RegRead("HKLM\Software\Selravio\PDF\PDFSuite", BitHives.Bit32))
                If Not Trim(LPDF) = "1" And Not Trim(CardConnector) = "1" Then
                    servicehelper.StopService()
                    ' Cleared so that an error left by StopService does not block the delete check
                    ' that follows.
                    Err.Clear()
                    hive = servicehelper.RegHive("Software\Selravio\CSP", "HKLM", True)
                    If hive IsNot Nothing Then
                        ' The delete runs only when RegHive returned a key without raising; if
                        ' DeleteSubKeyTree itself fails, Flush and Close still run.
                        If Err.Number = 0 Then
                            hive.DeleteSubKeyTree("RKK")
                            hive.Flush()
                            hive.Close()
                        End If
                    End If
                    hive = Nothing
                    Err.Clear()
                    ' Repeats the delete for the 32-bit redirected view, so both copies of the
                    ' subkey are handled on 64-bit systems.
                    hive = servicehelper.RegHive("Software\Wow6432Node\Selravio\CSP", "HKLM", True)
                    If hive IsNot Nothing Then
                        If Err.Number = 0 Then
                            hive.DeleteSubKeyTree("RKK")
                            hive.Flush()
                            hive.Close()
                        End If
                    End If
                    hive = Nothing
                    Err.Clear()
                End If
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' StartServicesLock is set before the COM call, so StartScardServices is attempted at most
    ''' once for the life of the module, even when that attempt fails.
    ''' </summary>
    Public Sub StartServices()
        On Error Resume Next
        If StartServicesLock <> "true" Then
            StartServicesLock = "true"
            Dim handler As Object
            ' Unlike the other provider members here, no Called_From_DotNET call is made before
            ' use.
            handler = CreateObject("SelravioCredentials.provider")
            handler.StartScardServices()
            handler = Nothing
        End If
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Returns the provider's login domain, or its Windows domain when the first is empty; if the
    ''' object cannot be created or the property raises, REstring keeps "" and the property returns
    ''' "".
    ''' </summary>
    Public ReadOnly Property StandardLoginDomain() As String
        Get

            On Error Resume Next
            Dim REstring As String = ""
            Dim handler As Object = Nothing
            handler = CreateObject("SelravioCredentials.Provider")
            handler.Called_From_DotNET()
            REstring = handler.StandardLoginDomain
            If REstring = "" Then
                REstring = handler.StandardWindowsDomain
            End If
            handler = Nothing
            Logge.logge("StandardLoginDomain: " & REstring)
            StandardLoginDomain = Trim(REstring)
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Returns False on any failure; an empty Domain is filled from StandardLoginDomain, which
    ''' creates and releases its own provider object first.
    ''' </summary>
    Public Function ValidateUser(ByVal Password As String, ByVal UserName As String, Optional ByVal Domain As String = "") As Boolean
        On Error Resume Next
        Dim REstring As Boolean = False
        Dim handler As Object = Nothing
        If Domain = "" Then Domain = StandardLoginDomain
        ' Cleared so that the check below covers only object creation and Called_From_DotNET, not
        ' errors from the domain lookup.
        Err.Clear()
        handler = CreateObject("SelravioCredentials.Provider")
        handler.Called_From_DotNET()
        If Err.Number = 0 Then
            REstring = handler.ValidateUser(Password, UserName, Domain)
            ' A raised error skips the assignment; REstring is reset to False to make that result
            ' explicit.
            If Err.Number <> 0 Then
                REstring = False
            End If
        Else
            REstring = False
        End If
        handler = Nothing
        ValidateUser = REstring
        Err.Clear()
    End Function
    ''' <summary>
    ''' Follows the ValidateUser pattern; if MustChangePassword raises, the assignment is skipped
    ''' and REstring keeps False.
    ''' </summary>
    Public Function MustChangePassword(ByVal UserName As String, Optional ByVal Domain As String = "") As Boolean
        On Error Resume Next
        Dim handler As Object = Nothing
        Dim REstring As Boolean = False
        If Domain = "" Then Domain = StandardLoginDomain
        Err.Clear()
        handler = CreateObject("SelravioCredentials.Provider")
        handler.Called_From_DotNET()
        If Err.Number = 0 Then
            REstring = handler.MustChangePassword(UserName, Domain)
        Else
            REstring = False
        End If
        handler = Nothing
        Err.Clear()
        MustChangePassword = REstring
    End Function

    ''' <summary>
    ''' Returns the provider's reader number, or -1 when the provider is unreachable or the property
    ''' raises; FirstI2CCardID accepts only 0 to 9.
    ''' </summary>
    Public ReadOnly Property CardReaderWithI2c() As Integer
        Get
            On Error Resume Next
            Dim handler As Object = Nothing
            Dim REstring As Integer = -1
            Err.Clear()
            handler = CreateObject("SelravioCredentials.Provider")
            handler.Called_From_DotNET()
            If Err.Number = 0 Then
                REstring = handler.CardReaderWithI2c
                If Err.Number <> 0 Then
                    REstring = -1
                End If
            End If
            handler = Nothing
            Err.Clear()
            CardReaderWithI2c = REstring
        End Get
    End Property

    ''' <summary>
    ''' Copies each of five template language files to a user copy only when that copy is missing,
    ''' so existing user files are never overwritten. The lock is set before copying, so the routine
    ''' runs once per module lifetime and failed copies are not retried; an empty SelravioPath skips
    ''' everything.
    ''' </summary>
    Public Sub FixLanguage()
        On Error Resume Next
        Dim APath As String = SelravioPath
        If APath <> "" And Not FixLanguageLock Then
            FixLanguageLock = True

            ' Ensures a trailing backslash, so "C:\App" becomes "C:\App\" before file names are
            ' appended.
            If Right(APath, 1) <> "\" Then APath = APath & "\"
            Err.Clear()
            If Not File.Exists(APath & "UserLanguage_407.ini") Then
                If File.Exists(APath & "template\Language_407.ini") Then
                    ' File.Copy without an overwrite flag throws when the target exists; the outer
                    ' File.Exists check keeps that case from arising.
                    If Err.Number = 0 Then
                        File.Copy(APath & "template\Language_407.ini", APath & "UserLanguage_407.ini")
                    End If
                End If
            End If
            Err.Clear()
            If Not File.Exists(APath & "UserLanguage_409.ini") Then
                If File.Exists(APath & "template\Language_409.ini") Then
                    If Err.Number = 0 Then
                        File.Copy(APath & "template\Language_409.ini", APath & "UserLanguage_409.ini")
                    End If
                End If
            End If
            Err.Clear()
            If Not File.Exists(APath & "UserLanguage_410.ini") Then
                If File.Exists(APath & "template\Language_410.ini") Then
                    If Err.Number = 0 Then
                        File.Copy(APath & "template\Language_410.ini", APath & "UserLanguage_410.ini")
                    End If
                End If
            End If
            Err.Clear()
            If Not File.Exists(APath & "UserLanguage_413.ini") Then
                If File.Exists(APath & "template\Language_413.ini") Then
                    If Err.Number = 0 Then
                        File.Copy(APath & "template\Language_413.ini", APath & "UserLanguage_413.ini")
                    End If
                End If
            End If
            Err.Clear()
            If Not File.Exists(APath & "UserLanguage_416.ini") Then
                If File.Exists(APath & "template\Language_416.ini") Then
                    If Err.Number = 0 Then
                        File.Copy(APath & "template\Language_416.ini", APath & "UserLanguage_416.ini")
                    End If
                End If
            End If

        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Deletes the Winlogon GinaDLL value, either at once during a full uninstall or after a
    ''' deferral count. Otherwise the RemoveGINA registry value must be non-empty and holds the
    ''' allowed deferrals N; each call raises the counter in c:\RemoveGINA.txt, and removal happens
    ''' when the counter exceeds N.
    ''' </summary>
    Public Sub RemoveGINA()
        On Error Resume Next
        Dim hive As RegistryKey = Nothing
        Dim everythingfine As Boolean = False
        Dim LastSuccess As Boolean = True
        Dim ginaDLL As String = Trim(RegRead("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\GinaDLL", BitHives.AutoHive))
        Dim envDeferRemoveGina As String = Trim(RegRead("HKLM\Software\Selravio\CSP\RemoveGINA", BitHives.Bit32))
        Dim MaxDefer As Integer = 0
        Dim CounterDefer As Integer = 0
        Logge.logge("Entering RemoveGINA")
        ' Outside a full uninstall, an empty RemoveGINA value means nothing is done at all.
        If envDeferRemoveGina <> "" Or UninstallAll Then
            Logge.logge("RemoveGINA: " & envDeferRemoveGina)
            ' The first non-empty value wins, searched in this order: automatic view, 32-bit view,
            ' 64-bit view, then the Wow6432Node path in both views.
            If ginaDLL = "" Then
                ginaDLL = Trim(RegRead("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\GinaDLL", BitHives.Bit32))
            End If
            If ginaDLL = "" Then
                ginaDLL = Trim(RegRead("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\GinaDLL", BitHives.bit64))
            End If
            If ginaDLL = "" Then
                ginaDLL = Trim(RegRead("HKLM\SOFTWARE\\Wow6432Node\Microsoft\Windows NT\CurrentVersion\Winlogon\GinaDLL", BitHives.Bit32))
            End If
            If ginaDLL = "" Then
                ginaDLL = Trim(RegRead("HKLM\SOFTWARE\\Wow6432Node\Microsoft\Windows NT\CurrentVersion\Winlogon\GinaDLL", BitHives.bit64))
            End If
            ' A full uninstall proceeds with deletion even when no GinaDLL entry was found.
            If ginaDLL <> "" Or UninstallAll Then
                Logge.logge("Found Gina Entry")
                If envDeferRemoveGina <> "" And Not UninstallAll Then
                    Err.Clear()
                    ' A non-numeric value raises in CInt and falls back to 0, and with 0 the value
                    ' is removed on the first counting call.
                    MaxDefer = CInt(envDeferRemoveGina)
                    If Err.Number <> 0 Then MaxDefer = 0
                End If
                Err.Clear()
                If MaxDefer > 0 Then
                    'We have at least one Defer
                    LastSuccess = True
                End If
                If LastSuccess And Not UninstallAll Then
                    If Not File.Exists("c:\RemoveGINA.txt") Then
                        ' The file is seeded with 0, so the read below always finds a counter the
                        ' first time.
                        If Not UninstallAll Then inihandler.WriteValue("GINA", "Counter", "0", "c:\RemoveGINA.txt")
                    End If
                    Err.Clear()
                    If File.Exists("c:\RemoveGINA.txt") Then
                        If Err.Number = 0 Then
                            CounterDefer = CInt(inihandler.ReadValue("GINA", "Counter", "0", "c:\RemoveGINA.txt", 1024))
                            ' A missing or non-numeric counter falls back to 0 before it is
                            ' incremented.
                            If Err.Number <> 0 Then CounterDefer = 0
                            Logge.logge("RemoveGINA Counter is: " & CounterDefer)
                            Err.Clear()
                            CounterDefer = CounterDefer + 1
                            inihandler.WriteValue("GINA", "Counter", CStr(CounterDefer), "c:\RemoveGINA.txt")
                        End If
                    End If
                End If
                ' Example with N = 2: the calls write 1, then 2, then 3; only on the third call is
                ' 3 > 2, so removal happens then.
                If CounterDefer > MaxDefer And Not UninstallAll Then
                    'remove GinaDLL
                    everythingfine = True
                    If Not UninstallAll Then inihandler.WriteValue("GINA", "Counter", "0", "c:\RemoveGINA.txt")
                End If
                If everythingfine Or UninstallAll Then
                    Logge.logge("Removing Gina")
                    WriteEventLog("Removing Gina DLL", "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)
                    ' Deleting the counter file means a later deferral sequence starts from zero
                    ' again.
                    File.Delete("c:\RemoveGINA.txt")
                    Err.Clear()
                    ' RegistryKey.DeleteValue throws when the value is absent; Resume Next skips
                    ' that error, and Flush and Close still run.
                    hive = RegHive("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "HKLM", True)
                    If hive IsNot Nothing Then
                        hive.DeleteValue("GinaDLL")
                        hive.Flush()
                        hive.Close()
                        hive = Nothing
                    Else
                        Logge.logge("Coult not get: SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon")
                    End If
                    Err.Clear()
                    hive = RegHive("SOFTWARE\Wow6432Node\Microsoft\Windows NT\CurrentVersion\Winlogon", "HKLM", True)
                    If hive IsNot Nothing Then
                        hive.DeleteValue("GinaDLL")
                        hive.Flush()
                        hive.Close()
                        hive = Nothing
                    Else
                        Logge.logge("Coult not get: SOFTWARE\Wow6432Node\Microsoft\Windows NT\CurrentVersion\Winlogon")
                    End If
                End If
            Else
                Logge.logge("No Gina entry found")
            End If
            Logge.logge("Leaving RemoveGINA")
        End If
        Err.Clear()
    End Sub

    Public ReadOnly Property FirstI2CCardID() As String
        Get
            On Error Resume Next
            Dim CardID As String = ""
            Dim unamedom As String = ""
            Dim stack_id As String = ""
            Dim stackid As String = ""
            Dim readerNumber As Integer = CardReaderWithI2c
            If readerNumber > -1 And readerNumber < 10 Then
                Dim handler As Object = CreateObject("SelravioCredentials.Provider")
                handler.Called_From_DotNET()
                CardID = handler.SmartCardNumber(readerNumber)
                If CardID <> "" Then
                    Logge.logge("found in FirstI2CCardID: " & CardID)
                    stackid = CardID
                    unamedom = handler.UserNameAndDomain()
                    ' Names containing "$", "system" or "network" (case-insensitive) are
                    ' discarded, so the user is taken from the active WTS session instead.
                    If InStr(unamedom, "$") > 0 Then unamedom = ""
                    If InStr(LCase(unamedom), "system") > 0 Then unamedom = ""
                    If InStr(LCase(unamedom), "network") > 0 Then unamedom = ""
                    If InStr(LCase(unamedom), "localsystem") > 0 Then unamedom = ""
                    If unamedom = "" Then
                        Dim wtsSession As WtsApi.WtsSession = WtsApi.GetActiveSession()
                        unamedom = wtsSession.UserName
                        If wtsSession.UserDomain <> "" Then unamedom = wtsSession.UserDomain & "\" & unamedom
                        wtsSession = Nothing
                    End If
                    If unamedom <> "" Then
                        ' The cache lets Stack_i2c_ID reuse this name without asking the provider
                        ' again.
                        unamedomCache = unamedom
                    End If
                    'Einfach weil es in 3 Orten wiederholt wird und nicht in einer FCT-Servicehelper.vb,cprovider.cls auf Datei-Zugriff rumgenervt werden soll
                    If unamedom <> "" Then
                        Logge.logge("UNameDom is: " & unamedom)
                        stack_id = Trim(handler.stack("CardID_" & unamedom))
                        ' An existing stack entry is never overwritten, so the first card stored
                        ' for a user is kept.
                        If stack_id = "" And CardID <> "" Then
                            handler.stack("CardID_" & unamedom) = CardID
                        End If
                    End If
                End If
                handler = Nothing
            End If
            Err.Clear()
            FirstI2CCardID = stackid
        End Get
    End Property

    ''' <summary>
    ''' Returns the card ID stored on the provider stack for a user, or "". The user comes from the
    ''' argument, then unamedomCache, then the provider's UserNameAndDomain.
    ''' </summary>
    Public ReadOnly Property Stack_i2c_ID(Optional ByVal unamedom As String = "") As String
        Get

            On Error Resume Next
            Dim stack_id As String = ""
            If unamedom = "" And Not unamedomCache = "" Then unamedom = unamedomCache
            Dim handler As Object = CreateObject("SelravioCredentials.Provider")
            handler.Called_From_DotNET()
            If unamedom = "" Then unamedom = handler.UserNameAndDomain
            ' If the provider also returns "", the filtering and WTS fallback are skipped
            ' entirely, unlike in FirstI2CCardID.
            If unamedom <> "" Then
                Logge.logge("Stack_i2c_ID unamedom: " & unamedom)
                If InStr(unamedom, "$") > 0 Then unamedom = ""
                If InStr(LCase(unamedom), "system") > 0 Then unamedom = ""
                If InStr(LCase(unamedom), "network") > 0 Then unamedom = ""
                If InStr(LCase(unamedom), "localsystem") > 0 Then unamedom = ""
                If unamedom = "" Then
                    Dim wtsSession As WtsApi.WtsSession = WtsApi.GetActiveSession()
                    unamedom = wtsSession.UserName
                    If wtsSession.UserDomain <> "" Then unamedom = wtsSession.UserDomain & "\" & unamedom
                    wtsSession = Nothing
                End If
                If unamedom <> "" Then
                    unamedomCache = unamedom
                End If
                If unamedom <> "" Then
                    Logge.logge("UNameDom is: " & unamedom)
                    stack_id = Trim(handler.stack("CardID_" & unamedom))
                    If stack_id <> "" Then
                        Logge.logge("Stack_i2c_ID: " & stack_id)
                    Else
                        Logge.logge("Did not find any CardID on stack")
                    End If
                End If
            End If
            handler = Nothing
            Err.Clear()
            Stack_i2c_ID = stack_id

        End Get
    End Property

    ''' <summary>
    ''' Prefers the value already on the stack; only when it is empty does FirstI2CCardID read the
    ''' card, which also writes it to the stack and updates unamedomCache.
    ''' </summary>
    Public Sub SetStackID()

        On Error Resume Next
        ' Passing "" lets the cached or provider-reported user decide which stack slot is read.
        Dim stack_i2c_id As String = servicehelper.Stack_i2c_ID("")
        If stack_i2c_id = "" Then
            Logge.logge("NO CardID on Stack")
            stack_i2c_id = servicehelper.FirstI2CCardID
        Else
            Logge.logge("Found CardID on Stack: " & stack_i2c_id)
        End If

    End Sub

End Module
