Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The shape of an array whose elements can't cross application domains.
''' </summary>
<Serializable>
Public Class ArrayShape
    ''' <summary>
    ''' One length per dimension in rank order, which Restore passes to Array.CreateInstance to
    ''' rebuild an empty array of the same shape.
    ''' </summary>
    Public Lengths() As Integer
End Class

''' <summary>
''' Service1 started as the service host starts it, in an application domain of its own so that
''' unloading the domain ends its endless workers.
''' </summary>
Public Class ServiceStart
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Derives from Service1 only so that the protected OnStart can be called directly, with no
    ''' service control manager involved.
    ''' </summary>
    Private Class HostedService
        Inherits Service1

        Public Sub Start()
            OnStart(New String() {})
        End Sub
    End Class

    ''' <summary>
    ''' Read once in each application domain: in the service domain Start copies these fields, and
    ''' in the test domain Restore writes them back.
    ''' </summary>
    Friend Shared ReadOnly Fields As FieldInfo() = GetType(Service1).Assembly.GetType("ICDAS2LocalService.modDeclaration").GetFields(BindingFlags.Public Or BindingFlags.Static)

    ''' <summary>
    ''' Runs OnStart, lets the workers make their first passes, and returns modDeclaration's values
    ''' as OnStart left them (arrays of other types as their shape), with the number of live log
    ''' threads and of the connections that OnStart left open.
    ''' </summary>
    Public Function Start() As Dictionary(Of String, Object)
        Dim objService As New HostedService
        objService.Start()
        ' The log, real-time and biometric loops sleep 5000 ms before their first pass, and
        ' ActivationCheck runs at once, so 7000 ms leaves time for one round of each before the
        ' values are copied.
        Thread.Sleep(7000)
        Dim snapshot As New Dictionary(Of String, Object)
        snapshot("OpenStartConnections") = IdleConnections("EquipmentMasterParameter_ListData")
        ' Keeps the service object reachable through the wait and the copy, so it can't be
        ' collected while its workers run.
        GC.KeepAlive(objService)
        For Each objField As FieldInfo In Fields
            Dim value As Object = objField.GetValue(Nothing)
            ' Arrays of non-serializable elements, such as the socket and connection arrays, can't
            ' be marshalled back to the test domain, so only their shape is kept.
            If TypeOf value Is Array AndAlso Not value.GetType().GetElementType().IsSerializable Then
                Dim objArray As Array = value
                snapshot(objField.Name) = New ArrayShape With {.Lengths = Enumerable.Range(0, objArray.Rank).Select(Function(d) objArray.GetLength(d)).ToArray()}
            ElseIf value Is Nothing OrElse TypeOf value Is Array OrElse TypeOf value Is String OrElse value.GetType().IsPrimitive Then
                snapshot(objField.Name) = value
            End If
        Next
        ' Index 0 is skipped because equipment are numbered from 1, so two equipment should give 2
        ' here.
        snapshot("LogThreadsAlive") = thrDataLogThreadArray.Skip(1).Count(Function(objThread) objThread.IsAlive)
        Return snapshot
    End Function
End Class

