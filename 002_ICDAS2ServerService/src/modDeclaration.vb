' Holds program-wide settings and the data-access helpers the service uses. The connection string
' is built once, when the module first initializes, from appSettings values that may be decrypted
' with clsCryptography, so config edits apply only after a restart. Each helper opens its own
' OleDb connection from that string, runs one command and closes it in Finally. None of them
' throws to the caller: failures go to WriteLogFile, are dropped, or become Nothing or a default
' value. UpdateErrorLog writes to the ErrorLog table and falls back to the monthly text log when
' that write fails.
Imports System.Windows.Forms

Module modDeclaration
    ' Connection String
    Public strDatabasePassword As String
    Public strDatabaseUserName As String
    Public strDatabaseServer As String
    ''' <summary>
    ''' This literal does not last: the next field's initializer calls GetConnectionString, which
    ''' assigns strDatabaseName in both branches from the DatabaseName setting.
    ''' </summary>
    Public strDatabaseName As String = "neclog_2_0"
    Public strConnectionString As String = GetConnectionString()
    Public strSMSCommunicationPort As String = ""
    Public strSMSParity As String = ""
    Public strSMSBaudRate As String = ""
    Public strSMSDataBits As String = ""
    Public strSMSStopBits As String = ""

    Public strCompanyName As String = ""

    ' Name of the application on registry
    Public Const strApplicationName As String = "TELBETIX CARD ACCESS SERVICE."

    Public Const strDSNName As String = "TELBETIX2_0DSN"

    Public strDBName As String = "ICDAS2_1"
    Public strDBName_Archive As String = "ICDAS2_1_Archive"

    Public strErrorMessage As String
    ''' <summary>
    ''' Here only UpdateErrorLog uses the module-level strQuery and myCommand; the other methods
    ''' declare locals or parameters of the same names, which hide them.
    ''' </summary>
    Dim strQuery As String
    Dim myCommand As OleDb.OleDbCommand


    Public blnCommunication As Boolean
    Public intCommuicationCount As Integer

    ' User Types
    ' User type =1, Super Administrator, Level=1
    ' User Type =2, Administrator, Level=2
    ' User Type =3, Normal User, Level=3

    Public Const intSERVICESTATUS = 1
    Public Const intAUTOBACKUP = 2
    Public Const intAUTOEMAIL = 3
    Public Const intAUTOSMS = 4
    Public Const intSMSSend = 5

    Public Const intEmailDisable = 6
    Public Const intSMSDisable = 7

    Public MyChildDataSet As DataSet
    Public MyChildDataTabel As DataTable
    Public MyChildDataAdapter As OleDb.OleDbDataAdapter
    Public MyChildReader As OleDb.OleDbDataReader
    Public MyChildReader1 As OleDb.OleDbDataReader
    Dim connTemp As OleDb.OleDbConnection
    Dim myTempCommand As OleDb.OleDbCommand

    Public strSMTPEmaiAddress As String
    Public strSMTPAddress As String
    Public strSMTPUserName As String
    Public strSMTPPassword As String
    Public strReportFromDateTime As String
    Public strReportToDateTime As String
    Public strSMTPAuthentication As String
    Public strCommunicationPort As String
    Public strParity As String
    Public intBaudRate As Long
    Public intDataBits As Long
    Public intStopBits As Long
    Public strSMSOption As String
    Public intSMSDelay As Long
    Public intEmailPort As Integer

    ''' <summary>
    ''' Picks the encrypted or the plain appSettings values according to whether EncryptionOption
    ''' equals "Y". It stores the four parts in the module fields as a side effect, then joins them
    ''' into a SQLOLEDB string that uses SQL authentication; a missing key gives Nothing, which
    ''' joins as an empty segment.
    ''' </summary>
    Function GetConnectionString() As String
        If System.Configuration.ConfigurationManager.AppSettings("EncryptionOption") = "Y" Then
            strDatabasePassword = clsCryptography.Decrypt(System.Configuration.ConfigurationManager.AppSettings("DatabasePassword"))
            strDatabaseUserName = clsCryptography.Decrypt(System.Configuration.ConfigurationManager.AppSettings("DatabaseUserName"))
            ' Only the decrypted server name has doubled backslashes collapsed, so "HOST\\SQL"
            ' becomes "HOST\SQL"; the plain branch uses the value as stored.
            strDatabaseServer = clsCryptography.Decrypt(System.Configuration.ConfigurationManager.AppSettings("DatabaseServer")).ToString.Replace("\\", "\")
            strDatabaseName = clsCryptography.Decrypt(System.Configuration.ConfigurationManager.AppSettings("DatabaseName"))
        Else
            strDatabasePassword = System.Configuration.ConfigurationManager.AppSettings("DatabasePassword")
            strDatabaseUserName = System.Configuration.ConfigurationManager.AppSettings("DatabaseUserName")
            strDatabaseServer = System.Configuration.ConfigurationManager.AppSettings("DatabaseServer")
            strDatabaseName = System.Configuration.ConfigurationManager.AppSettings("DatabaseName")
        End If
        Return "Provider=SQLOLEDB.1;Data Source=" & strDatabaseServer & ";Initial Catalog=" & strDatabaseName & ";user id=" & strDatabaseUserName & ";persist security info=True;password=" & strDatabasePassword & ""
    End Function

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a SQL string literal, e.g. it's becomes
    ''' it''s. Apply it before building text for UpdateTableQuery or GetDATATable, which run queries
    ''' exactly as given. With no As clause the result is typed Object.
    ''' </summary>
    Function ReplaceStr(ByVal strString As String)
        Return Replace(strString, "'", "''", 1)
    End Function
    ''' <summary>
    ''' The strErrorMessage parameter hides the module field of that name. connTemp and myCommand
    ''' are shared module fields, so calls must not overlap across threads. A failure goes to the
    ''' log file.
    ''' </summary>
    Sub UpdateErrorLog(ByVal strErrorMessage As String)
        Try
            connTemp = New OleDb.OleDbConnection(strConnectionString)
            connTemp.Open()
            strQuery = "Insert into ErrorLog(ErrorLog) Values(?)"
            myCommand = New OleDb.OleDbCommand(strQuery, connTemp)
            myCommand.CommandType = CommandType.Text
            ' OleDb binds ? placeholders by position, not by name; a Nothing message is stored as
            ' an empty string.
            myCommand.Parameters.AddWithValue("@ErrorLog", If(strErrorMessage, ""))
            myCommand.ExecuteNonQuery()
            myCommand.Dispose()

        Catch ex As Exception
            WriteLogFile("UpdateErrorLog " & ex.Message)
        Finally
            If Not connTemp Is Nothing Then connTemp.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Runs the text as given, so embedded quotes must already be doubled with ReplaceStr. Errors
    ''' go to the log file only, and the two sleeps add at least 200 ms per call.
    ''' </summary>
    Sub UpdateTableQuery(ByVal strTempQuery As String)
        Dim conn As OleDb.OleDbConnection
        Try
            System.Threading.Thread.Sleep(100)
            Dim myCommand As OleDb.OleDbCommand
            conn = New OleDb.OleDbConnection(strConnectionString)
            conn.Open()
            System.Threading.Thread.Sleep(100)
            myCommand = New OleDb.OleDbCommand(strTempQuery, conn)
            myCommand.CommandType = CommandType.Text
            myCommand.ExecuteNonQuery()
            myCommand.Dispose()
        Catch ex As Exception
            WriteLogFile("UpdateTableQuery " & ex.Message)
        Finally
            conn.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Sets ServiceStepValue to strMsg on the ServiceStatus row whose ServiceStatusId equals strId;
    ''' if no row matches, nothing changes. Unlike UpdateTableQuery, any failure is discarded
    ''' without a log entry.
    ''' </summary>
    Sub UpdateServiceTableQuery(ByVal strId As String, ByVal strMsg As String)
        Dim conn As OleDb.OleDbConnection
        Try
            System.Threading.Thread.Sleep(100)
            Dim myCommand As OleDb.OleDbCommand
            Dim strQuery As String

            strQuery = "UPDATE ServiceStatus SET ServiceStepValue=? WHERE ServiceStatusId=?"
            conn = New OleDb.OleDbConnection(strConnectionString)
            conn.Open()
            System.Threading.Thread.Sleep(100)

            myCommand = New OleDb.OleDbCommand(strQuery, conn)
            myCommand.CommandType = CommandType.Text
            ' Add the value first and the id second, matching the order of the ? marks, because
            ' OleDb ignores parameter names.
            myCommand.Parameters.AddWithValue("@ServiceStepValue", If(strMsg, ""))
            myCommand.Parameters.AddWithValue("@ServiceStatusId", If(strId, ""))
            myCommand.ExecuteNonQuery()
            myCommand.Dispose()
        Catch ex As Exception
        Finally
            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first table of the filled DataSet, with zero rows when nothing matches. On any
    ''' failure, including a statement that returns no result set, Exit Function leaves the return
    ''' value as Nothing, so callers must test for it.
    ''' </summary>
    Function GetDATATable(ByVal strQuery As String) As DataTable
        Dim myDataAdapter As OleDb.OleDbDataAdapter
        Dim tempDataTable As DataTable
        Dim ds As DataSet
        Dim conn As OleDb.OleDbConnection

        Try
            conn = New OleDb.OleDbConnection(strConnectionString)
            conn.Open()
            myDataAdapter = New OleDb.OleDbDataAdapter(strQuery, conn)
            myDataAdapter.SelectCommand.CommandType = CommandType.Text
            ds = New DataSet
            myDataAdapter.Fill(ds)
            tempDataTable = ds.Tables(0)
            myDataAdapter.Dispose()
            ds.Dispose()
            Return tempDataTable
        Catch ex As Exception
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns column Fld of the first row as text. Defaultval comes back when there are no rows or
    ''' anything throws, such as an unknown column name. A DBNull field gives "" rather than the
    ''' default, because DBNull.ToString returns an empty string.
    ''' </summary>
    Function GetDATATableField(ByVal strQuery As String, ByVal Fld As String, ByVal Defaultval As String) As String
        Dim myDataAdapter As OleDb.OleDbDataAdapter
        Dim tempDataTable As DataTable
        Dim ds As DataSet
        Dim ReturnVal As String = Defaultval
        Dim conn As OleDb.OleDbConnection

        Try
            conn = New OleDb.OleDbConnection(strConnectionString)
            conn.Open()
            myDataAdapter = New OleDb.OleDbDataAdapter(strQuery, conn)
            myDataAdapter.SelectCommand.CommandType = CommandType.Text
            ds = New DataSet
            myDataAdapter.Fill(ds)
            tempDataTable = ds.Tables(0)
            If (tempDataTable.Rows.Count > 0) Then
                ReturnVal = tempDataTable.Rows(0).Item(Fld).ToString
            End If
            myDataAdapter.Dispose()
            ds.Dispose()
        Catch ex As Exception
            ReturnVal = Defaultval
        Finally
            conn.Close()
        End Try
        Return ReturnVal
    End Function


    ''' <summary>
    ''' Appends one line to a file named for the current month beside the executable, e.g.
    ''' LogFile-Mar-&lt;year&gt;.ini under an English culture, so each month starts a new file. Each
    ''' line is a timestamp, a tab, then the message in upper case. Any error, including a Nothing
    ''' message failing on ToUpper, is swallowed.
    ''' </summary>
    Sub WriteLogFile(ByVal strMsg As String)
        Try
            Dim stwConfig As IO.StreamWriter
            If IO.File.Exists(Application.StartupPath & "\LogFile-" & Now.ToString("MMM-yyyy") & ".ini") = True Then
                stwConfig = IO.File.AppendText(Application.StartupPath & "\LogFile-" & Now.ToString("MMM-yyyy") & ".ini")
            Else
                stwConfig = IO.File.CreateText(Application.StartupPath & "\LogFile-" & Now.ToString("MMM-yyyy") & ".ini")
            End If
            stwConfig.WriteLine(Now.ToString("yyyy-MMM-dd HH:mm:ss") & Chr(9) & strMsg.ToUpper)
            stwConfig.Close()
        Catch ex As Exception

        End Try
    End Sub

End Module
