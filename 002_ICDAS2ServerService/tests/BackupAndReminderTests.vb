Imports System.IO
Imports Xunit

''' <summary>
''' The automatic backup with its clock-sync request, the archive reminders and the supervisor
''' e-mail.
''' </summary>
Public Class BackupAndReminderTests

    ''' <summary>
    ''' Joins every audit activity in insertion order with commas, so one string comparison checks
    ''' both which entries were written and their order; it gives null when the table is empty.
    ''' </summary>
    Private Shared Function AuditTrail() As String
        Return Sql("SELECT string_agg(Activity, ',' ORDER BY UserAuditTrailId) FROM UserAuditTrail")
    End Function

    ''' <summary>
    ''' The column name is concatenated into the text rather than bound, because a parameter can't
    ''' stand for a column. It returns the queued mails' values in EmailLog order.
    ''' </summary>
    Private Shared Function QueuedMail(ByVal strColumn As String) As String
        Return Sql("SELECT string_agg(" & strColumn & ", ',' ORDER BY EmailLogId) FROM EmailLog")
    End Function

    <Fact>
    Public Sub DueBackupDumpsBothDatabasesLocallyAndRemotelyAndRequestsTheClockSync()
        ResetEquipment()
        AddEquipment("Cold room")
        AddEquipment("Store")
        ' The paths end with a slash because the assertions below build file names by appending
        ' straight to them.
        Dim strLocal As String = Path.Combine(Path.GetTempPath(), "icdas-backup") & "/"
        Dim strRemote As String = strLocal & "remote/"
        Directory.CreateDirectory(strRemote)
        ' BackupTime two days back makes the backup due.
        Sql("UPDATE ApplicationSetup SET BackupTime = LOCALTIMESTAMP - interval '2 days', BackupLocalPath = @p1, BackupRemotePath = @p2", strLocal, strRemote)
        ' Clears service status 2, so the StartsWith check below can only pass if the backup wrote
        ' it.
        UpdateServiceTableQuery(2, "")

        ' The pattern matches the last statements of the backup's connections. The call passes
        ' only if, a second later, no more of them sit idle than before.
        Assert.True(ClosesItsConnections(Sub() Call New Worker(0).AutoDatabaseBackUp(), "ApplicationSetup_BackupTime\(|BranchMaster_Populate"))

        ' Two dumps, the database and its archive, go into each of the two folders; each must
        ' carry pg_dump's plain-text header.
        For Each strFile As String In {strLocal & "ICDAS2_1.bak", strLocal & "ICDAS2_1_Archive.bak", strRemote & "ICDAS2_1.bak", strRemote & "ICDAS2_1_Archive.bak"}
            Assert.Contains("PostgreSQL database dump", File.ReadAllText(strFile))
        Next
        Assert.Contains("CREATE TABLE public.equipmentmaster ", File.ReadAllText(strLocal & "ICDAS2_1.bak"))
        Assert.Equal("LOCAL AUTO BACKUP SUCCESSFUL,REMOTE AUTO BACKUP SUCCESSFUL", AuditTrail())
        Assert.StartsWith("LAST TAKEN AT ", Sql("SELECT ServiceStepValue FROM ServiceStatus WHERE ServiceStatusId = 2"))
        ' BackupTime must have moved to now, within 20 s, with a second allowed on the other side.
        Assert.InRange(SecondsSince("BackupTime"), -1, 20)
        ' Each equipment gets one sync request, with user 1001 and remark AUTOMATIC SYNC, ordered
        ' by equipment id.
        Assert.Equal("1:1001:AUTOMATIC SYNC,2:1001:AUTOMATIC SYNC", Sql("SELECT string_agg(EquipmentMasterId || ':' || UserId || ':' || Remark, ',' ORDER BY EquipmentMasterId) FROM EquipmentMasterSyncDate"))

        ' Second run: without the remote folder the local dump is still written, and the missing
        ' path is audited instead of failing the call.
        Directory.Delete(strRemote, True)
        File.Delete(strLocal & "ICDAS2_1.bak")
        ' BackupTime is set back again because the first run moved it to now, so no backup would
        ' be due.
        Sql("UPDATE ApplicationSetup SET BackupTime = LOCALTIMESTAMP - interval '2 days'")
        Call New Worker(0).AutoDatabaseBackUp()
        Assert.True(File.Exists(strLocal & "ICDAS2_1.bak"))
        ' EndsWith, because the first run's two entries come before these.
        Assert.EndsWith(",LOCAL AUTO BACKUP SUCCESSFUL,REMOTE BACKUP PATH DOES NOT EXISTS", AuditTrail())
    End Sub

    <Fact>
    Public Sub ArchiveRemindersGoToEachSupervisorAddressAndTheDayAfterTheLastMovesTheDateAYearOn()
        ResetEquipment()
        ' As in a service with e-mail disabled.
        strSMTPEmaiAddress = Nothing
        ' Branch 1 is a little over 28 days ahead, branch 2 a little over 28 days past and branch
        ' 3 a little over 27 days ahead; the expected mails and dates below show which of them the
        ' reminder picks.
        Dim dtmAhead As DateTime = Now.AddDays(28).AddHours(1)
        Dim dtmPast As DateTime = Now.AddDays(-28).AddHours(-1)
        ' Branch 1's list holds an empty entry between two commas, which must yield no address.
        Sql("INSERT INTO BranchMaster (SupervisorEmailAddress, ArchiveEmailReminderDate) VALUES ('a@localhost,,b@localhost', @p1), ('c@localhost', @p2), ('d@localhost', @p3)", dtmAhead, dtmPast, Now.AddDays(27).AddHours(1))

        Call New Worker(0).AutoArchiveEmailGenerate()

        ' Branch 3's address is absent: it gets no reminder.
        Assert.Equal("a@localhost,b@localhost,c@localhost", QueuedMail("EmailToAddress"))
        Assert.Equal("SuperVisor Email - Auto Archive", Sql("SELECT DISTINCT EmailSubject FROM EmailLog"))
        Assert.Contains("Kindly Archive the Data", QueuedMail("EmailMessage"))
        ' Compared to the minute, so precision lost in the stored timestamp does not matter.
        ' Branch 1's date stays as it was.
        Assert.Equal(dtmAhead.ToString("yyyy-MM-dd HH:mm"), CDate(Sql("SELECT ArchiveEmailReminderDate FROM BranchMaster WHERE BranchId = 1")).ToString("yyyy-MM-dd HH:mm"))
        ' Only branch 2, whose date has passed, has its date moved a year on.
        Assert.Equal(dtmPast.AddYears(1).ToString("yyyy-MM-dd HH:mm"), CDate(Sql("SELECT ArchiveEmailReminderDate FROM BranchMaster WHERE BranchId = 2")).ToString("yyyy-MM-dd HH:mm"))
    End Sub

    <Fact>
    Public Sub DueSupervisorEmailQueuesTheBranchsPendingAlarmsAndReviews()
        ResetEquipment()
        ' EmailTime two days back makes this branch's supervisor e-mail due.
        Dim intBranch As Integer = Sql("INSERT INTO BranchMaster (SupervisorEmailAddress, EmailTime) VALUES ('sup@localhost', LOCALTIMESTAMP - interval '2 days') RETURNING BranchId")
        Dim intId As Integer = AddEquipment("Cold room", intBranch)
        ' Only the unacknowledged alarm, with AcknowledgeStatus 0, may appear in the mail.
        Sql("INSERT INTO EquipmentMasterAlarmAuditTrail (EquipmentMasterId, AlarmLogDateTime, AlarmEvent, AcknowledgeStatus) VALUES (@p1, @p2, 'Temperature HIGH 9.5', 0), (@p1, @p2, 'Temperature LOW 1.0', 1)", intId, #12/1/2026 8:15:00 AM#)
        AddLog(intId, "Temperature", #12/1/2026 8:00:00 AM#, 5)
        ' Marks the first log reviewed, so the pending-review date must be the second log's,
        ' 02/12/2026 09:30.
        Sql("UPDATE EquipmentMasterLog_" & intId & " SET ReviewStatus = 1")
        AddLog(intId, "Temperature", #12/2/2026 9:30:00 AM#, 5)
        Sql("UPDATE ApplicationSetup SET EmailSignature = 'Store manager'")

        Assert.True(ClosesItsConnections(Sub() Call New Worker(0).SupervisorEmail(), "BranchMaster_Populate"))

        Assert.Equal("sup@localhost", QueuedMail("EmailToAddress"))
        Assert.Equal("SuperVisor Email", QueuedMail("EmailSubject"))
        Dim strMessage As String = QueuedMail("EmailMessage")
        Assert.Contains("<B>Cold room</B>", strMessage)
        ' Dates are written day first, as dd/MM/yyyy HH:mm.
        Assert.Contains("<TD width='50%'>01/12/2026 08:15</TD><TD width='50%'>Temperature HIGH 9.5</TD>", strMessage)
        Assert.DoesNotContain("Temperature LOW", strMessage)
        Assert.Contains("Pending From :02/12/2026 09:30", strMessage)
        Assert.Contains("Store manager", strMessage)
        Assert.InRange(SecondsSince("EmailTime", "BranchMaster"), -1, 20)
    End Sub

End Class
