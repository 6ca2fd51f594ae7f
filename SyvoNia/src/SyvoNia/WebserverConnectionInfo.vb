' Holds the per-connection state for one local web server client relayed through the tunnel: its
' socket and stream, a read buffer of 64001 bytes (Buffer(64000) is zero-based), the relay
' ConnectionInfo it sends through, and a StreamLock object.
Imports Scheduler

Namespace SyvoNia
Public Class WebServerConnectionInfo
    Public id As Integer
    Public Client As System.Net.Sockets.TcpClient
    Public Stream As System.Net.Sockets.NetworkStream
    Public LastReadLength As Integer
    Public Buffer(64000) As Byte
    Public info As ConnectionInfo
    Public StreamLock As New Object
    Public IsHSTouch As Boolean = False
    Public state As New StateObject
    Public content As String = ""
    Public user As String = ""
    Public pass As String = ""
End Class
End Namespace
