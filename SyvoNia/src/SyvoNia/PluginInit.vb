Imports HSCF.Communication.ScsServices.Service

Namespace SyvoNia
Class PluginInit

    ''' <summary>
    ''' Shared and declared WithEvents so the ClientConnected handler below is attached to whichever
    ''' host Init assigns; ShutDown depends on Init having set it.
    ''' </summary>
    Public Shared WithEvents serviceApplication As IScsServiceApplication

    Public Shared Function Init() As Boolean

        Try
            ' Builds a TCP service host on the configured host address and plug-in API port; any
            ' exception here or later in the Try is logged and turned into a False result instead
            ' of propagating.
            serviceApplication = ScsServiceBuilder.CreateService(
            New HSCF.Communication.Scs.Communication.EndPoints.Tcp.ScsTcpEndPoint(Global_Vars2.gHostIP, Global_Vars2.PLUGINAPI_PORT))

            ' The PluginDebug setting is read as text with "False" as its default and converted by
            ' CBool, so a value that is not a boolean throws and lands in the Catch.
            If CBool(Scheduler.GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False")) = True Then
                ' 900000 ms is 15 minutes, against 480000 ms (8 minutes) otherwise, so a client
                ' paused in a debugger is not dropped as quickly.
                serviceApplication.ConnectionTimeout = 900000
                WriteMon("Warning", "Plug-in developer mode is enabled and connection time out is set to " & serviceApplication.ConnectionTimeout.ToString & " milliseconds.")
            Else
                serviceApplication.ConnectionTimeout = 480000
            End If

            ' The same hsiface object is registered under both IHSApplication and IHsController,
            ' so clients of either contract reach one instance.
            serviceApplication.AddService(Of HomeSeerAPI.IHSApplication, Scheduler.hsapplication)(Global_Vars2.hsiface)
            serviceApplication.AddService(Of HomeSeerAPI.IAppCallbackAPI, clsHSPI)(Global_Vars2.gHSPI)
            serviceApplication.AddService(Of HomeSeerAPI.IMediaAPI_HS, clsHSMedia)(Global_Vars2.gHSMedia)
            serviceApplication.AddService(Of HomeSeer.PluginSdk.IHsController, Scheduler.hsapplication)(Global_Vars2.hsiface)

            ' Start comes after every AddService call, so all four interfaces are registered
            ' before any client can connect.
            serviceApplication.Start()
            WriteMon("Info", "Remote plug-in API interface started on port " & Global_Vars2.PLUGINAPI_PORT.ToString)
        Catch ex As Exception
            WriteMon("Error", "Unable to start plug-in API: " & ex.Message)
            Return False
        End Try

        Return True

    End Function

    Public Shared Sub ShutDown()
        ' Any exception from Stop is swallowed, including when Init failed before assigning the
        ' host.
        Try
            serviceApplication.Stop()
        Catch ex As Exception

        End Try

    End Sub


    Private Shared Sub serviceApplication_ClientConnected(ByVal sender As Object, ByVal e As ServiceClientEventArgs) Handles serviceApplication.ClientConnected
        Dim serviceApplication As IScsServiceApplication
        ' The local variable shadows the shared field, so this assignment leaves the shared host
        ' unchanged.
        serviceApplication = sender
    End Sub

End Class
End Namespace
