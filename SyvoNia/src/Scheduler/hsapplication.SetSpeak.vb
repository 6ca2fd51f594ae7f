' Implements part of the host application's scripting interface: writing device strings and values
' by reference, address or name, storing the remote timeout and security mode, forwarding speech
' and audio calls to gSpeech, triggering events, removing status-change callback scripts, and
' zipping or unzipping on a worker thread. Device lookups go through DeviceListSync, keyed by "K"
' plus the device reference. Value writes go through SetDevValue. String writes stage NewDevString
' and then call CommitDeviceStatusNow. Most methods catch exceptions and return quietly or with a
' default, so a bad script call does not throw back to the caller. The zip methods block the
' caller while polling the worker for a finished flag or a time limit.
#Const VALBEDEX = True
#Region "Imports"
Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports HSCF.Communication.ScsServices.Service
Imports System.Collections.Generic.List(Of SyvoNia.Global_Vars2.StatusChangeItem)
Imports Scheduler.Enums
Imports HomeSeerAPI.Audio
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports SyvoNia
#End Region

Namespace Scheduler
Partial Public Class hsapplication
    Inherits ScsService
    Implements HomeSeerAPI.IHSApplication
    Implements HomeSeer.PluginSdk.IHsController

#Region "Events"

#End Region

#Region "Variables"

#End Region

