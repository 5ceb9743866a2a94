' Stand-in for System.Data.OleDb (see OleDbConnection.vb): command, parameters, data reader and
' data adapter. The command text is translated from SQL Server's forms into PostgreSQL's here.
Imports System.Diagnostics
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Implements IDisposable

        Friend Property CommandText As String
        Friend Property Connection As OleDbConnection
        ''' <summary>
        ''' CommandType is stored but never read, so StoredProcedure has no effect here, unlike
        ''' OleDb, which then calls the text as a procedure.
        ''' </summary>
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandTimeout As Integer = 30
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        ''' <summary>
        ''' Exec|Execute Name args and {CALL Name(args)} become SELECT * FROM Name(args); a batch
        ''' with DBCC SHRINKFILE becomes VACUUM; DateAdd(unit,n,expr) becomes
        ''' (expr + n * interval '1 unit'); ? markers outside quotes become @p1, @p2, ...
        ''' </summary>
        Friend Shared Function Translate(ByVal text As String) As String
            Dim sql As String = text.Trim()
            If Regex.IsMatch(sql, "\bDBCC\s+SHRINKFILE\b", RegexOptions.IgnoreCase) Then Return "VACUUM"
            Dim m As Match = Regex.Match(sql, "^\{\s*CALL\s+(\w+)\s*\((.*)\)\s*\}$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then m = Regex.Match(sql, "^Exec(?:ute)?\s+(\w+)\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then sql = "SELECT * FROM " & m.Groups(1).Value & "(" & m.Groups(2).Value & ")"
            sql = Regex.Replace(sql, "\bDateAdd\s*\(\s*(\w+)\s*,\s*([^,()]+?)\s*,\s*([^,()]+?)\s*\)", "($3 + $2 * interval '1 $1')", RegexOptions.IgnoreCase)
            Dim result As New StringBuilder
            Dim quoted As Boolean = False
            Dim marker As Integer = 0
            For Each c As Char In sql
                If c = "'"c Then quoted = Not quoted
                If c = "?"c AndAlso Not quoted Then
                    marker += 1
                    result.Append("@p" & marker)
                Else
                    result.Append(c)
                End If
            Next
            Return result.ToString
        End Function

        ''' <summary>
        ''' Parameters go in the order added; strings as untyped literals, so that PostgreSQL
        ''' infers their type as SQL Server would convert them.
        ''' </summary>
        Friend Function CreateInner() As NpgsqlCommand
            Dim command As New NpgsqlCommand(Translate(CommandText), Connection.Inner)
            command.CommandTimeout = CommandTimeout
            If Transaction IsNot Nothing Then command.Transaction = Transaction.Inner
            For index As Integer = 0 To Parameters.Count - 1
                Dim value As Object = If(Parameters(index).Value, DBNull.Value)
                Dim parameter As New NpgsqlParameter("p" & (index + 1), value)
                If TypeOf value Is String Then parameter.NpgsqlDbType = NpgsqlDbType.Unknown
                command.Parameters.Add(parameter)
            Next
            Return command
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(CreateInner().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            ' BACKUP DATABASE is not sent to the server as OleDb would send it; a local pg_dump
            ' writes the file instead.
            Dim backup As Match = Regex.Match(CommandText.Trim(), "^BACKUP\s+DATABASE\s+\[(.+?)\]\s+TO\s+DISK\s*=\s*'(.*)'$", RegexOptions.IgnoreCase)
            If backup.Success Then
                BackupDatabase(backup.Groups(1).Value, backup.Groups(2).Value)
                Return -1
            End If
            Using command As NpgsqlCommand = CreateInner()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' BACKUP DATABASE [name] TO DISK='path': a pg_dump of that database into that file.
        ''' </summary>
        Private Sub BackupDatabase(ByVal databaseName As String, ByVal path As String)
            Dim settings As New NpgsqlConnectionStringBuilder(Connection.NpgsqlConnectionString)
            Dim info As New ProcessStartInfo("pg_dump", String.Format("-h {0} -p {1} -U ""{2}"" -f ""{3}"" ""{4}""", settings.Host, settings.Port, settings.Username, path, databaseName))
            info.UseShellExecute = False
            info.RedirectStandardError = True
            info.EnvironmentVariables("PGPASSWORD") = settings.Password
            Using dump As Process = Process.Start(info)
                Dim errors As String = dump.StandardError.ReadToEnd()
                dump.WaitForExit()
                If dump.ExitCode <> 0 Then Throw New Exception(errors)
            End Using
        End Sub

        ''' <summary>
        ''' Dispose does nothing here, unlike OleDbCommand, whose Dispose releases its resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Dim parameter As New OleDbParameter With {.Value = value}
            Add(parameter)
            Return parameter
        End Function

        ''' <summary>
        ''' Type and size are ignored and the value starts as Nothing, which goes to PostgreSQL as
        ''' null unless Value is set later; OleDb's Add records the type and size.
        ''' </summary>
        Public Overloads Function Add(ByVal parameterName As String, ByVal dbType As OleDbType, Optional ByVal size As Integer = 0) As OleDbParameter
            Return AddWithValue(parameterName, Nothing)
        End Function
    End Class

    ''' <summary>
    ''' Columns are looked up by name case-insensitively, as PostgreSQL folds unquoted names to
    ''' lower case.
    ''' </summary>
    Public Class OleDbDataReader
        Private ReadOnly m_Reader As NpgsqlDataReader

        Friend Sub New(ByVal reader As NpgsqlDataReader)
            m_Reader = reader
        End Sub

        Public Function Read() As Boolean
            Return m_Reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return m_Reader(name)
            End Get
        End Property

        Public Sub Close()
            m_Reader.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Public Property SelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Using adapter As New NpgsqlDataAdapter(SelectCommand.CreateInner())
                Return adapter.Fill(dataSet)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
