Option Strict Off
Option Explicit On

Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service

Namespace SyvoNia
Class clsREMSpeechService

    ''' <summary>
    ''' This host is separate from the plug-in API host; Init sets it, and DisconnectAll calls Stop
    ''' on it without a Try.
    ''' </summary>
    Private Shared serviceApplication As IScsServiceApplication

    Public Shared Sub DisconnectAll()
        serviceApplication.Stop()
    End Sub

    Public Shared Function Init() As Boolean
        Try
            serviceApplication = ScsServiceBuilder.CreateService(
              New ScsTcpEndPoint(gHostIP, Global_Vars2.SPEECH_PORT_DEFAULT))

            ' A new speech object replaces any earlier one in gSpeech before it is registered, so
            ' remote calls reach this exact instance.
            gSpeech.REMSpeech = New clsREMSpeech

            serviceApplication.AddService(Of HomeSeerAPI.ISpeechAPI, clsREMSpeech)(gSpeech.REMSpeech)
            serviceApplication.Start()
        Catch ex As Exception
            WriteMon("Error", "Unable to start remote speech API: " & ex.Message)
            Return False
        End Try
        Return True

    End Function

End Class
End Namespace
