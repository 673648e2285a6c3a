Imports Xunit

' The tests share the store, the servicehelper caches and the pipe: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' HKCU lies under the HOME that test.runsettings gives the host; HKLM and the event log go there
' too, as Mono reads these variables at their first use.
Friend Module TestEnv
    Friend ReadOnly Home As String = Init()

    Private Function Init() As String
        Dim h As String = Environment.GetEnvironmentVariable("HOME")
        If Not h.EndsWith("/obj/testhome") Then Throw New InvalidOperationException("HOME is not the test home: " & h)
        If IO.Directory.Exists(h) Then IO.Directory.Delete(h, True)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", h & "/registry")
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & h & "/eventlog")
        ' German, before get_language caches the language for the process.
        servicehelper.RegWrite("HKCU\SOFTWARE\Selravio\pdf\language", 0)
        Return h
    End Function

    Friend Function EventLogText() As String
        Dim d As String = Home & "/eventlog/Application"
        If Not IO.Directory.Exists(d) Then Return ""
        Return String.Join(vbLf, IO.Directory.GetFiles(d, "*.log").Select(AddressOf IO.File.ReadAllText))
    End Function

    Friend Function WaitFor(Condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 100
            If Condition() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return Condition()
    End Function
End Module
