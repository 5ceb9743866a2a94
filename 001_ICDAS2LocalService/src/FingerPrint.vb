Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text

Namespace Security

    ''' <summary>
    ''' This machine's fingerprint, the same on every call on one machine: a SHA-256 of the machine
    ''' name and the physical address of its first network adapter, as hex.
    ''' </summary>
    Public Class FingerPrint

        Public Shared Function Value() As String
            Dim strMachine As String = Environment.MachineName
            For Each objAdapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If objAdapter.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                    strMachine &= objAdapter.GetPhysicalAddress().ToString()
                    Exit For
                End If
            Next
            Using objHash As SHA256 = SHA256.Create()
                Return BitConverter.ToString(objHash.ComputeHash(Encoding.UTF8.GetBytes(strMachine))).Replace("-", "")
            End Using
        End Function

    End Class

End Namespace
