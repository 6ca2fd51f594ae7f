Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports SyvoNia

Namespace Scheduler.HSPI_HSTOUCH
    Partial Public Module Module1
        ' ends each frame between server and clients
        Public Const vbStx As Char = ChrW(2)
    End Module

    Partial Public Class HSTServer

        ' the port the remote tunnel (ConnectionInfo) opens to this server
        Public Const HST_PORT As Integer = 10200

        Private Listener As TcpListener
        Private ListenThread As Thread
        Private EventThread As Thread
        Private EventQueue As New Queue
        Private EventSignal As New AutoResetEvent(False)
        Private StopServer As Boolean = False

        ' names are sent to the clients as text in CLIENTACTION|name|parm1|parm2
        Public Enum Actions
            Screen_Show_Only = 1
            Screen_Show_Also = 2
            Screen_Close = 3
            Control_Activate = 4
            Control_DeActivate = 5
            Control_Set_URL_Norm = 6
            Start_Listening = 7
        End Enum

        ' the number a client sends in playercommand
        Public Enum music_commands
            j99_PH = 0
            play = 1
            pause = 2
            playifpaused = 3
            [stop] = 4
            tracknext = 5
            trackprev = 6
            start = 7
            volumeup = 8
            volumedown = 9
            mute = 10
            unmute = 11
            shuffle_toggle = 12
            shuffle = 13
            repeat = 14
            volume = 15
            skiptotrack = 16
            skiptoposition = 17
            addtracktocurrentplaylist = 18
            clearcurrentplaylist = 19
        End Enum

        ' one received frame: cmd_type|id|cmd|parms
        Public Class Command_Data
            Public sender As ClientConnection
            Public data As String = ""
            Public RawData() As Byte
            Public ldata As String = ""
            Public dataArray() As String
            Public cmd_type As String = ""
            Public id As String = ""
            Public cmd As String = ""
            Public parms As String = ""
            Public parts() As String
            Public sRet As String = ""
            Public dv As Global.Scheduler.Classes.DeviceClass
        End Class

        Public Sub New()
            ClientTable = New Hashtable
            ThermCommandLock = New Object
            Try
                ManualCameraAccess = New ManualCamera
                ManualCameraAccess.LoadCameras()
            Catch ex As Exception
                SyvoNia.Global_Utils.WriteMon(IFACE_NAME, "Error loading manual cameras: " & ex.Message)
            End Try
            Try
                FoscamAccess = New FoscamFinder
                If SyvoNia.Global_Vars.gFoscamDiscover Then FoscamAccess.init()
            Catch ex As Exception
                SyvoNia.Global_Utils.WriteMon(IFACE_NAME, "Error starting camera discovery: " & ex.Message)
            End Try
            If Not SyvoNia.Global_Vars.gHSTouchEnabled Then Exit Sub
            Try
                Listener = New TcpListener(IPAddress.Any, HST_PORT)
                Listener.Start()
            Catch ex As Exception
                SyvoNia.Global_Utils.WriteMon("HSTouch Server ERROR", "Unable to listen for clients on port " & HST_PORT.ToString & ": " & ex.Message)
                Listener = Nothing
                Exit Sub
            End Try
            EventThread = New Thread(AddressOf EventThreadProc)
            EventThread.IsBackground = True
            EventThread.Name = "HSTouchEvents"
            EventThread.Start()
            ListenThread = New Thread(AddressOf ListenThreadProc)
            ListenThread.IsBackground = True
            ListenThread.Name = "HSTouchListen"
            ListenThread.Start()
            SyvoNia.Global_Utils.WriteMon(IFACE_NAME, "Listening for clients on port " & HST_PORT.ToString)
        End Sub

        Private Sub ListenThreadProc()
            Do While Not StopServer
                Try
                    Dim tc As TcpClient = Listener.AcceptTcpClient()
                    Dim client As New ClientConnection(tc)
                    SyncLock (ClientTable.SyncRoot)
                        client.ConnectionKey = ConnectionKeyNum
                        ConnectionKeyNum += 1
                        ClientTable.Add(client.ConnectionKey, client)
                    End SyncLock
                    AddHandler client.LineReceived, AddressOf OnLineReceived
                    AddHandler client.LineDisconnected, AddressOf OnLineDisconnected
                    WriteDebug("Client connection from " & client.RemoteIPAddress.ToString & "/" & client.RemotePort.ToString)
                    client.ReadData()
                Catch ex As Exception
                    If StopServer Then Exit Do
                    WriteDebug("Exception accepting client: " & ex.Message)
                End Try
            Loop
        End Sub

        ' frames of one client are handled in order, on its read thread
        Private Sub OnLineReceived(ByRef sender As ClientConnection, ByVal Command_Args As Command_Data)
            HandleRcvCommandQ(Command_Args, sender)
        End Sub

        Private Sub OnLineDisconnected(ByRef sender As ClientConnection)
            Dim client As ClientConnection = sender
            client.ReadyToRemove = True
            Try
                If client.Speaker IsNot Nothing Then client.Speaker.Disconnect()
            Catch ex As Exception
            End Try
            ' removed on another thread: the caller may be walking ClientTable
            ThreadPool.QueueUserWorkItem(Sub()
                                             SyncLock (ClientTable.SyncRoot)
                                                 If ClientTable(client.ConnectionKey) Is client Then ClientTable.Remove(client.ConnectionKey)
                                             End SyncLock
                                         End Sub)
        End Sub

        Protected Sub ReplySuccess(ByVal Command_Args As Command_Data)
            Command_Args.sender.Last_OK_Trans_ID = Command_Args.id
            Command_Args.sender.SendData(Command_Args.id & "|ok" & Chr(2))
        End Sub

        Private Function GetDeviceByRefLocal(ByVal ref As Integer) As Global.Scheduler.Classes.DeviceClass
            Return Global.Scheduler.Global_Utils.GetDeviceByRef(ref)
        End Function

        ' parms as given to the plug-in callbacks: parms(0) is the event type
        Public Sub EventQueueAddEvent(ByVal parms As Object)
            If parms Is Nothing Or StopServer Then Exit Sub
            SyncLock (EventQueue.SyncRoot)
                EventQueue.Enqueue(parms)
            End SyncLock
            EventSignal.Set()
        End Sub

        Private Sub EventThreadProc()
            Do While Not StopServer
                EventSignal.WaitOne(1000)
                Do
                    Dim parms As Object = Nothing
                    SyncLock (EventQueue.SyncRoot)
                        If EventQueue.Count > 0 Then parms = EventQueue.Dequeue()
                    End SyncLock
                    If parms Is Nothing Or StopServer Then Exit Do
                    Try
                        HandleEvent(parms)
                    Catch ex As Exception
                        WriteDebug("Exception handling event: " & ex.Message)
                    End Try
                Loop
            Loop
        End Sub

        ' a device change that touches a subscribed thermostat pushes THERMOSTATCHANGE to the clients
        Private Sub HandleEvent(ByVal parms As Object)
            If Not TypeOf parms Is Object() OrElse ThermostatSubscriptions.Count = 0 Then Exit Sub
            Dim p() As Object = parms
            If p.Length < 4 Then Exit Sub
            Dim dref As Integer
            Select Case CInt(p(0))
                Case HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE, HomeSeerAPI.Enums.HSEvent.VALUE_SET
                    If p.Length < 5 Then Exit Sub
                    dref = CInt(p(4))
                Case HomeSeerAPI.Enums.HSEvent.STRING_CHANGE
                    dref = CInt(p(3))
                Case Else
                    Exit Sub
            End Select
            Dim subs As New ArrayList
            SyncLock (ThermostatSubscriptions.SyncRoot)
                For Each KV As DictionaryEntry In ThermostatSubscriptions
                    subs.Add(KV.Value)
                Next
            End SyncLock
            For Each TSI As ThermostatSubscriptionItem In subs
                Dim dvRoot As Global.Scheduler.Classes.DeviceClass = GetDeviceByRefLocal(GetStringNumber(TSI.PluginName))
                If dvRoot Is Nothing Then Continue For
                Dim hit As Boolean = (dvRoot.Ref(Nothing) = dref)
                If Not hit AndAlso dvRoot.AssociatedDevices(Nothing) IsNot Nothing Then
                    hit = Array.IndexOf(dvRoot.AssociatedDevices(Nothing), dref) >= 0
                End If
                If hit Then
                    ThermCommand_RefreshThermostatInfo(TSI.PluginName, TSI.ThermostatNumber, TSI.SensorNumber)
                End If
            Next
        End Sub

        Public Sub Shutdown()
            StopServer = True
            Try
                If Listener IsNot Nothing Then Listener.Stop()
            Catch ex As Exception
            End Try
            DisconnectAllClients()
            SyncLock (ClientTable.SyncRoot)
                ClientTable.Clear()
            End SyncLock
            EventSignal.Set()
            Try
                If FoscamAccess IsNot Nothing AndAlso FoscamAccess.Running Then FoscamAccess.Shutdown()
            Catch ex As Exception
            End Try
            SyvoNia.Global_Utils.WriteMon(IFACE_NAME, "Server shut down.")
        End Sub

        ' downloads a camera snapshot at once; user:pass@ in the URL become the credentials
        Public Class MyWebDownloadFile
            Public Function DownloadData(ByVal url As String) As Byte()
                Try
                    Dim tempurl As String = url
                    If InStr(UCase(tempurl), "HTTP") = 0 Then tempurl = "http://" & tempurl
                    Using wc As New WebClient
                        Dim u As New Uri(tempurl)
                        If u.UserInfo <> "" Then
                            Dim ui() As String = Uri.UnescapeDataString(u.UserInfo).Split(New Char() {":"c}, 2)
                            wc.Credentials = New NetworkCredential(ui(0), If(ui.Length > 1, ui(1), ""), "")
                            Dim ub As New UriBuilder(u)
                            ub.UserName = ""
                            ub.Password = ""
                            u = ub.Uri
                        End If
                        Return wc.DownloadData(u)
                    End Using
                Catch ex As Exception
                    WriteDebug("Error downloading " & url & ": " & ex.Message)
                    Return Nothing
                End Try
            End Function
        End Class

    End Class
End Namespace
