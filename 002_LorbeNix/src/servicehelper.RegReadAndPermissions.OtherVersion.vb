Imports System.Security.AccessControl
Imports System.ServiceProcess
Imports System.IO
Imports System.Security.Principal
Imports System.Configuration.Install
Imports System.Reflection
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.ServiceProcess.ServiceController
Imports Microsoft.Win32
Imports System.Threading

Partial Module servicehelper

    Private ReadOnly Property RegHive(ByVal Pfad As String, Optional ByVal HiveName As String = "", Optional ByVal Write_able As Boolean = True) As RegistryKey
        Get

            On Error Resume Next

            Dim TmpReg As Microsoft.Win32.RegistryKey = Nothing

            HiveName = Trim(LCase(HiveName))

            If HiveName = "" Then
                HiveName = LCase(Split(Pfad, "\")(0))
                Pfad = Right(Pfad, Len(Pfad) - Len(HiveName) - 1)
            End If

            Pfad = Trim(Pfad)

            If Left(Pfad, 1) = "\" Then Pfad = Right(Pfad, Len(Pfad) - 1)
            If Right(Pfad, 1) = "\" Then Pfad = Left(Pfad, Len(Pfad) - 1)

            Select Case HiveName
                Case LCase("HKCR")
                    TmpReg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKEY_CLASSES_ROOT")
                    TmpReg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKCU")
                    TmpReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKEY_CURRENT_USER")
                    TmpReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKLM")
                    TmpReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKEY_LOCAL_MACHINE")
                    TmpReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKU")
                    TmpReg = Microsoft.Win32.Registry.Users.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.Users.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKEY_USERS")
                    TmpReg = Microsoft.Win32.Registry.Users.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.Users.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKCC"), LCase("HKEY_CURRENT_CONFIG")
                    TmpReg = Microsoft.Win32.Registry.CurrentConfig.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.CurrentConfig.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKEY_PERFORMANCE_DATA")
                    TmpReg = Microsoft.Win32.Registry.PerformanceData.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.PerformanceData.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case Else
                    TmpReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Pfad, Write_able)
                    If TmpReg Is Nothing Then
                        TmpReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("", Write_able)
                        TmpReg = TmpReg.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
            End Select
            RegHive = TmpReg
            TmpReg.Flush()
            TmpReg = Nothing

            Err.Clear()

        End Get
    End Property

    Public ReadOnly Property Remove_Action_LostReader() As Integer
        Get

            On Error Resume Next

            Dim TempRemove_Action As Integer = Remove_Action

            Dim Pfad As String = Trim(RegRead("HKLM\Software\Selravio\RKK\StandardHive", BitHives.Bit32))

            If Trim(Pfad) = "" Or InStr(Pfad, "\") = 0 Then Pfad = "HKLM\SOFTWARE\Selravio\CSP"

            Dim iOutRemove_Action As Integer = 0

            Dim Remove_ActionTemp As String = RegRead(Pfad & "\LostReader", BitHives.Bit32)

            If Trim(Remove_ActionTemp) = "" Then
                Remove_ActionTemp = "0"
                RegWrite(Pfad & "\LostReader", Remove_ActionTemp, servicehelper.BitHives.Bit32, False)
            End If

            Err.Clear()
            iOutRemove_Action = Remove_ActionTemp
            If Err.Number <> 0 Then iOutRemove_Action = 0

            If TempRemove_Action > iOutRemove_Action Then iOutRemove_Action = TempRemove_Action

            Remove_Action_LostReader = iOutRemove_Action
            Err.Clear()

        End Get

    End Property

    Private ReadOnly Property Remove_Action_Selravio() As Integer
        Get
            On Error Resume Next

            Dim Pfad As String = Trim(RegRead("HKLM\Software\Selravio\RKK\StandardHive", BitHives.Bit32))
            If Trim(Pfad) = "" Or InStr(Pfad, "\") = 0 Then Pfad = "HKLM\SOFTWARE\Selravio\CSP"

            Dim iOutRemove_Action As Integer = 0
            Dim Remove_ActionTemp As String = RegRead(Pfad & "\RemoveAction", BitHives.Bit32)
            If Trim(Remove_ActionTemp) = "" Then Remove_ActionTemp = "0"
            Err.Clear()
            iOutRemove_Action = Remove_ActionTemp
            If Err.Number <> 0 Then iOutRemove_Action = 0
            Err.Clear()
            Remove_Action_Selravio = iOutRemove_Action
        End Get
    End Property

    Public ReadOnly Property Remove_Action() As Integer
        Get
            On Error Resume Next


            Dim Remove_ActionTempW64 As String = RegRead("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\scremoveoption", BitHives.bit64)
            Dim Remove_ActionTempW32 As String = RegRead("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\scremoveoption", BitHives.Bit32)
            Dim aRemoveAction As String = Remove_Action_Selravio

            If Trim(Remove_ActionTempW64) = "" And Trim(Remove_ActionTempW32) <> "" Then Remove_ActionTempW64 = Remove_ActionTempW32
            If Trim(Remove_ActionTempW64) <> "" And Trim(Remove_ActionTempW32) = "" Then Remove_ActionTempW32 = Remove_ActionTempW64

            Err.Clear()
            If Trim(Remove_ActionTempW64) <> "" And Trim(Remove_ActionTempW32) <> "" Then
                If (CInt(Remove_ActionTempW32) > CInt(Remove_ActionTempW64)) Then
                    If Err.Number = 0 Then Remove_ActionTempW64 = Remove_ActionTempW32
                End If
            End If
            Err.Clear()

            If Remove_ActionTempW64 <> "" Then
                If Remove_ActionTempW64 = "0" Then
                    Remove_ActionTempW64 = RegRead("HKLM\Software\Selravio\csp\RemoveAction", BitHives.Bit32)
                    If Remove_ActionTempW64 = "" Or Remove_ActionTempW64 = "0" Then
                        Remove_ActionTempW64 = "0"
                    End If
                    If Remove_ActionTempW64 <> "" And Remove_ActionTempW64 <> "0" Then

                    End If
                End If
                RegWrite("HKLM\Software\Selravio\csp\RemoveAction", CInt(Remove_ActionTempW64), servicehelper.BitHives.Bit32, False)
            Else
                Remove_ActionTempW64 = RegRead("HKLM\Software\Selravio\csp\RemoveAction", BitHives.Bit32)
                If Remove_ActionTempW64 = "" Or Remove_ActionTempW64 = "0" Then
                    Remove_ActionTempW64 = "0"
                End If
                If Remove_ActionTempW64 <> "" And Remove_ActionTempW64 <> "0" Then

                End If
            End If
            If Remove_ActionTempW64 = "" Then Remove_ActionTempW64 = "0"

            Err.Clear()
            If (CInt(aRemoveAction) > CInt(Remove_ActionTempW64)) Then
                If Err.Number = 0 Then
                    Logge.logge("aRemoveAction: " & aRemoveAction)
                    Remove_ActionTempW64 = aRemoveAction
                End If
            End If
            Err.Clear()

            If CInt(Remove_ActionTempW64) > 5 Or CInt(Remove_ActionTempW64) < 0 Then
                If Err.Number = 0 Then Remove_ActionTempW64 = "1"
            End If
            Logge.logge("RemoveAction: " & Remove_ActionTempW64)
            Dim iOutRemove_Action As Integer = Remove_ActionTempW64
            Err.Clear()
            Remove_Action = iOutRemove_Action


        End Get
    End Property

    Private SetPermissionsAllLast As String

    Private SetPermissionsUserPassDone As String

    Public Sub SetPermissionsUserPass(Optional ByVal Directory As String = "")

        On Error Resume Next

        If Directory = "" Then Directory = SelravioPath

        If Directory <> "" And SetPermissionsUserPassDone <> "true" Then
            Err.Clear()
            If System.IO.Directory.Exists(Directory) Then

                ' make sure Directory has a trailing \
                If Right(Directory, 1) <> "\" Then Directory = Directory + "\"

                If System.IO.File.Exists(Directory + "UserPass.ini") Then
                    If Err.Number = 0 Then
                        Selravio.Library.SelravioFunctions.SetPermissionsFile(Directory + "UserPass.ini")
                        SetPermissionsUserPassDone = "true"
                    End If
                End If

                If System.IO.File.Exists(Directory + "Readerini.ini") Then
                    If Err.Number = 0 Then
                        Selravio.Library.SelravioFunctions.SetPermissionsFile(Directory + "Readerini.ini")
                    End If
                End If

                If System.IO.File.Exists(Directory + "Cardini.ini") Then
                    If Err.Number = 0 Then
                        Selravio.Library.SelravioFunctions.SetPermissionsFile(Directory + "Cardini.ini")
                    End If
                End If

                If System.IO.File.Exists(Directory + "CSP_Cache.ini") Then
                    If Err.Number = 0 Then
                        Selravio.Library.SelravioFunctions.SetPermissionsFile(Directory + "CSP_Cache.ini")
                    End If
                End If

            End If
        End If

        Err.Clear()

    End Sub

    Public Sub RegASM_Mada()
        On Error Resume Next
        'regasm
        Dim Mad As Object = CreateObject("SelravioCredentials.mada")
        Mad.regasm()
        Mad = Nothing
        Err.Clear()
    End Sub


    Private SetPermissionsCredentialStoreDone As String

    Public Sub SetPermissionsCredentialStore()
        On Error Resume Next

        Dim Directory As String = ""
        If Directory = "" Then Directory = SelravioPath

        If Directory <> "" And SetPermissionsCredentialStoreDone <> "true" Then
            SetPermissionsCredentialStoreDone = "true"

            If Right(Directory, 1) <> "\" Then Directory = Directory + "\"
            System.IO.Directory.CreateDirectory(Directory)

            If Right(Directory, 1) <> "\" Then Directory = Directory + "\"
            Directory = Directory + "CredentialStore"
            System.IO.Directory.CreateDirectory(Directory)
            Selravio.Library.SelravioFunctions.SetPermissionsDirectory(Directory)

            If Right(Directory, 1) <> "\" Then Directory = Directory + "\"
            System.IO.Directory.CreateDirectory(Directory)

            If Right(Directory, 1) <> "\" Then Directory = Directory + "\"

            Selravio.Library.SelravioFunctions.SetPermissionsDirectory(Directory)

        End If

        Err.Clear()

    End Sub

    Public Sub SetPermissionsAll(Optional ByVal Directory As String = "")
        Dim SetParam As String = Trim(RegRead("HKLM\Software\Selravio\SetPerm"))

        SetPermissionsCredentialStore()

        SetPermissionsUserPass()

        If SetParam = "1" Then

            If Directory = "" Then Directory = SelravioPath

            If Directory <> "" Then

                If Right(Directory, 1) <> "\" Then Directory = Directory + "\"

                If SetPermissionsAllLast = "" Or Not (LCase(Trim(SetPermissionsAllLast)) = LCase(Trim(Directory))) Then
                    Logge.logge("Starting Thread SetPermissions")
                    WriteEventLog("RemoveAction: " & CStr(servicehelper.Remove_Action), "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)

                    If System.IO.Directory.Exists(Directory) Then
                        SetPermissionsAllLast = Directory

                        Try
                            ' The "Users" group does not exist on XP Pro systems;
                            '        it is only created on some XP Home systems.  In XP Pro
                            '            there are 7 pre-existing local groups.  Administrators (S-1-5-32-544)  ,
                            '            Backup Operators (S-1-5-32-551)  ,  Guests (S-1-5-32-546) ,
                            '            Network Configuration Operators (S-1-5-32-556) , Power Users (S-1-5-32-547)  ,
                            '            Remote Desktop Users (S-1-5-32-555)  ,
                            '            Replicator (S-1-5-32-552)  , plus Everyone (S-1-1-0).

                            ' So Use NTAccount
                            'http://msdn.microsoft.com/en-us/library/system.security.principal.ntaccount.aspx
                            Dim EverybodySID As SecurityIdentifier = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)
                            Dim EverybodyAccount As NTAccount
                            EverybodyAccount = TryCast(EverybodySID.Translate(GetType(NTAccount)), NTAccount)
                            Dim EverybodyName As String = EverybodyAccount.ToString
                            If Trim(EverybodyName) <> "" Then
                                Dim dInfo As DirectorySecurity = System.IO.Directory.GetAccessControl(Directory)
                                dInfo.AddAccessRule(New FileSystemAccessRule(EverybodyName, FileSystemRights.ReadAndExecute, AccessControlType.Allow))
                                System.IO.Directory.SetAccessControl(Directory, dInfo)
                            End If
                        Catch ex As Exception

                        End Try


                    End If
                End If
            End If
        End If
        Err.Clear()
    End Sub


    Public Function RegRead(ByVal Pfad As String, Optional ByVal LocationHive As BitHives = BitHives.Bit32) As String


        On Error Resume Next

        Dim ParameterName As String = ""
        Dim Hilfe As String = ""

        Dim oReg As Microsoft.Win32.RegistryKey = Nothing

        Dim WindowsMode As Integer = Selravio.Library.SelravioFunctions.getWindowsRunningMode

        Dim RegHivePath As String = ""

        If Pfad <> "" Then


            If Right(Pfad, 1) <> "\" Then ParameterName = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
            If ParameterName <> "" Then Pfad = Left(Pfad, Len(Pfad) - Len(ParameterName) - 1)

            RegHivePath = Pfad


            If LCase(Left(Pfad, Len("HKLM\Software\Wow6432Node\Selravio\"))) = LCase("HKLM\Software\Wow6432Node\Selravio\") Then
                Hilfe = Mid(Pfad, 6, 20)
                If Hilfe <> "" Then Pfad = Replace(Pfad, Hilfe, "Software")
                LocationHive = BitHives.Bit32
            End If

            If LCase(Left(Pfad, Len("HKLM\Software\Selravio\"))) = LCase("HKLM\Software\Selravio\") Then
                LocationHive = BitHives.Bit32
            End If


            If LocationHive = BitHives.Bit32 And WindowsMode = 64 Then

                If LCase(Left(Pfad, Len("HKLM\Software\"))) = LCase("HKLM\Software\") And InStr(LCase(Pfad), LCase("\Wow6432Node\")) = 0 Then

                    Hilfe = Mid(Pfad, 6, 8)
                    If Hilfe <> "" Then Pfad = Replace(Pfad, Hilfe, "Software\Wow6432Node")

                End If

            End If

            If LocationHive = BitHives.bit64 And WindowsMode = 32 Then

                If LCase(Left(Pfad, Len("HKLM\Software\Wow6432Node\"))) = LCase("HKLM\Software\Wow6432Node\") Then
                    Hilfe = Mid(Pfad, 6, 20)
                    If Hilfe <> "" Then Pfad = Replace(Pfad, Hilfe, "Software")
                End If
            End If

            oReg = RegHive(Pfad, , False)

            If oReg Is Nothing Then

                If RegHivePath <> Pfad Then
                    oReg = RegHive(RegHivePath, , False)
                    RegRead = oReg.GetValue(ParameterName)
                End If

            Else

                RegRead = oReg.GetValue(ParameterName)

                If RegRead Is Nothing Then

                    If RegHivePath <> Pfad Then
                        oReg.Close()
                        oReg = RegHive(RegHivePath, , False)
                        RegRead = oReg.GetValue(ParameterName)
                    End If
                Else

                    If RegHivePath <> Pfad Then
                        Err.Clear()
                        If Trim(RegRead) = "" Then
                            If Err.Number = 0 Then
                                oReg.Close()
                                oReg = RegHive(RegHivePath, , False)
                                RegRead = oReg.GetValue(ParameterName)
                            End If
                        End If
                    End If
                End If
            End If

            oReg.Flush()
            oReg.Close()

            oReg = Nothing


        End If

        Err.Clear()


    End Function


End Module
