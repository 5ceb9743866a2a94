Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' The local service's workers. Service1.OnStart starts one LogThread per equipment (index 1 to
''' n of the modDeclaration arrays), then RealTimeThread, General, ActivationCheck and
''' BiometricThread, or only CheckDatabaseConnection when the database can't be reached. Each is
''' an endless loop around one pass. The equipment passes run only while the activation check
''' holds (intDongelCheck = 1), and their loops wait before the first, so that the check has run.
''' </summary>
Public Class clsThread
    Private Const fctReadHoldingRegister As Byte = &H3
    Private Const intTimeout As Integer = 3000

    Dim m_ThreadIndex As Integer
    ''' <summary>
    ''' The limit state of each channel as RealTimeThread last saw it: "" within limits, else the
    ''' alarm text's state (HIGH, LOW, HIGH HIGH or LOW LOW).
    ''' </summary>
    Dim strChannelState(,) As String

    Public Sub New(ByVal ThreadIndex As Integer)
        m_ThreadIndex = ThreadIndex
    End Sub

    Public Sub CheckDatabaseConnection()
        While True
            Try
                Dim conn As New OleDbConnection(strConnectionString)
                conn.Open()
                conn.Close()
                Process.Start(Application.StartupPath + "/ICDAS2.1 Local Service.bat")
            Catch ex As Exception

            End Try
            Thread.Sleep(60000)
        End While
    End Sub

    ''' <summary>
    ''' Restarts the service when the active equipment changed or a restart was requested.
    ''' </summary>
    Public Sub General()
        While True
            Try
                CheckActiveEquipment()
                If intServiceRestart = 1 Then
                    Process.Start(Application.StartupPath + "/ICDAS2.1 Local Service.bat")
                End If
            Catch ex As Exception

            End Try
            Thread.Sleep(60000)
        End While
    End Sub

    ''' <summary>
    ''' The licence check: the dongle for activation type "D", else Config.ini for the business
    ''' unit. intDongelCheck is 1 only while the check holds.
    ''' </summary>
    Public Sub ActivationCheck()
        While True
            Dim strFailure As String = ""
            Try
                If strActivationType = "D" Then
                    ' cl_login answers 0 when the dongle accepts the login.
                    If cl_login(strDongleLogin) <> 0 Then strFailure = "DONGLE LOGIN REFUSED"
                ElseIf Not CheckActivation(strBusinessUnitCode) Then
                    strFailure = "NO ACTIVATION FOR BUSINESS UNIT " & strBusinessUnitCode & " IN CONFIG.INI"
                End If
            Catch ex As Exception
                strFailure = "ACTIVATION CHECK FAILED: " & ex.Message
            End Try
            If strFailure = "" Then
                intDongelCheck = 1
            Else
                intDongelCheck = 0
                WriteDogleFile(strFailure)
            End If
            Thread.Sleep(60000)
        End While
    End Sub

    Public Sub RealTimeThread()
        While True
            Thread.Sleep(5000)
            Try
                RealTimePass()
            Catch ex As Exception

            End Try
        End While
    End Sub

    ''' <summary>
    ''' Reads every equipment's channels into dblChannelRealTimeValue and ParameterRealValue, and
    ''' records an alarm when a Temperature or Humidity channel goes out of its limits.
    ''' </summary>
    Friend Sub RealTimePass()
        If intDongelCheck <> 1 Then Exit Sub
        If strChannelState Is Nothing Then ReDim strChannelState(intTotalActiveEquipment, 20)
        For i As Integer = 1 To intTotalActiveEquipment
            Try
                Dim dblValues() As Double = ReadChannels(i, socketServerRealTime)
                For k As Integer = 1 To intEquipmentChannelCount(i)
                    dblChannelRealTimeValue(i, k) = dblValues(k)
                    ExecuteQuery("UPDATE EquipmentMasterParameter SET ParameterRealValue = ? WHERE EquipmentMasterParameterId = ?", dblValues(k), intEquipmentChannelId(i, k))
                    Dim strState As String = ""
                    If strParameterType(i, k) = "Temperature" Then
                        strState = LimitState(i, dblValues(k), strSensorLowerLowerValue1(i), strSensorLowerValue1(i), strSensorUpperValue1(i), strSensorUpperUpperValue1(i))
                    ElseIf strParameterType(i, k) = "Humidity" Then
                        strState = LimitState(i, dblValues(k), strSensorLowerLowerValue2(i), strSensorLowerValue2(i), strSensorUpperValue2(i), strSensorUpperUpperValue2(i))
                    End If
                    If strState <> "" AndAlso strState <> strChannelState(i, k) Then
                        Dim strAlarm As String = strEquipmentChannelName(i, k) & " " & strState & " " & dblValues(k)
                        UpdateAlarmLog(intEquipmentMasterId(i), strAlarm)
                        WriteAlarmLogFile(strAlarm, strEquipmentId(i))
                    End If
                    strChannelState(i, k) = strState
                Next
            Catch ex As Exception
                WriteDiagnosisFile("REAL TIME READ FAILED FOR " & strEquipmentId(i) & " : " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The lower-lower and upper-upper limits count only when the equipment's Version is above 400.
    ''' </summary>
    Private Function LimitState(ByVal i As Integer, ByVal dblValue As Double, ByVal strLowerLower As String, ByVal strLower As String, ByVal strUpper As String, ByVal strUpperUpper As String) As String
        If intVersion(i) > 400 AndAlso dblValue < Val(strLowerLower) Then Return "LOW LOW"
        If intVersion(i) > 400 AndAlso dblValue > Val(strUpperUpper) Then Return "HIGH HIGH"
        If dblValue < Val(strLower) Then Return "LOW"
        If dblValue > Val(strUpper) Then Return "HIGH"
        Return ""
    End Function

    Public Sub LogThread()
        While True
            Thread.Sleep(5000)
            Try
                LogPass()
            Catch ex As Exception

            End Try
        End While
    End Sub

    ''' <summary>
    ''' Once a minute, stores a row per channel of equipment m_ThreadIndex in its log table and its
    ''' last log time, in one transaction.
    ''' </summary>
    Friend Sub LogPass()
        If intDongelCheck <> 1 Then Exit Sub
        Dim i As Integer = m_ThreadIndex
        Dim dtmNow As DateTime = Now
        Dim dtmLog As New DateTime(dtmNow.Year, dtmNow.Month, dtmNow.Day, dtmNow.Hour, dtmNow.Minute, 0)
        Dim strLogDateTime As String = dtmLog.ToString("yyyy\/MM\/dd HH:mm")
        If strLogDateTime = strLastLogDateTime(i) Then Exit Sub
        Dim dblValues() As Double
        Try
            dblValues = ReadChannels(i, socketServerDatalog)
        Catch ex As Exception
            WriteDiagnosisFile("DATA LOG READ FAILED FOR " & strEquipmentId(i) & " : " & ex.Message)
            Exit Sub
        End Try
        Dim strStatement As String = ""
        connEquipment(i) = New OleDbConnection(strConnectionString)
        Try
            connEquipment(i).Open()
            connEquipmentTrans(i) = connEquipment(i).BeginTransaction()
            Try
                For k As Integer = 1 To intEquipmentChannelCount(i)
                    strStatement = "INSERT INTO EquipmentMasterLog_" & intEquipmentMasterId(i) & " (LogDateTime, EquipmentMasterParameterId, ParameterValue) VALUES (?, ?, ?)"
                    ExecuteQuery(i, strStatement, dtmLog, intEquipmentChannelId(i, k), dblValues(k))
                Next
                strStatement = "UPDATE EquipmentMaster SET EquipmentLastLogDateTime = ? WHERE EquipmentMasterId = ?"
                ExecuteQuery(i, strStatement, dtmLog, intEquipmentMasterId(i))
                connEquipmentTrans(i).Commit()
            Catch ex As Exception
                connEquipmentTrans(i).Rollback()
                WriteRollBackFile(strLogDateTime & ChrW(9) & strStatement & ChrW(9) & ex.Message)
            End Try
            WriteLogFile(strLogDateTime, 1, strEquipmentId(i))
            strLastLogDateTime(i) = strLogDateTime
        Catch ex As Exception
            WriteDiagnosisFile("DATA LOG FAILED FOR " & strEquipmentId(i) & " : " & ex.Message)
        Finally
            connEquipment(i).Close()
        End Try
    End Sub

    Public Sub BiometricThread()
        While True
            Thread.Sleep(5000)
            Try
                BiometricPass()
            Catch ex As Exception

            End Try
        End While
    End Sub

    ''' <summary>
    ''' Records a door access when an equipment's reader reports a user other than the last one.
    ''' </summary>
    Friend Sub BiometricPass()
        If intDongelCheck <> 1 Then Exit Sub
        For i As Integer = 1 To intTotalActiveEquipment
            If strBiometricIPAddress(i) <> "" Then
                Try
                    Dim strAccess() As String
                    Using objSocket As Socket = Connect(New IPEndPoint(IPAddress.Parse(strBiometricIPAddress(i)), CInt(szPort)))
                        Using objReader As New StreamReader(New NetworkStream(objSocket))
                            strAccess = objReader.ReadLine().Split(","c)
                        End Using
                    End Using
                    If strAccess(0) <> strEquipmentAccessUserCode(i) Then
                        strEquipmentAccessUserCode(i) = strAccess(0)
                        strEquipmentAccessUserName(i) = strAccess(1)
                        ExecuteQuery("UPDATE EquipmentMaster SET EquipmentAccessUserCode = ?, EquipmentAccessUserName = ? WHERE EquipmentMasterId = ?", strAccess(0), strAccess(1), intEquipmentMasterId(i))
                        UpdateAlarmLog(intEquipmentMasterId(i), "DOOR ACCESS BY " & strAccess(1))
                    End If
                Catch ex As Exception
                    WriteDiagnosisFile("BIOMETRIC READ FAILED FOR " & strBiometricIPAddress(i) & " : " & ex.Message)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads equipment i's channels over Modbus TCP at strEquipmentId(i):szPort: its holding
    ''' registers from address 1, one per channel, each scaled by the channel's resolution. The
    ''' values are at index 1 to the channel count.
    ''' </summary>
    Private Function ReadChannels(ByVal i As Integer, ByVal objSockets() As Socket) As Double()
        Dim intCount As Integer = intEquipmentChannelCount(i)
        remoteIPAddress(i) = IPAddress.Parse(strEquipmentId(i))
        remoteEndPoint(i) = New IPEndPoint(remoteIPAddress(i), CInt(szPort))
        objSockets(i) = Connect(remoteEndPoint(i))
        Try
            objSockets(i).Send(CreateReadHeader(i, 1, CByte(intCount), fctReadHoldingRegister))
            ' Header (7), function, byte count, then two bytes per register.
            Dim bytResponse(8 + 2 * intCount) As Byte
            Dim intReceived As Integer = 0
            While intReceived < bytResponse.Length
                Dim intBytes As Integer = objSockets(i).Receive(bytResponse, intReceived, bytResponse.Length - intReceived, SocketFlags.None)
                If intBytes = 0 Then Throw New IOException("Connection closed by " & strEquipmentId(i))
                intReceived += intBytes
            End While
            If bytResponse(7) <> fctReadHoldingRegister Then Throw New IOException("Modbus exception " & bytResponse(8) & " from " & strEquipmentId(i))
            Dim dblValues(intCount) As Double
            For k As Integer = 1 To intCount
                dblValues(k) = CalDecimalValue(bytResponse(7 + 2 * k), bytResponse(8 + 2 * k)) * dblChannelResolution(i, k)
            Next
            Return dblValues
        Finally
            objSockets(i).Close()
        End Try
    End Function

    Private Shared Function Connect(ByVal objEndPoint As IPEndPoint) As Socket
        Dim objSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        objSocket.ReceiveTimeout = intTimeout
        objSocket.SendTimeout = intTimeout
        If Not objSocket.BeginConnect(objEndPoint, Nothing, Nothing).AsyncWaitHandle.WaitOne(intTimeout) OrElse Not objSocket.Connected Then
            objSocket.Close()
            Throw New SocketException(SocketError.TimedOut)
        End If
        Return objSocket
    End Function

    ''' <summary>
    ''' A Modbus TCP read request: transaction id, protocol 0, six bytes following, unit 1, the
    ''' function, the start address less one and the register count, big-endian.
    ''' </summary>
    Private Function CreateReadHeader(ByVal id As Integer, ByVal startAddress As Integer, ByVal length As Byte, ByVal [function] As Byte) As Byte()
        Return New Byte() {CByte(id >> 8 And 255), CByte(id And 255), 0, 0, 0, 6, 1, [function], CByte((startAddress - 1) >> 8 And 255), CByte((startAddress - 1) And 255), 0, length}
    End Function

    ''' <summary>
    ''' A register's high and low bytes as a signed 16-bit value.
    ''' </summary>
    Public Function CalDecimalValue(ByVal intFirstValue As Integer, ByVal intSecondValue As Integer) As Long
        CalDecimalValue = intFirstValue * 256 + intSecondValue
        If CalDecimalValue > 32767 Then CalDecimalValue -= 65536
    End Function

    ''' <summary>
    ''' Runs one statement with its values bound to its ? markers, on a connection of its own.
    ''' </summary>
    Private Shared Sub ExecuteQuery(ByVal strQuery As String, ByVal ParamArray values() As Object)
        Using conn As New OleDbConnection(strConnectionString)
            conn.Open()
            Execute(New OleDbCommand(strQuery, conn), values)
        End Using
    End Sub

    ''' <summary>
    ''' The same on equipment i's connection and transaction.
    ''' </summary>
    Private Shared Sub ExecuteQuery(ByVal i As Integer, ByVal strQuery As String, ByVal ParamArray values() As Object)
        Execute(New OleDbCommand(strQuery, connEquipment(i)) With {.Transaction = connEquipmentTrans(i)}, values)
    End Sub

    Private Shared Sub Execute(ByVal myCommand As OleDbCommand, ByVal values() As Object)
        For Each value As Object In values
            myCommand.Parameters.AddWithValue("?", value)
        Next
        myCommand.ExecuteNonQuery()
    End Sub

End Class
