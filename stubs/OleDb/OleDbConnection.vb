' Stand-in for System.Data.OleDb: Mono has no OLE DB provider and SQL Server can't be had here.
' These classes keep the OLE DB names and members that the services call and hand every call on
' to Npgsql against PostgreSQL (see README). This file: connection and transaction.
Imports System.Data.Common
Imports Npgsql

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend Inner As NpgsqlConnection
        Friend NpgsqlConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' Data Source=host[\instance][,port], Initial Catalog, user id and password become
        ''' Npgsql's Host, Port, Database, Username and Password; pooling is off because some
        ''' callers never close their connection.
        ''' </summary>
        Public WriteOnly Property ConnectionString As String
            Set(ByVal value As String)
                Dim source As New DbConnectionStringBuilder With {.ConnectionString = value}
                Dim target As New NpgsqlConnectionStringBuilder With {.Pooling = False}
                Dim server As String = Setting(source, "Data Source")
                target.Host = server.Split(","c)(0).Split("\"c)(0)
                If server.Contains(",") Then target.Port = CInt(server.Split(","c)(1))
                target.Database = Setting(source, "Initial Catalog")
                target.Username = Setting(source, "user id")
                target.Password = Setting(source, "password")
                NpgsqlConnectionString = target.ConnectionString
                Inner = New NpgsqlConnection(NpgsqlConnectionString)
            End Set
        End Property

        Private Shared Function Setting(ByVal source As DbConnectionStringBuilder, ByVal key As String) As String
            Dim value As Object = Nothing
            If source.TryGetValue(key, value) Then Return value.ToString
            Return ""
        End Function

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            Return New OleDbTransaction(Inner.BeginTransaction())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Inner As NpgsqlTransaction

        Friend Sub New(ByVal transaction As NpgsqlTransaction)
            Inner = transaction
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

End Namespace
