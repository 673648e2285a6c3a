' Registers and unregisters COM servers and type libraries, either machine-wide or per user.
' Per-user mode overrides HKEY_CLASSES_ROOT for the whole process with a handle to an
' HKEY_CURRENT_USER subkey, so registry writes made by a DLL's self-registration land under HKCU;
' passing "null" restores the default mapping. RegisterServer brackets the DllRegisterServer or
' DllUnregisterServer call with that override and its reversal. RegisterTLib sets the
' OAPERUSERTLIBREG process variable and the override before calling the oleaut32 type-library
' functions. Native functions are bound statically through Declare and DllImport, or at run time
' through QuickInvoke.
Option Explicit On

Imports System.Runtime.InteropServices.ComTypes
Imports System.Runtime.InteropServices

<Serializable()> Public Class RegCOMServer

    <DllImport("advapi32.dll", EntryPoint:="RegOverridePredefKey", SetLastError:=True)> Private Shared Function RegOverridePredefKey(ByVal hkey As Integer, ByVal hnewKey As Integer) As Integer
    End Function
    <DllImport("oleaut32.dll", PreserveSig:=False, CharSet:=CharSet.Unicode)> Private Overloads Shared Function LoadTypeLibEx(ByVal strTypeLibName As String,
    ByVal regKind As RegKind, <MarshalAs(UnmanagedType.Interface)> ByRef typeLib As Object) As Integer
    End Function
    ''' <summary>
    ''' The ANSI entry point is used, so lpSubKey is marshalled as an ANSI string.
    ''' </summary>
    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" _
   Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Private Const HKEY_CURRENT_USER As Integer = &H80000001
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const KEY_QUERY_VALUE As Integer = &H1
    Private Const KEY_READ As Integer = &H19
    Private Const KEY_ALL_ACCESS As Integer = &H3F
    Private Const ERROR_SUCCESS As Short = 0
    Private Declare Unicode Function LoadTypeLib Lib "oleaut32.dll" ( _
 ByVal szFile As String, _
 ByRef TPpTypeLib As ITypeLib) As Integer
    Private Declare Unicode Function RegisterTypeLib Lib "oleaut32.dll" ( _
ByVal ptlib As ITypeLib2, _
ByVal szFullPath As String, _
ByVal szHelpDir As String) As Integer
    Private Declare Unicode Function UnRegisterTypeLib Lib "oleaut32.dll" ( _
    ByRef LibID As Guid, _
    ByVal nVerMajor As Short, _
    ByVal nVerMinor As Short, _
    ByVal lCID As Integer, _
    ByVal tSysKind As System.Runtime.InteropServices.ComTypes.SYSKIND) _
    As Integer
    Private Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As IntPtr) As Integer

    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As IntPtr

    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr

    Private Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As IntPtr, ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As UIntPtr, ByVal lParam As IntPtr) As Integer

    ''' <summary>
    ''' Returns True only when the override call reports ERROR_SUCCESS; an empty subkey falls back
    ''' to Software\Classes. The override affects the whole process and stays until it is reversed
    ''' with "null", so a caller that maps must also unmap.
    ''' </summary>
    Public Function MapHKCLasses2HKCU(Optional HKCUSubKey As String = "Software\Classes") As Boolean
        On Error Resume Next
        Dim hKey As Integer = 0
        Dim iresult As Integer = 0
        Dim bReturn As Boolean = False
        If HKCUSubKey = "" Then
            HKCUSubKey = "Software\Classes"
        End If
        ' Passing 0 as the new key restores HKEY_CLASSES_ROOT to its default mapping for this
        ' process.
        If LCase(HKCUSubKey) = "null" Then
            iresult = RegOverridePredefKey(HKEY_CLASSES_ROOT, 0)
            RegCloseKey(hKey)
            If iresult = ERROR_SUCCESS Then
                bReturn = True
            End If
        Else
            SetOAPERUSERTLIBREG()
            ' The subkey must already exist under HKCU and open with full access; otherwise hKey
            ' stays 0 and nothing is overridden.
            iresult = RegOpenKeyEx(HKEY_CURRENT_USER, HKCUSubKey, 0, KEY_ALL_ACCESS, hKey)
            If hKey <> 0 And iresult = ERROR_SUCCESS Then
                iresult = RegOverridePredefKey(HKEY_CLASSES_ROOT, hKey)
                ' The opened handle is closed right after the override call; the status checked
                ' next is the override's.
                RegCloseKey(hKey)
                If iresult = ERROR_SUCCESS Then
                    bReturn = True
                End If
            End If
        End If


        Err.Clear()
        Return bReturn
    End Function
    ''' <summary>
    ''' Returns True when the variable already reads "1" (unless ForceIT is set) or reads "1" after
    ''' being set. The final read checks only the process-level value, even when ForAllProcesses
    ''' also writes the user-level one.
    ''' </summary>
    Private Function SetOAPERUSERTLIBREG(Optional ForAllProcesses As Boolean = False, Optional ForceIT As Boolean = False) As Boolean
        Dim strReg As String = ""
        Dim bReturn As Boolean = False
        strReg = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
        If strReg <> "1" Or ForceIT Then
            Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.Process)
            If ForAllProcesses Then
                Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.User)
            End If
            strReg = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
            If strReg = "1" Then
                bReturn = True
            End If
        Else
            bReturn = True
        End If
        Return bReturn
    End Function
    ''' <summary>
    ''' Loads the type library in strFile and registers it, or, when bRegister is False, unregisters
    ''' it by the identity stored inside the library. It first sets OAPERUSERTLIBREG and maps HKCR
    ''' to HKCU\Software\Classes, and leaves that mapping in place. Returns True only for an HRESULT
    ''' of 0; a missing file or a failed load gives False.
    ''' </summary>
    Private Function RegisterTLib(ByVal strFile As String, ByVal bRegister As Boolean) As Boolean
        Dim bReturn As Boolean
        Dim iResult As Integer
        Dim iTypeLib As ITypeLib2 = Nothing
        On Error Resume Next
        SetOAPERUSERTLIBREG()
        MapHKCLasses2HKCU()
        If My.Computer.FileSystem.FileExists(strFile) = False Then
            Return False
        End If
        iResult = LoadTypeLib(strFile, iTypeLib)
        If iResult = 0 Then
            If bRegister = True Then
                ' vbNullString passes no help directory.
                iResult = RegisterTypeLib(iTypeLib, strFile, vbNullString)
                If iResult = 0 Then
                    bReturn = True
                Else
                    bReturn = False
                End If
            Else
                ' Unregistering needs the library's GUID, major and minor version, locale and
                ' system kind. They are read from the TLIBATTR block, which must be handed back
                ' with ReleaseTLibAttr after use.
                Dim pTypLibAttr As IntPtr
                iTypeLib.GetLibAttr(pTypLibAttr)
                Dim pTLA As System.Runtime.InteropServices.ComTypes.TYPELIBATTR = Marshal.PtrToStructure(pTypLibAttr, GetType(System.Runtime.InteropServices.ComTypes.TYPELIBATTR))
                iResult = UnRegisterTypeLib(pTLA.guid, pTLA.wMajorVerNum, pTLA.wMinorVerNum, pTLA.lcid, pTLA.syskind)

                iTypeLib.ReleaseTLibAttr(pTypLibAttr)
                If iResult = 0 Then
                    bReturn = True
                Else
                    bReturn = False
                End If

            End If
        Else
            bReturn = False
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Resolves the oleaut32 export at run time through QuickInvoke; a return value of 0 counts as
    ''' success, no return value (export missing or the call failed) as failure.
    ''' </summary>
    Public Function OaEnablePerUserRegistration() As Boolean
        On Error Resume Next
        Dim hr As Object = QuickInvoke("oleaut32.dll", "OaEnablePerUserTLibRegistration", GetType(RegCOMServer.OaEnablePerUserTLibRegistration))
        Return hr IsNot Nothing AndAlso CBool(hr = 0)
    End Function
    ''' <summary>
    ''' Loads FileName, finds MethodName, wraps the address in a delegate of DelegateFunctionType,
    ''' calls it, then unloads the library. It returns the call's result, or Nothing when the DLL or
    ''' export is missing or the call throws. The delegate type must take no parameters, because an
    ''' empty argument array is passed.
    ''' </summary>
    Private Function QuickInvoke(ByVal FileName As String, ByVal MethodName As String, ByVal DelegateFunctionType As Type) As Object
        On Error Resume Next
        Dim procAddress As IntPtr = IntPtr.Zero
        Dim libAddress As IntPtr = IntPtr.Zero
        Dim result As Object = Nothing
        libAddress = LoadLibrary(FileName)
        If libAddress <> IntPtr.Zero Then
            procAddress = GetProcAddress(libAddress, MethodName)
            If procAddress <> IntPtr.Zero Then
                result = Marshal.GetDelegateForFunctionPointer(procAddress, DelegateFunctionType).DynamicInvoke(New Object(-1) {})
            End If
            ' The library is freed as soon as the call returns, so the function pointer is not
            ' valid afterwards and is not kept.
            FreeLibrary(libAddress)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Loads the DLL, calls its DllRegisterServer or DllUnregisterServer export, and returns True
    ''' only when the export exists and returns 0. With RegisterGlobally False, HKCR is first mapped
    ''' to HKCU\Software\Classes so the DLL's writes land per user. The ByRef arguments are never
    ''' changed.
    ''' </summary>
    Public Function RegisterServer(ByRef DllServerPath As String, ByRef bRegister As Boolean, Optional ByVal RegisterGlobally As Boolean = True) As Boolean
        Dim bHKCRMapped As Boolean = False
        Dim libPtr As IntPtr
        Dim entryPtr As IntPtr
        Dim res As Boolean = False
        If RegisterGlobally = False Then
            MapHKCLasses2HKCU("Software\Classes")
            bHKCRMapped = True
        End If

        Try
            libPtr = LoadLibrary(DllServerPath)
            If bRegister = True Then
                entryPtr = GetProcAddress(libPtr, "DllRegisterServer")
            Else
                entryPtr = GetProcAddress(libPtr, "DllUnregisterServer")
            End If
            ' The export is reached through CallWindowProc with every argument zero, and the value
            ' it returns is read as the HRESULT.
            If entryPtr <> IntPtr.Zero AndAlso CallWindowProc(entryPtr, 0, 0, 0, 0) = 0 Then
                res = True
            Else
                res = False
            End If
        Catch ex As Exception
            ' bHKCRMapped is cleared before each undo, so whichever of Catch, Finally or the final
            ' check runs first restores HKCR once, and the others skip it.
            If bHKCRMapped = True Then
                bHKCRMapped = False
                MapHKCLasses2HKCU("null")
            End If
        Finally
            Try
                If libPtr <> IntPtr.Zero Then FreeLibrary(libPtr)

                If bHKCRMapped = True Then
                    bHKCRMapped = False
                    MapHKCLasses2HKCU("null")
                End If

            Catch ex2 As Exception
                If bHKCRMapped = True Then
                    bHKCRMapped = False
                    MapHKCLasses2HKCU("null")
                End If
            End Try
        End Try
        If bHKCRMapped = True Then
            bHKCRMapped = False
            MapHKCLasses2HKCU("null")
        End If
        Return res
    End Function

    Private Delegate Function DllSelfRegister() As Integer
    ''' <summary>
    ''' Signature of the no-argument oleaut32 export that OaEnablePerUserRegistration calls through
    ''' QuickInvoke.
    ''' </summary>
    Private Delegate Function OaEnablePerUserTLibRegistration() As Integer
    ''' <summary>
    ''' Mirrors the REGKIND values taken by LoadTypeLibEx.
    ''' </summary>
    Private Enum RegKind
        RegKind_Default = 0
        RegKind_Register = 1
        RegKind_None = 2
    End Enum
End Class
