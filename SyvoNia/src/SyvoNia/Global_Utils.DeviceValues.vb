' Provides the module's shared helpers for debug logging, device lookup and status changes,
' sunrise and sunset calculation, reading config files and parsing times. Device helpers look up
' entries in DeviceListSync using the key "K" followed by the reference number, and they fail soft
' by returning Nothing, -1, "" or "Unknown". Setters with trigger_event set stage the new state in
' NewDevValue or NEW_InvalidValue, set ChangedValueORString, and then call CommitDeviceStatusNow.
' Without trigger_event they write the staged and current fields together. Control matching builds
' on CAPICode.CAPIGetAllControls, and the linked-device path feeds matches to Exec.ExecQ.
Option Strict Off

Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Collections.Concurrent
Imports System.Data.OleDb
Imports Scheduler
Imports Scheduler.Classes
Imports System.Text.RegularExpressions

Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports HomeSeerAPI
Imports System.Windows.Forms
Namespace SyvoNia
Partial Module Global_Utils

    'Writes the raw server data to a file for debugging
    Public Sub WriteServerData(ByVal Index As Integer, ByVal Data() As Byte)
        Dim sFName As String = "\Server_Data.log"
        Dim FullPath As String = ""
        Dim sAllData As String = ""
        Dim sLine As String = ""
        Dim NullData As Boolean = False
        Dim sHexDumpLine As String = ""
        SyncLock ServerDataWriteLock
            ' The DEBUG_SERVER check runs inside the lock, so every caller is serialized even when
            ' server logging is off.
            If (gDebug And DEBUG_SERVER) = 0 Then Exit Sub
            ' A null array and an empty array both write only the header and this marker, and then
            ' leave early, so the hex loop below never sees an empty Data.
            If Data Is Nothing Then
                sAllData = "(No Data, Empty)"
                NullData = True
            Else
                If Data.Length = 0 Then
                    sAllData = "(No Data, Empty)"
                    NullData = True
                Else
                    ' The result is split on hyphens below, and each token index is also used as a
                    ' byte offset into Data for the text column, so tokens and bytes must line up
                    ' one to one.
                    sAllData = BytesToDebugString(Data)
                End If
            End If
            ' sFName already starts with a backslash, so it is appended directly to this folder
            ' path.
            FullPath = gExePath & "\Debug Logs"
            If Directory.Exists(FixPath(FullPath)) = False Then Directory.CreateDirectory(FixPath(FullPath))

            ' Month and day are not zero-padded, and the "hh" specifier gives a 12-hour clock with
            ' no AM/PM marker.
            sLine = vbCrLf & "-----------------------------------------------" & vbCrLf & Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString & "_" & Format(Now, "hh:mm:ss:ffff") & ": Index=" & Index.ToString & vbCrLf
            ' Each write opens, appends and closes the file on its own, so a failure here is
            ' logged and the data lines are still attempted.
            Try
                Dim text As StreamWriter = File.AppendText(FixPath(FullPath & sFName))
                text.Write(sLine)
                text.Close()
            Catch ex As Exception
                WriteMon("Error", "Error in WriteServerData(1) writing file: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
            If NullData = True Then
                Try
                    Dim text As StreamWriter = File.AppendText(FixPath(FullPath & sFName))
                    text.Write(sAllData & vbCrLf)
                    text.Close()
                Catch ex As Exception
                    WriteMon("Error", "Error in WriteServerData(2) writing file: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try
                Exit Sub
            End If
            ' Dump lines hold 16 tokens each. For 20 bytes (UBound 19), the first line covers
            ' tokens 0 to 15, and the second line starts at 16 with its end of 31 clamped to 19.
            Dim s() As String = Split(sAllData, "-")
            Dim x As Integer
            If Not s Is Nothing Then
                If s.Length > 0 Then
                    Dim st As Integer = 0
                    Dim ed As Integer = 15
                    Do
                        If st > UBound(s) Then
                            st = UBound(s)
                        End If
                        If ed > UBound(s) Then
                            ed = UBound(s)
                        End If
                        sLine = ""
                        For x = st To ed
                            If sLine.Trim = "" Then
                                sLine = s(x)
                            Else
                                sLine = sLine & " " & s(x)
                            End If
                        Next
                        Try
                            ' The text column decodes the same byte span as the tokens, with count
                            ' ed-st+1. A decoding failure puts "ERROR" in this column instead of
                            ' dropping the line.
                            sHexDumpLine = Web_Server.WebEncoding.GetString(Data, st, ed - st + 1)
                        Catch ex As Exception
                            sHexDumpLine = "ERROR"
                        End Try
                        sLine = sLine & " : " & sHexDumpLine
                        Try
                            Dim text As StreamWriter = File.AppendText(FixPath(FullPath & sFName))
                            text.Write(sLine & vbCrLf)
                            text.Close()
                        Catch ex As Exception
                            WriteMon("Error", "Error in WriteServerData(3) writing file: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        End Try

                        ' The loop ends once the last token has been written, and st then moves to
                        ' just past the previous end.
                        If ed >= UBound(s) Then Exit Sub
                        st = ed + 1
                        ed = ed + 16
                    Loop
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Routes a timestamped message to one per-category file and also to the shared composite file.
    ''' It does nothing when debugging is off, unless bForce is set.
    ''' </summary>
    Public Sub WriteDebugLog(ByVal txt As String, ByVal DebugType As Integer, Optional ByVal bForce As Boolean = False, Optional ByVal RAWFile As Boolean = False, Optional ByVal ThreadFile As Boolean = False, Optional ByVal ExecFile As Boolean = False, Optional ByVal COMMLog As Boolean = False)
        Dim sFName As String = ""
        Dim sFName2 As String = "\Debug_Composite.log"
        Dim FullPath As String = ""
        If gDebug < 1 And bForce = False Then Exit Sub
        If Not Directory.Exists(FixPath(gExePath & "\Debug Logs")) Then
            Directory.CreateDirectory(FixPath(gExePath & "\Debug Logs"))
        End If
        FullPath = gExePath & "\Debug Logs"
        ' Only the first matching flag in this order picks the file, so a DebugType with both
        ' DEBUG_EVENTS and DEBUG_SERVER goes to the events log. A type with none of these flags
        ' goes to the "other" log.
        If (DebugType And DEBUG_SCRIPTS) = DEBUG_SCRIPTS Then
            sFName = "\Debug_Scripts.log"
        ElseIf (DebugType And DEBUG_EVENTS) = DEBUG_EVENTS Then
            sFName = "\Debug_Events.log"
        ElseIf (DebugType And DEBUG_CONDITIONS) = DEBUG_CONDITIONS Then
            sFName = "\Debug_Conditions.log"
        ElseIf (DebugType And DEBUG_STATUS_CHANGE) = DEBUG_STATUS_CHANGE Then
            sFName = "\Debug_StatusChange.log"
        ElseIf (DebugType And DEBUG_TRACE) = DEBUG_TRACE Then
            sFName = "\Debug_Trace.log"
        ElseIf (DebugType And DEBUG_PI_CALLS) = DEBUG_PI_CALLS Then
            sFName = "\Debug_Plug-Ins.log"
        ElseIf (DebugType And DEBUG_DATABASE) = DEBUG_DATABASE Then
            sFName = "\Debug_Database.log"
        ElseIf (DebugType And DEBUG_SERVER) = DEBUG_SERVER Then
            sFName = "\Debug_Server.log"
        ElseIf (DebugType And DEBUG_VR) = DEBUG_VR Then
            sFName = "\Debug_VR.log"
        Else
            sFName = "\Debug_Other.log"
        End If

        txt = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString & "_" & Format(Now, "hh:mm:ss:ffff") & ": " & txt & vbCrLf
        Try
            Dim text As StreamWriter = File.AppendText(FixPath(FullPath & sFName))
            text.Write(txt)
            text.Close()
        Catch ex As Exception
            ' If the category file cannot be written, the composite write is skipped as well.
            Exit Sub
        End Try
        ' Failures on the composite file are ignored silently.
        Try
            Dim text2 As StreamWriter = File.AppendText(FixPath(FullPath & sFName2))
            text2.Write(txt)
            text2.Close()
        Catch ex2 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Passes the lookup straight to EventManager.GetEvent by event name.
    ''' </summary>
    Public Function GetEventRef(ByVal Name As String) As EventClass
        GetEventRef = EventManager.GetEvent(Name)
    End Function

    ''' <summary>
    ''' Walks every device in enumeration order and returns the first one whose name, optionally
    ''' combined with its locations, equals loc_name when trimmed and compared without case.
    ''' </summary>
    Public Function GetDeviceRefUsingName(ByVal loc_name As String) As DeviceClass
        Dim dv As DeviceClass = Nothing
        ' Returns Nothing at once when the device list is empty or the name is blank, so no
        ' enumeration is started.
        If (DeviceListSync.Count = 0) Or (loc_name.Trim = "") Then Return Nothing
        Try
            Dim sDvEnum As clsDeviceEnumeration
            sDvEnum = DV_Request(DeviceList_Request.AllDevices, "")
            While sDvEnum.Finished = False
                dv = sDvEnum.GetNext()
                If Not dv Is Nothing Then
                    ' Null locations are replaced with "" on the device object itself, so the
                    ' concatenations below cannot fail.
                    If dv.HSLocation Is Nothing Then
                        dv.HSLocation = ""
                    End If
                    If dv.HSLocation2 Is Nothing Then
                        dv.HSLocation2 = ""
                    End If
                    If Not dv.HSName.Trim = "" Then
                        ' With location "Kitchen", location2 "Upstairs" and name "Lamp", these all
                        ' match: "Kitchen Lamp", "Upstairs Lamp", "Kitchen Upstairs Lamp",
                        ' "Kitchen\\Upstairs//Lamp", "Upstairs Kitchen Lamp" and plain "Lamp".
                        ' Because a bare name matches, the first device with that name wins when
                        ' names repeat.
                        If ((dv.HSLocation & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper And Not dv.HSLocation.Trim = "") Or ((dv.HSLocation2 & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper And Not dv.HSLocation2.Trim = "") Or ((dv.HSLocation & " " & dv.HSLocation2 & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) Or ((dv.HSLocation & "\\" & dv.HSLocation2 & "//" & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) Or ((dv.HSLocation2 & " " & dv.HSLocation & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) Or (dv.HSName.Trim.ToUpper = loc_name.Trim.ToUpper) Then
                            Return dv
                        End If
                    End If
                End If
            End While
        Catch ex As Exception
            WriteMon("Error", "GetDeviceRef error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Computes sunrise, sunset and solar noon into globals, and stores the current time zone name
    ''' and daylight-saving state.
    ''' </summary>
    Public Sub GetSunRiseSunSet()

        Dim hPos As Integer
        Dim sTime As String = ""
        Dim TimeZo As Double
        Dim oneTimeZone As System.TimeZone = System.TimeZone.CurrentTimeZone
        Dim record_year As Integer = Date.Now.Year

        Dim oUtcOffset As TimeSpan = oneTimeZone.GetUtcOffset(Now)
        Try
            Dim lng As String = ""
            ' Longitude comes from the config setting, with the given string as the default, while
            ' latitude comes from the gLatitude global.
            lng = GetConfigSetting("HomeSeer", "Settings", "gLongitude", "71.03")

            Dim Sun As New clsSunrise

            fDEBUG_TRACE("Enter GetSunRiseSunSet")

            ' Converts the current UTC offset to the standard-time offset with its sign flipped. A
            ' zone at -4 hours in summer becomes -5 after removing daylight saving, and is then
            ' passed as 5. Daylight saving is passed to clsSunrise separately through DaySavings.
            TimeZo = (oUtcOffset.TotalHours)
            If oneTimeZone.IsDaylightSavingTime(Now) = True Then
                Sun.DaySavings = True
                gTimeZone = oneTimeZone.DaylightName
                TimeZo -= 1
            Else
                Sun.DaySavings = False
                gTimeZone = oneTimeZone.StandardName
            End If
            TimeZo = TimeZo * -1
            gDaylightSavings = Sun.DaySavings
            Sun.Latitude = Val(gLatitude.Trim)
            Sun.Longitude = Val(lng.Trim)
            Sun.TimeZone = TimeZo
            Sun.CalculateSun()
            gSunriseDt = Sun.Sunrise
            gSunsetDt = Sun.Sunset
            sTime = FormatDateTime(gSunriseDt, DateFormat.LongTime)

            ' Removes the seconds from the long time string. For "6:12:45 AM" the second colon is
            ' at position 5, so Left gives "6:12" and Mid from position 8 gives " AM", which
            ' yields "6:12 AM". Without a second colon the string is kept as it is.
            hPos = InStr(sTime, ":")
            hPos = InStr(hPos + 1, sTime, ":")
            If Not hPos = 0 Then sTime = Left(sTime, hPos - 1) & Mid$(sTime, hPos + 3)
            gSunrise = sTime
            sTime = FormatDateTime(gSunsetDt, DateFormat.LongTime)
            hPos = InStr(sTime, ":")
            hPos = InStr(hPos + 1, sTime, ":")
            If Not hPos = 0 Then sTime = Left(sTime, hPos - 1) & Mid$(sTime, hPos + 3)
            gSunset = sTime

            gSolarNoon = Sun.SolarNoon
            ' Solar noon is rounded to the minute by DateTimeRound.
            gSolarNoon = DateTimeRound(gSolarNoon, DateInterval.Minute, False)

            fDEBUG_TRACE("Exit GetSunRiseSunSet")
        Catch ex As Exception
            ' The exception detail is not logged. Globals assigned before the failure keep their
            ' new values, and the rest keep their earlier values.
            WriteMon("Warning", "Error calculating sunrise/sunset", "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Has no declared return type, so under Option Strict Off it returns Object, which here holds
    ''' a String.
    ''' </summary>
    Public Function GetConfig(ByVal fname As String, ByVal Value As String)

        Dim S As String = ""
        Dim pos As Integer
        Dim ret As String = ""
        ' If opening the file fails, control jumps to the cleanup label with sr still Nothing.
        ' Close then fails under Resume Next, and the function returns "".
        On Error GoTo get_config_done
        Dim sr As StreamReader = File.OpenText(FixPath(fname))
        While Not sr.EndOfStream
            S = sr.ReadLine
            ' The first line that contains Value anywhere, and that also has "=" followed later by
            ' "]", gives the text between the first "=" and the next "]". For "Key=abc]x" this
            ' returns "abc". Lines that contain Value but lack either character are skipped.
            pos = InStr(1, S, Value)
            If pos Then
                pos = InStr(1, S, "=")
                If pos Then
                    S = Mid(S, pos + 1)
                    pos = InStr(1, S, "]")
                    If pos Then
                        ret = Mid(S, 1, pos - 1)
                        Exit While
                    End If
                End If
            End If
        End While
get_config_done:
        On Error Resume Next
        sr.Close()
        Return ret
    End Function

    ''' <summary>
    ''' Parses "h:mm"-style text into total minutes. "1:30" gives 90, and "1:2:30" gives 150 because
    ''' only the last group before a colon is captured as hours.
    ''' </summary>
    Public Function ConvertToMinutes(ByVal tm As String) As Integer
        On Error Resume Next
        Dim TimeFrameMatches As Match = Regex.Match(tm, "(?:(?<hours>\d*):)*(?<minutes>\d+)")
        Dim hh, mm As Integer
        If TimeFrameMatches.Success Then
            ' For plain "45" the hours group is empty, so Convert.ToInt32 throws. Resume Next then
            ' leaves hh at 0, and the result is 45. Text with no digits fails the match and
            ' returns 0.
            hh = Convert.ToInt32(TimeFrameMatches.Groups.Item("hours").Value)
            mm = Convert.ToInt32(TimeFrameMatches.Groups.Item("minutes").Value)
            Return (hh * 60) + mm
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns -1 when the reference is not in DeviceListSync or the lookup throws. Otherwise it
    ''' returns the current HSdevValue.
    ''' </summary>
    Public Function GetDeviceValue(ByVal ref As Integer) As Double
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync("K" & ref.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Return -1
        Return dv.HSdevValue
    End Function

    Public Sub SetDevValue(ByVal Ref As Integer, ByVal Value As Double, ByVal trigger_event As Boolean)
        ' References below 1 are ignored before any lookup.
        If Ref < 1 Then Exit Sub
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync("K" & Ref.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Exit Sub
        Try
            ' With trigger_event, only the staged value and the change flag are set, and
            ' HSdevValue is left unchanged here before CommitDeviceStatusNow runs. Without it,
            ' both fields are set to the same value and no commit is called.
            If trigger_event = True Then
                dv.NewDevValue = Value
                dv.ChangedValueORString = True
            Else
                dv.NewDevValue = Value
                dv.HSdevValue = Value
            End If
        Catch ex As Exception
        End Try
        If trigger_event = True Then
            CommitDeviceStatusNow()
        End If

    End Sub

    ''' <summary>
    ''' Works like the reference-number overload, and additionally drives a linked device. It does
    ''' not look up DeviceListSync, and it starts no linked-device work when dv is Nothing.
    ''' </summary>
    Public Sub SetDevValue(ByRef dv As DeviceClass, ByVal Value As Double, ByVal trigger_event As Boolean)
        If dv Is Nothing Then Exit Sub
        Try
            If trigger_event = True Then
                dv.NewDevValue = Value
                dv.ChangedValueORString = True
            Else
                dv.NewDevValue = Value
                dv.HSdevValue = Value
            End If
            ' When a linked device exists and its value differs, the control on that device
            ' matching the new value is queued as a one-item list. The worker's event is signalled
            ' only after the item is enqueued, so the worker finds the list waiting. No work is
            ' queued when no control matches.
            If dv.HSLinkedDevice <> 0 Then
                Dim LinkedDevice As DeviceClass = GetDeviceByRef(dv.HSLinkedDevice)
                If (Not LinkedDevice Is Nothing) AndAlso (LinkedDevice.HSdevValue <> Value) Then
                    Dim tStatusControl As CAPI.CAPIControl = GetCCByValue(LinkedDevice, Value)
                    If tStatusControl Is Nothing = False Then
                        Dim EventTriggerList As New List(Of CAPI.CAPIControl)
                        EventTriggerList.Add(tStatusControl)

                        Exec.ExecQ.Enqueue(CObj(EventTriggerList))
                        Exec.AREV_EXEC_EV.Set()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        If trigger_event = True Then
            CommitDeviceStatusNow()
        End If
    End Sub

    ''' <summary>
    ''' Wraps the value-based control match so that any exception becomes Nothing.
    ''' </summary>
    Public Function GetCCByValue(dv As DeviceClass, value As Double) As CAPI.CAPIControl
        Try
            Return GetDeviceCAPIControlMatch(dv, value)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors SetDevValue for the invalid flag: NEW_InvalidValue is staged, and InvalidValue is
    ''' written directly only when trigger_event is off.
    ''' </summary>
    Public Sub SetDevInvalid(ByVal Ref As Integer, ByVal Invalid As Boolean, ByVal trigger_event As Boolean)
        If Ref < 1 Then Exit Sub
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync("K" & Ref.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Exit Sub
        Try
            If trigger_event = True Then
                dv.NEW_InvalidValue = Invalid
                dv.ChangedValueORString = True
            Else
                dv.NEW_InvalidValue = Invalid
                dv.InvalidValue = Invalid
            End If
        Catch ex As Exception
        End Try
        If trigger_event = True Then
            CommitDeviceStatusNow()
        End If
    End Sub

    ''' <summary>
    ''' Overload for a device already in hand. It matches the reference-number version except for
    ''' the lookup, and it has no linked-device handling.
    ''' </summary>
    Public Sub SetDevInvalid(ByRef dv As DeviceClass, ByVal Invalid As Boolean, ByVal trigger_event As Boolean)
        If dv Is Nothing Then Exit Sub
        Try
            If trigger_event = True Then
                dv.NEW_InvalidValue = Invalid
                dv.ChangedValueORString = True
            Else
                dv.NEW_InvalidValue = Invalid
                dv.InvalidValue = Invalid
            End If
        Catch ex As Exception
        End Try
        If trigger_event = True Then
            CommitDeviceStatusNow()
        End If
    End Sub

    ''' <summary>
    ''' Returns only the stored status string, with no fallback to value/status pairs, and gives ""
    ''' for a missing device or an empty string.
    ''' </summary>
    Public Function GetDeviceStringPure(ByRef dv As DeviceClass) As String
        On Error Resume Next
        If dv Is Nothing Then Return ""
        Dim s As String = ""
        s = dv.HSdevString
        If StringIsNullOrEmpty(s) Then
            Return ""
        Else
            Return s
        End If
    End Function

    ''' <summary>
    ''' Returns the stored string when present. Otherwise it builds one from the value/status pairs
    ''' using the current value, scale text and additional display data. It returns "" when the
    ''' device has no status pairs.
    ''' </summary>
    Public Function GetDeviceString(ByRef dv As DeviceClass) As String
        Dim s As String = ""
        On Error Resume Next
        If dv Is Nothing Then Return ""
        s = dv.HSdevString

        If StringIsNullOrEmpty(s) Then

            If dv.VSPairs.CountStatus < 1 Then
                Return ""
            End If
            s = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)

        End If
        Return s
    End Function

    ''' <summary>
    ''' Returns "Unknown" for a reference below 1, a missing device, or a last-change value equal to
    ''' its type's default. Otherwise it returns the value's ToString.
    ''' </summary>
    Public Function TimeLastChange(ByVal dvRef As Integer) As String
        If dvRef < 1 Then Return "Unknown"
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Return "Unknown"
        If dv.HSLast_Change = Nothing Then
            Return "Unknown"
        Else
            Return dv.HSLast_Change.ToString
        End If
    End Function

    Public Function TimeLastChange(ByRef dv As DeviceClass) As String
        If dv Is Nothing Then Return "Unknown"
        If dv.HSLast_Change = Nothing Then
            Return "Unknown"
        Else
            Return dv.HSLast_Change.ToString
        End If
    End Function

    ''' <summary>
    ''' Finds the first control, in list order, that covers Value. Range controls match when
    ''' RangeStart &lt;= Value &lt;= RangeEnd, and other controls match when their numeric
    ''' ControlValue equals Value exactly.
    ''' </summary>
    Public Function GetDeviceCAPIControlMatch(ByRef dv As DeviceClass, ByVal Value As Double) As CAPI.CAPIControl
        If dv Is Nothing Then Return Nothing
        Dim tList As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv, True)
        If tList Is Nothing Then Return Nothing
        If tList.Count < 1 Then Return Nothing
        Dim tControl As CAPI.CAPIControl = Nothing
        Dim ch_found As CAPI.CAPIControl = Nothing
        For Each tControl In tList
            If Not tControl Is Nothing Then
                If Not tControl.Range Is Nothing Then
                    If (Value >= tControl.Range.RangeStart And Value <= tControl.Range.RangeEnd) = True Then
                        ' The matched range control is changed in place to carry this value and a
                        ' built label. With prefix "Dim ", suffix "%" and value 40, the label
                        ' becomes "Dim 40%".
                        tControl.ControlValue = Value
                        tControl.Label = tControl.Range.RangeStatusPrefix & Value & tControl.Range.RangeStatusSuffix
                        ch_found = tControl
                        Exit For
                    End If
                Else
                    ' Non-numeric control values are skipped, and conversion failures are
                    ' swallowed so the scan goes on to the next control.
                    If IsNumeric(tControl.ControlValue) = True Then
                        Try
                            If Convert.ToDouble(tControl.ControlValue) = Value Then
                                ch_found = tControl
                                Exit For

                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        Next
        Return ch_found
    End Function

    ''' <summary>
    ''' Matches controls by label, trimmed and compared without case. Optional labels are appended
    ''' with spaces and tried in further passes.
    ''' </summary>
    Public Function GetDeviceCAPIControlMatch(ByRef dv As DeviceClass, ByVal Label As String, Optional Label2 As String = "", Optional Label3 As String = "", Optional Label4 As String = "") As CAPI.CAPIControl
        If dv Is Nothing Then Return Nothing
        If StringIsNullOrEmpty(Label) = True Then Return Nothing
        Dim tList As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv, False)
        If tList Is Nothing Then Return Nothing
        If tList.Count < 1 Then Return Nothing
        Dim tControl As CAPI.CAPIControl = Nothing
        Dim ch_found As CAPI.CAPIControl = Nothing

        ' The first pass uses Label alone and keeps the first exact match in list order.
        For Each tControl In tList
            If Not tControl Is Nothing Then
                If StringIsNullOrEmpty(tControl.Label) = False Then
                    If tControl.Label.Trim.ToLower = Label.Trim.ToLower Then
                        ch_found = tControl
                        Exit For
                    End If
                End If
            End If
        Next
        ' Each later pass widens the search text cumulatively, for example from "Dim" to "Dim
        ' 50%". A hit in a later pass replaces the earlier match, while a miss keeps it. An empty
        ' Label2 leaves the text unchanged for the Label3 pass.
        If Not Label2 = "" Then
            Label = Label & " " & Label2
            For Each tControl In tList
                If Not tControl Is Nothing Then
                    If StringIsNullOrEmpty(tControl.Label) = False Then
                        If tControl.Label.Trim.ToLower = Label.Trim.ToLower Then
                            ch_found = tControl
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        If Not Label3 = "" Then
            Label = Label & " " & Label3
            For Each tControl In tList
                If Not tControl Is Nothing Then
                    If StringIsNullOrEmpty(tControl.Label) = False Then
                        If tControl.Label.Trim.ToLower = Label.Trim.ToLower Then
                            ch_found = tControl
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        If Not Label4 = "" Then
            Label = Label & " " & Label4
            For Each tControl In tList
                If Not tControl Is Nothing Then
                    If StringIsNullOrEmpty(tControl.Label) = False Then
                        If tControl.Label.Trim.ToLower = Label.Trim.ToLower Then
                            ch_found = tControl
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        Return ch_found
    End Function

End Module
End Namespace
