' Wraps the speech system: most public methods hand a host string straight to REMSpeech, and the
' rest walk the shared clsREMSpeech.RemoteHostsList array, skipping invalid entries and swallowing
' each entry's exceptions so one failing host never stops the loop. Hosts are addressed as
' "hostname:instance", with "*" as a wildcard for either part. Speech output goes through
' speakdev. It can send the text to the JSON page, to proxy plug-ins, to the sound-file player or
' to REMSpeech, and it can then poll until speaking ends. Voice-recognition replies are reworded
' by GenerateOutgoingText and EditOutgoingText using ResponseObject. InitSpeechSystem starts the
' remoting listener, and ShutdownSpeechRemoting disconnects hosts and the service.
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia
Class clsSpeech
    Public REMSpeech As clsREMSpeech
    ''' <summary>
    ''' Set True by InitSpeechSystem, together with clearing gLastError.
    ''' </summary>
    Public gSpeechOK As Boolean
    Public gLastError As String
    ''' <summary>
    ''' When True, speakdev returns se_muted and speakdevnoproxy returns without speaking, but only
    ''' after their sound-file check, so file playback still happens while muted.
    ''' </summary>
    Public gMuteSpeech As Boolean

    Public Shared colLastVR As New SortedList

    ''' <summary>
    ''' Read by speakdev for the "json:" host and for VR calls to choose the reply wording; when
    ''' Nothing, the raw text is reworded by EditOutgoingText instead.
    ''' </summary>
    Public ResponseObject As SpeechResponse = Nothing


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Calls REMSpeech.VRChanged for each valid host whose vr is set and whose custom commands are
    ''' not active; the inner Try keeps one host's failure from skipping the others.
    ''' </summary>
    Public Sub VRChanged()
        Dim I As Integer
        Dim h As HomeSeerAPI.RemoteHost

        For I = 0 To UBound(clsREMSpeech.RemoteHostsList)
            Try
                h = clsREMSpeech.RemoteHostsList(I)
                ' Entries that are Nothing are skipped here rather than by the catch.
                If h Is Nothing = False Then
                    If h.valid = True Then
                        If h.vr Is Nothing = False Then
                            If Not h.vr.gCustomCommandsActive Then
                                Try
                                    REMSpeech.VRChanged(h)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the command menu on every valid host whose vr is set, one host per Try so a failure
    ''' only skips that host.
    ''' </summary>
    Public Sub CreateVoiceCommands()
        Dim I As Integer
        Dim h As HomeSeerAPI.RemoteHost

        For I = 0 To UBound(clsREMSpeech.RemoteHostsList)
            Try
                h = clsREMSpeech.RemoteHostsList(I)
                If h Is Nothing = False Then
                    If h.valid = True Then
                        If h.vr Is Nothing = False Then
                            h.vr.mPreviousGrammar = "" ' Reset grammar to make sure that application VR supports it.
                            h.vr.BuildCommandMenu(True, False)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

    End Sub


    ''' <summary>
    ''' Splits at the first colon and trims both sides. "den : 2" gives "den" and "2", ":2" gives
    ''' "*" and "2", "den" gives "den" and "*", and "" gives "*" and "*". A trailing colon, as in
    ''' "den:", leaves the instance as an empty string, not "*".
    ''' </summary>
    Public Sub SplitHost(ByVal host As String, ByRef host_part As String, ByRef instance_part As String)
        If InStr(host, ":") > 0 Then
            host_part = Left(host, InStr(host, ":") - 1).Trim
            instance_part = Mid(host, InStr(host, ":") + 1).Trim
        Else
            host_part = host.Trim
            instance_part = "*"
        End If
        If host_part.Trim.Length = 0 Then
            host_part = "*"
        End If

    End Sub
    ''' <summary>
    ''' Like the getters and setters that follow, passes the host string unchanged to REMSpeech,
    ''' which does any parsing of it.
    ''' </summary>
    Public Sub StopSpeaking(ByVal host As String)

        REMSpeech.StopSpeaking(host)

    End Sub
    Public Function GetVolume(ByVal host As String) As Integer

        Return REMSpeech.GetVolume(host)

        End Function

    Public Function GetMuteStatus(ByVal host As String) As Boolean

        Return REMSpeech.GetMuteStatus(host)

    End Function

    Public Function GetListenStatus(ByVal host As String) As Boolean

        Return REMSpeech.GetListenStatus(host)

    End Function

    Public Function GetPauseStatus(ByVal host As String) As Short

        Return REMSpeech.GetPauseStatus(host)

    End Function
    Public Function GetVoiceName(ByVal host As String) As String

        Return REMSpeech.GetVoiceName(host)

    End Function
    ''' <summary>
    ''' Builds a comma-joined list of "hostname:instance" for valid hosts in array order, such as
    ''' "A:1,B:2", or "" when none are valid. A Nothing entry raises on h.valid and is skipped by
    ''' the catch.
    ''' </summary>
    Public Function GetInstanceList() As String

        Dim s As String = ""

        Dim I As Integer
        Dim h As HomeSeerAPI.RemoteHost
        For I = 0 To UBound(clsREMSpeech.RemoteHostsList)
            Try
                h = clsREMSpeech.RemoteHostsList(I)
                If h.valid = True Then
                    If s = "" Then
                        s = h.hostname & ":" & h.instance
                    Else
                        s = s & "," & h.hostname & ":" & h.instance
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        Return s

    End Function

    Public Sub SetVolume(ByVal vol As Integer, ByVal host As String)

        REMSpeech.SetVolume(vol, host)

    End Sub

    ''' <summary>
    ''' Turns REMSpeech.IsSpeaking into a Boolean with CBool.
    ''' </summary>
    Public Function IsBusy(ByVal host As String) As Boolean

        Return CBool(REMSpeech.IsSpeaking(host))

    End Function

    Public Sub StartListening(Optional ByVal Host As String = "")

        REMSpeech.StartListening(Host)

    End Sub

    Public Sub StopListening(Optional ByVal Host As String = "")

        REMSpeech.StopListening(Host)

    End Sub

    ''' <summary>
    ''' vname is passed by reference, so REMSpeech may change the caller's variable. CShort raises
    ''' OverflowException if the result is outside the Short range.
    ''' </summary>
    Public Function SetVoice(ByRef vname As String, Optional ByVal host As String = "") As Short

        Return CShort(REMSpeech.SetVoice(vname, host))

    End Function

    Public Function SetListenMode(ByVal mode As Integer, ByVal host As String) As Integer

        REMSpeech.SetListenMode(mode, host)

    End Function

    Public Function GetListenMode(ByVal host As String) As Integer

        Return REMSpeech.GetListenMode(host)

    End Function


    ''' <summary>
    ''' Writes the spoken text to a file on each matching host. The host filter is parsed the same
    ''' way SplitHost does it, inline.
    ''' </summary>
    Public Sub SpeakToFile(ByVal txt As String, ByVal fname As String, Optional ByVal voice As String = "", Optional ByVal host As String = "")
        Dim I As Integer
        Dim sHostname As String = ""
        Dim sInstance As String = ""

        Dim h As HomeSeerAPI.RemoteHost

        Dim found As Boolean

        Dim spoke_instances As New Collection


        If InStr(host, ":") > 0 Then
            sHostname = Left(host, InStr(host, ":") - 1).Trim
            sInstance = Mid(host, InStr(host, ":") + 1).Trim
        Else
            sHostname = host.Trim
            sInstance = "*"
        End If
        If sHostname.Trim.Length = 0 Then
            sHostname = "*"
        End If

        For I = 0 To UBound(clsREMSpeech.RemoteHostsList)
            Try
                h = clsREMSpeech.RemoteHostsList(I)
                If h.valid = True Then
                    found = False
                    ' Four rules choose a host: both parts wildcards, wildcard host with matching
                    ' instance, matching host with wildcard instance, or both matching. Matches
                    ' compare stored values against the upper-cased filter, so h.hostname and
                    ' h.instance must be upper case to match.
                    If (sHostname = "*") And (sInstance = "*") Then
                        found = True
                    End If
                    If (sHostname = "*") And (h.instance = sInstance.ToUpper) Then
                        found = True
                    End If
                    If (h.hostname = sHostname.ToUpper) And (sInstance = "*") Then
                        found = True
                    End If
                    If (h.hostname = sHostname.ToUpper) And (h.instance = sInstance.ToUpper) Then
                        found = True
                    End If
                    ' With a wildcard instance, only the first matching instance of each hostname
                    ' is used. For example, "PC1" with instances A and B writes only through A.
                    If (sInstance = "*") Then
                        Try
                            Dim x As String
                            ' Collection.Item raises when the key is absent, so reaching the next
                            ' line means this hostname was already used; the empty Catch means it
                            ' was not.
                            x = spoke_instances.Item(h.hostname)
                            found = False
                        Catch
                        End Try
                    End If
                    If found Then
                        WriteMon("TTS", "SpeakToFile Host:Instance is " & h.hostname & ":" & h.instance)
                        Try
                            h.client.SpeakToFile(txt, fname, voice)
                        Catch
                        End Try
                        ' Recorded whether or not the client call succeeded, so a failing instance
                        ' still blocks later instances of the same hostname.
                        spoke_instances.Add(h.hostname, h.hostname)
                    End If

                End If
            Catch
            End Try

        Next

    End Sub

    Public Sub PauseAudio(ByVal host As String)

        REMSpeech.PauseAudio(host)

    End Sub
    Public Sub UnPauseAudio(ByVal host As String)

        REMSpeech.UnPauseAudio(host)

    End Sub

    Public Sub MuteAudio(ByVal host As String)

        REMSpeech.MuteAudio(host)

    End Sub

    Public Sub UnMuteAudio(ByVal host As String)

        REMSpeech.UnMuteAudio(host)

    End Sub

    ''' <summary>
    ''' Sends the message through REMSpeech.Speak as st_sendmessage without waiting.
    ''' </summary>
    Public Function SendMessage(ByVal message As String, ByVal host As String, ByVal showballoon As Boolean) As HomeSeerAPI.speak_error_values

        REMSpeech.Speak(message, False, host, HomeSeerAPI.speak_type_values.st_sendmessage, showballoon, 0)
    End Function


    Private Function EditOutgoingText(CurrentText As String) As String
        Dim ResponseText As String = ""
        Dim Words() As String
        Dim Prefix As String = "I have "
        Dim Value As String
        Dim I As Integer
        If (CurrentText = "") Then Return ""

        If (CurrentText.ToLower = "cancelled" Or CurrentText.ToLower = "i don't understand" Or CurrentText.ToLower = "i could not find the device." Or Right(CurrentText.ToLower, 1) = "?" Or CurrentText.ToLower.Contains("okay") Or CurrentText.ToLower.Contains("ok")) Then
            Return CurrentText
        End If

        Words = CurrentText.Split(" ")

        If Not CurrentText.Contains("I will") Then
            CurrentText.Replace("I have ", "")
            Select Case Words(0).ToLower
                Case "set", "cet", "shut"
                    GoTo Done
                Case "in", "at", "on", "next"
                    Prefix = "I will "
                    GoTo Done
                Case "dim"
                    Words(0) = "dimmed"
                    GoTo Done
                Case "cancel"
                    Words(0) = "cancelled"
                    GoTo Done
                Case "bright", "brighten", "increase", "decrease", "raise", "lower", "change", "turn", "lock", "unlock", "open", "close"
                    ' "change" and "close" gain "d" ("changed", "closed"); "lock" and "turn" gain
                    ' "ed". "dim" has its own case above because it doubles the final m.
                    If Right(Words(0), 1) = "e" Then Words(0) &= "d" Else Words(0) &= "ed"
                    GoTo Done
                Case Else
                    If Words.Count > 1 Then 'Example, value is being returned
                        Prefix = "The "
                        ' "lights 50 percent" sets Value to "at 50 percent" and blanks "50",
                        ' leaving "lights  is now at 50 percent". After clean-up and the is/are
                        ' step this gives "The lights are now at 50 percent".
                        Select Case Words.Last
                            Case "percent", "degrees"
                                Value = "at " & Words(Words.GetUpperBound(0) - 1) & " " & Words(Words.GetUpperBound(0))
                                Words(Words.GetUpperBound(0) - 1) = ""  'remove the number, it is now part of the value
                            Case Else
                                Value = Words.Last
                        End Select
                        Words(Words.GetUpperBound(0)) = "is now " & Value
                    Else 'custom response
                        ' A single unrecognised word is returned with no prefix.
                        Prefix = ""
                    End If
            End Select
            'Clean up extra spaces
            CurrentText = String.Join(" ", Words)
            ' Blanked words leave runs of spaces after the join; the three-space pass runs first,
            ' then the two-space pass.
            CurrentText = CurrentText.Replace("   ", " ")
            CurrentText = CurrentText.Replace("  ", " ")

            'Determine if "is" needs to be switched to "are"
            Words = CurrentText.Split(" ")
            ' Splitting again makes "is" a word of its own, because it was joined inside the last
            ' element. A plural-looking word before it, one ending in "s", switches it to "are".
            ' If the first word is "is", Words(I - 1) raises and the Catch ends the scan.
            Try
                For I = 0 To Words.GetUpperBound(0)
                    Dim word As String = Words(I)
                    If word = "is" Then
                        If Right(Words(I - 1), 1) = "s" Then
                            Words(I) = "are"
                        End If
                    End If
                Next
            Catch
            End Try
            Done:
            ResponseText &= Prefix & String.Join(" ", Words)
        Else
            ResponseText = CurrentText
        End If

        ' Fallback so that something is always spoken.
        If ResponseText = "" Then ResponseText = "I didn't understand that."
        Return ResponseText
    End Function

    ''' <summary>
    ''' With a response object, the response type picks the wording. Only device and event trigger
    ''' successes are reworded by EditOutgoingText; phrase triggers pass the text as is, and other
    ''' types use fixed sentences or sro fields. Without one, empty text becomes "Ok", which
    ''' EditOutgoingText returns unchanged because it contains "ok". Every result then has its runs
    ''' of spaces collapsed and is trimmed.
    ''' </summary>
    Private Function GenerateOutgoingText(CurrentText As String, Optional ByRef sro As SpeechResponse = Nothing) As String
        Dim ResponseText As String = ""
        If sro IsNot Nothing Then
            Select Case sro.ResponseType
                Case eResponseType.DEVICE_TRIGGER_SUCCESS, eResponseType.EVENT_TRIGGER_SUCCESS
                    ResponseText = EditOutgoingText(CurrentText)
                Case eResponseType.PHRASE_TRIGGER_SUCCESS
                    ResponseText = CurrentText
                Case eResponseType.EVENTS_NOT_FOUND
                    ResponseText = "No events were found."
                Case eResponseType.DEVICES_NOT_FOUND
                    ResponseText = "No voice activated devices were found."
                Case eResponseType.COMMAND_NOT_FOUND
                    ResponseText = "That command was not found on the device."
                Case eResponseType.NO_COMMAND_IN_PHRASE
                    ResponseText = "No command was found in the phrase."
                Case eResponseType.EVENT_NOT_FOUND
                    ResponseText = "That event was not found."
                Case eResponseType.DEVICE_NOT_FOUND
                    ResponseText = "That device was not found."
                Case eResponseType.MULTIPLE_DEVICE_NAMES
                    ResponseText = "More than one device was found with that name combination."
                Case eResponseType.MULTIPLE_EVENT_NAMES
                    ResponseText = "More than one event was found with that name."
                Case eResponseType.NO_USER_FOR_REMINDER
                    ResponseText = "The person the reminder was for was not found in the reminder list."
                Case eResponseType.EVENT_CANCELLED_SUCCESS
                    ResponseText = "The event for the " & sro.DeviceName & " has been cancelled."
                Case eResponseType.CANCELLED_EVENT_NOT_FOUND
                    ResponseText = "The event to be cancelled was not found."
                Case eResponseType.CANCELLED_DEVICE_NOT_FOUND
                    ResponseText = "The device for that event cancellation was not found."
                Case eResponseType.NO_LOCATION_FOUND
                    ResponseText = "No location was found in the command."
                Case eResponseType.CUSTOM
                    ResponseText = sro.CustomResponse
                Case eResponseType.ERROR
                    ' Appends the response's CustomResponse to a fixed error sentence.
                    ResponseText = "The Echo encountered an error " & sro.CustomResponse
                Case Else
                    ResponseText = "I didn't understand the request."
            End Select

        Else
            If CurrentText = "" Then
                CurrentText = "Ok"
            End If
            ResponseText = EditOutgoingText(CurrentText)
        End If
        ResponseText = ResponseText.Replace("   ", " ")
        ResponseText = ResponseText.Replace("  ", " ")
        ResponseText = ResponseText.Trim
        Return ResponseText
    End Function

    ''' <summary>
    ''' Speaks text on a host. The checks run in a fixed order: JSON host, VR rewording, catch-up
    ''' exit, device limit, proxies, sound file, mute, then REMSpeech. The first check that applies
    ''' ends the call, except the VR step, which only rewords the text.
    ''' </summary>
    Public Function speakdev(ByRef device As Short, ByRef txt1 As String, ByRef w As Boolean, ByVal host As String, ByVal LogTTS As Boolean, ByVal IsVR As Boolean) As speak_error_values

        Dim txt As String = ""
        ' The "json:" host stores the generated reply for WebUIJSONPage and returns before the
        ' catch-up and device checks, so nothing is spoken here.
        If (host = "json:") Then
            WebUIJSONPage.SpeakPhrase = GenerateOutgoingText(txt1, ResponseObject)
            If gLogSpeech = True And LogTTS = True Then
                WriteMon("TTS", "Speak (" & host & "):" & txt1)
            End If
            Return speak_error_values.se_ok
        End If

        If IsVR = True Then
            ' txt1 is ByRef, so the caller's variable receives the reworded text.
            txt1 = GenerateOutgoingText(txt1, ResponseObject)
        End If

        If gCatchingUp = True Then Exit Function
        Dim InstanceItem As AbstractPluginHolder

        Try
            ' Device numbers above 100 are accepted as se_ok but nothing is spoken.
            If device > 100 Then
                Return speak_error_values.se_ok
            End If
            If host Is Nothing Then host = ""

            If txt1 Is Nothing Then txt1 = ""

            txt = txt1.Trim

            ' Runs before the file check; ModifySpeak leaves existing file paths untouched, so the
            ' check below still sees the path.
            txt = ModifySpeak(txt) ' convert digits and numbers for proper reading

            If gSpeakProxy Then
                Try

                    ' Each proxy plug-in gets the text. If its holder's SpeakIn raises, the call
                    ' is retried through the plug-in's interface cast to IPlugInAPI.
                    For Each I As DictionaryEntry In gSpeakProxyCol
                        InstanceItem = DirectCast(I.Value, AbstractPluginHolder)
                        If InstanceItem IsNot Nothing Then
                            Try
                                InstanceItem.SpeakIn(device, txt, w, host)

                            Catch ex As Exception

                                Try
                                    Dim r As IAllRemoteAPI
                                    r = InstanceItem.GetInterface
                                    Dim p As IPlugInAPI
                                    p = CType(r, IPlugInAPI)
                                    Dim Name As String = p.Name
                                    p.SpeakIn(device, txt, w, host)

                                Catch e As Exception
                                    WriteMon("Error", "In SpeakDev calling a speak proxy plug-in, exception is " & e.Message)
                                End Try

                            End Try
                        End If
                    Next
                Catch ex As Exception
                    WriteMon("Error", "In SpeakDev SpeakProxy: " & ex.Message)

                End Try
                ' Proxy mode returns se_ok even when proxies fail, and never speaks through
                ' REMSpeech.
                Return speak_error_values.se_ok
            End If


            ' Text naming an existing file is played as a sound instead of spoken.
            If System.IO.File.Exists(FixPath(txt.Trim)) Then
                PlayWavFile(txt, host, -1, -1, w)
                Return speak_error_values.se_ok
            Else
                If gLogSpeech = True And LogTTS = True Then
                    WriteMon("TTS", "Speak (" & host & "):" & txt)
                End If
            End If
            If gMuteSpeech = True Then Return speak_error_values.se_muted
            speakdev = REMSpeech.Speak(txt, w, host, speak_type_values.st_speakdev, False, 0)

            ' Polls every 10 ms, pumping messages with DoEvents, until the host stops speaking or
            ' 60 seconds of wall time pass.
            If w = True Then
                Dim tcount As DateTime
                Dim sp As Boolean
                Dim ts As TimeSpan
                tcount = Now
                Do
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(10)
                    sp = REMSpeech.IsSpeaking(host)
                    ts = Now.Subtract(tcount)
                Loop While sp = True And ts.TotalSeconds < 60
            End If
        Catch ex As Exception
            If gStartingUp = False Then WriteMon("Warning", "In SpeakDev: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same path as speakdev without the JSON host, VR rewording, proxies or null handling, so a
    ''' Nothing txt1 raises and is logged as a warning. Muting ends it silently.
    ''' </summary>
    Public Sub speakdevnoproxy(ByRef device As Short, ByRef txt1 As String, Optional ByRef w As Boolean = False, Optional ByVal host As String = "")

        Dim txt As String = ""
        Dim tries As Integer

        If gCatchingUp = True Then Exit Sub

        Try
            If device > 100 Then
                Exit Sub
            End If


            txt = txt1.Trim

            txt = ModifySpeak(txt) ' convert digits and numbers for proper reading

            If System.IO.File.Exists(FixPath(txt.Trim)) Then
                PlayWavFile(txt, host, -1, -1, w)
                Exit Sub
            Else
                If gLogSpeech = True Then
                    WriteMon("TTS", "Speak: (" & host & "):" & txt)
                End If
            End If
            If gMuteSpeech = True Then Exit Sub
            REMSpeech.Speak(txt, w, host, speak_type_values.st_speakdev, False, 0)

            ' tries counts 10 per pass, so the limit is 6000 passes; time spent in DoEvents is not
            ' counted, so the wait can exceed 60 seconds.
            If w = True Then
                Do
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(10)
                    tries += 10
                Loop While REMSpeech.IsSpeaking(host) = True And tries < 60000
            End If
        Catch ex As Exception
            WriteMon("Warning", "Error in SpeakDevNoProxy: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the name with GetWaveFilePath and passes the file length to Speak as its last
    ''' argument. A zero length is logged but still sent. FileLen raises on a missing file, which
    ''' the catch logs.
    ''' </summary>
    Public Sub PlayWavFile(ByVal fname As String, ByVal host As String, ByVal vol_left As Integer, ByVal vol_right As Integer, ByVal wait As Boolean)

        Dim l As Integer
        Dim full_file_path As String = ""

        Dim tries As Integer

        Try

            Console.WriteLine("PlayWavFile: " & fname)

            full_file_path = GetWaveFilePath(fname)
            l = FileLen(full_file_path)
            If l = 0 Then WriteMon("Error", "File not found or file is 0 length: " & full_file_path)

            ' -1 means keep the current volume; other values are applied through gSpeech before
            ' playing.
            If vol_left <> -1 Then

                gSpeech.SetVolume(vol_left, host)

            End If
            REMSpeech.Speak(full_file_path, wait, host, speak_type_values.st_playwavefile, False, l)

            tries = 0
            ' Same 10 ms polling as speakdevnoproxy, capped by the tries count.
            If wait = True Then
                Do
                    System.Threading.Thread.Sleep(10)
                    Application.DoEvents()
                    tries += 10
                Loop While REMSpeech.IsSpeaking(host) = True And tries < 60000
            End If


        Catch ex As Exception
            WriteMon("Error", "In PlayWavFile: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' gSpeechOK is set True before the listener starts, and StartSpeechRemoting logs its failures
    ''' instead of raising them.
    ''' </summary>
    Public Sub InitSpeechSystem()

        gLastError = ""
        gSpeechOK = True

        StartSpeechRemoting()


    End Sub
    ''' <summary>
    ''' Disconnects each valid host's client, then every service connection. Each step is in its own
    ''' Try so one failure does not stop the rest.
    ''' </summary>
    Public Sub ShutdownSpeechRemoting()
        Dim i As Integer
        Dim h As HomeSeerAPI.RemoteHost

        For i = 0 To UBound(clsREMSpeech.RemoteHostsList)
            Try
                h = clsREMSpeech.RemoteHostsList(i)
                If h.valid = True Then
                    h.client.Disconnect()
                End If
            Catch
            End Try
        Next

        Try
            clsREMSpeechService.DisconnectAll()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Starts the remoting service and logs the port from gSpeechPort; a failure is logged as an
    ''' error and not raised.
    ''' </summary>
    Public Sub StartSpeechRemoting()

        Try
            clsREMSpeechService.Init()
            WriteMon("Speech", "Listening for remote speaker connections on port " & CStr(gSpeechPort))
        Catch ex As Exception
            WriteMon("Error", "Starting Speech Remoting Interface: " & ex.Message)
        End Try


    End Sub

    ' Text to be spoken, made to read right: a minus sign before a number is read "minus", a decimal
    ' point between digits "point". A path to a sound file is left as it is.
    Private Function ModifySpeak(ByVal txt As String) As String
        ' Empty text and existing file paths are returned unchanged, so callers' later File.Exists
        ' checks still match.
        If String.IsNullOrEmpty(txt) OrElse System.IO.File.Exists(FixPath(txt.Trim)) Then Return txt
        ' The lookbehind needs line start or whitespace, so "10-20" is unchanged. "-5.5 degrees"
        ' becomes "minus 5.5 degrees" here and "minus 5 point 5 degrees" on the next line.
        txt = System.Text.RegularExpressions.Regex.Replace(txt, "(?<=^|\s)-(?=\d)", "minus ")
        Return System.Text.RegularExpressions.Regex.Replace(txt, "(?<=\d)\.(?=\d)", " point ")
    End Function

End Class
End Namespace
