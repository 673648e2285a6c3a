Option Explicit On
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports Microsoft.Win32

''' <summary>
''' Byte, text, number, time, registry, event log and file permission helpers. PlainHelperThreadSafe
''' wraps most of them with On Error Resume Next.
''' </summary>
Public Module PlainHelper
    Private ReadOnly RandomGen As New Random()

    ''' <summary>
    ''' Returns the 0-based index of the first Needle in Haystack from StartPos to EndPos (both
    ''' inclusive, -1 = array start or end), or -1 when there is none. IgnoreCase compares letters
    ''' in either case.
    ''' </summary>
    Public Function SearchByteArray(ByVal Haystack() As Byte, ByVal Needle() As Byte, Optional ByVal StartPos As Long = -1, Optional ByVal EndPos As Long = -1, Optional ByVal IgnoreCase As Boolean = False) As Long
        If StartPos < 0 Then StartPos = 0
        If EndPos < 0 Then EndPos = Haystack.Length - 1
        For i As Long = StartPos To EndPos - Needle.Length + 1
            Dim j As Integer = 0
            Do While j < Needle.Length AndAlso (Haystack(i + j) = Needle(j) OrElse IgnoreCase AndAlso LCase(ChrW(Haystack(i + j))) = LCase(ChrW(Needle(j))))
                j += 1
            Loop
            If j = Needle.Length Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' MD5 of the UTF-8 bytes as 32 uppercase hex characters. Throws where FIPS mode forbids MD5.
    ''' </summary>
    Public Function GenerateMD5_HEX(ByVal strSource As String) As String
        Using md As MD5 = MD5.Create()
            Return BitConverter.ToString(md.ComputeHash(Text.Encoding.UTF8.GetBytes(strSource))).Replace("-", "")
        End Using
    End Function

    Public Function IsNumberChar(ByVal ToCheck As Char) As Boolean
        Return ToCheck >= "0"c AndAlso ToCheck <= "9"c
    End Function

    Public Function IsElevated() As Boolean
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Writes to the Application event log; a blank AModule means "Selravio". A missing source is
    ''' created where the rights allow it. Errors are swallowed.
    ''' </summary>
    Public Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
        On Error Resume Next
        If Trim(AModule) = "" Then AModule = "Selravio"
        If Not EventLog.SourceExists(AModule) Then EventLog.CreateEventSource(AModule, "Application")
        EventLog.WriteEntry(AModule, Value, EType, EventID)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Reads "1.5", "1,5", "-2e3" the same in every culture. Text that is no number gives 0 and
    ''' Trouble = True; a number sets Trouble = False.
    ''' </summary>
    Public Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double
        Dim dRet As Double = 0
        Trouble = Not Double.TryParse(Replace(InputString, ",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dRet)
        Return dRet
    End Function

    ''' <summary>
    ''' Invariant text with exactly AfterCommaDigits decimals and no grouping, e.g. 1234.50.
    ''' </summary>
    Public Function Double2Str(ByVal InputVal As Double, Optional ByVal AfterCommaDigits As Integer = 2) As String
        Return InputVal.ToString("F" & AfterCommaDigits, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A new GUID on each call, uppercase in braces: {XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}.
    ''' </summary>
    Public Function GUIDstr() As String
        Return Guid.NewGuid().ToString("B").ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Hive is the whole value path, e.g. "HKLM\Software\Foo\Value" (HKLM, HKCU, HKCR, HKU or the
    ''' long names); a trailing "\" means the key's default value. Get returns "" when the value is
    ''' absent; Set creates missing keys and stores a DWORD with ForceAsDword, else a string.
    ''' </summary>
    Public Property RegistryRW_STR(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False, Optional ByVal ForceAsDword As Boolean = False) As String
        Get
            Using rk As RegistryKey = OpenRegKey(Hive, Force32Bit, False)
                If rk Is Nothing Then Return ""
                Return CStr(rk.GetValue(Mid(Hive, InStrRev(Hive, "\") + 1), ""))
            End Using
        End Get
        Set(ByVal value As String)
            Using rk As RegistryKey = OpenRegKey(Hive, Force32Bit, True)
                rk.SetValue(Mid(Hive, InStrRev(Hive, "\") + 1), If(ForceAsDword, CObj(CInt(value)), value), If(ForceAsDword, RegistryValueKind.DWord, RegistryValueKind.String))
            End Using
        End Set
    End Property

    Private Function OpenRegKey(ByVal ValuePath As String, ByVal Force32Bit As Boolean, ByVal Create As Boolean) As RegistryKey
        Dim sKey As String = Left(ValuePath, InStrRev(ValuePath, "\") - 1)
        Dim sHive As String = Split(sKey, "\")(0)
        Dim rh As RegistryHive
        Select Case UCase(sHive)
            Case "HKLM", "HKEY_LOCAL_MACHINE" : rh = RegistryHive.LocalMachine
            Case "HKCU", "HKEY_CURRENT_USER" : rh = RegistryHive.CurrentUser
            Case "HKCR", "HKEY_CLASSES_ROOT" : rh = RegistryHive.ClassesRoot
            Case "HKU", "HKEY_USERS" : rh = RegistryHive.Users
        End Select
        Using rkBase As RegistryKey = RegistryKey.OpenBaseKey(rh, If(Force32Bit, RegistryView.Registry32, RegistryView.Default))
            Return If(Create, rkBase.CreateSubKey(Mid(sKey, Len(sHive) + 2)), rkBase.OpenSubKey(Mid(sKey, Len(sHive) + 2)))
        End Using
    End Function

    Public Function SecondsFromMidnight() As Long
        Return Now.TimeOfDay.Ticks \ TimeSpan.TicksPerSecond
    End Function

    ''' <summary>
    ''' A random number from 0 to toVal, both included.
    ''' </summary>
    Public Function RandomNumberFromTo(ByVal toVal As Integer) As Integer
        SyncLock RandomGen
            Return RandomGen.Next(0, toVal + 1)
        End SyncLock
    End Function

    Public Function CoreCount() As Integer
        Return Environment.ProcessorCount
    End Function

    Public Function MinuteOfDay() As Integer
        Return CInt(Now.TimeOfDay.Ticks \ TimeSpan.TicksPerMinute)
    End Function

    ''' <summary>
    ''' Gives Administrators and SYSTEM full control and Users read and execute on the file; "me"
    ''' means the running program. Windows only: elsewhere the ACL calls throw.
    ''' </summary>
    Public Sub HardenFile(ByVal FilePath As String)
        If LCase(FilePath) = "me" Then FilePath = If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetExecutingAssembly()).Location
        Dim fs As FileSecurity = IO.File.GetAccessControl(FilePath)
        Dim Allow = Sub(sid As WellKnownSidType, rights As FileSystemRights) fs.SetAccessRule(New FileSystemAccessRule(New SecurityIdentifier(sid, Nothing), rights, AccessControlType.Allow))
        Allow(WellKnownSidType.BuiltinAdministratorsSid, FileSystemRights.FullControl)
        Allow(WellKnownSidType.LocalSystemSid, FileSystemRights.FullControl)
        Allow(WellKnownSidType.BuiltinUsersSid, FileSystemRights.ReadAndExecute)
        IO.File.SetAccessControl(FilePath, fs)
    End Sub

    ''' <summary>
    ''' Stops the file inheriting permissions and drops the inherited ones, keeping the explicit
    ''' ones. Windows only: elsewhere the ACL calls throw.
    ''' </summary>
    Public Sub RemoveInheritedPermissions(ByVal FilePath As String)
        Dim fs As FileSecurity = IO.File.GetAccessControl(FilePath)
        fs.SetAccessRuleProtection(True, False)
        IO.File.SetAccessControl(FilePath, fs)
    End Sub
End Module
