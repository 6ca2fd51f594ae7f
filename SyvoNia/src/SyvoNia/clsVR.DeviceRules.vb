' Builds the XML speech grammar text for the devices flagged for voice recognition and returns it
' as one string of RULE elements. A single pass over the device enumeration fills two named phrase
' lists: one with an entry per accepted device phrase, and one with only the devices that can dim.
' Each entry carries the device reference in its VALSTR. The same pass also gathers sorted sets of
' plain location phrases. After the pass, top-level rules with fixed IDs are emitted that
' reference those lists for on/off, dim, status, timed, day-of-week, calendar and cancel commands,
' mixed with fragments from the BASE_ helpers and location rules from BuildLocationsRule. The
' globals gGotVRDevices and gGotVRDimDevices record whether each list received an entry and decide
' which rules are written.
Option Strict Off
Option Explicit On

Imports System.Text
Imports Scheduler
Imports System.Web
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports HS = Scheduler.Information_Agency
Imports HSCF

Namespace SyvoNia
Partial Public Class clsVR

#Region "BuildDeviceRules"
    ''' <summary>
    ''' Returns the whole device grammar, or an empty string when no device reached the on/off list
    ''' (including when DeviceListSL is empty). It advances mLastListNum by two on every call, even
    ''' when nothing is emitted.
    ''' </summary>
    Public Function BuildDeviceRules() As String
        Dim objDev As DeviceClass
        Dim sDevAllOnOff As String = ""
        Dim sDevAllDim As String = ""
        Dim sDevicesOnOff As New StringBuilder
        Dim sDevicesDim As New StringBuilder
        Dim tName As String = ""
        Dim tLoc As String = ""
        Dim tLoc2 As String = ""
        Dim DevEnumO As clsDeviceEnumeration
        Dim sSingle As String = ""
        Dim sSingle2 As String = ""
        Dim sTmp As String = ""
        ' LocationList and LocationList2 are keyed by the lowercased location with the value in
        ' its first-seen casing, so "Kitchen" and "kitchen" collapse to one entry.
        Dim LocationList As New SortedList
        Dim LocationList2 As New SortedList
        ' Location12List holds combined locations with location 1 first, and Location21List holds
        ' them with location 2 first; both use the same lowercase key scheme.
        Dim Location12List As New SortedList
        Dim Location21List As New SortedList
        Dim sDeviceRules As New StringBuilder
        Dim sLoc1Loc2 As String = ""
        Dim sLoc2Loc1 As String = ""
        Dim sSingle3 As String = ""
        ' Keyed by the lowercased spoken phrase ("?" marks included), so two devices that would
        ' produce the same phrase are detected and the later one is dropped.
        Dim DevByLocation As New SortedList
        Dim sLoc As String = ""
        ' Set when the current device's phrase collides; it also keeps that device out of the dim
        ' list.
        Dim bSkip As Boolean = False

        ' Clears the shared grammar buffer and rule-name string; this method does not write to
        ' them itself and hands its text back as the return value.
        mGrammarRules.Length = 0
        mGrammarRuleNames = ""

        ' List rule names are "lisths" plus the counter, e.g. a counter of 7 names the on/off list
        ' lisths7 and the dim list lisths8.
        sDevAllOnOff = "lisths" & mLastListNum.ToString
        sDevicesOnOff.Length = 0
        ' The rule is opened with <L> so each <P> appended in the loop is one alternative; the
        ' list is closed after the loop.
        sDevicesOnOff.Append("<RULE NAME=""" & sDevAllOnOff & """>" & vbCrLf)

        sDevicesOnOff.Append("<L>" & vbCrLf)
        mLastListNum += 1

        sDevAllDim = "lisths" & mLastListNum.ToString
        sDevicesDim.Length = 0
        sDevicesDim.Append("<RULE NAME=""" & sDevAllDim & """>" & vbCrLf)

        sDevicesDim.Append("<L>" & vbCrLf)
        mLastListNum += 1

        ' Reset on each call so rules referencing an empty list are not emitted because of a true
        ' value left over from an earlier call.
        gGotVRDevices = False
        gGotVRDimDevices = False

        ' When DeviceListSL is empty, enumeration is skipped; the lists are still closed below,
        ' and with both flags false nothing is emitted.
        If DeviceListSL.Count <> 0 Then
            Try
                ' The single Try wraps the whole loop, so an exception from any device ends
                ' enumeration; entries gathered before it are still emitted.
                DevEnumO = Scheduler.Global_Utils.DV_Request(DeviceList_Request.DEVICES, "")
                Do While Not DevEnumO.Finished
                    objDev = DevEnumO.GetNext
                    If objDev Is Nothing Then Continue Do
                    ' Null name and locations are normalised to empty strings so the comparisons
                    ' and CleanText calls below work on strings.
                    If objDev.HSName Is Nothing Then objDev.HSName = ""
                    If objDev.HSLocation Is Nothing Then objDev.HSLocation = ""
                    If objDev.HSLocation2 Is Nothing Then objDev.HSLocation2 = ""

                    ' Misc is tested as a bit mask; with Option Strict Off a nonzero And result
                    ' converts to True.
                    If objDev.Misc And 512 Then
                        ' Device is enabled for voice commander
                        tName = VR_Utilities.CleanText((objDev.HSName)) 'remove rule marking chars

                        If objDev.HSLocation <> "" Then
                            ' Location words get a "?" prefix, e.g. "Living Room" becomes "?Living
                            ' ?Room". In this grammar format that makes each location word
                            ' optional, so a shorter spoken form still matches.
                            tLoc = VR_Utilities.CleanText((objDev.HSLocation)).Trim 'remove rule marking chars from location
                            tLoc = Replace(tLoc, " ", " ?")
                            tLoc = "?" & tLoc
                        Else
                            tLoc = ""
                        End If

                        If tLoc.Trim <> "" Then
                            Try
                                ' The "?" marks are stripped again for the plain location set;
                                ' ContainsKey keeps the first casing seen for each lowercase key.
                                sTmp = Replace(tLoc, "?", "")
                                If Not LocationList.ContainsKey(sTmp.Trim.ToLower) Then
                                    LocationList.Add(sTmp.Trim.ToLower, sTmp.Trim)
                                End If
                            Catch ex As Exception

                            End Try

                        End If


                        ' Second location is prepared the same way, e.g. "Upstairs" becomes
                        ' "?Upstairs".
                        If objDev.HSLocation2 <> "" Then
                            tLoc2 = VR_Utilities.CleanText((objDev.HSLocation2)).Trim 'remove rule marking chars from location2
                            tLoc2 = Replace(tLoc2, " ", " ?")
                            tLoc2 = "?" & tLoc2
                        Else
                            tLoc2 = ""
                        End If

                        If tLoc2.Trim <> "" Then
                            Try
                                sTmp = Replace(tLoc2, "?", "")
                                If Not LocationList2.ContainsKey(sTmp.Trim.ToLower) Then
                                    LocationList2.Add(sTmp.Trim.ToLower, sTmp.Trim)
                                End If
                            Catch ex As Exception

                            End Try

                        End If

                        ' Reset per device so a collision on one device does not suppress the
                        ' next.
                        bSkip = False

                        ' Phrase layout: drill-down with location first gives loc1 loc2 name;
                        ' drill-down otherwise gives loc2 loc1 name; no drill-down accepts both
                        ' orders; without location 2 it is loc1 name.
                        If bUseLocation2 Then
                            If bUseLocDrillDown Then
                                If bLocationFirst Then
                                    ' IIf adds a space only after a non-empty part, e.g. tLoc
                                    ' "?Kitchen", tLoc2 "" and tName "Light" give "?Kitchen
                                    ' Light".
                                    sLoc = tLoc & IIf(tLoc = "", "", " ") & tLoc2 & IIf(tLoc2 = "", "", " ") & tName
                                    Try
                                        ' SortedList.Add throws on a duplicate key; catching it
                                        ' marks the device skipped, so only the first device with
                                        ' a given lowercased phrase is listed.
                                        DevByLocation.Add(sLoc.Trim.ToLower, sLoc)
                                    Catch ex As Exception
                                        bSkip = True
                                    End Try

                                    If Not bSkip Then
                                        ' VALSTR carries "DVREF:" plus the device reference, so a
                                        ' recognised phrase yields the device reference.
                                        sDevicesOnOff.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & objDev.HSRef.ToString & """>" & sLoc & "</P>" & vbCrLf)

                                        gGotVRDevices = True
                                        ' The combined plain location feeds Location12List; a
                                        ' duplicate makes Add throw, which is swallowed, so the
                                        ' set keeps distinct combinations.
                                        sTmp = (tLoc & " " & tLoc2).Trim
                                        sTmp = Replace(sTmp, "?", "")
                                        Try
                                            If sTmp.Trim <> "" Then
                                                Location12List.Add(sTmp.Trim.ToLower, sTmp.Trim)
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End If
                                Else
                                    sLoc = tLoc2 & IIf(tLoc2 = "", "", " ") & tLoc & IIf(tLoc = "", "", " ") & tName

                                    Try
                                        ' Same duplicate guard as the location-first branch, but
                                        ' checked with ContainsKey instead of relying on the
                                        ' exception.
                                        If Not DevByLocation.ContainsKey(sLoc.Trim.ToLower) Then
                                            DevByLocation.Add(sLoc.Trim.ToLower, sLoc)
                                        Else
                                            bSkip = True
                                        End If
                                    Catch ex As Exception
                                        bSkip = True
                                    End Try

                                    If Not bSkip Then
                                        sDevicesOnOff.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & objDev.HSRef.ToString & """>" & sLoc & "</P>" & vbCrLf)

                                        gGotVRDevices = True
                                        ' Combined plain location with location 2 first goes into
                                        ' Location21List, deduplicated by ContainsKey.
                                        sTmp = (tLoc2 & " " & tLoc).Trim
                                        sTmp = Replace(sTmp, "?", "")
                                        Try
                                            If sTmp.Trim <> "" Then
                                                If Not Location21List.ContainsKey(sTmp.Trim.ToLower) Then
                                                    Location21List.Add(sTmp.Trim.ToLower, sTmp.Trim)
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If

                            Else
                                ' Without drill-down both orders are accepted; sLoc1Loc2 holds the
                                ' location-2-first text and sLoc2Loc1 the location-1-first text.
                                sLoc = tLoc2 & IIf(tLoc2 = "", "", " ") & tLoc & IIf(tLoc = "", "", " ") & tName
                                sLoc1Loc2 = "<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & objDev.HSRef.ToString & """>" & tLoc2 & IIf(tLoc2 = "", "", " ") & tLoc & IIf(tLoc = "", "", " ") & tName & "</P>" & vbCrLf
                                sLoc2Loc1 = "<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & objDev.HSRef.ToString & """>" & tLoc & IIf(tLoc = "", "", " ") & tLoc2 & IIf(tLoc2 = "", "", " ") & tName & "</P>" & vbCrLf

                                ' The two entries match when either location is empty or both are
                                ' equal, and then only one entry is added. For "?Kitchen",
                                ' "?Upstairs" and "Light", both "?Upstairs ?Kitchen Light" and
                                ' "?Kitchen ?Upstairs Light" are appended.
                                If sLoc1Loc2 = sLoc2Loc1 Then
                                    Try
                                        DevByLocation.Add(sLoc.Trim.ToLower, sLoc)
                                        sDevicesOnOff.Append(sLoc1Loc2)
                                        gGotVRDevices = True
                                    Catch ex As Exception
                                        bSkip = True
                                    End Try
                                Else
                                    Try
                                        ' The location-2-first phrase is registered and appended;
                                        ' a collision only sets bSkip.
                                        DevByLocation.Add(sLoc.Trim.ToLower, sLoc)
                                        sDevicesOnOff.Append(sLoc1Loc2)
                                        gGotVRDevices = True
                                    Catch ex As Exception
                                        bSkip = True
                                    End Try

                                    ' The location-1-first phrase is registered separately. If
                                    ' either order collides, bSkip ends up true and the device is
                                    ' kept out of the dim list, even if one order was already
                                    ' added to the on/off list.
                                    sLoc = tLoc & IIf(tLoc = "", "", " ") & tLoc2 & IIf(tLoc2 = "", "", " ") & tName
                                    Try
                                        DevByLocation.Add(sLoc.Trim.ToLower, sLoc)
                                        sDevicesOnOff.Append(sLoc2Loc1)
                                        gGotVRDevices = True
                                    Catch ex As Exception
                                        bSkip = True
                                    End Try
                                End If

                                ' These names are reused here for plain combinations, now with
                                ' location 1 first in sLoc1Loc2. In the example, "Kitchen
                                ' Upstairs" goes to Location12List and "Upstairs Kitchen" to
                                ' Location21List.
                                sLoc1Loc2 = (tLoc & " " & tLoc2).Trim
                                sLoc2Loc1 = (tLoc2 & " " & tLoc).Trim

                                sLoc1Loc2 = Replace(sLoc1Loc2, "?", "")
                                sLoc2Loc1 = Replace(sLoc2Loc1, "?", "")

                                ' With one location empty the two combinations are equal, so only
                                ' Location12List receives it.
                                If sLoc1Loc2.Trim.ToLower = sLoc2Loc1.Trim.ToLower Then
                                    Try
                                        If sLoc1Loc2.Trim <> "" Then
                                            Location12List.Add(sLoc1Loc2.Trim.ToLower, sLoc1Loc2.Trim)
                                        End If
                                    Catch ex As Exception

                                    End Try

                                Else
                                    Try
                                        If sLoc1Loc2.Trim <> "" Then
                                            Location12List.Add(sLoc1Loc2.Trim.ToLower, sLoc1Loc2.Trim)
                                        End If
                                    Catch ex As Exception

                                    End Try

                                    Try
                                        If sLoc2Loc1.Trim <> "" Then
                                            Location21List.Add(sLoc2Loc1.Trim.ToLower, sLoc2Loc1.Trim)
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If


                            End If
                        Else
                            ' Without location 2 the phrase is the first location then the name,
                            ' with the same duplicate guard.
                            sLoc = tLoc & IIf(tLoc = "", "", " ") & tName
                            Try
                                DevByLocation.Add(sLoc.Trim.ToLower, sLoc)
                                sDevicesOnOff.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & objDev.HSRef.ToString & """>" & sLoc & "</P>" & vbCrLf)
                                gGotVRDevices = True
                            Catch ex As Exception
                                bSkip = True
                            End Try
                        End If


                        ' The dim list reuses the on/off phrase orders and has no duplicate check
                        ' of its own; it relies on bSkip from the on/off step.
                        If objDev.HSCan_Dim = True And bSkip = False Then  'device can dim

                            If bUseLocation2 Then
                                If bUseLocDrillDown Then
                                    If bLocationFirst Then
                                        sDevicesDim.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & objDev.HSRef.ToString & """>" & tLoc & IIf(tLoc = "", "", " ") & tLoc2 & IIf(tLoc2 = "", "", " ") & tName & "</P>" & vbCrLf)
                                        gGotVRDimDevices = True
                                    Else
                                        sDevicesDim.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & objDev.HSRef.ToString & """>" & tLoc2 & IIf(tLoc2 = "", "", " ") & tLoc & IIf(tLoc = "", "", " ") & tName & "</P>" & vbCrLf)
                                        gGotVRDimDevices = True
                                    End If

                                Else
                                    ' Mirrors the no-drill-down on/off branch: one entry when both
                                    ' orders coincide, both orders otherwise.
                                    sLoc1Loc2 = "<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & objDev.HSRef.ToString & """>" & tLoc2 & IIf(tLoc2 = "", "", " ") & tLoc & IIf(tLoc = "", "", " ") & tName & "</P>" & vbCrLf
                                    sLoc2Loc1 = "<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & objDev.HSRef.ToString & """>" & tLoc & IIf(tLoc = "", "", " ") & tLoc2 & IIf(tLoc2 = "", "", " ") & tName & "</P>" & vbCrLf
                                    If sLoc1Loc2 = sLoc2Loc1 Then
                                        sDevicesDim.Append(sLoc1Loc2)
                                        gGotVRDimDevices = True
                                    Else
                                        sDevicesDim.Append(sLoc1Loc2)
                                        sDevicesDim.Append(sLoc2Loc1)
                                        gGotVRDimDevices = True
                                    End If
                                End If
                            Else

                                sDevicesDim.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & objDev.HSRef.ToString & """>" & tLoc & IIf(tLoc = "", "", " ") & tName & "</P>" & vbCrLf)
                                gGotVRDimDevices = True
                            End If

                        End If

                    End If
                Loop  'devices loop
            Catch ex As Exception
                ' The error is logged and the remaining devices are abandoned; the rules below
                ' still use what was gathered.
                Console.WriteLine("Error in BuildDeviceVoiceCommands error (1), " & ex.Message & ", " & ex.Source)
            End Try
        End If

        ' Both lists are closed even when empty, but each is inserted into the output only when
        ' its flag is set.
        sDevicesOnOff.Append("</L>" & vbCrLf)     'end of list
        sDevicesOnOff.Append("</RULE>" & vbCrLf)

        sDevicesDim.Append("</L>" & vbCrLf)     'end of list
        sDevicesDim.Append("</RULE>" & vbCrLf)

        ' The list rule is written before the top-level rule 90000 that references it. Its three
        ' alternatives cover the forms "turn off the X", "turn the X off" and "X off".
        If gGotVRDevices Then
            sDeviceRules.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - ON AND OFF RULE -->" & vbCrLf)
            sDeviceRules.Append(sDevicesOnOff.ToString)
            sDeviceRules.Append("<RULE ID=""" & (90000).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<L>" & vbCrLf)
            sDeviceRules.Append("<P><L><P>turn on</P> <P>turn off</P> <P>shut off</P></L> ?the " & RuleRef(sDevAllOnOff) & "</P>" & vbCrLf)
            sDeviceRules.Append("<P><L><P>turn</P> <P>shut</P></L> ?the " & RuleRef(sDevAllOnOff) & " <L><P>on</P> <P>off</P></L> </P>" & vbCrLf)
            sDeviceRules.Append("<P>" & RuleRef(sDevAllOnOff) & " <L><P>on</P> <P>off</P></L> </P>" & vbCrLf)

            sDeviceRules.Append("</L>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

        End If

        ' A dim entry needs bSkip false, which in every layout means an on/off entry was appended,
        ' so gGotVRDimDevices true implies gGotVRDevices true.
        If gGotVRDimDevices Then
            sDeviceRules.Append(sDevicesDim.ToString)
            sDeviceRules.Append("<RULE ID=""" & (90001).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>" & vbCrLf)

            ' Dim phrase: optional DimBrightList, optional "the", a dim device, optional ByToList
            ' and PlusMinusList, then the required word "percent" and optional MoreLessList.
            sSingle = "<OPT>" & RuleRef("DimBrightList") & " </OPT> " & vbCrLf
            sSingle = sSingle & "<OPT>the </OPT> " & vbCrLf
            sSingle = sSingle & RuleRef(sDevAllDim) & " " & vbCrLf
            sSingle = sSingle & "<OPT>" & RuleRef("ByToList") & " </OPT> " & vbCrLf
            sSingle = sSingle & "<OPT>" & RuleRef("PlusMinusList") & " </OPT> " & vbCrLf
            ' MAX="2" lets the Num190List reference occur up to twice before "percent".
            sSingle = sSingle & "<OPT MAX=""2""> " & RuleRef("Num190List") & "</OPT> " & vbCrLf
            sSingle = sSingle & "percent " & vbCrLf
            sSingle = sSingle & "<OPT>" & RuleRef("MoreLessList") & " </OPT>" & vbCrLf
            sDeviceRules.Append(sSingle)

            ' The same time fragment helper is called with True in immediate, in-time and future
            ' rules, and with False in the base rules.
            sDeviceRules.Append(BASE_TimeForRule(True))
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)
        End If

        ' Status rules 90061 to 90063 reference only the on/off list, giving three question forms
        ' such as "get the status of the X" and "check the X status".
        If gGotVRDevices Then
            sDeviceRules.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - STATUS RULES -->" & vbCrLf)
            sDeviceRules.Append("<RULE ID=""" & (90061).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>")
            sDeviceRules.Append("get <OPT>the</OPT> status of <OPT>the</OPT>")
            sDeviceRules.Append(RuleRef(sDevAllOnOff))
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

            sDeviceRules.Append("<RULE ID=""" & (90062).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>")
            sDeviceRules.Append("<L><P>check</P><P>what is</P><P>whats</P></L> <OPT>the</OPT> status of <OPT>the</OPT>")
            sDeviceRules.Append(RuleRef(sDevAllOnOff))
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

            sDeviceRules.Append("<RULE ID=""" & (90063).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>")
            sDeviceRules.Append("<L><P>check</P><P>what is</P><P>whats</P></L> <OPT>the</OPT> ")
            sDeviceRules.Append(RuleRef(sDevAllOnOff))
            sDeviceRules.Append(" <L><P>at</P><P>status</P></L>")
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)


            sDeviceRules.Append(vbCrLf & "<!-- ALL LOCATION RULES -->" & vbCrLf)
            ' Each location set goes to BuildLocationsRule with its own name and ID.
            ' Location21List stays empty unless location 2 is used with drill-down
            ' location-2-first, or without drill-down with two different locations.
            sDeviceRules.Append(BuildLocationsRule(LocationList, "Location1Rule", 90051))
            sDeviceRules.Append(BuildLocationsRule(LocationList2, "Location2Rule", 90053))

            sDeviceRules.Append(BuildLocationsRule(Location12List, "Location12Rule", 90055))

            sDeviceRules.Append(BuildLocationsRule(Location21List, "Location21Rule", 90057))

            sDeviceRules.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - IN TIME RULES -->" & vbCrLf)
            ' In-time rules put the BASE_TimeInRule fragment before the command phrase.
            sDeviceRules.Append("<RULE ID=""" & (90011).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>" & BASE_TimeInRule() & vbCrLf)
            ' sSingle2 is the verb-then-state form ("turn on the X"); it is reused by 90021, 90031
            ' and 90041, so it must be built here first.
            sSingle2 = RuleRef("TurnShutList") & vbCrLf
            sSingle2 = sSingle2 & RuleRef("OnOffList") & vbCrLf
            sSingle2 = sSingle2 & " <OPT>the </OPT>" & vbCrLf
            sSingle2 = sSingle2 & " " & RuleRef(sDevAllOnOff) & vbCrLf
            sDeviceRules.Append(sSingle2)
            sDeviceRules.Append(BASE_TimeForRule(True))
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

            sDeviceRules.Append("<RULE ID=""" & (90012).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>" & BASE_TimeInRule() & vbCrLf)
            ' sSingle3 is the verb, device, then state form ("turn the X on"); it is reused by
            ' 90022, 90032 and 90042.
            sSingle3 = RuleRef("TurnShutList") & vbCrLf
            sSingle3 = sSingle3 & "<OPT>the </OPT> " & vbCrLf
            sSingle3 = sSingle3 & RuleRef(sDevAllOnOff) & " " & vbCrLf
            sSingle3 = sSingle3 & RuleRef("OnOffList") & " " & vbCrLf
            sDeviceRules.Append(sSingle3)
            sDeviceRules.Append(BASE_TimeForRule(True))
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

            sDeviceRules.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - BASE RULES -->" & vbCrLf)
            ' Base rules repeat the two on/off forms without a leading time fragment and with
            ' BASE_TimeForRule(False).
            sDeviceRules.Append("<RULE ID=""" & (90021).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>" & vbCrLf)
            sDeviceRules.Append(sSingle2)
            sDeviceRules.Append(BASE_TimeForRule(False))
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

            sDeviceRules.Append("<RULE ID=""" & (90022).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>" & vbCrLf)
            sDeviceRules.Append(sSingle3)
            sDeviceRules.Append(BASE_TimeForRule(False))

            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

            If gGotVRDimDevices Then
                sDeviceRules.Append(vbCrLf & "<!-- ALL DIMMABLE DEVICES MARKED FOR VR - IN TIME DIM RULE -->" & vbCrLf)
                sDeviceRules.Append("<RULE ID=""" & (90013).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sDeviceRules.Append("<P>" & BASE_TimeInRule() & vbCrLf)

                ' sSingle is rebuilt with DimBrightList required rather than optional as in 90001.
                ' This version is the one used by 90023, 90033 and 90043, since those sit under
                ' the same flags.
                sSingle = RuleRef("DimBrightList") & vbCrLf
                sSingle = sSingle & "<OPT>the </OPT> " & vbCrLf
                sSingle = sSingle & RuleRef(sDevAllDim) & " " & vbCrLf
                sSingle = sSingle & "<OPT>" & RuleRef("ByToList") & " </OPT> " & vbCrLf
                sSingle = sSingle & "<OPT>" & RuleRef("PlusMinusList") & " </OPT> " & vbCrLf
                sSingle = sSingle & "<OPT MAX=""2""> " & RuleRef("Num190List") & "</OPT> " & vbCrLf
                sSingle = sSingle & "percent " & vbCrLf
                sSingle = sSingle & "<OPT>" & RuleRef("MoreLessList") & " </OPT>" & vbCrLf
                sDeviceRules.Append(sSingle)
                sDeviceRules.Append(BASE_TimeForRule(True))
                sDeviceRules.Append("</P>" & vbCrLf)
                sDeviceRules.Append("</RULE>" & vbCrLf)

                sDeviceRules.Append(vbCrLf & "<!-- ALL DIMMABLE DEVICES MARKED FOR VR - BASE RULES -->" & vbCrLf)
                sDeviceRules.Append("<RULE ID=""" & (90023).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sDeviceRules.Append("<P>" & vbCrLf)
                sDeviceRules.Append(sSingle)
                sDeviceRules.Append(BASE_TimeForRule(False))
                sDeviceRules.Append("</P>" & vbCrLf)
                sDeviceRules.Append("</RULE>" & vbCrLf)

            End If


            ' Day-of-week rules put BASE_DOWRule and BASE_TimeRule before the command phrase.
            sDeviceRules.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - FUTURE DAY OF THE WEEK RULES -->" & vbCrLf)
            sDeviceRules.Append("<RULE ID=""" & (90031).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>" & vbCrLf)
            sDeviceRules.Append(BASE_DOWRule)
            sDeviceRules.Append(BASE_TimeRule)
            sDeviceRules.Append(sSingle2)
            sDeviceRules.Append(BASE_TimeForRule(True))
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

            sDeviceRules.Append("<RULE ID=""" & (90032).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>" & vbCrLf)
            sDeviceRules.Append(BASE_DOWRule)
            sDeviceRules.Append(BASE_TimeRule)
            sDeviceRules.Append(sSingle3)
            sDeviceRules.Append(BASE_TimeForRule(True))
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

            If gGotVRDimDevices Then
                ' The dim day-of-week rule reuses sSingle as rebuilt for 90013.
                sDeviceRules.Append("<RULE ID=""" & (90033).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sDeviceRules.Append("<P>" & vbCrLf)
                sDeviceRules.Append(BASE_DOWRule)
                sDeviceRules.Append(BASE_TimeRule)
                sDeviceRules.Append(sSingle)
                sDeviceRules.Append(BASE_TimeForRule(True))
                sDeviceRules.Append("</P>" & vbCrLf)
                sDeviceRules.Append("</RULE>" & vbCrLf)

            End If


            ' Future-date rules use BASE_CalendarRule in place of the day-of-week fragment, with
            ' the same order otherwise.
            sDeviceRules.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - FUTURE DATE RULES -->" & vbCrLf)
            sDeviceRules.Append("<RULE ID=""" & (90041).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>" & vbCrLf)
            sDeviceRules.Append(BASE_CalendarRule)
            sDeviceRules.Append(BASE_TimeRule)
            sDeviceRules.Append(sSingle2)
            sDeviceRules.Append(BASE_TimeForRule(True))
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

            sDeviceRules.Append("<RULE ID=""" & (90042).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>" & vbCrLf)
            sDeviceRules.Append(BASE_CalendarRule)
            sDeviceRules.Append(BASE_TimeRule)
            sDeviceRules.Append(sSingle3)
            sDeviceRules.Append(BASE_TimeForRule(True))
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

            If gGotVRDimDevices Then
                sDeviceRules.Append("<RULE ID=""" & (90043).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sDeviceRules.Append("<P>" & vbCrLf)
                sDeviceRules.Append(BASE_CalendarRule)
                sDeviceRules.Append(BASE_TimeRule)
                sDeviceRules.Append(sSingle)
                sDeviceRules.Append(BASE_TimeForRule(True))
                sDeviceRules.Append("</P>" & vbCrLf)
                sDeviceRules.Append("</RULE>" & vbCrLf)

            End If


            sDeviceRules.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - CANCEL FUTURE ACTION RULE -->" & vbCrLf)
            ' Rule 93001 has five optional words, so both "cancel the delayed action for the X"
            ' and plain "cancel X" match.
            sDeviceRules.Append("<RULE ID=""" & (93001).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sDeviceRules.Append("<P>" & vbCrLf)
            sDeviceRules.Append("cancel <OPT>the</OPT> <OPT>delayed</OPT> <OPT>action</OPT> <OPT>for</OPT> <OPT>the</OPT> " & vbCrLf)
            sDeviceRules.Append(RuleRef(sDevAllOnOff) & " " & vbCrLf)
            sDeviceRules.Append("</P>" & vbCrLf)
            sDeviceRules.Append("</RULE>" & vbCrLf)

        End If

        ' Stays empty when no device reached the on/off list, since every rule above is gated by
        ' gGotVRDevices.
        Return sDeviceRules.ToString
    End Function
#End Region


End Class

End Namespace
