Imports Selravio.Library

''' <summary>
''' Members of servicehelper that the parts in the build use and that only the left-out versions
''' (servicehelper.RegReadAndPermissions.OtherVersion.vb, servicehelper.UcnAndSessions.OtherVersion.vb)
''' or nothing held.
''' </summary>
Partial Module servicehelper

    Private SetPermissionsAllLast As String
    Private SetPermissionsUserPassDone As String
    Private SetPermissionsCredentialStoreDone As String

    Public UCNCardReader As String
    Private UCNCache As String
    Private UCNLock As Boolean
    Private UCNTCache As String
    Private UCNTCacheSeconds As String

    ''' <summary>
    ''' Set by the service's OnStop and OnShutdown so CSPThread leaves its loop within one pass.
    ''' </summary>
    Public ShutDownWorkerThreads As Boolean = False

    ''' <summary>
    ''' Users ("DOMAIN\user") whose card logon is watched; may be Nothing.
    ''' </summary>
    Public UserToBeMonitored() As String

    Private Declare Function GetUserDefaultLangID Lib "kernel32" () As Short

    ''' <summary>
    ''' Takes a logged-off user out of UserToBeMonitored; the name matches without regard to case.
    ''' </summary>
    Public Sub RemoveUser(ByVal UserPath As String)
        On Error Resume Next
        UserToBeMonitored = Array.FindAll(UserToBeMonitored, Function(u) LCase(Trim(u)) <> LCase(Trim(UserPath)))
        Err.Clear()
    End Sub

    ''' <summary>
    ''' The folder of the running program, where the product's files lie.
    ''' </summary>
    Public Function GetAppPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>
    ''' The install folder, always ending in "\".
    ''' </summary>
    Public ReadOnly Property SelravioPath As String
        Get
            If Right(GetAppPath(), 1) = "\" Then Return GetAppPath()
            Return GetAppPath() & "\"
        End Get
    End Property

    Public ReadOnly Property SelravioCommonPath As String
        Get
            Return get_commondir()
        End Get
    End Property

    ''' <summary>
    ''' Seconds the ServiceClient prompt waits: LogOffTimeOut under the StandardHive key or CSP key,
    ''' like RemoveAction. 0 when unset; AskCard2bePutBack then uses 10.
    ''' </summary>
    Public ReadOnly Property LogOffTimeOut As Integer
        Get
            Return CSPValue("LogOffTimeOut", 0)
        End Get
    End Property

    ''' <summary>
    ''' How many times longer the prompt may run when the user asks for more time; 1 when unset.
    ''' </summary>
    Public ReadOnly Property LogOffTimeOutFactor As Integer
        Get
            Return CSPValue("LogOffTimeOutFactor", 1)
        End Get
    End Property

    Private Function CSPValue(ByVal ValueName As String, ByVal DefaultValue As Integer) As Integer
        On Error Resume Next
        Dim Basepath As String = Trim(RegRead("HKLM\Software\Selravio\RKK\StandardHive", BitHives.Bit32))
        If Basepath = "" Or InStr(Basepath, "\") = 0 Then Basepath = "HKLM\SOFTWARE\Selravio\CSP"
        CSPValue = DefaultValue
        CSPValue = CInt(RegRead(Basepath & "\" & ValueName, BitHives.Bit32))
        Err.Clear()
    End Function

    ''' <summary>
    ''' The ini file that queues a command for job 130 ([global] command, commandlock).
    ''' </summary>
    Public ReadOnly Property CredentialServiceIni As String
        Get
            Return SelravioPath & "CredentialService.ini"
        End Get
    End Property

    ''' <summary>
    ''' Writes to the Application event log; a blank source means the service's own.
    ''' </summary>
    Public Sub WriteEventLog(ByVal Message As String, ByVal Source As String, ByVal EntryType As EventLogEntryType, ByVal EventID As Integer)
        If Trim(Source) = "" Then Source = "Selravio Credential Provider Monitor"
        JalroMex.NET.PlainHelper.WriteEventLog(Message, Source, EntryType, EventID)
    End Sub

    Public Function Left(ByVal Text As String, ByVal Length As Integer) As String
        Return Strings.Left(Text, Length)
    End Function

    Public Function Right(ByVal Text As String, ByVal Length As Integer) As String
        Return Strings.Right(Text, Length)
    End Function
End Module
