' Defines one time-of-day trigger for scheduled events, with sixteen subtypes chosen by the
' subtype number: a fixed time, before or after a time, sunrise or sunset with or without an
' offset, daytime or nighttime, windows bounded by a sun event and a set time, and a between
' range. The Condition flag marks the trigger as a condition. It also picks minute precision and
' short time strings, where the unset flag gives seconds and long time strings. BuildUI renders
' the editor controls, ProcessPostUI parses the posted form back into ev_time and ev_offset,
' FormatUI renders a readable summary, and TriggerTrue tests a given time against the rule. All
' four share the subtype, flag, time, offset and security_offset fields. The first of BuildUI,
' FormatUI or TriggerTrue to see the owning event's security flag with a zero offset fills
' security_offset.
Imports System.Runtime.Serialization

Namespace Classes
    ''' <summary>
    ''' Fields marked OptionalField may be absent from older serialized data, and in that case they
    ''' keep their type defaults after deserialization.
    ''' </summary>
    <Serializable()> _
Public Class EvTrig_TIME
    Implements EvTrig_BASE

    ''' <summary>
    ''' Selects the rule, from 1 to 16. Any other value renders as an empty string, is never
    ''' configured and never evaluates true.
    ''' </summary>
    Private mvarTriggerSubType As Integer

    ''' <summary>
    ''' ProcessPostUI ignores any posted control whose decoded trigger group differs from this
    ''' value.
    ''' </summary>
    Private mvarTriggerGroupID As Short

    ''' <summary>
    ''' Holds the key passed to EventManager.GetEvent to find the owning event, whose SECURITY and
    ''' INCLUDE_PF flags shape display and evaluation.
    ''' </summary>
    Private mvarRef As Integer

    ''' <summary>
    ''' When set, the trigger is a condition: subtypes 2, 3 and 10 to 16 only exist in this mode,
    ''' comparisons use whole minutes, and times show without seconds. When clear, comparisons use
    ''' seconds.
    ''' </summary>
    Private mvarCondition As Boolean

    ''' <summary>
    ''' Bit flags read and written through Misc, Misc_Set and Misc_Clear. Reading TriggerConfigured
    ''' keeps the TRIGGER_CONFIGURED bit in step.
    ''' </summary>
    Private mvarTrigMISC As UInt32

    ''' <summary>
    ''' Minutes added to computed times when the event has the SECURITY flag and gSecurityMode is
    ''' on. Zero means none has been generated yet.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public security_offset As Short

    ''' <summary>
    ''' The actual time 
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public ev_time As DateTime = Date.MinValue
    Private mvar_ev_time As DateTime
    ''' <summary>
    ''' Offset from sunrise or sunset: subtypes 5 and 8 subtract it and 6 and 9 add it. A zero
    ''' offset leaves those subtypes unconfigured.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public ev_offset As TimeSpan

    '' serialized items
    Public ev_between_time_from As DateTime = Date.MinValue
    ''' <summary>
    ''' This field and ev_between_time_from bound subtype 16. Only their hour, minute and second are
    ''' used, and MinValue in either one leaves that subtype unconfigured.
    ''' </summary>
    Public ev_between_time_to As DateTime = Date.MinValue
    Private mvarMessage As String = ""
    ''' <summary>
    ''' Deserialization of a Serializable type does not run field initializers, so TriggerTrue
    ''' recreates this lock object when it finds Nothing.
    ''' </summary>
    Private TriggerTrueTimeLock As Object = New Object()

    ''' <summary>
    ''' Excluded from JSON. Both accessors turn Nothing into an empty string, so callers never
    ''' receive Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
        Get
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Every subtype can act as a condition, so the trigger number is ignored.
    ''' </summary>
    ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            Return True
        End Get
    End Property

    ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            Return True
        End Get
    End Property

    Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
        Get
            Return (mvarTriggerSubType)
        End Get
        Set(value As Integer)
            mvarTriggerSubType = value
        End Set
    End Property

    ''' <summary>
    ''' Matches the subtype numbers 1 to 16 that SubTriggerName labels.
    ''' </summary>
    ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            Return (16)
        End Get
    End Property

    ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
        Get

            ' Passing -1 makes the indexed overload label the current subtype.
            Return (SubTriggerName(-1))


        End Get
    End Property


    ''' <summary>
    ''' A negative index means the current subtype, and any other value names a subtype directly.
    ''' Condition-only subtypes (2, 3, 10 to 16) return an empty label while Condition is false, so
    ''' SubTriggerName(10) gives "" for a trigger that is not a condition.
    ''' </summary>
    ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            Dim iCurrSubType As Integer

            If iSubTrig < 0 Then
                iCurrSubType = mvarTriggerSubType
            Else
                iCurrSubType = iSubTrig
            End If

            Select Case iCurrSubType
                Case 1
                    Return "The Time is This:"
                Case 2
                    If mvarCondition Then
                        Return "The Time is Before This:"
                    Else
                        Return ""
                    End If
                Case 3
                    If mvarCondition Then
                        Return "The Time is After This:"
                    Else
                        Return ""
                    End If
                Case 4
                    Return "The Time is Sunrise"
                Case 5
                    Return "The Time is This Before Sunrise"
                Case 6
                    Return "The Time is This After Sunrise"
                Case 7
                    Return "The Time is Sunset"
                Case 8
                    Return "The Time is This Before Sunset"
                Case 9
                    Return "The Time is This After Sunset"
                Case 10
                    If mvarCondition Then
                        Return "The Time is Daytime (after Sunrise, before Sunset)."
                    Else
                        Return ""
                    End If
                Case 11
                    If mvarCondition Then
                        Return "The Time is Nighttime (after Sunset, before Sunrise)."
                    Else
                        Return ""
                    End If
                Case 12
                    If mvarCondition Then
                        Return "The Time is Before Sunrise, but After This:"
                    Else
                        Return ""
                    End If
                Case 13
                    If mvarCondition Then
                        Return "The Time is Before Sunset, but After This:"
                    Else
                        Return ""
                    End If
                Case 14
                    If mvarCondition Then
                        Return "The Time is After Sunrise, but Before This:"
                    Else
                        Return ""
                    End If
                Case 15
                    If mvarCondition Then
                        Return "The Time is After Sunset, but Before This:"
                    Else
                        Return ""
                    End If
                Case 16
                    If mvarCondition Then
                        Return "The Time is Between..."
                    Else
                        Return ""
                    End If
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Computes whether the subtype has the values it needs, and as a side effect records the
    ''' answer in the TRIGGER_CONFIGURED bit. Sun events (4, 7) and daytime or nighttime (10, 11)
    ''' need nothing. Offset subtypes need a nonzero ev_offset, time subtypes need ev_time set away
    ''' from MinValue, and 16 needs both bounds.
    ''' </summary>
    ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            Dim bRes As Boolean = False

            Select Case mvarTriggerSubType
                Case 4, 7
                    bRes = True
                Case 5, 6, 8, 9
                    If ev_offset.TotalSeconds = 0 Then
                        bRes = False
                    Else
                        bRes = True
                    End If
                Case 1, 2, 3, 12, 13, 14, 15
                    If ev_time = Date.MinValue Then
                        bRes = False
                    Else
                        bRes = True
                    End If
                Case 10, 11
                    bRes = True
                Case 16
                    If ev_between_time_from = Date.MinValue Or ev_between_time_to = Date.MinValue Then
                        bRes = False
                    Else
                        bRes = True
                    End If
                Case Else
                    bRes = False
            End Select

            ' Condition-only subtypes are never configured while Condition is false. For example,
            ' subtype 12 with ev_time 22:00 and Condition false gives False and clears the bit.
            Select Case mvarTriggerSubType
                Case 2, 3, 10 To 15
                    If mvarCondition = False Then
                        bRes = False
                    End If
            End Select

            ' Writing the bit here lets Misc(TRIGGER_CONFIGURED) report the result of the latest
            ' read without recomputing it.
            If bRes = True Then
                Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
            Else
                Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
            End If

            Return (bRes)
        End Get
    End Property

    ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
        Get
            Return ("The Time Is...")
        End Get
    End Property

    ''' <summary>
    ''' With a default of 0 and IgnoreAndPopulate, JSON output omits a group ID of 0, and a missing
    ''' value loads as 0.
    ''' </summary>
    <System.ComponentModel.DefaultValue(CType(0, Short)),
         Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
        Get
            Return (mvarTriggerGroupID)
        End Get
        Set(value As Short)
            mvarTriggerGroupID = value
        End Set
    End Property

    Public Property evRef() As Integer Implements EvTrig_BASE.evRef
        Get
            Return (mvarRef)
        End Get
        Set(value As Integer)
            mvarRef = value
        End Set
    End Property

    ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
        Get
            Return (TRIGGER_TYPE.TYPE_TIME)
        End Get
    End Property

    ''' <summary>
    ''' Not written to or read from JSON, so these flags come back only through other paths, such as
    ''' reading TriggerConfigured.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property iTrigMisc As UInt32 Implements EvTrig_BASE.iTrigMisc
        Get
            Return mvarTrigMISC
        End Get
        Set(value As UInt32)
            mvarTrigMISC = value
        End Set
    End Property
    ''' <summary>
    ''' True when any bit of CheckMisc is set. With a multi-bit mask, one shared bit is enough.
    ''' </summary>
    Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc

        If CBool(mvarTrigMISC And CheckMisc) = True Then
            Return (True)
        Else
            Return (False)
        End If

    End Function

    Public Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set

        mvarTrigMISC = mvarTrigMISC Or Misc

    End Sub

    Public Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear

        ' Clears only the bits given and leaves all other flags as they were.
        mvarTrigMISC = mvarTrigMISC And (Not (Misc))

    End Sub

    ''' <summary>
    ''' Returns HTML for editing the current subtype's value. Control ids are "Offset" or "evTime"
    ''' followed by sUnique, which ProcessPostUI decodes and matches by name. Subtypes 10 and 11 and
    ''' unknown subtypes return "". Any exception is swallowed, and whatever HTML was built so far
    ''' is returned.
    ''' </summary>
    Friend Overloads Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI

        Dim stb As New Text.StringBuilder

        Dim oTime As clsJQuery.jqTimePicker
        Dim dt As Date = Date.MinValue
        Dim bSecurity As Boolean = False
        Dim sSecurity As String = ""
        Dim ev As EventClass = Nothing

        ' A failed lookup is treated like a missing event, so no security marker is shown.
        Try
            ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            ev = Nothing
        End Try
        If ev IsNot Nothing Then
            If ev.MiscCheck(evMISC.SECURITY) Then bSecurity = True
        End If
        ' Generates the security offset once. Later calls find it nonzero and keep it, so display
        ' and evaluation use the same shift.
        If bSecurity And security_offset = 0 Then security_offset = GenerateSecurityOffset()

        If bSecurity Then sSecurity = " " & Web_UI_Util.HTML_Font("", "", "event_Txt_String") & "(Security)</font>"

        Try
            Select Case mvarTriggerSubType
                Case 4, 7
                    stb.Append("which is at ")
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & vbNewLine)
                    ' Pure sun subtypes have nothing to edit and show the computed time read-only.
                    ' The security shift applies only when the event flag and the global security
                    ' mode are both on.
                    If mvarTriggerSubType = 4 Then
                        dt = TriggerDateTimeSunrise(bSecurity And gSecurityMode)
                    Else
                        dt = TriggerDateTimeSunset(bSecurity And gSecurityMode)
                    End If
                    ' Precision follows Condition, matching how TriggerTrue compares: minutes for
                    ' conditions, seconds otherwise.
                    If mvarCondition = True Then
                        stb.Append(dt.ToShortTimeString & sSecurity)
                    Else
                        stb.Append(dt.ToLongTimeString & sSecurity)
                    End If
                    stb.Append("</font>" & vbNewLine)

                Case 5, 6, 8, 9
                    ' The offset editor hides days and shows seconds only when the trigger is not
                    ' a condition. submitForm posts the form when the value changes.
                    Dim oTimeSpan As New clsJQuery.jqTimeSpanPicker("Offset" & sUnique, "", "Events", False)
                    oTimeSpan.showSeconds = IIf(mvarCondition = False, True, False)
                    oTimeSpan.showDays = False
                    oTimeSpan.defaultTimeSpan = ev_offset
                    oTimeSpan.width = 3
                    oTimeSpan.submitForm = True
                    stb.Append(oTimeSpan.Build & sSecurity)

                Case 1, 2, 3, 12, 13, 14, 15
                    ' The time editor is shown at the trigger's precision. An unset ev_time
                    ' (MinValue) appears as midnight.
                    oTime = New clsJQuery.jqTimePicker("evTime" & sUnique, "Time:", "Events", True)
                    oTime.ampm = True
                    oTime.showSeconds = IIf(mvarCondition = False, True, False)
                    If mvarCondition Then
                        oTime.defaultValue = ev_time.ToShortTimeString
                    Else
                        oTime.defaultValue = ev_time.ToLongTimeString
                    End If
                    oTime.editable = False
                    oTime.width = 5
                    stb.Append(oTime.Build & sSecurity)

                Case 10, 11
                    Return ("")
                Case Else
                    Return ("")
            End Select
        Catch ex As Exception
        End Try

        Return (stb.ToString)

    End Function

    ''' <summary>
    ''' Computes sunrise for display, applying ev_offset by subtype and then security_offset minutes
    ''' when Security is set. For example, sunrise 06:30 with subtype 5, offset 00:20 and security
    ''' offset 7 gives 06:17.
    ''' </summary>
    Private Function TriggerDateTimeSunrise(ByVal Security As Boolean) As Date
        Dim dt As Date

        Select Case mvarTriggerSubType
            Case 5, 8
                dt = gSunriseDt.Subtract(ev_offset)
            Case 6, 9
                dt = gSunriseDt.Add(ev_offset)
            Case Else
                dt = gSunriseDt
        End Select

        If Security Then dt = dt.AddMinutes(security_offset)

        Return (dt)
    End Function

    ''' <summary>
    ''' Same as the sunrise version but based on gSunsetDt. For example, sunset 19:45 with subtype 9
    ''' and offset 00:30 gives 20:15.
    ''' </summary>
    Private Function TriggerDateTimeSunset(ByVal Security As Boolean) As Date
        Dim dt As Date

        Select Case mvarTriggerSubType
            Case 5, 8
                dt = gSunsetDt.Subtract(ev_offset)
            Case 6, 9
                dt = gSunsetDt.Add(ev_offset)
            Case Else
                dt = gSunsetDt
        End Select

        If Security Then dt = dt.AddMinutes(security_offset)

        Return (dt)
    End Function

    ''' <summary>
    ''' Reads URL-encoded form data and updates only this trigger's controls, filtered by group ID
    ''' and TriggerID. An "evTime" value updates ev_time at once. An "Offset" value is kept until
    ''' the loop ends, so the last non-empty one wins. Returns the collected error messages, or ""
    ''' when every value parsed or nothing applied.
    ''' </summary>
    Friend Overloads Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI

        If StringIsNullOrEmpty(Data) Then
            Return ("")
        End If

        Dim stb As New Text.StringBuilder

        Dim PostData As Specialized.NameValueCollection
        Dim s As String, sVal As String

        Dim ctlinf As eventsPageBuilder.EventWebControlInfo
        Dim sOffset As String = ""
        Dim bOffsetFlag As Boolean = False

        Try
            PostData = System.Web.HttpUtility.ParseQueryString(Data)


            If PostData Is Nothing Then Return (stb.ToString)
            ' An empty form makes no change and reports no error.
            If PostData.Count <= 0 Then Return (stb.ToString)

            For i As Integer = 0 To PostData.Count - 1
                s = PostData.GetKey(i)
                sVal = PostData.Item(s).Trim
                If StringIsNullOrEmpty(sVal) Then sVal = ""
                If StringIsNullOrEmpty(s) = True Then Continue For
                ' The "id" key is not a trigger control and is never decoded.
                If s.Trim = "id" Then Continue For
                ctlinf = eventsPageBuilder.Util_Get_Control_Info(s.Trim)
                If ctlinf.Decoded = False Then Continue For
                ' Several triggers share one posted form, so controls from other groups or trigger
                ' slots are skipped.
                If ctlinf.EventTriggerGroupID <> mvarTriggerGroupID Then Continue For
                If ctlinf.TriggerORActionID <> TriggerID Then Continue For

                Select Case ctlinf.Name_or_ID
                    Case "evTime"
                        If StringIsNullOrEmpty(sVal) = True Then Continue For
                        Try
                            Dim dtParsed As DateTime
                            ' Parsed with the current culture. On failure ev_time stays unchanged
                            ' and a message is returned. The parsed date part does not matter,
                            ' because only the time of day is compared later.
                            If DateTime.TryParse(sVal.Trim, dtParsed) = False Then
                                '' couldn't parse. We don't set the event value
                                stb.Append("Time value of " & sVal & " is not formatted properly.")
                            Else
                                Me.ev_time = dtParsed
                            End If
                        Catch ex As Exception
                            stb.Append("Exception parsing the value entered (" & sVal & "): " & ex.Message)
                        End Try
                        Continue For
                    ' Recorded only, and parsed after the loop so a malformed value is reported
                    ' once.
                    Case "Offset"
                        If StringIsNullOrEmpty(sVal) = False Then
                            sOffset = sVal.Trim
                            bOffsetFlag = True
                        End If
                End Select

            Next i
            ' For example, "00:20:00" sets a 20-minute offset. Text that does not parse leaves
            ' ev_offset unchanged and adds a message.
            If bOffsetFlag And StringIsNullOrEmpty(sOffset) = False Then
                Try
                    Dim tsParsed As TimeSpan
                    If TimeSpan.TryParse(sOffset, tsParsed) = False Then
                        stb.Append("Time value of " & sOffset & " is not formatted properly.")
                    Else
                        Me.ev_offset = tsParsed
                    End If
                Catch ex As Exception
                    stb.Append("Exception parsing the value entered (" & sOffset & "): " & ex.Message)
                End Try
            End If

        Catch ex As Exception

        End Try


        Return (stb.ToString)
    End Function

    ''' <summary>
    ''' Wraps a time in styled parentheses, with Append placed inside them after the time, for
    ''' example "(6:17 AM (S))". Precision follows Condition.
    ''' </summary>
    Private Function tfmt(ByVal dt As Date, Optional ByVal Append As String = "") As String
        If Append Is Nothing Then Append = ""
        Dim s As String = ""

        s &= Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "(</font>"

        s &= Web_UI_Util.HTML_Font("", "", "event_Txt_Option")
        If mvarCondition Then
            s &= dt.ToShortTimeString
        Else
            s &= dt.ToLongTimeString
        End If
        s &= "</font>"

        s &= Append

        s &= Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & ")</font>"

        Return (s)

    End Function


    ''' <summary>
    ''' Builds the readable summary. The first block turns ev_time into the format string, rounded
    ''' to the trigger's precision and shifted by the security offset when that applies. The second
    ''' block picks the sentence for the subtype. Errors in the first block are logged and leave
    ''' format empty. Unknown subtypes return "".
    ''' </summary>
    Friend Overloads Function FormatUI() As String Implements EvTrig_BASE.FormatUI

        Dim stb As New Text.StringBuilder
        Dim res As String
        Dim dt As Date = Date.MinValue
        Dim dtX As Date
        Dim format As String = ""
        Dim bSecurity As Boolean = False
        Dim sSecurity As String = ""

        Try
            Dim ev As EventClass = Nothing
            Try
                ev = EventManager.GetEvent(evRef)
            Catch ex As Exception
                ev = Nothing
            End Try
            If ev IsNot Nothing Then
                If ev.MiscCheck(evMISC.SECURITY) Then bSecurity = True
            End If
            If bSecurity And security_offset = 0 Then security_offset = GenerateSecurityOffset()

            dtX = Me.ev_time
            ' An unset ev_time leaves format empty, so time-based summaries end without a time.
            If dtX <> Date.MinValue Then
                If mvarCondition Then
                    dtX = DateTimeRound(dtX, DateInterval.Minute, False)
                Else
                    dtX = DateTimeRound(dtX, DateInterval.Second, False)
                End If
                ' The "(S)" marker appears whenever the event is flagged. The time itself moves
                ' only when gSecurityMode is also on.
                If bSecurity Then sSecurity = " " & Web_UI_Util.HTML_Font("", "", "event_Txt_String") & "(S)</font>"
                If gSecurityMode And bSecurity Then
                    dtX = dtX.Add(TimeSpan.FromMinutes(security_offset))
                End If
                If mvarCondition = True Then
                    format = dtX.ToShortTimeString
                Else
                    format = dtX.ToLongTimeString
                End If
            End If
        Catch ex As Exception

            ' Logs a warning naming the event, and the summary still renders with whatever format
            ' holds.
            WriteMon("Warning", "Incorrect trigger date/time format in event Val=" & ev_time.ToString & ": " & EventName(evRef), "", 0, "HomeSeer", 0, True)


        End Try

        Try

            '' We now calculate dt value
            Select Case mvarTriggerSubType
                ' Subtypes 1 to 3 show the stored time in the format already computed.
                Case 1
                    stb.Append("The time is at " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & format & "</font>" & sSecurity)
                Case 2
                    stb.Append("The time is before " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & format & "</font>" & sSecurity)
                Case 3
                    stb.Append("The time is after " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & format & "</font>" & sSecurity)
                Case 4, 7
                    If mvarTriggerSubType = 4 Then
                        stb.Append("The time is sunrise. ")
                        dt = TriggerDateTimeSunrise(bSecurity And gSecurityMode)
                        stb.Append(tfmt(dt, sSecurity))
                    Else
                        stb.Append("The time is sunset. ")
                        dt = TriggerDateTimeSunset(bSecurity And gSecurityMode)
                        stb.Append(tfmt(dt, sSecurity))
                    End If
                ' Offset subtypes show the offset (with seconds only outside condition mode), then
                ' the resulting time in parentheses from tfmt.
                Case 5
                    stb.Append("The time is ")
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(ev_offset, IIf(mvarCondition = False, True, False), True, False) & "</font>")
                    stb.Append(" before sunrise. ")
                    dt = TriggerDateTimeSunrise(bSecurity And gSecurityMode)
                    stb.Append(tfmt(dt, sSecurity))
                Case 6
                    stb.Append("The time is ")
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(ev_offset, IIf(mvarCondition = False, True, False), True, False) & "</font>")
                    stb.Append(" after sunrise. ")
                    dt = TriggerDateTimeSunrise(bSecurity And gSecurityMode)
                    stb.Append(tfmt(dt, sSecurity))
                Case 8
                    stb.Append("The time is ")
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(ev_offset, IIf(mvarCondition = False, True, False), True, False) & "</font>")
                    stb.Append(" before sunset. ")
                    dt = TriggerDateTimeSunset(bSecurity And gSecurityMode)
                    stb.Append(tfmt(dt, sSecurity))
                Case 9
                    stb.Append("The time is ")
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(ev_offset, IIf(mvarCondition = False, True, False), True, False) & "</font>")
                    stb.Append(" after sunset. ")
                    dt = TriggerDateTimeSunset(bSecurity And gSecurityMode)
                    stb.Append(tfmt(dt, sSecurity))
                Case 10
                    stb.Append("The time is daytime (after sunrise, before sunset)." & sSecurity)
                Case 11
                    stb.Append("The time is nighttime (after sunset, before sunrise)." & sSecurity)
                ' These window subtypes append the plain time with no font styling.
                Case 12
                    stb.Append("The time is before sunrise, but after " & format & sSecurity)
                Case 13
                    stb.Append("The time is before sunset, but after " & format & sSecurity)
                Case 14
                    stb.Append("The time is after sunrise, but before " & format & sSecurity)
                Case 15
                    stb.Append("The time is after sunset, but before " & format & sSecurity)
                Case 16
                    ' The between range always shows seconds and is never shifted or marked for
                    ' security.
                    stb.Append("The time is between " & ev_between_time_from.ToLongTimeString() & " and " & ev_between_time_to.ToLongTimeString())
                Case Else
                    Return ("")
            End Select
        Catch ex As Exception

        End Try

        res = stb.ToString
        Return (res)

    End Function

    ''' <summary>
    ''' With a default of False and IgnoreAndPopulate, JSON omits False and fills it in when
    ''' missing.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False),
     Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
        Get
            Return (mvarCondition)
        End Get
        Set(Value As Boolean)
            mvarCondition = Value
        End Set
    End Property

    ''' <summary>
    ''' Triggers a time-based event
    '''   1. Check if the trigger is a valid trigger, then check if the time in the trigger matches with 
    '''   the time passed.
    '''   2. If the trigger is sunrise/sunset based, BOTH the "custom time" configured for trigger and "customtime"
    '''   set to gsunsetDT and gsunriseDT would be checked.
    '''   (as hour and minute in sunrise/set time as well as trigger time can be different)
    ''' </summary>
    ''' <param name="TimeVal">Datetime value that should be checked for TRUE or FALSE condition</param>
    ''' <returns>Boolean indicating whether the trigger is True or False</returns>
    Public Function TriggerTrue(TimeVal As Date) As Boolean
        ' Ensure that this event does not run (sunset, sunrise) syncronously 
        ' It is possible that TimerCheck runs more than once in different threads at similar times
        ' When sunset is used, that would mean that the event will succeed more than once
        ' leading to doubled actions. 
        If TriggerTrueTimeLock Is Nothing Then TriggerTrueTimeLock = New Object()
        ' The lock belongs to this trigger instance, so checks of the same trigger run one at a
        ' time while other triggers are checked in parallel.
        SyncLock TriggerTrueTimeLock

            Dim ev As EventClass = Nothing

            Try
                ev = EventManager.GetEvent(evRef)
            Catch ex As Exception
                ev = Nothing
            End Try
            ' A trigger whose event cannot be found never fires.
            If ev Is Nothing Then Return False

            ' While gCatchingUp is set, only events carrying INCLUDE_PF are evaluated. All others
            ' return False.
            If gCatchingUp Then
                If Not ev.MiscCheck(evMISC.INCLUDE_PF) Then
                    Return False
                End If
            End If

            Dim bSecurity As Boolean = False

            If ev.MiscCheck(evMISC.SECURITY) Then bSecurity = True
            If bSecurity And security_offset = 0 Then security_offset = GenerateSecurityOffset()

            Try

                Dim TS1, TSTime As TimeSpan

                Try
                    ' Only the time of day is compared, so TS1 and TSTime drop their dates. Both
                    ' are rounded to the same unit, minutes for conditions and seconds otherwise.
                    TS1 = New TimeSpan(ev_time.Hour, ev_time.Minute, ev_time.Second)
                    TSTime = New TimeSpan(TimeVal.Hour, TimeVal.Minute, TimeVal.Second)

                    If mvarCondition Then
                        TS1 = TimeSpanRound(TS1, DateInterval.Minute, True, False)
                        TSTime = TimeSpanRound(TSTime, DateInterval.Minute, True, False)
                    Else
                        TS1 = TimeSpanRound(TS1, DateInterval.Second, True, False)
                        TSTime = TimeSpanRound(TSTime, DateInterval.Second, True, False)
                    End If

                Catch ex As Exception

                    WriteMon("Warning", "Incorrect trigger date/time format in event Val=" & ev_time.ToString & ": " & EventName(ev), "", 0, "HomeSeer", 0, True)

                    Return False

                End Try

                ' The shift can carry TS1 past 24 hours, for example 23:55 plus 10 minutes gives
                ' 1.00:05. Subtype 1 wraps that back to a time of day, and the other subtypes
                ' compare the value as it stands.
                If bSecurity And gSecurityMode Then
                    TS1 = TS1.Add(TimeSpan.FromMinutes(security_offset))
                End If

                ' Sun times already include the subtype offset and any security shift, reduced to
                ' a time of day and rounded to seconds.
                Dim TSSunrise As TimeSpan = TimeSpanRound(SunriseFix(bSecurity And gSecurityMode).TimeOfDay, DateInterval.Second, True, False)
                Dim TSSunset As TimeSpan = TimeSpanRound(SunsetFix(bSecurity And gSecurityMode).TimeOfDay, DateInterval.Second, True, False)

                ' Condition-only subtypes never fire as event starters.
                Select Case mvarTriggerSubType
                    Case 2, 3, 10 To 15
                        If mvarCondition = False Then
                            Return False
                        End If
                End Select

                Select Case mvarTriggerSubType
                    ' Adding a day before the second modulo also wraps a negative TS1, for example
                    ' -00:10 becomes 23:50.
                    Case 1 'the time is at
                        ' A security shift past midnight is compared as a time of day.
                        If TimeSpan.Equals(TimeSpan.FromTicks(((TS1.Ticks Mod TimeSpan.TicksPerDay) + TimeSpan.TicksPerDay) Mod TimeSpan.TicksPerDay), TSTime) Then Return True
                    ' Compared within one day, so the window restarts at midnight. With TS1 08:00
                    ' as a condition, 07:59 gives -1 minute and is true, while 08:00 gives 0 and
                    ' is false.
                    Case 2 'the time is before
                        If mvarCondition Then
                            'return true if the time now is at or before trigger time
                            If TSTime.Subtract(TS1).TotalMinutes < 0 Then Return True
                        Else
                            'return true if the time now is before trigger time
                            If TSTime.Subtract(TS1).TotalSeconds < 0 Then Return True
                        End If
                    Case 3 'the time is after
                        If mvarCondition Then
                            'return true if the time now is at or after trigger time
                            If TSTime.Subtract(TS1).TotalMinutes > 0 Then Return True
                        Else
                            'return true if the time now is after the trigger time
                            If TSTime.Subtract(TS1).TotalSeconds > 0 Then Return True
                        End If

                    ' Cases 4 to 9 compare against the raw TimeVal, with the offset already folded
                    ' into TSSunrise or TSSunset. Convert.ToInt32 rounds to the nearest whole
                    ' value, so sunrise 06:30:20 (390.33 minutes) and 06:29:45 (389.75 minutes)
                    ' both become 390 and match.
                    Case 4 'time is sunrise
                        If mvarCondition Then
                            'Round off to compare minutes
                            If Convert.ToInt32(TSSunrise.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                        Else
                            'Compare seconds
                            If Convert.ToInt32(TSSunrise.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                        End If
                    ' Identical to case 6. The offset direction comes from SunriseFix, which
                    ' subtracts for 5 and adds for 6.
                    Case 5 'offset before sunrise
                        If mvarCondition Then
                            'Round off to compare minutes
                            If Convert.ToInt32(TSSunrise.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                        Else
                            'Compare seconds
                            If Convert.ToInt32(TSSunrise.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                        End If

                    Case 6 'offset after sunrise
                        If mvarCondition Then
                            'Round off to compare minutes
                            If Convert.ToInt32(TSSunrise.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                        Else
                            'Compare seconds
                            If Convert.ToInt32(TSSunrise.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                        End If
                    Case 7 'time is Sunset
                        If mvarCondition Then
                            'Round off to compare minutes
                            If Convert.ToInt32(TSSunset.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                        Else
                            'Compare seconds
                            If Convert.ToInt32(TSSunset.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                        End If
                    ' Identical to case 9. SunsetFix subtracts the offset for 8 and adds it for 9.
                    Case 8 'offset before sunset
                        If mvarCondition Then
                            'Round off to compare minutes
                            If Convert.ToInt32(TSSunset.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                        Else
                            'Compare seconds
                            If Convert.ToInt32(TSSunset.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                        End If

                    Case 9 'offset after sunset
                        If mvarCondition Then
                            'Round off to compare minutes
                            If Convert.ToInt32(TSSunset.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
                        Else
                            'Compare seconds
                            If Convert.ToInt32(TSSunset.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
                        End If
                    ' Daytime runs from sunrise inclusive to sunset exclusive, both at second
                    ' precision. With sunrise 06:30 and sunset 19:45, 12:00 is true and 19:45:00
                    ' is false.
                    Case 10 'it is daytime (after sunrise, before sunset)
                        '' No conditional counterpart
                        TSTime = TimeSpanRound(DateTime.Parse(TimeVal).TimeOfDay, DateInterval.Second, True, False)

                        If TSTime.Subtract(TSSunrise).TotalSeconds >= 0 AndAlso _
                            TSTime.Subtract(TSSunset).TotalSeconds < 0 Then
                            Return True
                        End If
                    ' Nighttime is the complement of daytime: at or after sunset, or before
                    ' sunrise.
                    Case 11 'it is nighttime (after sunset, before sunrise)
                        '' No conditional counterpart
                        TSTime = TimeSpanRound(DateTime.Parse(TimeVal).TimeOfDay, DateInterval.Second, True, False)

                        If TSTime.Subtract(TSSunset).TotalSeconds >= 0 Then
                            Return True
                        ElseIf TSTime.Subtract(TSSunrise).TotalSeconds < 0 Then
                            Return True
                        End If
                    ' True strictly between TS1 and sunrise. With TS1 04:00 and sunrise 06:30,
                    ' 05:00 qualifies. A TS1 after sunrise leaves no matching time.
                    Case 12 'it is before sunrise, but after trigger time
                        If mvarCondition Then
                            'return true if the time now is at or before sunrise, but after the trigger (which may also be after a given time)
                            If TSTime.Subtract(TSSunrise).TotalMinutes < 0 Then
                                If TSTime.Subtract(TS1).TotalMinutes > 0 Then Return True
                            End If
                        Else
                            'return true if the time now is before sunrise, but still after the trigger (which may also be after a given time)
                            If TSTime.Subtract(TSSunrise).TotalSeconds < 0 Then
                                If TSTime.Subtract(TS1).TotalSeconds > 0 Then Return True
                            End If
                        End If
                    ' True strictly between TS1 and sunset. For example, TS1 15:00 and sunset
                    ' 19:45 match at 17:00.
                    Case 13 'it is before sunset, but after trigger time
                        If mvarCondition Then
                            'return true if the time now is at or before sunset, but after the trigger (which may also be after a given time)
                            If TSTime.Subtract(TSSunset).TotalMinutes < 0 Then
                                If TSTime.Subtract(TS1).TotalMinutes > 0 Then Return True
                            End If
                        Else
                            'return true if the time now is before sunset, but still after the trigger (which may also be after a given time)
                            If TSTime.Subtract(TSSunset).TotalSeconds < 0 Then
                                If TSTime.Subtract(TS1).TotalSeconds > 0 Then Return True
                            End If
                        End If
                    ' True strictly between sunrise and TS1. With sunrise 06:30 and TS1 10:00,
                    ' 08:00 qualifies.
                    Case 14 'it is after sunrise, but before trigger time
                        If mvarCondition Then
                            'return true if the time now is at or after sunrise, but before the trigger (which may also be after a given time)
                            If TSTime.Subtract(TSSunrise).TotalMinutes > 0 Then
                                If TSTime.Subtract(TS1).TotalMinutes < 0 Then Return True
                            End If
                        Else
                            'return true if the time now is after sunrise, but before the trigger (which may also be after a given time)
                            If TSTime.Subtract(TSSunrise).TotalSeconds > 0 Then
                                If TSTime.Subtract(TS1).TotalSeconds < 0 Then Return True
                            End If
                        End If
                    ' True after sunset and before TS1 within the same day, so a TS1 earlier than
                    ' sunset, such as 01:00, never matches.
                    Case 15 'it is after sunset, but before trigger time
                        If mvarCondition Then
                            'return true if the time now is at or after sunset, but before the trigger (which may also be after a given time)
                            If TSTime.Subtract(TSSunset).TotalMinutes > 0 Then
                                If TSTime.Subtract(TS1).TotalSeconds < 0 Then Return True
                            End If
                        Else
                            'return true if the time now is after sunset, but before the trigger (which may also be after a given time)
                            If TSTime.Subtract(TSSunset).TotalSeconds > 0 Then
                                If TSTime.Subtract(TS1).TotalSeconds < 0 Then Return True
                            End If
                        End If

                    ' Converts each time to seconds since midnight and tests a half-open range
                    ' [from, to). With 09:00 (32400) to 17:00 (61200), 16:59:59 is true and
                    ' 17:00:00 is false.
                    Case 16
                        'Compare TimeVal from bewteen time from and to
                        Try
                            ' convert to seconds since midnight
                            Dim iFromSeconds As Integer = (ev_between_time_from.Hour * 60 + ev_between_time_from.Minute) * 60 + ev_between_time_from.Second
                            Dim iToSeconds As Integer = (ev_between_time_to.Hour * 60 + ev_between_time_to.Minute) * 60 + ev_between_time_to.Second
                            Dim iTvSeconds As Integer = (TimeVal.Hour * 60 + TimeVal.Minute) * 60 + TimeVal.Second

                            ' When "to" is not after "from", the range crosses midnight. With
                            ' 22:00 to 06:00, 23:00 and 05:59:59 are true and 06:00 is false.
                            ' Equal bounds match every time of day.
                            If iToSeconds <= iFromSeconds Then
                                ' range crosses midnight

                                If iTvSeconds >= iFromSeconds And iTvSeconds < 86400 Then ' 24 * 60 * 60
                                    ' Event fired between ev_between_time_from and midnight
                                    Return True
                                ElseIf iTvSeconds >= 0 And iTvSeconds < iToSeconds Then
                                    Return True
                                End If
                            ElseIf iTvSeconds >= iFromSeconds And iTvSeconds < iToSeconds Then
                                Return True
                            End If
                        Catch ex As Exception
                            WriteMon("Error", "Unable to evaluate time trigger between " & CType(ev_between_time_from, String) & " and " & CType(ev_between_time_to, String) & ":" & ex.Message, "", 0, "HomeSeer", 0, True)
                        End Try

                End Select

                ' No case matched, so the trigger is false.
                Return False
            Catch ex As Exception
                ' Any unexpected error is logged and treated as not triggered.
                WriteMon("Error", "Exception evaluating TIME trigger: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Used by TriggerTrue. It applies the offset by subtype and then the security minutes. If the
    ''' date arithmetic throws, for example by going out of the Date range, it logs the error and
    ''' returns plain gSunriseDt with no offset or security shift.
    ''' </summary>
    Private Function SunriseFix(ByVal Security As Boolean) As Date

        Try
            Dim dt As Date

            Select Case mvarTriggerSubType
                Case 5, 8
                    dt = gSunriseDt.Subtract(ev_offset)
                Case 6, 9
                    dt = gSunriseDt.Add(ev_offset)
                Case Else
                    dt = gSunriseDt
            End Select

            If Security Then dt = DateAdd(DateInterval.Minute, security_offset, dt)

            Return (dt)

        Catch ex As Exception
            WriteMon("Error", "Exception calculating real time from Sunrise offset: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return (gSunriseDt)
        End Try
    End Function

    ''' <summary>
    ''' The sunset counterpart, used for subtypes 7 to 11, 13 and 15. On failure it logs the error
    ''' and falls back to the unshifted gSunsetDt.
    ''' </summary>
    Private Function SunsetFix(ByVal Security As Boolean) As Date

        Try
            Dim dt As Date

            Select Case mvarTriggerSubType
                Case 5, 8
                    dt = gSunsetDt.Subtract(ev_offset)
                Case 6, 9
                    dt = gSunsetDt.Add(ev_offset)
                Case Else
                    dt = gSunsetDt
            End Select

            If Security Then dt = DateAdd(DateInterval.Minute, security_offset, dt)

            Return (dt)
        Catch ex As Exception
            WriteMon("Error", "Exception calculating real time from Sunset offset: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return (gSunsetDt)
        End Try

    End Function
End Class
End Namespace
