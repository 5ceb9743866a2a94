Namespace EvteViaService
<System.ComponentModel.RunInstaller(True)> Partial Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Private serviceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Private serviceInstaller1 As System.ServiceProcess.ServiceInstaller

    Private Sub InitializeComponent()
        Me.serviceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.serviceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        Me.serviceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.serviceProcessInstaller1.Password = Nothing
        Me.serviceProcessInstaller1.Username = Nothing
        Me.serviceInstaller1.DisplayName = "ICDAS2.1 Local Service"
        Me.serviceInstaller1.ServiceName = "ICDAS2.1LocalService"
        Me.serviceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.serviceProcessInstaller1, Me.serviceInstaller1})
    End Sub
End Class
End Namespace
