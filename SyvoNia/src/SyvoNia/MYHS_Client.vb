' Links this system to a remote relay service over TCP and carries traffic between that relay and
' local web server clients. Connect resolves ServerAddress, opens the shared ConnectionInfo on
' portnum and marks it as waiting for an acknowledgment, while Disconnect closes it and drops the
' reference. Local clients sit in the shared ConnectionInfo._HSWebServerClients dictionary, keyed
' by id. DisconnectFromWebServer and SendToMYHSFromWebServer wrap close notices or payload bytes
' in NewTunnelMessage objects and send them through each entry's ConnectionInfo.
' DoMonitorConnections polls that dictionary every 100 ms and removes clients whose sockets have
' dropped.
Imports System.Threading.Tasks
Imports HomeSeer.PluginSdk
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia
Public Class MYHS_Client

    Public MyHSConnection As ConnectionInfo
    Private _ServerAddress As System.Net.IPAddress
    Private _ConnectionMontior As Task
    Public portnum As Integer
    Public ServerAddress As String = ""
    Private ErrorConnecting As Boolean

    Private sw As New Stopwatch
    Public ServerList As New Dictionary(Of String, String)

    ''' <summary>
    ''' Prefers the TunnelServer config setting and falls back to the built-in host when the setting
    ''' is empty or reading it throws.
    ''' </summary>
    Public Function GetTunnelServerAddress() As String
        Dim addr As String = ""
        Try
            'see if user has set a different relay server
            addr = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "TunnelServer", "")
            If addr <> "" Then Global_Utils.WriteMon(Logging.ELogType.Warning, "HomeSeer", "MyHS tunnel server is set to " & addr)
        Catch ex As Exception

        End Try

        If addr = "" Then
            addr = "tunnel-relay.example"
        End If
        Return addr
    End Function

    Public Sub StartServer()
        sw.Start()
    End Sub


    Public Function Connect() As Boolean
        Try
            ' A license ID of 0 means the system is unregistered, so no connection is attempted.
            If clsRegister.GetLicenseID("valbedex") = 0 Then
                Global_Utils.WriteMon(Logging.ELogType.Warning, "HomeSeer", "Unable to connect to MyHS service, license ID is 0. Please register the system with a valid license.")
                Return False
            End If
            ' A resolution failure is swallowed, and _ServerAddress keeps its previous value
            ' (Nothing on the first call), which ConnectNow then receives.
            Try
                Dim hostinfo As System.Net.IPHostEntry = System.Net.Dns.GetHostByName(ServerAddress)
                ' Only the first resolved address is used.
                _ServerAddress = System.Net.IPAddress.Parse(hostinfo.AddressList(0).ToString())
            Catch ex As Exception

            End Try

            ' An existing ConnectionInfo is reused across reconnects. Disconnect sets it to
            ' Nothing, so the next Connect builds a fresh one.
            If MyHSConnection Is Nothing Then
                MyHSConnection = New ConnectionInfo
            End If
            MyHSConnection.ConnectNow(_ServerAddress, portnum)
            If MyHSConnection.Client IsNot Nothing Then
                If MyHSConnection.Client.Connected Then
                    Global_Utils.WriteMon("Info", "System connected to MyHS Service, waiting for acknowledge...", "", 0, "HomeSeer", 0, True, 0, 0)
                    ' The connection counts as pending until the acknowledgment arrives, and
                    ' WaitingForAckStart records when that wait began.
                    MyHSConnection.WaitingForAck = True
                    MyHSConnection.WaitingForAckStart = Date.Now
                    MyHSConnection.ConnectionComplete()
                    ' Clearing the flag lets the next failure log its warning again.
                    ErrorConnecting = False

                    myhs.MyHSConnection.SubscriptionRequest(True)

                Else
                    ErrorConnecting = True
                    Return False
                End If
            Else
                ErrorConnecting = True
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Only the first failure in a run of consecutive failures is logged, so repeated
            ' retries don't flood the log.
            If Not ErrorConnecting Then
                Global_Utils.WriteMon("Warning", "MyHS could not connect to server: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End If
            ErrorConnecting = True
            Return False
        End Try
    End Function

    Public Sub Disconnect()
        Try
            If MyHSConnection IsNot Nothing Then
                MyHSConnection.Close()
            End If
            MyHSConnection = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Public Sub DisconnectFromWebServer(ByVal id As Integer)
        Try
            ' Indexing with an id that isn't in the dictionary throws, which jumps to the Catch
            ' and skips the TryRemove below.
            Dim info As WebServerConnectionInfo = ConnectionInfo._HSWebServerClients(id)
            If info IsNot Nothing Then
                Dim tm As NewTunnelMessage = New NewTunnelMessage
                ' The relay is told to close its side of info.id before the local entry is
                ' removed.
                tm.Command = ETunnelCommand.CloseConnection
                tm.ID = info.id
                info.info.StreamMessage(tm)
            End If
            Dim rinfo As WebServerConnectionInfo = Nothing
            ' TryRemove does nothing if another path has already removed the id.
            ConnectionInfo._HSWebServerClients.TryRemove(id, rinfo)
        Catch ex As Exception
            Console.WriteLine("Error in DoReadData, StreamMessage: " & ex.Message)
        End Try

    End Sub

    Public Sub SendToMYHSFromWebServer(ByVal id As Integer, bData() As Byte)
        Try
            Dim info As WebServerConnectionInfo = ConnectionInfo._HSWebServerClients(id)
            If info Is Nothing = False Then

                Dim tm As NewTunnelMessage = New NewTunnelMessage
                tm.Command = 3
                tm.ID = info.id
                tm.Data = bData
                Dim x As String = System.Text.Encoding.UTF8.GetString(bData)
                info.info.StreamMessage(tm)
            End If
        Catch ex As Exception
            Console.WriteLine("Error in DoReadData, StreamMessage: " & ex.Message)
        End Try
    End Sub

    Private Sub DoMonitorConnections()
        ' The relay connection comes from the task's AsyncState, so the task must be created with
        ' a ConnectionInfo as its state.
        Dim info As ConnectionInfo = CType(_ConnectionMontior.AsyncState, ConnectionInfo)
        Try
            While True
                ' Each failure is caught per entry, so one bad entry doesn't stop the sweep of the
                ' others.
                For Each id As Integer In ConnectionInfo._HSWebServerClients.Keys
                    Try
                        Dim lInfo As WebServerConnectionInfo = ConnectionInfo._HSWebServerClients(id)
                        If lInfo IsNot Nothing Then

                            If lInfo.Client IsNot Nothing Then
                                If lInfo.Client.Connected = False Then
                                    Dim tm As NewTunnelMessage = New NewTunnelMessage
                                    tm.Command = 2
                                    tm.ID = id
                                    info.StreamMessage(tm)
                                    Dim removedInfo As WebServerConnectionInfo = Nothing
                                    ConnectionInfo._HSWebServerClients.TryRemove(id, removedInfo)
                                    ' Leaving the loop after a removal ends the pass early, so
                                    ' each 100 ms sweep removes at most one dropped client.
                                    Exit For
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Console.WriteLine("Error in monitoring connections:" & ex.Message)
                    End Try
                Next
                Threading.Thread.Sleep(100)
            End While
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "In MyHS monitor connections: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub
End Class


''' <summary>
''' Pairs accumulated text content with a StateObject and holds no logic of its own.
''' </summary>
Public Class WebServerReadContext
    Public content As String = ""
    Public state As StateObject = Nothing
End Class
End Namespace
