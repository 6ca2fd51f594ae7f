Imports System.Net.Sockets
Imports Scheduler.Global_Utils
Imports System.Text
Imports Scheduler.Classes
Imports System.Net
Imports System.Threading
Imports HomeSeerAPI

Namespace SyvoNia

''' <summary>
''' Serves a line-based TCP text protocol. A listener thread opens the port, and accept callbacks
''' register each client and start an asynchronous read loop. Complete CR-terminated lines go to
''' ProcessCommand, and replies and device-change broadcasts go back as CRLF-terminated text. The
''' clients list is shared by the accept, read, broadcast and shutdown code and is touched only
''' under its SyncRoot lock.
''' </summary>
Friend Class ASCIIControl
    ''' <summary>
    ''' Default port, used when the stored setting cannot be read or converts to zero.
    ''' </summary>
    Const PORT_NUM As Integer = 11000

    ''' <summary>
    ''' Set by ConnectionListener on its own thread, so it stays 0 until that thread has read the
    ''' setting.
    ''' </summary>
    Public ASCIIPortNumber As Integer               'Port number
    Protected ListenerThread As Thread              'Listener thread object
    Protected Listener As TcpListener               'Used to listen for connect requests
    ''' <summary>
    ''' Maps a remote endpoint string (address and port) to the TcpClient that passed AU on that
    ''' connection. A command other than AU is accepted only when the entry for the sender's
    ''' endpoint is that same client object.
    ''' </summary>
    Private AuthorizedIPS As New SortedList

    ''' <summary>
    ''' Holds every accepted TcpClient. Entries leave the list on a read failure or in the
    ''' disconnected-client sweep in DeviceChange.
    ''' </summary>
    Private clients As New ArrayList

    ''' <summary>
    ''' Returns an empty string at once because the listener starts on its own thread, so a failure
    ''' to bind is reported only through WriteMon, not through this return value.
    ''' </summary>
    Public Function Init() As String
        ' creates a thread to listen for connnections
        ListenerThread = New Thread(AddressOf ConnectionListener)
        ListenerThread.Name = "Connection Listener Thread"
        ListenerThread.Start()
        Init = ""
    End Function
    ''' <summary>
    ''' Stops the listener thread, the accept loop and every tracked client in that order. An
    ''' exception at any step skips the remaining steps and is swallowed.
    ''' </summary>
    Public Sub Shutdown()
        Try
            ' kill the listener thread
            Me.ListenerThread.Abort()
            ' stop listening for new connection requests
            Me.Listener.Stop()
            Me.Listener = Nothing
            ' close the connected clients
            SyncLock clients.SyncRoot
                ' ToArray copies the list, so closing clients cannot disturb the enumeration.
                For Each c As TcpClient In clients.ToArray()
                    If c IsNot Nothing Then c.Close()
                Next
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs once on the listener thread. It reads the port setting, binds on all interfaces, starts
    ''' listening, posts the first asynchronous accept and returns. From then on connections are
    ''' handled by DoAcceptClient callbacks.
    ''' </summary>
    Protected Sub ConnectionListener()
        ' The main listener procedure
        Try
            ' A missing or non-numeric setting leaves ASCIIPortNumber at its previous value, which
            ' the zero check below turns into PORT_NUM.
            Try
                ' Try to get the port from the settings first
                ASCIIPortNumber = Convert.ToInt32(Scheduler.Global_Utils.GetSettingWithFile("", "Settings", "gASCIIPort", PORT_NUM.ToString, ""))
            Catch ex As Exception
            End Try
            If ASCIIPortNumber = 0 Then ASCIIPortNumber = PORT_NUM
            Listener = New TcpListener(System.Net.IPAddress.Any, ASCIIPortNumber)
            ' Lets this socket share the address with other sockets instead of claiming it
            ' exclusively.
            Listener.ExclusiveAddressUse = False
            ' Start Listening
            Me.Listener.Start()
            ' Assign the listener BeginAccept to a callback procedure
            ' when a connection comes in, the callback will fire
            Me.Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, Nothing)

            ' this thread will end now that the AcceptTcpClient has been
            ' assigned to the callback, so get ready to do some hard work!
            WriteMon("Info", "ASCII listener started on port " & ASCIIPortNumber)
        Catch ex As Exception
            WriteMon("Error", "Exception in client listener: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Accept callback. It completes the pending accept, records the client, re-arms the accept so
    ''' the next connection is caught, and starts reading into a fresh 4096-byte buffer. The state
    ''' array {client, buffer, pending partial text} is passed to every DoReadData call for that
    ''' client.
    ''' </summary>
    Private Sub DoAcceptClient(ByVal result As IAsyncResult)
        Dim client As TcpClient
        ' Finish the connection
        Try
            client = Me.Listener.EndAcceptTcpClient(result)
            SyncLock clients.SyncRoot
                clients.Add(client)
            End SyncLock
        Catch ex As Exception
            ' On a failed accept the loop is re-armed anyway, so one bad connection does not stop
            ' later accepts. If this call also fails, for example after Shutdown has stopped the
            ' listener, the accept loop ends.
            Try
                Me.Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, Nothing)
            Catch
            End Try
            Exit Sub
        End Try

        ' Start the next connection listner
        Try
            ' The client passed as state here is not read by DoAcceptClient.
            Me.Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, client)
        Catch ex As Exception
        End Try
        ' Start the reader
        Try
            Dim buf(4095) As Byte
            ' The third element starts empty because no partial line has been received yet.
            client.GetStream.BeginRead(buf, 0, buf.Length, AddressOf DoReadData, New Object() {client, buf, ""})
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Read callback for one client. It appends the new bytes to the carried-over partial text,
    ''' drops LF characters and hands each CR-terminated line to ProcessCommand. For example, the
    ''' carry "GS" plus the bytes ",12" CR LF "VR" gives "GS,12" CR "VR". The line "GS,12" CR is
    ''' processed, and "VR" waits in state(2) until its CR arrives.
    ''' </summary>
    Private Sub DoReadData(ByVal result As IAsyncResult)
        Dim state() As Object = result.AsyncState
        Dim client As TcpClient = state(0)
        Try
            Dim buf() As Byte = state(1)
            If Not client.Connected Then Exit Sub
            ' We finished reading data from the client
            Dim numberOfBytesRead As Integer = client.GetStream.EndRead(result)
            If numberOfBytesRead > 0 Then
                ' Convert the buffer to a string
                Dim sCommands As String = state(2) & Text.Encoding.Default.GetString(buf, 0, numberOfBytesRead)
                ' remove <lf>
                sCommands = sCommands.Replace(Convert.ToChar(10), "")
                ' Each line passed on keeps its trailing CR, and ProcessCommand strips it.
                Dim iEnd As Integer = sCommands.IndexOf(Convert.ToChar(13))
                While iEnd >= 0
                    ProcessCommand(sCommands.Substring(0, iEnd + 1), client)
                    sCommands = sCommands.Substring(iEnd + 1)
                    iEnd = sCommands.IndexOf(Convert.ToChar(13))
                End While
                ' Saved so the next read continues the unfinished line.
                state(2) = sCommands

            Else
                'no data read, so client probably disconnected
                client.Close()
                ' The closed client stays in clients until the sweep in DeviceChange drops it,
                ' because Connected is then false.
                Exit Sub
            End If


            ' Kick off another read to keep the ball rolling
            client.GetStream.BeginRead(buf, 0, buf.Length, AddressOf DoReadData, state)
        Catch ex As Exception
            ' the connection failed, so release it
            client.Close()
            ' Reached when EndRead or a later step throws. The client is closed and removed
            ' together so the broadcast no longer sees it.
            SyncLock clients.SyncRoot
                clients.Remove(client)
            End SyncLock
        End Try

    End Sub

    ''' <summary>
    ''' Builds "ref,parentRef,status,name,location2,location" for one device. parentRef is the first
    ''' associated device for a child and "0" otherwise. Commas in text fields become "\," so a
    ''' client can split on unescaped commas. Any exception yields "error", which the GS all-devices
    ''' loop skips.
    ''' </summary>
    Private Function GetDeviceStatusString(ByRef dv As DeviceClass) As String
        Try
            Dim sAssoc As String = "0"
            Dim cstatus As CAPI.CAPIStatus
            If dv.HSRelationship = Enums.eRelationship.Child Then sAssoc = dv.HSAssociatedDevices(0).ToString
            cstatus = CAPICode.CAPIGetStatus(dv.HSRef)
            Return dv.HSRef.ToString & "," & sAssoc & "," & EscapeChar(cstatus.Status) & "," & EscapeChar(dv.HSName) & "," & EscapeChar(dv.HSLocation2) & "," & EscapeChar(dv.HSLocation)
        Catch ex As Exception
        End Try
        Return "error"
    End Function

    ''' <summary>
    ''' Lists a device's controls as "ref,label=value,...", where a ranged control shows
    ''' "label=start-&gt;end". For example, ref 5 with an On control of value 100 and a Dim range 0
    ''' to 99 gives "5,On=100,Dim=0-&gt;99". Returns "none" when there are no control pairs or no
    ''' controls, and "error" on exception; the GC all-devices loop drops both.
    ''' </summary>
    Private Function GetDeviceControl(ByRef dv As DeviceClass) As String
        Try
            Dim s As String = ""
            If dv.VSPairs.CountControl > 0 Then
                Dim vcol As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv, True)
                s = dv.HSRef.ToString
                If vcol.Count = 0 Then Return ("none")
                For Each cc In vcol
                    If cc.Range IsNot Nothing Then
                        s &= "," & EscapeChar(cc.Label) & "=" & cc.Range.RangeStart.ToString & "->" & cc.Range.RangeEnd.ToString
                    Else
                        s &= "," & EscapeChar(cc.Label) & "=" & cc.ControlValue.ToString
                    End If
                Next
            Else
                Return "none"
            End If
            Return s
        Catch ex As Exception
        End Try
        Return "error"
    End Function
    ''' <summary>
    ''' Only commas are escaped; backslashes already in the text are left as they are.
    ''' </summary>
    Private Function EscapeChar(ByVal sIn As String) As String
        Return sIn.Replace(",", "\,")
    End Function

    ''' <summary>
    ''' Sends "DC,ref,new,old" to each connected client, whether or not it has sent AU, then sweeps
    ''' null or disconnected entries out of the list. Sending uses a snapshot taken under the lock,
    ''' so writes run without holding it. The sweep runs backwards so RemoveAt does not shift
    ''' entries that are still to be checked.
    ''' </summary>
    Public Sub DeviceChange(ByRef dv As DeviceClass, newval As Double, oldval As Double)
        Dim snapshot As ArrayList
        SyncLock clients.SyncRoot
            snapshot = New ArrayList(clients)
        End SyncLock
        For Each client As TcpClient In snapshot
            If Not client Is Nothing Then
                If client.Connected Then
                    SendToClient("DC," & dv.HSRef.ToString & "," & newval.ToString & "," & oldval.ToString, client)
                End If
            End If
        Next
        Dim i As Integer
        Try
            SyncLock clients.SyncRoot
                For i = clients.Count - 1 To 0 Step -1
                    Dim client As TcpClient = clients(i)
                    If client Is Nothing OrElse Not client.Connected Then
                        clients.RemoveAt(i)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            'just in case
        End Try
    End Sub

    ''' <summary>
    ''' Executes one command line. The first two characters, upper-cased, choose the command, and
    ''' every command except AU needs this connection to be authorized. Unknown codes get no reply.
    ''' A line shorter than two characters, such as a bare CR, makes Substring throw and is answered
    ''' "error, bad format".
    ''' </summary>
    Private Sub ProcessCommand(ByVal sCommand As String, ByRef client As TcpClient)
        Dim sHold As String
        Dim dv As DeviceClass
        sCommand = sCommand.Replace(Convert.ToChar(13), "")
        ' sConn includes the remote port, so authorization is tied to this one connection, and a
        ' new connection from the same address must send AU again.
        Dim sIP As String = (CType(client.Client.RemoteEndPoint, IPEndPoint)).Address.ToString
        Dim sConn As String = client.Client.RemoteEndPoint.ToString

        'process the command
        Try
            Dim sCmd As String = sCommand.Substring(0, 2).ToUpper
            ' SortedList returns Nothing for a missing key, so an endpoint that never authorized
            ' fails this test.
            If sCmd <> "AU" AndAlso AuthorizedIPS(sConn) IsNot client Then
                WriteMon("Warning", "ASCII command rejected, IP " & sIP & " not authorized")
                SendToClient("error, not authorized", client)
                Exit Sub
            End If
            Select Case sCmd
                Case "LO" 'logout
                    Try
                        ' LO is reached only by an authorized connection, so the entry exists when
                        ' it is removed.
                        AuthorizedIPS.Remove(sConn)
                        SendToClient("ok", client)
                    Catch ex As Exception
                        SendToClient("error, no IP", client)
                    End Try
                Case "AU" 'authorize
                    Try
                        If sCommand.Contains(",") Then
                            ' Expects "AU,user,pass". Fewer fields make the index throw and reply
                            ' "error, format error", and a password containing a comma is cut at
                            ' that comma.
                            Dim sInput() As String = sCommand.Split(",")
                            Dim sUser As String = sInput(1)
                            Dim sPass As String = sInput(2)
                            If Global_Utils.CheckUser(sUser, sPass) Then
                                ' Either the admin or the normal user level is enough.
                                If (Scheduler.Global_Utils.CheckUserAccess(Scheduler.Global_Vars2.USER_ADMIN, sUser) Or (Scheduler.Global_Utils.CheckUserAccess(Scheduler.Global_Vars2.USER_NORMAL, sUser))) Then
                                    Try
                                        AuthorizedIPS(sConn) = client
                                    Catch ex As Exception
                                    End Try
                                    WriteMon("Info", "ASCII connection authorization OK from IP: " & sIP & " for user " & sUser)
                                    SendToClient("ok", client)
                                Else
                                    WriteMon("Info", "ASCII connection authorization FAILED, wrong user rights from IP: " & sIP & " for user " & sUser)
                                    SendToClient("error, no rights", client)
                                End If
                            Else
                                WriteMon("Info", "ASCII connection authorization FAILED, no user or bad pass from IP: " & sIP & " for user " & sUser)
                                SendToClient("error, no user or bad pass", client)
                            End If
                        Else
                            SendToClient("error, format error", client)
                        End If
                    Catch ex As Exception
                        SendToClient("error, format error", client)
                    End Try
                Case "GC" ' get controls on one dev or all
                    If sCommand.Contains(",") Then
                        'sample: GC,122   GC,<ref>
                        dv = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(sCommand.Split(",")(1)))
                        If dv Is Nothing Then Exit Sub
                        SendToClient(GetDeviceControl(dv), client)
                    Else 'get all device capi strings
                        sHold = ""
                        Dim sHold2 As String = ""
                        Dim skvp As DictionaryEntry
                        ' Qualifying entries are joined with "|" in the list's enumeration order.
                        ' If no device qualifies, the reply is only CRLF.
                        For Each skvp In Scheduler.Global_Lists.DeviceListSync
                            dv = skvp.Value
                            If Not dv Is Nothing Then
                                sHold2 = GetDeviceControl(dv)
                                If sHold2 <> "error" And sHold2 <> "none" Then
                                    If sHold = "" Then
                                        sHold = sHold2
                                    Else
                                        sHold = sHold & "|" & sHold2
                                    End If
                                End If
                            End If
                        Next
                        SendToClient(sHold, client)
                    End If
                Case "VR" ' version
                    SendToClient(Scheduler.Global_Vars.EXEVersion, client)
                ' Unlike GC, an unknown single ref is answered "error".
                Case "GS" ' get dev status on one dev or all
                    If sCommand.Contains(",") Then
                        'sample: GS,122   GS,<ref>
                        dv = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(sCommand.Split(",")(1)))
                        If Not dv Is Nothing Then
                            SendToClient(GetDeviceStatusString(dv), client)
                        Else
                            SendToClient("error", client)
                        End If
                    Else
                        sHold = ""
                        Dim sHold2 As String = ""
                        Dim skvp As DictionaryEntry
                        For Each skvp In Scheduler.Global_Lists.DeviceListSync
                            dv = skvp.Value
                            If Not dv Is Nothing Then
                                sHold2 = GetDeviceStatusString(dv)
                                If sHold2 <> "error" Then
                                    If sHold = "" Then
                                        sHold = sHold2
                                    Else
                                        sHold = sHold & "|" & sHold2
                                    End If
                                End If
                            End If
                        Next
                        SendToClient(sHold, client)
                    End If
                Case "CV" 'control device
                    'sample: CV,<ref>,<newdevvalue>
                    'CV,4,45
                    Dim sInput() As String = sCommand.Split(",")
                    Dim sRef As String = sInput(1)
                    Dim newval As Double = Convert.ToDouble(sInput(2))
                    ' The device list is keyed by "K" plus the ref, so "CV,4,45" looks up "K4".
                    dv = CType(Scheduler.Global_Lists.DeviceListSync("K" & sRef), DeviceClass)
                    If dv Is Nothing Then Exit Sub 'device not found
                    Dim Control As CAPI.CAPIControl = GetDeviceCAPIControlMatch(dv, newval)
                    ' No matching control ends the command with no reply.
                    If Control Is Nothing Then Exit Sub
                    ' The matched control is sent with the exact requested value, for example 45
                    ' for "CV,4,45".
                    Control.ControlValue = newval
                    If CAPICode.CAPIControlHandler(Control) = CAPI.CAPIControlResponse.All_Success Then
                        SendToClient("ok", client)
                    Else
                        SendToClient("error", client)
                    End If
                    'sample: CL,<ref>,deviceDeviceGroupName,deviceDeviceGroupMemberName
                    'CL,2,Appliance,Lamp
                Case "CL" 'control device
                    Dim sInput() As String = sCommand.Split(",")
                    Dim sRef As String = sInput(1)
                    dv = CType(Scheduler.Global_Lists.DeviceListSync("K" & sRef), DeviceClass)
                    If dv Is Nothing Then Exit Sub 'device not found
                    ' Matches by the text in field 2; the member name in field 3 of the sample is
                    ' not read.
                    Dim Control As CAPI.CAPIControl = GetDeviceCAPIControlMatch(dv, sInput(2))
                    If Control Is Nothing Then Exit Sub
                    If CAPICode.CAPIControlHandler(Control) = CAPI.CAPIControlResponse.All_Success Then
                        SendToClient("ok", client)
                    Else
                        SendToClient("error", client)
                    End If
            End Select
        Catch ex As Exception
            SendToClient("error, bad format", client)
        End Try
    End Sub
    ''' <summary>
    ''' Appends CRLF and writes synchronously on the calling thread. Write errors are dropped, so a
    ''' caller cannot tell whether the client got the reply.
    ''' </summary>
    Private Sub SendToClient(ByVal sData As String, ByRef client As TcpClient)
        Try
            Dim senders() As Byte = StringToBytes(sData & Convert.ToChar(13) & Convert.ToChar(10))

            client.GetStream.Write(senders, 0, senders.Length)
        Catch ex As Exception
            'ignore it
        End Try
    End Sub
    ''' <summary>
    ''' Empty input gives Nothing. SendToClient always appends CRLF, so it never passes an empty
    ''' string here.
    ''' </summary>
    Private Function StringToBytes(ByVal inString As String) As Byte()
        If String.IsNullOrEmpty(inString) Then
            Return Nothing
        Else
            Return Encoding.UTF8.GetBytes(inString)
        End If
    End Function
End Class
End Namespace
