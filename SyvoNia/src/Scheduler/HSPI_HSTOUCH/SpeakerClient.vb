' Registers this process as a speaker client with the host's speech interface and answers the
' host's speaker callbacks through IFromSpeaker. Init connects with ConnectLocal, passing itself
' as the callback object, and keeps the numeric client id the host returns. Disconnect and the
' failure path of Init hand that id back through DisconnectNow. SpeakText, PlayWaveFile and
' StartListen forward to the HSTouch server for the client named in client_name, while most other
' callbacks have empty bodies and so do nothing or return their type's default value.
Imports HomeSeerAPI
Imports Scheduler.HSPI_HSTOUCH

Namespace Scheduler.HSPI_HSTOUCH
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Public Class SpeakerClient
    Implements IFromSpeaker
    ''' <summary>
    ''' Host speech interface, taken from the global speech object in Init and set to Nothing once
    ''' DisconnectNow runs.
    ''' </summary>
    Public gSpeakHost As ISpeechAPI
    Public Const SPEAKER_INTERFACE_VERSION As Short = 10
    Public client_name As String = ""
    Public client_ip As String = ""
    Private host As String = "Local"
    ''' <summary>
    ''' Id returned by the host on connect and passed back on disconnect; it stays 0 if no numeric
    ''' reply arrived.
    ''' </summary>
    Private client_id As Long
    Public Function Init(ByVal instance As String) As Boolean
        SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server", "Connecting speaker client to HomeSeer IP " + SyvoNia.Global_Vars2.gHostIP)
        Console.WriteLine("Connecting speaker client to HomeSeer IP " + SyvoNia.Global_Vars2.gHostIP)
        Try
            host = SyvoNia.Global_Vars2.gThisHostName
            gSpeakHost = SyvoNia.Global_Vars2.gSpeech.REMSpeech
            Dim res As String = ""
            ' Credentials are first read from the default settings source, where the stored
            ' password may be hex-encoded ciphertext.
            Dim u As String = Scheduler.Global_Utils.GetSettingWithFile("", "Settings", "speakeruser", "default", "")
            Dim p As String = Scheduler.Global_Utils.GetSettingWithFile("", "Settings", "speakerpass", "default", "")
            ' The password is hex-decoded and then decrypted. If either step yields an empty
            ' string, the stored text is used unchanged, so a plain password still works.
            If p <> "" Then
                Dim bin As String = SyvoNia.Global_Utils.DecodeHex(p, Nothing)
                If bin <> "" Then
                    bin = Scheduler.CryptoAPI.DecryptData(bin, Scheduler.Global_Vars.CRYPTO_PW, "", "")
                    If bin <> "" Then
                        p = bin
                    End If
                End If
            End If
            ' A numeric reply is the client id. A non-empty, non-numeric reply is treated as a
            ' refusal and triggers one retry, and an empty reply is accepted without setting
            ' client_id.
            res = gSpeakHost.ConnectLocal(host, instance, client_ip, u, p, Me)
            If IsNumeric(res) Then
                client_id = Convert.ToInt64(res)
            ElseIf res <> "" Then
                ' The retry reads the credentials from hspi_HSTouch.ini and passes the password as
                ' stored, without decoding.
                u = Scheduler.Global_Utils.GetSettingWithFile("", "Settings", "speakeruser", "default", "hspi_HSTouch.ini")
                p = Scheduler.Global_Utils.GetSettingWithFile("", "Settings", "speakerpass", "default", "hspi_HSTouch.ini")
                res = gSpeakHost.ConnectLocal(host, instance, client_ip, u, p, Me)
                If IsNumeric(res) Then
                    client_id = Convert.ToInt64(res)
                Else
                    SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server", "Error, Unable to connect speaker client interface: " + res)
                    ' A second non-numeric reply releases the connection and makes Init
                    ' return False.
                    DisconnectNow()
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Exceptions are written to the console and Init returns False.
            Console.WriteLine("HSTouch error connecting speaker client: " + ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends a phrase to the host's recognizer under this host name and instance. The return type
    ''' is not declared, so the host's result comes back as Object.
    ''' </summary>
    Public Function Recognize(ByVal phrase As String, ByVal instance As String)
        Return gSpeakHost.RecognizeRaw(phrase, host, instance)
    End Function

    ''' <summary>
    ''' Returns the first address in the list whose family matches AddrFamily, or the list's first
    ''' address when none matches; an empty list throws on the first line.
    ''' </summary>
    Private Function GetIPv4_6(ByVal ipHostInfo As System.Net.IPHostEntry, ByVal AddrFamily As System.Net.Sockets.AddressFamily) As System.Net.IPAddress
        Dim i As Integer
        GetIPv4_6 = ipHostInfo.AddressList(0)
        For i = 0 To UBound(ipHostInfo.AddressList)
            If ipHostInfo.AddressList(i).AddressFamily = AddrFamily Then
                GetIPv4_6 = ipHostInfo.AddressList(i)
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Releases the client id with the host and clears gSpeakHost, so later calls find nothing to
    ''' release. Exceptions from the host are swallowed.
    ''' </summary>
    Private Sub DisconnectNow()
        Try
            If gSpeakHost IsNot Nothing Then
                gSpeakHost.DisconnectLocal(client_id)
                gSpeakHost = Nothing
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Called by the host; it returns the default False, since no value is assigned.
    ''' </summary>
    Public Function Disconnect() As Boolean Implements IFromSpeaker.Disconnect
        DisconnectNow()
    End Function

    Public Function GetListenMode() As Integer Implements IFromSpeaker.GetListenMode

    End Function

    Public Function GetListenStatus() As Boolean Implements IFromSpeaker.GetListenStatus

    End Function

    Public Function GetMuteStatus() As Boolean Implements IFromSpeaker.GetMuteStatus

    End Function

    Public Function GetPauseStatus() As Short Implements IFromSpeaker.GetPauseStatus

    End Function

    Public Function GetVoiceName() As String Implements IFromSpeaker.GetVoiceName

    End Function

    Public Function GetVolume() As Integer Implements IFromSpeaker.GetVolume

    End Function

    ''' <summary>
    ''' Always reports that this client is not busy.
    ''' </summary>
    Public Function IsBusy() As Boolean Implements IFromSpeaker.IsBusy
        Return False
    End Function

    ''' <summary>
    ''' Only CLEAR_MEDIA_LIST gets an answer, the text False; every other operation returns an empty
    ''' string.
    ''' </summary>
    Public Function MEDIAFunction(ByVal operation As media_operation_values, ByVal p As String) As String Implements IFromSpeaker.MEDIAFunction
        Select Case operation
            Case media_operation_values.CLEAR_MEDIA_LIST
                Return False.ToString
        End Select
        Return ""
    End Function

    Public Function MEDIAPlay(ByVal filename As String, ByVal fsize As Integer) As Integer Implements IFromSpeaker.MEDIAPlay

    End Function

    Public Sub MuteAudio() Implements IFromSpeaker.MuteAudio

    End Sub

    Public Sub PauseAudio() Implements IFromSpeaker.PauseAudio

    End Sub

    Public Sub PlayWaveFile(ByVal fname As String, ByVal fsize As Integer) Implements IFromSpeaker.PlayWaveFile
        ' Wave files are passed to the HSTouch server as speak text made of FILE: followed by the
        ' file name, for the client named in client_name.
        Scheduler.Global_Vars2.HST_Server.Speak("FILE:" + fname, client_name)
    End Sub

    Public Function SendMessage(ByVal message As String, ByVal showballoon As Boolean) As Integer Implements IFromSpeaker.SendMessage

    End Function

    Public Function SetListenMode(ByVal mode As Integer) As Integer Implements IFromSpeaker.SetListenMode

    End Function

    Public Sub SetSpeaker(ByVal speaker_name As String) Implements IFromSpeaker.SetSpeaker

    End Sub

    Public Function SetSpeakingSpeed(ByVal speed As Integer) As Integer Implements IFromSpeaker.SetSpeakingSpeed

    End Function

    Public Function SetVoice(ByVal voice As String) As Short Implements IFromSpeaker.SetVoice

    End Function

    Public Sub SetVolume(ByVal vol As Integer) Implements IFromSpeaker.SetVolume

    End Sub

    Public Sub SetVRState(ByVal state As String) Implements IFromSpeaker.SetVRState

    End Sub

    Public Sub SpeakText(ByVal speaktxt As String, ByVal wait As Boolean) Implements IFromSpeaker.SpeakText
        ' Text goes to the HSTouch server for client_name; the wait flag is not used.
        Scheduler.Global_Vars2.HST_Server.Speak(speaktxt, client_name)
    End Sub

    Public Sub SpeakToFile(ByVal txt As String, ByVal fname As String, Optional ByVal voice As String = "") Implements IFromSpeaker.SpeakToFile

    End Sub

    Public Sub StartListen() Implements IFromSpeaker.StartListen
        ' Asks the HSTouch server to start listening for the client named in client_name.
        Scheduler.Global_Vars2.HST_Server.ClientAction(HSTServer.Actions.Start_Listening, client_name, "", "")
    End Sub

    Public Sub StopListen() Implements IFromSpeaker.StopListen

    End Sub

    Public Sub StopSpeaking() Implements IFromSpeaker.StopSpeaking

    End Sub

    Public Sub UnMuteAudio() Implements IFromSpeaker.UnMuteAudio

    End Sub

    Public Sub UnPauseAudio() Implements IFromSpeaker.UnPauseAudio

    End Sub

    Public Sub VRChanged() Implements IFromSpeaker.VRChanged

    End Sub

End Class
End Namespace
