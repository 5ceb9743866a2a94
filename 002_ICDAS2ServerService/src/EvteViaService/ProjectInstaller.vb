Imports System.ComponentModel
Imports System.Configuration.Install

Namespace EvteViaService

    ''' <summary>
    ''' Installs ICDAS2.1ServerService under LocalSystem with automatic start; that account needs no
    ''' user name or password.
    ''' </summary>
    <RunInstaller(True)> Public Class ProjectInstaller
        Inherits System.Configuration.Install.Installer

        ''' <summary>
        ''' Constructing the object runs InitializeComponent, which adds both installers to
        ''' Installers, so one install run registers the process account and the service together.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            'This call is required by the Component Designer.
            InitializeComponent()

        End Sub

        Private Sub InitializeComponent()
            Me.serviceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
            Me.serviceInstaller1 = New System.ServiceProcess.ServiceInstaller
            '
            'serviceProcessInstaller1
            '
            Me.serviceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
            Me.serviceProcessInstaller1.Password = Nothing
            Me.serviceProcessInstaller1.Username = Nothing
            '
            'serviceInstaller1
            '
            Me.serviceInstaller1.DisplayName = "ICDAS2.1 Server Service"
            Me.serviceInstaller1.ServiceName = "ICDAS2.1ServerService"
            Me.serviceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
            '
            'ProjectInstaller
            '
            Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.serviceProcessInstaller1, Me.serviceInstaller1})

        End Sub

        ''' <summary>
        ''' Both fields are assigned only in InitializeComponent.
        ''' </summary>
        Private serviceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
        Private serviceInstaller1 As System.ServiceProcess.ServiceInstaller

    End Class

End Namespace
