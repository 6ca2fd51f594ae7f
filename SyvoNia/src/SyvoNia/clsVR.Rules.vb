' Builds the text of a speech-recognition grammar in SAPI-style XML by concatenating strings.
' RULE, P, L, OPT and PROPNAME/VALSTR elements are appended to a fresh StringBuilder in each
' function, and the text is returned. BuildEventRules emits top-level rules for running and
' cancelling events, gated by two global flags. BuildLocationsRule turns a SortedList of locations
' into an alternation string through PreListFromArray and wraps it in "turn on/off lights" rules.
' The month, hour, minute and AM/PM builders each emit one named rule per spoken phrase, tagged
' with a typed value string, plus a list rule that refers back to those names, so each name
' written must match a name referenced. The file also holds small field-only classes used
' elsewhere for recognition results, matching and adapter data.
#Region "Imports"
Option Strict On
Option Explicit On
Imports Scheduler
Imports System.Text
Imports HomeSeerAPI
Imports System.Runtime.InteropServices

#End Region
Namespace SyvoNia

    Partial Public Class clsVR
#Region "Globals"
#End Region
        ''' <summary>
        ''' Plain holder for one recognition result: the raw and parsed phrase text, a phrase ID and
        ''' a host string. Both flags start False, and the strings start empty rather than Nothing.
        ''' </summary>
        Friend Class RecognitionInfo
            Public Raw_Phrase As String = ""
            Public Parsed_Phrase As String = ""
            Public Phrase_ID As Integer
            Public Host As String = ""
            Public DupeAfterFirst As Boolean = False
            Public SkipAnyTrigs As Boolean = False
        End Class
#Region "Matching Classes"
        'This class will be used to Match words in a recognized event with that event
        Private Class EventMatch
            Public Name As String
            Public Ref As Integer
            Public WordCount As Integer
            ''' <summary>
            ''' EventCount starts at 1, not 0, so a newly made match already counts one occurrence.
            ''' </summary>
            Public EventCount As Integer = 1
        End Class
        'This class will be used to Match a device name
        Private Class DeviceMatch
            Public Name As String
            Public Location1 As String
            Public Location2 As String
            Public Ref As Integer
            Public WordCount As Integer
            ''' <summary>
            ''' DeviceCount starts at 1 in the same way as EventMatch.EventCount.
            ''' </summary>
            Public DeviceCount As Integer = 1
            Public Command As String
            Public ComboIndex As Integer
        End Class
#End Region
#Region "Local Classes"
        ''' <summary>
        ''' Lower-cased name variants for one device, keyed by ref. Every string field starts empty
        ''' except voice_command, which has no initializer and stays Nothing until it is set.
        ''' </summary>
        Private Class DeviceNames
            Public full_name_l1_l2_lowercase As String = "" 'all name
            Public full_name_l1_lowercase As String = ""
            Public full_name_l2_lowercase As String = ""
            Public full_name_lowercase As String = "" 'name of device by itself
            Public location1 As String = "" 'space separated list of each location 1
            Public location2 As String = "" 'space separated list of each location 2
            Public both_locations As String = "" 'space separated list of both locations combined
            Public voice_command As String 'voice command
            Public ref As Integer
        End Class

#End Region

