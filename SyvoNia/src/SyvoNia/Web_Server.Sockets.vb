' Runs the web server's network side: a plain TCP listener loop and a TLS listener loop, their
' accept and read callbacks, the send routines and a login-session table. Each listener thread
' resolves the bind address from gServerAddressBind and listens with a 400-connection backlog. It
' then posts one accept at a time, waiting on allDone or allDoneSSL until the accept callback
' signals. The accept callbacks wrap each client in a StateObject, tag it with a rotating index
' and start a read. Each completed read hands the decoded text to gWebServer.ServerRead and posts
' the next read. Replies go back through Send, which picks a myhs relay, the SslStream or the raw
' socket from the state, and closes the connection once its disconnect counter drops below zero.
Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia
Partial Class Web_Server

    ''' <summary>
    ''' Runs for the life of the plain listener. Its accept loop has no exit, so it returns only
    ''' after an exception. Every return path ends by logging that the server stopped and setting
    ''' RunStatus to RUN_STATUS_START_ERROR.
    ''' </summary>
    Private Shared Sub ListenThread()
        Dim HostInfo As System.Net.IPHostEntry, ipLocal As System.Net.IPEndPoint
        Dim listener As System.Net.Sockets.Socket
        ' The host entry is used only to tell whether the bind address is the one GetIPv4_6
        ' returns for InterNetwork, which selects the local-only log messages below.
        HostInfo = System.Net.Dns.GetHostEntry(gThisHostName)

        If gServerAddressBind Is Nothing Then
            gBindIP = System.Net.IPAddress.Any
        Else
            Dim strbindaddress As String = gServerAddressBind
            Try
                If (strbindaddress = "(No Binding)") Then strbindaddress = "0.0.0.0"
                gBindIP = System.Net.IPAddress.Parse(strbindaddress)
            Catch e As Exception
                WriteMon("Error", _
                    "The web server could not bind to IP address """ _
                    & strbindaddress & """.  The address format is invalid", "", 0, "HomeSeer", 0, True, 0, 0)
                ' An unparsable address falls back to listening on all interfaces rather than
                ' stopping start-up.
                gBindIP = System.Net.IPAddress.Any
            End Try
            If (gBindIP.Equals(System.Net.IPAddress.Any) = False) Then
                WriteMon("Web Server", "The web server has been bound specifically to IP address " & gBindIP.ToString(), "", 0, "HomeSeer", 0, True, 0, 0)
            End If
        End If

        ' When the bind address equals the host's InterNetwork address from GetIPv4_6, the log
        ' notes that the server is reachable only from this computer.
        If (gBindIP.Equals(GetIPv4_6(HostInfo, System.Net.Sockets.AddressFamily.InterNetwork))) _
                Then WriteMon("Web Server", "Web server remote access is disabled.  It can only be accessed from this computer", "", 0, "HomeSeer", 0, True, 0, 0)

        ipLocal = Nothing
        Try
            ' IPEndPoint throws for a port outside 0 to 65535. ipLocal then stays Nothing, so the
            ' Bind below throws and lands in the general catch, which logs that the server could
            ' not start.
            ipLocal = New System.Net.IPEndPoint(gBindIP, gWebSvrPort)
        Catch e As Exception
            WriteMon("Warning", "Port number " & gWebSvrPort.ToString & " is invalid, trying " & (gWebSvrPort + 1).ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        listener = Nothing

        Try
            listener = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

            ' This sets the operating system's receive buffer for the listening socket. Reads
            ' themselves go into state.buffer in chunks of 8192 bytes.
            listener.ReceiveBufferSize = 10000

        Catch e As Exception
            WriteMon("Warning", "Could not create a socket using port " & gWebSvrPort.ToString & ", trying " & (gWebSvrPort + 1).ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        If gBindIP.Equals(System.Net.IPAddress.Any) Then
            WriteMon("Web Server", "Web Server started on port " & gWebSvrPort.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        ElseIf gBindIP.Equals(GetIPv4_6(HostInfo, System.Net.Sockets.AddressFamily.InterNetwork)) Then
            WriteMon("Web Server", "Web Server started on localhost, port " & gWebSvrPort.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        Else
            WriteMon("Web Server", "Web Server started on IP Address " & gBindIP.ToString & ", port " & gWebSvrPort.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End If


        Try
            listener.Bind(ipLocal)
            ' 400 is the pending-connection backlog. RunStatus becomes RUN_STATUS_RUNNING only
            ' after both Bind and Listen succeed.
            listener.Listen(400)

            Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_RUNNING

            ' The port is written back to settings only when the stored text differs, so an
            ' unchanged port causes no settings write on start.
            If Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gWebSvrPort", "") <> gWebSvrPort.ToString Then
                Scheduler.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gWebSvrPort", gWebSvrPort, False, "")
            End If

            'Indicate that server is ready to receive
            Do
                ' allDone is reset before each BeginAccept and set by AcceptCallback. This thread
                ' therefore keeps one accept outstanding at a time and loops again once a client
                ' has been taken.
                allDone.Reset()

                'start an asynchronous operation
                Try
                    listener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), listener)
                Catch ex As Exception

                End Try


                'Wait for the operation to complete
                allDone.WaitOne()
            Loop

        Catch tae As Threading.ThreadAbortException
            Try
                ' On thread abort the listening socket is shut down and closed. Errors from a
                ' socket that is already closed are ignored.
                listener.Shutdown(Sockets.SocketShutdown.Both)
                listener.Close()
            Catch

            End Try
        Catch se As Sockets.SocketException

            ' A socket error, such as the port already being in use, leaves its code in
            ' Web_UI_Util.ServerErrorCode before the warning is logged.
            Web_UI_Util.ServerErrorCode = se.ErrorCode

            WriteMon("Warning", "Error starting web server, port in use? Are you running a web server on the designated port? Edit settings.ini in the Config folder and change gWebSvrPort=## to a different port #. " & se.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        Catch e As Exception
            WriteMon("Error", "Web Server could not start: " & e.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_START_ERROR
        End Try

        WriteMon("Warning", "Web Server Stopped", "", 0, "HomeSeer", 0, True, 0, 0)
        Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_START_ERROR
    End Sub


    ''' <summary>
    ''' Mirrors ListenThread for TLS. It loads the server certificate first, resolves the bind
    ''' address the same way, then accepts TcpClient connections on gWebSvrSSLPort.
    ''' </summary>
    Private Shared Sub ListenThreadSSL()
        Dim HostInfo As System.Net.IPHostEntry
        Try
            ' The certificate is read from server.pfx in the executable's folder, using the
            ' gCertPW setting as its password. If loading fails, the method returns before any
            ' listener exists, so no TLS port is opened.
            Dim pw As String = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gCertPW", "test")
            serverCertificate = New X509Certificate2(FixPath(Scheduler.Global_Vars2.gExePath & "\server.pfx"), pw)
        Catch ex As Exception
            WriteMon("Error", "Unable to access SSL certificate file: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return
        End Try

        HostInfo = System.Net.Dns.GetHostEntry(gThisHostName)

        If gServerAddressBind Is Nothing Then
            gBindIP = System.Net.IPAddress.Any
        Else
            Dim strbindaddress As String = gServerAddressBind
            If (strbindaddress = "(No Binding)") Then strbindaddress = "0.0.0.0"
            Try
                gBindIP = System.Net.IPAddress.Parse(strbindaddress)
            Catch e As Exception
                WriteMon("Error", _
                    "The SSL web server could not bind to IP address """ _
                    & strbindaddress & """.  The address format is invalid", "", 0, "HomeSeer", 0, True, 0, 0)
                gBindIP = System.Net.IPAddress.Any
            End Try
            If (gBindIP.Equals(System.Net.IPAddress.Any) = False) Then
                WriteMon("Web Server", "The SSL web server has been bound specifically to IP address " & gBindIP.ToString(), "", 0, "HomeSeer", 0, True, 0, 0)
            End If
        End If

        If (gBindIP.Equals(GetIPv4_6(HostInfo, System.Net.Sockets.AddressFamily.InterNetwork))) _
                Then WriteMon("Web Server", "SSL Web server remote access is disabled.  It can only be accessed from this computer", "", 0, "HomeSeer", 0, True, 0, 0)
        Dim ipLocalSSL = New System.Net.IPEndPoint(gBindIP, gWebSvrSSLPort)

        If gBindIP.Equals(System.Net.IPAddress.Any) Then
            WriteMon("Web Server", "SSL Web Server started on port " & gWebSvrSSLPort.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        ElseIf gBindIP.Equals(GetIPv4_6(HostInfo, System.Net.Sockets.AddressFamily.InterNetwork)) Then
            WriteMon("Web Server", "SSL Web Server started on localhost, port " & gWebSvrSSLPort.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        Else
            WriteMon("Web Server", "SSL Web Server started on IP Address " & gBindIP.ToString & ", port " & gWebSvrSSLPort.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End If

        'Start listening using a listener socket
        Try
            ' The TcpListener is kept in _ListenerSSL because AcceptCallbackSSL ends the accept on
            ' it directly rather than through the async state.
            _ListenerSSL = New System.Net.Sockets.TcpListener(gBindIP, gWebSvrSSLPort)
            _ListenerSSL.Start(400)

            'Indicate that server is ready to receive
            Do
                allDoneSSL.Reset()

                'start an asynchronous operation
                Try
                    ' A fresh StateObject is created for each accept and marked _IsSSL before the
                    ' client arrives, so Send later writes through its SslStream branch.
                    Dim SSLstate As New StateObject
                    SSLstate._IsSSL = True
                    _ListenerSSL.BeginAcceptTcpClient(New AsyncCallback(AddressOf AcceptCallbackSSL), SSLstate)
                Catch ex As Exception
                End Try


                'Wait for the operation to complete
                allDoneSSL.WaitOne()
            Loop
        Catch tae As Threading.ThreadAbortException
            Try
                ' On thread abort the listener is stopped, and any error from stopping it is
                ' ignored.
                _ListenerSSL.Stop()
            Catch
            End Try
        Catch e As Exception
            WriteMon("Error", "SSL Web Server could not start: " & e.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_START_ERROR
        End Try
        WriteMon("Warning", "SSL Webserver Stopped", "", 0, "HomeSeer", 0, True, 0, 0)
        Web_UI_Util.RunStatus = run_status_values.RUN_STATUS_START_ERROR
    End Sub

    ''' <summary>
    ''' One logged-in user: the name and the time of the latest login.
    ''' </summary>
    Private Class session_entry
        Public user As String
        Public login_time As DateTime
    End Class

    Public Sub LoginUser(ByVal user As String, ByVal realm As Integer)
        Dim obj As session_entry
        Dim de As DictionaryEntry

        SyncLock (gSessions.SyncRoot)
            ' Sessions are matched by their stored user field, not by key. LoginUser keys each
            ' entry by that same name, so the two agree.
            For Each de In gSessions
                obj = CType(de.Value, session_entry)
                If obj.user = user Then
                    ' refresh their login timestamp
                    obj.login_time = Date.Now
                    Exit Sub
                End If
            Next
        End SyncLock


        ' add the user
        obj = New session_entry
        obj.user = user
        obj.login_time = Date.Now

        Try
            SyncLock (gSessions.SyncRoot)
                ' The lock is released between the scan and the add, so another thread may insert
                ' the same user in between. The ContainsKey check keeps that first entry and skips
                ' this add.
                If (Not gSessions.ContainsKey(user)) Then
                    gSessions.Add(user, obj)
                End If
            End SyncLock
        Catch ex As Exception
            'ignore the duplicate key exception and just fall back to our existing session
        End Try

    End Sub

    ''' <summary>
    ''' Removes the session for user and clears glastiplogin. An unknown user leaves both unchanged.
    ''' </summary>
    Friend Sub LogoutUser(ByVal user As String)
        Dim obj As session_entry
        Dim de As DictionaryEntry

        SyncLock (gSessions.SyncRoot)
            For Each de In gSessions
                obj = CType(de.Value, session_entry)
                If obj.user = user Then
                    ' Exit Sub right after Remove matters: continuing the For Each over the
                    ' modified collection would throw on the next step.
                    gSessions.Remove(user)
                    glastiplogin = ""

                    Exit Sub
                End If
            Next
        End SyncLock

    End Sub
    ''' <summary>
    ''' Completes one plain accept, assigns the client a rotating index and starts the first read
    ''' into state.buffer.
    ''' </summary>
    Private Shared Sub AcceptCallback(ByVal ar As IAsyncResult)
        ' Get the listener socket that handles the client request.    
        Dim listener As Sockets.Socket = CType(ar.AsyncState, Sockets.Socket)
        Dim handler As Sockets.Socket
        Try
            handler = listener.EndAccept(ar)
        Catch e As Exception
            WriteMon("Error", "AcceptCallback: " & e.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            ' allDone is still set on failure, so ListenThread does not wait forever and posts the
            ' next accept.
            allDone.Set()
            Exit Sub
        End Try
        ' Create the state object.    
        Dim state As StateObject = New StateObject
        state.workSocket = handler
        ' index cycles through 0 to 399. For example, when intMax is 399 the client gets 399 and
        ' intMax resets to 0 for the next one. The index tags debug output in WriteServerData.
        state.index = intMax
        intMax += 1
        If intMax = 400 Then intMax = 0

        Try
            If state.workSocket.Connected Then
                ' 8192 bytes is the fixed read size, so state.buffer must hold at least that many
                ' bytes.
                handler.BeginReceive(state.buffer, 0, 8192, System.Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
            End If

        Catch EX As Exception
            WriteMon("Warning", "Webserver accept callback: " & EX.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        ' Set only after the read has been started, so the next accept begins once this client is
        ' set up.
        allDone.Set()
    End Sub


    ''' <summary>
    ''' Completes one TLS accept. It wraps the client's network stream in an SslStream, runs the
    ''' handshake, then starts the first read into state.buffer.
    ''' </summary>
    Private Shared Sub AcceptCallbackSSL(ByVal ar As IAsyncResult)
        Dim state As StateObject = CType(ar.AsyncState, StateObject)
        Dim handler As System.Net.Sockets.TcpClient
        Try
            handler = _ListenerSSL.EndAcceptTcpClient(ar)
        Catch e As Exception
            WriteMon("Error", "AcceptCallback: " & e.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            allDoneSSL.Set()
            Exit Sub
        End Try

        ' Both the TcpClient and its Socket are kept. Send and ReadCallbackSSL check Connected on
        ' the client, while workSocket holds the socket.
        state._tcpclientssl = handler
        state.workSocket = handler.Client
        state.index = intMax
        ' The False argument means that closing the SslStream also closes the inner network
        ' stream.
        state._SSLStream = New System.Net.Security.SslStream(handler.GetStream, False)
        intMax += 1
        If intMax = 400 Then intMax = 0

        ' The next SSL accept starts now, so a client that never completes its handshake does not
        ' hold up the others.
        allDoneSSL.Set()

        Try
            ' This TLS 1.2 handshake runs synchronously inside the accept callback. No client
            ' certificate is requested and revocation is not checked.
            state._SSLStream.AuthenticateAsServer(serverCertificate, False, SslProtocols.Tls12, False)

        Catch ex As Exception
            WriteMon("Error", "Authenticating SSL stream: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            If (ex.InnerException IsNot Nothing) Then
                WriteMon("Error", "Authenticating SSL stream inner exception: " & ex.InnerException.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End If
            ' On handshake failure both the SslStream and the TcpClient are closed and no read is
            ' started, which ends this connection.
            state._SSLStream.Close()
            handler.Close()

            Exit Sub
        End Try


        Try
            If state._tcpclientssl.Connected Then
                ' TLS reads use the full buffer length, unlike the fixed 8192 of the plain path.
                state._SSLStream.BeginRead(state.buffer, 0, state.buffer.Length, New AsyncCallback(AddressOf ReadCallbackSSL), state)
            End If

        Catch ex As Exception
            WriteMon("Warning", "Webserver accept callback: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Handles one completed TLS read. It passes the text to ServerRead and posts the next read, or
    ''' closes the connection when the peer has ended the stream.
    ''' </summary>
    Private Shared Sub ReadCallbackSSL(ByVal ar As IAsyncResult)
        Dim content As String = String.Empty

        ' Retrieve the state object and the handler socket    
        ' from the asynchronous state object.    
        Dim state As StateObject = Nothing
        Dim handler As System.Net.Sockets.TcpClient = Nothing
        Try
            state = CType(ar.AsyncState, StateObject)
            handler = state._tcpclientssl
        Catch e As Exception
            WriteMon("Error", "In ReadCallback:" & e.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Try
            ' A missing or disconnected client ends the read chain silently, and no further
            ' BeginRead is posted for it.
            If handler Is Nothing Then Exit Sub
            If handler.Connected = False Then Exit Sub
        Catch
            Exit Sub
        End Try

        ' Read data from the client socket.   
        Try
            Dim bytesRead As Integer = state._SSLStream.EndRead(ar)
            If bytesRead > 0 Then
                ' A read of a single byte is kept at buffer(0), and the next read continues at
                ' offset 1. This way ServerRead receives that byte together with the rest of the
                ' data. _BytesBuffered is added to the count once, so the byte is included, and
                ' then cleared.
                If bytesRead = 1 Then
                    ' For example, a 1-byte read stores that byte at buffer(0) and sets
                    ' _BytesBuffered to 1. If the next read then returns 500 bytes at offset 1,
                    ' content is built from 501 bytes and bytesRead becomes 501.
                    state._BytesBuffered = 1
                    state._SSLStream.BeginRead(state.buffer, 1, state.buffer.Length - 1, New AsyncCallback(AddressOf ReadCallbackSSL), state)
                Else
                    ' There  might be more data, so store the data received so far.    
                    content = ByteArrayToString(state.buffer, bytesRead + state._BytesBuffered)
                    state.bytesRead = bytesRead + state._BytesBuffered
                    state._BytesBuffered = 0
                    ' With the DEBUG_SERVER bit set in gDebug, the raw bytes are copied and passed
                    ' to WriteServerData under this connection's index.
                    If ((gDebug And DEBUG_SERVER) <> 0) Then
                        Try
                            Dim b() As Byte = New Byte(bytesRead) {} ''  debug purposes only - see all the server data
                            Array.Copy(state.buffer, b, bytesRead)
                            WriteServerData(state.index, b)
                        Catch

                        End Try
                    End If

                    Try
                        ' Errors from request handling are swallowed so that the read chain for
                        ' this connection continues.
                        gWebServer.ServerRead(content, state)
                    Catch

                    End Try


                    ' Check for more data.    
                    Try
                        If state._tcpclientssl.Connected Then
                            ' Once the state is flagged IsWebSocketTerminal, no further read is
                            ' posted from here and this read chain stops.
                            If state.IsWebSocketTerminal Then Exit Sub
                            state._SSLStream.BeginRead(state.buffer, 0, state.buffer.Length, New AsyncCallback(AddressOf ReadCallbackSSL), state)
                        End If

                    Catch
                    End Try

                End If
            Else
                ' A zero-byte read means the peer closed its side, so the stream and the client
                ' are closed.
                state._SSLStream.Close()
                state._tcpclientssl.Close()

            End If
        Catch ex As Exception
            Console.WriteLine("Webserver read (socket): " & ex.ToString)
            fDEBUG_SERVER("Web Server ex0 Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Plain-socket counterpart of ReadCallbackSSL. Each chunk is decoded as UTF-8 on its own and
    ''' passed to ServerRead, and the next receive goes into the same buffer from offset 0.
    ''' </summary>
    Private Shared Sub ReadCallback(ByVal ar As IAsyncResult)
        Dim content As String = String.Empty

        ' Retrieve the state object and the handler socket    
        ' from the asynchronous state object.    
        Dim state As StateObject = Nothing
        Dim handler As Sockets.Socket = Nothing
        Try
            state = CType(ar.AsyncState, StateObject)
            handler = state.workSocket
        Catch e As Exception
            WriteMon("Error", "In ReadCallback:" & e.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Try
            If handler Is Nothing Then Exit Sub
            If handler.Connected = False Then Exit Sub
        Catch
            Exit Sub
        End Try

        ' Read data from the client socket.   
        Try
            Dim bytesRead As Integer = handler.EndReceive(ar)
            If bytesRead > 0 Then
                ' There  might be more data, so store the data received so far.    
                content = System.Text.Encoding.UTF8.GetString(state.buffer, 0, bytesRead)
                state.bytesRead = bytesRead
                If ((gDebug And DEBUG_SERVER) <> 0) Then
                    Try
                        Dim b() As Byte = New Byte(bytesRead) {} ''  debug purposes only - see all the server data
                        Array.Copy(state.buffer, b, bytesRead)
                        WriteServerData(state.index, b)
                    Catch

                    End Try
                End If

                Try
                    gWebServer.ServerRead(content, state)
                Catch

                End Try


                ' Check for more data.    
                Try
                    If state.workSocket.Connected Then
                        If state.IsWebSocketTerminal Then Exit Sub
                        handler.BeginReceive(state.buffer, 0, 8192, System.Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
                    End If

                Catch

                End Try

            Else
                ' Zero bytes means the client closed the connection, so both directions are shut
                ' down before the socket is closed.
                state.workSocket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                state.workSocket.Close()

            End If
        Catch ex As System.Net.Sockets.SocketException When ex.ErrorCode = 10054
            ' 10054 is the Winsock connection-reset code, raised when the client drops the
            ' connection abruptly. It is logged under its own label, apart from other socket
            ' errors.
            fDEBUG_SERVER("Web Server ex0 Exception: " & ex.Message)
        Catch ex As System.Net.Sockets.SocketException
            fDEBUG_SERVER("Web Server ex1 Exception: " & ex.Message)
        Catch ex As Exception
            fDEBUG_SERVER("Web Server ex2 Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends length bytes of byteData to the client, choosing the route from the state: the myhs
    ''' relay when MYHSClientID is set, the SslStream when _IsSSL is set, otherwise the raw socket.
    ''' </summary>
    Friend Shared Sub Send(ByRef state As StateObject, ByRef byteData As Byte(), ByVal length As Integer)

        Try
            ' Under Option Strict Off, MYHSClientID is tested as a Boolean, so the relay is chosen
            ' whenever the ID converts to True.
            If state.MYHSClientID Then
                Dim byteDatatrimmed As Byte() = byteData
                ' Only the relay path trims, because it takes an array rather than a count. For
                ' example, a 100-byte buffer with length 60 is first copied into a new 60-byte
                ' array.
                If length <> byteData.Length Then ' then need to trim to length

                    ReDim byteDatatrimmed(length - 1)
                    Array.Copy(byteData, byteDatatrimmed, length)
                End If

                myhs.SendToMYHSFromWebServer(state.MYHSClientID, byteDatatrimmed)

                ' disconnect counts the sends that remain. Each send decrements it, and the
                ' connection is closed once it goes below zero, so a value of 0 closes after the
                ' next send and 2 after the third.
                state.disconnect -= 1
                If (state.disconnect < 0) Then
                    myhs.DisconnectFromWebServer(state.MYHSClientID)
                End If

            ElseIf state._IsSSL = True Then
                If state._tcpclientssl.Connected = True Then
                    state._SSLStream.Write(byteData, 0, length)
                End If

                state.disconnect -= 1
                If (state.disconnect < 0) Then
                    ' Flush comes before Close so that buffered TLS output reaches the client.
                    state._SSLStream.Flush()
                    state._SSLStream.Close()
                    state._tcpclientssl.Close()
                End If
            Else
                If state.workSocket.Connected Then
                    Dim numSent As Integer = 0
                    ' Socket.Send may accept fewer bytes than requested, so the loop sends again
                    ' from the offset reached until all length bytes are out.
                    Do
                        numSent += state.workSocket.Send(byteData, numSent, length - numSent, System.Net.Sockets.SocketFlags.None)
                    Loop Until numSent >= length

                    state.disconnect -= 1
                    If (state.disconnect < 0) Then
                        state.workSocket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                        state.workSocket.Close()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' String overload: encodes data with WebEncoding and sends the whole byte array through the
    ''' same three routes as the byte overload.
    ''' </summary>
    Friend Shared Sub Send(ByRef state As StateObject, ByRef data As String)
        Dim byteData As Byte(), i As Integer

        Try
            byteData = WebEncoding.GetBytes(data)

            i = byteData.Length


            If state.MYHSClientID Then
                myhs.SendToMYHSFromWebServer(state.MYHSClientID, byteData)

                state.disconnect -= 1
                If (state.disconnect < 0) Then
                    myhs.DisconnectFromWebServer(state.MYHSClientID)
                End If


            ElseIf state._IsSSL = True Then
                If state._tcpclientssl.Connected = True Then
                    state._SSLStream.Write(byteData, 0, i)
                End If

                state.disconnect -= 1
                If (state.disconnect < 0) Then

                    state._SSLStream.Flush()
                    state._SSLStream.Close()
                    state._tcpclientssl.Close()
                End If

            Else
                If state.workSocket.Connected Then
                    Dim numSent As Integer = 0
                    Do
                        numSent += state.workSocket.Send(byteData, numSent, i - numSent, System.Net.Sockets.SocketFlags.None)
                    Loop Until numSent >= i

                    state.disconnect -= 1
                    If (state.disconnect < 0) Then
                        state.workSocket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                        state.workSocket.Close()
                    End If
                Else
                    ' On the raw-socket path, a closed connection is only reported when
                    ' DEBUG_SERVER is on, and the disconnect counter is left unchanged.
                    If ((gDebug And DEBUG_SERVER) = DEBUG_SERVER) Then
                        fDEBUG_SERVER("In web server Send-2, cannot send - connection is CLOSED")
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Class RegLinks
        Public wpdObj As WebPageDesc
    End Class
End Class
End Namespace