#Region "Methods"


    ''' <summary>
    ''' References below 1 are ignored. A failed lookup leaves nothing changed. Only HSLast_Change
    ''' is assigned here; no commit is called.
    ''' </summary>
    Public Sub SetDeviceLastChange(dvRef As Integer, change_time As Date) Implements HomeSeerAPI.IHSApplication.SetDeviceLastChange
        If dvRef < 1 Then Exit Sub
        Try
            Dim hspi As DeviceClass = Nothing
            Try
                ' The device list key is "K" plus the reference, so reference 42 is looked up as
                ' "K42". A lookup exception is treated the same as "not found".
                hspi = DeviceListSync("K" & dvRef.ToString)
            Catch ex As Exception
                hspi = Nothing
            End Try
            If hspi IsNot Nothing Then hspi.HSLast_Change = change_time
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Unlike SetDeviceLastChange, there is no guard for references below 1; such a reference
    ''' simply fails the lookup. The new string is only staged in NewDevString and takes effect
    ''' through CommitDeviceStatusNow.
    ''' </summary>
    Public Sub SetDeviceString(ByVal dvRef As Integer, ByVal st As String, ByVal reset As Boolean) Implements HomeSeerAPI.IHSApplication.SetDeviceString
        fDEBUG_PI_CALLS("Calling SetDeviceString: Name: " & dvRef.ToString & " String: " & st)
        Try
            Dim hspi As DeviceClass = Nothing
            Try
                hspi = DeviceListSync("K" & dvRef.ToString)
            Catch ex As Exception
                hspi = Nothing
            End Try
            If hspi Is Nothing = False Then
                hspi.NewDevString = st

                ' Setting ChangedValueORString marks the device as changed, so the commit treats
                ' the write as a change even when the text is the same.
                If reset = True Then
                    hspi.ChangedValueORString = True
                End If

                ' The commit runs whether or not reset was requested.
                Call CommitDeviceStatusNow()

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Takes one of two paths. With reset_lastchange, it stages the string, flags the change and
    ''' commits, like SetDeviceString. Without it, it writes both NewDevString and HSdevString
    ''' directly and calls no commit, so no change is flagged.
    ''' </summary>
    Public Sub SetDeviceStringByName(ByVal devname As String, ByVal strval As String, ByVal reset_lastchange As Boolean) Implements HomeSeerAPI.IHSApplication.SetDeviceStringByName
        fDEBUG_PI_CALLS("Calling SetDeviceStringByName: Name: " & devname & " String: " & strval)
        Try
            Dim hspi As DeviceClass = Nothing
            hspi = GetDeviceRefUsingName(devname)
            If hspi Is Nothing = False Then
                If reset_lastchange = True Then
                    hspi.NewDevString = strval
                    hspi.ChangedValueORString = True
                    Call CommitDeviceStatusNow()
                Else
                    hspi.NewDevString = strval
                    hspi.HSdevString = strval
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resolves the address to a reference with GetDeviceRef; a result below 1 means not found. The
    ''' write always passes True for the trigger flag. There is no outer Try, so an exception from
    ''' GetDeviceRef or SetDevValue reaches the caller.
    ''' </summary>
    Public Sub SetDeviceValue(ByVal Address As String, ByVal Value As Double) Implements HomeSeerAPI.IHSApplication.SetDeviceValue
        fDEBUG_PI_CALLS("Calling SetDeviceValue: Address: " & Address & " Value: " & Value.ToString)
        Dim ret_ref As Integer = 0
        ret_ref = GetDeviceRef(Address)
        If ret_ref >= 1 Then

            Dim hspi As DeviceClass = Nothing
            Try
                hspi = DeviceListSync("K" & ret_ref.ToString)
            Catch ex As Exception
                hspi = Nothing
            End Try
            If hspi IsNot Nothing Then SetDevValue(hspi, Value, True)

        End If

    End Sub

    ''' <summary>
    ''' The device is found by name and written with the trigger flag always True. Any error is
    ''' swallowed.
    ''' </summary>
    Public Sub SetDeviceValueByName(ByVal devname As String, ByVal Value As Double) Implements HomeSeerAPI.IHSApplication.SetDeviceValueByName
        fDEBUG_PI_CALLS("Calling SetDeviceValueByName: Name: " & devname & " Value: " & Value.ToString)

        Try
            Dim hspi As DeviceClass = Nothing
            hspi = GetDeviceRefUsingName(devname)
            If hspi Is Nothing = False Then
                SetDevValue(hspi, Value, True)
            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' The only value setter where the caller chooses the trigger flag passed to SetDevValue.
    ''' </summary>
    Public Sub SetDeviceValueByRef(ByVal dvRef As Integer, ByVal Valuenum As Double, ByVal trigger As Boolean) Implements HomeSeerAPI.IHSApplication.SetDeviceValueByRef
        fDEBUG_PI_CALLS("Calling SetDeviceValueByRef: Ref: " & dvRef.ToString & " Value: " & Valuenum.ToString)

        If dvRef < 1 Then Exit Sub

        Dim hspi1 As DeviceClass = Nothing
        Try
            hspi1 = DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            hspi1 = Nothing
        End Try
        If hspi1 IsNot Nothing Then SetDevValue(hspi1, Valuenum, trigger)


    End Sub

    ''' <summary>
    ''' Stored without any range check.
    ''' </summary>
    Public Sub SetRemoteTimeout(ByVal timeout_seconds As Integer) Implements HomeSeerAPI.IHSApplication.SetRemoteTimeout
        gRemoteTimeout = timeout_seconds
    End Sub

    Public Function GetRemoteTimeout() As Integer Implements HomeSeerAPI.IHSApplication.GetRemoteTimeout
        Try
            Return gRemoteTimeout
        Catch ex As Exception
            ' 32767 is returned only if reading the global throws.
            Return 32767
        End Try
    End Function

    Public Sub SetSecurityMode(ByVal mode As Boolean) Implements HomeSeerAPI.IHSApplication.SetSecurityMode
        gSecurityMode = mode
    End Sub

    Public Sub SetSpeaker(ByVal speaker_name As String, ByVal host As String) Implements HomeSeerAPI.IHSApplication.SetSpeaker
        Try
            ' Errors are logged to the monitor, not thrown to the caller.
            gSpeech.REMSpeech.SetSpeaker(speaker_name, host)
        Catch ex As Exception
            WriteMon("Error", "Setting voice recognition speaker: " & ex.Message)
        End Try
    End Sub

    Public Function SetSpeakingSpeed(ByVal Speed As Integer, Optional Host As String = "") As Integer Implements HomeSeerAPI.IHSApplication.SetSpeakingSpeed
        Dim ret As Integer
        ' The accepted range is -10 to 10. For example, Speed 11 returns 99 without calling the
        ' speech engine.
        If Speed < -10 Or Speed > 10 Then
            Return 99
        End If
        Dim ret1 As Integer
        Try
            ' If this call throws, ret1 keeps its default of 0, so the caller gets 0 instead of
            ' 99.
            ret1 = gSpeech.REMSpeech.SetSpeakingSpeed(Speed, Host)

        Catch ex As Exception
            WriteMon("Error", "In SetSpeakingSpeed script function: " & ex.Message)
        End Try
        ret = ret1
        Return ret
    End Function

    Public Function SetVoice(ByVal VoiceName As String, Optional Host As String = "") As Integer Implements HomeSeerAPI.IHSApplication.SetVoice
        Return gSpeech.SetVoice(VoiceName, Host)
    End Function

    Public Sub SetVolume(ByVal level As Integer, Optional Host As String = "") Implements HomeSeerAPI.IHSApplication.SetVolume
        ' Volumes outside 0 to 100 are logged and dropped, for example 150. No error reaches the
        ' caller.
        If level < 0 Or level > 100 Then
            WriteMon("Error", "A script or external program called SetVolume with an invalid volume value: " & level.ToString)
            Exit Sub
        End If
        gSpeech.SetVolume(level, Host)
    End Sub

    Public Sub SetVRThreshold(Level As Integer)
    End Sub

    Public Sub ShutDown() Implements HomeSeerAPI.IHSApplication.ShutDown
        WriteMon("System", "Application shutdown request from external interface." & GetSource)
        ' Logs the request source first, then asks gPISC_Ref to shut down with both flags False.
        gPISC_Ref.ShutDown(False, False)
    End Sub

    Public ReadOnly Property ShuttingDown As Boolean Implements HomeSeerAPI.IHSApplication.ShuttingDown
        Get
            Return gInShutDown
        End Get
    End Property

    Public Sub Speak(ByVal Text As String, Optional ByVal Wait As Boolean = False, Optional Host As String = "") Implements HomeSeerAPI.IHSApplication.Speak
        Dim HostTouseLater As String = ""
        ' Speech errors are suppressed, so the caller never sees a failure.
        On Error Resume Next

        HostTouseLater = Text

        ' Uses the fixed device number 100, with the same trailing flags (True, False) as SpeakEx.
        gSpeech.speakdev(100, HostTouseLater, Wait, Host, True, False)
    End Sub

    Sub SpeakEx(ByVal Device As Integer, ByVal Text As String, Optional ByVal Wait As Boolean = False, Optional ByVal Host As String = "") Implements HomeSeerAPI.IHSApplication.SpeakEx
        On Error Resume Next
        ' Nothing is turned into an empty string before forwarding.
        If Text Is Nothing = True Then Text = ""
        gSpeech.speakdev(Device, Text, Wait, Host, True, False)
    End Sub

    Sub SpeakProxy(ByVal Device As Integer, ByVal Text As String, ByVal Wait As Boolean, Optional ByVal Host As String = "") Implements HomeSeerAPI.IHSApplication.SpeakProxy
        On Error Resume Next
        If Text Is Nothing = True Then Text = ""
        ' Goes to speakdevnoproxy instead of speakdev.
        gSpeech.speakdevnoproxy(Device, Text, Wait, Host)
    End Sub

    Public Sub SpeakToFile(ByVal Text As String, ByVal Voice As String, ByVal FileName As String) Implements HomeSeerAPI.IHSApplication.SpeakToFile
        ' FixPath is applied only to a non-null name; Nothing is passed through unchanged to
        ' SpeakToFilelocal.
        If FileName Is Nothing = False Then
            FileName = FixPath(FileName)
        End If
        SpeakToFilelocal(Text, Voice, FileName)
    End Sub

    Public Sub StartListen(ByVal Host As String) Implements HomeSeerAPI.IHSApplication.StartListen
        gSpeech.StartListening(Host)
    End Sub

    Public Sub StopListen(ByVal Host As String) Implements HomeSeerAPI.IHSApplication.StopListen
        gSpeech.StopListening(Host)
    End Sub

    Public Sub StopSpeaking(Optional Host As String = "") Implements HomeSeerAPI.IHSApplication.StopSpeaking
        gSpeech.StopSpeaking(Host)

    End Sub

    Public Function SystemUpTime() As String Implements HomeSeerAPI.IHSApplication.SystemUpTime
        Return GetSystemUpTime()
    End Function

    Public Function SystemUpTimeTS() As System.TimeSpan Implements HomeSeerAPI.IHSApplication.SystemUpTimeTS
        ' Elapsed time from gProgStartTime to the current local time.
        Return Now.Subtract(gProgStartTime)
    End Function

    Public Sub testcall(ByVal p1 As String, Optional ByVal p2 As String = "")

    End Sub

    ''' <summary>
    ''' Returns 0 when no event has the given name. Otherwise it returns 1 or 0 from
    ''' TriggerEvent_local, called with its wait flag True. If that call throws, the catch falls
    ''' through and the function returns the Integer default, 0.
    ''' </summary>
    Public Function TriggerEventAndWait(ByVal Name As String) As Integer Implements HomeSeerAPI.IHSApplication.TriggerEventAndWait
        Dim evt As Classes.EventClass = Nothing
        Try
            evt = EventManager.GetEvent(Name)
        Catch ex As Exception
            evt = Nothing
        End Try

        If evt Is Nothing Then
            Return 0 'event not found
        End If

        Try
            Return IIf(TriggerEvent_local(evt.evRef, "", 0, "", True), 1, 0)
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Same flow as TriggerEventAndWait, but the last argument to TriggerEvent_local is False, so
    ''' the caller does not wait.
    ''' </summary>
    Public Function TriggerEvent(ByVal Name As String) As Integer Implements HomeSeerAPI.IHSApplication.TriggerEvent
        Dim evt As Classes.EventClass = Nothing
        Try
            evt = EventManager.GetEvent(Name)
        Catch ex As Exception
            evt = Nothing
        End Try

        If evt Is Nothing Then
            Return 0 'event not found
        End If

        Try
            Return IIf(TriggerEvent_local(evt.evRef, "", 0, "", False), 1, 0)
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Serves both the legacy interface and the plugin SDK interface. It passes a source text that
    ''' labels the trigger and turns any exception into False.
    ''' </summary>
    Public Function TriggerEventByRef(ByVal evRef As Integer) As Boolean Implements HomeSeerAPI.IHSApplication.TriggerEventByRef, HomeSeer.PluginSdk.IHsController.TriggerEventByRef
        Try
            Return TriggerEvent_local(evRef, "By TriggerEventByRef", 0, "", False)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function TriggerEventEx(ByVal line As Integer, ByVal Name As String, ByVal voice_command As String) As Integer Implements HomeSeerAPI.IHSApplication.TriggerEventEx

        ' A null or empty name is normalized to "" before lookup.
        If StringIsNullOrEmpty(Name) Then Name = ""
        Dim evt As Classes.EventClass = Nothing
        Try
            Dim obj As Object = EventManager.GetEvent(Name)


            evt = obj
        Catch ex As Exception
            evt = Nothing
        End Try

        If evt Is Nothing Then
            Return 0 'event not found
        End If

        Try
            ' CShort narrows the line number. A value outside the Short range, such as 40000,
            ' throws an overflow, which is caught, so the function returns 0.
            Return IIf(TriggerEvent_local(evt.evRef, "", CShort(line), voice_command, False), 1, 0)
        Catch ex As Exception
        End Try

    End Function

    Public Sub UnMuteAudio(ByVal Optional Host As String = "") Implements HomeSeerAPI.IHSApplication.UnMuteAudio
        gSpeech.UnMuteAudio(Host)
    End Sub

    Public Sub UnPauseAudio(ByVal Optional Host As String = "") Implements HomeSeerAPI.IHSApplication.UnPauseAudio
        gSpeech.UnPauseAudio(Host)
    End Sub


    ''' <summary>
    ''' Removes every entry whose script matches after trimming, ignoring case. It also removes any
    ''' entry with a null or blank script. A null or blank argument does nothing.
    ''' </summary>
    Public Sub UnRegisterStatusChangeCB(ByVal script As String) Implements HomeSeerAPI.IHSApplication.UnRegisterStatusChangeCB
        If script Is Nothing = True Then Exit Sub
        If String.IsNullOrEmpty(script.Trim) Then Exit Sub

        Try
            If gStatusChangeCBScript Is Nothing = True Then Exit Sub

