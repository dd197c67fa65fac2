''' <summary>
''' Registers a Windows service named CTService, and installation tools find this class through
''' RunInstaller(True). The constructor sets the process installer to run the service under
''' LocalSystem and the service installer to start it automatically, then adds both to Installers so
''' they run together.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class MyProjectInstaller
    Inherits System.Configuration.Install.Installer

    Private serviceInstaller1 As System.ServiceProcess.ServiceInstaller
    Private processInstaller As System.ServiceProcess.ServiceProcessInstaller

    Public Sub New()
        MyBase.New()

        Me.processInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.serviceInstaller1 = New System.ServiceProcess.ServiceInstaller()

        Me.processInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.serviceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic

        Me.serviceInstaller1.ServiceName = "CTService"


        Me.Installers.Add(serviceInstaller1)
        Me.Installers.Add(processInstaller)
    End Sub


End Class
