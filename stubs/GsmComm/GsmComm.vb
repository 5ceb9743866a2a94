' Stand-in for the GsmComm library, which no registry here serves: the members SendSMS calls.
' GsmCommMain sends each message to the modem on serial port COM<port> with AT commands in text
' mode, through the service's own SMSapplication.clsOptionSMS.
Imports System.IO.Ports
Imports ICDAS2ServerService.SMSapplication

Namespace Global.GsmComm.PduConverter

    Public Class SmsSubmitPdu
        Public ReadOnly UserDataText As String
        Public ReadOnly DestinationAddress As String

        Public Sub New(ByVal userDataText As String, ByVal destinationAddress As String, ByVal smscAddress As String)
            Me.UserDataText = userDataText
            Me.DestinationAddress = destinationAddress
        End Sub
    End Class

End Namespace

Namespace Global.GsmComm.GsmCommunication

    Public Class GsmCommMain
        Private ReadOnly m_Modem As New clsOptionSMS
        Private ReadOnly m_PortName As String
        Private ReadOnly m_BaudRate As Integer
        Private ReadOnly m_Timeout As Integer
        Private m_Port As SerialPort

        Public Sub New(ByVal portNumber As Integer, ByVal baudRate As Integer, ByVal timeout As Integer)
            m_PortName = "COM" & portNumber
            m_BaudRate = baudRate
            m_Timeout = timeout
        End Sub

        Public Sub Open()
            m_Port = m_Modem.OpenPort(m_PortName, m_BaudRate, 8, m_Timeout, m_Timeout)
            If m_Port Is Nothing Then Throw New IO.IOException("Can't open port " & m_PortName)
        End Sub

        Public Sub SendMessage(ByVal pdu As GsmComm.PduConverter.SmsSubmitPdu)
            m_Modem.sendMsg(m_Port, pdu.DestinationAddress, pdu.UserDataText, m_Timeout)
        End Sub

        Public Sub Close()
            m_Port.Close()
        End Sub
    End Class

End Namespace