nextitem:
            ' After each RemoveAt, GoTo restarts the scan from index 0, because removal shifts
            ' later items and would invalidate the For bounds. For example, with "a.vb", " ",
            ' "A.VB" and the argument "a.vb", the passes remove index 0, then the blank entry,
            ' then "A.VB", and the count check then exits.
            While True
                If gStatusChangeCBScript.Count < 1 Then Exit Sub
                Dim item As SyvoNia.Global_Vars2.StatusChangeItem
                For i = 0 To gStatusChangeCBScript.Count - 1
                    item = gStatusChangeCBScript(i)
                    If item.script Is Nothing = True Then
                        gStatusChangeCBScript.RemoveAt(i)
                        GoTo nextitem
                    End If
                    If String.IsNullOrEmpty(item.script.Trim) Then
                        gStatusChangeCBScript.RemoveAt(i)
                        GoTo nextitem
                    End If
                    If item.script.Trim.ToLower = script.Trim.ToLower Then
                        gStatusChangeCBScript.RemoveAt(i)
                        GoTo nextitem
                    End If
                Next
                ' Reached only after a full pass with no removal, meaning nothing left matches.
                Exit While
            End While
        Catch ex As Exception

        End Try
    End Sub


    Public Function Zip(ByVal WhatToZip As String, ByVal zipFileName As String) As String Implements HomeSeerAPI.IHSApplication.Zip
        ' Defaults are compression level 6, no password, RemoveBase True and Flatten False. The
        ' same defaults hold for ZipPass, which sets the password, and ZipLevel, which sets the
        ' level.
        Return ZipEx(WhatToZip, zipFileName, 6, "", True, False)
    End Function

    Public Function ZipPass(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal pass As String) As String Implements HomeSeerAPI.IHSApplication.ZipPass
        Return ZipEx(WhatToZip, zipFileName, 6, pass, True, False)
    End Function

    Public Function ZipLevel(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal level As Integer, ByVal pass As String) As String Implements HomeSeerAPI.IHSApplication.ZipLevel
        Return ZipEx(WhatToZip, zipFileName, level, pass, True, False)
    End Function

    ''' <summary>
    ''' Starts the zip worker, then blocks, polling once per wait(1). Polling stops when the thread
    ''' is gone, the thread is dead, Finished is set, or about five minutes have passed. The result
    ''' is ZipError, with Nothing treated as "".
    ''' </summary>
    Public Function ZipEx(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal level As Integer, ByVal pass As String, ByVal RemoveBase As Boolean, ByVal Flatten As Boolean) As String Implements HomeSeerAPI.IHSApplication.ZipEx
        Dim za As New clsZipAction
        za.ToZip = WhatToZip
        za.ZipFileName = zipFileName
        za.Level = level
        za.Pass = pass
        za.RemoveBase = RemoveBase
        za.Flatten = Flatten
        za.Start_ZipFile()
        ' If the worker exposes no Thread object, the loop exits at once and the result depends
        ' only on Finished and ZipError.
        Dim zt As System.Threading.Thread = CType(za.ThreadObject, System.Threading.Thread)

        Dim t1 As Date = Date.Now
        Do
            If zt Is Nothing Then Exit Do
            If zt.IsAlive = False Then Exit Do
            If za.Finished = True Then Exit Do
            ' Gives up just under five minutes. The worker thread is not stopped and may keep
            ' running after this returns.
            If Now.Subtract(t1).TotalMinutes > 4.999 Then Exit Do
            wait(1)
        Loop

        Dim s = za.ZipError
        If s Is Nothing Then s = ""

        ' An unfinished run with no error text still reports an error, so an empty return occurs
        ' only when Finished was set.
        If za.Finished = False Then
            If String.IsNullOrEmpty(s.Trim) = True Then s = "Error, Zip done without Finished flag set - outcome unknown."
        End If
        Return s

    End Function


    Public Function UnZip(ByVal filename As String) As String Implements HomeSeerAPI.IHSApplication.UnZip
        ' Defaults are no destination, directory structure kept, no overwrite and no password.
        ' UnZipDest and UnZipDestIgnore fill in only the destination and directory options.
        Return UnZipEx(filename, "", False, False, "")
    End Function

    Public Function UnZipDest(ByVal filename As String, ByVal destination As String) As String Implements HomeSeerAPI.IHSApplication.UnZipDest
        Return UnZipEx(filename, destination, False, False, "")
    End Function

    Public Function UnZipDestIgnore(ByVal filename As String, ByVal destination As String, ByVal IgnoreZipDirs As Boolean) As String Implements HomeSeerAPI.IHSApplication.UnZipDestIgnore
        Return UnZipEx(filename, destination, IgnoreZipDirs, False, "")
    End Function

    ''' <summary>
    ''' Unzips on a worker thread and waits with DoEvents instead of a sleep, so the loop spins
    ''' continuously. The result follows the same ZipError and Finished rules as ZipEx.
    ''' </summary>
    Public Function UnZipEx(ByVal filename As String, ByVal destination As String, ByVal IgnoreZipDirs As Boolean, ByVal OverWrite As Boolean, ByVal password As String) As String Implements HomeSeerAPI.IHSApplication.UnZipEx
        Dim za As New clsZipAction
        za.Filename = filename
        za.Destination = destination
        za.IgnoreZipDirs = IgnoreZipDirs
        za.OverWrite = OverWrite
        za.Password = password
        za.Start_UnZipFile()
        Dim zt As System.Threading.Thread = CType(za.ThreadObject, System.Threading.Thread)
        Dim t1 As Date = Date.Now
        Do
            If zt Is Nothing Then Exit Do
            If zt.IsAlive = False Then Exit Do
            If za.Finished = True Then Exit Do
            ' Finished was just checked False, so the Or clause is normally true and the time
            ' limit decides. DateDiff counts minute boundaries crossed, so 10:00:59 to 10:11:00
            ' gives 11, which is over 10, and the loop exits.
            If ((zt.ThreadState = System.Threading.ThreadState.Running) Or (zt.ThreadState = System.Threading.ThreadState.WaitSleepJoin) Or (za.Finished = False)) AndAlso Not (System.Math.Abs(DateDiff(DateInterval.Minute, t1, Now)) > 10) Then
                SyvoNia.Global_Utils.Application.DoEvents()

            Else
                Exit Do
            End If
        Loop



        Dim s = za.ZipError
        If s Is Nothing Then s = ""

        If za.Finished = False Then
            ' As in ZipEx, a silent unfinished run is turned into an explicit error message.
            If String.IsNullOrEmpty(s.Trim) = True Then s = "Error, UnZip done without Finished flag set - outcome unknown."
        End If
        Return s
    End Function

#End Region

End Class
End Namespace
