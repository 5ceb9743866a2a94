' Runs as a Windows service that, on start, reads the equipment list for one business unit over
' OLE DB, copies each row's settings into shared arrays held outside this class, and then starts
' the background workers that use them. Each equipment row gets a data-log worker, and after the
' loop come a real-time worker, a general worker, an activation-check worker and a biometric
' worker. The workers are told apart only by the integer passed to clsThread, so the arrays must
' be filled before each worker starts. If anything in start-up throws, a single
' database-connection worker is started instead. OnStop gives the first three m_ThreadList entries
' a short chance to end before aborting them.
Imports System.Data.OleDb
Imports System.Net.Sockets
Imports ICDAS2LocalService.Security

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Dim objThreadOPC() As System.Threading.Thread

    Dim objThreadComm As System.Threading.Thread


    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceName = "ICDAS2.1LocalService"
    End Sub

    'Overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Disposing is True only when called through Dispose, so the designer components are
        ' released then; the base class is told in both cases.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' ServiceBase.Run blocks for the life of the process and calls OnStart and OnStop on the
        ' service object in the array.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

#End Region
    ''' <summary>
    ''' These fields hold the objects for the start-up query; conn is opened in OnStart and closed
    ''' in its Finally block.
    ''' </summary>
    Dim conn As OleDbConnection
    Dim strQuery As String
    Dim myCommand As OleDbCommand
    Dim MyDataAdapter As OleDbDataAdapter
    Dim MyDataSet As DataSet
    Dim myReader As OleDbDataReader
    Dim MyDataTabel As DataTable

    ''' <summary>
    ''' CheckSMS and CheckActivationType declare locals with these same names, which hide these
    ''' fields inside those functions.
    ''' </summary>
    Dim connTemp As OleDbConnection
    Dim myTempCommand As OleDbCommand

    ''' <summary>
    ''' Construction only sets the service name; all loading and thread creation waits for OnStart.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The steps must run in this order: query the equipment, size every shared array, fill each
    ''' slot and start that slot's worker, then start the shared workers. The service controller
    ''' sees the start as finished only when this method returns.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim clsThreadObject As clsThread
        Dim thrThreadObject As Threading.Thread

        Try
            ' The ten-second pause comes before any database access and adds directly to start-up
            ' time.
            System.Threading.Thread.Sleep(10000)
            conn = New OleDbConnection(strConnectionString)
            conn.Open()

            ' The business unit code goes through Int16, so a code that is not numeric or is out
            ' of range throws here and goes to Catch; a code of "7" gives "Execute
            ' EquipmentMaster_ListData 0,0,7,0".
            strQuery = "Execute EquipmentMaster_ListData 0,0," & Convert.ToInt16(strBusinessUnitCode).ToString & ",0"
            MyDataAdapter = New OleDbDataAdapter(strQuery, conn)

            MyDataAdapter.SelectCommand.CommandType = CommandType.Text
            MyDataSet = New DataSet
            MyDataAdapter.Fill(MyDataSet)
            ' Only the first result table is used; each row is one piece of equipment.
            MyDataTabel = MyDataSet.Tables(0)


            Dim intCount1 As Integer
            intCount1 = 1

            ' ReDim to Rows.Count gives indices 0 to Rows.Count, and table row i-1 is stored at
            ' slot i, so slot 0 stays empty; with 3 rows the slots used are 1 to 3. ReDim without
            ' Preserve clears any earlier contents.
            ReDim strEquipmentId(MyDataTabel.Rows.Count)
            ReDim intVersion(MyDataTabel.Rows.Count)
            ReDim strEquipmentTypeGroup(MyDataTabel.Rows.Count)
            ReDim intEquipmentChannelCount(MyDataTabel.Rows.Count)

            ReDim intDataLogCount(MyDataTabel.Rows.Count)
            ReDim intAlarmLogCount(MyDataTabel.Rows.Count)
            ReDim strDoorAccessType(MyDataTabel.Rows.Count)
            ReDim strBiometricIPAddress(MyDataTabel.Rows.Count)
            ReDim strEquipmentAccessUserName(MyDataTabel.Rows.Count)
            ReDim strEquipmentAccessUserCode(MyDataTabel.Rows.Count)

            ReDim strSensorLowerValue1(MyDataTabel.Rows.Count)
            ReDim strSensorLowerLowerValue1(MyDataTabel.Rows.Count)
            ReDim strSensorUpperValue1(MyDataTabel.Rows.Count)
            ReDim strSensorUpperUpperValue1(MyDataTabel.Rows.Count)
            ReDim strSensorLowerValue2(MyDataTabel.Rows.Count)
            ReDim strSensorLowerLowerValue2(MyDataTabel.Rows.Count)
            ReDim strSensorUpperValue2(MyDataTabel.Rows.Count)
            ReDim strSensorUpperUpperValue2(MyDataTabel.Rows.Count)
            ReDim strSetLuxValue(MyDataTabel.Rows.Count)
            ReDim strSetUVValue(MyDataTabel.Rows.Count)

            ReDim strEquipmentName(MyDataTabel.Rows.Count)
            ReDim intEquipmentMasterId(MyDataTabel.Rows.Count)

            ' The second bound of 20 gives channel slots 0 to 20, and channels are stored from 1,
            ' so equipment with more than 20 parameter rows throws inside the channel loop and
            ' falls to Catch.
            ReDim intEquipmentChannelId(MyDataTabel.Rows.Count, 20)
            ReDim strEquipmentChannelName(MyDataTabel.Rows.Count, 20)
            ReDim dblChannelRealTimeValue(MyDataTabel.Rows.Count, 20)
            ReDim strParameterType(MyDataTabel.Rows.Count, 20)
            ReDim dblChannelResolution(MyDataTabel.Rows.Count, 20)
            ReDim intLastPollingId(MyDataTabel.Rows.Count)

            ReDim objThreadOPC(MyDataTabel.Rows.Count)


            ReDim strLastLogDateTime(MyDataTabel.Rows.Count)
            ReDim strTempDataLogDatetime(MyDataTabel.Rows.Count)

            ' Both counts and intServiceRestartDataLog are set to the same row count.
            intTotalActiveEquipment = MyDataTabel.Rows.Count

            ReDim socketServerDatalog(MyDataTabel.Rows.Count)
            ReDim socketServerRealTime(MyDataTabel.Rows.Count)
            ReDim socketServerWrite(MyDataTabel.Rows.Count)
            ReDim remoteIPAddress(MyDataTabel.Rows.Count)
            ReDim remoteEndPoint(MyDataTabel.Rows.Count)

            intDeviceCount = MyDataTabel.Rows.Count

            intServiceRestartDataLog = MyDataTabel.Rows.Count       '$$ Reset the variable to get datalog each time when service start


            '$$ Create the thread array that coantains all the thread within this array
            ReDim thrDataLogThreadArray(MyDataTabel.Rows.Count)


            ' With zero rows the body never runs and intCount1 is still 1 afterwards; with n rows
            ' intCount1 is n + 1 after the loop, and the workers started below use that value.
            For intCount1 = 1 To MyDataTabel.Rows.Count
                ' One Nothing is added to m_ThreadList for each equipment row.
                m_ThreadList.Add(Nothing)
                strEquipmentName(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("EquipmentName").ToString


                ' A null last-log time becomes an empty string; otherwise the year, month, day,
                ' hour and minute are joined with "/", " " and ":", and seconds are dropped.
                If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("EquipmentLastLogDateTime")) = True Then
                    strLastLogDateTime(intCount1) = ""
                Else
                    strLastLogDateTime(intCount1) = MakeString(Convert.ToDateTime(MyDataTabel.Rows(intCount1 - 1).Item("EquipmentLastLogDateTime")).Year, 4) & "/" & _
                    MakeString(Convert.ToDateTime(MyDataTabel.Rows(intCount1 - 1).Item("EquipmentLastLogDateTime")).Month, 2) & "/" & _
                    MakeString(Convert.ToDateTime(MyDataTabel.Rows(intCount1 - 1).Item("EquipmentLastLogDateTime")).Day, 2) & " " & _
                    MakeString(Convert.ToDateTime(MyDataTabel.Rows(intCount1 - 1).Item("EquipmentLastLogDateTime")).Hour, 2) & ":" & _
                    MakeString(Convert.ToDateTime(MyDataTabel.Rows(intCount1 - 1).Item("EquipmentLastLogDateTime")).Minute, 2)
                End If
                strEquipmentId(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("EquipmentId").ToString
                intEquipmentMasterId(intCount1) = CInt(MyDataTabel.Rows(intCount1 - 1).Item("EquipmentMasterId").ToString)
                intVersion(intCount1) = Convert.ToInt16(MyDataTabel.Rows(intCount1 - 1).Item("Version"))
                strEquipmentTypeGroup(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("EquipmentTypeGroup").ToString
                strDoorAccessType(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("DoorAccessType").ToString

                strBiometricIPAddress(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("BiometricIPAddress").ToString
                strEquipmentAccessUserName(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("EquipmentAccessUserName").ToString
                strEquipmentAccessUserCode(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("EquipmentAccessUserCode").ToString

                ' A null limit is stored as "0.0", so later code always gets a string, never
                ' DBNull.
                If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("TempratureLowerLimit")) = True Then
                    strSensorLowerValue1(intCount1) = "0.0"
                Else
                    strSensorLowerValue1(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("TempratureLowerLimit").ToString
                End If
                If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("TempratureUpperLimit")) = True Then
                    strSensorUpperValue1(intCount1) = "0.0"
                Else
                    strSensorUpperValue1(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("TempratureUpperLimit").ToString
                End If
                ' The lower-lower and upper-upper columns are read only when Version is above 400;
                ' version 401 reads them, while version 400 gets "0.0" without reading them.
                If intVersion(intCount1) > 400 Then
                    If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("TempratureLowerLowerLimit")) = True Then
                        strSensorLowerLowerValue1(intCount1) = "0.0"
                    Else
                        strSensorLowerLowerValue1(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("TempratureLowerLowerLimit").ToString
                    End If
                    If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("TempratureUpperUpperLimit")) = True Then
                        strSensorUpperUpperValue1(intCount1) = "0.0"
                    Else
                        strSensorUpperUpperValue1(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("TempratureUpperUpperLimit").ToString
                    End If
                Else
                    strSensorLowerLowerValue1(intCount1) = "0.0"
                    strSensorUpperUpperValue1(intCount1) = "0.0"
                End If

                If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("HumidityLowerLimit")) = True Then
                    strSensorLowerValue2(intCount1) = "0.0"
                Else
                    strSensorLowerValue2(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("HumidityLowerLimit").ToString
                End If
                If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("HumidityUpperLimit")) = True Then
                    strSensorUpperValue2(intCount1) = "0.0"
                Else
                    strSensorUpperValue2(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("HumidityUpperLimit").ToString
                End If
                If intVersion(intCount1) > 400 Then
                    If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("HumidityLowerLowerLimit")) = True Then
                        strSensorLowerLowerValue2(intCount1) = "0.0"
                    Else
                        strSensorLowerLowerValue2(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("HumidityLowerLowerLimit").ToString
                    End If
                    If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("HumidityUpperUpperLimit")) = True Then
                        strSensorUpperUpperValue2(intCount1) = "0.0"
                    Else
                        strSensorUpperUpperValue2(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("HumidityUpperUpperLimit").ToString
                    End If
                Else
                    strSensorLowerLowerValue2(intCount1) = "0.0"
                    strSensorUpperUpperValue2(intCount1) = "0.0"
                End If

                If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("SetLuxValue")) = True Then
                    strSetLuxValue(intCount1) = "0.0"
                Else
                    strSetLuxValue(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("SetLuxValue").ToString
                End If
                If IsDBNull(MyDataTabel.Rows(intCount1 - 1).Item("SetUVValue")) = True Then
                    strSetUVValue(intCount1) = "0.0"
                Else
                    strSetUVValue(intCount1) = MyDataTabel.Rows(intCount1 - 1).Item("SetUVValue").ToString
                End If


                ' The parameter list for each piece of equipment is fetched with its master id
                ' over the same open connection.
                MyChildDataAdapter = New OleDbDataAdapter("Execute EquipmentMasterParameter_ListData " & intEquipmentMasterId(intCount1).ToString, conn)
                MyChildDataAdapter.SelectCommand.CommandType = CommandType.Text
                MyChildDataSet = New DataSet
                MyChildDataAdapter.Fill(MyChildDataSet)
                MyChildDataTabel = MyChildDataSet.Tables(0)
                Dim intCount3 As Integer
                intEquipmentChannelCount(intCount1) = 0
                For intCount3 = 1 To MyChildDataTabel.Rows.Count
                    intEquipmentChannelId(intCount1, intCount3) = MyChildDataTabel.Rows(intCount3 - 1).Item("EquipmentMasterParameterId")
                    strEquipmentChannelName(intCount1, intCount3) = MyChildDataTabel.Rows(intCount3 - 1).Item("ParameterName")
                    strParameterType(intCount1, intCount3) = MyChildDataTabel.Rows(intCount3 - 1).Item("ParameterType")
                    ' Resolution code n from 1 to 4 gives a step of 10^-n, so code 2 gives 0.01;
                    ' any other code, including 0, gives a step of 1.
                    If MyChildDataTabel.Rows(intCount3 - 1).Item("ParameterResolution") = 1 Then
                        dblChannelResolution(intCount1, intCount3) = 0.1
                    ElseIf MyChildDataTabel.Rows(intCount3 - 1).Item("ParameterResolution") = 2 Then
                        dblChannelResolution(intCount1, intCount3) = 0.01
                    ElseIf MyChildDataTabel.Rows(intCount3 - 1).Item("ParameterResolution") = 3 Then
                        dblChannelResolution(intCount1, intCount3) = 0.001
                    ElseIf MyChildDataTabel.Rows(intCount3 - 1).Item("ParameterResolution") = 4 Then
                        dblChannelResolution(intCount1, intCount3) = 0.0001
                    Else
                        dblChannelResolution(intCount1, intCount3) = 1
                    End If
                    ' The channel count ends equal to the number of parameter rows, and the
                    ' channels fill slots 1 to that count.
                    intEquipmentChannelCount(intCount1) = intEquipmentChannelCount(intCount1) + 1
                Next
                ' The child objects are released before the next row builds new ones.
                MyChildDataAdapter.Dispose()
                MyChildDataSet.Dispose()
                MyChildDataTabel.Dispose()


                ' Each data-log worker gets its equipment slot number, and its thread name is the
                ' same number; background threads do not keep the process alive once the service
                ' stops.
                clsThreadObject = New clsThread(intCount1)
                thrThreadObject = New Threading.Thread(AddressOf clsThreadObject.LogThread)
                thrThreadObject.IsBackground = True
                thrThreadObject.Name = intCount1
                thrThreadObject.Start()

                ' The worker is stored at the same index as its equipment data.
                thrDataLogThreadArray(intCount1) = thrThreadObject

            Next

            ' With 3 rows intCount1 is 4, so the real-time worker gets id 4, the general worker id
            ' 4 (name 5), the activation worker id 5 (name 6) and the biometric worker id 6 (name
            ' 7).
            clsThreadObject = New clsThread(intCount1)
            thrThreadObject = New Threading.Thread(AddressOf clsThreadObject.RealTimeThread)
            thrThreadObject.IsBackground = True
            thrThreadObject.Name = intCount1
            thrThreadObject.Start()
            thrRealTimeThread = thrThreadObject

            ' The flag is set only after the real-time worker has been started.
            intServiceRestartReal = 1

            clsThreadObject = New clsThread(intCount1)
            thrThreadObject = New Threading.Thread(AddressOf clsThreadObject.General)
            thrThreadObject.IsBackground = True
            thrThreadObject.Name = intCount1 + 1
            thrThreadObject.Start()

            ' This runs synchronously on the start-up thread, with its own connection, so
            ' strActivationType and strSoftKey are set before the activation worker starts.
            strActivationType = CheckActivationType()
            clsThreadObject = New clsThread(intCount1 + 1)
            thrThreadObject = New Threading.Thread(AddressOf clsThreadObject.ActivationCheck)
            thrThreadObject.IsBackground = True
            thrThreadObject.Name = intCount1 + 2
            thrThreadObject.Start()

            clsThreadObject = New clsThread(intCount1 + 2)
            thrThreadObject = New Threading.Thread(AddressOf clsThreadObject.BiometricThread)
            thrThreadObject.IsBackground = True
            thrThreadObject.Name = intCount1 + 3
            thrThreadObject.Start()

        Catch ex As Exception
            ' Any exception anywhere in the Try block lands here, including a failure after some
            ' workers have already started. Those workers keep running. The cause goes to the
            ' error log file, and a single CheckDatabaseConnection worker with id 0 is started.
            WriteLogFile("OnStart ERROR MESSAGE " & ex.Message, 2, "")
            ' The failure path adds one more Nothing to m_ThreadList, and the worker here uses id
            ' 0 and thread name 0.
            m_ThreadList.Add(Nothing)
            clsThreadObject = New clsThread(0)
            thrThreadObject = New Threading.Thread(AddressOf clsThreadObject.CheckDatabaseConnection)
            thrThreadObject.IsBackground = True
            thrThreadObject.Name = 0
            thrThreadObject.Start()
        Finally
            ' The start-up connection is closed whether start-up succeeded or failed.
            If Not IsNothing(conn) Then conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the setup procedure returns at least one row. With several rows, the
    ''' last row's serial settings are the ones left in the shared fields. On an exception it
    ''' returns False, and any fields already set keep their new values.
    ''' </summary>
    Public Function CheckSMS() As Boolean
        CheckSMS = False
        Dim connTemp As OleDbConnection
        Dim myTempCommand As Object
        Dim myTempReader As OleDbDataReader

        Try
            connTemp = New OleDbConnection(strConnectionString)

            connTemp.Open()

            myTempCommand = New OleDbCommand("Execute ApplicationSetup_SMSTime", connTemp)
            myTempCommand.CommandType = CommandType.Text
            myTempReader = myTempCommand.ExecuteReader
            ' Each row overwrites the same shared SMS fields.
            While myTempReader.Read = True
                CheckSMS = True
                strSMSCommunicationPort = myTempReader("CommunicationPort").ToString
                strSMSParity = myTempReader("Parity").ToString
                strSMSBaudRate = myTempReader("BaudRate").ToString
                strSMSDataBits = myTempReader("DataBits").ToString
                strSMSStopBits = myTempReader("StopBits").ToString
                strSMSSMSDelay = myTempReader("SMSDelay").ToString
            End While
            myTempReader.Close()
        Catch ex As Exception
            CheckSMS = False
            connTemp.Close()
        Finally
            connTemp.Close()
        End Try

    End Function

    ''' <summary>
    ''' Starts from "D" and ends with the ActivationKeyType of the last row returned. An exception
    ''' resets the result to "D" and writes the message to the log.
    ''' </summary>
    Public Function CheckActivationType() As String
        CheckActivationType = "D"
        Dim connTemp As OleDbConnection
        Dim myTempCommand As Object
        Dim myTempReader As OleDbDataReader

        Try
            connTemp = New OleDbConnection(strConnectionString)

            connTemp.Open()

            myTempCommand = New OleDbCommand("Execute ApplicationSetup_ListData", connTemp)
            myTempCommand.CommandType = CommandType.Text
            myTempReader = myTempCommand.ExecuteReader
            While myTempReader.Read = True
                CheckActivationType = myTempReader("ActivationKeyType").ToString
                ' For type "S" the machine fingerprint is saved as the business unit's SoftKey and
                ' kept in strSoftKey; single quotes are doubled so the value stays a valid SQL
                ' literal.
                If CheckActivationType = "S" Then
                    WriteLogFile("CheckActivationType INSIDE LOOP" & DateTime.Now & " " & CheckActivationType & " " & FingerPrint.Value().ToString, 2, "")
                    UpdateTableQuery("Update BusinessUnit Set SoftKey = '" & Replace(FingerPrint.Value().ToString, "'", "''") & "' Where BusinessUnitId = " & Convert.ToInt16(strBusinessUnitCode).ToString)
                    strSoftKey = FingerPrint.Value().ToString
                End If
            End While
            myTempReader.Close()
        Catch ex As Exception
            CheckActivationType = "D"
            connTemp.Close()
            WriteLogFile("CheckActivationType ERROR MESSAGE " & DateTime.Now & " " & ex.Message.ToString, 2, "")
        Finally
            connTemp.Close()
        End Try

    End Function

    ''' <summary>
    ''' Each of the first three m_ThreadList entries gets up to 100 ms to finish and is then
    ''' aborted. Any exception is ignored, so OnStop always returns normally to the service
    ''' controller.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Try
            If Not m_ThreadList Is Nothing Then
                If Not m_ThreadList(0).Join(100) Then
                    m_ThreadList(0).Abort()
                End If
                If Not m_ThreadList(1).Join(100) Then
                    m_ThreadList(1).Abort()
                End If

                If Not m_ThreadList(2).Join(100) Then
                    m_ThreadList(2).Abort()
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
