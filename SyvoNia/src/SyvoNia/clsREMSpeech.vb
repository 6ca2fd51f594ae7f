Imports System.Threading
Imports Scheduler
Imports HSCF.Communication.ScsServices.Service
Imports HomeSeerAPI

Namespace SyvoNia
''' <summary>
''' Implements the speech service that speaker clients connect to. A shared table records every
''' connected speaker host. Most host-facing calls are wrapped as ClientQueueItem requests and
''' handed to one background thread, which makes the call on the client proxy. The calling thread
''' blocks on that item's own event until the thread signals it or a timeout passes.
''' Voice-recognition calls skip the queue and go straight to the host's clsVR object.
''' </summary>
Public Class clsREMSpeech
    Inherits ScsService
    Implements ISpeechAPI    '  interface for client to call to host


    Public Shared clientProxy As IFromSpeaker
    ''' <summary>
    ''' Shared by every instance of the class and indexed 0 to 100, which gives 101 slots at first.
    ''' A slot is in use while its valid flag is True. Removal only clears the flag, so the slot can
    ''' be reused. When all slots are in use, a connect grows the array by one element.
    ''' </summary>
    Public Shared RemoteHostsList(100) As HomeSeerAPI.RemoteHost
    ''' <summary>
    ''' The one worker thread that runs ClientThreadProc. The constructor starts it as a background
    ''' thread, so it does not keep the process alive.
    ''' </summary>
    Dim ClientThread As Thread
    ''' <summary>
    ''' Auto-reset, so each Set wakes the worker once. The worker also polls every 500 ms, so a lost
    ''' signal only delays a command and does not strand it.
    ''' </summary>
    Dim AREV_ClientCommand As New AutoResetEvent(False)         ' signals when a command is available
    ''' <summary>
    ''' The raw queue behind ClientQueue. Nothing enqueues to it directly; all producers go through
    ''' the synchronized wrapper so that caller threads and the worker can share it.
    ''' </summary>
    Dim ClientQueue_real As New Queue            ' able to send multiple commands to the VR client
    ''' <summary>
    ''' Stays Nothing until the constructor wraps ClientQueue_real with Queue.Synchronized. Any
    ''' command sent before construction finishes would fail on this field.
    ''' </summary>
    Dim ClientQueue As Queue

    ''' <summary>
    ''' Time in milliseconds (20 seconds) that a caller waits for the worker to finish its item.
    ''' After that the caller goes on and reads whatever result fields are set, which are the
    ''' defaults if the client has not answered.
    ''' </summary>
    Private Const SPEAKER_CLIENT_CALL_TIMEOUT As Integer = 20000

    ''' <summary>
    ''' Runs ClientSpeechTimer_Elapsed. SpeakFromClient arms it with a 10 ms interval so that
    ''' client-originated speech runs on a timer thread instead of the caller's thread.
    ''' </summary>
    Dim WithEvents ClientSpeechTimer As Timers.Timer = New Timers.Timer

    ''' <summary>
    ''' Client IDs for in-process (ConnectLocal) hosts come from this counter. The first local host
    ''' gets 10000, the next gets 10001, and so on. Remote hosts get their IDs from the
    ''' communication framework instead.
    ''' </summary>
    Dim local_clientid As Long = 10000 'subs connecting locally will start with this number

    ''' <summary>
    ''' Held by both Connect and ConnectLocal so that two connects can never both claim the same
    ''' free slot or both grow the table at once.
    ''' </summary>
    Dim ConnectLock As New Object

    ''' <summary>
    ''' Synchronized so that SpeakFromClient callers and the timer thread can enqueue and dequeue at
    ''' the same time.
    ''' </summary>
    Dim ClientSpeechQ As Queue = Queue.Synchronized(New Queue)

    ''' <summary>
    ''' One pending piece of client-originated speech: the text and the host list it should be
    ''' spoken on.
    ''' </summary>
    Private Class ClientSpeechItem
        Public txt As String
        Public host As String
    End Class

    ''' <summary>
    ''' One request for the worker thread. The caller fills the i_ fields, the worker writes the
    ''' result_ fields and then sets MREV_CommandCompleted. Each item has its own event, so a caller
    ''' waits only for its own command and not for others in the queue.
    ''' </summary>
    Private Class ClientQueueItem
        ''' <summary>
        ''' Manual-reset, so the signal stays set. A caller that reaches WaitOne after the worker
        ''' has already finished returns at once.
        ''' </summary>
        Public MREV_CommandCompleted As New ManualResetEvent(False)
        Public i_rh As RemoteHost
        Public i_cmd As ClientCommands
        Public i_txt As String = ""
        Public i_integer As Integer
        Public i_boolean As Boolean
        ''' <summary>
        ''' Defaults ("", False, 0) are what callers read if the wait times out or the client call
        ''' fails.
        ''' </summary>
        Public result_string As String = ""
        Public result_boolean As Boolean
        Public result_integer As Integer
    End Class

    ' this list needs to be coordinated with items in the HomeSeerAPI.ISpeechAPI interface
    Private Enum ClientCommands As Integer
        cmd_speak = 1
        cmd_wave = 2
        cmd_vr_changed = 3
        cmd_set_speaker = 4
        cmd_pause_audio = 5
        cmd_unpause_audio = 6
        cmd_mute_audio = 7
        cmd_unmute_audio = 8
        cmd_set_vr_state = 9
        cmd_send_message = 10
        cmd_is_busy = 11
        cmd_media_play = 12
        cmd_media_function = 13
        cmd_stop_speaking = 14
        cmd_get_volume = 15
        cmd_get_mute_status = 16
        cmd_get_listen_status = 17
        cmd_get_pause_status = 18
        cmd_get_voice_name = 19
        cmd_set_volume = 20
        cmd_start_listening = 21
        cmd_stop_listening = 22
        cmd_set_voice = 23
        cmd_set_listen_mode = 24
        cmd_get_listen_mode = 25
        cmd_set_speaking_speed = 26
    End Enum

    Public Function GetTestNumber() As Integer Implements HomeSeerAPI.ISpeechAPI.GetTestNumber
        Return 1971
    End Function

    ''' <summary>
    ''' Reports the SPEAKER_INTERFACE_VERSION constant so that a client can check it against its own
    ''' interface version.
    ''' </summary>
    Public Function version() As Integer Implements HomeSeerAPI.ISpeechAPI.version
        Return SPEAKER_INTERFACE_VERSION
    End Function

    ''' <summary>
    ''' Counts only slots whose valid flag is set, not the size of the array. A table of 101 slots
    ''' with 3 hosts connected returns 3.
    ''' </summary>
    Public Function RemoteHostsListCount() As Integer Implements HomeSeerAPI.ISpeechAPI.RemoteHostsListCount
        Dim cnt As Integer
        For i As Integer = 0 To UBound(RemoteHostsList)
            If RemoteHostsList(i).valid Then cnt = cnt + 1
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' Tears down the first valid entry whose clientID equals id, then refreshes the speaker client
    ''' list. An id that matches nothing, or matches only invalid slots, changes nothing apart from
    ''' the refresh. The outer Try keeps any failure from reaching the caller, which matters because
    ''' the worker thread and the disconnect handler both call this method.
    ''' </summary>
    Public Sub RemoveHostByClientID(ByVal id As Long) Implements HomeSeerAPI.ISpeechAPI.RemoveHostByClientID
        Try

            For i As Integer = 0 To UBound(RemoteHostsList)
                If RemoteHostsList(i).clientID = id Then
                    If RemoteHostsList(i).valid Then
                        ' The flag is cleared before the teardown steps, so lookups on other
                        ' threads stop choosing this host while its client and clsVR object are
                        ' being released.
                        RemoteHostsList(i).valid = False

                        ' The client may already be gone. A failed Disconnect is ignored so that
                        ' the rest of the teardown still runs.
                        Try
                            RemoteHostsList(i).client.Disconnect()
                        Catch ex As Exception
                        End Try
                        WriteMon("Speaker", "Speaker host disconnected, Name: " & RemoteHostsList(i).hostname & " IP address: " & RemoteHostsList(i).ipaddr)
                        RemoteHostsList(i).client = Nothing

                        ' The clsVR object is read into a local variable and shut down before the
                        ' slot's reference is cleared, so that its recognition work is stopped
                        ' rather than just dropped.
                        Dim vr As clsVR = RemoteHostsList(i).vr
                        If Not vr Is Nothing Then
                            vr.Shutdown()
                        End If
                        RemoteHostsList(i).vr = Nothing
                        ' say a speaker client has disconnected.
                        Try
                            ' A status of 0 reports the disconnect through SetSpeakerConnectEvent.
                            ' Connects report 1.
                            SetSpeakerConnectEvent(RemoteHostsList(i).hostname, RemoteHostsList(i).instance, 0, RemoteHostsList(i).ipaddr)
                        Catch ex As Exception
                        End Try
                        ' Client IDs are expected to be unique among valid slots, so the search
                        ' stops at the first match.
                        Exit For
                    End If
                End If
            Next
            ' Runs after the loop whether or not a host was removed, so that the client list
            ' reflects the current table.
            GetSpeakerClientList()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlike RemoveHostByClientID, this matches host and instance case-insensitively, goes on
    ''' through the whole table instead of stopping at the first match, and neither disconnects the
    ''' client nor shuts down its clsVR object. Callers that need the clsVR object stopped call
    ''' Shutdown themselves before calling this.
    ''' </summary>
    Public Sub RemoveHost(ByVal host As String, ByVal instance As String) Implements HomeSeerAPI.ISpeechAPI.RemoveHost
        Try

            For i As Integer = 0 To UBound(RemoteHostsList)
                If RemoteHostsList(i).hostname.ToUpper = host.ToUpper And RemoteHostsList(i).instance.ToUpper = instance.ToUpper Then
                    RemoteHostsList(i).valid = False
                    RemoteHostsList(i).client = Nothing
                    ' say a speaker client has disconnected.
                    Try
                        SetSpeakerConnectEvent(host, instance, 0, RemoteHostsList(i).ipaddr)
                    Catch ex As Exception
                    End Try
                End If
            Next
            GetSpeakerClientList()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Registers a speaker host that runs in the same process and supplies its IFromSpeaker
    ''' callback directly. It checks credentials, replaces any entry with the same host, instance
    ''' and address, and puts the new host in a free slot. It returns the new client ID as a string,
    ''' which DisconnectLocal later takes back. It returns "" when no callback is given, "Not
    ''' Authorized" when the check fails, or an error text.
    ''' </summary>
    Public Function ConnectLocal(ByVal hostname As String, ByVal instance As String, ByVal ipaddr As String, ByVal user As String, ByVal pw As String, ByVal hostapi As HomeSeerAPI.IFromSpeaker) As String Implements HomeSeerAPI.ISpeechAPI.ConnectLocal
        SyncLock ConnectLock
            Try
                ' Without a callback object the host could never be sent commands, so it is not
                ' registered at all.
                If hostapi Is Nothing Then
                    Return ""
                End If

                Dim authorized_user As Boolean = False

                ' This check comes before the subnet bypass, so an empty or null user name is
                ' refused even from the local subnet.
                If String.IsNullOrEmpty(user) Then
                    WriteMon("Error", "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified.")
                    Return "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified."
                End If

                ' A user qualifies only if the name and password match exactly and the user's
                ' rights include the SpeakerConnect bit or the AdminConnect bit. The loop stops at
                ' the first match.
                For Each item As DictionaryEntry In Scheduler.Global_Lists.UserList
                    Dim user_info As Users = item.Value

                    ' Make sure we have a valid user, password and appropriate rights
                    If user_info.username = user And user_info.password = pw And ((user_info.Rights And Users.eUserRights.SpeakerConnect) = Users.eUserRights.SpeakerConnect Or (user_info.Rights And Users.eUserRights.AdminConnect) = Users.eUserRights.AdminConnect) Then
                        authorized_user = True
                        Exit For
                    End If
                Next

                ' When gNoPW192 is set, any caller whose given ipaddr is on the host's own subnet
                ' is accepted, whatever the credentials. Here ipaddr is the value the caller
                ' passed in, because a local connection has no network peer.
                If gNoPW192 AndAlso SameSubnet(gHostIP, NetMask2IPPrefix(gHostSubnetMask), ipaddr) Then
                    authorized_user = True
                End If

                If Not authorized_user Then
                    WriteMon("Warning", "Speaker host connection refused from " & ipaddr & " User: " & user & " User does not exist, does not have adequate rights, or the password is incorrect.")
                    Return "Not Authorized"
                End If

                ' The ID is taken and the counter moved on before the table is touched. If a later
                ' step throws, that ID is not reused.
                Dim newremotehost As New HomeSeerAPI.RemoteHost
                newremotehost.client = hostapi
                newremotehost.clientID = local_clientid
                local_clientid += 1
                newremotehost.ipaddr = ipaddr
                newremotehost.hostname = hostname.ToUpper
                newremotehost.instance = instance.ToUpper

                ' delete any old copy of this RemoteHost
                For i As Integer = 0 To UBound(RemoteHostsList)
                    ' A stale entry counts as the same host only if hostname, instance and IP
                    ' address all match. A host that reconnects from a different address keeps its
                    ' old entry.
                    If RemoteHostsList(i).valid Then
                        If RemoteHostsList(i).hostname.ToUpper = newremotehost.hostname.ToUpper And RemoteHostsList(i).instance.ToUpper = newremotehost.instance.ToUpper And RemoteHostsList(i).ipaddr = newremotehost.ipaddr Then
                            ' The old clsVR object is shut down here because RemoveHost does not
                            ' do it. RemoveHost also clears the valid flag, so the insert loop
                            ' below can reuse that slot.
                            RemoteHostsList(i).vr.Shutdown()
                            RemoveHost(RemoteHostsList(i).hostname, RemoteHostsList(i).instance)
                        End If
                    End If
                Next

                ' Looks for the first free slot. If there is none, it grows the table by one
                ' element, puts a fresh RemoteHost in it and scans again, and that second pass
                ' fills the new slot. With all 101 original slots in use, the host lands at index
                ' 101 and the array ends at 101.
                Do
                    Dim isadded As Boolean = False
                    For i As Integer = 0 To UBound(RemoteHostsList)
                        If Not RemoteHostsList(i).valid Then
                            ' add this one
                            RemoteHostsList(i).client = newremotehost.client
                            RemoteHostsList(i).clientID = newremotehost.clientID
                            RemoteHostsList(i).hostname = newremotehost.hostname.Trim.ToUpper
                            RemoteHostsList(i).ipaddr = newremotehost.ipaddr.Trim
                            RemoteHostsList(i).instance = newremotehost.instance
                            ' The recognizer is named from the arguments as given,
                            ' "hostname:instance" in their original case, while the stored
                            ' hostname and instance are upper-cased.
                            RemoteHostsList(i).vr = New clsVR(hostname & ":" & instance)
                            RemoteHostsList(i).vr.InitVoiceRec(hostname & ":" & instance)
                            ' The flag is set last, so lookups skip the slot until every field,
                            ' including the initialized recognizer, is filled in.
                            RemoteHostsList(i).valid = True
                            isadded = True
                            Exit For
                        End If
                    Next
                    If isadded Then Exit Do

                    Dim oldsize As Integer = UBound(RemoteHostsList)
                    ReDim Preserve RemoteHostsList(oldsize + 1)
                    RemoteHostsList(oldsize + 1) = New HomeSeerAPI.RemoteHost
                Loop

                ' Stops any pending run of the client-speech timer while the table changes. Speech
                ' still left in ClientSpeechQ stays there until SpeakFromClient arms the timer
                ' again.
                ClientSpeechTimer.Enabled = False
                WriteMon("Speaker", "Speaker host added (L), Name: " & hostname & " Instance: " & instance & " IP address: " & newremotehost.ipaddr)
                ' Say a speaker client has connected.
                SetSpeakerConnectEvent(newremotehost.hostname, newremotehost.instance, 1, newremotehost.ipaddr)
                ' Refresh the list in Admin so the connection status is green.
                GetSpeakerClientList()
                ' The caller must keep this ID and pass it to DisconnectLocal when it leaves.
                Return newremotehost.clientID.ToString
            Catch ex As Exception
                WriteMon("Error", "Speaker host attempted to connect: " & ex.Message)
                ' The exception text goes back to the caller in place of an ID, so callers must
                ' tell an ID from an error message.
                Return ex.Message
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Ends a local host's registration using the ID that ConnectLocal returned. Any failure is
    ''' ignored.
    ''' </summary>
    Public Sub DisconnectLocal(ByVal client_id As Long) Implements HomeSeerAPI.ISpeechAPI.DisconnectLocal
        Try
            RemoveHostByClientID(client_id)
        Catch ex As Exception
        End Try
    End Sub

    ' called by remote client to connect to me
    Public Function Connect(ByVal hostname As String, ByVal instance As String, ByVal ipaddr As String, ByVal user As String, ByVal pw As String) As String Implements HomeSeerAPI.ISpeechAPI.Connect
        ' Registers a speaker host that connects over the network. Its callback proxy and client
        ' ID come from the current service client, and a Disconnected handler is attached so that
        ' a dropped connection removes the entry. It returns "" on success, "Not Authorized" when
        ' credentials and the subnet rules both fail, or an error text.
        SyncLock ConnectLock
            Try

                Dim authorized_user As Boolean = False
                Dim ip As System.Net.IPAddress = Nothing


                ' A missing address becomes "", which fails TryParse below and is refused as an
                ' invalid address.
                If ipaddr Is Nothing Then
                    ipaddr = ""
                End If

                ' The given address is only checked for being a well-formed IP address. The subnet
                ' bypass further down tests the address of the actual connection instead.
                If Not System.Net.IPAddress.TryParse(ipaddr, ip) Then
                    WriteMon("Error", "A speaker client connection was attempted from an invalid IP address: " & ipaddr)
                    Return "A speaker client connection was attempted from an invalid IP address: " & ipaddr
                End If

                If String.IsNullOrEmpty(user) Then
                    WriteMon("Error", "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified.")
                    Return "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified."
                End If

                ' The same credential rule as in ConnectLocal: exact name and password, plus the
                ' SpeakerConnect right or the AdminConnect right.
                For Each item As DictionaryEntry In Scheduler.Global_Lists.UserList
                    Dim user_info As Users = item.Value

                    ' Make sure we have a valid user, password and appropriate rights
                    If user_info.username = user And user_info.password = pw And ((user_info.Rights And Users.eUserRights.SpeakerConnect) = Users.eUserRights.SpeakerConnect Or (user_info.Rights And Users.eUserRights.AdminConnect) = Users.eUserRights.AdminConnect) Then
                        authorized_user = True
                        Exit For
                    End If
                Next

                ' The password bypass for remote hosts. A peer is accepted if it is loopback, on
                ' the host's own subnet, or in one of the ranges listed in gWebSubnets. Each Exit
                ' Try leaves the block without granting access, so the credential result stands.
                If gNoPW192 Then
                    Try
                        Dim indx As Short = 0
                        ' the subnet test uses the address the connection actually comes from
                        Dim peer_addr As String = GetPeerAddress()
                        Dim peer_ip As System.Net.IPAddress = Nothing
                        ' A connection that is not over TCP, or whose address does not parse, gets
                        ' no bypass.
                        If String.IsNullOrEmpty(peer_addr) OrElse Not System.Net.IPAddress.TryParse(peer_addr, peer_ip) Then
                            Exit Try
                        End If
                        If peer_ip.IsIPv4MappedToIPv6 Then
                            peer_ip = peer_ip.MapToIPv4()
                        End If
                        peer_addr = peer_ip.ToString
                        ' Loopback peers pass at once. Otherwise the peer must share the host's
                        ' network prefix, which NetMask2IPPrefix derives from gHostSubnetMask.
                        If System.Net.IPAddress.IsLoopback(peer_ip) OrElse SameSubnet(gHostIP, NetMask2IPPrefix(gHostSubnetMask), peer_addr) Then
                            ' all OK
                            authorized_user = True
                        Else
                            ' check our list of Web subnets
                            If gWebSubnets Is Nothing Then
                                Exit Try
                            End If
                            If gWebSubnets.Trim = "" Then
                                Exit Try
                            End If

                            ' gWebSubnets is a comma-separated list. Each entry is turned by
                            ' FixSubnet into a base address and a prefix, and the first range that
                            ' contains the peer grants access.
                            Dim Subnets_Coll() As String = Split(gWebSubnets, ",")
                            For indx = 0 To UBound(Subnets_Coll)
                                ' this string may be IP/Netmask or [IP - IP] or [IP - IP/prefix] (or maybe others later      
                                Dim stuff As Array = FixSubnet(Subnets_Coll(indx))
                                ' FixSubnet returns an array that is indexed by the
                                ' cFixSubnetEnums constants, one element for the subnet address
                                ' and one for the network prefix.
                                If SameSubnet(stuff(cFixSubnetEnums.cSubNet_const), stuff(cFixSubnetEnums.cNetworkPrefix_const), peer_addr) Then
                                    ' all OK
                                    authorized_user = True
                                    Exit For                    ' exit the for loop and continue
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' An error during the subnet check refuses the connection with the error
                        ' text. It does not fall back to the credential result.
                        WriteMon("Error", "Error determining local subnet status of " & ipaddr & " in Speaker Connect, " & ex.Message)
                        Return "Error determining local subnet status of " & ipaddr & " in Speaker Connect, " & ex.Message
                    End Try
                End If

                If Not authorized_user Then
                    WriteMon("Warning", "Speaker host connection refused from " & ipaddr & " User: " & user & " User does not exist, does not have adequate rights, or the password is incorrect.")
                    Return "Not Authorized"
                End If

                Dim newremotehost As New HomeSeerAPI.RemoteHost
                Dim csc As HSCF.Communication.ScsServices.Service.IScsServiceClient = CurrentClient
                ' The proxy is how the worker thread later calls back into this remote host.
                newremotehost.client = csc.GetClientProxy(Of IFromSpeaker)()        ' get some clientinfo to use later
                newremotehost.clientID = csc.ClientId
                ' When this connection drops, Client_Disconnected removes the entry by client ID,
                ' so a host that vanishes without calling a disconnect method is still cleaned up.
                AddHandler csc.Disconnected, AddressOf Client_Disconnected
                newremotehost.ipaddr = ipaddr
                newremotehost.hostname = hostname.ToUpper
                newremotehost.instance = instance.ToUpper

                ' delete any old copy of this RemoteHost
                For i As Integer = 0 To UBound(RemoteHostsList)
                    If RemoteHostsList(i).valid Then
                        ' For remote hosts, only hostname and instance decide whether an entry is
                        ' stale. A host that reconnects from a new IP address replaces its old
                        ' entry.
                        If RemoteHostsList(i).hostname.ToUpper = newremotehost.hostname.ToUpper And RemoteHostsList(i).instance.ToUpper = newremotehost.instance.ToUpper Then
                            RemoteHostsList(i).vr.Shutdown()
                            RemoveHost(RemoteHostsList(i).hostname, RemoteHostsList(i).instance)
                        End If
                    End If
                Next

                Do
                    Dim isadded As Boolean = False
                    For i As Integer = 0 To UBound(RemoteHostsList)
                        If Not RemoteHostsList(i).valid Then
                            ' add this one
                            RemoteHostsList(i).client = newremotehost.client
                            RemoteHostsList(i).clientID = newremotehost.clientID
                            RemoteHostsList(i).hostname = newremotehost.hostname.Trim.ToUpper
                            RemoteHostsList(i).ipaddr = newremotehost.ipaddr.Trim
                            RemoteHostsList(i).instance = newremotehost.instance
                            RemoteHostsList(i).vr = New clsVR(hostname & ":" & instance)
                            RemoteHostsList(i).vr.InitVoiceRec(hostname & ":" & instance)
                            RemoteHostsList(i).valid = True
                            isadded = True
                            Exit For
                        End If
                    Next
                    If isadded Then Exit Do

                    Dim oldsize As Integer = UBound(RemoteHostsList)
                    ReDim Preserve RemoteHostsList(oldsize + 1)
                    RemoteHostsList(oldsize + 1) = New HomeSeerAPI.RemoteHost
                Loop

                ' The timer is created again if it has been released, so that the Enabled
                ' assignment below cannot fail.
                If ClientSpeechTimer Is Nothing Then ClientSpeechTimer = New System.Timers.Timer
                ClientSpeechTimer.Enabled = False
                WriteMon("Speaker", "Speaker host added (R), Name: " & hostname & " Instance: " & instance & " IP address: " & newremotehost.ipaddr)
                ' Say a speaker client has connected.
                SetSpeakerConnectEvent(newremotehost.hostname, newremotehost.instance, 1, newremotehost.ipaddr)
                ' Success is an empty string here, not an ID. The remote client's ID is known from
                ' the connection itself.
                Return ""

            Catch ex As Exception
                WriteMon("Error", "Speaker host attempted to connect: " & ex.Message)
                Return ex.Message
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the IP address text of the current connection's TCP endpoint, or "" when the
    ''' endpoint is not a TCP endpoint.
    ''' </summary>
    Private Function GetPeerAddress() As String
        Dim ep As HSCF.Communication.Scs.Communication.EndPoints.Tcp.ScsTcpEndPoint = TryCast(CurrentClient.RemoteEndPoint, HSCF.Communication.Scs.Communication.EndPoints.Tcp.ScsTcpEndPoint)
        If ep Is Nothing Then Return ""
        Return ep.IpAddress
    End Function

    ''' <summary>
    ''' Runs when a network speaker connection drops. It removes the matching table entry by the
    ''' connection's ClientId and then closes the connection from this side. Errors are logged as
    ''' warnings rather than passed on.
    ''' </summary>
    Private Sub Client_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim csc As IScsServiceClient = CType(sender, IScsServiceClient)

            RemoveHostByClientID(csc.ClientId)
            csc.Disconnect()
            csc = Nothing
        Catch ex As Exception
            WriteMon("Warning", "In detection of speaker client disconnect: " & ex.Message)
        End Try
    End Sub

    ' return true is client is connected
    Public Function IsHostConnected(ByVal host As String, ByVal instance As String) As Boolean Implements HomeSeerAPI.ISpeechAPI.IsHostConnected
        ' Compares hostname and instance case-insensitively among valid entries only. An exception
        ' during the search reports the host as connected.
        Try
            For i As Integer = 0 To UBound(RemoteHostsList)
                If RemoteHostsList(i).valid Then
                    If RemoteHostsList(i).hostname.ToLower = host.ToLower And RemoteHostsList(i).instance.ToLower = instance.ToLower Then
                        ' speaker host is connected.
                        Return True
                    End If
                End If
            Next

        Catch ex As Exception
            Return True
        End Try
        ' speaker host is not connected.
        Return False
    End Function

    ' called anytime anyone calls vr.mdoit
    Public Sub VRChanged(ByVal rh As RemoteHost) Implements HomeSeerAPI.ISpeechAPI.VRChanged
        ' A host that has been removed is not sent the notice. Otherwise the caller waits up to
        ' SPEAKER_CLIENT_CALL_TIMEOUT for the worker to pass the notice on.
        If Not rh.valid Then Exit Sub
        Try
            Dim cqi As New ClientQueueItem
            cqi.i_rh = rh
            cqi.i_cmd = ClientCommands.cmd_vr_changed
            ClientQueue.Enqueue(cqi)
            AREV_ClientCommand.Set()
            cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns a host specification into HostItem entries with host and instance fields. For example,
    ''' "kitchen:Main,office" gives (KITCHEN, Main) and (OFFICE, *). An empty string splits into one
    ''' empty element, which gives the full wildcard (*, *).
    ''' </summary>
    Private Function GetHostsList(ByVal host_instance As String) As Collection Implements HomeSeerAPI.ISpeechAPI.GetHostsList
        ' returns collection of hoststatus objects
        ' takes exact host name or "*" or comma deliminated list of host names

        Dim ret As New Collection
        Dim ss() As String
        Try
            ' Splitting on commas keeps empty elements. "a,,b" yields three elements, and the
            ' empty middle one becomes a (*, *) wildcard that matches every host.
            Dim alist() As String = Split(host_instance, ",")
            Dim hs As HostItem
            Dim indx As Integer
            Dim hostname As String = ""
            For indx = 0 To UBound(alist)
                hostname = alist(indx)
                hs = New HostItem
                If Not hostname = "" Then
                    ' InStr returns the position of the colon, so any nonzero position counts as
                    ' True. Only the first two colon-separated parts are used.
                    If InStr(hostname, ":") Then
                        ss = hostname.Split(":")
                        hs.host = ss(0).Trim.ToUpper
                        ' The instance part is kept as written, neither trimmed nor upper-cased.
                        ' GetRemoteHost upper-cases it when it compares.
                        hs.instance = ss(1)
                        ret.Add(hs)
                    Else
                        hs.host = hostname.Trim.ToUpper
                        hs.instance = "*"
                        ret.Add(hs)
                    End If
                Else
                    ' An empty element means every host and every instance.
                    hs.host = "*"
                    hs.instance = "*"
                    ret.Add(hs)
                End If
            Next
        Catch ex As Exception
            ' If an error occurs, the entries added so far are still returned, so the caller may
            ' get a partial list.
            WriteMon("Error", "In GetHostList: " & ex.Message)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Sends the speaker name to every connected host that matches host_instance, one host at a
    ''' time. For each host it waits up to SPEAKER_CLIENT_CALL_TIMEOUT, so a slow host delays the
    ''' ones after it. Most of the command senders below follow this same expand, match, enqueue,
    ''' signal and wait pattern.
    ''' </summary>
    Public Sub SetSpeaker(ByVal speaker_name As String, ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.SetSpeaker
        Dim rh As RemoteHost
        Dim c_host As Collection = GetHostsList(host_instance)
        Dim vr, v2 As Collection
        Dim hs As HostItem

        For Each hs In c_host
            v2 = GetRemoteHost(hs.host, hs.instance)
            For Each rh In v2
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = rh
                    cqi.i_txt = speaker_name
                    cqi.i_cmd = ClientCommands.cmd_set_speaker
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns as soon as the first matching host answers, so only that host gets the new speed. If
    ''' no host matches, the function ends without a Return and gives 0.
    ''' </summary>
    Public Function SetSpeakingSpeed(ByVal speed As Integer, ByVal host_instance As String) As Integer Implements HomeSeerAPI.ISpeechAPI.SetSpeakingSpeed
        Dim rh As RemoteHost
        Dim c_host As Collection = GetHostsList(host_instance)
        Dim vr, v2 As Collection
        Dim hs As HostItem

        For Each hs In c_host
            v2 = GetRemoteHost(hs.host, hs.instance)
            For Each rh In v2
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = rh
                    cqi.i_integer = speed
                    cqi.i_cmd = ClientCommands.cmd_set_speaking_speed
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    ' If the wait timed out, this is still the default of 0.
                    Return cqi.result_integer
                Catch ex As Exception
                End Try
            Next
        Next
    End Function

    ''' <summary>
    ''' Sends pause to each matching host in turn and waits for each one.
    ''' </summary>
    Public Sub PauseAudio(ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.PauseAudio
        Dim rh As RemoteHost
        Dim c_host As Collection = GetHostsList(host_instance)
        Dim vr, v2 As Collection
        Dim hs As HostItem

        For Each hs In c_host
            v2 = GetRemoteHost(hs.host, hs.instance)
            For Each rh In v2
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = rh
                    cqi.i_cmd = ClientCommands.cmd_pause_audio
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sends the reverse of PauseAudio to each matching host in turn and waits for each one.
    ''' </summary>
    Public Sub UnPauseAudio(ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.UnPauseAudio
        Dim rh As RemoteHost
        Dim c_host As Collection = GetHostsList(host_instance)
        Dim vr, v2 As Collection
        Dim hs As HostItem

        For Each hs In c_host
            v2 = GetRemoteHost(hs.host, hs.instance)
            For Each rh In v2
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = rh
                    cqi.i_cmd = ClientCommands.cmd_unpause_audio
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sends mute to each matching host in turn and waits for each one.
    ''' </summary>
    Public Sub MuteAudio(ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.MuteAudio
        Dim rh As RemoteHost
        Dim c_host As Collection = GetHostsList(host_instance)
        Dim vr, v2 As Collection
        Dim hs As HostItem

        For Each hs In c_host
            v2 = GetRemoteHost(hs.host, hs.instance)
            For Each rh In v2
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = rh
                    cqi.i_cmd = ClientCommands.cmd_mute_audio
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sends the reverse of MuteAudio to each matching host in turn and waits for each one.
    ''' </summary>
    Public Sub UnMuteAudio(ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.UnMuteAudio
        Dim rh As RemoteHost
        Dim c_host As Collection = GetHostsList(host_instance)
        Dim vr, v2 As Collection
        Dim hs As HostItem

        For Each hs In c_host
            v2 = GetRemoteHost(hs.host, hs.instance)
            For Each rh In v2
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = rh
                    cqi.i_cmd = ClientCommands.cmd_unmute_audio
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Passes the state text to each matching host unchanged, one host at a time.
    ''' </summary>
    Public Sub SetVRState(ByVal state As String, ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.SetVRState
        Dim rh As RemoteHost
        Dim c_host As Collection = GetHostsList(host_instance)
        Dim vr, v2 As Collection
        Dim hs As HostItem

        For Each hs In c_host
            v2 = GetRemoteHost(hs.host, hs.instance)
            For Each rh In v2
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = rh
                    cqi.i_txt = state
                    cqi.i_cmd = ClientCommands.cmd_set_vr_state
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                    cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    ' pass * for all client
    Public Function GetRemoteHost(ByVal host As String, ByVal instance As String) As Collection
        ' return specified remotehost
        ' host = "*" for all

        Dim ret As New Collection
        ' "localhost", in any case, is swapped for gThisHostName before matching, because entries
        ' store real host names.
        If LCase(host) = "localhost" Then host = gThisHostName

        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                Dim rh As RemoteHost = RemoteHostsList(i)
                If rh.valid Then
                    Dim doit As Boolean = False
                    If host = "*" And instance = "*" Then doit = True              ' all are servered
                    If host = "*" And rh.instance = instance.ToUpper Then doit = True
                    If (rh.hostname = host.ToUpper Or rh.ipaddr = host) And instance = "*" Then doit = True
                    If (rh.hostname = host.ToUpper Or rh.ipaddr = host) And rh.instance = instance.ToUpper Then doit = True
                    If doit Then
                        ret.Add(rh)
                    End If
                End If
            Catch ex As Exception
            End Try
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Hands client-originated speech to the timer thread and returns at once without waiting for
    ''' it to be spoken.
    ''' </summary>
    Public Sub SpeakFromClient(ByVal txt As String, ByVal host As String)
        Dim sci As New ClientSpeechItem
        sci.txt = txt
        sci.host = host
        ClientSpeechQ.Enqueue(sci)

        ' A 10 ms interval makes the timer fire almost at once. Re-arming it while it is already
        ' enabled just restarts the count, and items queued meanwhile are drained together.
        ClientSpeechTimer.Interval = 10
        ClientSpeechTimer.Enabled = True
    End Sub


    ''' <summary>
    ''' Sends text, a message or a wave file to the matching connected hosts. It returns OK once
    ''' every host has been queued, Invalid_Host_Name if the host list cannot be built, or
    ''' speech_error at the first host that fails. Hosts after a failing one are not reached. When
    ''' wait is True, each host is waited on for up to 60 seconds in turn.
    ''' </summary>
    Public Function Speak(ByVal txt As String, ByVal wait As Boolean, ByVal host_Specified As String, ByVal mtype As speak_type_values, ByVal showballoon As Boolean, ByVal fsize As Integer) As speak_error_values Implements HomeSeerAPI.ISpeechAPI.Speak
        ' returns success
        ' fsize is used only with a wave file
        ' hostname may be a list of host name IP addresses with instance
        ' separated by commas, a speaker host name may be *,*

        Dim c_host As Collection = Nothing
        Try
            ' Null values are turned into "" so that the Trim and Split calls below do not fail. A
            ' blank host_Specified falls back to the gDefaultSpeakerClients list.
            If String.IsNullOrEmpty(gDefaultSpeakerClients) Then gDefaultSpeakerClients = ""
            If String.IsNullOrEmpty(host_Specified) Then host_Specified = ""
            ' use default clients or specified host list
            If host_Specified.Trim <> "" Then
                ' speak to specified speaker hosts
                c_host = GetHostsList(host_Specified)
            Else
                ' speak to speaker hosts on default list
                c_host = GetHostsList(gDefaultSpeakerClients)
            End If
        Catch ex As Exception
            WriteMon("Error", "In REMSpeech Speak, host list processing: " & ex.Message)
            Return speak_error_values.Invalid_Host_Name
        End Try

        Try
            ' see if should speak to all speaker clients
            Dim hs As HostItem
            ' The name reads in reverse. It is set False only when the whole list is the single
            ' wildcard (*, *), and in that case every host GetRemoteHost returns is spoken to
            ' without further filtering. Any other list goes through the per-item matching below.
            Dim isall As Boolean = True
            isall = True            ' assume all

            If c_host.Count = 1 Then
                hs = c_host(1)
                If hs.host.Trim = "*" And hs.instance.Trim = "*" Then isall = False
            End If

            Dim vr_col As Collection
            Dim dospeak As Boolean
            For Each hs In c_host
                ' see if host and instance match an active RemoteHost
                vr_col = GetRemoteHost(hs.host, hs.instance)                ' get connected remote hosts

                Dim rh As RemoteHost
                ' A host that matches more than one item in the list is sent the command once per
                ' matching item.
                For Each rh In vr_col
                    Try
                        dospeak = False

                        ' This filter repeats, case-insensitively, the host and instance match
                        ' GetRemoteHost has already made. Hosts picked by IP address pass
                        ' GetRemoteHost but can fail here, because this step compares hostnames
                        ' only.
                        If isall Then
                            If hs.host.Trim = "*" And hs.instance.Trim = "*" Then
                                ' our default "*,*" matches everything
                                dospeak = True
                            ElseIf hs.host.Trim = "*" Then
                                ' wild card instance for the host
                                If hs.instance.Trim.ToLower = rh.instance.Trim.ToLower Then dospeak = True
                            ElseIf hs.instance.Trim = "*" Then
                                ' wild card instance name, check just host name
                                If hs.host.Trim.ToLower = rh.hostname.Trim.ToLower Then dospeak = True
                            Else
                                ' this host and instance can specify an exact speaker instance
                                If hs.host.Trim.ToLower = rh.hostname.Trim.ToLower AndAlso hs.instance.Trim.ToLower = rh.instance.Trim.ToLower Then dospeak = True
                            End If
                        Else
                            ' we are doing all speaker hosts
                            dospeak = True
                        End If

                        ' Hosts that fail the filter are skipped, and nothing is queued or counted
                        ' for them.
                        If Not dospeak Then Continue For

                        Select Case mtype
                            Case speak_type_values.Message
                                Dim cqi As New ClientQueueItem
                                cqi.i_rh = rh
                                cqi.i_txt = txt
                                cqi.i_boolean = showballoon
                                cqi.i_cmd = ClientCommands.cmd_send_message
                                ClientQueue.Enqueue(cqi)
                                AREV_ClientCommand.Set()
                                ' Messages do not change the speaking count, so IsSpeaking does
                                ' not see them.
                                If wait Then
                                    cqi.MREV_CommandCompleted.WaitOne(60000, False)
                                End If

                            Case speak_type_values.Speak
                                ' increment the busy counter akin to is busy
                                SyncLock rh.Lock
                                    ' The count is raised before the command is queued, so
                                    ' IsSpeaking reports the host busy at once. SpeakDone or
                                    ' IsSpeaking's dead-client check later brings it back to zero.
                                    rh.SpeakingCount += 1
                                    rh.LastBusyCheck = Now
                                End SyncLock
                                ' reflect changes on HS3 events page
                                SetAudioEvent(True, 0, rh.hostname, rh.instance)

                                ' Text speech is queued for the worker to send. The worker calls
                                ' SpeakText with False.
                                Dim cqi As New ClientQueueItem
                                cqi.i_rh = rh
                                cqi.i_cmd = ClientCommands.cmd_speak
                                cqi.i_txt = txt
                                ClientQueue.Enqueue(cqi)
                                AREV_ClientCommand.Set()
                                If wait Then
                                    cqi.MREV_CommandCompleted.WaitOne(60000, False)
                                End If

                            Case speak_type_values.Wave
                                ' increment the busy counter akin to is busy
                                SyncLock rh.Lock
                                    ' Wave playback uses the same busy counter as speech. WaveDone
                                    ' lowers it by one, and the audio event uses 100 here where
                                    ' speech uses 0.
                                    rh.SpeakingCount += 1
                                    rh.LastBusyCheck = Now
                                End SyncLock
                                ' reflect changes on HS3 events page
                                SetAudioEvent(True, 100, rh.hostname, rh.instance)

                                ' The byte count in fsize is passed along with the path so the
                                ' client receives the file size.
                                Dim cqi As New ClientQueueItem
                                cqi.i_rh = rh
                                cqi.i_cmd = ClientCommands.cmd_wave
                                Dim s As String = txt
                                ' Paths under the program folder are sent relative to it. For
                                ' example, if FixPath(gExePath) gives C:\App, then
                                ' C:\App\wave\ding.wav is sent as wave\ding.wav, and the client
                                ' resolves it in its own install. Other paths are sent unchanged.
                                If s.StartsWith(FixPath(gExePath)) Then
                                    ' remove this from the path so the client does not have to be on the same machine
                                    s = s.Replace(FixPath(gExePath), "")
                                    If s.StartsWith("\") Or s.StartsWith("/") Then
                                        s = s.Substring(1)
                                    End If
                                End If
                                cqi.i_txt = s
                                cqi.i_integer = fsize
                                ClientQueue.Enqueue(cqi)
                                AREV_ClientCommand.Set()
                                If wait Then
                                    cqi.MREV_CommandCompleted.WaitOne(60000, False)
                                End If
                        End Select
                    Catch ex As Exception
                        ' Only the host being processed has its count lowered and an idle event
                        ' sent. Hosts already queued earlier in the loop keep their raised counts.
                        WriteMon("Error", "In REMSpeech Speak: " & ex.Message)
                        If mtype = speak_type_values.Speak Then
                            SyncLock rh.Lock
                                rh.SpeakingCount -= 1
                            End SyncLock
                            ' Indicate now idle
                            SetAudioEvent(False, 0, rh.hostname, rh.instance)
                        ElseIf mtype = speak_type_values.Wave Then
                            SyncLock rh.Lock
                                rh.SpeakingCount -= 1
                            End SyncLock
                            ' Indicate now idle
                            SetAudioEvent(False, 100, rh.hostname, rh.instance)
                        End If
                        Return speak_error_values.speech_error
                    End Try
                Next
            Next
            ' OK means only that the commands were queued, or finished within the wait. It does
            ' not mean the clients played them.
            Return speak_error_values.OK
        Catch ex As Exception
            WriteMon("Error", "In REMSpeech Speak, Client Processing: " & ex.Message)
            Return speak_error_values.speech_error
        End Try
    End Function

    ''' <summary>
    ''' Called when a client finishes a wave file. It sends an idle audio event and lowers the first
    ''' matching host's count by one, never below zero.
    ''' </summary>
    Public Sub WaveDone(ByVal host As String, ByVal instance As String) Implements HomeSeerAPI.ISpeechAPI.WaveDone
        Dim rh As RemoteHost
        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                rh = RemoteHostsList(i)
                If rh.valid Then
                    If rh.hostname.ToLower = host.ToLower And rh.instance.ToLower = instance.ToLower Then
                        ' not using the message busy logic for wave files but will call is busy to be sure
                        SetAudioEvent(False, 100, rh.hostname, rh.instance)
                        SyncLock rh.Lock
                            ' The count stays at zero or above even if extra done notices arrive.
                            If rh.SpeakingCount > 0 Then
                                rh.SpeakingCount -= 1
                            End If
                        End SyncLock
                        Exit For
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ' set the bussy count to 0
    Public Sub SpeakDone(ByVal host As String, ByVal instance As String) Implements HomeSeerAPI.ISpeechAPI.SpeakDone
        ' text to speech is finished
        Dim rh As RemoteHost
        ' Called when a client finishes text speech. It clears the first matching host's count
        ' entirely instead of lowering it by one.
        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                rh = RemoteHostsList(i)
                If rh.valid Then
                    If rh.hostname.ToLower = host.ToLower And rh.instance.ToLower = instance.ToLower Then
                        ' set the speaking count to zero
                        If rh.SpeakingCount > 0 Then
                            ' Sends one idle event for each count it removes. A count of 3 gives
                            ' three SetAudioEvent(False, 0, ...) calls and leaves 0.
                            Do
                                ' Indicate now idle
                                SetAudioEvent(False, 0, rh.hostname, rh.instance)
                                If rh.SpeakingCount > 0 Then
                                    rh.SpeakingCount -= 1
                                End If
                            Loop Until rh.SpeakingCount <= 0
                        End If
                        Exit For
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns True if any host matching the specification has a positive speaking count, after
    ''' checking that the client really is still busy. It returns False when no matching host is
    ''' busy or when an error occurs.
    ''' </summary>
    Public Function IsSpeaking(ByVal host As String) As Boolean Implements HomeSeerAPI.ISpeechAPI.IsSpeaking
        Try
            Dim v2 As Collection
            Dim c_host As Collection = GetHostsList(host)
            Dim vr, v3 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                Dim rh As RemoteHost
                For Each rh In v2
                    ' A positive count is checked against the client at most once every 2 seconds.
                    ' If the client says it is not busy, or does not answer in time
                    ' (result_boolean stays False), the count is cleared and False is returned.
                    If rh.SpeakingCount > 0 Then
                        ' the possibility exists that the speaker host crashed and has not executed speakdone
                        ' in this case the remote host would claim to be speaking forever.

                        ' See if we asked the client if it is really speaking in the last 2 seconds
                        If DateDiff(DateInterval.Second, rh.LastBusyCheck, Now) > 2 Then
                            ' No
                            rh.LastBusyCheck = Now

                            ' See if client thinks it is speaking.
                            Dim cqi As New ClientQueueItem
                            cqi.i_rh = rh
                            cqi.i_cmd = ClientCommands.cmd_is_busy
                            ClientQueue.Enqueue(cqi)
                            AREV_ClientCommand.Set()
                            cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)

                            ' A timed-out IsBusy request reads as not busy, so a client that has
                            ' crashed releases its hosts' busy state here.
                            If Not cqi.result_boolean Then
                                ' yup, client is dead or client thinks it is not speaking, so set the remote host to indicate it is not speaking
                                Do
                                    ' Indicate now idle
                                    SetAudioEvent(False, 0, rh.hostname, rh.instance)
                                    If rh.SpeakingCount > 0 Then
                                        rh.SpeakingCount -= 1
                                    End If
                                Loop Until rh.SpeakingCount <= 0
                                ' Returns at the first matching host that clears, without looking
                                ' at any others in the specification.
                                Return False    ' no, so not speaking
                            Else
                                ' The client host is alive and told us it i being spoken to. 

                                ' Check again in 10 seconds
                                rh.LastBusyCheck = Now.AddSeconds(8)
                            End If
                        End If

                        ' Setting LastBusyCheck 8 seconds ahead means that DateDiff is negative
                        ' until then. The next real check happens only after more than 2 further
                        ' seconds, so about 10 seconds later.
                        Return True                     ' Yes is actually speaking
                    End If
                Next
            Next
            Return False                                    ' No
        Catch ex As Exception
            WriteMon("Error", "In IsSpeaking: " & ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Queues stop for each matching host but does not wait, so the caller returns before any
    ''' client acts on it.
    ''' </summary>
    Public Sub StopSpeaking(ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.StopSpeaking
        Dim rh As RemoteHost
        Dim c_host As Collection = GetHostsList(host_instance)
        Dim vr, v2 As Collection
        Dim hs As HostItem

        For Each hs In c_host
            v2 = GetRemoteHost(hs.host, hs.instance)
            For Each rh In v2
                Try
                    Dim cqi As New ClientQueueItem
                    cqi.i_rh = rh
                    cqi.i_cmd = ClientCommands.cmd_stop_speaking
                    ClientQueue.Enqueue(cqi)
                    AREV_ClientCommand.Set()
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Like the other voice-recognition lookups below, this one needs hostname and instance to
    ''' match the stored upper-case values exactly. There is no trimming, IP matching or wildcard.
    ''' It returns the first matching host's attention menu, or "" when no host matches or the
    ''' lookup throws.
    ''' </summary>
    Public Function GetAttentionMenu(ByVal host As String, ByVal instance As String) As String Implements HomeSeerAPI.ISpeechAPI.GetAttentionMenu
        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                Dim rh As RemoteHost = RemoteHostsList(i)
                If rh.valid Then
                    If rh.hostname = host.ToUpper And rh.instance = instance.ToUpper Then
                        Return rh.vr.BuildAttentionMenu
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Builds the grammar on the first matching host's clsVR object from the four given words, or
    ''' returns "" when no host matches.
    ''' </summary>
    Public Function CreateGrammar(ByVal host As String, ByVal instance As String, ByVal AttentionWord As String, ByVal YesWord As String, ByVal NoWord As String, ByVal IgnoreWord As String) As String Implements HomeSeerAPI.ISpeechAPI.CreateGrammar
        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                Dim rh As RemoteHost = RemoteHostsList(i)
                If rh.valid Then
                    If rh.hostname = host.ToUpper And rh.instance = instance.ToUpper Then
                        Return rh.vr.CreateGrammar(AttentionWord, YesWord, NoWord, IgnoreWord)
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return ""
    End Function

    ' used with mDoIt to reset the false alarm prevention code
    Public Sub Reset_mDoIt(ByVal host As String, ByVal instance As String) Implements HomeSeerAPI.ISpeechAPI.Reset_mDoIt
        ' Goes through the whole table without stopping, so every matching entry has its mDoIt
        ' flag cleared.
        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                Dim rh As RemoteHost = RemoteHostsList(i)
                If rh.valid Then
                    If rh.hostname = host.ToUpper And rh.instance = instance.ToUpper Then
                        rh.vr.mDoIt = False
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the command menu data from the first matching host's recognizer, or "" when none
    ''' matches.
    ''' </summary>
    Public Function GetCommandMenu(ByVal host As String, ByVal instance As String) As String Implements HomeSeerAPI.ISpeechAPI.GetCommandMenu
        Dim retval As String = ""
        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                Dim rh As RemoteHost = RemoteHostsList(i)
                If rh.valid Then
                    If rh.hostname = host.ToUpper And rh.instance = instance.ToUpper Then
                        retval = rh.vr.GetCommandMenuData
                        Exit For
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return retval
    End Function

    ''' <summary>
    ''' Passes the four phrase strings to the first matching host's recognizer. It does nothing if
    ''' no host matches.
    ''' </summary>
    Public Sub SetAttentionPhrases(ByVal attstr As String, ByVal attackstr As String, ByVal ignorestr As String, ByVal ignoreackstr As String, ByVal host As String, ByVal instance As String) Implements HomeSeerAPI.ISpeechAPI.SetAttentionPhrases
        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                Dim rh As RemoteHost = RemoteHostsList(i)
                If rh.valid Then
                    If rh.hostname = host.ToUpper And rh.instance = instance.ToUpper Then
                        rh.vr.SetAttentionPhrases(attstr, attackstr, ignorestr, ignoreackstr)
                        Exit For
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Records the last phrase on the first matching host's recognizer. The host and instance are
    ''' passed through in the caller's own case.
    ''' </summary>
    Public Sub SetLastVR(ByVal raw_phrase As String, ByVal parsed_phrase As String, ByVal id As Integer, ByVal host As String, ByVal instance As String) Implements HomeSeerAPI.ISpeechAPI.SetLastVR
        ' sets the last word the user spoke
        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                Dim rh As RemoteHost = RemoteHostsList(i)
                If rh.valid Then
                    If rh.hostname = host.ToUpper And rh.instance = instance.ToUpper Then
                        rh.vr.SetLastVR(raw_phrase, parsed_phrase, id, host, instance)
                        Exit For
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sends the phrase to the first matching host's recognizer with a "host:instance" source label
    ''' and returns its reply, or "" when no host matches.
    ''' </summary>
    Public Function Recognize(ByVal raw_phrase As String, ByVal parsed_phrase As String, ByVal id As Integer, ByVal host As String, ByVal instance As String) As String Implements HomeSeerAPI.ISpeechAPI.Recognize
        Dim rval As String = ""
        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                Dim rh As RemoteHost = RemoteHostsList(i)
                If rh.valid Then
                    If rh.hostname = host.ToUpper And rh.instance = instance.ToUpper Then
                        rval = rh.vr.Recognize(raw_phrase, parsed_phrase, id, host & ":" & instance)
                        Exit For
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return rval
    End Function

    ''' <summary>
    ''' Finds the file's timestamp. It uses the path as given if FixPath of the trimmed name exists,
    ''' and otherwise looks in the wave folder under gExePath.
    ''' </summary>
    Public Function GetFileDate(ByVal fname As String) As Date
        Dim fpath As String = ""
        If System.IO.File.Exists(FixPath(fname.Trim)) Then
            fpath = fname
        Else
            ' The fallback path is built from the untrimmed name.
            fpath = gExePath & "\wave\" & fname
        End If
        Try
            ' If the file cannot be read, the function ends without a value and returns the
            ' default Date.
            Return FileSystem.FileDateTime(fpath)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns fsize bytes of the wave file, starting at the 1-based position start, as a string.
    ''' It returns "" if the file cannot be read or the range runs past its end.
    ''' </summary>
    Public Function GetFilePart(ByVal fname As String, ByVal start As Integer, ByVal fsize As Integer) As String
        Dim hand As Integer = FreeFile()
        Dim fpath As String = ""
        fpath = GetWaveFilePath(fname)
        Try
            ' The whole file is read into memory for each call, even when only a small part is
            ' needed.
            Dim allbytes() As Byte = System.IO.File.ReadAllBytes(fpath)
            Dim mybytes(fsize - 1) As Byte
            ' The -1 turns the 1-based start into an array index. For example, start = 101 and
            ' fsize = 50 copy the bytes at indexes 100 to 149.
            Array.Copy(allbytes, start - 1, mybytes, 0, fsize)
            ' Code page 1252 is a single-byte encoding, so the result has one character per byte
            ' and its length equals fsize.
            Return System.Text.Encoding.GetEncoding(1252).GetString(mybytes)
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Plays a media file on each matching host. It sends the file length with the name and waits
    ''' for each host in turn.
    ''' </summary>
    Public Sub MEDIAPlay(ByVal filename As String, ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.MEDIAPlay
        ' play a media player file 
        ' blank filename cancels the media player
        Dim rh As RemoteHost
        Try
            ' FileLen throws for a missing file, and the outer handler logs that. A file that
            ' exists but is empty is refused here.
            Dim fsize As Integer = FileSystem.FileLen(filename)
            If fsize = 0 Then
                WriteMon("Error", "File not found or file is 0 length in Media Play: " & filename)
                Exit Sub
            End If

            ' Checked after FileLen, so a missing file normally fails at FileLen before it reaches
            ' this check.
            If Not My.Computer.FileSystem.FileExists(filename) Then
                WriteMon("Error", "MEDIAPlay cannot find file " & filename)
                Exit Sub
            End If

            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_txt = filename
                        cqi.i_integer = fsize
                        cqi.i_cmd = ClientCommands.cmd_media_play
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Playing media on Media Player, " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the media operation on every matching host, but returns only the result_string of the
    ''' last host processed. Earlier hosts' replies are overwritten.
    ''' </summary>
    Public Function MEDIAFunction(ByVal operation As media_operation_values, ByVal p As String, ByVal host_instance As String) As String Implements HomeSeerAPI.ISpeechAPI.MEDIAFunction
        Dim rh As RemoteHost
        Dim rval As String = ""
        Dim c_host As Collection
        Dim vr, v2 As Collection
        Dim hs As HostItem

        Try
            c_host = GetHostsList(host_instance)

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_integer = operation
                        cqi.i_txt = p
                        cqi.i_cmd = ClientCommands.cmd_media_function
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        ' A host that timed out leaves "" here, which then replaces any earlier
                        ' host's reply.
                        rval = cqi.result_string
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing Media Player function" & ex.Message)
            Return ""
        End Try
        Return rval
    End Function

    ''' <summary>
    ''' Reads the volume of the first matching host only. If no host matches, or an error occurs,
    ''' the function ends without a Return and gives 0.
    ''' </summary>
    Public Function GetVolume(ByVal host_instance As String) As Integer Implements HomeSeerAPI.ISpeechAPI.GetVolume
        Try
            Dim rh As RemoteHost
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_cmd = ClientCommands.cmd_get_volume
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_integer
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetVolume function" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reports the first matching host's mute state, and gives False when no host matches or the
    ''' request fails.
    ''' </summary>
    Public Function GetMuteStatus(ByVal host_instance As String) As Boolean Implements HomeSeerAPI.ISpeechAPI.GetMuteStatus
        Try
            Dim rh As RemoteHost
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_cmd = ClientCommands.cmd_get_mute_status
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_boolean
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetMuteStatus function" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reports the first matching host's listening state, and gives False when no host matches.
    ''' </summary>
    Public Function GetListenStatus(ByVal host_instance As String) As Boolean Implements HomeSeerAPI.ISpeechAPI.GetListenStatus
        Try
            Dim rh As RemoteHost
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_cmd = ClientCommands.cmd_get_listen_status
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_boolean
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetListenStatus function" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reports the first matching host's pause status as an integer, and gives 0 when no host
    ''' matches.
    ''' </summary>
    Public Function GetPauseStatus(ByVal host_instance As String) As Integer Implements HomeSeerAPI.ISpeechAPI.GetPauseStatus
        Try
            Dim rh As RemoteHost
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_cmd = ClientCommands.cmd_get_pause_status
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_integer
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetPauseStatus function" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the first matching host's voice name, and falls through to "" when no host matches or
    ''' an error occurs.
    ''' </summary>
    Public Function GetVoiceName(ByVal host_instance As String) As String Implements HomeSeerAPI.ISpeechAPI.GetVoiceName
        Try
            Dim rh As RemoteHost
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_cmd = ClientCommands.cmd_get_voice_name
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_string
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetVoiceName function" & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Sets the same volume on every matching host, one host at a time.
    ''' </summary>
    Public Sub SetVolume(ByVal vol As Integer, ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.SetVolume
        Dim rh As RemoteHost
        Try
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_cmd = ClientCommands.cmd_set_volume
                        cqi.i_integer = vol
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing SetVolume function" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Asks every matching host to start listening, waiting for each one in turn.
    ''' </summary>
    Public Sub StartListening(ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.StartListening
        Dim rh As RemoteHost
        Try
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_cmd = ClientCommands.cmd_start_listening
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing Startlistening function" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Asks every matching host to stop listening, waiting for each one in turn.
    ''' </summary>
    Public Sub StopListening(ByVal host_instance As String) Implements HomeSeerAPI.ISpeechAPI.StopListening
        Dim rh As RemoteHost
        Try
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_cmd = ClientCommands.cmd_stop_listening
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing StopListening function" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first matching host's reply as soon as it arrives, so only that host is asked to
    ''' change voice.
    ''' </summary>
    Public Function SetVoice(ByVal voice As String, ByVal host_instance As String) As Integer Implements HomeSeerAPI.ISpeechAPI.SetVoice
        Try
            Dim rh As RemoteHost
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_txt = voice
                        cqi.i_cmd = ClientCommands.cmd_set_voice
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_integer    ' voice supported by sst library

                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing SetVoice function" & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sends the mode to every matching host and waits for each one. The function has no Return, so
    ''' it gives 0.
    ''' </summary>
    Public Function SetListenMode(ByVal mode As Integer, ByVal host_instance As String) As Integer Implements HomeSeerAPI.ISpeechAPI.SetListenMode
        Try
            Dim rh As RemoteHost
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_integer = mode
                        cqi.i_cmd = ClientCommands.cmd_set_listen_mode
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing SetListenMode function" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first matching host's listen mode, or 0 when no host matches.
    ''' </summary>
    Public Function GetListenMode(ByVal host_instance As String) As Integer Implements HomeSeerAPI.ISpeechAPI.GetListenMode
        Try
            Dim rh As RemoteHost
            Dim c_host As Collection = GetHostsList(host_instance)
            Dim vr, v2 As Collection
            Dim hs As HostItem

            For Each hs In c_host
                v2 = GetRemoteHost(hs.host, hs.instance)
                For Each rh In v2
                    Try
                        Dim cqi As New ClientQueueItem
                        cqi.i_rh = rh
                        cqi.i_cmd = ClientCommands.cmd_get_listen_mode
                        ClientQueue.Enqueue(cqi)
                        AREV_ClientCommand.Set()
                        cqi.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return cqi.result_integer
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetListenMode function" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Each new instance wraps its own queue, fills every slot of the shared table with a fresh
    ''' empty RemoteHost, and starts its own worker thread.
    ''' </summary>
    Sub New()
        ' The synchronized wrapper has to exist before any command method runs, because all
        ' producers enqueue through it.
        ClientQueue = Queue.Synchronized(ClientQueue_real)
        Dim i As Integer
        ' Empty entries let the lookups read the valid flag without a null check. Because the
        ' table is shared, a second instance would also clear any hosts already registered.
        For i = 0 To UBound(RemoteHostsList)
            RemoteHostsList(i) = New HomeSeerAPI.RemoteHost
        Next
        ' The timestamp in the name tells this worker apart from others in thread listings.
        ClientThread = New Thread(AddressOf ClientThreadProc)
        ClientThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Speech Queue"
        ClientThread.IsBackground = True
        ClientThread.Start()
    End Sub

    ' processes anything that needs to be sent across the client/server connections
    Private Sub ClientThreadProc()
        ' this thread would normally exit when the speaker client disconnects
        ' but we make an exception here b/c we want to process ALL the commands
        ' so when the client boots again they won't be sent more than once

        Do
            ' Wakes on a signal, or after 500 ms without one, then drains the queue. The timeout
            ' also catches items whose signal was absorbed while the queue was already being
            ' drained.
            AREV_ClientCommand.WaitOne(500, False)

            Do
                ' Items are handled in the order they were queued, one at a time, so a slow client
                ' delays every command behind it, including those for other hosts.
                If ClientQueue.Count > 0 Then
                    Dim cqi As ClientQueueItem
                    cqi = ClientQueue.Dequeue
                    Try
                        ' A host without a proxy is removed, and its waiter is released at once
                        ' with default results.
                        If cqi.i_rh.client Is Nothing Then
                            ' the remote host has been removed
                            RemoveHostByClientID(cqi.i_rh.clientID)
                            cqi.MREV_CommandCompleted.Set()
                        Else
                            Try
                                ' Query commands store the client's answer in the result field
                                ' before the completion event is set. Command-only cases leave the
                                ' results at their defaults.
                                Select Case cqi.i_cmd
                                    Case ClientCommands.cmd_speak
                                        cqi.i_rh.client.SpeakText(cqi.i_txt, False)
                                    Case ClientCommands.cmd_wave
                                        cqi.i_rh.client.PlayWaveFile(cqi.i_txt, cqi.i_integer)
                                    Case ClientCommands.cmd_vr_changed
                                        cqi.i_rh.client.VRChanged()
                                    Case ClientCommands.cmd_set_speaker
                                        cqi.i_rh.client.SetSpeaker(cqi.i_txt)
                                    Case ClientCommands.cmd_pause_audio
                                        cqi.i_rh.client.PauseAudio()
                                    Case ClientCommands.cmd_unpause_audio
                                        cqi.i_rh.client.UnPauseAudio()
                                    Case ClientCommands.cmd_mute_audio
                                        cqi.i_rh.client.MuteAudio()
                                    Case ClientCommands.cmd_unmute_audio
                                        cqi.i_rh.client.UnMuteAudio()
                                    Case ClientCommands.cmd_set_vr_state
                                        cqi.i_rh.client.SetVRState(cqi.i_txt)
                                    Case ClientCommands.cmd_send_message
                                        cqi.i_rh.client.SendMessage(cqi.i_txt, cqi.i_boolean)
                                    Case ClientCommands.cmd_media_play
                                        cqi.i_rh.client.MEDIAPlay(cqi.i_txt, cqi.i_integer)
                                    Case ClientCommands.cmd_is_busy
                                        Dim busy As Boolean
                                        ' This is the probe that IsSpeaking relies on to detect
                                        ' clients that are no longer really speaking.
                                        busy = cqi.i_rh.client.IsBusy()        ' so, is *recipient* busy
                                        cqi.result_boolean = busy
                                    Case ClientCommands.cmd_stop_speaking
                                        cqi.i_rh.client.StopSpeaking()
                                    Case ClientCommands.cmd_get_volume
                                        cqi.result_integer = cqi.i_rh.client.GetVolume
                                    Case ClientCommands.cmd_get_mute_status
                                        cqi.result_boolean = cqi.i_rh.client.GetMuteStatus
                                    Case ClientCommands.cmd_get_listen_status
                                        cqi.result_boolean = cqi.i_rh.client.GetListenStatus
                                    Case ClientCommands.cmd_get_pause_status
                                        cqi.result_integer = cqi.i_rh.client.GetPauseStatus
                                    Case ClientCommands.cmd_get_voice_name
                                        cqi.result_string = cqi.i_rh.client.GetVoiceName
                                    Case ClientCommands.cmd_set_volume
                                        cqi.i_rh.client.SetVolume(cqi.i_integer)
                                    Case ClientCommands.cmd_start_listening
                                        cqi.i_rh.client.StartListen()
                                    Case ClientCommands.cmd_stop_listening
                                        cqi.i_rh.client.StopListen()
                                    Case ClientCommands.cmd_set_voice
                                        cqi.result_integer = cqi.i_rh.client.SetVoice(cqi.i_txt)
                                    Case ClientCommands.cmd_set_listen_mode
                                        cqi.i_rh.client.SetListenMode(cqi.i_integer)
                                    Case ClientCommands.cmd_get_listen_mode
                                        cqi.result_integer = cqi.i_rh.client.GetListenMode
                                    Case ClientCommands.cmd_media_function
                                        Dim rstring As String = ""
                                        rstring = cqi.i_rh.client.MEDIAFunction(cqi.i_integer, cqi.i_txt)
                                        cqi.result_string = rstring
                                    Case ClientCommands.cmd_set_speaking_speed
                                        cqi.result_integer = cqi.i_rh.client.SetSpeakingSpeed(cqi.i_integer)
                                End Select

                                ' Set only after the result fields are written, so a caller that
                                ' wakes on this event reads the finished values.
                                cqi.MREV_CommandCompleted.Set()
                            Catch ex As Exception
                                ' Any failed client call is treated as a lost connection. The host
                                ' is removed, and its waiter is still released so it does not sit
                                ' out the full timeout.
                                Try
                                    RemoveHostByClientID(cqi.i_rh.clientID)
                                Catch ex2 As Exception
                                End Try
                                cqi.MREV_CommandCompleted.Set()
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Loop Until Me.ClientQueue.Count <= 0
        Loop

    End Sub
    ''' <summary>
    ''' Drains every queued client speech item through hsiface.Speak, without waiting, using each
    ''' item's own host list.
    ''' </summary>
    Private Sub ClientSpeechTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ClientSpeechTimer.Elapsed
        ' Disabled first so that the timer does not fire again while the queue is being drained.
        ' Items queued during the drain are picked up by this loop, or by the next time
        ' SpeakFromClient arms the timer.
        ClientSpeechTimer.Enabled = False
        Try
            Do While ClientSpeechQ.Count > 0
                Dim sci As ClientSpeechItem = CType(ClientSpeechQ.Dequeue, ClientSpeechItem)
                ' An exception stops the drain. Items left in the queue wait for the next time the
                ' timer is armed.
                hsiface.Speak(sci.txt, False, sci.host)
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ' this is used to write the text back to the client screen so the user can see what was comuted from the voice recognition
    Public Function RecognizeRaw(ByVal phrase As String, ByVal host As String, ByVal instance As String) As String Implements HomeSeerAPI.ISpeechAPI.RecognizeRaw
        ' Like the other lookups, this needs hostname and instance to match the stored upper-case
        ' values exactly. It returns "" when no host matches.
        Dim rval As String = ""
        For i As Integer = 0 To UBound(RemoteHostsList)
            Try
                Dim rh As RemoteHost = RemoteHostsList(i)
                If rh.valid Then
                    If rh.hostname = host.ToUpper And rh.instance = instance.ToUpper Then
                        Dim cd As String = ""
                        ' cd is passed as an empty string, along with an empty string and a
                        ' "speaker" label, and the raw-recognition text is returned to the caller.
                        rval = rh.vr.RecognizeRaw(phrase, host, instance, cd, "", "speaker")
                        Exit For
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return rval
    End Function

End Class
End Namespace
