Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Module servicehelper

    ''' <summary>
    ''' Holds the last path given to CallNGEN, so later CallNGEN_ME calls in the same process skip
    ''' the compile for that path.
    ''' </summary>
    Dim MyPathCache As String


    ''' <summary>
    ''' True only when the current Windows identity is LocalSystem.
    ''' </summary>
    Public Function IsSystem() As Boolean
        On Error Resume Next
        Dim id As WindowsIdentity = WindowsIdentity.GetCurrent()

        If id.IsSystem Then
            Return True
        Else
            Return False
        End If

        Err.Clear()
    End Function

    Private Sub CallNGEN_ME()
        On Error Resume Next

        ' Location is the assembly's file path, lowercased and trimmed here so that it compares
        ' case-insensitively with the cache.
        Dim appPath As String = Trim(LCase(System.Reflection.Assembly.GetExecutingAssembly().Location))
        Err.Clear()

        ' All three tests run on every call because And does not short-circuit, so IsSystem is
        ' evaluated even when the path matches the cache.
        If appPath <> "" And LCase(Trim(MyPathCache)) <> LCase(Trim(appPath)) And IsSystem() Then
            If System.IO.File.Exists(appPath) Then
                If Err.Number = 0 Then
                    ' InStr matches ".exe" anywhere in the path, not only as the extension.
                    If InStr(LCase(appPath), ".exe") > 0 Then
                        If Err.Number = 0 Then
                            ' The cache is set before ngen runs, so a compile that fails is not
                            ' retried in this process.
                            MyPathCache = appPath

                            CallNGEN(appPath)


                            Err.Clear()
                        End If
                    End If
                End If
            End If
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Values follow by implicit increment: AutoHive 0, BothHives 1, Bit32 2, bit64 3.
    ''' </summary>
    Public Enum BitHives As Integer
        AutoHive = 0
        BothHives
        Bit32
        bit64
    End Enum

    ''' <summary>
    ''' Runs ngen.exe from the directory of the runtime loaded in this process and blocks until it
    ''' exits; for C:\x\a.exe the arguments are: install "C:\x\a.exe". If ngen.exe is not found,
    ''' nothing is started.
    ''' </summary>
    Private Sub CallNGEN(ByVal TobeCompiled As String)
        On Error Resume Next

        Dim MyFrameworkPathSTR As String = ""
        Dim MyFrameworkNGENpath As String = ""
        Dim ngen As Process = Nothing
        Dim MyGoodPath As String = ""

        If TobeCompiled <> "" And InStr(LCase(TobeCompiled), ".exe") > 0 Then
            If System.IO.File.Exists(TobeCompiled) Then
                If Err.Number = 0 Then
                    MyGoodPath = TobeCompiled

                    MyFrameworkPathSTR = System.Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory()

                    MyFrameworkNGENpath = IO.Path.Combine(MyFrameworkPathSTR, "ngen.exe")
                    Err.Clear()
                    If IO.File.Exists(MyFrameworkNGENpath) Then
                        ngen = New Process()
                        ngen.StartInfo.FileName = MyFrameworkNGENpath
                        ngen.StartInfo.Arguments = "install " & Chr(34) & MyGoodPath & Chr(34)
                        ngen.Start()
                        ngen.WaitForExit()
                        ngen.Dispose()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks for ServiceClient.exe first directly under SelravioPath and then beside this assembly,
    ''' keeping the first hit in MyServiceClientPath.
    ''' </summary>
    Public Sub WarmUpServiceClient()
        On Error Resume Next

        Dim MyServiceClientPath As String = ""

        Dim ServiceClientPathCandidate As String = System.Reflection.Assembly.GetExecutingAssembly().Location

        Err.Clear()

        ' SelravioPath is concatenated as it stands, so it must already end with a backslash.
        If System.IO.File.Exists(SelravioPath & "ServiceClient.exe") Then
            If Err.Number = 0 Then
                MyServiceClientPath = SelravioPath & "ServiceClient.exe"
            End If
        Else
            If ServiceClientPathCandidate <> "" Then

                ' Removes the text after the last backslash: for C:\A\B\svc.exe the last segment
                ' svc.exe has 7 characters, so Left keeps C:\A\B\.
                ServiceClientPathCandidate = Left(ServiceClientPathCandidate, Len(ServiceClientPathCandidate) - Len(Split(ServiceClientPathCandidate, "\")(UBound(Split(ServiceClientPathCandidate, "\")))))
                ServiceClientPathCandidate = ServiceClientPathCandidate & "ServiceClient.exe"

                Err.Clear()
                If System.IO.File.Exists(ServiceClientPathCandidate) Then
                    If Err.Number = 0 Then
                        MyServiceClientPath = ServiceClientPathCandidate
                    End If
                End If
            End If
        End If

        Err.Clear()


        Err.Clear()
    End Sub


    ''' <summary>
    ''' Locks down LorbeNix.exe and ACardSVC.exe, then every executable in their folder, then the
    ''' executables in SelravioCommonPath and its dotNETLibs subfolder.
    ''' </summary>
    Public Sub ProtectServiceFiles()
        On Error Resume Next

        Dim MyGoodPath As String = SelravioPath
        Dim MyGoodCommonPath As String = SelravioCommonPath
        Dim DidProtection As Boolean = False

        If MyGoodPath <> "" Then

            ' Adds the trailing backslash that the file names below are appended to.
            If Right(MyGoodPath, 1) <> "\" Then
                MyGoodPath = MyGoodPath & "\"
            End If

            If System.IO.File.Exists(MyGoodPath & "LorbeNix.exe") Then
                Call PlainHelper.HardenFile(MyGoodPath & "LorbeNix.exe")
                ' For these two files, HardenFile runs before the permission set, while the folder
                ' loops set permissions first; inherited permissions are removed last in both
                ' cases.
                Selravio.Library.SelravioFunctions.SetPermissionsFile_PowerUserONLY(MyGoodPath & "LorbeNix.exe")
                DidProtection = True
                Call PlainHelper.RemoveInheritedPermissions(MyGoodPath & "LorbeNix.exe")
            End If

            If System.IO.File.Exists(MyGoodPath & "ACardSVC.exe") Then
                Call PlainHelper.HardenFile(MyGoodPath & "ACardSVC.exe")
                Selravio.Library.SelravioFunctions.SetPermissionsFile_PowerUserONLY(MyGoodPath & "ACardSVC.exe")
                DidProtection = True
                Call PlainHelper.RemoveInheritedPermissions(MyGoodPath & "ACardSVC.exe")
            End If

        End If

        ' Called with the literal "me" every time, even when SelravioPath is empty.
        Call PlainHelper.HardenFile("me")

        ' The folder sweep runs only if at least one of the two main executables was found, so a
        ' folder without them is left alone.
        If DidProtection = True Then
            Dim di As New IO.DirectoryInfo(MyGoodPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles()
            Dim fi As IO.FileInfo
            If aryFi.Length > 0 Then
                For Each fi In aryFi

                    Dim DirFileFullName As String = fi.FullName
                    ' The extension is the text after the last dot of the full path: a.b.dll gives
                    ' "dll", and a path with no dot yields the whole path, which matches nothing.
                    Dim DirFileNamePathEXT As String = LCase(Trim(Split(DirFileFullName, ".")(UBound(Split(DirFileFullName, ".")))))
                    If DirFileNamePathEXT = "exe" Or DirFileNamePathEXT = "com" Or DirFileNamePathEXT = "dll" Or DirFileNamePathEXT = "ocx" Then
                        Selravio.Library.SelravioFunctions.SetPermissionsFile_PowerUserONLY(DirFileFullName)
                        Call PlainHelper.HardenFile(DirFileFullName)
                        Call PlainHelper.RemoveInheritedPermissions(DirFileFullName)
                    End If
                Next

            End If
        End If

        If MyGoodCommonPath <> "" Then

            If System.IO.Directory.Exists(MyGoodCommonPath) Then
                If Not MyGoodCommonPath.EndsWith("\") Then MyGoodCommonPath = MyGoodCommonPath & "\"
                Dim di As New IO.DirectoryInfo(MyGoodCommonPath)
                Dim aryFi As IO.FileInfo() = di.GetFiles()
                Dim fi As IO.FileInfo
                If aryFi.Length > 0 Then
                    For Each fi In aryFi

                        Dim DirFileFullName As String = fi.FullName
                        Dim DirFileNamePathEXT As String = LCase(Trim(Split(DirFileFullName, ".")(UBound(Split(DirFileFullName, ".")))))
                        If DirFileNamePathEXT = "exe" Or DirFileNamePathEXT = "com" Or DirFileNamePathEXT = "dll" Or DirFileNamePathEXT = "ocx" Then
                            Selravio.Library.SelravioFunctions.SetPermissionsFile_PowerUserONLY(DirFileFullName)
                            Call PlainHelper.HardenFile(DirFileFullName)
                            Call PlainHelper.RemoveInheritedPermissions(DirFileFullName)
                        End If
                    Next

                End If

                ' Builds the subfolder path: C:\Common\ becomes C:\Common\dotNETLibs\.
                If Not MyGoodCommonPath.EndsWith("\") Then MyGoodCommonPath = MyGoodCommonPath & "\"
                MyGoodCommonPath = MyGoodCommonPath & "dotNETLibs"
                If Not MyGoodCommonPath.EndsWith("\") Then MyGoodCommonPath = MyGoodCommonPath & "\"


                Dim di2 As New IO.DirectoryInfo(MyGoodCommonPath)
                Dim aryFi2 As IO.FileInfo() = di2.GetFiles()
                Dim fI2 As IO.FileInfo
                If aryFi2.Length > 0 Then
                    For Each fI2 In aryFi2

                        Dim DirFileFullName As String = fI2.FullName
                        Dim DirFileNamePathEXT As String = LCase(Trim(Split(DirFileFullName, ".")(UBound(Split(DirFileFullName, ".")))))
                        ' Unlike the two loops above, ocx files are not included here.
                        If DirFileNamePathEXT = "exe" Or DirFileNamePathEXT = "com" Or DirFileNamePathEXT = "dll" Then
                            Selravio.Library.SelravioFunctions.SetPermissionsFile_PowerUserONLY(DirFileFullName)
                            Call PlainHelper.HardenFile(DirFileFullName)
                            Call PlainHelper.RemoveInheritedPermissions(DirFileFullName)
                        End If
                    Next

                End If

            End If

        End If

        Err.Clear()
    End Sub

End Module
