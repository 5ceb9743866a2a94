' Flags this installer class for install tools; the constructor only runs the base constructor.
Imports System.ComponentModel
Imports System.Configuration.Install

<RunInstaller(True)> Partial Class ProjectInstaller

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
    End Sub

End Class
