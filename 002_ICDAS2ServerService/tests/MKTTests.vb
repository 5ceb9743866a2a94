Imports Xunit

''' <summary>
''' MKT daily, weekly, monthly and moving, computed from the logged temperatures.
''' </summary>
Public Class MKTTests

    ''' <summary>
    ''' MKTValue is cast to float8 so that it compares with a Double; with no matching row the
    ''' result is Nothing.
    ''' </summary>
    Private Shared Function StoredMKT(ByVal intId As Integer, ByVal strType As String, ByVal dtmStart As DateTime) As Object
        Return Sql("SELECT MKTValue::float8 FROM EquipmentMasterMKT WHERE EquipmentMasterId = @p1 AND MKTType = @p2 AND StartDate = @p3", intId, strType, dtmStart)
    End Function

    <Fact>
    Public Sub DueDailyMKTStoresEachEquipmentsCompleteDaysAndAdvancesTheTime()
        ResetEquipment()
        Dim intFirst As Integer = AddEquipment("Cold room")
        Dim intSecond As Integer = AddEquipment("Store")
        Dim dtmYesterday As DateTime = Today.AddDays(-1)
        ' The two temperatures yesterday give the MKT worked out below. The humidity reading and
        ' the reading at today's midnight must be left out.
        AddLog(intFirst, "Temperature", dtmYesterday.AddHours(10), 20)
        AddLog(intFirst, "Temperature", dtmYesterday.AddHours(10.5), 30)
        AddLog(intFirst, "Humidity", dtmYesterday.AddHours(10.5), 50)
        ' A log at exactly 00:00 today belongs to today, which is not complete, so it falls
        ' outside yesterday's period.
        AddLog(intFirst, "Temperature", Today, 40)
        AddLog(intSecond, "Temperature", dtmYesterday.AddHours(12), 25)
        ' MKTTimeDaily two days back makes the daily MKT due.
        Sql("UPDATE ApplicationSetup SET MKTTimeDaily = LOCALTIMESTAMP - interval '2 days'")

        Call New Worker(0).AutoMKT("D")

        ' 10000 / (-ln((exp(-10000 / 293.15) + exp(-10000 / 303.15)) / 2)) - 273.15 = 26.2599
        Assert.Equal(26.26, StoredMKT(intFirst, "D", dtmYesterday))
        ' A single reading gives an MKT equal to that reading.
        Assert.Equal(25.0, StoredMKT(intSecond, "D", dtmYesterday))
        ' EndDate is the start of the following day.
        Assert.Equal(Today, Sql("SELECT EndDate FROM EquipmentMasterMKT WHERE EquipmentMasterId = @p1", intFirst))
        ' Today is not complete yet.
        Assert.Equal(2L, Sql("SELECT count(*) FROM EquipmentMasterMKT"))
        Assert.InRange(SecondsSince("MKTTimeDaily"), -1, 20)
        ' The equipment's last MKT time moves to the end of the period it stored.
        Assert.Equal(Today, Sql("SELECT EquipmentLastMKTDateTime FROM EquipmentMaster WHERE EquipmentMasterId = @p1", intFirst))

        ' With MKTTimeDaily only an hour back, a new log from the day before yesterday adds no row
        ' on the second run.
        AddLog(intSecond, "Temperature", dtmYesterday.AddDays(-1), 22)
        Sql("UPDATE ApplicationSetup SET MKTTimeDaily = LOCALTIMESTAMP - interval '1 hour'")
        Call New Worker(0).AutoMKT("D")
        Assert.Equal(2L, Sql("SELECT count(*) FROM EquipmentMasterMKT"))
    End Sub

    <Fact>
    Public Sub WeeklyAndMonthlyMKTCoverTheWeekFromMondayAndTheMonthButNotPeriodsWithoutTemperatures()
        ResetEquipment()
        Dim intId As Integer = AddEquipment("Cold room")
        ' A Wednesday.
        AddLog(intId, "Temperature", #11/19/2025 10:00:00 AM#, 20)
        ' October has only humidity, so it gets no monthly row.
        AddLog(intId, "Humidity", #10/15/2025 10:00:00 AM#, 50)
        Sql("UPDATE ApplicationSetup SET MKTTimeWeekly = LOCALTIMESTAMP - interval '8 days', MKTTimeMonthly = LOCALTIMESTAMP - interval '32 days'")

        Dim objWorker As New Worker(0)
        objWorker.AutoMKT("W")
        objWorker.AutoMKT("M")

        ' The Wednesday's week starts on Monday 17 November and ends on the following Monday; the
        ' month runs from the 1st to the next 1st.
        Assert.Equal(20.0, StoredMKT(intId, "W", #11/17/2025#))
        Assert.Equal(#11/24/2025#, Sql("SELECT EndDate FROM EquipmentMasterMKT WHERE MKTType = 'W'"))
        Assert.Equal(20.0, StoredMKT(intId, "M", #11/1/2025#))
        Assert.Equal(#12/1/2025#, Sql("SELECT EndDate FROM EquipmentMasterMKT WHERE MKTType = 'M'"))
        Assert.Equal(2L, Sql("SELECT count(*) FROM EquipmentMasterMKT"))
        Assert.InRange(SecondsSince("MKTTimeWeekly"), -1, 20)
        Assert.InRange(SecondsSince("MKTTimeMonthly"), -1, 20)
    End Sub

    <Fact>
    Public Sub MovingMKTStoresTheHourFromEachPendingLogTimeAndAdvancesTheTime()
        ResetEquipment()
        Dim intId As Integer = AddEquipment("Cold room")
        ' The logs are at 09:00 (20), 09:30 (30) and 10:30 (25) yesterday.
        Dim dtmFirst As DateTime = Today.AddDays(-1).AddHours(9)
        AddLog(intId, "Temperature", dtmFirst, 20)
        AddLog(intId, "Temperature", dtmFirst.AddMinutes(30), 30)
        AddLog(intId, "Temperature", dtmFirst.AddMinutes(90), 25)
        Sql("UPDATE ApplicationSetup SET MovingMKTTime = LOCALTIMESTAMP - interval '2 hours'")

        Call New Worker(0).MovingMKT()

        Dim strWindows As String = Sql("SELECT string_agg(to_char(FromDate, 'HH24:MI') || '-' || to_char(ToDate, 'HH24:MI:SS') || '=' || MKTValue, ' ' ORDER BY FromDate) FROM EquipmentMasterMovingMKT WHERE EquipmentMasterId = @p1", intId)
        ' Each window runs one hour from a log's time, ending a second early. 09:00 takes 20 and
        ' 30, giving 26.26 as in the daily test; 09:30 takes only 30; 10:30 takes only 25.
        Assert.Equal("09:00-09:59:59=26.26 09:30-10:29:59=30.00 10:30-11:29:59=25.00", strWindows)
        Assert.InRange(SecondsSince("MovingMKTTime"), -1, 20)
    End Sub

End Class
