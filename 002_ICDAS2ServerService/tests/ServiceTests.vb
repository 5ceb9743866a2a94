Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The start, the database check and the heartbeat, against the test database.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' Service1 started as the service host starts it.
    ''' </summary>
    Private Class HostedService
        Inherits Service1

        ''' <summary>
        ''' Reaching OnStart through this subclass lets the test start the service without a service
        ''' host.
        ''' </summary>
        Public Sub Start()
            OnStart(New String() {})
        End Sub

        ''' <summary>
        ''' Stops every worker thread that OnStart listed, so their endless loops do not run on
        ''' after the test.
        ''' </summary>
        Public Sub StopWorkers()
            For Each objThread As Thread In m_ThreadList
                StopThread(objThread)
            Next
        End Sub
    End Class

    Private Shared Function ServiceStep(ByVal intId As Integer) As String
        Return GetDATATableField("SELECT ServiceStepValue FROM ServiceStatus WHERE ServiceStatusId=" & intId, "ServiceStepValue", "")
    End Function

    <Fact>
    Public Sub OnStartStartsTheWorkersAndRecordsWhetherEmailAndSmsAreEnabled()
        ' AutoEmail and AutoSMS decide which workers start and what statuses 6 and 7 show.
        UpdateTableQuery("UPDATE ApplicationSetup SET AutoEmail='Y', AutoSMS='N'")
        Dim objService As New HostedService
        Try
            objService.Start()
            ' Heartbeat, MKT daily, monthly and weekly, moving MKT, General and three e-mail workers.
            Assert.Equal(9, objService.m_ThreadList.Count)
            ' Every worker must still be running, not just have been created.
            Assert.All(objService.m_ThreadList.Cast(Of Thread), Sub(objThread) Assert.True(objThread.IsAlive))
            Assert.Equal("EMAIL SYSTEM IS ENABLED", ServiceStep(6))
            Assert.Equal("SMS SYSTEM IS DISABLED", ServiceStep(7))
        Finally
            objService.StopWorkers()
        End Try

        UpdateTableQuery("UPDATE ApplicationSetup SET AutoEmail='N', AutoSMS='Y'")
        objService = New HostedService
        Try
            objService.Start()
            ' The six workers and the two SMS workers.
            Assert.Equal(8, objService.m_ThreadList.Count)
            Assert.Equal("EMAIL SYSTEM IS DISABLED", ServiceStep(6))
            Assert.Equal("SMS SYSTEM IS ENABLED", ServiceStep(7))
        Finally
            objService.StopWorkers()
            ' Both flags are switched off again in Finally so other tests start from that state.
            UpdateTableQuery("UPDATE ApplicationSetup SET AutoEmail='N', AutoSMS='N'")
        End Try
    End Sub

    <Fact>
    Public Sub OnStartWithoutTheDatabaseRunsOnlyTheConnectionCheck()
        ' Clears statuses 1 and 6, so the final asserts prove that OnStart wrote neither without a
        ' database.
        UpdateServiceTableQuery(1, "")
        UpdateServiceTableQuery(6, "")
        Dim strConnectionStringUp As String = strConnectionString
        ' The stub reads the number after the comma as the port, so the connection goes to port 1
        ' and fails.
        strConnectionString = strConnectionString.Replace("Data Source=localhost", "Data Source=localhost,1")
        Dim objService As New HostedService
        Try
            objService.Start()
            ' Only the connection-check thread is started.
            Assert.Equal(1, objService.m_ThreadList.Count)
            Assert.True(CType(objService.m_ThreadList(0), Thread).IsAlive)
            ' The error log can't be reached either: the failure goes to the log file.
            UpdateErrorLog("No database")
            ' The log file is named by month, for example LogFile-Dec-2026.ini.
            Assert.Contains("UPDATEERRORLOG", File.ReadAllText(Path.Combine(Application.StartupPath, "LogFile-" & Now.ToString("MMM-yyyy") & ".ini")))
        Finally
            objService.StopWorkers()
            ' The connection string is restored in Finally so later tests reach the database.
            strConnectionString = strConnectionStringUp
        End Try
        Assert.Equal("", ServiceStep(1))
        Assert.Equal("", ServiceStep(6))
    End Sub

    <Fact>
    Public Sub CheckDatabaseConnectionStartsTheRestartBatchFileOnceTheDatabaseAnswers()
        ' The batch adds a marker line each time it runs; RunUntil stops the loop as soon as the
        ' marker appears, or after 20 s.
        Dim strMarker As String = WriteRestartBatch("ICDAS2.1 Server Service.bat")
        Assert.True(RunUntil(AddressOf New Worker(0).CheckDatabaseConnection, Function() File.Exists(strMarker)))
    End Sub

    <Fact>
    Public Sub GeneralClearsTheRestartFlagAndRestartsOnRequestAndWhenTheScheduledRestartIsDue()
        ' ServiceRestart 1 requests a restart, and a start time two days back makes the scheduled
        ' restart due. Two marker lines mean the batch ran once for each.
        UpdateTableQuery("UPDATE ApplicationSetup SET ServiceRestart = 1, ServerServiceStartTime = LOCALTIMESTAMP - interval '2 days'")
        Dim strMarker As String = WriteRestartBatch("ICDAS2.1 Server Service.bat")
        Assert.True(RunUntil(AddressOf New Worker(0).General, Function() File.Exists(strMarker) AndAlso File.ReadAllLines(strMarker).Length = 2))
        Assert.Equal("0", GetDATATableField("SELECT ServiceRestart FROM ApplicationSetup", "ServiceRestart", ""))
        Dim dtmRestart As DateTime = CDate(GetDATATableField("SELECT ServerServiceStartTime FROM ApplicationSetup", "ServerServiceStartTime", ""))
        ' The scheduled start time must have moved to now.
        Assert.InRange(dtmRestart, Now.AddSeconds(-20), Now)
    End Sub

    <Fact>
    Public Sub CalDecimalValueReadsARegistersTwoBytesAsASigned16BitValue()
        ' High byte &H80 and low byte 0 make 0x8000, which read as signed 16-bit is -32768.
        Assert.Equal(-32768L, New Worker(0).CalDecimalValue(&H80, 0))
    End Sub

    <Fact>
    Public Sub OnePassOfTheHeartbeatRecordsTheServiceAsPolled()
        ' Resets both status fields and the poll text, so each must be written by this pass.
        UpdateTableQuery("UPDATE ApplicationSetup SET CommunicationStatus=0, ApplicationStatus=NULL")
        UpdateServiceTableQuery(1, "")
        Assert.True(RunUntil(AddressOf New Worker(0).UpdateCommunicationStatus, Function() ServiceStep(1) <> ""))
        Dim strPoll As String = ServiceStep(1)
        Assert.StartsWith("SERVICE LAST POLL AT ", strPoll)
        ' Substring(21) skips "SERVICE LAST POLL AT ", which is 21 characters long.
        Dim dtmPoll As DateTime = DateTime.ParseExact(strPoll.Substring(21), "yyyy-MMM-dd HH:mm:ss", Nothing)
        Assert.InRange(dtmPoll, Now.AddSeconds(-20), Now)
        Assert.Equal("1", GetDATATableField("SELECT CommunicationStatus FROM ApplicationSetup", "CommunicationStatus", ""))
        Dim dtmStatus As DateTime = CDate(GetDATATableField("SELECT ApplicationStatus FROM ApplicationSetup", "ApplicationStatus", ""))
        Assert.InRange(dtmStatus, Now.AddSeconds(-20), Now)
    End Sub

End Class
