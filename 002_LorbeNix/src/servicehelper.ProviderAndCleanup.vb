Imports Selravio
Imports System
Imports System.Reflection
Imports System.Collections
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.IO
Imports Selravio.Library
Imports system.runtime.interopservices
Imports Selravio.Library.WtsApi
Imports Microsoft.Win32
Partial Module servicehelper

    Private unamedomCache As String
    ''' <summary>
    ''' Set by FixLanguage on its first run with a known folder, so later calls skip copying unless
    ''' the flag is reset.
    ''' </summary>
    Private FixLanguageLock As Boolean
    ''' <summary>
    ''' Holds "true" once StartServices has run its COM call; any other value, including Nothing,
    ''' lets the call run.
    ''' </summary>
    Private StartServicesLock As String

    ''' <summary>
    ''' The service stop is only requested, without waiting for it to finish, and then the helper
    ''' processes are killed by name, case-insensitively.
    ''' </summary>
    Public Sub StopService()
        On Error Resume Next
        Dim oService As New System.ServiceProcess.ServiceController("SelravioCPM")
        oService.Stop()
        oService = Nothing
        Dim aProcs As System.Diagnostics.Process() = Diagnostics.Process.GetProcesses
        Dim p As Diagnostics.Process
        ' A failed Kill, such as access denied or a process that already exited, is skipped by
        ' Resume Next, and the loop goes on to the next process.
        For Each p In aProcs
            If LCase(p.ProcessName) = "creator.exe" Or LCase(p.ProcessName) = "creator" Then p.Kill()
            If LCase(p.ProcessName) = "certinstaller.exe" Or LCase(p.ProcessName) = "certinstaller" Then p.Kill()
            If LCase(p.ProcessName) = "aloahapopup.exe" Or LCase(p.ProcessName) = "aloahapopup" Then p.Kill()
            If LCase(p.ProcessName) = "aloahacredentials.exe" Or LCase(p.ProcessName) = "aloahacredentials" Then p.Kill()
            If LCase(p.ProcessName) = "credentialprovider.exe" Or LCase(p.ProcessName) = "credentialprovider" Then p.Kill()
            If LCase(p.ProcessName) = "aloahacrypt.exe" Or LCase(p.ProcessName) = "aloahacrypt" Then p.Kill()
            If LCase(p.ProcessName) = "aloahawinlogonstatus.exe" Or LCase(p.ProcessName) = "aloahawinlogonstatus" Then p.Kill()
            If LCase(p.ProcessName) = LCase("DataFormSession.exe") Or LCase(p.ProcessName) = LCase("DataFormSession") Then p.Kill()
        Next
        p = Nothing
        aProcs = Nothing
        ' Clears the error left by any failed Stop or Kill, so callers that test Err.Number
        ' afterwards do not see it.
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Errors are swallowed, for example when the service is already running or not installed, so a
    ''' caller cannot tell whether the start happened.
    ''' </summary>
    Public Sub StartService()
        On Error Resume Next
        Dim oService As New System.ServiceProcess.ServiceController("SelravioCPM")
        oService.Start()
        oService = Nothing
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Deletes the RKK subtree only during a full uninstall, and only when the flag values read
    ''' below allow it; otherwise it does nothing.
    ''' </summary>
    Public Sub RemoveSelravioRegistry()
        On Error Resume Next
        Dim RegKey As Microsoft.Win32.RegistryKey = Nothing
        If UninstallAll = True Then
            'si schaun ob wir runter koennen
            Dim HH As String
            Dim SmartLogin As String
            HH = Trim(RegRead("HKLM\Software\Selravio\CSP\HH", servicehelper.BitHives.Bit32))
            SmartLogin = Trim(RegRead("HKLM\Software\Selravio\CSP\SmartLogin", servicehelper.BitHives.Bit32))
            ' Both values must be exactly "1" after trimming; a missing value reads as "" and
            ' blocks the cleanup.
            If Trim(HH) = "1" And Trim(SmartLogin) = "1" Then
                Dim CardConnector As String
                CardConnector = Trim(RegRead("HKLM\Software\Selravio\CSP\CardConnector", servicehelper.BitHives.Bit32))
                Dim PDFSuite As String
                PDFSuite = Trim(RegRead("HKLM\Software\Selravio\PDF\PDFSuite", servicehelper.BitHives.Bit32))
                ' Any PDFSuite or CardConnector value other than "1", including a missing one,
                ' counts as not set and lets the removal go on.
                If Trim(PDFSuite) <> "1" And Trim(CardConnector) <> "1" Then
                    'ok, we can also remove the rest!
                    StopService()
                    ' Clears errors from StopService so the Err.Number test below reflects only
                    ' the RegHive call.
                    Err.Clear()
                    RegKey = RegHive("Software\Selravio\CSP", "HKLM", True)
                    If Not RegKey Is Nothing Then
                        If Err.Number = 0 Then
                            RegKey.DeleteSubKeyTree("RKK")
                            RegKey.Flush()
                            RegKey.Close()
                        End If
                    End If
                    RegKey = Nothing
                    Err.Clear()
                    ' The same subtree is also removed under the Wow6432Node path, so both
                    ' registry views are cleaned.
                    RegKey = RegHive("Software\Wow6432Node\Selravio\CSP", "HKLM", True)
                    If Not RegKey Is Nothing Then
                        If Err.Number = 0 Then
                            RegKey.DeleteSubKeyTree("RKK")
                            RegKey.Flush()
                            RegKey.Close()
                        End If
                    End If
                    RegKey = Nothing
                    Err.Clear()
                End If
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Asks the provider to start its smart-card services once per process; later calls return at
    ''' once while the lock string holds "true".
    ''' </summary>
    Public Sub StartServices()
        On Error Resume Next
        ' The lock is set before the COM call, so a failed call is never retried.
        If StartServicesLock <> "true" Then
            StartServicesLock = "true"
            Dim ScardServices As Object
            ScardServices = CreateObject("SelravioCredentials.provider")
            ScardServices.StartScardServices()
            ScardServices = Nothing
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Domain used when a caller gives none: the provider's configured login domain, or its Windows
    ''' domain if that is empty, trimmed and logged; on COM failure the result is "".
    ''' </summary>
    Public ReadOnly Property StandardLoginDomain As String
        Get


            On Error Resume Next
            Dim defaultloginDomain As String = ""

            Dim obj As Object = Nothing
            obj = CreateObject("SelravioCredentials.Provider")
            obj.Called_From_DotNET()
            defaultloginDomain = obj.StandardLoginDomain
            ' Fallback case: an empty configured domain means the Windows domain is used instead.
            If defaultloginDomain = "" Then
                defaultloginDomain = obj.StandardWindowsDomain()
            End If
            obj = Nothing
            Logge.logge("StandardLoginDomain: " & defaultloginDomain)
            Dim ret As String = Trim(defaultloginDomain)
            Err.Clear()
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Checks a password through the provider and returns True only when the object was created and
    ''' the call ran without error; an empty Domain is replaced by StandardLoginDomain.
    ''' </summary>
    Public Function ValidateUser(Password As String, UserName As String, Optional Domain As String = "") As Boolean
        On Error Resume Next
        Dim Result As Boolean = False
        If Domain = "" Then
            Domain = servicehelper.StandardLoginDomain
        End If
        Dim ValUser As Object = Nothing
        Err.Clear()
        ValUser = CreateObject("SelravioCredentials.Provider")
        ValUser.Called_From_DotNET()
        ' Covers errors from both CreateObject and Called_From_DotNET, since Err was cleared
        ' before them.
        If Err.Number = 0 Then
            Result = ValUser.ValidateUser(Password, UserName, Domain)
            ' A failed call may leave Result with a stale value, so it is forced back to False.
            If Err.Number <> 0 Then Result = False
        Else
            Result = False
        End If
        ValUser = Nothing
        Err.Clear()
        Return Result

    End Function
    ''' <summary>
    ''' Returns the provider's answer on whether the user must change the password, and False
    ''' whenever the object or the call fails.
    ''' </summary>
    Public Function MustChangePassword(UserName As String, Optional Domain As String = "") As Boolean
        On Error Resume Next
        Dim obj As Object = Nothing
        Dim ret As Boolean = False
        If Domain = "" Then
            Domain = servicehelper.StandardLoginDomain
        End If
        Err.Clear()
        obj = CreateObject("SelravioCredentials.Provider")
        obj.Called_From_DotNET()
        If Err.Number = 0 Then
            ' If this call raises, Resume Next skips the assignment and ret stays False.
            ret = obj.MustChangePassword(UserName, Domain)
        End If
        obj = Nothing
        Err.Clear()
        Return ret
    End Function

    ''' <summary>
    ''' Index of the reader the provider reports, or -1 if the object cannot be created or the call
    ''' fails.
    ''' </summary>
    Public ReadOnly Property CardReaderWithI2c() As Integer
        Get
            On Error Resume Next
            Dim obj As Object = Nothing
            Dim ret As Integer = -1
            Err.Clear()
            obj = CreateObject("SelravioCredentials.Provider")
            obj.Called_From_DotNET()
            If Err.Number = 0 Then
                ret = obj.CardReaderWithI2c()
                If Err.Number <> 0 Then ret = -1
            End If
            obj = Nothing
            Err.Clear()
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Makes sure each of five UserLanguage_*.ini files exists in the folder from SelravioPath,
    ''' copying the matching template\Language_*.ini when it does not; existing user files are never
    ''' overwritten.
    ''' </summary>
    Public Sub FixLanguage()
        On Error Resume Next
        Dim dir As String

        dir = servicehelper.SelravioPath
        ' Does nothing when the folder is unknown or when an earlier call has already run.
        If dir <> "" And servicehelper.FixLanguageLock = False Then
            servicehelper.FixLanguageLock = True
            ' Adds a trailing backslash so paths join correctly, e.g. "C:\App" becomes
            ' "C:\App\UserLanguage_407.ini".
            If Right(dir, 1) <> "\" Then dir = dir & "\"

            Err.Clear()
            ' Each suffix block clears Err first, so a failure on one file does not stop the copy
            ' of the next.
            If System.IO.File.Exists(dir & "UserLanguage_407.ini") = False Then
                If System.IO.File.Exists(dir & "template\Language_407.ini") Then
                    If Err.Number = 0 Then System.IO.File.Copy(dir & "template\Language_407.ini", dir & "UserLanguage_407.ini")
                End If
            End If

            Err.Clear()
            If System.IO.File.Exists(dir & "UserLanguage_409.ini") = False Then
                If System.IO.File.Exists(dir & "template\Language_409.ini") Then
                    If Err.Number = 0 Then System.IO.File.Copy(dir & "template\Language_409.ini", dir & "UserLanguage_409.ini")
                End If
            End If

            Err.Clear()
            If System.IO.File.Exists(dir & "UserLanguage_410.ini") = False Then
                If System.IO.File.Exists(dir & "template\Language_410.ini") Then
                    If Err.Number = 0 Then System.IO.File.Copy(dir & "template\Language_410.ini", dir & "UserLanguage_410.ini")
                End If
            End If

            Err.Clear()
            If System.IO.File.Exists(dir & "UserLanguage_413.ini") = False Then
                If System.IO.File.Exists(dir & "template\Language_413.ini") Then
                    If Err.Number = 0 Then System.IO.File.Copy(dir & "template\Language_413.ini", dir & "UserLanguage_413.ini")
                End If
            End If

            Err.Clear()
            If System.IO.File.Exists(dir & "UserLanguage_416.ini") = False Then
                If System.IO.File.Exists(dir & "template\Language_416.ini") Then
                    If Err.Number = 0 Then System.IO.File.Copy(dir & "template\Language_416.ini", dir & "UserLanguage_416.ini")
                End If
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Removes the Winlogon GinaDLL value either at once during a full uninstall, or after a number
    ''' of calls set by the RemoveGINA registry value, counted in an INI file on the C: root.
    ''' </summary>
    Public Sub RemoveGINA()
        On Error Resume Next
        Dim RegKey As Microsoft.Win32.RegistryKey = Nothing
        Dim DoRemoveGina As Boolean = False
        Dim availableRemove As Boolean = True
        Dim GinaKey As String = Trim(RegRead("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\GinaDLL", servicehelper.BitHives.AutoHive))
        Dim RemoveGina_KvKey As String = Trim(RegRead("HKLM\Software\Selravio\CSP\RemoveGINA", servicehelper.BitHives.Bit32))
        Dim RemoveGina_KVCount As Integer = 0
        Dim GinaCount As Integer = 0
        Logge.logge("Entering RemoveGINA")
        ' Without a RemoveGINA value and without a full uninstall the routine only logs that it
        ' was entered.
        If RemoveGina_KvKey <> "" Or UninstallAll = True Then
            Logge.logge("RemoveGINA: " & RemoveGina_KvKey)
            ' The value is looked up in turn in the Bit32 and bit64 views and under the
            ' Wow6432Node path until one is non-empty.
            If GinaKey = "" Then GinaKey = Trim(RegRead("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\GinaDLL", servicehelper.BitHives.Bit32))
            If GinaKey = "" Then GinaKey = Trim(RegRead("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\GinaDLL", servicehelper.BitHives.bit64))
            If GinaKey = "" Then GinaKey = Trim(RegRead("HKLM\SOFTWARE\\Wow6432Node\Microsoft\Windows NT\CurrentVersion\Winlogon\GinaDLL", servicehelper.BitHives.Bit32))
            If GinaKey = "" Then GinaKey = Trim(RegRead("HKLM\SOFTWARE\\Wow6432Node\Microsoft\Windows NT\CurrentVersion\Winlogon\GinaDLL", servicehelper.BitHives.bit64))
            If GinaKey <> "" Or UninstallAll = True Then
                Logge.logge("Found Gina Entry")
                If RemoveGina_KvKey <> "" And UninstallAll = False Then
                    Err.Clear()
                    ' Implicit string-to-integer conversion; text that is not a number raises an
                    ' error, and the threshold becomes 0.
                    RemoveGina_KVCount = RemoveGina_KvKey
                    If Err.Number <> 0 Then RemoveGina_KVCount = 0 'umrechnen von string in zahl hat fehler gegeben
                End If
                Err.Clear()
                If RemoveGina_KVCount > 0 Then availableRemove = True
                If availableRemove = True And UninstallAll = False Then
                    ' On the first counted call the INI file is created with Counter 0.
                    If System.IO.File.Exists("c:\RemoveGINA.txt") = False Then
                        If UninstallAll = False Then
                            WriteValue("GINA", "Counter", "0", "c:\RemoveGINA.txt")
                        End If
                    End If
                    Err.Clear()
                    If System.IO.File.Exists("c:\RemoveGINA.txt") Then
                        If Err.Number = 0 Then
                            ' The counter goes up by one on each call; e.g. with threshold 3 the
                            ' stored values run 1, 2, 3, 4, and the call that reaches 4 triggers
                            ' removal.
                            GinaCount = ReadValue("GINA", "Counter", "0", "c:\RemoveGINA.txt", 1024)
                            If Err.Number <> 0 Then GinaCount = 0 'umrechnen von string in zahl hat fehler gegeben
                            Logge.logge("RemoveGINA Counter is: " & GinaCount)
                            Err.Clear()
                            GinaCount = GinaCount + 1
                            WriteValue("GINA", "Counter", GinaCount, "c:\RemoveGINA.txt")
                        End If
                    End If
                End If
                ' With threshold 0, such as a non-numeric registry value, the first call already
                ' gives 1 > 0 and removes at once.
                If GinaCount > RemoveGina_KVCount And UninstallAll = False Then
                    'removal time
                    DoRemoveGina = True
                    If UninstallAll = False Then
                        WriteValue("GINA", "Counter", "0", "c:\RemoveGINA.txt")
                    End If
                End If
                If DoRemoveGina = True Or UninstallAll = True Then
                    Logge.logge("Removing Gina")
                    WriteEventLog("Removing Gina DLL", "Selravio Credential Provider Monitor", System.Diagnostics.EventLogEntryType.Information, 0)
                    ' The counter file is deleted, so a later countdown starts again from 0.
                    System.IO.File.Delete("c:\RemoveGINA.txt")
                    Err.Clear()
                    RegKey = RegHive("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "HKLM", True)
                    If Not RegKey Is Nothing Then
                        ' The value is deleted in both the native and the Wow6432Node Winlogon
                        ' keys; a missing value raises an error that is skipped.
                        RegKey.DeleteValue("GinaDLL")
                        RegKey.Flush()
                        RegKey.Close()
                        RegKey = Nothing
                    Else
                        Logge.logge("Coult not get: SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon")
                    End If
                    Err.Clear()
                    RegKey = RegHive("SOFTWARE\Wow6432Node\Microsoft\Windows NT\CurrentVersion\Winlogon", "HKLM", True)
                    If Not RegKey Is Nothing Then
                        RegKey.DeleteValue("GinaDLL")
                        RegKey.Flush()
                        RegKey.Close()
                        RegKey = Nothing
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
            Dim cardID As String = ""
            Dim unamedom As String = ""

            Dim storedCardID As String = ""
            Dim ret As String = ""
            Dim readerIndex As Integer
            readerIndex = CardReaderWithI2c
            ' Only reader indexes 0 to 9 are accepted; -1 from a failed lookup gives "" and no COM
            ' call is made.
            If readerIndex > -1 And readerIndex < 10 Then
                Dim aObj As Object
                aObj = CreateObject("SelravioCredentials.Provider")
                aObj.Called_From_DotNET()
                cardID = aObj.SmartCardNumber(readerIndex)
                If cardID <> "" Then
                    Logge.logge("found in FirstI2CCardID: " & cardID)
                    ret = cardID
                    unamedom = aObj.UserNameAndDomain
                    ' Machine accounts (containing "$") and names containing system or network are
                    ' rejected, so that the card is tied to an interactive user.
                    If InStr(unamedom, "$") > 0 Then unamedom = ""
                    If InStr(LCase(unamedom), "system") > 0 Then unamedom = ""
                    If InStr(LCase(unamedom), "network") > 0 Then unamedom = ""
                    If InStr(LCase(unamedom), "localsystem") > 0 Then unamedom = ""
                    If unamedom = "" Then
                        ' Fallback to the active terminal session's user; a domain, when present,
                        ' is prefixed, e.g. CORP and jdoe give "CORP\jdoe".
                        Dim session As WtsSession = WtsApi.GetActiveSession()
                        unamedom = session.UserName
                        If session.UserDomain <> "" Then unamedom = session.UserDomain & "\" & unamedom
                        session = Nothing
                    End If
                    ' A rejected or empty name leaves the cache unchanged.
                    If unamedom <> "" Then unamedomCache = unamedom
                    If unamedom <> "" Then
                        Logge.logge("UNameDom is: " & unamedom)
                        storedCardID = Trim(aObj.stack("CardID_" & unamedom))
                        ' Writes only when nothing is stored yet, so the first card seen for a
                        ' user stays until the stack entry is cleared.
                        If storedCardID = "" And cardID <> "" Then
                            aObj.stack("CardID_" & unamedom) = cardID
                        End If
                    End If
                End If
                aObj = Nothing
            End If
            Err.Clear()

            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Looks up the card ID stored for a user, taking the name from the argument, then from
    ''' unamedomCache, then from the provider; returns "" if none is stored.
    ''' </summary>
    Public ReadOnly Property Stack_i2c_ID(Optional unamedom As String = "") As String
        Get
            On Error Resume Next
            Dim ret As String = ""
            ' A cached name takes priority over the provider's current user name.
            If unamedom = "" And unamedomCache <> "" Then unamedom = unamedomCache
            Dim aObj As Object
            aObj = CreateObject("SelravioCredentials.Provider")
            aObj.Called_From_DotNET()
            If unamedom = "" Then unamedom = aObj.UserNameAndDomain
            If unamedom <> "" Then
                Logge.logge("Stack_i2c_ID unamedom: " & unamedom)

                ' The same account filter as FirstI2CCardID is applied, even to a name passed in,
                ' before the session fallback.
                If InStr(unamedom, "$") > 0 Then unamedom = ""
                If InStr(LCase(unamedom), "system") > 0 Then unamedom = ""
                If InStr(LCase(unamedom), "network") > 0 Then unamedom = ""
                If InStr(LCase(unamedom), "localsystem") > 0 Then unamedom = ""
                If unamedom = "" Then
                    Dim session As WtsSession = WtsApi.GetActiveSession()
                    unamedom = session.UserName
                    If session.UserDomain <> "" Then unamedom = session.UserDomain & "\" & unamedom
                    session = Nothing
                End If
                If unamedom <> "" Then unamedomCache = unamedom
                If unamedom <> "" Then
                    Logge.logge("UNameDom is: " & unamedom)
                    ' The key format must match the one FirstI2CCardID writes, or nothing will be
                    ' found.
                    ret = Trim(aObj.stack("CardID_" & unamedom))
                    If ret <> "" Then
                        Logge.logge("Stack_i2c_ID: " & ret)
                    Else
                        Logge.logge("Did not find any CardID on stack")
                    End If
                End If
            End If
            aObj = Nothing
            Err.Clear()
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Makes sure a card ID is on the stack: when none is stored for the user, a card read is done,
    ''' which stores it as a side effect.
    ''' </summary>
    Public Sub SetStackID()
        On Error Resume Next
        Dim CardId As String = Stack_i2c_ID()
        If CardId = "" Then
            Logge.logge("NO CardID on Stack")
            ' Called for its side effect: FirstI2CCardID writes the stack entry, and the returned
            ' value is only held in CardId.
            CardId = FirstI2CCardID
        Else
            Logge.logge("Found CardID on Stack: " & CardId)
        End If
    End Sub
End Module
