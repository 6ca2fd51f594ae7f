Imports System.Net
Imports System.Net.NetworkInformation

Namespace SyvoNia
''' <summary>ICMP echo (ping) of one host.</summary>
Public Class ICMP_Packet

    Public Class CPing
        Public HostName As String = ""
        Public Timeout As Integer = 1000
        Private mAddress As IPAddress

        ''' <summary>Resolves HostName; False when it cannot be resolved.</summary>
        Public Function Open() As Boolean
            Try
                If Not IPAddress.TryParse(HostName.Trim, mAddress) Then mAddress = Dns.GetHostAddresses(HostName.Trim)(0)
                Return mAddress IsNot Nothing
            Catch ex As Exception
                mAddress = Nothing
                Return False
            End Try
        End Function

        ''' <summary>Round trip in milliseconds, or -1 when no reply came.</summary>
        Public Function Ping() As Integer
            If mAddress Is Nothing AndAlso Not Open() Then Return -1
            Using p As New System.Net.NetworkInformation.Ping
                Dim r As PingReply = p.Send(mAddress, Timeout)
                If r.Status = IPStatus.Success Then Return CInt(r.RoundtripTime)
            End Using
            Return -1
        End Function
    End Class

End Class
End Namespace
