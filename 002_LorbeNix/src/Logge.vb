Imports Selravio.Library

''' <summary>
''' Debug log of the service. Lines are written only while HKLM\Software\Selravio\pdf\debug or
''' HKLM\Software\Selravio\CSP\debug is "1", to alocsp.&lt;pid&gt;.plog.txt in the 32-bit system
''' folder, the file DeletePlogTxt removes when debugging is off. Each line starts with the seconds
''' since midnight. All threads share one writer.
''' </summary>
Public Module Logge
    Private LogWriter As IO.StreamWriter
    Private ReadOnly LogLock As New Object

    Public Sub logge(ByVal Text As String)
        Try
            If servicehelper.RegRead("HKLM\Software\Selravio\pdf\debug") <> "1" And servicehelper.RegRead("HKLM\Software\Selravio\CSP\debug") <> "1" Then Exit Sub
            SyncLock LogLock
                If LogWriter Is Nothing Then
                    Dim sysdir As String = SelravioFunctions.SystemDir(32)
                    If sysdir = "" Then Exit Sub
                    LogWriter = New IO.StreamWriter(sysdir & "alocsp." & Process.GetCurrentProcess.Id & ".plog.txt", True) With {.AutoFlush = True}
                End If
                LogWriter.WriteLine(JalroMex.NET.PlainHelper.SecondsFromMidnight & ": " & Text)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Closes the log file; the next logge opens it again.
    ''' </summary>
    Public Sub UnloadLogModule()
        SyncLock LogLock
            If LogWriter IsNot Nothing Then LogWriter.Close()
            LogWriter = Nothing
        End SyncLock
    End Sub
End Module