#Region "Build Events Rule"
        ''' <summary>
        ''' Returns the event grammar as one string, or an empty string when both gGotVREvents and
        ''' gGotVREventsName are False. Rule IDs are literal constants here: 92001 to 92005, 93011
        ''' and 93012. The four time-based rules share the same inner list, either an EventCommands
        ''' phrase or "run ?the event" followed by an EventNames phrase. They differ only in the
        ''' fragments written before that list.
        ''' </summary>
        Public Function BuildEventRules() As String
            Dim sSB As New System.Text.StringBuilder
            If gGotVREvents = True Then
                sSB.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - AT TIME RULE -->" & vbCrLf)
                sSB.Append("<RULE ID=""" & (92001).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sSB.Append("<P>" & vbCrLf)
                ' BASE_TimeRule is appended before the L list, so the time phrase must be spoken
                ' before the command and not after it.
                sSB.Append(BASE_TimeRule)
                sSB.Append(vbTab & "<L>" & vbCrLf)
                sSB.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
                ' The leading ? marks "the" as optional, so "run event X" and "run the event X"
                ' both match.
                sSB.Append(vbTab & "<P>run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
                sSB.Append(vbTab & "</L>" & vbCrLf)
                sSB.Append("</P>" & vbCrLf)
                sSB.Append("</RULE>" & vbCrLf)

                sSB.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - IN TIME RULE -->" & vbCrLf)
                sSB.Append("<RULE ID=""" & (92002).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sSB.Append("<P>" & vbCrLf)
                ' BASE_TimeInRule replaces BASE_TimeRule here, which is the only difference from
                ' rule 92001.
                sSB.Append(BASE_TimeInRule)
                sSB.Append(vbTab & "<L>" & vbCrLf)
                sSB.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
                sSB.Append(vbTab & "<P>run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
                sSB.Append(vbTab & "</L>" & vbCrLf)
                sSB.Append("</P>" & vbCrLf)
                sSB.Append("</RULE>" & vbCrLf)

                sSB.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - FUTURE DATE RULE -->" & vbCrLf)
                sSB.Append("<RULE ID=""" & (92003).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sSB.Append("<P>" & vbCrLf)
                ' The calendar fragment comes before the time fragment, so the date is spoken
                ' first, then the time, then the command.
                sSB.Append(BASE_CalendarRule)
                sSB.Append(BASE_TimeRule)
                sSB.Append(vbTab & "<L>" & vbCrLf)
                sSB.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
                sSB.Append(vbTab & "<P>run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
                sSB.Append(vbTab & "</L>" & vbCrLf)
                sSB.Append("</P>" & vbCrLf)
                sSB.Append("</RULE>" & vbCrLf)

                sSB.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - DAY OF THE WEEK RULE -->" & vbCrLf)
                sSB.Append("<RULE ID=""" & (92004).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sSB.Append("<P>" & vbCrLf)
                ' Same layout as 92003, with the day-of-week fragment in place of the calendar
                ' fragment.
                sSB.Append(BASE_DOWRule)
                sSB.Append(BASE_TimeRule)
                sSB.Append(vbTab & "<L>" & vbCrLf)
                sSB.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
                sSB.Append(vbTab & "<P>run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
                sSB.Append(vbTab & "</L>" & vbCrLf)
                sSB.Append("</P>" & vbCrLf)
                sSB.Append("</RULE>" & vbCrLf)
            End If
            ' This block depends only on gGotVREventsName, so the plain "run event" rule and the
            ' cancel-by-name rule are written even when gGotVREvents is False.
            If gGotVREventsName = True Then
                sSB.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - RUN EVENT RULE -->" & vbCrLf)
                sSB.Append("<RULE ID=""" & (92005).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sSB.Append("<P>" & vbCrLf)
                sSB.Append(vbTab & "<L>" & vbCrLf)
                ' Unlike 92001 to 92004, this rule has no time prefix and offers only the "run
                ' event" branch.
                sSB.Append(vbTab & "<P>run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
                sSB.Append(vbTab & "</L>" & vbCrLf)
                sSB.Append("</P>" & vbCrLf)
                sSB.Append("</RULE>" & vbCrLf)

                sSB.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - CANCEL FUTURE EVENT RULES -->" & vbCrLf)
                'cancel delayed actions rule
                sSB.Append("<RULE ID=""" & (93011).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sSB.Append("<P>" & vbCrLf)
                ' Each OPT word can be dropped on its own, so phrases from "cancel event X" up to
                ' "cancel the delayed action for the event X" all match. Here "event" is required,
                ' whereas in rule 93012 it is optional.
                sSB.Append("cancel <OPT>the</OPT> <OPT>delayed</OPT> <OPT>action</OPT> <OPT>for</OPT> <OPT>the</OPT> event " & vbCrLf)
                sSB.Append(VR_Utilities.RuleRef("EventNames") & " " & vbCrLf)
                sSB.Append("</P>" & vbCrLf)
                sSB.Append("</RULE>" & vbCrLf)
            End If

            ' gGotVREvents is tested a second time so that rule 93012 is written after the
            ' name-based rules. Rule order in the output follows the order of these blocks.
            If gGotVREvents = True Then
                'cancel delayed actions rule
                sSB.Append("<RULE ID=""" & (93012).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sSB.Append("<P>" & vbCrLf)
                sSB.Append("cancel <OPT>the</OPT> <OPT>delayed</OPT> <OPT>action</OPT> <OPT>for</OPT> <OPT>the</OPT> <OPT>event</OPT> " & vbCrLf)
                ' Rule 93012 cancels by an EventCommands phrase instead of an EventNames phrase.
                sSB.Append(VR_Utilities.RuleRef("EventCommands") & " " & vbCrLf)
                sSB.Append("</P>" & vbCrLf)
                sSB.Append("</RULE>" & vbCrLf)
            End If

            Return sSB.ToString
        End Function
#End Region
#Region "Build Location based rules"
        ''' <summary>
        ''' Returns an empty string when the list has no usable values. Otherwise it returns a
        ''' comment, the named list built by MakeListNew under RuleName, and two top-level rules
        ''' with IDs RuleNo and RuleNo + 1. The caller must therefore leave both IDs free. For
        ''' example, values "kitchen" and "den" give "(kitchen|den)", which lets "turn on all
        ''' kitchen lights" and "shut the den lights off" match.
        ''' </summary>
        Private Function BuildLocationsRule(ByRef colLoc As SortedList, ByRef RuleName As String, RuleNo As Integer) As String
            Dim sSB As New System.Text.StringBuilder
            Dim sList As String = ""

            sList = PreListFromArray(colLoc)
            ' Also covers the case where every value was blank, because PreListFromArray then
            ' returns an empty string.
            If sList Is Nothing OrElse sList.Trim = "" Then Return sSB.ToString

            Dim rl As VR_Utilities.VRList = VR_Utilities.MakeListNew(sList.Trim, RuleName)

            sSB.Append(vbCrLf & "<!-- LOCATION based ALL rules -->" & vbCrLf)
            sSB.Append(rl.Rule)
            sSB.Append(rl.RuleList)
            sSB.Append(vbCrLf)

            sSB.Append("<RULE ID=""" & RuleNo.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sSB.Append("<P>" & vbCrLf)
            ' The turn/shut and on/off choices are independent L lists, so any pairing of the two
            ' is accepted, including "shut on".
            sSB.Append("<L><P>turn</P><P>shut</P></L> <L><P>on</P><P>off</P></L> all " & vbCrLf)
            sSB.Append(VR_Utilities.RuleRef(RuleName) & vbCrLf)
            sSB.Append(" lights" & vbCrLf)
            sSB.Append("</P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)

            ' The second rule puts on/off after "lights" and makes "all" and "the" optional,
            ' covering the word order the first rule does not.
            sSB.Append("<RULE ID=""" & (RuleNo + 1).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sSB.Append("<P>" & vbCrLf)
            sSB.Append("<L><P>turn</P><P>shut</P></L> <OPT>all</OPT> <OPT>the</OPT> " & vbCrLf)
            sSB.Append(VR_Utilities.RuleRef(RuleName) & vbCrLf)
            sSB.Append(" lights" & vbCrLf)
            sSB.Append(" <L><P>on</P><P>off</P></L>" & vbCrLf)
            sSB.Append("</P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)

            Return sSB.ToString
        End Function

        ''' <summary>
        ''' Joins the SortedList's values, not its keys, in the list's sorted key order, inside
        ''' parentheses with | between them. Nothing or an empty list returns an empty string.
        ''' </summary>
        Private Function PreListFromArray(ByRef col As SortedList) As String
            Dim sSB As New StringBuilder
            Dim sVal As String = ""

            If col Is Nothing Then Return ""
            If col.Count = 0 Then Return ""

            sSB.Append("(")
            For i As Integer = 0 To col.Count - 1
                sVal = CStr(col.GetByIndex(i))
                ' Blank values are skipped, and a separator is written only after an item has
                ' already been written. Values "kitchen" and "den" give "(kitchen|den)".
                If sVal Is Nothing OrElse sVal.Trim = "" Then Continue For
                If sSB.Length > 1 Then sSB.Append("|")
                sSB.Append(sVal)
            Next
            ' When every value was blank, only "(" was written, so an empty string is returned
            ' instead of "()".
            If sSB.Length = 1 Then Return ""
            sSB.Append(")")

            Return sSB.ToString
        End Function
        ''' <summary>
        ''' Writes 31 rules, RULEMNumb1 to RULEMNumb31, each tagging a spoken ordinal with DAY:n;
        ''' for example "twenty first" gives VALSTR "DAY:21". It then writes the MonthNumber list,
        ''' which refers to them by name. Ordinals from 21 on are spoken as two words.
        ''' </summary>
        Private Function MonthNumberList() As String
            Dim sSB As New StringBuilder

            sSB.Append("<RULE NAME=""RULEMNumb1"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:1"">first</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb2"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:2"">second</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb3"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:3"">third</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb4"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:4"">fourth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb5"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:5"">fifth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb6"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:6"">sixth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb7"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:7"">seventh</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb8"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:8"">eighth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb9"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:9"">ninth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb10"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:10"">tenth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb11"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:11"">eleventh</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb12"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:12"">twelfth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb13"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:13"">thirteenth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb14"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:14"">fourteenth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb15"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:15"">fifteenth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb16"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:16"">sixteenth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb17"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:17"">seventeenth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb18"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:18"">eighteenth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb19"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:19"">nineteenth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb20"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:20"">twentieth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb21"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:21"">twenty first</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb22"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:22"">twenty second</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb23"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:23"">twenty third</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb24"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:24"">twenty fourth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb25"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:25"">twenty fifth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb26"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:26"">twenty sixth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb27"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:27"">twenty seventh</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb28"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:28"">twenty eighth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb29"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:29"">twenty ninth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb30"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:30"">thirtieth</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMNumb31"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:31"">thirty first</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)

            sSB.Append("<RULE NAME=""MonthNumber"">" & vbCrLf)
            sSB.Append("<L>" & vbCrLf)
            ' The bound 31 must equal the number of RULEMNumb rules written above, or the list
            ' would refer to a rule that is not defined.
            For i As Integer = 1 To 31
                sSB.Append(vbTab & VR_Utilities.RuleRef("RULEMNumb" & i.ToString) & vbCrLf)
            Next
            sSB.Append("</L>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)

            Return sSB.ToString
        End Function
        ''' <summary>
        ''' Writes twelve month rules and two relative-month rules, then a MonthName list covering
        ''' all fourteen. Month index i in the name array becomes MNTH:i+1, so element 0 gives
        ''' "MNTH:1" with the phrase "?on" plus that month's name.
        ''' </summary>
        Private Function MonthNameList() As String
            Dim sSB As New StringBuilder
            Dim MNames As String() = Global_Utils.GetMonthNameArray(False, False)

            ' Returns nothing at all when the name array has fewer than 12 entries, so a partial
            ' month grammar is never written.
            If UBound(MNames) < 11 Then Return ""

            For i As Integer = 0 To 11
                sSB.Append("<RULE NAME=""RULEMName" & (i + 1).ToString & """>" & vbCrLf)
                sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MNTH:" & (i + 1).ToString & """>?on " & MNames(i) & "</P></P>" & vbCrLf)
                sSB.Append("</RULE>" & vbCrLf)
            Next
            sSB.Append("<RULE NAME=""RULEMName13"">" & vbCrLf)
            ' The relative-month values are "+1" for next month and "0" for this month. In these
            ' phrases the optional "on" comes after the words, not before them.
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MNTH:+1"">next month ?on</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEMName14"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MNTH:0"">this month ?on</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)

            sSB.Append("<RULE NAME=""MonthName"">" & vbCrLf)
            sSB.Append("<L>" & vbCrLf)
            ' Runs to 14 so that the two relative rules are included along with the twelve named
            ' months.
            For i As Integer = 1 To 14
                sSB.Append(vbTab & VR_Utilities.RuleRef("RULEMName" & i.ToString) & vbCrLf)
            Next
            sSB.Append("</L>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            Return sSB.ToString
        End Function
        ''' <summary>
        ''' Writes RULEHour1 to RULEHour12, each tagged HR::n with the word from NumToWord; for
        ''' example 7 gives "HR::7". The HourNames list then refers to all twelve. AM and PM are
        ''' handled by the separate AMPM_List.
        ''' </summary>
        Private Function Hours_List() As String
            Dim sSB As New StringBuilder
            Dim i As Integer
            Dim sWord As String = ""

            For i = 1 To 12
                sSB.Append("<RULE NAME=""RULEHour" & i.ToString & """>" & vbCrLf)
                sWord = VR_Utilities.NumToWord(CDec(i))
                sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""HR::" & i.ToString & """>" & sWord & "</P></P>" & vbCrLf)
                sSB.Append("</RULE>" & vbCrLf)
            Next

            sSB.Append("<RULE NAME=""HourNames"">" & vbCrLf)
            sSB.Append("<L>" & vbCrLf)
            For i = 1 To 12
                sSB.Append(vbTab & VR_Utilities.RuleRef("RULEHour" & i.ToString) & vbCrLf)
            Next
            sSB.Append("</L>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)

            Return sSB.ToString
        End Function
        ''' <summary>
        ''' Writes one rule for each minute from 0 to 59, then an extra RULEMinute60. The
        ''' MinuteNames list refers to all 61 rules.
        ''' </summary>
        Private Function Minute_List() As String
            Dim sSB As New StringBuilder
            Dim i As Integer
            Dim sWord As String = ""

            For i = 0 To 59
                sSB.Append("<RULE NAME=""RULEMinute" & i.ToString & """>" & vbCrLf)
                sWord = VR_Utilities.NumToWord(CDec(i))

                ' Minutes 1 to 9 are spoken with "oh" and their value is zero-padded; for example
                ' 5 gives the phrase "oh five" and the value "MN::05". Minute 0 falls to the Else
                ' branch and gives "MN::0" without padding.
                If i > 0 And i < 10 Then
                    sSB.Append("<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MN::0" & i.ToString & """>oh " & sWord & "</P></P>" & vbCrLf)
                Else
                    sSB.Append("<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MN::" & i.ToString & """>" & sWord & "</P></P>" & vbCrLf)
                End If
                sSB.Append("</RULE>" & vbCrLf)
            Next

            sSB.Append("<RULE NAME=""RULEMinute60"">" & vbCrLf)

            ' The minute loop has ended here, and this rule's value is zero minutes.
            ' RULEMinute60 is the only rule whose phrase is "oh clock", and the
            ' MinuteNames loop below runs to 60 so that it is listed.
            sSB.Append("<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MN::00"">oh clock</P></P>" & vbCrLf)

            sSB.Append("</RULE>" & vbCrLf)

            sSB.Append("<RULE NAME=""MinuteNames"">" & vbCrLf)
            sSB.Append("<L>" & vbCrLf)
            ' The references are appended with no line breaks between them, which changes only the
            ' layout of the text.
            For i = 0 To 60
                sSB.Append(VR_Utilities.RuleRef("RULEMinute" & i.ToString))
            Next
            sSB.Append("</L>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)

            Return sSB.ToString
        End Function
        ''' <summary>
        ''' Five phrases map onto two values: "A M" and "in the morning" give AM, while "P M", "in
        ''' the evening" and "in the afternoon" give PM. AM and PM are written as separate letters
        ''' so that they are spoken letter by letter.
        ''' </summary>
        Private Function AMPM_List() As String
            Dim sSB As New StringBuilder

            sSB.Append("<RULE NAME=""RULEAMPM1"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""AM"">A M</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)

            sSB.Append("<RULE NAME=""RULEAMPM2"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""PM"">P M</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEAMPM3"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""AM"">in the morning</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEAMPM4"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""PM"">in the evening</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)
            sSB.Append("<RULE NAME=""RULEAMPM5"">" & vbCrLf)
            sSB.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""PM"">in the afternoon</P></P>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)

            sSB.Append("<RULE NAME=""AMPMNames"">" & vbCrLf)
            sSB.Append("<L>" & vbCrLf)
            ' The bound 5 must match the number of RULEAMPM rules written above.
            For i As Integer = 1 To 5
                sSB.Append(vbTab & VR_Utilities.RuleRef("RULEAMPM" & i.ToString) & vbCrLf)
            Next
            sSB.Append("</L>" & vbCrLf)
            sSB.Append("</RULE>" & vbCrLf)

            Return sSB.ToString
        End Function
#End Region
#Region "VR Speak output"
        ''' <summary>
        ''' Resets mGrammarCommand to an empty string. On Error Resume Next makes this sub ignore
        ''' any error instead of raising it.
        ''' </summary>
        Public Sub RemoveAllVoiceCommands()
            On Error Resume Next
            mGrammarCommand = ""
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Holds arrays and a count; each array starts at zero length rather than Nothing, so Length
    ''' can be read before the arrays are filled. Nothing here links Count to the lengths of the
    ''' arrays.
    ''' </summary>
    Public Class AdapterInfo
        ''' <summary>
        ''' Array() means each element is itself an array, so one entry can hold several values;
        ''' DefaultIPGateways, SubnetMasks and SubnetPrefix use the same pattern.
        ''' </summary>
        Public IPAddresses As Array() = New Array() {}
        Public DefaultIPGateways As Array() = New Array() {}
        Public Description As String() = New String() {}
        Public DNSHostName As String() = New String() {}
        Public IPEnabled As Boolean() = New Boolean() {}
        Public SubnetMasks As Array() = New Array() {}
        Public SubnetPrefix As Array() = New Array() {}
        Public MACAddress As String() = New String() {}
        Public Count As Integer
    End Class

End Namespace
