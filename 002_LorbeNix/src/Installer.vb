Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports Microsoft.Win32

<RunInstaller(True)> Partial Public Class Installer

    Inherits System.Configuration.Install.Installer
    ''' <summary>
    ''' Both installers are created in the constructor. The process installer sets the service to
    ''' run as LocalSystem.
    ''' </summary>
    Private spi As ServiceProcessInstaller = Nothing
    Private si As ServiceInstaller = Nothing

    Public Sub New()
        MyBase.New()


        ' Create an instance of a ServiceProcessInstaller.
        spi = New ServiceProcessInstaller

        ' Set the privileges.
        spi.Account = ServiceAccount.LocalSystem

        ' Create an instance of a ServiceInstaller.
        si = New ServiceInstaller

        ' Set the ServiceName, StartType and DisplayName properties.
        si.ServiceName = "AloahasidAuthenticationProviderService"
        si.StartType = ServiceStartMode.Automatic
        si.DisplayName = "Selravio Mini Loginscreen"
        'Add installers to collection.
        Installers.Add(si)
        ' Adding both installers makes installation create the service registry key that the
        ' AfterInstall handler opens by the same name.
        Installers.Add(spi)

    End Sub

    ''' <summary>
    ''' After installation, the service's Start value is set to 2 (automatic) and DelayedAutoStart
    ''' to 1, so Windows starts the service with a delay after boot. The service is then started at
    ''' once and the application exits. Any failure, such as the key not opening, is swallowed
    ''' without notice.
    ''' </summary>
    Private Sub Installer_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.AfterInstall
        Try
            Dim sc As ServiceController = Nothing
            Dim tmpBuffer As Byte() = {0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 192, 212, 166, 0}
            Dim serviceName1 As String = "AloahasidAuthenticationProviderService"
            Dim regk As RegistryKey
            regk = My.Computer.Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Services\AloahasidAuthenticationProviderService", True)
            regk.SetValue("Start", 2)
            regk.SetValue("DelayedAutoStart", 1)
            regk.Close()

            sc = New ServiceController(serviceName1)
            sc.Start()

            ' Application.Exit ends the Windows Forms message loops of the running process.
            Application.Exit()

        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' After uninstall, the handler builds a controller for the service name and exits the
    ''' application. Any exception is ignored.
    ''' </summary>
    Private Sub Installer_AfterUnInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.AfterUninstall
        Try
            Dim sc As ServiceController = Nothing
            Dim serviceName1 As String = "AloahasidAuthenticationProviderService"
            sc = New ServiceController(serviceName1)

            Application.Exit()

        Catch ex As System.Exception
        End Try
    End Sub

End Class
