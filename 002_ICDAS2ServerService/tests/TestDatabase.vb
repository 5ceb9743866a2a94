Imports Npgsql

''' <summary>
''' Test data written straight into the test database, with values bound as parameters.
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
End Module
