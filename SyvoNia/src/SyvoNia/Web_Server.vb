' The class tracks client IP addresses for temporary and permanent blocking, starts and restarts
' the HTTP and optional SSL listener threads, and answers UPnP discovery. Add_Check_IP finds or
' creates an IPAddressTrack record in the temporary or permanent hashtable. When a record raises
' Blocked, IPAddress_Blocked queues it on IPBlock_Timer and makes sure the background timer thread
' is running; that thread drops the record from the timer list and the temporary table once the
' configured number of minutes has passed. StartHTTPServer resolves the host's IPv4 address and
' adapter subnet, then launches the listener threads and, when enabled, the UPnP thread. The UPnP
' thread binds multicast sockets on port 1900, answers M-SEARCH datagrams through a chain of
' asynchronous receives, and serves a device description over TCP on DESC_PORT.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Net.Mime.MediaTypeNames
Imports System.Web
Imports System.Web.UI
Imports System.Xml.Serialization
Imports Scheduler
Imports System.Management
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI

Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Partial Friend Class Web_Server

    ''' <summary>
    ''' UPnP code also uses it: UDPThreadProc decodes incoming datagrams with it, encodes its
    ''' replies with it, and puts its WebName into the reply's charset header.
    ''' </summary>
    Public Shared WebEncoding As System.Text.Encoding = System.Text.Encoding.UTF8 ' defines encoding to use
    ' when sending HTML content back to the client
    Private tempfilenumber As Integer = 1
    Private gForceLoginPrompt As Boolean
    ''' <summary>
    ''' Keyed by the address string from IPAddress.ToString, holding IPAddressTrack records.
    ''' Add_Check_IP inserts under SyncRoot and the timer thread removes under SyncRoot.
    ''' </summary>
    Public IPBlock_Temp As Hashtable = New Hashtable()
    ''' <summary>
    ''' Uses the same string keys. Add_Check_IP looks here only when the temporary table has no
    ''' entry for the address.
    ''' </summary>
    Public IPBlock_Perm As Hashtable = New Hashtable()
    ''' <summary>
    ''' Records whose block period is being timed. The list object itself is the lock for Add, Item
    ''' and RemoveAt.
    ''' </summary>
    Private IPBlock_Timer As New List(Of IPAddressTrack)
    ''' <summary>
    ''' IPBlock_Thread_Start replaces it whenever it is Nothing or no longer alive.
    ''' </summary>
    Public IPBlock_Thread As Thread
    ''' <summary>
    ''' Setting this True makes the timer loop end when it next checks its outer condition.
    ''' </summary>
    Public IPBlock_Thread_Shutdown As Boolean = False


    ''' <summary>
    ''' Handles a record's Blocked event, which Add_Check_IP wires up. A timer is started only for a
    ''' record found in the temporary table, so an address held only in the permanent table is
    ''' logged but never queued for release.
    ''' </summary>
    Friend Sub IPAddress_Blocked(ByRef Sender As IPAddressTrack)
        If Sender Is Nothing Then Exit Sub
        ' With blocking disabled, nothing is logged or queued.
        If Not IPBlock_Enabled Then Exit Sub
        ' retrieve times for the IP address and start the timer
        WriteMon("Web Server", "IP Address " & Sender.IPAddress & " has been blocked from further access to the system.", "", 0, "HomeSeer", 0, True, 0, 0)
        Dim ipaddress As String = ""
        Dim blockrecord As IPAddressTrack = Nothing
        ipaddress = Sender.IPAddress
        If IPBlock_Temp.ContainsKey(ipaddress) Then
            ' had todo For this one, as Get_HashTable_Item will consume an exception!
            Try
                ' Hashtable.Item returns Object, and Option Strict Off allows the implicit cast. A
                ' value of another type throws and is treated as no record.
                blockrecord = IPBlock_Temp.Item(ipaddress)
            Catch ex As Exception
                blockrecord = Nothing
            End Try

            If Not (blockrecord Is Nothing) Then
                ' found a block record, start the timer for it
                SyncLock IPBlock_Timer
                    IPBlock_Timer.Add(blockrecord)
                End SyncLock

                ' Start the thread if we need to
                If IPBlock_Thread Is Nothing Then
                    ' Starts the thread on the first block, and starts a new one if an earlier
                    ' thread ended, for example after its loop caught an exception.
                    Call IPBlock_Thread_Start()
                ElseIf Not (IPBlock_Thread.IsAlive) Then
                    Call IPBlock_Thread_Start()
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Makes a background thread, so it does not keep the process alive at exit. Start failures are
    ''' logged and not rethrown, so the caller carries on.
    ''' </summary>
    Private Sub IPBlock_Thread_Start()

        Try
            If Not (IPBlock_Enabled) Then Exit Sub
            IPBlock_Thread = New Thread(AddressOf IPBlock_Thread_Proc)
            IPBlock_Thread.Name = "(System)_" & ThreadDate() & "_IP-Block-Timer"
            IPBlock_Thread.IsBackground = True
            IPBlock_Thread.Start()
        Catch ex As Exception
            WriteMon("Error", "Starting IP Block Timer Thread, exception is: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Polls the timer list. On its first pass over a record it creates and starts a Stopwatch. On
    ''' later passes it compares the elapsed time with IPBlock_BlockTimeMinutes; with a setting of
    ''' 5, a stopwatch at 5 minutes 1 second exceeds TimeSpan(0, 5, 0), and the record is reset and
    ''' removed.
    ''' </summary>
    Private Sub IPBlock_Thread_Proc()

        Dim blockrecord As IPAddressTrack
        Dim i As Integer

        Try
            ' A thread's name can be set only once, so each attempt is wrapped. This check and the
            ' next one name the thread if it was started without going through
            ' IPBlock_Thread_Start.
            If Thread.CurrentThread.Name Is Nothing Then
                Try
                    Thread.CurrentThread.Name = "(System)_" & ThreadDate() & "_IP-Block-Timer"
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try


        Try
            If Thread.CurrentThread.Name.Trim = "" Then
                Try
                    Thread.CurrentThread.Name = "(System)_" & ThreadDate() & "_IP-Block-Timer"
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

        Try
            While Not IPBlock_Thread_Shutdown

                ' With nothing queued, the loop idles in 50 ms steps.
                If IPBlock_Timer.Count = 0 Then
                    Application.DoEvents()
                    Thread.Sleep(50)
                Else

                    ' Starts at -1 and is incremented before use, so Continue While still moves on
                    ' to the next index.
                    i = -1

                    ' Count is read again on every pass, so a removal shrinks the bound for the
                    ' rest of the scan.
                    While i < IPBlock_Timer.Count - 1

                        i += 1

                        ' setup the stopwatch if needed
                        SyncLock IPBlock_Timer
                            blockrecord = IPBlock_Timer.Item(i)
                        End SyncLock
                        If Not blockrecord Is Nothing Then
                            ' The first sighting only starts the clock. Continue While skips the
                            ' per-record sleep below.
                            If blockrecord.Block_Time Is Nothing Then
                                blockrecord.Block_Time = New Stopwatch
                                blockrecord.Block_Time.Start()
                                Continue While
                            Else
                                ' is it running?
                                If blockrecord.Block_Time.IsRunning Then
                                    ' Yes, check the time
                                    If blockrecord.Block_Time.Elapsed > New TimeSpan(0, IPBlock_BlockTimeMinutes, 0) Then
                                        ' unblock it
                                        blockrecord.Reset()
                                        Try
                                            SyncLock IPBlock_Temp.SyncRoot
                                                ' Removing the entry means the next Add_Check_IP for
                                                ' this address builds a fresh record.
                                                IPBlock_Temp.Remove(blockrecord.IPAddress)
                                            End SyncLock
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            SyncLock IPBlock_Timer
                                                ' Removes by position, using the same index that was
                                                ' read earlier in this pass.
                                                IPBlock_Timer.RemoveAt(i)
                                            End SyncLock
                                        Catch ex As Exception
                                        End Try


                                        Application.DoEvents()

                                        blockrecord = Nothing
                                    End If
                                End If
                            End If
                        End If

                        Application.DoEvents()
                        ' Waits 10 ms per record, so one scan of 20 queued records takes at least
                        ' about 200 ms.
                        Thread.Sleep(10)

                    End While

                End If


            End While
        Catch ex2 As ThreadAbortException
        Catch ex As Exception
            ' A thread abort ends the loop silently. Any other exception is logged and ends the
            ' thread; IPAddress_Blocked starts a new one on the next block.
            WriteMon("Error", "Exception in IP Address Block timing thread: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try


    End Sub

    ''' <summary>
    ''' Handles a record's UnBlocked event and only logs it. Removing the address from the tables is
    ''' left to the timer thread.
    ''' </summary>
    Friend Sub IPAddress_Allowed(ByRef sender As IPAddressTrack)

        If sender Is Nothing Then Exit Sub

        WriteMon("Web Server", "IP Address " & sender.IPAddress & " has been re-enabled for access to the system.", "", 0, "HomeSeer", 0, True, 0, 0)


    End Sub

    ''' <summary>
    ''' Returns the record from the temporary table first, then from the permanent table, setting
    ''' IPBlock_Type to match where it was found. Otherwise it creates a temporary record with both
    ''' event handlers attached. A Nothing address returns Nothing.
    ''' </summary>
    Private Function Add_Check_IP(ByVal IPAdd As System.Net.IPAddress) As IPAddressTrack
        If IPAdd Is Nothing Then Return Nothing
        Dim ipaddress As String = "" ' IP address string index to the hashtables
        Dim blockrecord As IPAddressTrack = Nothing ' temp var for our block record


        ' IPAddressTrack is built from this same string below, so the timer thread's removal by
        ' blockrecord.IPAddress hits the same key.
        ipaddress = IPAdd.ToString

        ' Check the Temp block table
        If IPBlock_Temp.ContainsKey(ipaddress) Then
            ' had todo for this one as the Get_HashTable_Item function will consume exceptions
            Try
                blockrecord = IPBlock_Temp.Item(ipaddress)
            Catch ex As Exception
                blockrecord = Nothing
            End Try

            If Not (blockrecord Is Nothing) Then blockrecord.IPBlock_Type = IPAddressTrack.BType.Temporary

        End If

        ' An address is checked against the permanent table only when the temporary table has
        ' nothing, so a temporary entry takes precedence.
        If blockrecord Is Nothing Then
            If IPBlock_Perm.ContainsKey(ipaddress) Then
                ' had todo for this one as the Get_HashTable_Item function will consume exceptions
                Try
                    blockrecord = IPBlock_Perm.Item(ipaddress)
                Catch ex As Exception
                    blockrecord = Nothing
                End Try

                If Not (blockrecord Is Nothing) Then blockrecord.IPBlock_Type = IPAddressTrack.BType.Permanent
            End If
        End If


        If blockrecord Is Nothing Then
            blockrecord = New IPAddressTrack(ipaddress)
            blockrecord.IPBlock_Type = IPAddressTrack.BType.Temporary
            AddHandler blockrecord.Blocked, AddressOf IPAddress_Blocked
            AddHandler blockrecord.UnBlocked, AddressOf IPAddress_Allowed
            Try
                ' Lookup and insert happen under one lock. If the key already exists, the caller
                ' gets the record stored in the table.
                SyncLock IPBlock_Temp.SyncRoot
                    ' Another thread may have inserted the address since the first check. In that
                    ' case the record built here is dropped along with its handlers, and the
                    ' stored record is returned with its type left as it was.
                    If IPBlock_Temp.ContainsKey(ipaddress) Then
                        blockrecord = IPBlock_Temp.Item(ipaddress)
                    Else
                        IPBlock_Temp.Add(ipaddress, blockrecord)
                    End If
                End SyncLock
            Catch ex As Exception
            End Try
        End If

        Return blockrecord

    End Function

    ''' <summary>
    ''' The stop and start run on their own thread, so the caller does not wait through the 3-second
    ''' delay. The thread is not marked as a background thread, so it runs to completion.
    ''' </summary>
    Friend Sub Server_Restart()
        Dim restartThread As New Thread(AddressOf server_restart_proc)
        restartThread.Name = "(System)_" & ThreadDate() & "_HTTP Server Restart"
        restartThread.Start()
    End Sub

    Friend Sub server_restart_proc()
        ' Pauses 3000 ms before the listeners are stopped.
        Thread.Sleep(3000)
        StopHTTPServer()
        StartHTTPServer()
    End Sub

    Public Sub StartHTTPServer()
        Dim wmi As New clsWMI()
        intMax = 0
        ' Pair(0) {} creates a one-element array, indexed at 0.
        gCookiePairs = New HomeSeerAPI.Pair(0) {}
        gThisHostName = ""
        gThisHostName = Dns.GetHostName()
        ' This lookup sits outside the Try, so a failure here goes back to the caller instead of
        ' being logged.
        Dim hostEntry As IPHostEntry = Dns.GetHostEntry(gThisHostName)
        Try
            ' Takes the host's IPv4 address, which is later matched against the adapter address
            ' lists and used in UPnP URLs.
            gHostIP = GetIPv4_6(hostEntry, AddressFamily.InterNetwork).ToString()
            gAdapterInfo = wmi.GetAdaptersInfo()
            gHostAdapterIndex = -1
            ' Exit For leaves only the inner loop, so the outer loop keeps going and the last
            ' adapter listing the address sets gHostAdapterIndex.
            For adapterIndex As Integer = 0 To gAdapterInfo.Count - 1
                For addrIndex As Integer = 0 To gAdapterInfo.IPAddresses(adapterIndex).Length - 1
                    If gHostIP = gAdapterInfo.IPAddresses(adapterIndex)(addrIndex) Then
                        gHostAdapterIndex = adapterIndex
                        Exit For
                    End If
                Next
            Next
            If gHostAdapterIndex >= 0 Then
                ' Reads only the matched adapter's first subnet mask. An empty mask logs the
                ' address with empty parentheses.
                If Len(gAdapterInfo.SubnetMasks(gHostAdapterIndex)(0)) > 0 Then
                    gHostSubnetMask = CStr(gAdapterInfo.SubnetMasks(gHostAdapterIndex)(0))
                    WriteMon("Web Server", "Local IP address (subnet) is: " & gHostIP & " (" & gAdapterInfo.SubnetMasks(gHostAdapterIndex)(0).ToString() & ")", "", 0, "HomeSeer", 0, True, 0, 0)
                Else
                    WriteMon("Web Server", "Local IP address is: " & gHostIP & "()", "", 0, "HomeSeer", 0, True, 0, 0)
                End If
            Else
                WriteMon("Web Server", "Local IP address is: " & gHostIP, "", 0, "HomeSeer", 0, True, 0, 0)
            End If
            ' Defaults to "(No Binding)" when the setting is missing; the value is trimmed.
            gServerAddressBind = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gServerAddressBind", "(No Binding)").Trim()
            HTTPServerThread = New Thread(AddressOf ListenThread)
            HTTPServerThread.Name = "(System)_" & ThreadDate() & "_Server Listener"
            HTTPServerThread.Priority = ThreadPriority.AboveNormal
            HTTPServerThread.IsBackground = True
            HTTPServerThread.Start()
            If gWebSvrSSLEnabled Then
                HTTPServerSSLThread = New Thread(AddressOf ListenThreadSSL)
                HTTPServerSSLThread.Name = "(System)_" & ThreadDate() & "_SSL Server Listener"
                HTTPServerSSLThread.Priority = ThreadPriority.AboveNormal
                HTTPServerSSLThread.IsBackground = True
                HTTPServerSSLThread.Start()
            End If
            If Scheduler.Global_Lists.UserList.Count = 0 Then
                WriteMon("Warning", "No users are defined for web access, anyone has guest access to system!", "", 0, "HomeSeer", 0, True, 0, 0)
            End If
            ' Set only after every step above succeeds. An exception leaves the flag unchanged.
            gHTTPServerRunning = True
        Catch ex As Exception
            WriteMon("Error", "Error starting web server: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        ' Sits outside the start Try, so UPnP is started even if the HTTP listeners failed to
        ' start.
        If gUPNPDiscoverEnabled Then
            Try
                ' Tears down the previous run's sockets and thread to free port 1900 and
                ' DESC_PORT. A new UdpClient is created because a closed one cannot be bound
                ' again.
                If UPNPThread IsNot Nothing Then
                    If ListenerTCP IsNot Nothing Then ListenerTCP.Stop()
                    If server IsNot Nothing Then server.Close()
                    udc.Close()
                    UPNPThread.Abort()
                    udc = Nothing
                    udc = New UdpClient()
                    UPNPThread = Nothing
                End If
                UPNPThread = New Thread(AddressOf UPNPThreadProc)
                UPNPThread.Name = "(System)_" & ThreadDate() & "_UPNP Announcements"
                UPNPThread.IsBackground = True
                UPNPThread.Start()
                WriteMon("Web Server", "UPNP Discovery started", "", 0, "HomeSeer", 0, True, 0, 0)
            Catch ex As Exception
                WriteMon("Error", "Error starting UPnP: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Callback for server.BeginReceive. EndReceive fills remoteEP with the sender's endpoint, and
    ''' a reply is sent only for M-SEARCH datagrams. Receiving is re-armed after every datagram,
    ''' even when handling throws, unless UPnP has been disabled.
    ''' </summary>
    Private Sub UDPThreadProc(ByVal res As IAsyncResult)
        If Not gUPNPDiscoverEnabled Then Exit Sub
        Try
            Dim remoteEP As New IPEndPoint(IPAddress.Any, 1900)
            Dim received As Byte() = server.EndReceive(res, remoteEP)
            If WebEncoding.GetString(received, 0, received.Length).ToUpper().Contains("M-SEARCH") Then
                Dim response As String = "HTTP/1.1 200 OK" & vbCrLf
                response &= "CACHE-CONTROL:max-age=1800" & vbCrLf
                response &= "Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf
                response &= "EXT:" & vbCrLf
                ' Points searchers to the description that HandleUPNPDescription serves on
                ' DESC_PORT.
                response &= "LOCATION:http://" & gHostIP & ":" & DESC_PORT.ToString() & "/desc.xml" & vbCrLf
                response &= "SERVER:HomeSeer/1.0 UPnP/1.0 Basic/1.0" & vbCrLf
                response &= "ST:upnp:rootdevice" & vbCrLf
                ' Uses the MAC address that UPNPThreadProc picked for the host adapter.
                response &= "USN:uuid:" & OurMacAddr.ToLower() & "::upnp:rootdevice" & vbCrLf
                response &= vbCrLf
                Dim sendBytes As Byte() = WebEncoding.GetBytes(response)
                ' Random.Next excludes its upper bound, so the delay is 50 to 199 ms, which
                ' spreads out replies to searchers.
                Thread.Sleep(rnd.Next(50, 200))
                server.Send(sendBytes, sendBytes.Length, remoteEP)
            End If
        Catch ex As Exception
        End Try
        Try
            server.BeginReceive(New AsyncCallback(AddressOf UDPThreadProc), Nothing)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Retries setup every 30 seconds until the MAC lookup, socket binds, multicast join and TCP
    ''' listen all succeed. It then starts the async receive chain and polls every 100 ms for
    ''' description requests, running a probe once more than 15 seconds have passed.
    ''' </summary>
    Private Sub UPNPThreadProc()
        Dim adapters As New AdapterInfo()
        Dim wmi As New clsWMI()
        Dim lastProbe As Date
        If Not gUPNPDiscoverEnabled Then Exit Sub
        Do
            Try
                adapters = wmi.GetAdaptersInfo()
                For adapterIndex As Integer = 0 To adapters.Count - 1
                    ' Compares only each adapter's first address with gHostIP when choosing the
                    ' MAC address.
                    If gHostIP = adapters.IPAddresses(adapterIndex)(0).Trim() Then
                        OurMacAddr = adapters.MACAddress(adapterIndex)
                        Exit For
                    End If
                Next
                m_GroupAddress = IPAddress.Parse("239.255.255.250")
                m_RemoteEP = New IPEndPoint(m_GroupAddress, 1900)
                ' ReuseAddress lets udc and server both bind port 1900 alongside other SSDP
                ' listeners on the machine.
                udc.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
                udc.Client.Bind(New IPEndPoint(IPAddress.Any, 1900))
                server = New UdpClient()
                server.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
                server.Client.Bind(New IPEndPoint(IPAddress.Any, 1900))
                server.JoinMulticastGroup(multicastIpAddress, 1)
                ' A TTL of 1 keeps multicast traffic on the local subnet.
                server.Ttl = 1
                ListenerTCP = New TcpListener(DESC_PORT)
                ListenerTCP.Start()
            Catch ex As Exception
                WriteMon("Warning", "UPNP Discovery is not running, most likely your PC does not have a valid IP address, will try to enable later: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                WriteMon("Warning", "If this system is not on a network, disable UPNP in Setup. If HS2 is also running, disable UPNP on that system.", "", 0, "HomeSeer", 0, True, 0, 0)
                ' Closes and recreates the sockets so the next attempt can bind again.
                If server IsNot Nothing Then server.Close()
                udc.Close()
                udc = New UdpClient()
                Thread.Sleep(30000)
                Continue Do
            End Try
            ' Reached only after setup succeeds, and leaves the retry loop.
            Exit Do
        Loop
        Try
            ' Created once and used for the reply delay in UDPThreadProc.
            rnd = New Random()
        Catch ex As Exception
            Thread.Sleep(10)
            rnd = New Random()
        End Try
        server.BeginReceive(New AsyncCallback(AddressOf UDPThreadProc), Nothing)
        Do Until gInShutDown
            Thread.Sleep(100)
            Try
                HandleUPNPDescription()
                ' lastProbe starts at the default Date, so the first check is true right away.
                If DateDiff(DateInterval.Second, lastProbe, Now) > 15 Then
                    HandleUPNPProbe()
                    lastProbe = Now
                End If
            Catch ex As Exception
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Pending makes the check non-blocking. After the first read, further reads happen only while
    ''' bytes are already available. A reply is sent only when the request mentions desc.xml, and
    ''' the client is always closed in Finally.
    ''' </summary>
    Private Sub HandleUPNPDescription()
        Try
            If ListenerTCP.Pending() Then
                Dim client As TcpClient = Nothing
                Try
                    client = ListenerTCP.AcceptTcpClient()
                    client.ReceiveTimeout = 5000
                    Dim stream As NetworkStream = client.GetStream()
                    ' The array bound is UPNP_BUF_SIZE, so the buffer holds 1025 bytes.
                    Dim buffer As Byte() = New Byte(UPNP_BUF_SIZE) {}
                    Dim bytesRead As Integer
                    Dim request As String = ""
                    bytesRead = stream.Read(buffer, 0, Convert.ToInt32(buffer.Length))
                    While bytesRead <> 0
                        ' data is a shared field, so its value stays visible after this method
                        ' returns.
                        data = Encoding.ASCII.GetString(buffer, 0, bytesRead)
                        request &= data
                        If client.Available > 0 Then
                            bytesRead = stream.Read(buffer, 0, buffer.Length)
                        Else
                            bytesRead = 0
                        End If
                    End While
                    If request.ToLower().Contains("desc.xml") Then
                        Dim body As String = "<?xml version=""1.0""?> " & vbCrLf
                        body &= "<root xmlns=""urn:schemas-upnp-org:device-1-0"">" & vbCrLf
                        body &= "<specVersion>" & vbCrLf
                        body &= "<major>1</major>" & vbCrLf
                        body &= "<minor>0</minor>" & vbCrLf
                        body &= "</specVersion>" & vbCrLf
                        body &= "<device>" & vbCrLf
                        body &= "<deviceType>urn:schemas-upnp-org:device:HomeSeer:1</deviceType>" & vbCrLf
                        body &= "<friendlyName>HomeSeerHS3(" & gThisHostName & ")</friendlyName>" & vbCrLf
                        body &= "<manufacturer>Sample Automation Inc</manufacturer>" & vbCrLf
                        body &= "<manufacturerURL>http://www.vendor.example</manufacturerURL>" & vbCrLf
                        body &= "<modelName>" & clsRegister.GetHSEditionString() & "</modelName>" & vbCrLf
                        body &= "<modelDescription>HomeSeer HS3 Home Automation System</modelDescription> " & vbCrLf
                        body &= "<modelNumber>(null)</modelNumber>" & vbCrLf
                        body &= "<UDN>uuid:" & OurMacAddr.ToLower() & "</UDN>" & vbCrLf
                        body &= "<serviceList>" & vbCrLf
                        body &= "<service>" & vbCrLf
                        body &= "<serviceType>(null)</serviceType>" & vbCrLf
                        body &= "<controlURL>(null)</controlURL>" & vbCrLf
                        body &= "<eventSubURL>(null)</eventSubURL>" & vbCrLf
                        body &= "<serviceId>(null)</serviceId>" & vbCrLf
                        body &= "<SCPDURL>(null)</SCPDURL>" & vbCrLf
                        body &= "</service>" & vbCrLf
                        body &= "</serviceList>" & vbCrLf
                        ' The presentation URL uses the main web server port, not DESC_PORT.
                        body &= "<presentationURL>http://" & gHostIP & ":" & gWebSvrPort.ToString() & "/devices.html</presentationURL>" & vbCrLf
                        body &= "</device>" & vbCrLf
                        body &= "</root>" & vbCrLf
                        Dim header As String = "HTTP/1.1 200 OK" & vbCrLf
                        ' ASCII encoding produces one byte per character, so the character count
                        ' equals the number of body bytes sent.
                        header &= "CONTENT-LENGTH: " & body.Length.ToString() & vbCrLf
                        header &= "CONNECTION: CLOSE" & vbCrLf
                        header &= "CONTENT-TYPE: text/xml" & vbCrLf
                        header &= "EXT: HomeSeer, UPnP/1.0, HS/1.0" & vbCrLf
                        header &= "Last-Modified: Sun, 13 Sep 2037 13:21:25 GMT" & vbCrLf & vbCrLf
                        Dim sendBytes As Byte() = Encoding.ASCII.GetBytes(header & body)
                        stream.Write(sendBytes, 0, sendBytes.Length)
                        stream.Flush()
                    End If
                Catch ex As Exception
                    WriteMon("Warning", "Error handling UPNP request: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Finally
                    If client IsNot Nothing Then client.Close()
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Shared serverCertificate As X509Certificate = Nothing
    Private ListenerTCP As TcpListener

    ' for UPnP
    Private Const DESC_PORT As Integer = 16683 ' port used to listen for UPnP description requests

    Private m_GroupAddress As IPAddress
    Private m_RemoteEP As IPEndPoint

    Private ProbeListener As Socket
    Private OurMacAddr As String

    Private server As UdpClient
    Private sender As New IPEndPoint(IPAddress.Any, 1900)
    ''' <summary>
    ''' The SSDP multicast group, which server joins in UPNPThreadProc.
    ''' </summary>
    Private multicastIpAddress As IPAddress = IPAddress.Parse("239.255.255.250")
    Private rnd As Random
    Private Const UPNP_BUF_SIZE As Integer = 1024
    ''' <summary>
    ''' Bound to port 1900 together with server. It is recreated after each close, because a closed
    ''' client cannot be bound again.
    ''' </summary>
    Private udc As New UdpClient()


    Private UserMissingMessageDisplayed As Boolean

    Private host1 As ASPHost.ASPRuntimeHost
    Private ASPNetStarted As Boolean

    Private postbackLock As Object = New Object()

    Private errorPages As New List(Of String)

    Friend Shared gRegLinks As New List(Of RegLinks)
    Friend Shared gRegDeviceIncLinks As New Dictionary(Of String, WebPageDesc)
    Friend Shared confPage As New confPageBuilder("confpage")

    Private TCPFileLock As Object = New Object()
    Private templateLock As Object = New Object()

    ''' <summary>
    ''' SSL listener
    ''' </summary>
    Private Shared _ListenerSSL As TcpListener
    ''' <summary>
    ''' Holds the last chunk that HandleUPNPDescription read.
    ''' </summary>
    Public Shared data As String = Nothing
    Public Shared allDone As New ManualResetEvent(False)
    Public Shared allDoneSSL As New ManualResetEvent(False)


End Class
End Namespace
