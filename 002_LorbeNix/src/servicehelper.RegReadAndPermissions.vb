Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.DirectoryServices

Partial Module servicehelper

    Private Function RegHive(ByVal Pfad As String, Optional ByVal HiveName As String = "", Optional ByVal Write_able As Boolean = True) As RegistryKey
        On Error Resume Next
        Dim TmpRegHive As RegistryKey = Nothing

        HiveName = LCase(Trim(HiveName))
        If HiveName = "" Then
            HiveName = LCase(Split(Pfad, "\")(0))
            Pfad = Right(Pfad, Len(Pfad) - Len(HiveName) - 1)
        End If

        Pfad = Trim(Pfad)

        If Left(Pfad, 1) = "\" Then
            Pfad = Right(Pfad, Len(Pfad) - 1)
        End If

        If Right(Pfad, 1) = "\" Then
            Pfad = Left(Pfad, Len(Pfad) - 1)
        End If

        Select Case HiveName
            Case LCase("HKCR")
                TmpRegHive = Registry.ClassesRoot.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.ClassesRoot.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
            Case LCase("HKEY_CLASSES_ROOT")
                TmpRegHive = Registry.ClassesRoot.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.ClassesRoot.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
            Case LCase("HKCU")
                TmpRegHive = Registry.CurrentUser.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.CurrentUser.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
            Case LCase("HKEY_CURRENT_USER")
                TmpRegHive = Registry.CurrentUser.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.CurrentUser.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
            Case LCase("HKLM")
                TmpRegHive = Registry.LocalMachine.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.LocalMachine.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
            Case LCase("HKEY_LOCAL_MACHINE")
                TmpRegHive = Registry.LocalMachine.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.LocalMachine.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
            Case LCase("HKU")
                TmpRegHive = Registry.Users.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.Users.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
            Case LCase("HKEY_USERS")
                TmpRegHive = Registry.Users.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.Users.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
            Case LCase("HKCC"), LCase("HKEY_CURRENT_CONFIG")
                TmpRegHive = Registry.CurrentConfig.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.CurrentConfig.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
            Case LCase("HKEY_PERFORMANCE_DATA")
                TmpRegHive = Registry.PerformanceData.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.PerformanceData.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
            Case Else
                TmpRegHive = Registry.LocalMachine.OpenSubKey(Pfad, Write_able)
                If TmpRegHive Is Nothing Then
                    TmpRegHive = Registry.LocalMachine.OpenSubKey("", Write_able)
                    TmpRegHive = TmpRegHive.CreateSubKey(Pfad, RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
        End Select

        RegHive = TmpRegHive
        TmpRegHive.Flush()
        TmpRegHive = Nothing
        Err.Clear()

    End Function

    Public ReadOnly Property Remove_Action_LostReader As Integer
        Get
            On Error Resume Next
            Dim Basepath As String
            Remove_Action_LostReader = Remove_Action()
            Basepath = Trim(RegRead("HKLM\Software\Selravio\RKK\StandardHive", BitHives.Bit32))
            If Trim(Basepath) = "" Or InStr(Basepath, "\") = 0 Then
                Basepath = "HKLM\SOFTWARE\Selravio\CSP"
            End If

            Dim retval As Integer = 0
            Dim sReader As String = RegRead(Basepath & "\LostReader", BitHives.Bit32)
            If Trim(sReader) = "" Then
                sReader = "0"
                RegWrite(Basepath & "\LostReader", sReader, BitHives.Bit32, False)
            End If

            Err.Clear()
            retval = CType(sReader, Integer)
            If Err.Number <> 0 Then
                retval = 0
            End If

            If Remove_Action_LostReader > retval Then
                retval = Remove_Action_LostReader
            End If

            Remove_Action_LostReader = retval
            Err.Clear()

        End Get
    End Property

    Private ReadOnly Property Remove_Action_Selravio As Integer
        Get
            On Error Resume Next
            Dim Basepath As String
            Basepath = Trim(RegRead("HKLM\Software\Selravio\RKK\StandardHive", BitHives.Bit32))
            If Trim(Basepath) = "" Or InStr(Basepath, "\") = 0 Then
                Basepath = "HKLM\SOFTWARE\Selravio\CSP"
            End If

            Dim retval As Integer = 0
            Dim sReader As String = RegRead(Basepath & "\RemoveAction", BitHives.Bit32)
            If Trim(sReader) = "" Then
                sReader = "0"
            End If

            Err.Clear()
            retval = CType(sReader, Integer)
            If Err.Number <> 0 Then
                retval = 0
            End If

            Err.Clear()
            Remove_Action_Selravio = retval
        End Get
    End Property

    Public ReadOnly Property Remove_Action() As Integer
        Get
            On Error Resume Next

            Dim RA64 As String = RegRead("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\scremoveoption", BitHives.bit64)
            Dim RA32 As String = RegRead("HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\scremoveoption", BitHives.Bit32)
            Dim Selravio_RemoveOption As String = Remove_Action_Selravio

            If Trim(RA64) = "" And Trim(RA32) <> "" Then
                RA64 = RA32
            End If

            If Trim(RA64) <> "" And Trim(RA32) = "" Then
                RA32 = RA64
            End If

            Err.Clear()

            If Trim(RA64) <> "" And Trim(RA32) <> "" Then
                If CType(RA32, Integer) > CType(RA64, Integer) Then
                    If Err.Number = 0 Then
                        RA64 = RA32
                    End If
                End If
            End If
            Err.Clear()

            If RA64 <> "" Then

                If RA64 = "0" Then
                    RA64 = RegRead("HKLM\Software\Selravio\csp\RemoveAction", BitHives.Bit32)
                    If RA64 = "" Or RA64 = "0" Then
                        RA64 = "0"
                    End If
                End If

                RegWrite("HKLM\Software\Selravio\csp\RemoveAction", CType(RA64, Integer), BitHives.Bit32, False)
            Else
                RA64 = RegRead("HKLM\Software\Selravio\csp\RemoveAction", BitHives.Bit32)
                If RA64 = "" Or RA64 = "0" Then
                    RA64 = "0"
                End If
            End If

            If RA64 = "" Then
                RA64 = "0"
            End If
            Err.Clear()
            If CType(Selravio_RemoveOption, Integer) > CType(RA64, Integer) Then
                If Err.Number = 0 Then
                    Logge.logge("aRemoveAction: " & Selravio_RemoveOption)
                    RA64 = Selravio_RemoveOption
                End If
            End If
            Err.Clear()
            If CType(RA64, Integer) > 5 Or CType(RA64, Integer) < 0 Then
                If Err.Number = 0 Then
                    RA64 = "1"
                End If
            End If
            Logge.logge("RemoveAction: " & RA64)

            Remove_Action = CType(RA64, Integer)
            Err.Clear()
        End Get
    End Property

    Public Sub SetPermissionsUserPass(Optional ByVal Directory As String = "")
        On Error Resume Next
        If Directory = "" Then
            Directory = SelravioPath
        End If
        If Directory <> "" And SetPermissionsUserPassDone <> "true" Then
            Err.Clear()
            If System.IO.Directory.Exists(Directory) = True Then
                If Right(Directory, 1) <> "\" Then Directory &= "\"
                If System.IO.File.Exists(Directory & "UserPass.ini") Then
                    If Err.Number = 0 Then
                        Selravio.Library.SelravioFunctions.SetPermissionsFile(Directory & "UserPass.ini")
                        SetPermissionsUserPassDone = "true"
                    End If
                End If
                If System.IO.File.Exists(Directory & "Readerini.ini") Then
                    If Err.Number = 0 Then
                        Selravio.Library.SelravioFunctions.SetPermissionsFile(Directory & "Readerini.ini")
                    End If
                End If

                If System.IO.File.Exists(Directory & "Cardini.ini") Then
                    If Err.Number = 0 Then
                        Selravio.Library.SelravioFunctions.SetPermissionsFile(Directory & "Cardini.ini")
                    End If
                End If


                If System.IO.File.Exists(Directory & "CSP_Cache.ini") Then
                    If Err.Number = 0 Then
                        Selravio.Library.SelravioFunctions.SetPermissionsFile(Directory & "CSP_Cache.ini")
                    End If
                End If

            End If

        End If
        Err.Clear()
    End Sub



    Public Sub SetPermissionsCredentialStore()
        On Error Resume Next

        Dim Directory As String = ""
        If Directory = "" Then
            Directory = SelravioPath
        End If
        If Directory <> "" And SetPermissionsCredentialStoreDone <> "true" Then
            SetPermissionsCredentialStoreDone = "true"
            If Right(Directory, 1) <> "\" Then Directory &= "\"
            System.IO.Directory.CreateDirectory(Directory)
            If Right(Directory, 1) <> "\" Then Directory &= "\"
            Directory &= "CredentialStore"
            System.IO.Directory.CreateDirectory(Directory)
            Selravio.Library.SelravioFunctions.SetPermissionsDirectory(Directory)
            If Right(Directory, 1) <> "\" Then Directory &= "\"
            System.IO.Directory.CreateDirectory(Directory)
            If Right(Directory, 1) <> "\" Then Directory &= "\"
            Selravio.Library.SelravioFunctions.SetPermissionsDirectory(Directory)
        End If

        Err.Clear()
    End Sub

    Public Sub SetPermissionsAll(Optional ByVal Directory As String = "")

        Dim CheckSetPerm As String = Trim(RegRead("HKLM\Software\Selravio\SetPerm", BitHives.Bit32))

        SetPermissionsCredentialStore()
        SetPermissionsUserPass("")
        If CheckSetPerm = "1" Then
            If Directory = "" Then
                Directory = SelravioPath
            End If
            If Directory <> "" Then
                If Right(Directory, 1) <> "\" Then Directory &= "\"

                If SetPermissionsAllLast = "" Or LCase(Trim(SetPermissionsAllLast)) <> LCase(Trim(Directory)) Then
                    Logge.logge("Starting Thread SetPermissions")
                    WriteEventLog("RemoveAction: " & Remove_Action(), "Selravio Credential Provider Monitor", EventLogEntryType.Information, 0)

                    If System.IO.Directory.Exists(Directory) = True Then
                        SetPermissionsAllLast = Directory
                        Try

                            Dim EverybodySID = New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing)
                            Dim EverybodyAccount As System.Security.Principal.NTAccount = TryCast(EverybodySID.Translate(GetType(System.Security.Principal.NTAccount)), System.Security.Principal.NTAccount)
                            Dim EverybodyName As String = EverybodyAccount.ToString()
                            If Trim(EverybodyName) <> "" Then
                                Dim dInfo As System.Security.AccessControl.DirectorySecurity = System.IO.Directory.GetAccessControl(Directory)
                                dInfo.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(EverybodyName, System.Security.AccessControl.FileSystemRights.ReadAndExecute, System.Security.AccessControl.AccessControlType.Allow))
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
        Dim ValueName As String = ""
        Dim SubPart As String = ""
        Dim TmpKey As RegistryKey = Nothing
        Dim WindowsMode As Integer = Selravio.Library.SelravioFunctions.getWindowsRunningMode()
        Dim OriginalPfad As String = ""

        If Pfad <> "" Then
            If Right(Pfad, 1) <> "\" Then
                ValueName = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
                If ValueName <> "" Then
                    Pfad = Left(Pfad, Len(Pfad) - Len(ValueName) - 1)
                End If
            End If

            OriginalPfad = Pfad

            If Left(LCase(Pfad), Len("HKLM\Software\Wow6432Node\Selravio\")) = LCase("HKLM\Software\Wow6432Node\Selravio\") Then
                SubPart = Mid(Pfad, 6, 20)
                If SubPart <> "" Then
                    Pfad = Replace(Pfad, SubPart, "Software")
                End If
                LocationHive = BitHives.Bit32
            End If

            If Left(LCase(Pfad), Len("HKLM\Software\Selravio\")) = LCase("HKLM\Software\Selravio\") Then
                LocationHive = BitHives.Bit32
            End If

            If LocationHive = BitHives.Bit32 And WindowsMode = 64 Then
                If Left(LCase(Pfad), Len("HKLM\Software\")) = LCase("HKLM\Software\") And InStr(LCase(Pfad), LCase("\Wow6432Node\")) = 0 Then
                    SubPart = Mid(Pfad, 6, 8)
                    If SubPart <> "" Then
                        Pfad = Replace(Pfad, SubPart, "Software\Wow6432Node")
                    End If
                End If
            End If

            If LocationHive = BitHives.bit64 And WindowsMode = 32 Then
                If Left(LCase(Pfad), Len("HKLM\Software\Wow6432Node\")) = LCase("HKLM\Software\Wow6432Node\") Then
                    SubPart = Mid(Pfad, 6, 20)
                    If SubPart <> "" Then
                        Pfad = Replace(Pfad, SubPart, "Software")
                    End If
                End If
            End If

            TmpKey = RegHive(Pfad, "", False)
            If TmpKey Is Nothing Then
                If OriginalPfad <> Pfad Then
                    TmpKey = RegHive(OriginalPfad, "", False)
                    RegRead = CStr(TmpKey.GetValue(ValueName))
                End If
            Else
                RegRead = CStr(TmpKey.GetValue(ValueName))
                If RegRead Is Nothing Then
                    If OriginalPfad <> Pfad Then
                        TmpKey.Close()
                        TmpKey = RegHive(OriginalPfad, "", False)
                        RegRead = CStr(TmpKey.GetValue(ValueName))
                    End If
                ElseIf OriginalPfad <> Pfad Then
                    Err.Clear()
                    If Trim(RegRead) = "" Then
                        If Err.Number = 0 Then
                            TmpKey.Close()
                            TmpKey = RegHive(OriginalPfad, "", False)
                            RegRead = CStr(TmpKey.GetValue(ValueName))
                        End If
                    End If
                End If
            End If

            TmpKey.Flush()
            TmpKey.Close()
            TmpKey = Nothing
        End If

        Err.Clear()
    End Function
End Module
