''' <summary>
''' State shared between the service's threads and, through the pipe server, other processes. Every
''' value lives in one MyStack under its name, followed by the session id where there is one, e.g.
''' "StopActionSub2". The pipe's get:/add:/remove: requests read and change the same store.
''' </summary>
Public Module OOPCache
    Public ReadOnly Stack As New MyStack

    ''' <summary>
    ''' The session the service itself runs in; DoAction and StopAction use it for a negative id.
    ''' </summary>
    Public ReadOnly Property Session_ID As Integer
        Get
            Return Process.GetCurrentProcess.SessionId
        End Get
    End Property

    Public Property Value(ByVal Name As String) As String
        Get
            SyncLock Stack
                Return Trim(Stack.GetByID(Name))
            End SyncLock
        End Get
        Set(ByVal NewValue As String)
            SyncLock Stack
                Stack(Name) = NewValue
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property ForceAskCard2bePutBackAnswer As String
        Get
            Return Value("ForceAskCard2bePutBackAnswer")
        End Get
    End Property

    Public Property ExitLooper As Boolean
        Get
            Return Value("ExitLooper") = "true"
        End Get
        Set(ByVal NewValue As Boolean)
            Value("ExitLooper") = LCase(NewValue)
        End Set
    End Property

    Public Property StopActionSub(ByVal SessionID As Integer) As String
        Get
            Return Value("StopActionSub" & SessionID)
        End Get
        Set(ByVal NewValue As String)
            Value("StopActionSub" & SessionID) = NewValue
        End Set
    End Property

    Public Property ActionSub(ByVal SessionID As Integer) As String
        Get
            Return Value("ActionSub" & SessionID)
        End Get
        Set(ByVal NewValue As String)
            Value("ActionSub" & SessionID) = NewValue
        End Set
    End Property

    Public Property MaxTime(ByVal SessionID As Integer) As String
        Get
            Return Value("MaxTime" & SessionID)
        End Get
        Set(ByVal NewValue As String)
            Value("MaxTime" & SessionID) = NewValue
        End Set
    End Property

    Public Property AskCardToBePutBackStartSeconds2012(ByVal SessionID As Integer) As Long
        Get
            Return Val(Value("AskCardToBePutBackStartSeconds2012" & SessionID))
        End Get
        Set(ByVal NewValue As Long)
            Value("AskCardToBePutBackStartSeconds2012" & SessionID) = CStr(NewValue)
        End Set
    End Property
End Module
