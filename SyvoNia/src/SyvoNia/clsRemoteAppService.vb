' Hosts the HomeSeer application API for remote clients over TCP. Init binds a service to gHostIP
' on CLIENT_PORT_DEFAULT, exposes hsiface as the IHSApplication implementation and starts it,
' logging each client connection and any start failure through WriteMon.
Option Strict On
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports Scheduler
Namespace SyvoNia
Public Class clsRemoteAppService
    Private Shared WithEvents serviceApplication As IScsServiceApplication
    ''' <summary>
    ''' Needs Init to have assigned serviceApplication first; before that the field is Nothing.
    ''' </summary>
    Public Shared Sub DisconnectAll()
        serviceApplication.Stop()
    End Sub
    Public Shared Function Init() As Boolean
        Try

            serviceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint(gHostIP, CLIENT_PORT_DEFAULT))

            ' Registers the single hsiface object, so every remote client calls into that one
            ' instance.
            serviceApplication.AddService(Of HomeSeerAPI.IHSApplication, hsApplication)(hsiface)
            serviceApplication.Start()
        Catch ex As Exception
            ' A failure is logged and reported as False, and Init does not retry.
            WriteMon("Error", "Unable to start remote application API: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
        Return True
    End Function
    Private Shared Sub serviceApplication_ClientConnected(sender As System.Object, e As HSCF.Communication.ScsServices.Service.ServiceClientEventArgs) Handles serviceApplication.ClientConnected
        WriteMon("Info", "Remote application connected", "", 0, "HomeSeer", 0, True, 0, 0)
    End Sub
End Class
End Namespace