''' <summary>
''' Two equipment at the equipment stand-in's addresses, started once with the service.
''' </summary>
Public Class LocalServiceFixture
    Public ReadOnly Snapshot As Dictionary(Of String, Object)
    ''' <summary>
    ''' Log rows and channel values that the started service stored.
    ''' </summary>
    Public ReadOnly StoredAfterStart As Long

    Public Sub New()
        ResetEquipment()
        ' Type 'D' makes ActivationCheck call the dongle. The tests expect that call to fail,
        ' which keeps intDongelCheck at 0, so no pass reaches the equipment during the start.
        Sql("UPDATE ApplicationSetup SET ActivationKeyType = 'D', ServiceRestart = 0")
        AddEquipment("127.0.0.2")
        AddEquipment("127.0.0.3")
        ' Only equipment 1 gets limits. Version 401 is above 400, so its lower-lower and
        ' upper-upper limits count in LimitState.
        Sql("UPDATE EquipmentMaster SET Version = 401, BiometricIPAddress = '127.0.0.4', TempratureLowerLowerLimit = 0, TempratureLowerLimit = 2, TempratureUpperLimit = 8, TempratureUpperUpperLimit = 10, HumidityLowerLowerLimit = 20, HumidityLowerLimit = 30, HumidityUpperLimit = 60, HumidityUpperUpperLimit = 80 WHERE EquipmentMasterId = 1")
        ' The tests expect OnStart to turn code 1 into a factor of 0.1 and code 2 into 0.01, and
        ' the row inserted next, which has none set, into 1.0.
        Sql("UPDATE EquipmentMasterParameter SET ParameterResolution = CASE EquipmentMasterId WHEN 1 THEN 1 ELSE 2 END")
        Sql("INSERT INTO EquipmentMasterParameter (EquipmentMasterId, ParameterName, ParameterType) VALUES (2, 'Pressure', 'Pressure')")
        ' With a factor of 0.1, the registers 50 and 450 read as 5 and 45, which lie within
        ' equipment 1's limits.
        WriteRegisters("127.0.0.2", "50,450")
        WriteRegisters("127.0.0.3", "2500,6000,7")
        ' Removed so that the start test sees only the failures written during this start.
        File.Delete(Path.Combine(Application.StartupPath, "QUALEMEX.ini"))
        ' Uses the current setup, so the new domain resolves the same assemblies and the same
        ' startup folder. Unloading the domain is the only way its endless loops stop.
        Dim objDomain As AppDomain = AppDomain.CreateDomain("service", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' The call runs in the service domain through a proxy, and the dictionary is
            ' serialized back, which is why ArrayShape is Serializable.
            Snapshot = CType(objDomain.CreateInstanceAndUnwrap(GetType(ServiceStart).Assembly.FullName, GetType(ServiceStart).FullName), ServiceStart).Start()
        Finally
            ' Unloaded in Finally, so the workers end even when Start throws.
            AppDomain.Unload(objDomain)
        End Try
        StoredAfterStart = Sql("SELECT (SELECT count(*) FROM EquipmentMasterLog_1) + (SELECT count(*) FROM EquipmentMasterLog_2) + (SELECT count(*) FROM EquipmentMasterParameter WHERE ParameterRealValue <> 0)")
    End Sub

    Public Shared Sub WriteRegisters(ByVal strAddress As String, ByVal strValues As String)
        File.WriteAllText(Path.Combine(Application.StartupPath, strAddress & ".registers"), strValues)
    End Sub

    ''' <summary>
    ''' Puts modDeclaration back as OnStart loaded it.
    ''' </summary>
    Public Sub Restore()
        For Each objField As FieldInfo In ServiceStart.Fields
            ' Constants are skipped because a literal field can't be set.
            If Not objField.IsLiteral AndAlso Snapshot.ContainsKey(objField.Name) Then
                Dim value As Object = Snapshot(objField.Name)
                If TypeOf value Is ArrayShape Then
                    value = Array.CreateInstance(objField.FieldType.GetElementType(), CType(value, ArrayShape).Lengths)
                ElseIf TypeOf value Is Array Then
                    ' A clone, so that a test changing elements doesn't change the snapshot for
                    ' the tests after it.
                    value = CType(value, Array).Clone()
                End If
                objField.SetValue(Nothing, value)
            End If
        Next
    End Sub
End Class

''' <summary>
''' The start and each worker's pass, against the test database and the equipment stand-in that
''' test.sh starts (127.0.0.2 and 127.0.0.3, reader 127.0.0.4, port 1234, values from files in
''' this folder).
''' </summary>
Public Class LocalServiceTests
    Implements IClassFixture(Of LocalServiceFixture)

    Private ReadOnly m_Fixture As LocalServiceFixture

    ''' <summary>
    ''' xUnit builds a new instance for each test but one fixture per class. Restoring here
    ''' therefore gives every test OnStart's values, and with parallel runs disabled the tests share
    ''' the static state one at a time.
    ''' </summary>
    Public Sub New(ByVal fixture As LocalServiceFixture)
        m_Fixture = fixture
        fixture.Restore()
    End Sub

    Private Shared Function FileText(ByVal strPrefix As String) As String
        Return String.Join(vbLf, Directory.GetFiles(Application.StartupPath, strPrefix & "*").Select(Function(strFile) File.ReadAllText(strFile)))
    End Function

    Private Shared Function Alarms() As Object
        ' Gives alarms in insertion order as "equipment:event". It gives DBNull when there are no
        ' rows.
        Return Sql("SELECT string_agg(EquipmentMasterId || ':' || AlarmEvent, ',' ORDER BY EquipmentMasterAlarmAuditTrailId) FROM EquipmentMasterAlarmAuditTrail")
    End Function

    <Fact>
    Public Sub OnStartLoadsTheEquipmentAndChannelsAndTheRefusedActivationKeepsEveryPassFromTheEquipment()
        Assert.Equal(2, intTotalActiveEquipment)
        Assert.Equal({Nothing, "127.0.0.2", "127.0.0.3"}, strEquipmentId)
        ' Equipment 2 has three channels because the fixture added the Pressure parameter. Index 0
        ' is unused.
        Assert.Equal({0, 2, 3}, intEquipmentChannelCount)
        Assert.Equal("Humidity", strParameterType(1, 2))
        Assert.Equal(0.1, dblChannelResolution(1, 1))
        Assert.Equal(0.01, dblChannelResolution(2, 2))
        Assert.Equal(1.0, dblChannelResolution(2, 3))
        Assert.Equal("10", strSensorUpperUpperValue1(1))
        Assert.Equal("0.0", strSensorUpperUpperValue1(2))
        Assert.Equal("127.0.0.4", strBiometricIPAddress(1))
        Assert.Equal(2, CInt(m_Fixture.Snapshot("LogThreadsAlive")))
        Assert.Equal(0L, m_Fixture.Snapshot("OpenStartConnections"))

        Assert.Equal(0, intDongelCheck)
        Assert.Contains("ACTIVATION CHECK FAILED: CL32.DLL", File.ReadAllText(Path.Combine(Application.StartupPath, "QUALEMEX.ini")))
        Assert.Equal(0L, m_Fixture.StoredAfterStart)
        Sql("DELETE FROM EquipmentMasterLog_1; UPDATE EquipmentMasterParameter SET ParameterRealValue = 0")
        ' Both passes are called directly while intDongelCheck is 0, and must store nothing.
        ' RealTimePass covers every equipment whatever the index.
        Call New clsThread(1).LogPass()
        Call New clsThread(3).RealTimePass()
        Assert.Equal(0L, Sql("SELECT count(*) FROM EquipmentMasterLog_1"))
        Assert.Equal(0L, Sql("SELECT count(*) FROM EquipmentMasterParameter WHERE ParameterRealValue <> 0"))
    End Sub

    <Fact>
    Public Sub SoftKeyActivationStoresThisMachinesFingerprintAndRefusesWithoutConfigIni()
        ' Set back in Finally, so that the other tests still see dongle activation.
        Sql("UPDATE ApplicationSetup SET ActivationKeyType = 'S'")
        Try
            strActivationType = New Service1().CheckActivationType()
        Finally
            Sql("UPDATE ApplicationSetup SET ActivationKeyType = 'D'")
        End Try
        Assert.Equal("S", strActivationType)
        Dim strSoftKey As String = Sql("SELECT SoftKey FROM BusinessUnit WHERE BusinessUnitId = 1")
        ' 64 uppercase hex digits are a SHA-256 written by BitConverter with its dashes removed.
        Assert.Matches("^[0-9A-F]{64}$", strSoftKey)
        Assert.Equal(strSoftKey, Security.FingerPrint.Value())

        ' Set to 1 first, so that the worker's change to 0 can be observed.
        intDongelCheck = 1
        ' Waits until the refusal is written, not only set: RunUntil stops the worker once the
        ' condition holds.
        Dim strDongle As String = Path.Combine(Application.StartupPath, "QUALEMEX.ini")
        ' The file already holds the start's failure, so growth shows that a new line was written.
        Dim lngLength As Long = New FileInfo(strDongle).Length
        Assert.True(RunUntil(AddressOf New clsThread(4).ActivationCheck, Function() intDongelCheck = 0 AndAlso New FileInfo(strDongle).Length > lngLength))
        Assert.Contains("NO ACTIVATION FOR BUSINESS UNIT 1 IN CONFIG.INI", File.ReadAllText(strDongle))
    End Sub

    <Fact>
    Public Sub LogPassStoresARowPerChannelOnceAMinuteInOneTransaction()
        ' -456 arrives as bytes 254 and 56: 254*256+56 = 65080, above 32767, so CalDecimalValue
        ' gives 65080-65536 = -456. At 0.1 that is -45.6, and 55 gives 5.5.
        LocalServiceFixture.WriteRegisters("127.0.0.2", "55,-456")
        intDongelCheck = 1
        Dim objThread As New clsThread(1)

        objThread.LogPass()

        Dim dtmLog As DateTime = Sql("SELECT EquipmentLastLogDateTime FROM EquipmentMaster WHERE EquipmentMasterId = 1")
        Assert.InRange(dtmLog, Now.AddMinutes(-1), Now)
        ' LogPass sets the seconds to zero, so every row of one minute has the same time.
        Assert.Equal(0, dtmLog.Second)
        Assert.Equal("1:5.5,2:-45.6", Sql("SELECT string_agg(EquipmentMasterParameterId || ':' || ParameterValue, ',' ORDER BY 1) FROM EquipmentMasterLog_1 WHERE LogDateTime = @p1", dtmLog))
        Assert.Equal(dtmLog.ToString("yyyy\/MM\/dd HH:mm"), strLastLogDateTime(1))
        Assert.Contains("Records Date Time : " & strLastLogDateTime(1), FileText("DataLogFile-"))
        ' Same minute: the pass stops at the strLastLogDateTime check, so no rows are added.
        objThread.LogPass()
        Assert.Equal(2L, Sql("SELECT count(*) FROM EquipmentMasterLog_1"))

        ' The third channel's row is refused, so the two before it are rolled back.
        Sql("ALTER TABLE EquipmentMasterLog_2 ADD CHECK (EquipmentMasterParameterId <> 5)")
        Dim strRollBack As String = Path.Combine(Application.StartupPath, "RollBack.ini")
        ' Written first so that the match proves the rollback line is appended, not written over
        ' the file.
        File.WriteAllText(strRollBack, "earlier" & vbLf)
        Call New clsThread(2).LogPass()
        Assert.Equal(0L, Sql("SELECT count(*) FROM EquipmentMasterLog_2"))
        ' The update of the last log time comes after the inserts, so it rolls back with them.
        Assert.Equal(DBNull.Value, Sql("SELECT EquipmentLastLogDateTime FROM EquipmentMaster WHERE EquipmentMasterId = 2"))
        Assert.Matches("^earlier\n.*INSERT INTO EquipmentMasterLog_2", File.ReadAllText(strRollBack))
    End Sub

    <Fact>
    Public Sub RealTimePassStoresTheValuesAndRecordsOneAlarmPerLimitCrossing()
        Sql("DELETE FROM EquipmentMasterAlarmAuditTrail")
        LocalServiceFixture.WriteRegisters("127.0.0.2", "50,450")
        intDongelCheck = 1
        ' Equipment 2 now points at an address with nothing behind it. Its read fails and is
        ' logged, but equipment 1 is still read and stored.
        strEquipmentId(2) = "127.0.0.9"
        Dim objThread As New clsThread(3)

        objThread.RealTimePass()
        Assert.Equal(5.0, dblChannelRealTimeValue(1, 1))
        Assert.Equal("1:5,2:45", Sql("SELECT string_agg(EquipmentMasterParameterId || ':' || ParameterRealValue, ',' ORDER BY 1) FROM EquipmentMasterParameter WHERE EquipmentMasterId = 1"))
        Assert.Equal(DBNull.Value, Alarms())
        Assert.Contains("REAL TIME READ FAILED FOR 127.0.0.9", FileText("DiagnosisFile-"))

        ' 9.5 is above 8 but not above 10, so HIGH. The second pass sees the same state and
        ' records nothing.
        LocalServiceFixture.WriteRegisters("127.0.0.2", "95,450")
        objThread.RealTimePass()
        objThread.RealTimePass()
        ' 10.5 is above 10, so HIGH HIGH, a new state. Humidity 25 is below 30 but not below 20,
        ' so LOW.
        LocalServiceFixture.WriteRegisters("127.0.0.2", "105,250")
        objThread.RealTimePass()
        Assert.Equal("1:Temperature HIGH 9.5,1:Temperature HIGH HIGH 10.5,1:Humidity LOW 25", Alarms())
        Assert.Contains("Alarm Query : Temperature HIGH 9.5", FileText("AlarmLogFile-"))
    End Sub

    <Fact>
    Public Sub BiometricPassRecordsEachNewAccessAtTheReader()
        Sql("DELETE FROM EquipmentMasterAlarmAuditTrail")
        Dim strAccess As String = Path.Combine(Application.StartupPath, "127.0.0.4.access")
        ' The reader's line is "code,name". The second pass sees the same code and records
        ' nothing. A new code records a second access.
        File.WriteAllText(strAccess, "1001,John Smith")
        intDongelCheck = 1
        Dim objThread As New clsThread(6)

        objThread.BiometricPass()
        objThread.BiometricPass()
        File.WriteAllText(strAccess, "1002,Jane Doe")
        objThread.BiometricPass()

        Assert.Equal("1:DOOR ACCESS BY John Smith,1:DOOR ACCESS BY Jane Doe", Alarms())
        Assert.Equal("1002:Jane Doe", Sql("SELECT EquipmentAccessUserCode || ':' || EquipmentAccessUserName FROM EquipmentMaster WHERE EquipmentMasterId = 1"))
    End Sub

    <Fact>
    Public Sub GeneralStartsTheBatchFileOnARestartRequestAndClearsIt()
        Sql("UPDATE ApplicationSetup SET ServiceRestart = 1")
        Dim strMarker As String = WriteRestartBatch("ICDAS2.1 Local Service.bat")
        ' General calls CheckActiveEquipment and then, while intServiceRestart is 1, starts the
        ' batch. The test expects the table's request to be cleared by then.
        Assert.True(RunUntil(AddressOf New clsThread(3).General, Function() File.Exists(strMarker)))
        Assert.Equal(0, CInt(Sql("SELECT ServiceRestart FROM ApplicationSetup")))
        Assert.True(ClosesItsConnections(Sub() CheckActiveEquipment(), "EquipmentMaster_CheckActiveEquipment"))
    End Sub

    <Fact>
    Public Sub GetCRCCheksumIsTheXorOfEveryByte()
        ' 'A' xor 'A' is 0, and 0 xor 'B' (0x42) is 0x42, written as "42".
        Assert.Equal("42", GetCRCCheksum("AAB"))
    End Sub

    <Fact>
    Public Sub CheckDatabaseConnectionStartsTheBatchFileOnceTheDatabaseAnswers()
        Dim strMarker As String = WriteRestartBatch("ICDAS2.1 Local Service.bat")
        ' The test database answers on the first try, so the batch starts within the first pass.
        Assert.True(RunUntil(AddressOf New clsThread(0).CheckDatabaseConnection, Function() File.Exists(strMarker)))
    End Sub

End Class
