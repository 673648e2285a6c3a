Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' The Selravio Credential Provider Monitor service. OnStart does the start-up work of servicehelper,
''' opens the pipe server and runs the card monitor on its own thread; OnStop and OnShutdown end
''' both. Custom commands run as WorkerThread jobs.
''' </summary>
Public Class SelravioCPM
    Inherits ServiceBase

    Private CardMonitor As CSPThread
    Private MonitorThread As Thread
    Private Server As PipeServer

    Public Sub New()
        ServiceName = "SelravioCPM"
        CanShutdown = True
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New SelravioCPM)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        servicehelper.ShutDownWorkerThreads = False
        servicehelper.SetPermissionsAll()
        servicehelper.ProtectServiceFiles()
        servicehelper.DeletePlogTxt()
        servicehelper.FixLanguage()
        servicehelper.RegisterActiveXServer()
        servicehelper.RegisterCredentialProvider()
        servicehelper.UnRegisterCredentialProvider()
        servicehelper.DisableOtherCredentialProvider()
        servicehelper.CheckChangePassword()
        servicehelper.RemoveGINA()
        servicehelper.RemoveSelravioRegistry()
        servicehelper.InstallCadStop()
        servicehelper.StartServices()
        CardMonitor = New CSPThread
        Server = New PipeServer(CardMonitor)
        Server.Start()
        MonitorThread = New Thread(AddressOf CardMonitor.Run) With {.IsBackground = True}
        MonitorThread.Start()
    End Sub

    Protected Overrides Sub OnStop()
        servicehelper.ShutDownWorkerThreads = True
        Server.Stop()
        MonitorThread.Join(10000)
    End Sub

    Protected Overrides Sub OnShutdown()
        OnStop()
    End Sub

    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        Call New Thread(AddressOf New WorkerThread(command).run).Start()
    End Sub
End Class
