' Runs the background jobs of a Windows service that works against a SQL Server database of
' equipment logs. Each loop method repeats one job forever, swallows any exception and sleeps a
' fixed interval before the next pass. Most jobs first run a stored procedure that returns a due
' flag, act only when that flag equals 1, and then call the matching _Update procedure so the run
' is recorded. The jobs compute MKT periods, build and queue supervisor and archive-reminder
' mails, send queued mail over SMTP and queued SMS through a serial helper or a GSM modem, back up
' and shrink the databases, and restart the service through a batch file. Connections, readers,
' loop counters and m_thMain are instance fields that these methods share.
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports GsmComm.GsmCommunication
Imports System.Threading
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Holds the index it was built with plus many instance fields that its methods reuse as scratch
''' state, so loops running on the same instance share connections, readers and the i and j
''' counters.
''' </summary>
Public Class Worker
    '/ Gets or sets the thread attached to this work.
    Private m_thMain As Thread

    '/ Tag to kill the thread
    Private m_booMustStop As Boolean = False

    ''' <summary>
    ''' Seeded from the millisecond part of the clock, which ranges from 0 to 999.
    ''' </summary>
    Private m_rndGen As New Random(Now.Millisecond)
    Private adoCommand As OleDb.OleDbCommand
    ''' <summary>
    ''' Class-level counters; manageSupervisorEmail, ManageAutoArchiveEmail and SyncRTC loop with
    ''' these rather than with locals, so their values are shared with any other method of the
    ''' instance that uses i or j.
    ''' </summary>
    Dim i, j As Integer
    Dim conn As OleDb.OleDbConnection
    ''' <summary>
    ''' Reassigned to a fresh connection by MovingMKT, AutoMKT, GetSupervisorEmail, both test
    ''' generators, AutoDatabaseBackUp, General and UpdateErrorTable; each one closes whatever the
    ''' field holds at that moment in its Finally block.
    ''' </summary>
    Dim connTemp As OleDb.OleDbConnection
    Dim strQuery As String
    Dim myCommand As OleDb.OleDbCommand

    Dim Query_Archive As String
    Dim myGridDataReader As OleDb.OleDbDataReader

    Dim myDisplayDataReader As OleDb.OleDbDataReader
    Dim MyDataAdapter As OleDb.OleDbDataAdapter
    Dim MyDataSet As DataSet
    Dim myReader As OleDb.OleDbDataReader

    Dim MyDataTabel As DataTable
    Dim MyTempDataAdapter As OleDb.OleDbDataAdapter
    Dim MyTempDataSet As DataSet
    Dim myTempReader As OleDb.OleDbDataReader

    Dim MyTempDataTabel As DataTable
    Private Errors As Array
    Dim names(0) As String, values(0) As Object

    '/ Objects
    Private TimeoutObject As New ManualResetEvent(False)
    Private intChUnit As Integer
    Private intChDecimal As Double
    Private dblChannelValue As Double
    Private strLogDateTime As String
    Dim strDate As String
    Dim strMonth As String
    Dim strHours As String
    Dim strMin As String
    Dim stryear As String
    Private blnOPCServerConnected As Boolean
    Private strLastAlarmLogDateTime As String
    Private blnLiftServerConnection As Boolean
    Private IsConnectionSuccessful As Boolean = False
    Dim write_data As Byte()
    Private Const fctReadCoil As Byte = &H1
    Private Const fctReadDiscreteInputs As Byte = &H2
    Private Const fctReadHoldingRegister As Byte = &H3
    Private Const fctReadInputRegister As Byte = &H4
    Private Const fctWriteSingleCoil As Byte = &H5
    Private Const fctWriteSingleRegister As Byte = &H6
    ''' <summary>
    ''' CreateWriteHeader compares the function code with this value, so among these constants only
    ''' 15 and 16 get the quantity and byte-count fields in the written header.
    ''' </summary>
    Private Const fctWriteMultipleCoils As Byte = &HF
    Private Const fctWriteMultipleRegister As Byte = &H10
    ''' <summary>
    ''' Opt_SendSMS opens its port through objclsOptSMS but closes it through this instance.
    ''' </summary>
    Dim objclsSMS As New clsSMS
    Dim objclsOptSMS As New SMSapplication.clsOptionSMS
    ''' <summary>
    ''' The default SerialPort made here is replaced by whatever OpenPort returns on each
    ''' Opt_SendSMS run that has rows to send.
    ''' </summary>
    Dim port As New System.IO.Ports.SerialPort

    Dim m_ThreadIndex As Integer
    '/ Constructor
    Public Sub New(ByVal ThreadIndex As Integer)
        m_ThreadIndex = ThreadIndex
    End Sub
    ''' <summary>
    ''' Heartbeat loop: about every half second it marks communication as up, refreshes the service
    ''' status row and checks whether a database backup is due.
    ''' </summary>
    Public Sub UpdateCommunicationStatus()
        '/ Synchronized comment, we set a variable reading to parallele thread state
        '/ in order to tell our tread whenever we want to let him end
        '/ Tread is pending by half a second
        While True
            m_thMain = Thread.CurrentThread
            Try
                ' There is no WHERE clause, so every ApplicationSetup row gets CommunicationStatus
                ' 1 and the current time; the MMM part of the format is the current culture's
                ' month abbreviation.
                UpdateTableQuery("UPDATE ApplicationSetup SET CommunicationStatus=1,ApplicationStatus = '" & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss") & "'")
                ' The intAUTOEMAIL row is written by both AutoEmailGenerate and AutoEmailSend, so
                ' it shows whichever wrote last.
                UpdateServiceTableQuery(intSERVICESTATUS, "SERVICE LAST POLL AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"))
                ' The backup check runs on this same thread, so while a backup, shrink or
                ' archive-mail pass is in progress the heartbeat above stops advancing. When no
                ' backup is due it costs one stored-procedure query per pass. An exception from
                ' either of the two updates above skips the backup check for that pass.
                AutoDatabaseBackUp()
            Catch ex As Exception

            End Try
            Thread.Sleep(500)
        End While

    End Sub
    ''' <summary>
    ''' Calls MovingMKT every 10 seconds; the real schedule is the due flag in the database, so the
    ''' 10 seconds only limit how late a due run can start.
    ''' </summary>
    Public Sub GenerateMovingMKT()

        While True
            m_thMain = Thread.CurrentThread
            Try
                MovingMKT()
            Catch ex As Exception

            End Try
            Dim t As New TimeSpan(0, 0, 10)
            Thread.Sleep(t)
        End While
    End Sub
    ''' <summary>
    ''' Reads one row from ApplicationSetup_MovingMKTTime. Only when MovingMKTDiff is 1 does it walk
    ''' every equipment, fetch that equipment's pending moving-MKT rows and hand each row's
    ''' LogDateTime, with the current time as the end, to GetMovingMKT. The last-run time is
    ''' advanced only when the whole walk finishes without an exception, because the update sits in
    ''' the same Try as the loop.
    ''' </summary>
    Public Sub MovingMKT()
        Try
            Dim j As Integer = 0
            Dim LastExecutionDateTime As DateTime
            Dim intDiffMin As Integer
            Dim myReader, myTempReader As OleDb.OleDbDataReader
            Dim MyTempDataTabel As DataTable
            connTemp = New OleDb.OleDbConnection(strConnectionString)
            connTemp.Open()
            Dim myCommand As Object = New OleDb.OleDbCommand("Execute ApplicationSetup_MovingMKTTime", connTemp)
            myCommand.CommandType = CommandType.Text
            myReader = myCommand.ExecuteReader
            ' If the procedure returns no row, Read returns False and the column reads below
            ' throw; the outer Catch swallows that, so nothing runs on that pass.
            myReader.Read()
            intDiffMin = myReader("MovingMKTDiff")
            LastExecutionDateTime = myReader("MovingMKTTime")
            myReader.Close()
            myCommand.Dispose()
            If intDiffMin = 1 Then
                Try
                    Dim myCommand_Equipment As Object = New OleDb.OleDbCommand("Execute EquipmentMaster_Populate 0", connTemp)
                    myCommand_Equipment.CommandType = CommandType.Text
                    myTempReader = myCommand_Equipment.ExecuteReader
                    While myTempReader.Read()
                        ' The equipment id is placed straight into the Exec text; the equipment
                        ' reader stays open on connTemp while GetDATATable and GetMovingMKT do
                        ' their own work.
                        MyTempDataTabel = GetDATATable("Exec EquipmentMasterLogMovingMKT_GetPending " & myTempReader("EquipmentMasterId").ToString & "")
                        For j = 0 To MyTempDataTabel.Rows.Count - 1
                            ' The two dates are formatted to text and passed to DateTime
                            ' parameters, so late binding converts them back; that round trip
                            ' drops fractions of a second and relies on the current culture
                            ' reading its own MMM month abbreviation.
                            GetMovingMKT(Convert.ToDateTime(MyTempDataTabel.Rows(j)("LogDateTime")).ToString("yyyy-MMM-dd HH:mm:ss"), DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"), myTempReader("EquipmentMasterId").ToString)
                        Next
                    End While
                    myTempReader.Close()
                    UpdateTableQuery("Execute ApplicationSetup_MovingMKTTime_Update")
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception

        Finally
            connTemp.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Lists the log rows of equipment Id between FromDate and ToDate and, for each one, asks
    ''' EquipmentMasterMovingMKT_Manage to work on a one-hour window that starts at that row's time.
    ''' The connection is private to this call, so the caller's reader on connTemp is not disturbed.
    ''' </summary>
    Public Sub GetMovingMKT(ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal Id As String)
        Dim connTemp_Temp As OleDb.OleDbConnection
        Try
            Dim MyChildReader As OleDb.OleDbDataReader
            connTemp_Temp = New OleDb.OleDbConnection(strConnectionString)
            connTemp_Temp.Open()
            Dim MyCommand As Object

            MyCommand = New OleDb.OleDbCommand("Execute EquipmentMasterLog_ListData '" & FromDate.ToString("yyyy-MMM-dd HH:mm:ss") & "','" & ToDate.ToString("yyyy-MMM-dd HH:mm:ss") & "'," & Id & "", connTemp_Temp)
            MyCommand.CommandType = CommandType.Text
            MyChildReader = MyCommand.ExecuteReader
            While MyChildReader.Read
                Try
                    ' The window end is the start plus 60 minutes minus one second, so it stays
                    ' inside the hour: a LogDateTime of 10:15:00 gives 10:15:00 to 11:14:59. A
                    ' failure for one row is swallowed and the next row is still tried.
                    UpdateTableQuery("Exec EquipmentMasterMovingMKT_Manage '" & Convert.ToDateTime(MyChildReader("LogDateTime")).ToString("yyyy-MMM-dd HH:mm:ss") & "','" & (Convert.ToDateTime(MyChildReader("LogDateTime")).AddMinutes(60)).AddSeconds(-1).ToString("yyyy-MMM-dd HH:mm:ss") & "'," & Id & "")
                Catch ex As Exception

                End Try
            End While
            MyChildReader.Close()

        Catch ex As Exception
            ' Close is called in both Catch and Finally; closing an OleDbConnection that is
            ' already closed does nothing.
            connTemp_Temp.Close()
        Finally
            connTemp_Temp.Close()
        End Try

    End Sub

    ''' <summary>
    ''' The three MKT loops differ only in the type letter they pass (D, M or W); each polls every
    ''' 10 seconds and AutoMKT decides from the database whether that type is due.
    ''' </summary>
    Public Sub GenerateMKTDaily()
        While True
            m_thMain = Thread.CurrentThread
            Try
                AutoMKT("D")
            Catch ex As Exception

            End Try
            Dim t As New TimeSpan(0, 0, 10)
            Thread.Sleep(t)
        End While
    End Sub
    Public Sub GenerateMKTMonthly()
        While True
            m_thMain = Thread.CurrentThread
            Try
                AutoMKT("M")
            Catch ex As Exception

            End Try
            Dim t As New TimeSpan(0, 0, 10)
            Thread.Sleep(t)
        End While
    End Sub
    Public Sub GenerateMKTWeekly()
        While True
            m_thMain = Thread.CurrentThread
            Try
                AutoMKT("W")
            Catch ex As Exception

            End Try
            Dim t As New TimeSpan(0, 0, 10)
            Thread.Sleep(t)
        End While
    End Sub
    ''' <summary>
    ''' Reads the daily, weekly and monthly due flags from one row but acts only on the type named
    ''' by strMKTType; any letter other than D, W or M does nothing. For the chosen type MKT runs
    ''' first and the matching ApplicationSetup_MKTTime_Update follows. MKT swallows exceptions
    ''' raised inside its Try, so the run time is recorded even when some equipment failed.
    ''' </summary>
    Public Sub AutoMKT(ByVal strMKTType As String)
        Try
            Dim LastExecutionDateTime_Daily, LastExecutionDateTime_Monthly, LastExecutionDateTime_Weekly As DateTime
            Dim intDiffMin_Daily, intDiffMin_Monthly, intDiffMin_Weekly As Integer
            Dim myReader As OleDb.OleDbDataReader
            connTemp = New OleDb.OleDbConnection(strConnectionString)
            connTemp.Open()
            Dim myCommand As Object = New OleDb.OleDbCommand("Execute ApplicationSetup_MKTTime", connTemp)
            myCommand.CommandType = CommandType.Text
            myReader = myCommand.ExecuteReader
            myReader.Read()
            intDiffMin_Daily = myReader("MKTTimeDailyDiff")
            intDiffMin_Weekly = myReader("MKTTimeWeeklyDiff")
            intDiffMin_Monthly = myReader("MKTTimeMonthlyDiff")
            LastExecutionDateTime_Daily = myReader("MKTTimeDaily")
            LastExecutionDateTime_Weekly = myReader("MKTTimeWeekly")
            LastExecutionDateTime_Monthly = myReader("MKTTimeMonthly")
            myReader.Close()
            myCommand.Dispose()
            If strMKTType = "D" Then
                If intDiffMin_Daily = 1 Then
                    MKT("D")
                    UpdateTableQuery("Execute ApplicationSetup_MKTTime_Update 'D'")
                End If
            ElseIf strMKTType = "W" Then
                If intDiffMin_Weekly = 1 Then
                    MKT("W")
                    UpdateTableQuery("Execute ApplicationSetup_MKTTime_Update 'W'")
                End If
            ElseIf strMKTType = "M" Then
                If intDiffMin_Monthly = 1 Then
                    MKT("M")
                    UpdateTableQuery("Execute ApplicationSetup_MKTTime_Update 'M'")
                End If
            End If
        Catch ex As Exception

        Finally
            connTemp.Close()
        End Try
    End Sub
    ''' <summary>
    ''' For every equipment, asks EquipmentMasterLogMKT_GetPending for the periods of this type that
    ''' are still pending and calls EquipmentMasterMKT_Manage once per period. Afterwards it sets
    ''' EquipmentLastMKTDateTime to the newest LogDateTime in that equipment's own log table. A
    ''' failure for one equipment is caught inside the loop, so the remaining equipment still run.
    ''' </summary>
    Public Sub MKT(ByVal strMKTType As String)
        Dim connTemp_Temp As OleDb.OleDbConnection = Nothing
        Dim i As Integer = 0
        Try

            connTemp_Temp = New OleDb.OleDbConnection(strConnectionString)
            connTemp_Temp.Open()
            Dim MyCommand As Object
            Dim MyChildReader As OleDb.OleDbDataReader

            MyCommand = New OleDb.OleDbCommand("Execute EquipmentMaster_Populate 0", connTemp_Temp)
            MyCommand.CommandType = CommandType.Text
            MyChildReader = MyCommand.ExecuteReader

            While MyChildReader.Read
                Try
                    ' The type letter is passed through unchanged, so the pending periods depend
                    ' on it being D, W or M as sent by AutoMKT.
                    Dim MyDataTabel As DataTable = GetDATATable("Exec EquipmentMasterLogMKT_GetPending " & MyChildReader("EquipmentMasterId").ToString & ",'" & strMKTType & "'")
                    For i = 0 To MyDataTabel.Rows.Count - 1
                        ' The literal 00:00:00 in the format cuts both ends to midnight: a
                        ' StartDate at 14:30 and an EndDate at 09:00 a week later are sent as
                        ' those two days at 00:00:00.
                        UpdateTableQuery("Exec EquipmentMasterMKT_Manage '" & Convert.ToDateTime(MyDataTabel.Rows(i)("StartDate")).ToString("yyyy-MMM-dd 00:00:00") & "','" & Convert.ToDateTime(MyDataTabel.Rows(i)("EndDate")).ToString("yyyy-MMM-dd 00:00:00") & "'," & MyChildReader("EquipmentMasterId").ToString & ",'" & strMKTType & "'")
                    Next
                    ' The log table name is built as EquipmentMasterLog_ followed by the id, so
                    ' equipment 12 reads EquipmentMasterLog_12. This runs even when no periods
                    ' were pending.
                    UpdateTableQuery("Update EquipmentMaster SET EquipmentLastMKTDateTime= (Select Max(LogDateTime) from EquipmentMasterLog_" & MyChildReader("EquipmentMasterId").ToString & ")   Where EquipmentMasterId=" & MyChildReader("EquipmentMasterId").ToString)
                Catch ex As Exception

                End Try
            End While
            MyChildReader.Close()

        Catch ex As Exception

        Finally
            connTemp_Temp.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Runs the supervisor mail check every 10 seconds; whether a branch is due is decided per
    ''' branch in GetSupervisorEmail.
    ''' </summary>
    Public Sub AutoSupervisorEmailGenerate()
        While True
            m_thMain = Thread.CurrentThread
            Try
                SupervisorEmail()
            Catch ex As Exception

            End Try
            Dim t As New TimeSpan(0, 0, 10)
            Thread.Sleep(t)
        End While
    End Sub
    ''' <summary>
    ''' Walks every branch returned by BranchMaster_Populate and runs the due check for each one.
    ''' GetSupervisorEmail uses the shared connTemp, so the branch reader can stay open here on its
    ''' own connection while it runs.
    ''' </summary>
    Public Sub SupervisorEmail()
        Dim connTemp_Temp As OleDb.OleDbConnection
        Try
            Dim MyChildReader As OleDb.OleDbDataReader
            connTemp_Temp = New OleDb.OleDbConnection(strConnectionString)
            connTemp_Temp.Open()
            Dim MyCommand As Object

            MyCommand = New OleDb.OleDbCommand("Execute BranchMaster_Populate 0", connTemp_Temp)
            MyCommand.CommandType = CommandType.Text
            MyChildReader = MyCommand.ExecuteReader
            While MyChildReader.Read
                GetSupervisorEmail(MyChildReader("BranchId").ToString)
            End While

            MyChildReader.Close()
        Catch ex As Exception

        Finally
            connTemp_Temp.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Same due-flag pattern applied per branch: a SupervisorEmailDiff of 1 builds and queues the
    ''' mail and then calls BranchMaster_SupervisorEmailTime_Update for that branch.
    ''' manageSupervisorEmail catches its own exceptions, so the update follows each attempt,
    ''' including one that queued nothing.
    ''' </summary>
    Public Sub GetSupervisorEmail(ByVal Id As String)
        Try
            Dim LastExecutionDateTime As DateTime
            Dim intDiffMin As Integer = 0
            Dim myReader As OleDb.OleDbDataReader
            connTemp = New OleDb.OleDbConnection(strConnectionString)
            connTemp.Open()
            Dim myCommand As Object = New OleDb.OleDbCommand("Execute BranchMaster_SupervisorEmailTime " & Id, connTemp)
            myCommand.CommandType = CommandType.Text
            myReader = myCommand.ExecuteReader
            myReader.Read()
            intDiffMin = myReader("SupervisorEmailDiff")
            LastExecutionDateTime = myReader("EmailTime")
            myReader.Close()
            myCommand.Dispose()

            If intDiffMin = 1 Then
                Try
                    manageSupervisorEmail(Id)
                    UpdateTableQuery("Execute BranchMaster_SupervisorEmailTime_Update " & Id)
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        Finally
            connTemp.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Builds one HTML mail per branch with two sections, alarms awaiting acknowledgment and log
    ''' periods awaiting review, across every equipment of the branch, then queues one copy for each
    ''' supervisor address. Any exception ends the method quietly, so a failure while building the
    ''' body means nothing is queued for that branch on this run.
    ''' </summary>
    Public Sub manageSupervisorEmail(ByVal BId As String)
        Try
            Dim strEmailBody As String
            Dim strAHHTML As String = ""
            Dim strTTHTML As String = ""
            'Compose the message that can be send
            Dim MyTempDataTabel, MyTempDataTabel_EquipmentMasterAlarmAuditTrail, MyTempDataTabel_LogDate, MyTempDataTabel_Footer As DataTable
            strEmailBody = ""
            MyTempDataTabel = GetDATATable("Execute EquipmentMaster_Populate 0," & BId & "")
            strAHHTML = ""
            strTTHTML = ""
            Dim k As Long
            ' Uses the class fields i and j as counters, and the inner k loop runs once for each
            ' review row.
            For i = 0 To MyTempDataTabel.Rows.Count - 1
                MyTempDataTabel_EquipmentMasterAlarmAuditTrail = GetDATATable("Execute EquipmentMasterAlarmAuditTrail_ListData 0,'" & MyTempDataTabel.Rows(i)("EquipmentMasterId").ToString & "','3'")
                If Not IsDBNull(MyTempDataTabel_EquipmentMasterAlarmAuditTrail) Then
                    For j = 0 To MyTempDataTabel_EquipmentMasterAlarmAuditTrail.Rows.Count - 1
                        ' The equipment name row is written only before the first alarm, so
                        ' equipment with no listed alarms adds nothing to this section; two alarms
                        ' give one bold name row followed by two rows of time (dd/MM/yyyy HH:mm)
                        ' and event text.
                        If j = 0 Then
                            strAHHTML &= "<TR>"
                            strAHHTML &= "<TD  width='50%'><B>" & MyTempDataTabel.Rows(i)("EquipmentName").ToString & "</B></TD>"
                            strAHHTML &= "<TD  width='50%'>&nbsp;</TD>"
                            strAHHTML &= "</tr>"
                        End If
                        strAHHTML &= "<TR>"
                        strAHHTML &= "<TD width='50%'>" & Convert.ToDateTime(MyTempDataTabel_EquipmentMasterAlarmAuditTrail.Rows(j)("AlarmLogDateTime")).ToString("dd/MM/yyyy HH:mm") & "</TD>"
                        strAHHTML &= "<TD width='50%'>" & MyTempDataTabel_EquipmentMasterAlarmAuditTrail.Rows(j)("AlarmEvent").ToString & "</TD>"
                        strAHHTML &= "</tr>"
                    Next
                End If

                MyTempDataTabel_LogDate = GetDATATable("Execute EquipmentMasterLog_LogDateTime_Populate '" & MyTempDataTabel.Rows(i)("EquipmentMasterId").ToString & "','0'")
                If Not IsDBNull(MyTempDataTabel_LogDate) Then
                    ' Unlike the alarm section, every review row repeats the equipment name next
                    ' to the earliest pending log time returned for it.
                    For k = 0 To MyTempDataTabel_LogDate.Rows.Count - 1
                        strTTHTML &= "<TR>"
                        strTTHTML &= "<TD width='50%'><B>" & MyTempDataTabel.Rows(i)("EquipmentName").ToString & "</B></TD>"
                        strTTHTML &= "<TD width='50%'>" & "Pending From :" & Convert.ToDateTime(MyTempDataTabel_LogDate.Rows(k)("MINLogDateTime")).ToString("dd/MM/yyyy HH:mm") & "</TD>"
                        strTTHTML &= "</tr>"
                    Next
                End If
            Next
            ' Layout: a bordered table with the alarm header and rows, then the review header and
            ' rows; a second table carrying the signature is appended after the closing body tag.
            strEmailBody &= "<body bgcolor='#ffffff'  topmargin='0' leftmargin='0' rightmargin='0' marginwidth='0' marginheight='0' >"
            strEmailBody &= "<br><br><TABLE cellSpacing='0' cellPadding='0' width='96%' align='center' border='0' style='border:1px solid #e0f2d8;background-color:#FFFFFF;padding:0 0 0 20px'>"
            strEmailBody &= "<TBODY>"
            strEmailBody &= "<tr ALIGN='CENTER' bgcolor='#e0f2d8'>"
            strEmailBody &= "<TD style='font-family:Verdana;font-size:18px;line-height:22px;color:#10542f;font-weight:bold' colspan='2' align='Center'><B>Alarms Pending for Acknowledgment</B></TD>"
            strEmailBody &= "</tr>"
            strEmailBody &= strAHHTML
            strEmailBody &= "<tr ALIGN='CENTER' bgcolor='#e0f2d8'>"
            strEmailBody &= "<TD style='font-family:Verdana;font-size:18px;line-height:22px;color:#10542f;font-weight:bold' colspan='2' align='Center'><B>Pending Review Log</B></TD>"
            strEmailBody &= "</tr>"
            strEmailBody &= strTTHTML
            strEmailBody &= "</TBODY>"
            strEmailBody &= "</TABLE>"
            strEmailBody &= "</body>"
            strEmailBody &= "<TABLE cellSpacing='0' cellPadding='0' width='96%' border='0' align='left'>"
            strEmailBody &= "<tr>"
            strEmailBody &= "<TD width='50%'>&nbsp;</TD>"
            strEmailBody &= "<TD width='50%'>&nbsp;</TD>"
            strEmailBody &= "</tr>"
            'FOOTER CODE
            MyTempDataTabel_Footer = GetDATATable("Execute ApplicationSetup_ListData")
            strEmailBody &= "<tr>"
            ' Only the first row of ApplicationSetup_ListData supplies the signature, and its line
            ' breaks become <br/> so they show in HTML. An empty result makes Rows(0) throw, which
            ' lands in the method's Catch, so no mail is queued.
            strEmailBody &= "<TD style='font-family:Verdana;font-size:12px;line-height:22px;color:#000000;font-weight:bold' colspan='2' align='left'>" & MyTempDataTabel_Footer.Rows(0)("EmailSignature").ToString.Replace(Environment.NewLine, "<br/>") & "</TD>"
            strEmailBody &= "</tr>"
            strEmailBody &= "</TABLE>"
            'END FOOTER CODE
            Dim MyDataTab As DataTable = GetDATATable("Execute BranchMaster_ListData " & BId & ",0")
            If Not IsDBNull(MyDataTab) Then
                If MyDataTab.Rows.Count > 0 Then
                    ' SupervisorEmailAddress holds a comma-separated list; each non-empty entry
                    ' gets its own queued row, so "A,,B" queues two mails and skips the empty
                    ' middle entry.
                    Dim strToEmailAddress As String = MyDataTab.Rows(0)("SupervisorEmailAddress").ToString
                    Dim aryToEmailAddress() As String = strToEmailAddress.Split(",")
                    For i = 0 To aryToEmailAddress.Length - 1
                        If aryToEmailAddress(i) <> "" Then
                            ' The seven positional values are a 0, the timestamp, the sender, one
                            ' recipient, the HTML body, another 0 and the subject text. The mail
                            ' is only written through the procedure here and is not sent from this
                            ' method.
                            ExecuteProcedure("{CALL EmailLog_ManageTestMail(?,?,?,?,?,?,?)}", 0, DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"), strSMTPEmaiAddress, aryToEmailAddress(i), strEmailBody, 0, "SuperVisor Email")
                        End If
                    Next
                End If
            End If

        Catch ex As Exception

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Every half second runs EmailLog_Manage and then writes the status text; if the procedure
    ''' throws, the status row is not updated for that pass.
    ''' </summary>
    Public Sub AutoEmailGenerate()

        While True
            'Synchronized comment, we set a variable reading to parallele thread state
            'in order to tell our tread whenever we want to let him end
            'Tread is pending by half a second
            m_thMain = Thread.CurrentThread
            Try
                UpdateTableQuery("Exec EmailLog_Manage")
                UpdateServiceTableQuery(intAUTOEMAIL, "EMAIL GENERATED SUCCESSFULLY AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"))
            Catch ex As Exception

            End Try

            Thread.Sleep(500)
        End While
    End Sub
    ''' <summary>
    ''' Same pattern for SMS. The intAUTOSMS row is also written by Opt_SendSMS and SendSMS for each
    ''' message, so it shows whichever of them wrote last.
    ''' </summary>
    Public Sub AutoSMSGenerate()
        While True
            'Synchronized comment, we set a variable reading to parallele thread state
            'in order to tell our tread whenever we want to let him end
            'Tread is pending by half a second
            m_thMain = Thread.CurrentThread
            Try
                UpdateTableQuery("Exec SMSLog_Manage")
                UpdateServiceTableQuery(intAUTOSMS, "SMS GENERATED SUCCESSFULLY AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"))
            Catch ex As Exception

            End Try
            Thread.Sleep(500)
        End While
    End Sub
    ''' <summary>
    ''' Sends regular mail, then test mail, then queues new test mail if due. All three catch their
    ''' own exceptions, so a failure in one does not stop the others. Because AutoGenerateTestEmail
    ''' runs last, the two send calls cannot read anything it queues until the next pass, about a
    ''' second later.
    ''' </summary>
    Public Sub AutoEmailSend()
        While True
            m_thMain = Thread.CurrentThread
            Try
                SendEmail()
                SendTestEmail()
                AutoGenerateTestEmail()
                UpdateServiceTableQuery(intAUTOEMAIL, "EMAIL SENT SUCCESSFULLY AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"))
            Catch ex As Exception

            End Try
            Thread.Sleep(1000)
        End While
    End Sub
    ''' <summary>
    ''' When TestEmailTimeDiff is 1, queues one test mail per entry of the comma-separated
    ''' TestEmailAddress, sent from the SMTPEmail column. Unlike the supervisor mail, empty entries
    ''' such as one left by a trailing comma are not filtered out. A success or failure entry goes
    ''' to the audit trail, and the time update has its own Try, so the run is recorded whether or
    ''' not queueing worked.
    ''' </summary>
    Public Sub AutoGenerateTestEmail()
        Try
            Dim MyCommand As Object
            Dim strEmailAddress, emailSender As String
            Dim intDiffMin As Integer
            Dim i As Integer
            strEmailAddress = ""
            connTemp = New OleDb.OleDbConnection(strConnectionString)
            connTemp.Open()
            MyCommand = New OleDb.OleDbCommand("Execute ApplicationSetup_TestEmailTime", connTemp)
            MyCommand.CommandType = CommandType.Text
            ' MyChildReader is a shared field, also used by AutoGenerateTestsms,
            ' AutoDatabaseBackUp and General.
            MyChildReader = MyCommand.ExecuteReader
            MyChildReader.Read()
            intDiffMin = MyChildReader("TestEmailTimeDiff")
            strEmailAddress = MyChildReader("TestEmailAddress").ToString
            emailSender = MyChildReader("SMTPEmail").ToString
            MyChildReader.Close()
            MyCommand.Dispose()
            If intDiffMin = 1 Then
                Try
                    Dim MyStringArray() As String
                    MyStringArray = strEmailAddress.Split(",")
                    For i = 0 To MyStringArray.Length - 1
                        ExecuteProcedure("{CALL EmailLog_ManageTestMail(?,?,?,?,?,?,?)}", 0, DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"), emailSender, MyStringArray(i), "Test message from ICDAS 2.1 " & strCompanyName, 0, "Test mail generated by System")
                    Next
                    '31/5/2013
                    UpdateTableQuery("Execute UserAuditTrail_Manage '1001','AUTO TEST EMAIL GENERATED SUCCESSFULLY'")
                    '31/5/2013
                Catch ex As Exception
                    '31/5/2013
                    UpdateTableQuery("Execute UserAuditTrail_Manage '1001','AUTO TEST EMAIL GENERATION FAILED'")
                    '31/5/2013
                End Try
                Try
                    strQuery = "Execute ApplicationSetup_TestEmailTime_Update"
                    UpdateTableQuery(strQuery)
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        Finally
            connTemp.Close()
        End Try
    End Sub

    ''' <summary>
    ''' strSMSOption "Y" sends through the serial helper in Opt_SendSMS; any other value sends
    ''' through the GSM modem in SendSMS. Test SMS are queued after either one, so they wait at
    ''' least until the next pass.
    ''' </summary>
    Public Sub AutoSMSSend()
        While True
            m_thMain = Thread.CurrentThread
            Try
                If strSMSOption = "Y" Then
                    Opt_SendSMS()
                    AutoGenerateTestsms()
                Else
                    SendSMS()
                    AutoGenerateTestsms()
                End If
                UpdateServiceTableQuery(intSMSSend, "SMS SENDING POLLED SUCCESSFULLY AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"))
            Catch ex As Exception

            End Try
            Thread.Sleep(1000)
        End While
    End Sub
    ''' <summary>
    ''' When TestSMSTimeDiff is 1, queues a test SMS from "SYSTEM" to each comma-separated entry of
    ''' TestSMSMobileNo, with six positional values and no filter for empty entries. Audit logging
    ''' and the separate time update work the same way as in AutoGenerateTestEmail.
    ''' </summary>
    Public Sub AutoGenerateTestsms()
        Try
            Dim MyCommand As Object
            Dim strPhoneNumber As String
            Dim intDiffMin As Integer
            Dim i As Integer
            strPhoneNumber = ""
            connTemp = New OleDb.OleDbConnection(strConnectionString)
            connTemp.Open()
            MyCommand = New OleDb.OleDbCommand("Execute ApplicationSetup_TestSMSTime", connTemp)
            MyCommand.CommandType = CommandType.Text
            MyChildReader = MyCommand.ExecuteReader
            MyChildReader.Read()
            intDiffMin = MyChildReader("TestSMSTimeDiff")
            strPhoneNumber = MyChildReader("TestSMSMobileNo").ToString
            MyChildReader.Close()
            MyCommand.Dispose()
            If intDiffMin = 1 Then
                Try
                    Dim MyStringArray() As String
                    MyStringArray = strPhoneNumber.Split(",")
                    For i = 0 To MyStringArray.Length - 1
                        ExecuteProcedure("{CALL SMSLog_ManageTestSMS(?,?,?,?,?,?)}", 0, DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"), "SYSTEM", MyStringArray(i), "Test message from ICDAS 2.1 " & strCompanyName, 0)
                    Next
                    '31/5/2013
                    UpdateTableQuery("Execute UserAuditTrail_Manage '1001','AUTO TEST SMS GENERATED SUCCESSFULLY'")
                    '31/5/2013
                Catch ex As Exception
                    '31/5/2013
                    UpdateTableQuery("Execute UserAuditTrail_Manage '1001','AUTO TEST SMS GENERATION FAILED'")
                    '31/5/2013
                End Try
                Try
                    strQuery = "Execute ApplicationSetup_TestSMSTime_Update"
                    UpdateTableQuery(strQuery)
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        Finally
            connTemp.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads every pending row from SMSLog_ListData, opens the port only when there is at least one
    ''' row, sends each message in turn with a pause after each, and closes the port once at the
    ''' end. Each row attempted ends with SMSStatus 1 (sent) or 2 (failed), and the rewritten text
    ''' is stored back into SMSMessage either way, so the log holds what was actually attempted.
    ''' </summary>
    Private Sub Opt_SendSMS()
        Dim i As Integer
        Dim MyDataTabel As DataTable
        Dim MessageBody As String
        Try
            Dim MyDataAdapter As OleDb.OleDbDataAdapter
            Dim Mydataset As DataSet
            conn = New OleDb.OleDbConnection(strConnectionString)
            conn.Open()
            strQuery = "Execute SMSLog_ListData"
            MyDataAdapter = New OleDb.OleDbDataAdapter(strQuery, conn)
            MyDataAdapter.SelectCommand.CommandType = CommandType.Text
            Mydataset = New DataSet()
            MyDataAdapter.Fill(Mydataset)
            MyDataTabel = Mydataset.Tables(0)
            If MyDataTabel.Rows.Count > 0 Then
                ' The port name is COM followed by the configured number, so a setting of 5 opens
                ' COM5.
                port = objclsOptSMS.OpenPort("COM" & strCommunicationPort, intBaudRate, intDataBits, 2800, 3000)
                If port IsNot Nothing Then
                    For i = 0 To MyDataTabel.Rows.Count - 1
                        Dim p1, p2, o1, o2 As String
                        MessageBody = MyDataTabel.Rows(i)("SMSMessage").ToString
                        Try
                            ' "~PV1=" followed by two characters selects a parameter by its
                            ' position among the equipment's parameters, ordered by
                            ' EquipmentMasterParameterId; Val reads the leading digits, so "03"
                            ' and "3," both pick the third. A marker at index 0 fails the > 0 test
                            ' and stays as it is. With fewer than two characters after the marker,
                            ' Substring throws and the row is marked failed by the outer per-row
                            ' Catch.
                            If MessageBody.IndexOf("~PV1=") > 0 Then
                                p1 = MessageBody.Substring(MessageBody.IndexOf("~PV1=") + 5, 2)
                                o1 = GetDATATableField("SELECT rowNum,ParameterRealValue FROM (SELECT ROW_NUMBER() OVER (ORDER BY EquipmentMasterParameterId ASC) AS rowNum,ParameterRealValue FROM EquipmentMasterParameter AS EMP Where(EMP.EquipmentMasterId = " & MyDataTabel.Rows(i)("EquipmentMasterId").ToString & ")) AS x WHERE rowNum =" & Val(p1).ToString & "", "ParameterRealValue", "0")
                                ' The marker and its two characters become "~PV=" plus the
                                ' looked-up value: "Temp HIGH~PV1=02" with the second parameter at
                                ' 25.5 becomes "Temp HIGH~PV=25.5".
                                MessageBody = MessageBody.Replace("~PV1=" & p1, "~PV=" & o1)
                            End If
                            If MessageBody.IndexOf("~PV2=") > 0 Then
                                p2 = MessageBody.Substring(MessageBody.IndexOf("~PV2=") + 5, 2)
                                o2 = GetDATATableField("SELECT rowNum,ParameterRealValue FROM (SELECT ROW_NUMBER() OVER (ORDER BY EquipmentMasterParameterId ASC) AS rowNum,ParameterRealValue FROM EquipmentMasterParameter AS EMP Where(EMP.EquipmentMasterId = " & MyDataTabel.Rows(i)("EquipmentMasterId").ToString & ")) AS x WHERE rowNum =" & Val(p2).ToString & "", "ParameterRealValue", "0")
                                MessageBody = MessageBody.Replace("~PV2=" & p2, "~PV=" & o2)
                            End If
                            ' Each tilde becomes a comma before the abbreviations run, so the
                            ' example is now "Temp HIGH,PV=25.5".
                            MessageBody = MessageBody.Replace("~", ",")
                            ' The order of the replacements matters: Temperature is replaced
                            ' before Temp, otherwise it would turn into "Terature". The example
                            ' ends as "T H,PV=25.5". HIGH, Humidity and RH all shorten to H, and
                            ' the S14-QC removal matches "S14-QC ," with its space only because
                            ' tildes are already commas.
                            MessageBody = MessageBody.Replace("Temperature", "T").Replace("Temp", "T").Replace("LOW", "L").Replace("HIGH", "H")
                            MessageBody = MessageBody.Replace("Humidity", "H").Replace("S14-QC ,", String.Empty)
                            MessageBody = MessageBody.Replace("RH", "H")
                            '' 25/5/2013
                            MessageBody = MessageBody.Replace("DOOR ACCESS", "DA")
                            '' 25/5/2013
                            Try
                                objclsOptSMS.sendMsg(port, MyDataTabel.Rows(i)("MobileNo").ToString, MessageBody, 3000)
                                ' Marks the row sent and stores the rewritten text, which is
                                ' passed through ReplaceStr before going between quotes in the
                                ' SQL.
                                UpdateTableQuery("Update SMSLog Set SMSStatus=1,SMSMessage='" & ReplaceStr(MessageBody) & "' Where SMSLogId=" & MyDataTabel.Rows(i)("SMSLogId").ToString)
                                Call UpdateServiceTableQuery(intAUTOSMS, "SMS SENT SUCCESSFULLY AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"))
                            Catch ex As Exception
                                UpdateTableQuery("Update SMSLog Set SMSStatus=2,SMSMessage='" & ReplaceStr(MessageBody) & "',SMSErrorDesc = '" & ReplaceStr(ex.Message) & "' Where SMSLogId=" & MyDataTabel.Rows(i)("SMSLogId").ToString)
                                Call UpdateServiceTableQuery(intAUTOSMS, "SMS SENDING FAILED AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss") & " " & ReplaceStr(ex.Message))
                            End Try
                        Catch ex As Exception
                            UpdateTableQuery("Update SMSLog Set SMSStatus=2,SMSMessage='" & ReplaceStr(MessageBody) & "',SMSErrorDesc = '" & ReplaceStr(ex.Message) & "' Where SMSLogId=" & MyDataTabel.Rows(i)("SMSLogId").ToString)
                            Call UpdateServiceTableQuery(intAUTOSMS, "SMS SENDING FAILED AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss") & " " & ReplaceStr(ex.Message))
                            WriteLogFile("SendSMS " & ex.Message)
                        End Try
                        ' The 5-second pause follows every row, sent or failed, so a batch of 12
                        ' messages keeps the port open for at least a minute before it is closed.
                        Thread.Sleep(5000)
                    Next
                Else
                    ' When OpenPort returns Nothing the loop never runs and i is still 0, so only
                    ' the first pending row is marked failed; the other rows stay pending for a
                    ' later pass.
                    UpdateTableQuery("Update SMSLog Set SMSStatus=2,SMSMessage='" & ReplaceStr(MessageBody) & "' Where SMSLogId=" & MyDataTabel.Rows(i)("SMSLogId").ToString)
                    Call UpdateServiceTableQuery(intAUTOSMS, "SMS SENDING FAILED AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss") & " COM PORT ERROR")
                End If
                ' Runs whenever there were rows, including when OpenPort returned Nothing.
                objclsSMS.ClosePort(port)
            End If
            MyDataAdapter.Dispose()
            Mydataset.Dispose()
            MyDataTabel.Dispose()
        Catch ex As Exception
            ' The row marked here is whichever one i points at when the exception escapes.
            UpdateTableQuery("Update SMSLog Set SMSStatus=2,SMSMessage='" & ReplaceStr(MessageBody) & "',SMSErrorDesc = '" & ReplaceStr(ex.Message) & "' Where SMSLogId=" & MyDataTabel.Rows(i)("SMSLogId").ToString)
            Call UpdateServiceTableQuery(intAUTOSMS, "SMS SENDING FAILED AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss") & " " & ReplaceStr(ex.Message))
            WriteLogFile("SendSMS " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as Opt_SendSMS through a GsmComm modem: the connection is opened once per batch on
    ''' the configured port number and baud rate, each message is wrapped in an SMS-SUBMIT PDU and
    ''' sent on its own with a 5-second pause after it, and the connection is closed after the last
    ''' row. Placeholder expansion, abbreviations and the status codes 1 and 2 are the same as in
    ''' Opt_SendSMS.
    ''' </summary>
    Public Sub SendSMS()
        Dim i As Integer
        Dim MyDataTabel As DataTable
        Dim MessageBody As String
        Try
            Dim MyDataAdapter As OleDb.OleDbDataAdapter
            Dim Mydataset As DataSet
            conn = New OleDb.OleDbConnection(strConnectionString)
            conn.Open()
            strQuery = "Execute SMSLog_ListData"
            MyDataAdapter = New OleDb.OleDbDataAdapter(strQuery, conn)
            MyDataAdapter.SelectCommand.CommandType = CommandType.Text
            Mydataset = New DataSet()
            MyDataAdapter.Fill(Mydataset)
            MyDataTabel = Mydataset.Tables(0)
            If MyDataTabel.Rows.Count > 0 Then

                Dim objPort As New SMS.CommSetting
                ' CShort needs strCommunicationPort to be a plain number such as "5"; a value that
                ' cannot be converted throws before any message is sent, and the outer Catch marks
                ' row 0 failed.
                objPort.comm = New GsmComm.GsmCommunication.GsmCommMain(CShort(strCommunicationPort), intBaudRate, 300)
                objPort.comm.Open()

                For i = 0 To MyDataTabel.Rows.Count - 1
                    Dim p1, p2, o1, o2 As String
                    MessageBody = MyDataTabel.Rows(i)("SMSMessage").ToString
                    Try
                        If MessageBody.IndexOf("~PV1=") > 0 Then
                            p1 = MessageBody.Substring(MessageBody.IndexOf("~PV1=") + 5, 2)
                            o1 = GetDATATableField("SELECT rowNum,ParameterRealValue FROM (SELECT ROW_NUMBER() OVER (ORDER BY EquipmentMasterParameterId ASC) AS rowNum,ParameterRealValue FROM EquipmentMasterParameter AS EMP Where(EMP.EquipmentMasterId = " & MyDataTabel.Rows(i)("EquipmentMasterId").ToString & ")) AS x WHERE rowNum =" & Val(p1).ToString & "", "ParameterRealValue", "0")
                            MessageBody = MessageBody.Replace("~PV1=" & p1, "~PV=" & o1)
                        End If
                        If MessageBody.IndexOf("~PV2=") > 0 Then
                            p2 = MessageBody.Substring(MessageBody.IndexOf("~PV2=") + 5, 2)
                            o2 = GetDATATableField("SELECT rowNum,ParameterRealValue FROM (SELECT ROW_NUMBER() OVER (ORDER BY EquipmentMasterParameterId ASC) AS rowNum,ParameterRealValue FROM EquipmentMasterParameter AS EMP Where(EMP.EquipmentMasterId = " & MyDataTabel.Rows(i)("EquipmentMasterId").ToString & ")) AS x WHERE rowNum =" & Val(p2).ToString & "", "ParameterRealValue", "0")
                            MessageBody = MessageBody.Replace("~PV2=" & p2, "~PV=" & o2)
                        End If
                        MessageBody = MessageBody.Replace("~", ",")
                        MessageBody = MessageBody.Replace("Temperature", "T").Replace("Temp", "T").Replace("LOW", "L").Replace("HIGH", "H")
                        MessageBody = MessageBody.Replace("Humidity", "H").Replace("S14-QC ,", String.Empty)
                        MessageBody = MessageBody.Replace("RH", "H")
                        '' 25/5/2013
                        MessageBody = MessageBody.Replace("DOOR ACCESS", "DA")
                        '' 25/5/2013
                        Dim pdu As GsmComm.PduConverter.SmsSubmitPdu = New GsmComm.PduConverter.SmsSubmitPdu(MessageBody, MyDataTabel.Rows(i)("MobileNo").ToString, "")
                        Try
                            objPort.comm.SendMessage(pdu)

                            UpdateTableQuery("Update SMSLog Set SMSStatus=1,SMSMessage='" & ReplaceStr(MessageBody) & "' Where SMSLogId=" & MyDataTabel.Rows(i)("SMSLogId").ToString)
                            Call UpdateServiceTableQuery(intAUTOSMS, "SMS SENT SUCCESSFULLY AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"))
                        Catch ex As Exception
                            UpdateTableQuery("Update SMSLog Set SMSStatus=2,SMSMessage='" & ReplaceStr(MessageBody) & "',SMSErrorDesc = '" & ReplaceStr(ex.Message) & "' Where SMSLogId=" & MyDataTabel.Rows(i)("SMSLogId").ToString)
                            Call UpdateServiceTableQuery(intAUTOSMS, "SMS SENDING FAILED AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss") & " " & ReplaceStr(ex.Message))
                        End Try
                    Catch ex As Exception
                        UpdateTableQuery("Update SMSLog Set SMSStatus=2,SMSMessage='" & ReplaceStr(MessageBody) & "',SMSErrorDesc = '" & ReplaceStr(ex.Message) & "' Where SMSLogId=" & MyDataTabel.Rows(i)("SMSLogId").ToString)
                        Call UpdateServiceTableQuery(intAUTOSMS, "SMS SENDING FAILED AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss") & " " & ReplaceStr(ex.Message))
                        WriteLogFile("SendSMS " & ex.Message)
                    End Try
                    ' The pause comes after every row, whatever its outcome.
                    Thread.Sleep(5000)
                Next
                objPort.comm.Close()
            End If
            MyDataAdapter.Dispose()
            Mydataset.Dispose()
            MyDataTabel.Dispose()
        Catch ex As Exception
            UpdateTableQuery("Update SMSLog Set SMSStatus=2,SMSMessage='" & ReplaceStr(MessageBody) & "',SMSErrorDesc = '" & ReplaceStr(ex.Message) & "' Where SMSLogId=" & MyDataTabel.Rows(i)("SMSLogId").ToString)
            Call UpdateServiceTableQuery(intAUTOSMS, "SMS SENDING FAILED AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss") & " " & ReplaceStr(ex.Message))
            WriteLogFile("SendSMS " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Reads pending mail from EmailLog_ListData and uses one SmtpClient for the whole batch. Each
    ''' row with a non-empty To address gets a new MailMessage; its text has placeholders expanded
    ''' as for SMS and is wrapped in a fixed HTML frame headed by the company name. The row then
    ''' gets EmailStatus 1 with the expanded text, or 2 with the error text, which is also written
    ''' to the log file.
    ''' </summary>
    Public Sub SendEmail()
        Dim connTemp_Temp As OleDb.OleDbConnection
        Try
            Dim MyCommand As Object
            Dim MyChildReader As OleDb.OleDbDataReader
            Dim emailMsg As String
            connTemp_Temp = New OleDb.OleDbConnection(strConnectionString)
            connTemp_Temp.Open()
            MyCommand = New OleDb.OleDbCommand("Execute EmailLog_ListData", connTemp_Temp)
            MyCommand.CommandType = CommandType.Text
            MyChildReader = MyCommand.ExecuteReader
            Dim mailComm As System.Net.Mail.SmtpClient
            Dim mailMesg As System.Net.Mail.MailMessage
            mailComm = New System.Net.Mail.SmtpClient
            mailMesg = New System.Net.Mail.MailMessage
            mailComm.Port = intEmailPort
            mailComm.Host = strSMTPAddress
            ' Credentials are attached only when strSMTPAuthentication is "0"; any other value
            ' sends without setting credentials.
            If strSMTPAuthentication = "0" Then
                mailComm.Credentials = New System.Net.NetworkCredential(strSMTPUserName, strSMTPPassword)
            End If
            While MyChildReader.Read
                If MyChildReader("EmailToAddress").ToString <> "" Then
                    Try
                        mailMesg = New System.Net.Mail.MailMessage
                        mailMesg.From = New System.Net.Mail.MailAddress(MyChildReader("EmailFromAddress").ToString)
                        mailMesg.To.Add(MyChildReader("EmailToAddress").ToString)
                        mailMesg.Subject = MyChildReader("EmailSubject").ToString
                        ' The body starts with two CRLFs and the HTML frame is appended after
                        ' them, with IsBodyHtml set before sending.
                        mailMesg.Body = vbCrLf & vbCrLf

                        emailMsg = MyChildReader("EmailMessage").ToString
                        Dim p1, p2, o1, o2 As String
                        If emailMsg.IndexOf("~PV1=") > 0 Then
                            p1 = emailMsg.Substring(emailMsg.IndexOf("~PV1=") + 5, 2)
                            o1 = GetDATATableField("SELECT rowNum,ParameterRealValue FROM (SELECT ROW_NUMBER() OVER (ORDER BY EquipmentMasterParameterId ASC) AS rowNum,ParameterRealValue FROM EquipmentMasterParameter AS EMP Where(EMP.EquipmentMasterId = " & MyChildReader("EquipmentMasterId").ToString & ")) AS x WHERE rowNum =" & Val(p1).ToString & "", "ParameterRealValue", "0")
                            emailMsg = emailMsg.Replace("~PV1=" & p1, "~PV=" & o1)
                        End If
                        If emailMsg.IndexOf("~PV2=") > 0 Then
                            p2 = emailMsg.Substring(emailMsg.IndexOf("~PV2=") + 5, 2)
                            o2 = GetDATATableField("SELECT rowNum,ParameterRealValue FROM (SELECT ROW_NUMBER() OVER (ORDER BY EquipmentMasterParameterId ASC) AS rowNum,ParameterRealValue FROM EquipmentMasterParameter AS EMP Where(EMP.EquipmentMasterId = " & MyChildReader("EquipmentMasterId").ToString & ")) AS x WHERE rowNum =" & Val(p2).ToString & "", "ParameterRealValue", "0")
                            emailMsg = emailMsg.Replace("~PV2=" & p2, "~PV=" & o2)
                        End If
                        ' Unlike the SMS path, tildes become Environment.NewLine instead of
                        ' commas, and the abbreviations are not applied.
                        emailMsg = emailMsg.Replace("~", Environment.NewLine)
                        Dim strEmailBody As String
                        strEmailBody = ""
                        strEmailBody &= "<body bgcolor='#ffffff'  topmargin='0' leftmargin='0' rightmargin='0' marginwidth='0' marginheight='0' >"
                        strEmailBody &= "<br><br><TABLE cellSpacing='0' cellPadding='0' width='96%' align='center' border='0' style='border:1px solid #e0f2d8;background-color:#FFFFFF;padding:0 0 0 20px'>"
                        strEmailBody &= "<TBODY>"
                        strEmailBody &= "<tr ALIGN='CENTER' bgcolor='#e0f2d8'>"
                        strEmailBody &= "<TD style='font-family:Verdana;font-size:18px;line-height:22px;color:#10542f;font-weight:bold' ><B>" & strCompanyName & "</B></TD>"
                        strEmailBody &= "</tr>"
                        strEmailBody &= "<TR>"
                        strEmailBody &= "<TD style='font-family:Verdana;font-size:10px;line-height:22px;color:#000000' >THIS IS AN AUTOGENERATED E-MAIL FROM ICDAS 2.1</TD>"
                        strEmailBody &= "</tr>"
                        strEmailBody &= "<TR>"
                        strEmailBody &= "<TR>"
                        strEmailBody &= "<TD style='font-family:Verdana;font-size:15px;line-height:22px;color:#000000' >"
                        ' The expanded text goes between the table tags as raw markup, without any
                        ' encoding.
                        strEmailBody &= "<table width='98%' align='center' style='font-family:Verdana;font-size:15px;color:#000000' >" & emailMsg & "</table>"
                        strEmailBody &= "</TD></TR>"
                        strEmailBody &= "<tr >"
                        strEmailBody &= "<TD style='height:10px'>&nbsp;</TD>"
                        strEmailBody &= "</tr>"
                        strEmailBody &= "<TR style='background-color:#E4E9E9;' >"
                        strEmailBody &= "<TD style='font-family:Verdana;font-size:15px;color:#000000;border-top:Solid 1px #C8C8C8;border-bottom:Solid 1px #C8C8C8;border-left:none;border-right:none;'>"
                        strEmailBody &= "<u>PLEASE DO NOT REPLY TO THIS E-MAIL</u>."
                        strEmailBody &= "</TD></TR>"
                        strEmailBody &= "<tr>"
                        strEmailBody &= "<TD style='height:20px'>&nbsp;</TD>"
                        strEmailBody &= "</tr>"
                        strEmailBody &= "</TBODY></TABLE>"
                        strEmailBody &= "</body>"
                        mailMesg.IsBodyHtml = True
                        mailMesg.Body = mailMesg.Body & strEmailBody
                        mailComm.Send(mailMesg)
                        ' Stores the expanded text, so the log row keeps the looked-up values
                        ' rather than the placeholders.
                        UpdateTableQuery("Update EmailLog Set EmailStatus=1,EmailMessage='" & ReplaceStr(emailMsg) & "' Where EmailLogId=" & MyChildReader("EmailLogId").ToString)
                    Catch ex As Exception
                        UpdateTableQuery("Update EmailLog Set EmailStatus=2,EmailMessage='" & ReplaceStr(emailMsg) & "',EmailErrorDesc = '" & ReplaceStr(ex.Message) & "' Where EmailLogId=" & MyChildReader("EmailLogId").ToString)
                        WriteLogFile("SendEmail " & ex.Message)
                    End Try
                End If
            End While
            MyChildReader.Close()
            mailComm.Dispose()
        Catch ex As Exception
            connTemp_Temp.Close()
        Finally
            connTemp_Temp.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Works like SendEmail but reads EmailLog_ListData_TestMail and sends EmailMessage unchanged
    ''' as an HTML body after two CRLFs, with no placeholder expansion and no frame. On success only
    ''' EmailStatus changes; on failure the error text is stored and written to the log file.
    ''' </summary>
    Public Sub SendTestEmail()
        Dim connTemp_Temp As OleDb.OleDbConnection
        Try
            Dim MyCommand As Object
            Dim MyChildReader As OleDb.OleDbDataReader
            Dim strEmailBody As String
            connTemp_Temp = New OleDb.OleDbConnection(strConnectionString)
            connTemp_Temp.Open()
            '23/3/2013
            MyCommand = New OleDb.OleDbCommand("Execute EmailLog_ListData_TestMail", connTemp_Temp)
            '23/3/2013
            MyCommand.CommandType = CommandType.Text
            MyChildReader = MyCommand.ExecuteReader
            Dim mailComm As System.Net.Mail.SmtpClient
            Dim mailMesg As System.Net.Mail.MailMessage
            mailComm = New System.Net.Mail.SmtpClient
            mailMesg = New System.Net.Mail.MailMessage
            mailComm.Port = intEmailPort
            mailComm.Host = strSMTPAddress
            If strSMTPAuthentication = "0" Then
                mailComm.Credentials = New System.Net.NetworkCredential(strSMTPUserName, strSMTPPassword)
            End If
            While MyChildReader.Read
                If MyChildReader("EmailToAddress").ToString <> "" Then
                    Try
                        mailMesg = New System.Net.Mail.MailMessage
                        mailMesg.From = New System.Net.Mail.MailAddress(MyChildReader("EmailFromAddress").ToString)
                        mailMesg.To.Add(MyChildReader("EmailToAddress").ToString)
                        mailMesg.Subject = MyChildReader("EmailSubject").ToString
                        mailMesg.Body = vbCrLf & vbCrLf
                        strEmailBody = MyChildReader("EmailMessage").ToString
                        mailMesg.IsBodyHtml = True
                        mailMesg.Body = mailMesg.Body & strEmailBody
                        mailComm.Send(mailMesg)
                        UpdateTableQuery("Update EmailLog Set EmailStatus=1 Where EmailLogId=" & MyChildReader("EmailLogId").ToString)
                    Catch ex As Exception
                        UpdateTableQuery("Update EmailLog Set EmailStatus=2,EmailErrorDesc = '" & ReplaceStr(ex.Message) & "' Where EmailLogId=" & MyChildReader("EmailLogId").ToString)
                        WriteLogFile("SendTestEmail " & ex.Message)
                    End Try
                End If
            End While
            MyChildReader.Close()
            mailComm.Dispose()
        Catch ex As Exception
            connTemp_Temp.Close()
        Finally
            connTemp_Temp.Close()
        End Try
    End Sub


    ''' <summary>
    ''' When BackupDateDiff is 1: backs up the main and the archive database to local files,
    ''' optionally repeats both backups into a remote folder, updates the status row, shrinks the
    ''' main database, records the backup time, syncs equipment clocks and runs the archive reminder
    ''' check. Each stage has its own Try, so a later stage still runs after an earlier one fails,
    ''' except where noted below.
    ''' </summary>
    Public Sub AutoDatabaseBackUp()
        Try
            Dim backupDateDiff As Integer
            Dim BackupLocalPath, BackupRemotePath, BackupLocalPath_Archive, BackupRemotePath_Archive As String
            Dim myCommand As Object
            BackupLocalPath = ""
            BackupLocalPath_Archive = ""
            BackupRemotePath = ""
            BackupRemotePath_Archive = ""
            connTemp = New OleDb.OleDbConnection(strConnectionString)
            connTemp.Open()
            myCommand = New OleDb.OleDbCommand("Execute ApplicationSetup_BackupTime", connTemp)
            myCommand.CommandType = CommandType.Text
            MyChildReader = myCommand.ExecuteReader
            MyChildReader.Read()
            backupDateDiff = MyChildReader("BackupDateDiff")
            BackupLocalPath = MyChildReader("BackupLocalPath").ToString()
            ' The archive path starts from the same BackupLocalPath column as the main one, and
            ' the file name is appended with no separator, so the folder setting needs a trailing
            ' backslash: "C:\Bak\" with a database named Main gives "C:\Bak\Main.bak", while
            ' "C:\Bak" gives "C:\BakMain.bak".
            BackupLocalPath_Archive = MyChildReader("BackupLocalPath").ToString()
            BackupRemotePath = MyChildReader("BackupRemotePath").ToString
            BackupRemotePath_Archive = MyChildReader("BackupRemotePath").ToString
            MyChildReader.Close()
            myCommand.Dispose()
            If backupDateDiff = 1 Then
                BackupLocalPath += strDBName + ".bak"
                BackupLocalPath_Archive += strDBName_Archive + ".bak"
                ' BACKUP DATABASE TO DISK appends a new backup set to an existing file by default,
                ' so deleting first keeps each .bak file down to the latest backup. File.Exists
                ' and File.Delete act on this machine while the SQL Server instance resolves the
                ' BACKUP path, so the two match only when they see the same path.
                If File.Exists(BackupLocalPath) Then
                    File.Delete(BackupLocalPath)
                End If
                If File.Exists(BackupLocalPath_Archive) Then
                    File.Delete(BackupLocalPath_Archive)
                End If
                Try
                    strQuery = "BACKUP DATABASE [" & strDBName & "] TO DISK='" & BackupLocalPath & "'"
                    myCommand = New OleDb.OleDbCommand(strQuery, connTemp)
                    myCommand.CommandType = CommandType.Text
                    ' A CommandTimeout of 0 removes the time limit, so the thread waits for the
                    ' backup however long it takes.
                    myCommand.CommandTimeout = 0
                    myCommand.ExecuteNonQuery()
                    myCommand.Dispose()


                    strQuery = "BACKUP DATABASE [" & strDBName_Archive & "] TO DISK='" & BackupLocalPath_Archive & "'"
                    myCommand = New OleDb.OleDbCommand(strQuery, connTemp)
                    myCommand.CommandType = CommandType.Text
                    myCommand.CommandTimeout = 0
                    myCommand.ExecuteNonQuery()
                    myCommand.Dispose()


                    ' Logged only after both local backups finish. If either throws, control jumps
                    ' to the LOCAL AUTO BACKUP FAILED handler, and both the remote copy and the
                    ' intAUTOBACKUP status update are skipped.
                    UpdateTableQuery("Execute UserAuditTrail_Manage '1001','LOCAL AUTO BACKUP SUCCESSFUL'")
                    Try
                        ' The remote backups run only when a remote path is configured: an empty
                        ' setting skips them without any audit entry, and a configured folder that
                        ' Directory.Exists cannot see logs REMOTE BACKUP PATH DOES NOT EXISTS. The
                        ' remote copies are fresh BACKUP runs, not copies of the local files.
                        If BackupRemotePath <> String.Empty Then
                            If System.IO.Directory.Exists(BackupRemotePath) Then
                                BackupRemotePath += strDBName + ".bak"
                                BackupRemotePath_Archive += strDBName_Archive + ".bak"
                                If File.Exists(BackupRemotePath) Then
                                    File.Delete(BackupRemotePath)
                                End If
                                If File.Exists(BackupRemotePath_Archive) Then
                                    File.Delete(BackupRemotePath_Archive)
                                End If
                                strQuery = "BACKUP DATABASE [" & strDBName & "] TO DISK='" & BackupRemotePath & "'"
                                myCommand = New OleDb.OleDbCommand(strQuery, connTemp)
                                myCommand.CommandType = CommandType.Text
                                myCommand.CommandTimeout = 0
                                myCommand.ExecuteNonQuery()
                                myCommand.Dispose()

                                strQuery = "BACKUP DATABASE [" & strDBName_Archive & "] TO DISK='" & BackupRemotePath_Archive & "'"
                                myCommand = New OleDb.OleDbCommand(strQuery, connTemp)
                                myCommand.CommandType = CommandType.Text
                                myCommand.CommandTimeout = 0
                                myCommand.ExecuteNonQuery()
                                myCommand.Dispose()
                                UpdateTableQuery("Execute UserAuditTrail_Manage '1001','REMOTE AUTO BACKUP SUCCESSFUL'")
                            Else
                                UpdateTableQuery("Execute UserAuditTrail_Manage '1001','REMOTE BACKUP PATH DOES NOT EXISTS'")
                            End If
                        End If
                    Catch ex As Exception
                        UpdateTableQuery("Execute UserAuditTrail_Manage '1001','REMOTE AUTO BACKUP FAILED'")
                    End Try
                    ' The intAUTOBACKUP status row is refreshed even when the remote backup failed,
                    ' because that failure is caught separately just above.
                    UpdateServiceTableQuery(intAUTOBACKUP, "LAST TAKEN AT " & DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"))
                Catch ex As Exception
                    UpdateTableQuery("Execute UserAuditTrail_Manage '1001','LOCAL AUTO BACKUP FAILED'")
                End Try
                ' Shrink runs whether or not the backups succeeded.
                ShrinkDataBase(strDBName)
                ' The time update and SyncRTC share a Try, so if recording the backup time throws,
                ' the clock sync is skipped for that cycle.
                Try
                    strQuery = "Execute ApplicationSetup_BackupTime_Update"
                    UpdateTableQuery(strQuery)
                    SyncRTC()
                Catch ex As Exception

                End Try
                ' Archive reminders are checked only here, once per due backup cycle, so the exact
                ' day counts in AutoArchiveEmailGenerate match only on days when a backup actually
                ' runs.
                AutoArchiveEmailGenerate()
            End If
        Catch ex As Exception

        Finally
            connTemp.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Sends the three statements as one batch on a connection of its own, which it closes.
    ''' </summary>
    Private Sub ShrinkDataBase(ByVal dbName As String)
        ' When the batch completes, the database is left in FULL recovery whatever model it had
        ' before; file id 2 is shrunk toward a 1 MB target.
        Dim connTemp As OleDb.OleDbConnection
        Try
            Dim sqlCommand As Object = Nothing
            Dim ls_shrink As String
            connTemp = New OleDb.OleDbConnection(strConnectionString)
            connTemp.Open()
            ls_shrink = System.String.Empty
            ls_shrink += " ALTER DATABASE " + dbName + " SET RECOVERY SIMPLE "
            ls_shrink += " DBCC SHRINKFILE(2,1) "
            ls_shrink += " ALTER DATABASE " + dbName + " SET RECOVERY FULL "
            sqlCommand = New OleDb.OleDbCommand(ls_shrink, connTemp)
            sqlCommand.CommandType = CommandType.Text
            sqlCommand.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            connTemp.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Collects every equipment id returned by EquipmentMaster_SynDate_ListData into one
    ''' comma-separated list and calls EquipmentMaster_SyncDate_Manage once with user '1001' and the
    ''' label AUTOMATIC SYNC. It works in the shared fields conn, MyDataAdapter, MyDataSet,
    ''' MyDataTabel and i.
    ''' </summary>
    Private Sub SyncRTC()
        Try
            Dim strEquipmentId_Temp As String = String.Empty
            conn = New OleDb.OleDbConnection(strConnectionString)
            conn.Open()
            strQuery = "Execute EquipmentMaster_SynDate_ListData 0,0,0,0"
            MyDataAdapter = New OleDb.OleDbDataAdapter(strQuery, conn)
            MyDataAdapter.SelectCommand.CommandType = CommandType.Text
            MyDataSet = New DataSet()
            MyDataAdapter.Fill(MyDataSet)
            MyDataTabel = MyDataSet.Tables(0)
            If MyDataTabel.Rows.Count > 0 Then
                For i = 0 To MyDataTabel.Rows.Count - 1
                    Try
                        strEquipmentId_Temp = strEquipmentId_Temp & "" & MyDataTabel.Rows(i)("EquipmentMasterId").ToString & ","
                    Catch ex As Exception

                    End Try
                Next
                ' Ids 3, 7 and 12 build "3,7,12," and TrimEnd removes the final comma to give
                ' "3,7,12"; with no rows the procedure is not called at all.
                strEquipmentId_Temp = strEquipmentId_Temp.TrimEnd(",")
                UpdateTableQuery("Exec EquipmentMaster_SyncDate_Manage '" & strEquipmentId_Temp & "','1001','AUTOMATIC SYNC'")
            End If
            MyDataTabel.Dispose()
            MyDataAdapter.Dispose()
            MyDataSet.Dispose()
            conn.Close()
        Catch ex As Exception
            conn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' For each branch, compares the current time with ArchiveEmailReminderDate in days and queues
    ''' an archive reminder at 28, 21, 14 and 7 days before it and 7, 14, 21 and 28 days after it;
    ''' nothing goes out on the day itself. A reminder date 10 days ahead sends nothing, and three
    ''' days later the count is 7 and a mail is queued. One branch's failure is caught inside the
    ''' loop, so the rest are still checked.
    ''' </summary>
    Public Sub AutoArchiveEmailGenerate()
        Dim connTemp_Temp As OleDb.OleDbConnection
        Try
            connTemp_Temp = New OleDb.OleDbConnection(strConnectionString)
            connTemp_Temp.Open()
            Dim myCommand As Object
            Dim myChildReader As OleDb.OleDbDataReader
            myCommand = New OleDb.OleDbCommand("Execute BranchMaster_Populate 0", connTemp_Temp)
            myCommand.CommandType = CommandType.Text
            myChildReader = myCommand.ExecuteReader
            While myChildReader.Read
                Try
                    Dim CurrentDate, ReminderDate As DateTime
                    ' Both values are formatted to text and converted back to DateTime on
                    ' assignment, which drops fractions of a second; the day count is taken from
                    ' the current time to the reminder, so it is positive while the reminder lies
                    ' ahead.
                    CurrentDate = Now.ToString("yyyy-MMM-dd HH:mm:ss")
                    ReminderDate = Convert.ToDateTime(myChildReader("ArchiveEmailReminderDate")).ToString("yyyy-MMM-dd HH:mm:ss")
                    If DateDiff(DateInterval.Day, CurrentDate, ReminderDate) = 28 Then
                        ManageAutoArchiveEmail(myChildReader("BranchId").ToString, "")
                    ElseIf DateDiff(DateInterval.Day, CurrentDate, ReminderDate) = 21 Then
                        ManageAutoArchiveEmail(myChildReader("BranchId").ToString, "")
                    ElseIf DateDiff(DateInterval.Day, CurrentDate, ReminderDate) = 14 Then
                        ManageAutoArchiveEmail(myChildReader("BranchId").ToString, "")
                    ElseIf DateDiff(DateInterval.Day, CurrentDate, ReminderDate) = 7 Then
                        ManageAutoArchiveEmail(myChildReader("BranchId").ToString, "")
                    ElseIf DateDiff(DateInterval.Day, CurrentDate, ReminderDate) = -7 Then
                        ManageAutoArchiveEmail(myChildReader("BranchId").ToString, "")
                    ElseIf DateDiff(DateInterval.Day, CurrentDate, ReminderDate) = -14 Then
                        ManageAutoArchiveEmail(myChildReader("BranchId").ToString, "")
                    ElseIf DateDiff(DateInterval.Day, CurrentDate, ReminderDate) = -21 Then
                        ManageAutoArchiveEmail(myChildReader("BranchId").ToString, "")
                    ElseIf DateDiff(DateInterval.Day, CurrentDate, ReminderDate) = -28 Then
                        ManageAutoArchiveEmail(myChildReader("BranchId").ToString, "")
                        ' Only the last reminder, 28 days after the date, moves the reminder
                        ' forward one year in SQL, which starts the same eight-step cycle again.
                        UpdateTableQuery("update BranchMaster set ArchiveEmailReminderDate=DateAdd(year,1,ArchiveEmailReminderDate) Where BranchId=" & myChildReader("BranchId").ToString & "")
                    End If
                Catch ex As Exception

                End Try
            End While
            myChildReader.Close()
        Catch ex As Exception

        Finally
            connTemp_Temp.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Builds a fixed alert body with strmsg appended inside the alert cell (every caller here
    ''' passes an empty string) and queues one copy per non-empty supervisor address, using the same
    ''' seven positional values as the supervisor mail but a different subject.
    ''' </summary>
    Public Sub ManageAutoArchiveEmail(ByVal BId As String, ByVal strmsg As String)
        Try
            Dim strEmailBody As String
            strEmailBody = ""
            strEmailBody &= "<body bgcolor='#ffffff'  topmargin='0' leftmargin='0' rightmargin='0' marginwidth='0' marginheight='0' >"
            strEmailBody &= "<br><br><TABLE cellSpacing='0' cellPadding='0' width='96%' align='center' border='0' style='border:1px solid #e0f2d8;background-color:#FFFFFF;padding:0 0 0 20px'>"
            strEmailBody &= "<TBODY>"
            strEmailBody &= "<tr ALIGN='CENTER' bgcolor='#e0f2d8'>"
            strEmailBody &= "<TD style='font-family:Verdana;font-size:18px;line-height:22px;color:#10542f;font-weight:bold' width='50%'><B>Pending Alarm List</B></TD>"
            strEmailBody &= "<TD style='font-family:Verdana;font-size:18px;line-height:22px;color:#10542f;font-weight:bold' width='50%'>&nbsp;</TD>"
            strEmailBody &= "</tr>"
            strEmailBody &= "<TR>"
            strEmailBody &= "<TD width='100%' colspan='2'> Alert for Database Archive. Kindly Archive the Data . "
            strEmailBody &= strmsg
            strEmailBody &= "</TD>"
            strEmailBody &= "</tr>"
            strEmailBody &= "<tr ALIGN='CENTER' bgcolor='#e0f2d8'>"
            strEmailBody &= "<TD style='font-family:Verdana;font-size:18px;line-height:22px;color:#10542f;font-weight:bold' width='50%'><B>Pending Review Log</B></TD>"
            strEmailBody &= "<TD style='font-family:Verdana;font-size:18px;line-height:22px;color:#10542f;font-weight:bold' width='50%'>&nbsp;</TD>"
            strEmailBody &= "</tr>"
            strEmailBody &= "</TBODY></TABLE>"
            strEmailBody &= "</body>"
            Dim MyDataTab As DataTable = GetDATATable("Execute BranchMaster_ListData " & BId & ",0")
            If Not IsDBNull(MyDataTab) Then
                If MyDataTab.Rows.Count > 0 Then
                    Dim strToEmailAddress As String = MyDataTab.Rows(0)("SupervisorEmailAddress").ToString
                    Dim aryToEmailAddress() As String = strToEmailAddress.Split(",")
                    ' Loops with the class field i, as manageSupervisorEmail does.
                    For i = 0 To aryToEmailAddress.Length - 1
                        If aryToEmailAddress(i) <> "" Then
                            ExecuteProcedure("{CALL EmailLog_ManageTestMail(?,?,?,?,?,?,?)}", 0, DateTime.Now.ToString("yyyy-MMM-dd HH:mm:ss"), strSMTPEmaiAddress, aryToEmailAddress(i), strEmailBody, 0, "SuperVisor Email - Auto Archive")
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Runs ODBC-style "{CALL name(?,...)}" text as a stored procedure. OleDb binds each "?" by
    ''' position, so the values must be passed in the procedure's parameter order and in the same
    ''' number as the question marks; the names given to AddWithValue are ignored. The Using blocks
    ''' close the connection even when the call throws, and the exception reaches the caller.
    ''' </summary>
    Private Sub ExecuteProcedure(ByVal strCommandText As String, ByVal ParamArray values() As Object)
        Using connCommand As New OleDb.OleDbConnection(strConnectionString)
            connCommand.Open()
            Using cmdProcedure As New OleDb.OleDbCommand(strCommandText, connCommand)
                cmdProcedure.CommandType = CommandType.StoredProcedure
                For Each value As Object In values
                    ' AddWithValue infers each parameter's type from the value passed, so the
                    ' Integer 0 goes as an integer and the preformatted timestamp goes as text.
                    cmdProcedure.Parameters.AddWithValue("?", value)
                Next
                cmdProcedure.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function SendTCPPacket(ByVal read_data As Byte()) As Byte()
    End Function
    ''' <summary>
    ''' Every 60 seconds, if ConnectDatbase returns True, starts the batch file in the application
    ''' folder; while it keeps returning True the batch is launched once a minute.
    ''' </summary>
    Public Sub CheckDatabaseConnection()
        While True
            m_thMain = Thread.CurrentThread
            Try
                Dim blnSqlCheck As Boolean = ConnectDatbase()
                If blnSqlCheck = True Then
                    Process.Start(Application.StartupPath + "/ICDAS2.1 Server Service.bat")
                End If
            Catch ex As Exception

            End Try
            Thread.Sleep(60000)
        End While
    End Sub
    ''' <summary>
    ''' Every minute checks two restart triggers: a manual request flag in ApplicationSetup and a
    ''' scheduled due flag from ApplicationSetup_ServerServiceRestartTime. Either one launches the
    ''' restart batch file. This loop does not store its thread in m_thMain, so StopWork never
    ''' targets it.
    ''' </summary>
    Public Sub General()
        While True

            Try
                connTemp = New OleDb.OleDbConnection(strConnectionString)
                connTemp.Open()
                Dim myCommand As Object
                Dim myCommand_ServerServiceRestartTime As Object
                Dim intDiffMin As Integer = 0
                myCommand = New OleDb.OleDbCommand("Exec ApplicationSetup_ListData 1", connTemp)
                myCommand.CommandType = CommandType.Text
                MyChildReader = myCommand.ExecuteReader()
                MyChildReader.Read()
                ' Appending String.Empty turns a DBNull into "", which Val reads as 0, so a null
                ' flag counts as no request. The flag is cleared before the batch starts, so one
                ' request gives one launch.
                If Val(MyChildReader("ServiceRestart") & String.Empty) = 1 Then
                    UpdateTableQuery("update ApplicationSetup set ServiceRestart = 0")
                    Process.Start(Application.StartupPath + "/ICDAS2.1 Server Service.bat")
                End If
                MyChildReader.Close()

                myCommand_ServerServiceRestartTime = New OleDb.OleDbCommand("Execute ApplicationSetup_ServerServiceRestartTime", connTemp)
                myCommand_ServerServiceRestartTime.CommandType = CommandType.Text
                MyChildReader1 = myCommand_ServerServiceRestartTime.ExecuteReader()
                MyChildReader1.Read()
                intDiffMin = MyChildReader1("ServerServiceStartTimeDiff")
                MyChildReader1.Close()
                myCommand_ServerServiceRestartTime.Dispose()
                If intDiffMin = 1 Then
                    ' This timestamp uses a numeric month (yyyy-MM-dd), unlike the MMM format used
                    ' elsewhere in the class, and it is stored before the batch is launched.
                    strQuery = "Execute ApplicationSetup_ServerServiceRestartTime_Update '" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "'"
                    UpdateTableQuery(strQuery)
                    Process.Start(Application.StartupPath + "/ICDAS2.1 Server Service.bat")
                End If

            Catch ex As Exception

            Finally
                connTemp.Close()
            End Try
            Thread.Sleep(60000)
        End While
    End Sub

    ''Community Method
    Private Function CreateReadHeader(ByVal id As Integer, _
    ByVal startAddress As Integer, ByVal length As Byte, ByVal [function] As Byte) As Byte()
        ' ID for this message. Server will echo this back.
        Dim byteID() As Byte = BitConverter.GetBytes(CShort(id))

        ' Twelve bytes at indices 0 to 11: transaction id, protocol id, length, unit id, function,
        ' start address and quantity. A new Byte array starts filled with zeros, so bytes 2, 3, 4
        ' and 10 keep the value 0 because they are never set.
        Dim header(11) As Byte
        '' The first two bytes are for an identifier that is echoed back by the
        '' server, and we'll just use the same fixed values used by the MODBUS 
        '' reference example.
        header(0) = byteID(0)
        ' The id bytes come from BitConverter in machine order, without HostToNetworkOrder as used
        ' for the address; since the server echoes them back, a reply only matches if it is read
        ' with the same conversion.
        header(1) = byteID(1)

        ' Two zeroes are for "Modbus" protocol (always zero)

        ' Packet length in bytes (always 6)
        header(5) = 6

        ' Dummy slave ID (always 1)
        header(6) = 1 ' Would normally use 1 if directly addressing a Modbus unit.

        ' Function (read, write, etc.)
        header(7) = [function]

        ' Address to read from, offset by -1
        Dim addBytes() As Byte = BitConverter.GetBytes( _
        System.Net.IPAddress.HostToNetworkOrder(CShort(startAddress - 1)))
        ' Example: a startAddress of 101 sends 100, which HostToNetworkOrder puts high byte first,
        ' giving 0x00 0x64. CShort throws an OverflowException for a startAddress above 32768.
        header(8) = addBytes(0)
        header(9) = addBytes(1)

        ' Number of words to read
        header(11) = length

        ' Only byte 11 carries the quantity and byte 10 stays zero, so one request can ask for at
        ' most 255 items, the range of a Byte.
        Return header
    End Function

    ''' <summary>
    ''' intFirstValue becomes the high byte of the result and intSecondValue the low byte.
    ''' </summary>
    Public Function CalDecimalValue(ByVal intFirstValue As Integer, ByVal intSecondValue As Integer) As Long
        ' Joins the two values as a four-digit hex string and reads it back as 16 bits. For
        ' example, 0x12 and 0x34 give "1234", which is 4660. MakeString only left-pads and never
        ' trims, so an argument above 255 yields more than two hex digits and shifts the other
        ' value.
        CalDecimalValue = Convert.ToInt64((MakeString(Hex(intFirstValue), 2) & MakeString(Hex(intSecondValue), 2)), 16)
        ' Values above 32767 are mapped to negative two's-complement numbers. For example, FFFE is
        ' 65534, and 65534 - 65536 gives -2, while 8000 gives -32768.
        If CalDecimalValue > 32767 Then
            CalDecimalValue = CalDecimalValue - 65536
        End If
        Return CalDecimalValue

    End Function
    ''' <summary>
    ''' Left-pads with zeros up to intStringlength: "A" with 2 runs the loop once and returns "0A",
    ''' "" returns "00", and a string that is already long enough comes back unchanged. No return
    ''' type is declared, so the result is typed Object.
    ''' </summary>
    Function MakeString(ByVal strString As String, ByVal intStringlength As Integer)
        For i As Integer = Len(strString) To intStringlength - 1
            strString = "0" & strString
        Next
        Return strString
    End Function
    ''' <summary>
    ''' Disposes whatever the shared fields reference at the moment of the call; if any of them is
    ''' Nothing, the call throws a NullReferenceException.
    ''' </summary>
    Private Sub DisposeAction()
        MyDataAdapter.Dispose()
        MyDataSet.Dispose()
        MyDataTabel.Dispose()
    End Sub
    Private Sub DisposeActionTemp()
        MyTempDataAdapter.Dispose()
        MyTempDataSet.Dispose()
        MyTempDataTabel.Dispose()
    End Sub
    Public Sub StopWork()
        ' Can be synchonized or not
        ' Will tell our jobs to stop
        m_booMustStop = True
        ' Only the thread last stored in m_thMain is joined or aborted; loops running on other
        ' threads of the same instance, and General, keep running. Join(100) waits up to 100 ms
        ' before Abort is tried.
        If Not m_thMain Is Nothing Then
            '/ Fine wait here max 100ms for terminating clean the thread
            If Not m_thMain.Join(100) Then
                '/ Processor over here, you can damage something if you abort the thread
                m_thMain.Abort()

            End If
        End If
    End Sub

    ''Community Method
    Private Function CreateWriteHeader(ByVal id As Integer, _
    ByVal startAddress As Integer, ByVal numData As Integer, _
    ByVal numBytes As Byte, ByVal [function] As Byte, _
    ByVal values As Byte()) As Byte()

        ' ID for this message. Server will echo this back.
        Dim byteID() As Byte = BitConverter.GetBytes(CShort(id))

        ' The array has numBytes + 13 elements (indices 0 to numBytes + 12), and values are copied
        ' from index 13 on, so values.Length must not be larger than numBytes; with numBytes 4 the
        ' packet is 17 bytes and the values fill indices 13 to 16.
        Dim header(numBytes + 12) As Byte
        '' The first two bytes are for an identifier that is echoed back by the
        '' server, and we'll just use the same fixed values used by the MODBUS 
        '' reference example.
        header(0) = byteID(0)
        header(1) = byteID(1)

        ' Two zeroes are for "Modbus" protocol (always zero)

        ' Packet length in bytes (starts at the next byte)
        Dim byteLength() As Byte = _
        BitConverter.GetBytes(System.Net.IPAddress.HostToNetworkOrder( _
        CShort(7 - 2 + numBytes)))
        ' The length field is 5 + numBytes, high byte first, so a numBytes of 4 writes 9.
        header(4) = byteLength(0)
        header(5) = byteLength(1)

        ' Dummy slave ID (always 1)
        header(6) = 1 ' Would normally use 1 if directly addressing a Modbus unit.

        ' Function (write single register)
        header(7) = [function]

        ' Register address to write to
        Dim byteAddress() As Byte = _
        BitConverter.GetBytes(System.Net.IPAddress.HostToNetworkOrder( _
        CShort(startAddress)))
        ' Unlike CreateReadHeader, startAddress is sent as given, without subtracting 1.
        header(8) = byteAddress(0)
        header(9) = byteAddress(1)

        ' Number of values to write
        If [function] >= fctWriteMultipleCoils Then
            Dim byteNumValues() As Byte = _
            BitConverter.GetBytes(System.Net.IPAddress.HostToNetworkOrder( _
            CShort(numData)))
            header(10) = byteNumValues(0)
            ' The byte count placed after this is numBytes minus 2, so a numBytes of 6 writes 4; a
            ' numBytes below 2 gives a negative number, and the conversion to Byte throws. For
            ' function codes below 15, bytes 10 to 12 stay zero and the values still start at
            ' index 13.
            header(11) = byteNumValues(1)

            ' Number of Bytes
            header(12) = numBytes - 2
        End If

        ' The actual values
        For i As Integer = 13 To values.Length + 12
            ' Index i in the packet takes values(i - 13), so values(0) lands at 13.
            header(i) = values(i - 13)
        Next

        Return header
    End Function
    ''' <summary>
    ''' Writes one error entry through UpdateErrorLog with two positional parameters: the message as
    ''' VarChar of length 200, then the status as an integer. OleDb ignores the parameter names, so
    ''' only their order ties them to the procedure. Any failure is swallowed and the shared
    ''' connTemp is closed in Finally.
    ''' </summary>
    Public Sub UpdateErrorTable(ByVal intErrorStatus As Integer, ByVal strErrorMessage As String)
        Try
            connTemp = New OleDb.OleDbConnection(strConnectionString)
            connTemp.Open()
            Dim adoCommandSend As Object
            Dim ParameterErrorStatus As OleDb.OleDbParameter
            'Take ever query for sending
            adoCommandSend = New OleDb.OleDbCommand("{CALL UpdateErrorLog(?,?)} ", connTemp)
            adoCommandSend.CommandType = CommandType.StoredProcedure
            ParameterErrorStatus = New OleDb.OleDbParameter
            ' The OleDbParameter made on the line before is replaced at once by the one
            ' Parameters.Add returns, so the value is set on the parameter that is actually in the
            ' command.
            ParameterErrorStatus = adoCommandSend.Parameters.Add("@ErrorLog", OleDb.OleDbType.VarChar, 200)
            ParameterErrorStatus.Value = strErrorMessage
            ParameterErrorStatus = adoCommandSend.Parameters.Add("@ErrorStatus", OleDb.OleDbType.Integer)
            ParameterErrorStatus.Value = intErrorStatus

            myGridDataReader = adoCommandSend.ExecuteReader
            myGridDataReader.Close()
        Catch ex As Exception

        Finally
            connTemp.Close()
        End Try
    End Sub
End Class
