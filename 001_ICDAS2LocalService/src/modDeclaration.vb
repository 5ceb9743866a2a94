' Holds the service's process-wide state and the database helpers that act on it. The state covers
' per-equipment arrays, socket and thread arrays, command and status codes, and the connection
' settings. Module initialization builds strConnectionString once through GetConnectionString,
' which also fills the server, user, password, database and business unit fields. Most writers
' open a short-lived connection per statement through UpdateTableQuery. UpdateTransactionQuery
' instead runs on a connection and transaction kept per index in connEquipment and
' connEquipmentTrans. CheckActiveEquipment compares the database's active equipment count with
' intTotalActiveEquipment and then calls CheckServiceStatus, and both can set intServiceRestart.
Imports System.Threading
Imports System.Data.OleDb
Imports System.Collections
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Threading.Monitor
Imports System.Configuration

''' <summary>
''' Module members are shared by every caller. MyChildReader is a single instance reused by
''' CheckActiveEquipment and CheckServiceStatus.
''' </summary>
Module modDeclaration

    Declare Function cl_login Lib "CL32.DLL" (ByVal dKey As String) As Int16
    Declare Function cl_get_osign Lib "CL32.DLL" (ByRef dBuf As Byte, ByVal dPass As String) As Int16

    Public blnCommunication As Boolean

    Public intCommuicationCount As Integer
    Public blnReadResponse As Boolean = False
    ''' <summary>
    ''' Declared bound 32 gives 33 slots, indexes 0 to 32. UpdateTransactionQuery pairs each
    ''' connection with the transaction at the same index in connEquipmentTrans.
    ''' </summary>
    Public connEquipment(32) As OleDbConnection
    Public connEquipmentTrans(32) As OleDbTransaction
    ''' <summary>
    ''' The literal is only the value before initialization finishes. GetConnectionString runs from
    ''' the initializer below, which comes later in declaration order, and overwrites this field
    ''' with the configured DatabaseName.
    ''' </summary>
    Public strDatabaseName As String = "neclog_2_0"
    Public Const strApplicationName As String = ""
    Public Const strDSNName As String = "NECDL2_0DSN"
    Public strDatabasePassword As String
    Public strDatabaseUserName As String
    Public strDatabaseServer As String
    Public strDongleLogin As String = "DONGLE_LOGIN_KEY"
    ''' <summary>
    ''' Field initializers run in declaration order, so this call runs after the fields above are
    ''' set. The fields it assigns that are declared later without initializers, such as
    ''' strBusinessUnitCode, keep the values it writes.
    ''' </summary>
    Public strConnectionString As String = GetConnectionString()

    Public strBusinessUnitCode As String
    Public strErrorMessage As String

    ''' <summary>
    ''' These are parallel arrays indexed by equipment position. They are not sized here, so they
    ''' must be ReDim'd before any element is used.
    ''' </summary>
    Public strEquipmentId(), strEquipmentName(), strLastLogDateTime(), strTempDataLogDatetime() As String
    Public intEquipmentMasterId(), intVersion() As Integer
    Public strEquipmentTypeGroup() As String
    Public intEquipmentChannelCount() As Integer
    Public strDoorAccessType(), strBiometricIPAddress(), strEquipmentAccessUserName(), strEquipmentAccessUserCode() As String

    Public strSensorLowerValue1(), strSensorLowerLowerValue1(), strSensorUpperValue1(), strSensorUpperUpperValue1() As String
    Public strSensorLowerValue2(), strSensorLowerLowerValue2(), strSensorUpperValue2(), strSensorUpperUpperValue2() As String
    Public strSplitSensorValue() As String
    Public strSplitSensorLowerValue(), strSplitSensorUpperValue(), strSplitSensorLowerLowerValue(), strSplitSensorUpperUpperValue() As String
    Public strSplitSensorType(), strSplitSensorSetValue() As String
    Public strSetLuxValue(), strSetUVValue() As String

    Public intEquipmentChannelId(,) As Integer
    Public strEquipmentChannelName(,), strParameterType(,) As String
    Public dblChannelResolution(,) As Double
    Public dblChannelRealTimeValue(,) As Double
    Public intTotalActiveEquipment As Integer

    ''' <summary>
    ''' Together with intGetEquipmentDetails below, these command codes take the distinct values 1
    ''' through 12, so a code identifies exactly one operation.
    ''' </summary>
    Public Const intGetChUnitResolution As Integer = 2
    Public Const intGetChValue As Integer = 3
    Public Const intGetAlarmHighValue As Integer = 4
    Public Const intGetAlarmLowValue As Integer = 5

    Public Const intGetDataLogStatus As Integer = 6
    Public Const intGetDataLog As Integer = 7
    Public Const intUpdateDataLogSatus As Integer = 8
    Public intDataLogCount() As Long

    Public Const intGetAlarmLogStatus As Integer = 9
    Public Const intGetAlarmLog As Integer = 10
    Public Const intUpdateAlarmLogSatus As Integer = 11
    Public intAlarmLogCount() As Long

    Public Const intWriteCommand As Integer = 12

    Public intWriteModbusAddress As Integer
    Public intWriteValues As Integer
    Public lngEquipmentMasterWriteId As Long
    Public intLastPollingId() As Integer
    Public strAlarmDesc As String

    Public Const intGetEquipmentDetails = 1

    Public MyChildDataSet As DataSet
    Public MyChildDataTabel As DataTable
    Public MyChildDataAdapter As OleDbDataAdapter
    Public MyChildReader As OleDbDataReader

    Public intDeviceCount As Integer

    Public socketServerDatalog() As Socket
    Public socketServerRealTime() As Socket
    Public socketServerWrite() As Socket
    Public remoteIPAddress() As IPAddress
    Public remoteEndPoint() As Net.IPEndPoint
    ''' <summary>
    ''' CheckActiveEquipment sets this to 1 when the counts differ. CheckServiceStatus loads it from
    ''' ApplicationSetup, but only while it is still 0. Nothing in this module sets it back to 0.
    ''' </summary>
    Public intServiceRestart As Integer = 0

    Public intServiceRestartReal As Integer = 0
    Public intServiceRestartDataLog As Integer = 0

    Dim strApppath As String

    Public blnDbConnection As Boolean
    Public thrDataLogThreadArray() As Thread
    Public thrRealTimeThread As Thread

    Public strSMSCommunicationPort As String = ""
    Public strSMSParity As String = ""
    Public strSMSBaudRate As String = ""
    Public strSMSDataBits As String = ""
    Public strSMSStopBits As String = ""
    Public strSMSSMSDelay As String = ""

    Public intDongelCheck As Integer = 1
    Public szPort As String = "1234"

    ' 18 input status
    Public Const intIStatus_MAIN As Integer = 1
    Public Const intIStatus_BOILERHEATER1 As Integer = 2
    Public Const intIStatus_BOILERHEATER2 As Integer = 3
    Public Const intIStatus_COMPRESSOR1 As Integer = 4
    Public Const intIStatus_COMPRESSOR2 As Integer = 5
    Public Const intIStatus_DRYHEATER As Integer = 6
    Public Const intIStatus_WATERLEVEL1 As Integer = 7
    Public Const intIStatus_WATERLEVEL2 As Integer = 8
    Public Const intIStatus_DOOR As Integer = 9

    'Newly Added 
    Public Const intOStatus_BOILERHEATER As Integer = 10
    Public Const intOStatus_SBHRELAY As Integer = 11
    Public Const intOStatus_BHSRELAY As Integer = 12
    Public Const intOStatus_DRYHEATER As Integer = 13
    Public Const intOStatus_DHSRELAY As Integer = 14
    Public Const intOStatus_ALARMINDICATOR As Integer = 15
    Public Const intOStatus_COMPRESSOR1 As Integer = 16
    Public Const intOStatus_COMPRESSOR2 As Integer = 17
    Public Const intOStatus_ALARMHOOTER As Integer = 18

    'Newly Added 
    Public Const intIStatus_C1MAINS As Integer = 19
    Public Const intIStatus_C2MAINS As Integer = 20
    Public Const intIStatus_C1DOOR As Integer = 21
    Public Const intIStatus_C2DOOR As Integer = 22
    Public Const intOStatus_C2CMOTOR As Integer = 23

    ' 6 output status
    Public Const intCRH_COMPRESSOR1 As Integer = 1
    Public Const intCRH_COMPRESSOR2 As Integer = 2
    Public Const intCRH_DRYHEATER As Integer = 3
    Public Const intCRH_BOILERHEATER1 As Integer = 4
    Public Const intCRH_BOILERHEATER2 As Integer = 5
    Public Const intCRH_CIRCULATIONMOTOR As Integer = 6
    Public m_ThreadList As New ArrayList

    Public strSoftKey As String
    Public strActivationType As String = "D"
    Public Function GetConnectionString() As String


        ' The comparison is an exact string match, so any value other than "Y", including a
        ' missing key, takes the plain-text branch. BusinessUnitCode is read unchanged in both
        ' branches.
        If ConfigurationManager.AppSettings("EncryptionOption") = "Y" Then
            strDatabasePassword = clsCryptography.Decrypt(ConfigurationManager.AppSettings("DatabasePassword"))
            strDatabaseUserName = clsCryptography.Decrypt(ConfigurationManager.AppSettings("DatabaseUserName"))
            ' Only the decrypted server name has doubled backslashes collapsed. For example, a
            ' decrypted "HOST\\INSTANCE" becomes "HOST\INSTANCE".
            strDatabaseServer = clsCryptography.Decrypt(ConfigurationManager.AppSettings("DatabaseServer")).ToString.Replace("\\", "\")
            strDatabaseName = clsCryptography.Decrypt(ConfigurationManager.AppSettings("DatabaseName"))
            strBusinessUnitCode = (ConfigurationManager.AppSettings("BusinessUnitCode"))
        Else
            strDatabasePassword = ConfigurationManager.AppSettings("DatabasePassword")
            strDatabaseUserName = ConfigurationManager.AppSettings("DatabaseUserName")
            strDatabaseServer = ConfigurationManager.AppSettings("DatabaseServer")
            strDatabaseName = ConfigurationManager.AppSettings("DatabaseName")
            strBusinessUnitCode = (ConfigurationManager.AppSettings("BusinessUnitCode"))
        End If

        ' The pieces are joined verbatim, so the result has the form Provider=SQLOLEDB.1;Data
        ' Source=server;Initial Catalog=db;user id=user;persist security info=True;password=pw.
        GetConnectionString = "Provider=SQLOLEDB.1;Data Source=" & strDatabaseServer & ";Initial Catalog=" & strDatabaseName & ";user id=" & strDatabaseUserName & ";persist security info=True;password=" & strDatabasePassword & ""
    End Function

    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a '...' SQL literal; for example, it's
    ''' becomes it''s. It has no As clause, so the result is returned as Object.
    ''' </summary>
    Function ReplaceStr(ByVal strString As String)
        ReplaceStr = Replace(strString, "'", "''")
    End Function

    ''' <summary>
    ''' Writes the message to the ErrorLog table on its own connection. A failure here is swallowed
    ''' without trace, whereas UpdateTableQuery reports its failures to the log file.
    ''' </summary>
    Public Sub UpdateErrorLog(ByVal strErrorMessage As String)
        Dim connTemp As OleDbConnection
        Dim strQuery As String
        Dim myCommand As OleDbCommand
        Try
            connTemp = New OleDbConnection(strConnectionString)
            connTemp.Open()

            strQuery = "Insert into ErrorLog(ErrorLog) Values('" & ReplaceStr(strErrorMessage) & "')"

            myCommand = New OleDbCommand(strQuery, connTemp)
            myCommand.CommandType = CommandType.Text
            myCommand.ExecuteNonQuery()

            myCommand.Dispose()

        Catch ex As Exception

        Finally
            If Not IsNothing(connTemp) Then connTemp.Close()
        End Try
    End Sub



    ''' <summary>
    ''' Opens a fresh connection for each statement. Errors go to the error log file only, so
    ''' callers cannot tell whether the statement ran.
    ''' </summary>
    Public Sub UpdateTableQuery(ByVal strTempQuery As String)

        Dim connTemp As OleDbConnection
        Try
            Dim myTempCommand As OleDbCommand
            ' This pause and the one after Open make every call take at least 200 ms, so ten
            ' queued statements need two seconds or more.
            Thread.Sleep(100)

            connTemp = New OleDbConnection(strConnectionString)
            connTemp.Open()
            Thread.Sleep(100)
            myTempCommand = New OleDbCommand(strTempQuery, connTemp)
            myTempCommand.CommandType = CommandType.Text
            myTempCommand.ExecuteNonQuery()
            myTempCommand.Dispose()

        Catch ex As Exception
            WriteLogFile(ex.Message, 2, "")
        Finally
            connTemp.Close()
        End Try

    End Sub

    ''' <summary>
    ''' The caller must already have opened connEquipment(intThreadIndex) and begun
    ''' connEquipmentTrans(intThreadIndex) on it, and must commit or roll back itself. A False
    ''' return is the only sign that the statement failed.
    ''' </summary>
    Public Function UpdateTransactionQuery(ByVal intThreadIndex As Integer, ByVal strTempQuery As String) As Boolean
        Dim myTempCommand As OleDbCommand
        Try
            myTempCommand = New OleDbCommand(strTempQuery, connEquipment(intThreadIndex))
            myTempCommand.Transaction = connEquipmentTrans(intThreadIndex)
            myTempCommand.CommandType = CommandType.Text
            ' A timeout of 0 makes the command wait without limit, so a long statement inside the
            ' transaction is never cut off.
            myTempCommand.CommandTimeout = 0
            myTempCommand.ExecuteNonQuery()
            myTempCommand.Dispose()
            Return True
        Catch ex As Exception
            WriteLogFile(ex.Message, 2, "")
            Return False
        End Try
    End Function

    Public Sub UpdateAlarmLog(ByVal intEquipmentMasterId As Integer, ByVal strAlarmDescription As String, Optional ByVal intAlarmStatus As Integer = 0)
        Try
            ' The timestamp uses the MMM pattern, so the month is written as an abbreviated name
            ' in the current culture, not as a number. The description is quote-escaped before it
            ' is placed in the EXEC argument list.
            UpdateTableQuery("Exec EquipmentMasterAlarmAuditTrail_Manage " & intEquipmentMasterId & ",'" & Date.Now.ToString("yyyy-MMM-dd HH:mm:ss") & "','" & ReplaceStr(strAlarmDescription) & "'")
        Catch ex As Exception
        Finally
        End Try
    End Sub

    Public Sub UpdateIOStatus(ByVal intEquipmentMasterId As Integer, ByVal intIOStatusId As Integer, ByVal strIOValue As String)
        Try
            ' The two ids are appended as bare numbers and only the value is quoted, so this
            ' updates the one row matching both the equipment and the status id.
            UpdateTableQuery("Update EquipmentIOStatus Set IOValue='" & ReplaceStr(strIOValue) & "' Where EquipmentMasterId=" & intEquipmentMasterId.ToString & " and IOStatusId = " & intIOStatusId.ToString)
        Catch ex As Exception
        Finally
        End Try
    End Sub

    Public Sub UpdateComponentRunningHours(ByVal intEquipmentMasterId As Integer, ByVal intComponentRunningHoursId As Integer, ByVal strValue As String, ByVal strRunHours As String)
        Try
            ' Both Value and RunHours are stored as quoted text, and the row is matched on the
            ' equipment id together with the component id.
            UpdateTableQuery("Update EquipmentComponentRunningHours Set Value='" & ReplaceStr(strValue) & "',RunHours='" & ReplaceStr(strRunHours) & "' Where EquipmentMasterId=" & intEquipmentMasterId.ToString & " and ComponentRunningHoursId = " & intComponentRunningHoursId.ToString)
        Catch ex As Exception
        Finally
        End Try
    End Sub

    Public Function CheckActiveEquipment() As Integer
        Dim connTemp As OleDbConnection
        Try
            connTemp = New OleDbConnection(strConnectionString)
            connTemp.Open()

            ' The business unit code is appended unquoted as the procedure's argument.
            Dim myTempCommand As New OleDbCommand("Exec EquipmentMaster_CheckActiveEquipment " & strBusinessUnitCode, connTemp)

            With myTempCommand
                .CommandType = CommandType.Text
            End With
            MyChildReader = myTempCommand.ExecuteReader()

            ' Only the first row is read. A DBNull ActiveEquipment counts as 0 devices.
            MyChildReader.Read()
            intDeviceCount = IIf(IsDBNull(MyChildReader("ActiveEquipment")), 0, MyChildReader("ActiveEquipment"))

            MyChildReader.Close()

            ''''''''Dongle check
            If ((intDeviceCount <> intTotalActiveEquipment) Or (intDeviceCount = 0 And intTotalActiveEquipment > 0)) Then
                Try
                    intServiceRestart = 1
                Catch ex As Exception

                End Try

            End If

            ' This runs after the count check, so a restart already flagged here keeps
            ' CheckServiceStatus from reading or clearing the ApplicationSetup flag.
            CheckServiceStatus()

        Catch ex As Exception
        Finally
            connTemp.Close()
        End Try
    End Function
    Public Function CheckServiceStatus() As Integer
        Dim connTemp As OleDbConnection
        Try
            connTemp = New OleDbConnection(strConnectionString)
            connTemp.Open()

            Dim myTempCommand As New OleDbCommand("Select ServiceRestart From ApplicationSetup ", connTemp)

            With myTempCommand
                .CommandType = CommandType.Text
            End With
            MyChildReader = myTempCommand.ExecuteReader()

            MyChildReader.Read()

            ' While no restart is pending, the stored flag is copied and the column is reset to 0,
            ' so each request stored in ApplicationSetup is picked up once. If a restart is
            ' already pending, the column is left untouched and is read again on a later call.
            If intServiceRestart = 0 Then
                intServiceRestart = IIf(IsDBNull(MyChildReader("ServiceRestart")), 0, MyChildReader("ServiceRestart"))
                UpdateTableQuery("Update ApplicationSetup Set ServiceRestart=0")
            End If
            MyChildReader.Close()

        Catch ex As Exception
        Finally
            connTemp.Close()
        End Try
    End Function

End Module
