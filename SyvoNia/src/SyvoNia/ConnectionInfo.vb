Imports System.IO
Imports System.Net.Sockets
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk.Logging

Namespace SyvoNia
Public Class ConnectionInfo
    Public Shared _HSWebServerClients As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, WebServerConnectionInfo)
    Public Shared _HSTouchServerClients As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, WebServerConnectionInfo)


    Dim _StreamLock As New Object
    Private _Client As System.Net.Sockets.TcpClient
    Public ReadOnly Property Client() As System.Net.Sockets.TcpClient
        Get
            Return _Client
        End Get
    End Property
    Private _Stream As System.Net.Sockets.NetworkStream
    Public ReadOnly Property Stream() As System.Net.Sockets.NetworkStream
        Get
            Return _Stream
        End Get
    End Property
    Private _LastReadLength As Integer
    Public ReadOnly Property LastReadLength() As Integer
        Get
            Return _LastReadLength
        End Get
    End Property
    Private id As Integer
    Private ErrorConnecting As Boolean
    Private _Buffer As Byte() = New Byte(64000) {}
    Dim strlen As Integer = 0
    Dim BytesList As New List(Of Byte())
    Dim FileUploadThread As System.Threading.Thread = Nothing

    Dim JSONResponseBuffer As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, String)

    Public LastReadTime As DateTime = DateTime.Now
    Public WaitingForAck As Boolean = False
    Public WaitingForAckStart As DateTime = Date.Now
    Public LastChunkAck As Integer
    Public LastChunkStatus As file_status

    Public RegisteredLicenseOK As Boolean

    Public SubscriptionReturn As SubscriptionInfo = Nothing
    Public BackupFilesListReturn As BackupFilesList = Nothing
    Public BackupFilePrepReturn As BackupFilePrepResponse = Nothing

    Public Sub ConnectNow(ByVal address As System.Net.IPAddress, ByVal port As Integer)
        Try

            _Client = New TcpClient
            _Client.NoDelay = True
            _Client.ReceiveTimeout = 30000
            _Client.SendTimeout = 30000
            _Client.Connect(address, port)

            Me._Stream = _Client.GetStream

            AwaitData(Me)

            ErrorConnecting = False


        Catch ex As Exception
            If Not _Client Is Nothing Then _Client.Close()
            _Client = Nothing
            If ErrorConnecting = False Then
                WriteMon("Error", "Creating connection to MyHS service, there may be a problem with the server or the Internet connection. The connection will be attempted again shortly.")
                ErrorConnecting = True
            End If
        End Try

    End Sub

    Public Sub ConnectionComplete()
        Try
            If (Not FileUploadThread Is Nothing) Then
                Try
                    FileUploadThread.Abort()
                Catch
                End Try
            End If
            FileUploadThread = New System.Threading.Thread(AddressOf FileUploadProc)
            FileUploadThread.Start()
        Catch

        End Try
    End Sub

    Public Sub RegisterHS()
        Try
            Dim message As New NewTunnelMessage
            message.Command = ETunnelCommand.RegisterHS
            Dim host As String = Global_Vars.gWebPageTitle
            Dim serverip As String = ""
            Dim curip As New System.Net.IPHostEntry
            Try
                curip = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)
                If host.ToLower = "homeseer web control" Then
                    host = curip.HostName
                End If
                serverip = Global_Utils.GetIPv4_6(curip, AddressFamily.InterNetwork).ToString
            Catch ex As Exception

            End Try

            Dim offset As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(Now)


            Dim bind As String = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gServerAddressBind", "(No Binding)").Trim
            If bind.Contains(".") Then serverip = bind

            Dim data As String = ""
            data += clsRegister.GetLicenseID("valbedex").ToString
            data += "|" + serverip + ":" + Global_Vars.gWebSvrPort.ToString
            data += "|" + host
            data += "|" + PluginSetting.GetList
            data += "|" + clsRegister.GetHSEditionString() + " Edition " + Scheduler.Global_Vars.EXEVersion
            data += "|" + offset.Hours.ToString
            If Global_Vars.gHideFeaturesBar = True Or Global_Vars.gDetailedLog = True Or Global_Vars.gStartPluginsInBackground = True Or Global_Vars.gDisableFindService = True Or Global_Vars.gDisableWindowsUpdates = True Or Global_Vars.gServerAddressBind <> "" Or Global_Vars.gWebSvrSSLEnabled Then
                data &= "|gHideFeaturesBar=" + Global_Vars.gHideFeaturesBar.ToString
                data &= ",gDetailedLog=" + Global_Vars.gDetailedLog.ToString
                data &= ",gStartPluginsInBackground=" + Global_Vars.gStartPluginsInBackground.ToString
                data &= ",gDisableFindService=" + Global_Vars.gDisableFindService.ToString
                data &= ",gDisableWindowsUpdates=" + Global_Vars.gDisableWindowsUpdates.ToString
                data &= ",gServerAddressBind=" + Global_Vars.gServerAddressBind
                data &= ",gWebSvrSSLEnabled=" + Global_Vars.gWebSvrSSLEnabled.ToString
            End If
            message.Data = System.Text.Encoding.UTF8.GetBytes(data)
            message.ID = 0
            StreamMessage(message)

            Dim ts As TimeSpan = DateTime.Now - gProgStartTime

            If ts.TotalMinutes < 5 Then
                SendDeviceChangeAll()
            End If

        Catch ex As Exception
            Console.WriteLine("Error in RegisterHS: " + ex.Message)
        End Try
    End Sub

    Public Function AwaitData(ByVal info As ConnectionInfo) As Boolean
        Try
            info._Stream.BeginRead(_Buffer, 0, _Buffer.Length, New AsyncCallback(AddressOf DoReadDataTunnel), Me)  ' Start listening for more data
        Catch ex As Exception

        End Try


    End Function
    Private Sub DoReadDataTunnel(ByVal result As IAsyncResult)
        Dim info As ConnectionInfo
        info = CType(result.AsyncState, ConnectionInfo)
        Dim totallen As Integer = 0
        Dim arrpos As Integer = 0
        Dim bindata As Byte()


        Try

            If gInShutDown = True Then
                Exit Sub
            End If

            info._LastReadLength = info.Stream.EndRead(result)

            If info._LastReadLength > 0 Then

                ReDim bindata(info._LastReadLength - 1)
                Array.Copy(info._Buffer, bindata, info._LastReadLength)

                info.BytesList.Add(bindata)


