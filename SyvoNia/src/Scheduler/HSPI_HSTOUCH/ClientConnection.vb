' Wraps one accepted TCP client connection. It reads bytes asynchronously, rebuilds them into
' STX-terminated, pipe-delimited commands, raises LineReceived for each command, and writes
' outgoing strings back to the socket. The owner constructs it with a connected TcpClient and
' calls ReadData once; each completed read processes its bytes and then starts the next read, so
' the loop keeps itself going until the peer closes or an error occurs. Disconnect closes the
' socket, clears MyTCPClient and raises LineDisconnected, after which reads and sends return
' early. StrBuffer carries partial commands between reads, and _Stream doubles as a lock shared by
' the send path and the read completion.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Imports System.Threading
Imports System.Reflection
Imports SyvoNia

Namespace Scheduler.HSPI_HSTOUCH
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ClientConnection
    Implements IDisposable

    Protected Const READ_BUFFER_SIZE As Integer = 16000
    Public MyTCPClient As TcpClient = Nothing
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 16001 bytes; every read reuses the same array.
    ''' </summary>
    Protected readBuffer(READ_BUFFER_SIZE) As Byte
    Protected readerThread As Thread
    Friend StrBuffer As New StringBuilder
    Friend Name As String = ""
    ''' <summary>
    ''' Refreshed after each successfully processed read, so it records when data last arrived;
    ''' ConnectTime keeps the construction time.
    ''' </summary>
    Friend LastTimeStamp As Date = Now
    Friend ConnectTime As Date = Now
    Friend Last_OK_Trans_ID As String = ""
    Friend IsAuthenticated As Boolean = False
    Friend Enum Client_Platforms
        Client_Platform_Unknown = 0
        Client_Platform_Windows = 1
        Client_Platform_PPC = 4
        Client_Platform_CE5 = 5
        Client_Platform_iPhone = 6
        Client_Platform_Android = 7
    End Enum
    Friend Client_Platform As Client_Platforms = Client_Platforms.Client_Platform_Unknown
    Friend Client_Version As String = ""


    ''' <summary>
    ''' A prefix test on the trimmed version string, so " 3.0.2" matches, and so would "3.05";
    ''' IsVer3_1 works the same way for "3.1".
    ''' </summary>
    Friend Function IsVer3_0() As Boolean
        If Client_Version.Trim.StartsWith("3.0") Then
            Return True
        Else
            Return False
        End If
    End Function
    Friend Function IsVer3_1() As Boolean
        If Client_Version.Trim.StartsWith("3.1") Then
            Return True
        Else
            Return False
        End If
    End Function

    Friend Enum Client_Types
        Client_Type_Unknown = 0
        Client_Type_HST_Designer = 1
        Client_Type_HST_Client = 2
        Client_Type_MCE_Client = 3
    End Enum
    Friend Client_Type As Client_Types = Client_Types.Client_Type_Unknown
    Friend ConnectionKey As Integer
    Friend ReadyToRemove As Boolean = False
    Friend user As String = ""
    Friend Speaker As SpeakerClient

    Private _Stream As NetworkStream

    Friend Event LineReceived(ByRef sender As ClientConnection, ByVal Command_args As HSTServer.Command_Data)
    Friend Event LineDisconnected(ByRef sender As ClientConnection)

    ''' <summary>
    ''' The endpoint properties fall back to placeholders (IPAddress.None, port 0) when the client
    ''' is Nothing or the socket can no longer report its remote endpoint, so the log lines built
    ''' from them don't throw.
    ''' </summary>
    Friend ReadOnly Property RemoteIPAddress As IPAddress
        Get
            Try
                If Not MyTCPClient Is Nothing Then Return CType(MyTCPClient.Client.RemoteEndPoint, IPEndPoint).Address
            Catch ex As Exception
            End Try
            Return IPAddress.None
        End Get
    End Property

    Friend ReadOnly Property RemotePort As Integer
        Get
            Try
                If Not MyTCPClient Is Nothing Then Return CType(MyTCPClient.Client.RemoteEndPoint, IPEndPoint).Port
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    Friend ReadOnly Property ConnectionID As System.Net.IPEndPoint
        Get
            Try
                If Not MyTCPClient Is Nothing Then Return CType(MyTCPClient.Client.RemoteEndPoint, System.Net.IPEndPoint)
            Catch ex As Exception
            End Try
            Return New IPEndPoint(IPAddress.None, 0)
        End Get
    End Property
    ''' <summary>
    ''' A Nothing client throws inside the Try and is reported as not connected.
    ''' </summary>
    Friend ReadOnly Property Connected() As Boolean
        Get
            Dim b As Boolean
            Try
                b = MyTCPClient.Connected
            Catch ex As Exception
                b = False
            End Try
            Return b
        End Get
    End Property

    ''' <summary>
    ''' Logging comes before Close because the endpoint properties need the socket still open. Once
    ''' MyTCPClient is Nothing, ReadData and SendData return early and the endpoint properties
    ''' return placeholders.
    ''' </summary>
    Friend Sub Disconnect()

        Try
            SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server", "Client " & Name.Trim() & " (" & RemoteIPAddress.ToString & "/" & RemotePort.ToString & ") has raised LineDisconnected or was forced closed.")
        Catch ex As Exception

        End Try

        Try
            MyTCPClient.Close()
        Catch ex As Exception

        End Try
        MyTCPClient = Nothing
        RaiseEvent LineDisconnected(Me)

    End Sub

    ''' <summary>
    ''' SendTimeout is in milliseconds, so a blocked Write gives up after 60 seconds. If GetStream
    ''' fails, the exception is swallowed and _Stream stays Nothing.
    ''' </summary>
    Friend Sub New(ByVal TheClient As TcpClient)

        Try
            MyTCPClient = TheClient
            MyTCPClient.SendTimeout = 60000
            _Stream = MyTCPClient.GetStream()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Starts one asynchronous read into readBuffer. StreamReceiver calls this again after each
    ''' chunk, so the owner needs to call it only once. A failure to start the read disconnects.
    ''' </summary>
    Public Sub ReadData()

        If MyTCPClient Is Nothing Then Exit Sub

        Try
            _Stream.BeginRead(readBuffer, 0, readBuffer.Length, AddressOf StreamReceiver, Me)
        Catch ex As Exception
            If Not MyTCPClient Is Nothing Then Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' SendLock serialises whole sends between callers, while the inner lock on _Stream also keeps
    ''' a write from overlapping EndRead in StreamReceiver.
    ''' </summary>
    Private SendLock As New Object

    Friend Function SendData(ByRef Data As String) As Boolean

        Dim BytesSent As Integer
        SyncLock SendLock
            If String.IsNullOrEmpty(Data) Then Return False
            Do
                Try
                    If Not MyTCPClient Is Nothing Then
                        If MyTCPClient.Connected Then
                            SyncLock _Stream
                                Dim outStream() As Byte = SyvoNia.Global_Utils.StringToBytes(Data)
                                _Stream.Write(outStream, 0, outStream.Length)
                                _Stream.Flush()
                                Exit Do
                            End SyncLock
                        Else
                            SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server ERROR", "Unable to send data to client.  The client " & RemoteIPAddress.ToString & "/" & RemotePort.ToString & " is disconnected.")
                            Disconnect()
                            Return False
                        End If
                    Else
                        Return False
                    End If
                    Exit Do
                Catch ex As SocketException
                    ' On would-block the loop sleeps 100 ms and retries. BytesSent counts those
                    ' milliseconds, not bytes, so after 200 retries (20000 ms) the send is
                    ' abandoned.
                    If ex.ErrorCode = 10035 Then '10035 socket would block
                        System.Threading.Thread.Sleep(100)
                        BytesSent += 100
                        If BytesSent >= 20000 Then
                            SyvoNia.Global_Vars2.hsiface.WriteLog("IFACE_NAME", "Error sending data to client, timeout with WouldBlock error")
                            Return False
                        End If
                    Else
                        Exit Do
                    End If
                Catch ex As Exception
                    WriteDebug("Exception in SendData line  : " & ex.Message)
                    Disconnect()
                    Return False
                End Try
            Loop
            Return True
        End SyncLock

    End Function

    Protected Sub StreamReceiver(ByVal ar As IAsyncResult)

        Dim bytesRead As Integer

        Dim data As String = ""
        Try

            If MyTCPClient Is Nothing Then Exit Sub
            If Not MyTCPClient.Connected Then Exit Sub

            Try
                ' If EndRead throws, the exception is swallowed and bytesRead stays 0, so the
                ' failure is handled below as a dropped connection.
                SyncLock (_Stream)
                    Try
                        bytesRead = _Stream.EndRead(ar)
                    Catch ex As Exception
                    End Try
                End SyncLock
            Catch ex As Exception
                Exit Sub
            End Try

            ' A zero-byte read means the peer closed its side.
            If bytesRead = 0 Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Warning", "Client dropped connection " & RemoteIPAddress.ToString & "/" & RemotePort, "", 0, "BravoBex", 0, True, 0, 0)
                Try
                    Disconnect()
                Catch ex As Exception
                End Try
                Exit Sub
            End If
            ' Decoded with the system default code page, using only the first bytesRead bytes,
            ' although the whole buffer array is passed on as raw data.
            data = Encoding.Default.GetString(readBuffer, 0, bytesRead)


            ' Processing happens before ReadData starts the next read, because that read writes
            ' into the same readBuffer.
            ProcessReceivedMessage(data, readBuffer)

            ReadData()
            LastTimeStamp = Now

        Catch ex As IOException
            WriteDebug("Client dropped connection unexpectedly " & RemoteIPAddress.ToString & "/" & RemotePort & " " & ex.Message)
            Disconnect()
        Catch ex As Exception
            If Not SyvoNia.Global_Vars2.gInShutDown Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server ERROR", "Error receiving data from client " & RemoteIPAddress.ToString & "/" & RemotePort & " " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' A command has the form type|id|cmd|parms and ends with STX. Text without a terminator waits
    ''' in StrBuffer until a chunk containing STX arrives.
    ''' </summary>
    Protected Sub ProcessReceivedMessage(data As String, RawData() As Byte)

        ' One Command_Data instance is refilled and raised for every command in the batch, so a
        ' handler that keeps a reference will see later values.
        Dim CmdData As New HSTServer.Command_Data
        With CmdData
            .sender = Me
            .data = data
            .RawData = RawData
            .cmd_type = ""
            .cmd = ""
            .id = ""
            .parms = ""
            .ldata = ""
            Try
                .sender.StrBuffer.Append(data)

                ' Only the new chunk is checked, so text without STX simply accumulates in
                ' StrBuffer.
                If InStr(data, vbStx) = 0 Then
                    Exit Sub
                End If
                .ldata = .sender.StrBuffer.ToString
                .sender.StrBuffer.Length = 0

                ' Example: buffered "A|1|go|x" & STX & "B|2" splits into two pieces; the first is
                ' dispatched and "B|2" is put back into StrBuffer. When the text ends with STX,
                ' the last piece is empty and is dropped.
                Dim SentCommands() As String = .ldata.Split(vbStx)

                If Not .ldata.EndsWith(vbStx) Then
                    .sender.StrBuffer.Append(SentCommands(SentCommands.Length - 1))
                End If

                ' The final piece is never dispatched here, because it is either empty or the
                ' incomplete tail saved above.
                For count As Integer = 0 To SentCommands.Length - 2
                    .dataArray = SentCommands(count).Split("|")
                    Try
                        ' Pieces with fewer than three fields are skipped without raising the
                        ' event.
                        .cmd_type = .dataArray(0)
                    Catch ex As Exception
                        Continue For ' invalid message
                    End Try
                    Try
                        .id = .dataArray(1)
                    Catch ex As Exception
                        Continue For ' invalid message
                    End Try
                    Try
                        .cmd = .dataArray(2)
                    Catch ex As Exception
                        Continue For ' invalid message
                    End Try
                    Try
                        ' With more than four fields, the rest is rejoined with "|", so
                        ' "x","y","z" gives "x|y|z". A separator is added only once parms is
                        ' non-blank, so leading empty fields are dropped. With exactly three
                        ' fields, index 3 fails and parms becomes empty.
                        If UBound(.dataArray) > 3 Then
                            .parms = ""
                            For ndx As Integer = 3 To UBound(.dataArray)
                                If Not .parms.Trim = "" Then .parms &= "|"
                                .parms &= .dataArray(ndx)
                            Next
                        Else
                            .parms = .dataArray(3)
                        End If
                    Catch ex As Exception
                        .parms = ""
                    End Try
                    RaiseEvent LineReceived(Me, CmdData)
                Next
            Catch ex As Exception
                SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server ERROR", "Exception in OnLineReceived line  : " & ex.Message)
            End Try
        End With
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Closes the stream and then the client, once. Unlike Disconnect, it neither clears
        ' MyTCPClient nor raises LineDisconnected.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    If Not _Stream Is Nothing Then _Stream.Close()
                    If Not MyTCPClient Is Nothing Then MyTCPClient.Close()
                Catch ex As Exception
                End Try
            End If
        End If
        ' Set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
        End Try

    End Sub
#End Region

End Class

End Namespace
