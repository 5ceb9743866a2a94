Module modMain

    ''' <summary>
    ''' Opens and closes one connection; any error jumps to ErrLine and returns False.
    ''' </summary>
    Function ConnectDatbase() As Boolean
        On Error GoTo ErrLine

        Dim con As New OleDb.OleDbConnection
        con.ConnectionString = strConnectionString
        con.Open()
        If con.State = ConnectionState.Open Then
            ConnectDatbase = True
        Else
            ConnectDatbase = False
        End If
        con.Close()
        Exit Function

ErrLine:
    End Function

End Module