ProcessBytes:
                totallen = 0
                For Each b In info.BytesList
                    totallen += b.Length
                Next
                Dim fulldata(totallen - 1) As Byte
                arrpos = 0
                For Each b In info.BytesList
                    Array.Copy(b, 0, fulldata, arrpos, b.Length)
                    arrpos += b.Length
                Next


                If strlen = 0 Then
                    If fulldata.Length >= 6 Then
                        If fulldata(0) = 253 And fulldata(1) = 254 Then
                            strlen = System.BitConverter.ToInt32(fulldata, 2)
                        Else
                            Console.WriteLine("Should have header, but header is actually: " + fulldata(0).ToString("x2") + "-" + fulldata(1).ToString("x2"))
                        End If
                    End If
                End If


                If strlen > 0 Then
                    If fulldata.Length = 6 + strlen Then
                        ' all data has arrived, complete message
                        Try
                            info.BytesList.Clear()
                            Dim databytes() As Byte
                            ReDim databytes(strlen - 1)
                            Array.Copy(fulldata, 6, databytes, 0, strlen)
                            ProcessTunnelData(databytes, info)
                        Catch ex As Exception
                            Console.WriteLine("Error in DoReadDataTunnel (1): " + ex.Message)
                        End Try
                        strlen = 0
                    ElseIf fulldata.Length > 6 + strlen Then
                        ' message complete, another command began
                        Try
                            Dim databytes() As Byte
                            ReDim databytes(strlen - 1)
                            Array.Copy(fulldata, 6, databytes, 0, strlen)
                            Dim nextbytes() As Byte
                            ReDim nextbytes(fulldata.Length - (6 + strlen) - 1)
                            Array.Copy(fulldata, 6 + strlen, nextbytes, 0, fulldata.Length - (6 + strlen))
                            info.BytesList.Clear()
                            info.BytesList.Add(nextbytes)
                            ProcessTunnelData(databytes, info)
                        Catch ex As Exception
                            Console.WriteLine("Error in DoReadDataTunnel (2): " + ex.Message)
                        End Try
                        strlen = 0
                        GoTo ProcessBytes
                    End If

                End If

                info.AwaitData(info)
            Else
                Try
                    info.Client.Close()
                Catch

                End Try
            End If


        Catch ex As Exception
            Console.WriteLine("Error in DoReadDataTunnel: " + ex.Message)
        End Try
    End Sub

    Public Sub ProcessTunnelData(ByVal bytes As Byte(), ByVal info As ConnectionInfo)
        Dim message As New NewTunnelMessage
        Try
            Dim ms As New MemoryStream(bytes)
            ms.Position = 0 ' set the pointer in the stream to read back the data.
            Dim searil As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            searil.Binder = New TunnelMessageBinder
            message = searil.Deserialize(ms)
            If Not message.version = 1 Then
                WriteMon("Error", "This version of HomeSeer is not compatible with the current version of MyHS, cannot connect. Expected version 1, got version " + message.version.ToString)
                _Client.Close()
                Exit Sub
            End If

            If Not message Is Nothing Then
                If Not message.Data Is Nothing Then
                    Try
                        Dim ae As New AES("YOUR_TUNNEL_KEY")
                        message.Data = ae.DecryptToBytes(message.Data)
                    Catch ex As Exception
                        Console.WriteLine("Error decrypting tunnel data: " + ex.Message)
                    End Try

                End If
                LastReadTime = DateTime.Now
                Select Case message.Command
                    Case ETunnelCommand.NULL, CType(15, ETunnelCommand)

                    Case ETunnelCommand.JSONResponse
                        Try
                            Dim js As String = System.Text.Encoding.UTF8.GetString(message.Data)
                            Dim jsonsettings As New JsonSerializerSettings
                            jsonsettings.TypeNameHandling = TypeNameHandling.Auto

                            Dim jsonrequest As ConnectionInfo.jsonresponse = JsonConvert.DeserializeObject(Of ConnectionInfo.jsonresponse)(js, jsonsettings)

                            Select Case jsonrequest.request
                                Case "subscriptionrequest"
                                    js = jsonrequest.response_json
                                    SubscriptionReturn = JsonConvert.DeserializeObject(Of ConnectionInfo.SubscriptionInfo)(js, jsonsettings)
                                Case "backupfileslistrequest"
                                    js = jsonrequest.response_json
                                    BackupFilesListReturn = JsonConvert.DeserializeObject(Of ConnectionInfo.BackupFilesList)(js, jsonsettings)
                                Case "backupfilepreprequest"
                                    js = jsonrequest.response_json
                                    BackupFilePrepReturn = JsonConvert.DeserializeObject(Of ConnectionInfo.BackupFilePrepResponse)(js, jsonsettings)
                            End Select

                        Catch ex As Exception
                            WriteMon(ELogType.Error, "HomeSeer", "Error handling JSON response from MyHS: " + ex.Message)
                        End Try

                    Case ETunnelCommand.FileAck
                        Try
                            Dim js As String = System.Text.Encoding.UTF8.GetString(message.Data)
                            Dim jsonsettings As New JsonSerializerSettings
                            jsonsettings.TypeNameHandling = TypeNameHandling.Auto
                            Dim ack As ConnectionInfo.file_upload = JsonConvert.DeserializeObject(Of ConnectionInfo.file_upload)(js, jsonsettings)
                            LastChunkAck = ack.chunk
                            LastChunkStatus = ack.Status


                        Catch ex As Exception
                        End Try
                    Case ETunnelCommand.Ack
                        RegisterHS()
                        WriteMon("Info", "System connected to MyHS Service successfully with license ID " + clsRegister.GetLicenseID("valbedex").ToString + ".")
                        info.WaitingForAck = False
                        RegisteredLicenseOK = True
                    Case ETunnelCommand.CreateHSTouchUser

                        Dim user As String = ""
                        Dim pass As String = ""
                        Dim str As String = System.Text.Encoding.UTF8.GetString(message.Data)
                        If Not str Is Nothing Then
                            If str.Contains(":") = True Then

                                user = str.Split(":")(0)
                                pass = str.Split(":")(1)

                                If gMyHSAutoCreateHSTouchUsers = True Then
                                    If CheckUserExists(user, pass) = False Then
                                        Dim usr As New Users
                                        usr.username = user.Trim
                                        usr.password = pass.Trim
                                        usr.Rights = USER_NORMAL
                                        WriteMon("Info", "The user " + user + ", was added to the system due to a login from HSTouch through MyHS. This feature may be disabled in setup.")
                                        AddUser(usr)
                                    End If
                                Else
                                    WriteMon("Warning", "A request to create the HSTouch user " + user + " was denied due to the auto creation of HSTouch users being disabled in setup.")
                                End If

                            End If
                        End If


                    Case ETunnelCommand.CloseConnectionHSTouch
                        Try

                            If _HSTouchServerClients.ContainsKey(message.ID) Then

                                Dim conn As WebServerConnectionInfo = _HSTouchServerClients(message.ID)
                                If Not conn Is Nothing Then
                                    conn.Client.Close()
                                    Try
                                        Dim d As WebServerConnectionInfo = Nothing
                                        _HSTouchServerClients.TryRemove(message.ID, d)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If


                        Catch ex As Exception

                        End Try

                    Case ETunnelCommand.OpenConnectionHStouch
                        id = message.ID
                        Try
                            Dim conn = New WebServerConnectionInfo
                            conn.Client = New TcpClient(gHostIP, 10200)
                            conn.Client.ReceiveTimeout = 120000
                            conn.Client.SendTimeout = 60000
                            conn.Client.NoDelay = True
                            Dim st As NetworkStream = conn.Client.GetStream()
                            conn.Stream = st
                            conn.id = message.ID
                            conn.info = Me
                            conn.IsHSTouch = True
                            _HSTouchServerClients.TryAdd(message.ID, conn)
                            st.BeginRead(conn.Buffer, 0, conn.Buffer.Length, New AsyncCallback(AddressOf DoReadData), conn) 'Start listening for more data
                        Catch ex As Exception
                            Dim rt2 As New NewTunnelMessage
                            rt2.Command = ETunnelCommand.DataHSTouch
                            rt2.Data = System.Text.Encoding.UTF8.GetBytes("Error connecting to HSTouch Server, is HSTouch enabled in HomeSeer?")
                            rt2.ID = message.ID
                            StreamMessage(rt2)
                        End Try

                    Case ETunnelCommand.DataHSTouch
                        Try
                            Dim conn As WebServerConnectionInfo = _HSTouchServerClients(message.ID)
                            If Not conn Is Nothing Then
                                If Not conn.Client Is Nothing Then
                                    Dim st As NetworkStream = conn.Client.GetStream()
                                    SyncLock conn.StreamLock
                                        st.Write(message.Data, 0, message.Data.Length)
                                    End SyncLock
                                End If
                            End If
                        Catch ex As Exception
                            Dim rt2 As New NewTunnelMessage
                            rt2.Command = ETunnelCommand.DataHSTouch
                            rt2.Data = System.Text.Encoding.UTF8.GetBytes("Error connecting to HSTouch Server, is HSTouch enabled in HomeSeer?")
                            rt2.ID = message.ID
                            StreamMessage(rt2)
                        End Try


                    Case ETunnelCommand.CloseConnection
                        Try

                            If _HSWebServerClients.ContainsKey(message.ID) Then

                                Dim conn As WebServerConnectionInfo = _HSWebServerClients(message.ID)
                                If Not conn Is Nothing Then
                                    If Not conn.Client Is Nothing Then conn.Client.Close()
                                    Try
                                        Dim d As WebServerConnectionInfo = Nothing
                                        _HSWebServerClients.TryRemove(message.ID, d)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If


                        Catch ex As Exception

                        End Try
                    Case ETunnelCommand.OpenConnection
                        id = message.ID
                        Try
                            Dim conn = New WebServerConnectionInfo
                            conn.id = message.ID
                            conn.state.MYHSClientID = message.ID
                            conn.info = Me
                            If Not message.Data Is Nothing Then
                                'Authenticate user here
                                Try
                                    Dim str As String = System.Text.Encoding.Default.GetString(message.Data)
                                    Dim user As String = str.Split(":")(0)
                                    Dim pass As String = str.Split(":")(1)

                                    CheckUser(user, pass)
                                Catch ex As Exception
                                End Try
                            End If

                            _HSWebServerClients.TryAdd(message.ID, conn)

                        Catch ex As Exception
                            Console.WriteLine("Error connecting to HS Web Server:" + ex.Message)
                        End Try

                    Case ETunnelCommand.Data
                        Dim str As String = ""

                        str = System.Text.Encoding.UTF8.GetString(message.Data)

                        If str.Contains("registertriggerurl") Then
                            Try
                                str = str.Split(vbCr)(0)
                                str = str.Substring(str.IndexOf(" ")).Trim
                                str = str.Substring(0, str.IndexOf(" "))

                                Dim prms = System.Web.HttpUtility.ParseQueryString(str)
                                If Not prms("devref") Is Nothing Then
                                    Dim devref As String = prms("devref")
                                    Try
                                        Dim dev As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(devref)
                                        If Not dev Is Nothing Then

                                            dev.dvMISC_Set(2048)
                                            If (gDebug And DEBUG_JSON) = DEBUG_JSON Then
                                                WriteMon("JSON", "A URL callback has been registered through MyHS, dvref: " + devref.ToString)
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                            Catch

                            End Try
                        End If


                        Try

                            Dim conn As WebServerConnectionInfo = _HSWebServerClients(message.ID)
                            If Not conn Is Nothing Then

                                If Not conn.state Is Nothing AndAlso conn.state.IsWebSocketTerminal = True Then
                                    conn.state.QueueMyHSWebSocketData(message.Data)
                                    Return
                                End If

                                str = Global_Utils.ByteArrayToString(message.Data, message.Data.Length)

                                conn.state.bytesRead = message.Data.Length

                                Dim ctx As New WebServerReadContext
                                ctx.content = str
                                ctx.state = conn.state
                                fDEBUG_THREADPOOL("In MyHS Connection tunnel data launchning thread to process web data")
                                Threading.ThreadPool.QueueUserWorkItem(AddressOf ServerRead, ctx)

                            End If
                        Catch ex As Exception
                            Console.WriteLine("Error in Tunnel Command Data: " + ex.Message)
                        End Try

                    Case Else
                        Console.WriteLine("Unknown tunnel command: " + message.Command.ToString)

                End Select
            End If
        Catch ex As Exception
            Console.WriteLine("Error deserializing data:" + ex.Message)
            Try
                _Client.Close()
            Catch

            End Try

        End Try
    End Sub

    Private Sub ServerRead(ByVal state As Object)
        Dim ctx As WebServerReadContext = TryCast(state, WebServerReadContext)
        If ctx IsNot Nothing AndAlso ctx.state IsNot Nothing Then
            gWebServer.ServerRead(ctx.content, ctx.state)
        End If
    End Sub
    Public Sub Close()
        Try
            ErrorConnecting = True
            RegisteredLicenseOK = False
            If Not FileUploadThread Is Nothing Then
                Try
                    FileUploadThread.Abort()
                Catch
                End Try
            End If


            If Not _Client Is Nothing Then
                _Client.Close()
            End If
            _Client = Nothing
            _Stream = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Public Sub StreamMessage(ByVal message As NewTunnelMessage)

        SyncLock _StreamLock
            Try
                Dim sendarr() As Byte
                If Not message.Data Is Nothing Then
                    Dim ae As New AES("YOUR_TUNNEL_KEY")
                    Try
                        message.Data = ae.Encrypt(message.Data)
                    Catch ex As Exception
                        Console.WriteLine("Error encrypting tunnel data: " + ex.Message)
                    End Try

                End If
                Dim ms As New MemoryStream
                Dim searial As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                searial.Serialize(ms, message)

                sendarr = ms.ToArray()

                Dim headerbytes(1) As Byte
                headerbytes(0) = 253
                headerbytes(1) = 254

                If Not _Stream Is Nothing Then

                    Dim ms2 As New MemoryStream
                    ms2.Write(headerbytes, 0, 2)

                    Dim lengthbytes() As Byte = BitConverter.GetBytes(sendarr.Length)
                    ms2.Write(lengthbytes, 0, 4)

                    ms2.Write(sendarr, 0, sendarr.Length)

                    Dim sendbytes() As Byte
                    sendbytes = ms2.ToArray()

                    _Stream.Write(sendbytes, 0, sendbytes.Length)

                End If
            Catch ex As Exception
                WriteMon("Warning", "Error serializing myhs data: " + ex.Message)
                Close()
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Pending device changes for MyHS.  When All is set, MyHS
    ''' treats every listed device as a change.
    ''' </summary>
    Dim DC As New TunnelCommands.DeviceChangeList

    Private device_change_lock As New Object

    Private DeviceChangeQueueTH As System.Threading.Thread

    Public Sub SendDeviceChangeAll()
        Try

            SyncLock (device_change_lock)
            DC.All = True

            DC.License = clsRegister.GetLicenseID("valbedex").ToString
            Dim en As clsDeviceEnumeration = Scheduler.Global_Utils.DV_Request(DeviceList_Request.Get_Enumerator, "")


            Dim dv As DeviceClass
            Do While Not en.Finished
                dv = en.GetNext
                If Not dv Is Nothing Then
                    If dv.HSRelationship = Enums.eRelationship.Parent_Root And CheckDeviceOkToReport(dv, dv.HSDevValue) Then

                        Dim di As New TunnelCommands.DeviceChangeListItem
                        di.ref = dv.HSRef
                        di.OldValue = 0
                        di.NewValue = dv.HSDevValue
                        di.ChangeTime = dv.HSLast_Change
                        DC.Devices.Add(di)
                    ElseIf dv.HSRelationship = Enums.eRelationship.Parent_Root Then
                        For Each d In dv.HSAssociatedDevices
                            Try
                                Dim adv As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(d)
                                If Not adv Is Nothing Then
                                    If CheckDeviceOkToReport(adv, adv.HSDevValue) Then
                                        Dim di As New TunnelCommands.DeviceChangeListItem
                                        di.ref = adv.HSRef
                                        di.OldValue = 0
                                        di.NewValue = adv.HSDevValue
                                        di.ChangeTime = adv.HSLast_Change
                                        DC.Devices.Add(di)
                                    End If

                                End If
                            Catch

                            End Try
                        Next
                    End If


                End If
            Loop
            End SyncLock

            SendDeviceChange()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only use this when reporting device changes to devices which HAVE been changed in MyHS.  
    ''' This requires that we report the old value and the new value.
    ''' </summary>
    Private Sub QueueDeviceChange(ByRef dv As DeviceClass, newval As Double, oldval As Double)
        Try


            If Not CheckDeviceOkToReport(dv, newval) Then
                Exit Sub
            End If


            SyncLock (device_change_lock)

                Dim stobj As CAPI.CAPIStatus
                For Each di As TunnelCommands.DeviceChangeListItem In DC.Devices
                    If di.ref = dv.HSRef Then

                        di.OldValue = oldval
                        di.NewValue = newval
                        di.ChangeTime = dv.HSLast_Change
                        stobj = CAPICode.CAPIGetStatus(dv)
                        If Not stobj.StatusHTML = "" Then
                            di.status = stobj.StatusHTML
                        Else
                            di.status = stobj.Status
                        End If
                        Exit Sub
                    End If
                Next


                Dim item As New TunnelCommands.DeviceChangeListItem
                DC.License = clsRegister.GetLicenseID("valbedex").ToString
                DC.All = False

                item.ref = dv.HSRef
                item.OldValue = oldval
                item.NewValue = newval
                item.ChangeTime = dv.HSLast_Change
                stobj = CAPICode.CAPIGetStatus(dv)
                If Not stobj.StatusHTML = "" Then
                    item.status = stobj.StatusHTML
                Else
                    item.status = stobj.Status
                End If
                If (gDebug And DEBUG_MYHS) = DEBUG_MYHS Then
                    WriteMon(ELogType.Debug, "HomeSeer", "Adding device " + dv.HSRef.ToString + " to device change queue for sending to MyHS...")
                End If

                DC.Devices.Add(item)


            End SyncLock

            If DeviceChangeQueueTH Is Nothing Then
                DeviceChangeQueueTH = New System.Threading.Thread(AddressOf DeviceChangeQueueProc)
                DeviceChangeQueueTH.Name = "Device Change Thread"
                DeviceChangeQueueTH.Start()
            End If
        Catch ex As Exception
            Console.WriteLine("Error in QueueDeviceChange: " + ex.Message)
        End Try
    End Sub

    Private Function CheckDeviceOkToReport(ByRef dv As DeviceClass, ByVal newval As Double) As Boolean
        Try

            ' If it is anything but a parent or stand-alone device
            ' we shouldn't report it.  We don't want to queue up messages
            ' to MyHS for devices on other systems or other managed HomeSeer
            ' systems.  They will get the reports themselves.
            If Not dv.dvMISC_Check(Enums.dvMISC.ECHOSH) And Not dv.dvMISC_Check(Enums.dvMISC.GOOGLE) Then
                If (dv.HSRelationship = Enums.eRelationship.Child) Then
                    Dim pdev As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(dv.HSAssociatedDevices(0))
                    If Not pdev Is Nothing Then
                        If Not pdev.dvMISC_Check(Enums.dvMISC.ECHOSH) And Not pdev.dvMISC_Check(Enums.dvMISC.GOOGLE) Then
                            ' its a device on another system in most cases, don't report it.
                            Return False
                        End If
                    End If
                End If
            End If

            Dim ctrls As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv.HSRef, True)
            For Each c As CAPI.CAPIControl In ctrls
                If c.ControlUse Then
                    Return True
                End If
            Next

            Dim dv2 As List(Of HomeSeer.PluginSdk.Devices.StatusGraphic) = hsiface.GetStatusGraphicsByRef(dv.HSRef)
            If dv2.Count > 0 Then
                For Each stat In dv2
                    Dim chgst As VSVGPairs.VGPair = ZenmeTo.Devices.Util.Graphics.ToLegacyVgPair(stat)
                    If Not chgst Is Nothing Then ZenmeTo.Devices.Util.Controls.ToStatusOnlyVsPair(chgst)
                    If stat.ControlUse Then
                        Return True
                    End If
                Next
            End If

            Return False

        Catch ex As Exception
            Console.WriteLine("Error in CheckDeviceOkToReport: " + ex.Message)
        End Try

    End Function

    Private Sub DeviceChangeQueueProc()

        Do

            Threading.Thread.Sleep(2000)

            Try
                SendDeviceChange()
            Catch ex As Exception
                Console.WriteLine("Error in DeviceChangeQueueTH: " + ex.Message)
            End Try

        Loop

    End Sub


    Private Sub SendDeviceChange()
        Try


            If DC.Devices.Count = 0 Then Exit Sub

            Dim sendstr As String = ""
            Dim x As Integer = DC.Devices.Count
            Dim str As String = ""

            If (gDebug And DEBUG_MYHS) = DEBUG_MYHS Then
                x = DC.Devices.Count
            End If

            Dim settings As New Newtonsoft.Json.JsonSerializerSettings
            settings.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat

            SyncLock (device_change_lock)

                Dim slist As New List(Of String)
                For Each d In DC.Devices
                    slist.Add(d.ref.ToString)
                Next
                str = String.Join(",", slist)

                sendstr = JsonConvert.SerializeObject(DC, settings)
                DC.Devices.Clear()
            End SyncLock

            If sendstr <> "" Then

                If (gDebug And DEBUG_MYHS) = DEBUG_MYHS Then
                    WriteMon(ELogType.Debug, "HomeSeer", "Sending device changes to MyHS, total devices: " & x)
                    WriteMon(ELogType.Debug, "HomeSeer", "Devices: " + str)
                End If

                Dim message As New NewTunnelMessage
                message.Command = ETunnelCommand.DeviceChangeVoice
                message.Data = System.Text.Encoding.UTF8.GetBytes(sendstr)
                Try
                    StreamMessage(message)
                Catch ex As Exception
                    Console.WriteLine("Error reporting DeviceChangeVoice to tunnel, StreamMessage: " + ex.Message)
                End Try

            End If
        Catch ex As Exception
            Console.WriteLine("Error in SendDeviceChange: " + ex.Message)
        End Try

    End Sub

    Public Sub DeviceChange(ByRef dv As DeviceClass, ByVal newval As Double, ByVal oldval As Double)

        QueueDeviceChange(dv, newval, oldval)


        If dv.dvMISC_Check(2048) Then
            Dim message As New NewTunnelMessage
            message.Command = ETunnelCommand.DeviceChange
            message.Data = System.Text.Encoding.UTF8.GetBytes(dv.HSRef.ToString + "," + newval.ToString + "," + oldval.ToString)
            If (gDebug And DEBUG_MYHS) = DEBUG_MYHS Then
                WriteMon("DEBUG MYHS", "Sending device change notification to MyHS for device: " + dv.HSRef.ToString + "," + newval.ToString + "," + oldval.ToString)
            End If
            Try
                StreamMessage(message)
            Catch ex As Exception
                Console.WriteLine("Error reporting DeviceChange to tunnel, StreamMessage: " + ex.Message)
            End Try
        End If
    End Sub

    Private Class file_upload

        Public FileName As String = ""
        Public md5sum As String = ""
        Public chunk As Integer
        Public Status As file_status
        Public Data() As Byte
    End Class

    Private Const CHUNK_SIZE As Integer = 100000

    Public Function FileUpload(ByVal fname As String, ByVal md5sum As String) As Boolean
        Try
            Dim timer As New Stopwatch
            timer.Start()
            Dim message As New NewTunnelMessage
            message.Command = ETunnelCommand.AppendFile
            Dim settings As New JsonSerializerSettings
            Dim f As New file_upload
            f.FileName = IO.Path.GetFileName(fname)
            f.md5sum = MD5Gen(fname)

            Dim fd = New FileInfo(fname)
            Dim fl As Long = fd.Length

            If fl > 100000 Then
                'will send in data chunks
                f.chunk = 1
                Dim totbytes As Long = 0
                Dim buffer(CHUNK_SIZE - 1) As Byte
                Using fs As New FileStream(fname, FileMode.Open)

                    Dim read As Integer = 0
                    Do
                        read = fs.Read(buffer, 0, CHUNK_SIZE)
                        totbytes += read
                        If read < CHUNK_SIZE Or read = 0 Or totbytes = fl Then
                            f.chunk = -1
                            ReDim Preserve buffer(read - 1)
                        End If
                        f.Data = buffer

                        Dim jsonstr As String = JsonConvert.SerializeObject(f, settings)
                        message.Data = System.Text.Encoding.UTF8.GetBytes(jsonstr)
                        LastChunkAck = -1000
                        LastChunkStatus = file_status.NO_STATUS
                        StreamMessage(message)

                        Dim chunktimer As New Stopwatch
                        chunktimer.Start()
                        Do

                            If chunktimer.ElapsedMilliseconds > 10000 Then
                                Console.WriteLine("Error, no ACK for file upload after waiting 10 seconds")
                                Return False
                            End If
                            Threading.Thread.Sleep(50)

                            If Not LastChunkStatus = file_status.NO_STATUS Then
                                If LastChunkStatus = file_status.CHECKSUM_ERROR Then
                                    Console.WriteLine("Error uploading data chunk to myhs, checksum error, aborting")
                                    Return False
                                Else
                                    If Not LastChunkAck = f.chunk Then
                                        If LastChunkAck = -1000 Then

                                        Else
                                            Return False
                                        End If
                                    Else
                                        Exit Do
                                    End If

                                End If

                            End If
                        Loop

                        f.chunk += 1

                    Loop Until totbytes = fl
                End Using

            Else
                f.chunk = 0
                f.Data = IO.File.ReadAllBytes(fname)
                Dim jsonstr As String = JsonConvert.SerializeObject(f, settings)
                message.Data = System.Text.Encoding.UTF8.GetBytes(jsonstr)
                LastChunkAck = -1000
                StreamMessage(message)
                Dim acktimer As New Stopwatch
                acktimer.Start()
                Do
                    If acktimer.ElapsedMilliseconds > 10000 Then
                        Console.WriteLine("Error, no ACK for file upload after waiting 10 seconds")
                        Return False
                    End If
                    Threading.Thread.Sleep(100)

                    If Not LastChunkAck = f.chunk Then
                        If LastChunkAck = -1000 Then

                        Else
                            Return False
                        End If
                    Else
                        Exit Do
                    End If

                Loop
            End If

            Try
                IO.File.Delete(fname)
            Catch

            End Try
            timer.Stop()
            Console.WriteLine("Done uploading file " + fname + " Time: " + timer.ElapsedMilliseconds.ToString + " MS")
            Return True
        Catch ex As Exception
            Console.WriteLine("Error uploading files to MyHS: " + ex.Message)
            Return False
        End Try

    End Function

    Public BackupUploadStatus As String = ""
    Private Sub FileUploadProc()
        Dim file_array As IEnumerable(Of String)
        Do
            Threading.Thread.Sleep(30000)


            If clsRegister.GetLicenseID("valbedex") <> 0 Then
                If RegisteredLicenseOK = True And ErrorConnecting = False Then
                    Try

                        file_array = Directory.EnumerateFiles(FixPath(gExePath & "\html\uploads\"), "*.json")
                        If file_array.Count > 0 Then

                            BackupUploadStatus = "Syncing with Cloud"

                            For Each fi As String In file_array

                                Try

                                    Dim filedata As String = File.ReadAllText(fi)
                                    Dim settings As New JsonSerializerSettings
                                    settings.TypeNameHandling = TypeNameHandling.Auto
                                    Dim x As HSPI_HSTOUCH.FoscamFinder.FileDesc = JsonConvert.DeserializeObject(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)(filedata, settings)

                                    Dim fn As String = FixPath(gExePath & "\html\uploads\" & x.Filename)
                                    If File.Exists(fn) Then
                                        If (gDebug And DEBUG_MYHS) = DEBUG_MYHS Then
                                            WriteMon(ELogType.Info, "HomeSeer", "Uploading file to MyHS: " + fn)
                                        End If
                                        If FileUpload(fn, x.md5sum) Then
                                            If Not FileUpload(fi, x.md5sum) Then
                                                FileUpload(fi, x.md5sum)
                                            End If

                                        End If
                                    End If

                                Catch ex As Exception
                                    WriteMon(ELogType.Error, "HomeSeer", "Unable to process json file for upload to myhs: " + ex.Message)
                                End Try

                            Next

                            BackupUploadStatus = "Cloud Sync Complete"

                        End If

                    Catch ex As Exception
                        Console.WriteLine("Error enumerating files for MyHS upload: " + ex.Message)
                    End Try
                End If
            End If

        Loop Until gInShutDown = True
    End Sub

    ''' <summary>
    ''' JSON formats and communication structures to MyHS
    ''' </summary>
    Private JSONRequestID As Integer = 7000
    Private LastGoodSubscriptionReturn As SubscriptionInfo = Nothing
    Public Sub SubscriptionRequest(ByVal wait As Boolean)
        Try
            SubscriptionReturn = Nothing
            Dim message As New NewTunnelMessage
            message.Command = ETunnelCommand.JSONRequest
            JSONRequestID += 1
            message.ID = JSONRequestID      'response correlation
            Dim settings As New JsonSerializerSettings
            Dim json As String = JsonConvert.SerializeObject(New jsonrequest With {.request = "subscriptionrequest"}, settings)
            message.Data = System.Text.Encoding.UTF8.GetBytes(json)
            StreamMessage(message)
            If wait Then
                Dim timeout As New Stopwatch
                timeout.Start()
                Do
                    Threading.Thread.Sleep(100)
                Loop Until Not SubscriptionReturn Is Nothing Or timeout.ElapsedMilliseconds >= 15000
            End If
            If SubscriptionReturn Is Nothing Then
                SubscriptionReturn = LastGoodSubscriptionReturn
            Else
                LastGoodSubscriptionReturn = SubscriptionReturn
            End If
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", "Error retrieving subscription request(2): " + ex.Message)
        End Try
    End Sub

    Public Function BackupFilesListRequest() As BackupFilesList
        Try
            BackupFilesListReturn = Nothing
            Dim message As New NewTunnelMessage
            message.Command = ETunnelCommand.JSONRequest
            JSONRequestID += 1
            message.ID = JSONRequestID      'response correlation
            Dim settings As New JsonSerializerSettings
            Dim json As String = JsonConvert.SerializeObject(New jsonrequest With {.request = "backupfileslistrequest"}, settings)
            message.Data = System.Text.Encoding.UTF8.GetBytes(json)
            StreamMessage(message)
            Dim timeout As New Stopwatch
            timeout.Start()
            Do
                Threading.Thread.Sleep(100)
            Loop Until Not BackupFilesListReturn Is Nothing Or timeout.ElapsedMilliseconds >= 10000
            If Not BackupFilesListReturn Is Nothing Then
                Return BackupFilesListReturn
            Else    'return a default empty response list
                Return New BackupFilesList
            End If
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", "Error retrieving backup files list request(2): " + ex.Message)
        End Try
        Return New BackupFilesList
    End Function

    Public Enum eBackupFilePrepResponse As Integer
        OK = 1
        FILE_NOT_FOUND = 2
        OTHER_ERROR = 3
    End Enum
    Public Function BackupFilePrepRequest(filename As String) As eBackupFilePrepResponse
        Try
            BackupFilePrepReturn = Nothing
            Dim message As New NewTunnelMessage
            message.Command = ETunnelCommand.JSONRequest
            JSONRequestID += 1
            message.ID = JSONRequestID      'response correlation
            Dim settings As New JsonSerializerSettings
            Dim payload As New json_request_prep_file With {.filename = filename}
            Dim request As New jsonrequest With {.request = "backupfilepreprequest", .request_json = JsonConvert.SerializeObject(payload, settings)}
            Dim json As String = JsonConvert.SerializeObject(request, settings)
            message.Data = System.Text.Encoding.UTF8.GetBytes(json)
            StreamMessage(message)
            Dim timeout As New Stopwatch
            timeout.Start()
            Do
                Threading.Thread.Sleep(100)
            Loop Until Not BackupFilePrepReturn Is Nothing Or timeout.ElapsedMilliseconds >= 10000
            Return BackupFilePrepReturn.response
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", "Error retrieving backup files list request(2): " + ex.Message)
        End Try
        Return eBackupFilePrepResponse.OTHER_ERROR
    End Function

    Private Sub DoReadData(ByVal result As IAsyncResult)
        Try

            Dim conn As WebServerConnectionInfo = CType(result.AsyncState, WebServerConnectionInfo)
            ' Get the latest state object associated with this client.

            If conn Is Nothing Then Exit Sub

            ' Get the associated network stream. 

            If conn.Client Is Nothing Then Exit Sub

            If conn.Stream Is Nothing Then Exit Sub
            ' Determine how many bytes were read.
            If Not conn.Stream.CanRead Then Exit Sub
            conn.LastReadLength = conn.Stream.EndRead(result)
            Dim message As New NewTunnelMessage
            If conn.LastReadLength > 0 Then

                Dim bindata(conn.LastReadLength - 1) As Byte
                Array.Copy(conn.Buffer, bindata, conn.LastReadLength)

                ' send date out of tunnel spout
                message = New NewTunnelMessage
                If conn.IsHSTouch Then
                    message.Command = ETunnelCommand.DataHSTouch
                Else
                    message.Command = ETunnelCommand.Data
                End If
                message.ID = conn.id
                message.Data = bindata
                Try
                    conn.info.StreamMessage(message)
                Catch ex As Exception
                    Console.WriteLine("Error in DoReadData, StreamMessage: " + ex.Message)
                End Try
                GoTo read

            End If

            ' client disconnected
            conn.Client.Close()
            ' send close to the other side
            message = New NewTunnelMessage
            If conn.IsHSTouch Then
                message.Command = ETunnelCommand.CloseConnectionHSTouch
            Else
                message.Command = ETunnelCommand.CloseConnection
            End If
            message.ID = conn.id
            Try
                conn.info.StreamMessage(message)
            Catch ex As Exception
                Console.WriteLine("Error in DoReadData, StreamMessage: " + ex.Message)
            End Try
            Return

read:       Try
                If conn.Client.Connected Then
                    conn.Stream.BeginRead(conn.Buffer, 0, conn.Buffer.Length, New AsyncCallback(AddressOf DoReadData), conn) 'Start listening for more data
                End If
            Catch ex As Exception
                Console.WriteLine("Error in DoReadData, BeginRead: " + ex.Message)
            End Try

        Catch ex As Exception
            Console.WriteLine("Error in DoReadData: " + ex.Message)
        End Try
    End Sub

    Public Class SubscriptionInfo
        Public sbs_id As Integer
        Public LoginID As Integer
        Public sbtID As String = ""
        Public Name As String = ""
        Public Systems As Integer
        Public Users As Integer
        Public Cameras As Integer
        Public TimeSpan As Integer
        Public CanManage As Integer
        Public CanFilter As Integer
        Public StoreageSize As Integer
        Public Bandwidth As Integer
        Public BackupInterval As eBackupInterval    '0=no backup, 1=monthly, 2=weekly, 3=daily
        Public CostPer As String = ""                 'Monthly cost
        Public CostInterval As eCostInterval         '0=monthly, 1=yearly
        Public Enabled As Integer                   '0=is not enabled, any other value is enabled
        Public DateSubscribed As String = ""
        Public DateRenewed As String = ""
        Public TunnelServer As String = ""
        Public BackupIntervalValue As Integer
        Public BackupIntervalTime As String = ""
    End Class

    Private Class jsonrequest
        Public request As String = ""
        Public request_json As String = ""
    End Class

    Private Class jsonresponse
        Public request As String = ""
        Public response_json As String = ""
    End Class

    Public Class BackupFilesList
        Public files As List(Of BackupFilesListItem)
    End Class

    Public Class BackupFilesListItem
        Public filename As String
        Public filedate As DateTime
    End Class

    Public Class json_request_prep_file
        Public filename As String = ""
    End Class

    Public Class BackupFilePrepResponse
        Public response As eBackupFilePrepResponse
    End Class

    Public Enum eBackupInterval
        NoBackup = 0
        Monthly = 1
        Weekly = 2
        Daily = 3
    End Enum

    Public Enum eCostInterval As Integer
        Monthly = 0
        Yearly = 1
    End Enum

    Public Enum file_status As Integer
        NO_STATUS
        OK
        CHECKSUM_ERROR
    End Enum

    ''' <summary>
    ''' Limits tunnel deserialization to TunnelMessage and the types its fields are made of.
    ''' </summary>
    Private NotInheritable Class TunnelMessageBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        Private Shared ReadOnly KnownTypes As Dictionary(Of String, Type) = CollectTypes(GetType(NewTunnelMessage), New Dictionary(Of String, Type))

        Private Shared Function CollectTypes(ByVal t As Type, ByVal found As Dictionary(Of String, Type)) As Dictionary(Of String, Type)
            If t Is Nothing OrElse t.FullName Is Nothing OrElse found.ContainsKey(t.FullName) Then Return found
            found.Add(t.FullName, t)
            If t.IsArray Then Return CollectTypes(t.GetElementType(), found)
            If t.IsGenericType Then
                For Each a As Type In t.GetGenericArguments()
                    CollectTypes(a, found)
                Next
            End If
            If t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Object) Then Return found
            Dim cur As Type = t
            Do While cur IsNot Nothing AndAlso cur IsNot GetType(Object)
                For Each fld As System.Reflection.FieldInfo In cur.GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.DeclaredOnly)
                    If Not fld.IsNotSerialized Then CollectTypes(fld.FieldType, found)
                Next
                cur = cur.BaseType
            Loop
            Return found
        End Function

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim t As Type = Nothing
            If typeName Is Nothing OrElse Not KnownTypes.TryGetValue(typeName, t) Then
                Throw New System.Runtime.Serialization.SerializationException("Unexpected type in tunnel message: " & typeName)
            End If
            Return t
        End Function
    End Class


End Class
End Namespace
