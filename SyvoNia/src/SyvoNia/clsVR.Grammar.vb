Imports System.Text
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
    Partial Public Class clsVR

        ' Rebuilds this host's grammar. When it differs from the last one (or Force), it is kept and,
        ' with Notify, the speaker client is told to fetch it again (VRChanged).
        Public Sub BuildCommandMenu(ByVal Notify As Boolean, ByVal Force As Boolean)
            SyncLock GrammarSaveLock
                Dim g As String = CreateGrammar(mAttentionString, "yes", "no", mIgnoreString)
                If Not Force AndAlso g = mPreviousGrammar Then Return
                mPreviousGrammar = g
            End SyncLock
            If Not Notify OrElse gSpeech Is Nothing OrElse gSpeech.REMSpeech Is Nothing Then Return
            For Each rh As HomeSeerAPI.RemoteHost In clsREMSpeech.RemoteHostsList
                If rh IsNot Nothing AndAlso rh.vr Is Me Then gSpeech.REMSpeech.VRChanged(rh)
            Next
        End Sub

        ' The whole grammar (SAPI XML) a speaker client loads: the attention/yes/no/ignore words,
        ' the voice commands of voice-triggered events, and the device and event rules.
        Public Function CreateGrammar(ByVal AttentionWord As String, ByVal YesWord As String, ByVal NoWord As String, ByVal IgnoreWord As String) As String
            Dim cmds As New List(Of String)
            Dim names As New List(Of String)
            Dim evs As List(Of EventClass) = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigVoiceRecog)
            If evs IsNot Nothing Then
                For Each ev As EventClass In evs
                    If ev Is Nothing OrElse ev.MiscCheck(evMISC.IsDisabled) Then Continue For
                    Dim trigs() As EvTrig_BASE = ev.Triggers.GetAllMains
                    If trigs Is Nothing Then Continue For
                    For Each t As EvTrig_BASE In trigs
                        Dim vt As EvTrig_VOICE_REC = TryCast(t, EvTrig_VOICE_REC)
                        If vt Is Nothing OrElse String.IsNullOrEmpty(vt.VoiceCommand) Then Continue For
                        If Not cmds.Contains(vt.VoiceCommand) Then cmds.Add(vt.VoiceCommand)
                        If Not String.IsNullOrEmpty(ev.Name) AndAlso Not names.Contains(CleanText(ev.Name)) Then names.Add(CleanText(ev.Name))
                    Next
                Next
            End If
            gGotVREvents = cmds.Count > 0
            gGotVREventsName = names.Count > 0

            Dim sb As New StringBuilder
            sb.Append("<GRAMMAR LANGID=""409"">" & vbCrLf)
            Dim id As Integer = 1
            For Each w As String In New String() {AttentionWord, YesWord, NoWord, IgnoreWord}
                If Not String.IsNullOrEmpty(w) Then sb.Append(MakeTopRule(id, "<P>" & CleanText(w) & "</P>" & vbCrLf))
                id += 1
            Next
            ' BuildDeviceRules starts mGrammarRules afresh; the event commands' list rules add to it.
            Dim devRules As String = BuildDeviceRules()
            Dim evCmds As New StringBuilder
            For i As Integer = 0 To cmds.Count - 1
                evCmds.Append(ConvertVcmdToRule(cmds(i), 1000 + i, mGrammarRules, mGrammarRuleNames))
            Next
            sb.Append(evCmds.ToString)
            sb.Append(devRules)
            sb.Append(BuildEventRules())
            sb.Append(ListRule("EventCommands", cmds.ConvertAll(Function(c) CleanText(c)).ToArray))
            sb.Append(ListRule("EventNames", names.ToArray))
            sb.Append(ListRule("TurnShutList", {"turn", "shut"}))
            sb.Append(ListRule("OnOffList", {"on", "off", "lock", "unlock", "open", "close"}))
            sb.Append(ListRule("DimBrightList", {"dim", "decrease", "lower", "bright", "brighten", "increase", "raise", "set"}))
            sb.Append(ListRule("ByToList", {"by", "to"}))
            sb.Append(ListRule("PlusMinusList", {"plus", "minus"}))
            sb.Append(ListRule("MoreLessList", {"more", "less"}))
            Dim nums As New List(Of String)
            For n As Integer = 1 To 19 : nums.Add(NumToWord(CDec(n)).Trim) : Next
            For n As Integer = 20 To 90 Step 10 : nums.Add(NumToWord(CDec(n)).Trim) : Next
            nums.Add("hundred")
            sb.Append(ListRule("Num190List", nums.ToArray))
            sb.Append(ListRule("DayNames", GetDayNameArray(True, False)))
            sb.Append(MonthNumberList() & MonthNameList() & Hours_List() & Minute_List() & AMPM_List())
            sb.Append(mGrammarRules.ToString)
            sb.Append("</GRAMMAR>" & vbCrLf)
            Return sb.ToString
        End Function

        ' The phrases the client listens for before a command: the attention word, then the ignore word.
        Public Function BuildAttentionMenu() As String
            Dim sb As New StringBuilder
            If Not String.IsNullOrEmpty(mAttentionString) Then sb.Append(mAttentionString & vbCrLf)
            If Not String.IsNullOrEmpty(mIgnoreString) Then sb.Append(mIgnoreString & vbCrLf)
            Return sb.ToString
        End Function

        ' The grammar last built for this host.
        Public Function GetCommandMenuData() As String
            If String.IsNullOrEmpty(mPreviousGrammar) Then BuildCommandMenu(False, True)
            Return mPreviousGrammar
        End Function

        Private Function ListRule(ByVal name As String, ByVal items() As String) As String
            Dim sb As New StringBuilder
            sb.Append("<RULE NAME=""" & name & """>" & vbCrLf & "<L>" & vbCrLf)
            For Each s As String In items
                If Not String.IsNullOrEmpty(s) Then sb.Append(vbTab & "<P>" & s.Trim & "</P>" & vbCrLf)
            Next
            sb.Append("</L>" & vbCrLf & "</RULE>" & vbCrLf)
            Return sb.ToString
        End Function

#Region "Base time rules"
        ' "at <hour> [<minute>] [am/pm]", read back as HR::h MN::m AM/PM.
        Private Function BASE_TimeRule() As String
            Return "<OPT>at " & RuleRef("HourNames") & " <OPT>" & RuleRef("MinuteNames") & "</OPT> <OPT>" & RuleRef("AMPMNames") & "</OPT></OPT>" & vbCrLf
        End Function

        ' "in <number> <unit>": the start delay (read where "in" precedes a number and a unit).
        Private Function BASE_TimeInRule() As String
            Return "in <OPT MAX=""2"">" & RuleRef("Num190List") & "</OPT> " & TimeUnits() & vbCrLf
        End Function

        ' "for <number> <unit>": the duration; optional where the phrase may end without it.
        Private Function BASE_TimeForRule(ByVal IsOptional As Boolean) As String
            Dim s As String = "for <OPT MAX=""2"">" & RuleRef("Num190List") & "</OPT> " & TimeUnits()
            If IsOptional Then s = "<OPT>" & s & "</OPT>"
            Return s & vbCrLf
        End Function

        ' "[on|next|this] <day of week>" (today/tomorrow too).
        Private Function BASE_DOWRule() As String
            Return "<OPT><L><P>on</P><P>next</P><P>this</P></L></OPT> <L><P>" & RuleRef("DayNames") & "</P><P>today</P><P>tomorrow</P></L>" & vbCrLf
        End Function

        ' "[on] [the] <day number> [of] <month>", read back as DAY:n and MNTH:n.
        Private Function BASE_CalendarRule() As String
            Return "<OPT>on</OPT> <OPT>the</OPT> " & RuleRef("MonthNumber") & " <OPT>of</OPT> " & RuleRef("MonthName") & vbCrLf
        End Function

        Private Function TimeUnits() As String
            Return "<L><P>seconds</P><P>minute</P><P>minutes</P><P>hour</P><P>hours</P><P>day</P><P>days</P></L>"
        End Function
#End Region

    End Class
End Namespace
