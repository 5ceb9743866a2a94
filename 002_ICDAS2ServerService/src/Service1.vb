' Runs as a Windows service whose start-up probes the database over OLE DB and then launches
' background threads, each bound to a method of its own Worker object and stored in m_ThreadList
' at the index that Worker was given. Six threads always start: communication status, daily,
' monthly and weekly MKT, moving MKT, and General. CheckEmail and CheckSMS run next; each copies
' setup rows into shared module-level variables before its threads start, and its result decides
' whether three email threads and two SMS threads are added. If any start-up step throws, a single
' CheckDatabaseConnection thread is started instead. OnStop waits briefly on the first three slots
' and aborts whichever are still running.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Data.SqlDbType
Imports GsmComm.PduConverter
Imports GsmComm.GsmCommunication
Imports System.Data.OleDb

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Holds the started threads by position. Each slot is first added as Nothing and then filled,
    ''' so a slot's index matches the number passed to its Worker.
    ''' </summary>
    Public m_ThreadList As New ArrayList
    Private objThreadOPC() As Thread
    ''' <summary>
    ''' Scratch reference that is reused for each new thread, so only m_ThreadList keeps every
    ''' thread.
    ''' </summary>
    Private objThreadComm As Thread
    Private conn As OleDbConnection
    Private strQuery As String
    Private myCommand As OleDbCommand
    Private MyDataAdapter As OleDbDataAdapter
    Private MyDataSet As DataSet
    Private myReader As OleDbDataReader
    Private MyDataTabel As DataTable
    Private connTemp As OleDbConnection
    Private myTempCommand As OleDbCommand


    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub


    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.ServiceName = "ICDAS2.1ServerService"

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun As System.ServiceProcess.ServiceBase()

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Run hands the single Service1 instance to the service control manager and blocks until
        ' the service stops.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim index As Integer
        Dim worker As Worker
        Try

            'wait thread to run for 10 sec
            Thread.Sleep(10000)

            'open connection to Database
            conn = New OleDbConnection(strConnectionString)
            ' The connection is opened and closed at once, only as a probe. If it fails, the
            ' exception skips every regular thread and goes to the Catch block.
            conn.Open()
            conn.Close()

            'threaad for automate read communication
            m_ThreadList.Add(Nothing)
            ' Each block follows the same pattern: reserve a slot, create a Worker with that
            ' slot's number, and mark the thread as background so it cannot keep the process alive
            ' after the service ends.
            worker = New Worker(0)
            objThreadComm = New Thread(AddressOf worker.UpdateCommunicationStatus)
            objThreadComm.IsBackground = True
            m_ThreadList(0) = objThreadComm
            objThreadComm.Start()

            'MKT Daily Generation
            m_ThreadList.Add(Nothing)
            worker = New Worker(1)
            objThreadComm = New Thread(AddressOf worker.GenerateMKTDaily)
            objThreadComm.IsBackground = True
            m_ThreadList(1) = objThreadComm
            objThreadComm.Start()

            'MKT Monthly Generation
            m_ThreadList.Add(Nothing)
            worker = New Worker(2)
            objThreadComm = New Thread(AddressOf worker.GenerateMKTMonthly)
            objThreadComm.IsBackground = True
            m_ThreadList(2) = objThreadComm
            objThreadComm.Start()

            'MKT Weekly Generation
            m_ThreadList.Add(Nothing)
            worker = New Worker(3)
            objThreadComm = New Thread(AddressOf worker.GenerateMKTWeekly)
            objThreadComm.IsBackground = True
            m_ThreadList(3) = objThreadComm
            objThreadComm.Start()

            'Moving MKT Generation
            m_ThreadList.Add(Nothing)
            worker = New Worker(4)
            objThreadComm = New Thread(AddressOf worker.GenerateMovingMKT)
            objThreadComm.IsBackground = True
            m_ThreadList(4) = objThreadComm
            objThreadComm.Start()

            m_ThreadList.Add(Nothing)
            worker = New Worker(5)
            objThreadComm = New Thread(AddressOf worker.General)
            objThreadComm.IsBackground = True
            m_ThreadList(5) = objThreadComm
            objThreadComm.Start()

            ' index holds the last used slot. Each optional thread increments it before adding, so
            ' with email and SMS both on the slots are 6, 7 and 8 for email and 9 and 10 for SMS.
            ' With email off, the SMS threads take 6 and 7.
            index = 5
            'thread for email report for Operator
            Dim bool As Boolean = CheckEmail()
            If bool = True Then
                index = index + 1
                m_ThreadList.Add(Nothing)
                worker = New Worker(index)
                objThreadComm = New Thread(AddressOf worker.AutoEmailGenerate)
                objThreadComm.IsBackground = True
                m_ThreadList(index) = objThreadComm
                objThreadComm.Start()


                'thread for email report for Supervisor
                index = index + 1
                m_ThreadList.Add(Nothing)
                worker = New Worker(index)
                objThreadComm = New Thread(AddressOf worker.AutoSupervisorEmailGenerate)
                objThreadComm.IsBackground = True
                m_ThreadList(index) = objThreadComm
                objThreadComm.Start()

                'thread for sending email
                index = index + 1
                m_ThreadList.Add(Nothing)
                worker = New Worker(index)
                objThreadComm = New Thread(AddressOf worker.AutoEmailSend)
                objThreadComm.IsBackground = True
                m_ThreadList(index) = objThreadComm
                objThreadComm.Start()

                ' The status is recorded only after all three email threads have started.
                UpdateServiceTableQuery(intEmailDisable, "EMAIL SYSTEM IS ENABLED")
            Else
                'disable email system
                UpdateServiceTableQuery(intAUTOEMAIL, "")
                ' When email is off, intAUTOEMAIL is passed with an empty message before the
                ' disabled message is written.
                UpdateServiceTableQuery(intEmailDisable, "EMAIL SYSTEM IS DISABLED")
            End If

            'check SMS automatic ststus
            bool = CheckSMS()
            ' The SMS settings read by CheckSMS are stored before either SMS thread starts.
            If bool = True Then

                'thread for sms generation
                index = index + 1
                m_ThreadList.Add(Nothing)
                worker = New Worker(index)
                objThreadComm = New Thread(AddressOf worker.AutoSMSGenerate)
                objThreadComm.IsBackground = True
                m_ThreadList(index) = objThreadComm
                objThreadComm.Start()

                'thread for sms transmission
                index = index + 1
                m_ThreadList.Add(Nothing)
                worker = New Worker(index)
                objThreadComm = New Thread(AddressOf worker.AutoSMSSend)
                objThreadComm.IsBackground = True
                m_ThreadList(index) = objThreadComm
                objThreadComm.Start()

                UpdateServiceTableQuery(intSMSDisable, "SMS SYSTEM IS ENABLED")
            Else
                UpdateServiceTableQuery(intAUTOSMS, "")
                UpdateServiceTableQuery(intSMSDisable, "SMS SYSTEM IS DISABLED")
            End If
        Catch ex As Exception
            ' Any exception in the Try block ends up here, including a failed connection probe or
            ' a failed thread start. The recovery thread is written to slot 0, which is the first
            ' slot OnStop joins.
            m_ThreadList.Add(Nothing)
            worker = New Worker(0)
            objThreadComm = New Thread(AddressOf worker.CheckDatabaseConnection)
            objThreadComm.IsBackground = True
            m_ThreadList(0) = objThreadComm
            objThreadComm.Start()


        End Try

    End Sub

    ''' <summary>
    ''' Runs ApplicationSetup_EmailCheck as a text command. It returns True only if at least one row
    ''' is read without an exception.
    ''' </summary>
    Function CheckEmail() As Boolean
        'open connection
        Dim conn As OleDbConnection
        Dim bool As Boolean
        bool = False
        Try
            conn = New OleDbConnection(strConnectionString)
            conn.Open()
            Dim command As New OleDbCommand("Execute ApplicationSetup_EmailCheck", conn)
            command.CommandType = System.Data.CommandType.Text
            Dim reader As OleDbDataReader
            reader = command.ExecuteReader()

            ' Every row overwrites the same shared variables, so with several rows the last row's
            ' values are kept.
            While reader.Read = True

                strSMTPAuthentication = reader.Item("SMTPAuthentication")
                strCompanyName = reader.Item("CompanyName")
                strSMTPEmaiAddress = reader.Item("SMTPEmail")
                strSMTPAddress = reader.Item("SMTPAddress")
                strSMTPUserName = reader.Item("SMTPUserName")
                ' The stored password is passed through clsCryptography.Decrypt before it is
                ' assigned.
                strSMTPPassword = clsCryptography.Decrypt(reader.Item("SMTPPassword"))
                intEmailPort = reader.Item("SMTPEmailPort")
                bool = True

            End While
            reader.Close()

        Catch ex As Exception

            ' Any failure, such as a missing column, a failed conversion or a failed connection,
            ' yields False, and OnStart then leaves the email threads unstarted.
            bool = False
            conn.Close()

        Finally
            ' Finally closes the connection on both the success path and the failure path.
            conn.Close()
        End Try
        Return bool

    End Function

    ''' <summary>
    ''' Mirrors CheckEmail but runs ApplicationSetup_SMSCheck and fills the serial-port and SMS
    ''' settings. It returns True only if at least one row is read without an exception, and the
    ''' last row wins.
    ''' </summary>
    Function CheckSMS() As Boolean
        'open connection
        Dim conn As OleDbConnection
        Dim bool As Boolean
        bool = False
        Try
            conn = New OleDbConnection(strConnectionString)
            conn.Open()
            Dim command As New OleDbCommand("Execute ApplicationSetup_SMSCheck", conn)
            command.CommandType = System.Data.CommandType.Text
            Dim reader As OleDbDataReader
            reader = command.ExecuteReader()

            While reader.Read = True

                strCommunicationPort = reader.Item("CommunicationPort")
                strParity = reader.Item("Parity")
                intBaudRate = reader.Item("BaudRate")
                intDataBits = reader.Item("DataBits")
                intStopBits = reader.Item("StopBits")
                strSMSOption = reader.Item("SMSOption")
                intSMSDelay = reader.Item("SMSDelay")
                bool = True

            End While
            reader.Close()

        Catch ex As Exception

            bool = False
            conn.Close()

        Finally
            conn.Close()
        End Try
        Return bool

    End Function

    ''' <summary>
    ''' Each Join waits up to 100 ms, and a thread still alive after that is aborted. Slots above 2
    ''' are background threads and do not hold the process open. Any exception is swallowed so the
    ''' stop request still completes.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Try
            If m_ThreadList IsNot Nothing Then


                ' Slot 0 holds either the communication-status thread or, after a failed start-up,
                ' the CheckDatabaseConnection thread.
                If Not m_ThreadList(0).Join(100) Then m_ThreadList(0).Abort()
                'Thread MKT Daily
                If Not m_ThreadList(1).Join(100) Then m_ThreadList(1).Abort()
                'Thread MKT Monthly
                If Not m_ThreadList(2).Join(100) Then m_ThreadList(2).Abort()

            End If

        Catch ex As Exception

        End Try
    End Sub


End Class
