' Holds the web server's buffer size and a per-connection state object carrying the socket or SSL
' stream, receive buffer, headers, posted data and user fields. StateObject also has a concurrent
' queue of WebSocket payloads, filled by QueueMyHSWebSocketData and drained by
' ReadMyHSWebSocketData, with an auto-reset event waking a waiting reader.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net.Security
Imports System.IO
Imports System.Text
Imports System.Collections.Concurrent
Imports System.Security.Cryptography

Public Class Web_Server
    ''' <summary>
    ''' Receive buffer size in bytes, used to size StateObject's buffer.
    ''' </summary>
    Public Const BufferSize As Integer = 8192

End Class

''' <summary>
''' Bundles a connection's socket, buffers and request fields in public fields, so one object can
''' carry them between calls.
''' </summary>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class StateObject
    Public returnErrorCode As String = ""
    Public htmlpage As String = ""
    Public Link As String = ""
    Public MYHSClientID As Integer
    Public workSocket As Socket = Nothing
    Public _tcpclientssl As TcpClient = Nothing
    Public _SSLStream As SslStream
    Public _IsSSL As Boolean
    Public _BytesBuffered As Integer
    ''' <summary>
    ''' VB declares the upper bound, so this array holds BufferSize + 1 bytes, which is 8193.
    ''' </summary>
    Public buffer(Web_Server.BufferSize) As Byte
    Public bytesRead As Integer
    Public index As Integer
    Public disconnect As Integer
    Public remoteip As String = ""
    Public content_type As String = ""
    Public redirect As String = ""
    Public end_processing As Boolean
    Public hdrs As New Collection
    Public post_data As New StringBuilder
    Public post_array As Byte() = New Byte() {}
    Public post_array_length As Integer
    Public post_len As Integer
    Public boundary As String = ""
    Public tPair As HomeSeerAPI.Pair()
    Public lPairs As Integer

    Public DevBookmark As Integer
    Public EvBookmark As Integer
    Public UserName As String = ""
    Public UserRights As Integer = -1

    Public IsWebSocketTerminal As Boolean = False

    Private ReadOnly _myhsWebSocketQueue As ConcurrentQueue(Of Byte()) = New ConcurrentQueue(Of Byte())
    Private ReadOnly _myhsWebSocketSignal As AutoResetEvent = New AutoResetEvent(False)

    ''' <summary>
    ''' Null or empty payloads are dropped and do not set the event.
    ''' </summary>
    Public Sub QueueMyHSWebSocketData(ByVal data As Byte())
        If data Is Nothing OrElse data.Length = 0 Then Return

        _myhsWebSocketQueue.Enqueue(data)
        _myhsWebSocketSignal.Set()
    End Sub

    ''' <summary>
    ''' Takes a queued payload at once if one is present. Otherwise, when waitMs is positive, it
    ''' waits up to that long for the event and tries once more. Nothing means no payload yet, and
    ''' can come back early if the event was left set by a payload already taken.
    ''' </summary>
    Public Function ReadMyHSWebSocketData(ByVal waitMs As Integer) As Byte()
        Dim payload As Byte() = Nothing

        If _myhsWebSocketQueue.TryDequeue(payload) Then
            Return payload
        End If

        If waitMs > 0 Then
            _myhsWebSocketSignal.WaitOne(waitMs)
            If _myhsWebSocketQueue.TryDequeue(payload) Then
                Return payload
            End If
        End If

        Return Nothing
    End Function

#Region "Web_server Declarations"


    Public PreIndex As Integer = -1
    Public TotalBytes As Integer
    Public file_index As Integer
    Public Shared file_index_counter As Integer
#End Region


    ''' <summary>
    ''' Takes the next number from the shared counter to name this instance's Temp post file, and
    ''' deletes a leftover file with that number; errors are ignored.
    ''' </summary>
    Sub New()
        Try
            file_index_counter += 1
            file_index = file_index_counter
            If IO.File.Exists(FixPath(gExePath & "\Temp\post" & file_index.ToString)) Then
                IO.File.Delete(FixPath(gExePath & "\Temp\post" & file_index.ToString))
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
