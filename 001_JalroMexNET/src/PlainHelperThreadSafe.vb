' Wraps helper routines from PlainHelper and StringModule behind shared members. Most of them run
' under On Error Resume Next, so a failing call gives the default of its return type (0, False or
' Nothing) instead of throwing. Log output carries the managed thread id, and WriteEventLog4Solar
' also adds the process id, so entries from concurrent writers can be told apart. Logge writes its
' own text files, one per process and thread.
Option Explicit On
<Serializable()> Public Class PlainHelperThreadSafe

    Public Shared Function GenerateMD5_HEX(ByVal strSource As String) As String

        ' This wrapper has no On Error statement, so an exception from PlainHelper.GenerateMD5_HEX
        ' reaches the caller; Err.Clear only resets any earlier Err state.
        Err.Clear()
        Return PlainHelper.GenerateMD5_HEX(strSource)
    End Function


    Public Shared ReadOnly Property IsNumberChar(ByVal ToCheck As Char) As Boolean
        Get
            On Error Resume Next
            Return PlainHelper.IsNumberChar(ToCheck)
        End Get
    End Property
    Public Shared ReadOnly Property IsElevated As Boolean
        Get
            On Error Resume Next
            Return PlainHelper.IsElevated
        End Get
    End Property
    ''' <summary>
    ''' Prefixes the managed thread id, so thread 7 logging "started" writes "7: started". Source,
    ''' type and id are passed through unchanged.
    ''' </summary>
    Public Shared Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information, Optional EventID As Integer = 0)
        On Error Resume Next
        PlainHelper.WriteEventLog(Threading.Thread.CurrentThread.ManagedThreadId & ": " & Value, AModule, EType, EventID)
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Writes only non-blank messages that pass a filter: any EventID below 1000, the ids 5011,
    ''' 5050, 9001 and 9002, or any text containing "procsessing took" in any letter case, spelled
    ''' as in the code. For example, id 2000 with "Procsessing took 4s" is logged, but id 2000 with
    ''' "done" is not. The text gets a "pid:tid: " prefix and always goes to source "Selravio" as
    ''' Information.
    ''' </summary>
    Public Shared Sub WriteEventLog4Solar(ByVal Value As String, Optional EventID As Integer = 0)
        On Error Resume Next
        Dim bDo As Boolean = False
        If Trim(Value) <> "" Then
            If EventID < 1000 Then bDo = True
            If EventID = 5011 Then bDo = True
            If InStr(LCase(Value), LCase("Procsessing took")) > 0 Then bDo = True
            If EventID = 9001 Then bDo = True
            If EventID = 9002 Then bDo = True
            If EventID = 5050 Then bDo = True
            If bDo Then
                PlainHelper.WriteEventLog(Diagnostics.Process.GetCurrentProcess.Id & ":" & Threading.Thread.CurrentThread.ManagedThreadId & ": " & Value, "Selravio", EventLogEntryType.Information, EventID)
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Trouble is ByRef and passed straight on, so the caller sees whatever flag
    ''' PlainHelper.Str2Double sets. If that call throws, the result is 0.
    ''' </summary>
    Public Shared Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double
        On Error Resume Next
        Return PlainHelper.Str2Double(InputString, Trouble)
    End Function
    Public Shared Function Double2Str(ByVal InputVal As Double, Optional ByVal AfterCommaDigits As Integer = 2) As String
        On Error Resume Next
        Return PlainHelper.Double2Str(InputVal, AfterCommaDigits)
    End Function
    Public Shared ReadOnly Property GUIDstr As String
        Get
            On Error Resume Next
            Return PlainHelper.GUIDstr
        End Get
    End Property
    ''' <summary>
    ''' The getter swallows errors and yields Nothing, but the setter has no error handler, so a
    ''' failed registry write throws to the caller.
    ''' </summary>
    Public Shared Property RegistryRW_STR(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False, Optional ByVal ForceAsDword As Boolean = False) As String
        Get
            On Error Resume Next
            Return PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword)
        End Get
        Set(ByVal value As String)
            PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword) = value
        End Set
    End Property
    Public Shared Function Base64ToHEX(ByVal Base64Number As String) As String
        On Error Resume Next
        Return StringModule.Base64ToHEX(Base64Number)
    End Function
    Public Shared Function Base64ToBA(ByVal Base64Number As String) As Byte()
        On Error Resume Next
        Return StringModule.Base64ToBA(Base64Number)
    End Function
    Public Shared Function Base64ToInteger(ByVal Base64Number As String) As Long
        On Error Resume Next
        Return StringModule.Base64ToInteger(Base64Number)
    End Function
    Public Shared ReadOnly Property SecondsFromMidnight As Long
        Get
            On Error Resume Next
            Return PlainHelper.SecondsFromMidnight
        End Get
    End Property
    ''' <summary>
    ''' Appends one entry under c:\log, creating the folder when absent, and prefixes the text with
    ''' SecondsFromMidnight. Blank text writes nothing. The function returns True on every path, so
    ''' it does not report whether the write happened.
    ''' </summary>
    Public Shared Function Logge(ByVal was As String, Optional ByVal LogPath As String = "") As Boolean
        On Error Resume Next
        Dim sFile As String
        Dim sLFrom As String = ""
        Logge = True
        sFile = ""
        ' A LogPath with neither "\" nor ":" is used as a file-name tag rather than a folder. With
        ' process 1234, thread 7 and LogPath "import", the file is c:\log\1234_7_import.txt.
        If LogPath <> "" Then
            If InStr(LogPath, "\") = 0 Then
                If InStr(LogPath, ":") = 0 Then
                    sLFrom = LogPath
                    LogPath = ""
                End If
            End If
        End If
        LogPath = "c:\log"
        If LogPath <> "" And Trim(was) <> "" Then
            was = SecondsFromMidnight & ": " & was
            If Right(LogPath, 1) <> "\" Then
                LogPath = LogPath & "\"
            End If
            If IO.Directory.Exists(LogPath) = False Then
                IO.Directory.CreateDirectory(LogPath)
            End If
            If IO.Directory.Exists(LogPath) Then
                If Right(LogPath, 1) <> "\" Then
                    LogPath = LogPath & "\"
                End If
                If Trim(sLFrom) = "" Then
                    sFile = LogPath & Process.GetCurrentProcess.Id & "_" & Threading.Thread.CurrentThread.ManagedThreadId & ".txt"
                Else
                    sFile = LogPath & Process.GetCurrentProcess.Id & "_" & Threading.Thread.CurrentThread.ManagedThreadId & "_" & sLFrom & ".txt"
                End If
                ' A CRLF is added only when the text does not already end with one, so every
                ' appended entry ends with a line break.
                If Right(was, 2) <> vbCrLf Then
                    was = was & vbCrLf
                End If
                IO.File.AppendAllText(sFile, was)
            End If
        End If
        Err.Clear()
    End Function
    Public Shared ReadOnly Property RandomNumberFromTo(ByVal toVal As Integer) As Integer
        Get
            On Error Resume Next
            Return PlainHelper.RandomNumberFromTo(toVal)
        End Get
    End Property
    Public Shared ReadOnly Property CoreCount As Integer
        Get
            On Error Resume Next
            Return PlainHelper.CoreCount
        End Get
    End Property
    Public Shared ReadOnly Property MinuteOfDay As Integer
        Get
            On Error Resume Next
            Return PlainHelper.MinuteOfDay
        End Get
    End Property
End Class
