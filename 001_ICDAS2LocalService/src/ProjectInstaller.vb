' Installer part whose constructor only runs the base Installer setup.
Partial Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

    End Sub

End Class
