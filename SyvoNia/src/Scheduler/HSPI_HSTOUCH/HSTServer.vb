Imports BravoBexAPI
Imports SyvoNia
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Diagnostics

Namespace Scheduler.HSPI_HSTOUCH
    Partial Public Class HSTServer

        Public ClientTable As Hashtable ' contains a clientconnection class that references each socket connected



        Protected Sub HandleRcvCommandQ(ByVal Command_Args As Command_Data, ByRef sender As ClientConnection)
            Try

                If Command_Args.sender.Last_OK_Trans_ID = Command_Args.id Then
                    ReplySuccess(Command_Args)
                    WriteDebug("Warning Client command retry")
                    Exit Sub
                End If
                Select Case Command_Args.cmd_type.Trim.ToUpper
                    Case "CONNECT"
                        If Command_Args.cmd.ToUpper = "AUTHENTICATE" Then
                            Command_Args.sender.SendData(Command_Args.id & "|ok" & Chr(2))
                            Exit Sub
                        Else
                            If Command_Args.parms Is Nothing Then Command_Args.parms = ""
                            WriteDebug("CONNECT from client: " & Command_Args.parms.Trim)
                            Console.WriteLine("CONNECT from client: " & Command_Args.parms.Trim & " IP:" & sender.RemoteIPAddress.ToString)
                            If Command_Args.parms.Trim = "" Then
                                If gHSTouchLogConnections = True Then
                                    WriteMon("HSTouch Server", "Warning Client connect request without a client name.", "")
                                End If
                                Exit Sub ' invalid command, ignore
                            End If

                            Dim parts() As String
                            If Command_Args.parms.Trim.Contains(":") Then
                                parts = Split(Command_Args.parms.Trim, ":")
                                Command_Args.sender.Name = parts(0).Trim & ":" & parts(1).Trim
                                If gHSTouchLogConnections = True Then
                                    WriteMon("HSTouch Server", "Client " & parts(0).Trim & " (" & Command_Args.sender.RemoteIPAddress.ToString & "/" & Command_Args.sender.RemotePort.ToString & ") named " & parts(1).Trim & " has CONNECTED.")
                                End If
                                If UBound(parts) > 3 Then
                                    Command_Args.sender.Client_Type = parts(2).Trim
                                    Command_Args.sender.Client_Version = parts(3).Trim
                                    Command_Args.sender.Client_Platform = parts(4).Trim
                                    If Command_Args.sender.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer Then
                                        Try
                                            If Not ((parts(5) = "HS3") Or (parts(5) = "VALBEDEX")) Then
                                                WriteMon("HSTouch Server", "ERROR: The version of HSTouch Designer you are using to connect is not supported, please update your Designer.")
                                                Command_Args.sender.Disconnect()
                                            End If

                                        Catch ex As Exception
                                            WriteMon("HSTouch Server", "ERROR: The version of HSTouch Designer you are using to connect is not supported, please update your Designer.")
                                            Command_Args.sender.Disconnect()
                                        End Try
                                    Else
                                        Command_Args.sender.Speaker = New SpeakerClient
                                        If Command_Args.sender.Speaker IsNot Nothing Then
                                            Command_Args.sender.Speaker.client_ip = Command_Args.sender.RemoteIPAddress.ToString
                                            Command_Args.sender.Speaker.Init(parts(1).Trim)
                                            Command_Args.sender.Speaker.client_name = Command_Args.sender.Name
                                        End If
                                    End If 'designer or client
                                End If ' full connect declaration
                            Else
                                Command_Args.sender.Name = Command_Args.parms.Trim
                                If gHSTouchLogConnections = True Then
                                    WriteMon("HSTouch Server", "Client " & Command_Args.parms.Trim & " (" & Command_Args.sender.RemoteIPAddress.ToString & "/" & Command_Args.sender.RemotePort.ToString & ") has CONNECTED.")
                                End If
                            End If 'connect command has params
                        End If


                        Command_Args.sender.SendData(Command_Args.id & "|ok" & Chr(2)) ' acknowledge receipt of command
                        'disconnect and remove any other connections with this name and IP
                        SyncLock (ClientTable.SyncRoot)
                            Dim client As ClientConnection
                            Dim ce As Collections.DictionaryEntry
                            For Each ce In ClientTable
                                client = ce.Value
                                If client.Name = Command_Args.sender.Name And client.RemoteIPAddress.ToString = Command_Args.sender.RemoteIPAddress.ToString And client.ConnectionKey <> Command_Args.sender.ConnectionKey Then
                                    WriteDebug("This client was already connected, removing old connection.")
                                    Try
                                        client.Disconnect()
                                    Catch ex As Exception
                                    End Try
                                    ClientTable.Remove(client.ConnectionKey)
                                    Exit For
                                End If
                            Next
                        End SyncLock

                    Case "COMMAND", "COMMAND_NOACK"
                        ' parse the command
                        Command_Args.sRet = ""
                        Command_Args.parts = Split(Command_Args.cmd, vbTab)
                        WriteDebug("Client command: (" & Command_Args.sender.Name & ") REQ:" & Command_Args.parts(0).ToLower.Trim)

                        Select Case Command_Args.parts(0).ToLower.Trim

                            Case "recognize"
                                RecognitionPhrase(Command_Args)

                            Case "getcameras"
                                OtherCommand_CamerasGetList(Command_Args)

                            Case "getinisetting"
                                OtherCommand_GetINISetting(Command_Args)

                            Case "loadconfig"
                                OtherCommand_LoadConfig(Command_Args)

                            Case "sendfile"
                                OtherCommand_SendFile(Command_Args)

                            Case "message"
                                OtherCommand_SendMessage(Command_Args)

                            Case "restartclient"
                                OtherCommand_RestartClient(Command_Args)

                            Case "clients"
                                OtherCommand_Clients(Command_Args)

                            Case "authenticate"
                                OtherCommand_Authenticate(Command_Args)

                            Case "authenticateenc"
                                OtherCommand_AuthenticateENC(Command_Args)

                            Case "debugcomm"
                                OtherCommand_DebugComm(Command_Args)

                            Case "null"
                                OtherCommand_Null(Command_Args)

                            Case "versions"
                                OtherCommand_Versions(Command_Args)
                            Case Else
                                If Command_Args.sender.IsAuthenticated = True Then

                                    Select Case Command_Args.parts(0).ToLower.Trim

                                        Case "cameracontrol"
                                            ' no longer used

                                        Case "energygetgraph"
                                            EnergyCommand_GetGraph(Command_Args)
                                        Case "energygetgraphs"
                                            EnergyCommand_GetGraphTypes(Command_Args)
                                        Case "energygetavailabledevices"
                                            EnergyCommand_GetAvailableEnergyDevices(Command_Args)
                                        Case "energygetall"
                                            EnergyCommand_GetAll(Command_Args)
                                        Case "rssdata"
                                            OtherCommand_RSSData(Command_Args)

                                        Case "gethswebsite"
                                            OtherCommand_GetHSWebSite(Command_Args)
                                        Case "thermostatcommand"
                                            ThermCommand_ThermostatCommand(Command_Args)
                                        Case "getthermostatinfo"
                                            ThermCommand_GetThermostatInfo(Command_Args)


                                        Case "getallthermostats"
                                            ThermCommand_GetAllThermostats(Command_Args)
                                        Case "getalldevices"
                                            DeviceCommand_GetAllDevices(Command_Args)
                                        Case "getdeviceinfo"
                                            DeviceCommand_GetDeviceInfo(Command_Args)
                                        Case "getdevicevalue"
                                            DeviceCommand_GetDeviceValue(Command_Args)

                                        Case "getdevicecapistatus"
                                            DeviceCommand_GetDeviceCAPIStatus(Command_Args)

                                        Case "getdevicecapistatusall"
                                            DeviceCommand_GetDeviceCAPIStatusAll(Command_Args)
                                        Case "getdevicecontrol"
                                            DeviceCommand_GetDeviceControl(Command_Args)
                                        Case "getdevicecontrolall"
                                            DeviceCommand_GetDeviceControlAll(Command_Args)
                                        Case "getimage"
                                            OtherCommand_GetImage(Command_Args)
                                        Case "getfile"
                                            OtherCommand_GetFile(Command_Args)
                                        Case "getallevents"
                                            EventCommand_GetAllEvents(Command_Args)
                                        Case "geteventinfo"
                                            WriteMon("HSTouch Server", "geteventinfo requested, currently not supported")
                                        Case "setdevicevalue"
                                            DeviceCommand_SetDeviceValue(Command_Args)
                                        Case "setdevicestring"
                                            DeviceCommand_SetDeviceString(Command_Args)
                                        Case "capihandlestatus"
                                            DeviceCommand_CAPIHandleStatus(Command_Args)

                                        Case "cameracommand"
                                            CameraCommand(Command_Args)

                                        Case "capihandlebutton"
                                            DeviceCommand_CAPIHandleButton(Command_Args)
                                        Case "capihandleircommand"
                                            WriteMon("HSTouch Server", "ERROR, capihandleircommand not implemented")
                                        Case "runscript"
                                            OtherCommand_RunScript(Command_Args)
                                        Case "getallscripts"
                                            Command_Args.sender.SendData(Command_Args.id & "|" & GetScripts() & Chr(2))
                                        Case "triggerevent"
                                            EventCommand_TriggerEvent(Command_Args)
                                        Case "execx10"
                                            WriteMon("HSTouch Server", "ERROR, execx10 not implemented")
                                        Case "devicestatus"
                                            WriteMon("HSTouch Server", "devicestatus requested, unsupported command")
                                        Case "musiccount"
                                            MusicCommand_MusicCount(Command_Args)
                                        Case "musiczonecount"
                                            MusicCommand_MusicZoneCount(Command_Args)
                                        Case "playerstatus"
                                            MusicCommand_PlayerStatus(Command_Args)
                                        Case "playercommand"
                                            MusicCommand_PlayerCommand(Command_Args)
                                        Case "playerplay"
                                            MusicCommand_PlayerPlay(Command_Args)
                                        Case "playerplaylist"
                                            MusicCommand_PlayerPlayList(Command_Args)
                                        Case "playergetlist"
                                            Try
                                                MusicCommand_PlayerGetList(Command_Args)
                                            Catch ex As Exception
                                                Command_Args.sender.SendData(Command_Args.id & "|" & "Error" & Chr(2))
                                            End Try


                                    End Select
                                Else
                                    Command_Args.sender.SendData(Command_Args.id & "|" & "Unauthorized" & Chr(2))
                                    WriteMon("HSTouch Server ERROR", Command_Args.sender.Name & " command refused.  Client is not logged in.")
                                End If
                        End Select 'Client command parameter
                    Case "DISCONNECT"
                        WriteDebug(Command_Args.sender.Name & " Client Requested Disconnect.")
                        Command_Args.sender.Disconnect()

                End Select
            Catch ex As Exception
                WriteMon("HSTouch Server ERROR", "Exception in HandleRcvCommandQ(1):" & ex.Message & ":" & ex.StackTrace)
            End Try
        End Sub


        Protected Sub DisconnectAllClients() ' this is called when the remote command sends disconnect, which closes the tcp socket
            Try
                Dim client As ClientConnection
                Dim ce As Collections.DictionaryEntry
                SyncLock (ClientTable.SyncRoot)
                    For Each ce In ClientTable
                        If ce.Value IsNot Nothing Then
                            client = ce.Value
                            If (client IsNot Nothing AndAlso client.Connected = True) And client.ReadyToRemove = False Then
                                Try
                                    client.Disconnect() ' call the client disconnect method
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    Next
                End SyncLock

            Catch ex As Exception
            End Try
        End Sub

        Public Sub SendToWindowsWindowsCEClients(ByVal strMessage As String)

            SyncLock (ClientTable.SyncRoot) 'multiple threads could call this at the same time so make threadsafe like all clienttable reads
                For Each ce As Collections.DictionaryEntry In ClientTable
                    Dim client As ClientConnection = ce.Value
                    Try
                        If client IsNot Nothing AndAlso (client.IsAuthenticated = True And client.ReadyToRemove = False) Then
                            Try
                                If (client.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Windows) Or (client.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_CE5) Then
                                    client.SendData(strMessage)
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                Next

            End SyncLock

        End Sub

    End Class
End Namespace
