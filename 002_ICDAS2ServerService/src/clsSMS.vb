Imports System.IO.Ports

Public Class clsSMS

    Public Sub ClosePort(ByVal port As SerialPort)
        If port IsNot Nothing Then port.Close()
    End Sub

End Class

Namespace SMS

    ''' <summary>
    ''' The GSM connection that SendSMS opens, sends through and closes.
    ''' </summary>
    Public Class CommSetting
        Public comm As GsmComm.GsmCommunication.GsmCommMain
    End Class

End Namespace
