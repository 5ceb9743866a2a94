Imports System.IO.Ports
Imports System.Threading

Namespace SMSapplication

    ''' <summary>
    ''' Sends SMS through a GSM modem on a serial port with AT commands in text mode.
    ''' </summary>
    Public Class clsOptionSMS

        ''' <summary>
        ''' Returns the open port, or Nothing when it can't be opened.
        ''' </summary>
        Public Function OpenPort(ByVal strPortName As String, ByVal intBaudRate As Integer, ByVal intDataBits As Integer, ByVal intReadTimeout As Integer, ByVal intWriteTimeout As Integer) As SerialPort
            Dim port As New SerialPort(strPortName, intBaudRate, Parity.None, intDataBits, StopBits.One)
            Try
                port.ReadTimeout = intReadTimeout
                port.WriteTimeout = intWriteTimeout
                port.Open()
                port.DtrEnable = True
                port.RtsEnable = True
                Return port
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' AT+CMGF=1, AT+CMGS="number", then the text and Ctrl-Z; throws when the modem answers
        ''' ERROR or nothing within the timeout.
        ''' </summary>
        Public Sub sendMsg(ByVal port As SerialPort, ByVal strPhoneNo As String, ByVal strMessage As String, ByVal intTimeout As Integer)
            port.DiscardInBuffer()
            ExecCommand(port, "AT+CMGF=1" & vbCr, intTimeout, "OK")
            ExecCommand(port, "AT+CMGS=""" & strPhoneNo & """" & vbCr, intTimeout, ">")
            ExecCommand(port, strMessage & Chr(26), intTimeout, "OK")
        End Sub

        Private Sub ExecCommand(ByVal port As SerialPort, ByVal strCommand As String, ByVal intTimeout As Integer, ByVal strExpected As String)
            port.Write(strCommand)
            Dim strResponse As String = ""
            Dim dtmEnd As DateTime = DateTime.Now.AddMilliseconds(intTimeout)
            Do
                strResponse &= port.ReadExisting()
                If strResponse.Contains("ERROR") Then Throw New Exception("Modem answered " & strResponse.Trim())
                If strResponse.Contains(strExpected) Then Exit Sub
                Thread.Sleep(50)
            Loop While DateTime.Now < dtmEnd
            Throw New Exception("No answer from the modem to " & strCommand.Trim())
        End Sub

    End Class

End Namespace
