Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Npgsql

''' <summary>
''' Test data written straight into the test database, with values bound as parameters, and the
''' helpers that run a service's endless loops; shared by both services' tests.
''' </summary>
Friend Module TestDatabase
    Private Const ConnectionString As String = "Host=localhost;Database=ICDAS2_1;Username=icdas;Password=icdas;Pooling=false"

    ''' <summary>
    ''' Runs one statement with values bound to @p1, @p2, ... and returns its first value.
    ''' </summary>
    Friend Function Sql(ByVal strText As String, ByVal ParamArray values() As Object) As Object
        Using conn As New NpgsqlConnection(ConnectionString)
            conn.Open()
            Using cmd As New NpgsqlCommand(strText, conn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & (i + 1), values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Removes every branch and equipment, with their logs, alarms, queued messages and MKT.
    ''' </summary>
    Friend Sub ResetEquipment()
        Sql("DO $$ DECLARE t text; BEGIN FOR t IN SELECT tablename FROM pg_tables WHERE tablename LIKE 'equipmentmasterlog\_%' LOOP EXECUTE 'DROP TABLE ' || t; END LOOP; END $$")
        Sql("TRUNCATE EquipmentMaster, BranchMaster, EmailLog, SMSLog, UserAuditTrail RESTART IDENTITY CASCADE")
    End Sub

    ''' <summary>
    ''' An equipment with a Temperature and a Humidity channel, in that order; returns its id.
    ''' </summary>
    Friend Function AddEquipment(ByVal strName As String, Optional ByVal intBranchId As Integer = 0) As Integer
        Dim intId As Integer = Sql("INSERT INTO EquipmentMaster (EquipmentId, EquipmentName, BranchId) VALUES (@p1, @p1, NULLIF(@p2, 0)) RETURNING EquipmentMasterId", strName, intBranchId)
        Sql("INSERT INTO EquipmentMasterParameter (EquipmentMasterId, ParameterName, ParameterType) VALUES (@p1, 'Temperature', 'Temperature'), (@p1, 'Humidity', 'Humidity')", intId)
        Return intId
    End Function

    ''' <summary>
    ''' Seconds from a time column of the table's first row until now.
    ''' </summary>
    Friend Function SecondsSince(ByVal strColumn As String, Optional ByVal strTable As String = "ApplicationSetup") As Double
        Return Sql("SELECT EXTRACT(EPOCH FROM LOCALTIMESTAMP - " & strColumn & ")::float8 FROM " & strTable)
    End Function

    Friend Sub AddLog(ByVal intId As Integer, ByVal strType As String, ByVal dtmLog As DateTime, ByVal dblValue As Double)
        Sql("INSERT INTO EquipmentMasterLog_" & intId & " (LogDateTime, EquipmentMasterParameterId, ParameterValue) SELECT @p1, EquipmentMasterParameterId, @p2 FROM EquipmentMasterParameter WHERE EquipmentMasterId = @p3 AND ParameterType = @p4", dtmLog, dblValue, intId, strType)
    End Sub

    ''' <summary>
    ''' The number of idle connections whose last statement matches the pattern.
    ''' </summary>
    Friend Function IdleConnections(ByVal strPattern As String) As Long
        Return Sql("SELECT count(*) FROM pg_stat_activity WHERE state = 'idle' AND query ~* @p1", strPattern)
    End Function

    ''' <summary>
    ''' Runs the action and returns whether, a second later, it has left no more idle connections
    ''' whose last statement matches the pattern than there were before.
    ''' </summary>
    Friend Function ClosesItsConnections(ByVal objAction As Action, ByVal strPattern As String) As Boolean
        Dim lngBefore As Long = IdleConnections(strPattern)
        objAction()
        Thread.Sleep(1000)
        Return IdleConnections(strPattern) <= lngBefore
    End Function

    ''' <summary>
    ''' Runs an endless loop on a thread of its own until the condition holds, at most 20 s;
    ''' returns the condition.
    ''' </summary>
    Friend Function RunUntil(ByVal objLoop As ThreadStart, ByVal condition As Func(Of Boolean)) As Boolean
        Dim objThread As New Thread(objLoop) With {.IsBackground = True}
        Dim dtmEnd As DateTime = Now.AddSeconds(20)
        objThread.Start()
        While Not condition() AndAlso Now < dtmEnd
            Thread.Sleep(200)
        End While
        StopThread(objThread)
        Return condition()
    End Function

    ''' <summary>
    ''' Aborts the thread until it has ended: an abort that arrives inside a mail or port call can
    ''' be lost.
    ''' </summary>
    Friend Sub StopThread(ByVal objThread As Thread)
        Do
            objThread.Abort()
        Loop Until objThread.Join(1000)
    End Sub

    ''' <summary>
    ''' A restart batch file of that name in Application.StartupPath that adds a line to a marker
    ''' file each time it runs; returns the marker's path.
    ''' </summary>
    Friend Function WriteRestartBatch(ByVal strName As String) As String
        Dim strBatch As String = Application.StartupPath + "/" + strName
        Dim strMarker As String = Path.Combine(Application.StartupPath, "restarted")
        File.Delete(strMarker)
        File.WriteAllText(strBatch, "#!/bin/sh" & vbLf & "echo started >> '" & strMarker & "'" & vbLf)
        Process.Start("chmod", "+x """ & strBatch & """").WaitForExit()
        Return strMarker
    End Function
End Module
