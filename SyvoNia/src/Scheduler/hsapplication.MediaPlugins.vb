' Exposes media playback, speech muting, device creation, event flags, plugin dispatch, COM ports,
' ping, power-fail catch-up, log access and directory listing through the IHSApplication and
' _hsapplication interfaces, and for a few members IHsController. Most members are thin wrappers
' that forward to shared objects such as gSpeech.REMSpeech, gclsComPorts, EventManager,
' PluginUtil.IOobjs and gLogSystem. Shared state includes gMEDIAFilename, which holds the last
' media file played with no specific host, and gcolNoLog, a per-thread table keyed by "K" plus the
' managed thread id. For device creation, NewDeviceEx builds and registers the device, and
' NewDevice and NewDeviceRef derive their return values from its result.
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports System.Text
Imports HomeSeerAPI.Constants
Imports SyvoNia
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Namespace Scheduler
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements _hsapplication
    Implements HomeSeerAPI.IHSApplication
    Implements HomeSeer.PluginSdk.IHsController

    ''' <summary>
    ''' Sends MEDIA_OP_isPLAYING to the remote speech object and compares its trimmed, lower-cased
    ''' reply to "true", so " TRUE " counts as playing. When an exception is logged, the function
    ''' ends without a Return, so Visual Basic returns the default False.
    ''' </summary>
    Public Function MEDIAIsPlaying(Optional ByVal Host As String = "") As Boolean Implements IHSApplication.MEDIAIsPlaying, _hsapplication.MEDIAIsPlaying
        Try
            If gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIA_OP_isPLAYING,
                                                     "", Host).Trim.ToLower = "true" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in MediaIsPlaying: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Function
    ''' <summary>
    ''' Mode True sends MEDIA_OP_MUTE and False sends MEDIA_OP_UNMUTE. There is no handler here, so
    ''' errors from MEDIAFunction reach the caller.
    ''' </summary>
    Public Sub MEDIAMute(ByVal Mode As Boolean, Optional ByVal Host As String = "") Implements IHSApplication.MEDIAMute, _hsapplication.MEDIAMute
        If Mode = True Then
            gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIA_OP_MUTE, "", Host)
        Else
            gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIA_OP_UNMUTE, "", Host)
        End If
    End Sub
    Public Sub MEDIAPause(Optional ByVal Host As String = "") Implements IHSApplication.MEDIAPause, _hsapplication.MEDIAPause
        gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIA_OP_PAUSE, "", Host)
    End Sub
    ''' <summary>
    ''' An empty FileName replays something. For a named host it asks that host for its last media,
    ''' and for an empty or "*" host it uses gMEDIAFilename. A given FileName is played as is and is
    ''' remembered only when the host is empty or "*", so MEDIAPlay("a.mp3") followed by MEDIAPlay()
    ''' plays "a.mp3" again.
    ''' </summary>
    Public Sub MEDIAPlay(Optional ByVal FileName As String = "", Optional ByVal Host As String = "") Implements IHSApplication.MEDIAPlay, _hsapplication.MEDIAPlay
        Dim media_file As String = ""
        Dim dummy As String = ""

        ' Nulls become empty strings so that the Trim calls and comparisons below cannot throw.
        If Host Is Nothing Then Host = ""
        If FileName Is Nothing Then FileName = ""

        If String.IsNullOrEmpty(FileName.Trim) Then
            ' Host is trimmed only for the "*" test, so " * " counts as the default host, while a
            ' host of only spaces is passed on as a named host.
            If Not (Host = "" Or Host.Trim = "*") Then
                media_file = gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIA_OP_getLASTMEDIA, dummy, Host)
            Else
                media_file = gMEDIAFilename
            End If
        Else
            media_file = FileName
            If Host = "" Or Host.Trim = "*" Then gMEDIAFilename = FileName
        End If

        gSpeech.REMSpeech.MEDIAPlay(media_file, Host)
    End Sub
    Public Sub MEDIAStop(Optional ByVal Host As String = "") Implements IHSApplication.MEDIAStop, _hsapplication.MEDIAStop
        gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIA_OP_STOP, "", Host)
    End Sub
    Public Sub MEDIAUnPause(Optional ByVal Host As String = "") Implements IHSApplication.MEDIAUnPause, _hsapplication.MEDIAUnPause
        gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIA_OP_UNPAUSE, "", Host)
    End Sub
    ''' <summary>
    ''' Get converts the string reply of MEDIA_OP_GET_VOL to Integer by implicit conversion, and a
    ''' non-numeric reply throws to the caller. Set sends the value as a string with
    ''' MEDIA_OP_SET_VOL.
    ''' </summary>
    Public Property MEDIAVolume(Optional ByVal Host As String = "") As Integer
        Get
            Dim tmp As Integer = gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIA_OP_GET_VOL, "", Host)
            Return tmp
        End Get
        Set(Value As Integer)
            gSpeech.REMSpeech.MEDIAFunction(HomeSeerAPI.media_operation_values.MEDIA_OP_SET_VOL, Convert.ToString(Value), Host)
        End Set
    End Property
    Public Sub MuteAudio(Optional ByVal Host As String = "") Implements IHSApplication.MuteAudio, _hsapplication.MuteAudio
        gSpeech.MuteAudio(Host)
    End Sub
    ''' <summary>
    ''' Reads and writes gSpeech.gMuteSpeech directly, with no other checks.
    ''' </summary>
    Public Property MuteSpeech() As Boolean Implements IHSApplication.MuteSpeech, _hsapplication.MuteSpeech
        Get
            Return gSpeech.gMuteSpeech
        End Get
        Set(Value As Boolean)
            gSpeech.gMuteSpeech = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns the one-based position of the new device in DeviceListSync, looked up by "K" plus
    ''' its reference, so index 4 gives 5. If NewDeviceEx returns Nothing, On Error Resume Next
    ''' skips the failing lookup and devindex stays -1, so the caller gets 999.
    ''' </summary>
    Public Function NewDevice(ByVal Name As String) As Integer Implements _hsapplication.NewDevice, IHSApplication.NewDevice
        Dim NewHSD As DeviceClass = Nothing
        Dim devindex As Integer = -1
        On Error Resume Next
        NewHSD = NewDeviceEx(Name)
        devindex = DeviceListSync.IndexOfKey("K" & NewHSD.HSRef.ToString)
        If devindex = -1 Then
            WriteMon("Error", "NewDevice got an index return value of -1", "", 0, "HomeSeer", 0, True, 0, 0)
            Return 999
        Else
            Return devindex + 1
        End If
    End Function
    ''' <summary>
    ''' Tries up to ten references from GenDevRef and keeps the first one that DV_Request accepts
    ''' for Add_Device. Only a device that was added is then saved through DoDBConfigItem.
    ''' </summary>
    Public Function NewDeviceEx(ByVal Name As String) As DeviceClass
        Dim NewHSD As DeviceClass = Nothing
        On Error Resume Next
        NewHSD = New DeviceClass
        NewHSD.HSName = Name
        NewHSD.HSLocation = ""
        NewHSD.HSLocation2 = ""
        Dim loopcount As Integer
        For loopcount = 0 To 9
            NewHSD.HSRef = GenDevRef()
            If DV_Request(DeviceList_Request.Add_Device, NewHSD) Then Exit For
        Next
        ' A For loop that completes without Exit For leaves loopcount at 10. Success on attempt k
        ' leaves it at k, from 0 to 9, so only the exhausted case reaches this branch.
        If loopcount >= 10 Then
            WriteMon("Error", "NewDeviceEx failed to create and add a new device.", "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End If

        SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, NewHSD, 0)
        Return NewHSD
    End Function
    ''' <summary>
    ''' If NewDeviceEx returns Nothing, reading HSRef fails and On Error Resume Next skips the
    ''' Return, so the function returns the Integer default 0.
    ''' </summary>
    Public Function NewDeviceRef(ByVal Name As String) As Integer Implements _hsapplication.NewDeviceRef, IHSApplication.NewDeviceRef
        Dim NewHSD As DeviceClass = Nothing
        On Error Resume Next
        NewHSD = NewDeviceEx(Name)
        Return NewHSD.HSRef
    End Function
    ''' <summary>
    ''' A lookup that throws is handled like a missing event, and in both cases the call does
    ''' nothing. Otherwise it sets the DEL_AFTER_TRIG misc flag on the event.
    ''' </summary>
    Public Sub DeleteAfterTrigger_Set(ByVal evRef As Integer) Implements IHSApplication.DeleteAfterTrigger_Set, _hsapplication.DeleteAfterTrigger_Set, IHsController.DeleteAfterTrigger_Set
        Dim ev As EventClass = Nothing

        Try
            ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        If Not ev Is Nothing Then
            ev.Misc_Set(evMISC.DEL_AFTER_TRIG)
        End If
    End Sub
    ''' <summary>
    ''' Mirror of DeleteAfterTrigger_Set that clears DEL_AFTER_TRIG, with the same silent no-op for
    ''' an unknown reference.
    ''' </summary>
    Public Sub DeleteAfterTrigger_Clear(ByVal evRef As Integer) Implements IHSApplication.DeleteAfterTrigger_Clear, _hsapplication.DeleteAfterTrigger_Clear, IHsController.DeleteAfterTrigger_Clear
        Dim ev As EventClass = Nothing

        Try
            ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        If Not ev Is Nothing Then
            ev.Misc_Clear(evMISC.DEL_AFTER_TRIG)
        End If
    End Sub

    Public Function NumModules() As Integer
        Return NumModulesReal()
    End Function
    Public Function NumThreads() As Integer
        Return NumThreadsReal()
    End Function
    ''' <summary>
    ''' Returns the previous-event globals. When the stored name is empty, it first calls
    ''' SetLastEventVariables to fill them and then reads them again. sEvent is cleared first, so a
    ''' failure leaves it "" and dtEvent may keep the caller's value.
    ''' </summary>
    Public Sub GetPreviousEventRan(ByRef sEvent As String, ByRef dtEvent As Date) Implements _hsapplication.GetPreviousEventRan, IHSApplication.GetPreviousEventRan
        sEvent = ""
        Try
            sEvent = gPRELastEventTriggered
            dtEvent = gPRELastEventTriggeredTime
            If sEvent = "" Then
                SetLastEventVariables(gPRELastEventTriggered, gPRELastEventTriggeredTime)
                sEvent = gPRELastEventTriggered
                dtEvent = gPRELastEventTriggeredTime
            End If
        Catch ex As Exception
            WriteMon("Error", "GetPreviousEventRan error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Holds a per-thread flag in gcolNoLog under "K" plus the managed thread id. A thread with no
    ''' entry reads False, and any read error also yields False.
    ''' </summary>
    Public Property NoLog() As Boolean Implements _hsapplication.NoLog, IHSApplication.NoLog
        Get
            Dim tid_ As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
            Dim tmp As New clsNoLog

            Try
                If gcolNoLog.ContainsKey("K" & tid_.ToString) Then
                    tmp = gcolNoLog.Item("K" & tid_.ToString)
                    Return tmp.bNoLog
                Else
                    Return False
                End If
            Catch ex As Exception
                WriteMon("Error", "NoLog GET, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim tid_ As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
            Dim tmp As New clsNoLog

            Try
                ' An existing entry gets only its flag updated. dteDate is stamped with Date.Now
                ' only when the entry is first created.
                If gcolNoLog.ContainsKey("K" & tid_.ToString) Then
                    tmp = gcolNoLog.Item("K" & tid_.ToString)
                    tmp.bNoLog = Value
                Else
                    tmp.bNoLog = Value
                    tmp.dteDate = Date.Now
                    gcolNoLog.Add("K" & tid_.ToString, tmp)
                End If
            Catch ex As Exception
                WriteMon("Error", "NoLog SET, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Uses ControlChars.NewLine (CR LF) as the terminator and otherwise behaves as
    ''' OpenComPortTerm, which hands everything to gclsComPorts.
    ''' </summary>
    Public Function OpenComPort(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String) As String Implements _hsapplication.OpenComPort, IHSApplication.OpenComPort
        Return OpenComPortTerm(port, Config, mode, cb_script, cb_func, ControlChars.NewLine)
    End Function

    Public Function OpenComPortTerm(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String, term As String) As String Implements _hsapplication.OpenComPortTerm, IHSApplication.OpenComPortTerm
        Return gclsComPorts.OpenComPort(port, Config, mode, cb_script, cb_func, term)
    End Function
    Public Sub PauseAudio(Optional ByVal Host As String = "") Implements IHSApplication.PauseAudio, _hsapplication.PauseAudio
        gSpeech.PauseAudio(Host)
    End Sub
    ''' <summary>
    ''' Maps the outcome to fixed codes: 1 when CPing.Ping returns -1, 0 for any other Ping result,
    ''' 26118 when Open fails, and -1 after a logged exception.
    ''' </summary>
    Public Function ping(ByVal host As String, Optional ByVal timeout As Integer = 0) As Integer Implements _hsapplication.ping, IHSApplication.ping
        Try
            Dim p As New ICMP_Packet.CPing
            p.HostName = host
            If p.Open Then
                If p.Ping() = -1 Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Return 26118
            End If
        Catch ex As Exception
            WriteMon(ELogType.Warning, "HomeSeer", "Ping function returned an error:  " & ex.Message)
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Passes -1 for both channel volumes, where PlayWavFileVol passes the caller's left and right
    ''' values.
    ''' </summary>
    Public Sub PlayWavFile(ByVal FileName As String, Optional ByVal Host As String = "", Optional ByVal Wait As Boolean = False) Implements IHSApplication.PlayWavFile, _hsapplication.PlayWavFile
        gSpeech.PlayWavFile(FileName, Host, -1, -1, Wait)
    End Sub
    Public Sub PlayWavFileVol(ByVal FileName As String, ByVal vol_left As Integer, ByVal vol_right As Integer, Optional ByVal Host As String = "", Optional ByVal Wait As Boolean = False) Implements IHSApplication.PlayWavFileVol, _hsapplication.PlayWavFileVol
        gSpeech.PlayWavFile(FileName, Host, vol_left, vol_right, Wait)
    End Sub
    ''' <summary>
    ''' Returns Nothing when gHSPI or PluginUtil.IOobjs is missing or there are no holders.
    ''' Otherwise each holder with a non-blank name gives "Name:Instance", or "Name:" without an
    ''' instance, so name "Lights" with instance "2" gives "Lights:2". Null holders, blank names and
    ''' per-entry exceptions are skipped, which can leave an empty array.
    ''' </summary>
    Public Function GetPluginsList() As String() Implements _hsapplication.GetPluginsList, IHSApplication.GetPluginsList
        Dim Plugs As New List(Of String)
        Dim p As AbstractPluginHolder
        Dim sPlug As String = ""
        If gHSPI Is Nothing Then Return Nothing
        If PluginUtil.IOobjs Is Nothing Then Return Nothing
        If PluginUtil.IOobjs.Count < 1 Then Return Nothing

        For index As Integer = 0 To PluginUtil.IOobjs.Count - 1
            Try
                p = PluginUtil.IOobjs.Values(index)
                If p Is Nothing Then
                    Continue For
                End If
                sPlug = ""
                If p.PluginName Is Nothing Then
                    Continue For
                End If
                If String.IsNullOrEmpty(p.PluginName.Trim()) Then
                    Continue For
                End If
                sPlug = p.PluginName
                If p.InstanceName IsNot Nothing AndAlso Not String.IsNullOrEmpty(p.InstanceName.Trim()) Then
                    sPlug = sPlug & ":" & p.InstanceName
                Else
                    sPlug = sPlug & ":"
                End If
                Plugs.Add(sPlug)
            Catch es As Exception

            End Try
        Next
        Return Plugs.ToArray
    End Function
    ''' <summary>
    ''' "hstouch server" in any case goes to gHSTouchPlug. Otherwise the first holder whose name and
    ''' instance match case-insensitively is called, and the loop stops. With no match the result is
    ''' Nothing. Errors are logged and rethrown as an AggregateException that wraps the original.
    ''' </summary>
    Public Function PluginFunction(ByVal plugname As String, ByVal pluginstance As String, ByVal [func] As String, ByVal parms() As Object) As Object Implements _hsapplication.PluginFunction, IHSApplication.PluginFunction
        Dim p As AbstractPluginHolder
        Dim tmp As Object = Nothing
        If plugname.ToLower = "hstouch server" Then
            tmp = gHSTouchPlug.PluginFunction([func], parms)
            Return tmp
        End If

        Try
            For index = 0 To PluginUtil.IOobjs.Count - 1
                p = PluginUtil.IOobjs.Values(index)
                If Not p Is Nothing Then
                    If p.PluginName.ToLower = plugname?.ToLower And p.InstanceName.ToLower = pluginstance?.ToLower Then
                        tmp = p.PluginFunction([func], parms)
                        p = Nothing
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            WriteMon(ELogType.Error, plugname, $"Error while executing PluginFunction {[func]} with {parms.Length} parameters - {ex.Message}")
            Throw New AggregateException($"Error while executing PluginFunction {[func]} with {parms.Length} parameters - {ex.Message}", ex)
        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' Unlike PluginFunction, the loop does not stop at a match, so the value of the last matching
    ''' holder is returned. There is no exception handling, so errors reach the caller.
    ''' </summary>
    Public Function PluginPropertyGet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal parms() As Object) As Object Implements IHSApplication.PluginPropertyGet, _hsapplication.PluginPropertyGet
        Dim p As AbstractPluginHolder
        Dim tmp As Object = Nothing
        If plugname.ToLower = "hstouch server" Then
            tmp = gHSTouchPlug.PluginPropertyGet(prop, parms)
            Return tmp
        End If
        For Each p In PluginUtil.IOobjs.Values
            If Not p Is Nothing Then
                If p.PluginName.ToLower = plugname.ToLower And p.InstanceName.ToLower = pluginstance.ToLower Then
                    tmp = p.PluginPropertyGet(prop, parms)
                End If
            End If
        Next
        Return tmp
    End Function
    ''' <summary>
    ''' The HSTouch branch does not return. After setting the property on gHSTouchPlug, the method
    ''' still scans IOobjs and sets the value on every holder whose name and instance match.
    ''' </summary>
    Public Sub PluginPropertySet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal value As Object) Implements IHSApplication.PluginPropertySet, _hsapplication.PluginPropertySet, IHsController.LegacyPluginPropertySet
        Dim p As AbstractPluginHolder
        If plugname.ToLower = "hstouch server" Then
            gHSTouchPlug.PluginPropertySet(prop, value)
        End If
        For Each p In PluginUtil.IOobjs.Values
            If Not p Is Nothing Then
                If p.PluginName.ToLower = plugname.ToLower And p.InstanceName.ToLower = pluginstance.ToLower Then
                    p.PluginPropertySet(prop, value)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads last_event_time from powerfail.ini, with the current time as default. It parses that
    ''' value in the HS format, then falls back to Convert.ToDateTime and finally to Now. If the
    ''' stored time is 10 minutes old, Trigger.CatchUp receives that time; a missing key yields
    ''' roughly now and no catch-up.
    ''' </summary>
    Public Sub PowerFailRecover() Implements _hsapplication.PowerFailRecover, IHSApplication.PowerFailRecover
        Dim LastDate As Date = Now
        Dim CurDate As Date = Now
        Dim strCurDate As String = DateToStringHSFormat(Now)
        Dim strLastDate As String = ""

        Try
            strLastDate = GetSettingWithFile("HomeSeer", "Settings", "last_event_time", strCurDate, "powerfail.ini")
        Catch ex As Exception
            strLastDate = strCurDate
        End Try
        Try
            LastDate = DateFromStringHSFormat(strLastDate)
        Catch ex As Exception
            LastDate = Date.MinValue
        End Try
        ' Date.MinValue marks a failed parse, whether an exception was caught or the parser itself
        ' returned MinValue. Falling back to Now makes the gap below tiny, so an unreadable value
        ' never triggers catch-up.
        If LastDate = Date.MinValue Then
            Try
                LastDate = Convert.ToDateTime(strLastDate)
            Catch ex As Exception
                LastDate = Date.MinValue
            End Try

            If LastDate = Date.MinValue Then LastDate = Now
        End If
        ' A gap under 501 ms, or a stored time in the future, which gives a negative gap, ends the
        ' call without catch-up.
        If CurDate.Subtract(LastDate).TotalMilliseconds < 501 Then Exit Sub

        Trigger.CatchUp(LastDate)
    End Sub
    ''' <summary>
    ''' Returns "" before the log system exists and otherwise returns GetLog(False).
    ''' </summary>
    Public Function LogGet() As String Implements _hsapplication.LogGet, IHSApplication.LogGet
        If gLogSystem Is Nothing Then Return ""
        Return gLogSystem.GetLog(False)
    End Function
    ''' <summary>
    ''' Joins the entries filled in by RecurseDirectories with commas. dirs starts with one slot, so
    ''' a result whose upper bound is still 0 returns "". With On Error Resume Next, any failing
    ''' statement is skipped rather than raised.
    ''' </summary>
    Public Function RecurseFiles(ByVal SourceDir As String) As String Implements _hsapplication.RecurseFiles, IHSApplication.RecurseFiles
        Dim dirs(0) As String
        Dim retval As New Text.StringBuilder
        Dim i As Integer

        On Error Resume Next

        SyvoNia.Zip.RecurseDirectories(SourceDir, dirs)
        If UBound(dirs) = 0 Then Return ""
        For i = 0 To UBound(dirs)
            If retval.Length = 0 Then
                retval.Append(dirs(i))
            Else
                retval.Append("," & dirs(i))
            End If
        Next
        Return retval.ToString
    End Function
    ''' <summary>
    ''' Returns Nothing for a null or blank SourceDir or when no entries come back. dirs starts
    ''' empty (upper bound -1), so here a single entry is returned, unlike in RecurseFiles.
    ''' </summary>
    Public Function RecurseFilesEx(ByVal SourceDir As String) As String() Implements _hsapplication.RecurseFilesEx, IHSApplication.RecurseFilesEx
        If SourceDir Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(SourceDir.Trim()) Then Return Nothing
        Dim retval As New List(Of String)
        Dim dirs(-1) As String
        Dim i As Integer
        On Error Resume Next

        SyvoNia.Zip.RecurseDirectories(SourceDir, dirs)
        If UBound(dirs) = -1 Then Return Nothing
        For i = 0 To dirs.Length - 1
            retval.Add(dirs(i))
        Next
        Return retval.ToArray
    End Function

End Class
End Namespace
