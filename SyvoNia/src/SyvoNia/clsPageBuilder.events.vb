' Builds the HTML for the events web page and answers the tab callbacks that page sends back.
' GetPage first checks access. Then, if the first keyed query-string entry names a group, events,
' conditions, actions, single-event or event-options tab with a ref of 1 or more and a value
' ending in "tab_open", it returns just that tab's markup. Otherwise it builds the full page: a
' heading, selectors, and main content from GetPage_MainContent. The main content holds one
' sliding tab per event group, and each tab id uses the same "EventTabGroup_" prefix and number
' that GetPage parses on a group callback. GetPage_MainContent reads the NewEventRef and
' TopGroupRef members to choose which group is rendered open, then sets them back to -1.
Imports System.Text
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports Scheduler.clsJQuery

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder

    'This is the top level function that gets called to generate web UI events page content.
    'This function is only called one time on page load.
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Dim sReturn As String

        Dim colQS As Specialized.NameValueCollection = Nothing
        Dim theFuncRef As Integer = -1
        Dim theEvent As EventClass = Nothing
        Dim advMode As Boolean

        Try
            ' Reset runs before any content is added. A failure there is only logged to the
            ' monitor, and the build goes on.
            Call Me.reset()
        Catch ex As Exception
            WriteMon("Error", "Exception resetting the Events web page: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Dim stb As New StringBuilder
        With Me
            stb.Length = 0
            ' The title bar is appended to the local builder, so it reaches the page only when
            ' that builder is passed to AddBody on one of the paths below.
            stb.Append(.AddTitleBar(Global_Vars.sOEMProduct & " Web Control - Events", state.UserName, False))

            ' Guests get a page holding only the title bar and a refusal message. The GoTo skips
            ' query-string handling and the main build.
            If CheckUserAccess(Users.eRights.isGuest) Then
                'Web guest access is not allowed to this admin-only page
                stb.Append("<b>Web guests cannot access this page</b>")
                .AddBody(stb.ToString)
                sReturn = .BuildPage
                GoTo Handler_Exit
            End If

            ' The Events page-access check is made only when CheckUserAccess reports admin rights.
            ' A user for whom that returns False goes on to the normal build without this check.
            If CheckUserAccess(Users.eRights.isAdmin) Then
                If CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.Events) = False Then
                    'user access level is web admin however they do not have Events page access
                    stb.Append("<b>User " & state.UserName & " does not have access to this page</b>")
                    .AddBody(stb.ToString)
                    sReturn = .BuildPage
                    GoTo Handler_Exit
                End If
            End If

            ' advMode stays False when there is no user information store, and any exception from
            ' looking up this user also leaves it False. It is passed to the events, single-event
            ' and actions renderers.
            If Global_Vars2.WebUserInformation IsNot Nothing Then
                Try
                    advMode = Global_Vars2.WebUserInformation.Data(state.UserName).ActionModeAdvanced
                Catch ex As Exception
                    advMode = False
                End Try
            End If

            Dim sQSkey As String
            Dim i As Integer

            ' With an empty query string the parsing is skipped and the full page is built.
            If Not (queryString = "") Then
                'Parse the query string into a collection.
                colQS = HttpUtility.ParseQueryString(queryString)
                If Not (colQS Is Nothing) Then

                    sQSkey = ""
                    ' Only the first entry with a non-empty key is examined. A tab callback key
                    ' must therefore come first in the query string to be answered.
                    For i = 0 To colQS.Count - 1
                        ' Entries without a key are passed over. A null or empty value is replaced
                        ' by "", so the EndsWith calls below never run on Nothing.
                        If Not String.IsNullOrEmpty(colQS.GetKey(i)) Then
                            'update the query string key/value pairs sent to us
                            If String.IsNullOrEmpty(colQS(colQS.GetKey(i))) Then colQS.Item(colQS.GetKey(i)) = ""
                            'note that the content passed in the query string should represent values that are in the controls already
                            'In effect we are just passing back to the server what it already knows
                            sQSkey = colQS.GetKey(i)

                            If Not StringIsNullOrEmpty(sQSkey) Then

                                'TabContent JQuery tabs callback
                                If sQSkey.StartsWith("EventTabGroup_") Then
                                    Try
                                        ' Example: key "EventTabGroup_12" gives Substring(14) =
                                        ' "12", Val = 12 and theFuncRef = 12. Val reads leading
                                        ' digits and yields 0 for text such as "abc" or for a bare
                                        ' prefix, and both end with an empty reply. A number too
                                        ' big for Int32 throws and becomes -1.
                                        theFuncRef = Convert.ToInt32(Val(sQSkey.Trim.Substring(14)))
                                    Catch ex As Exception
                                        theFuncRef = -1
                                    End Try
                                    ' Refs below 1 get an empty reply. So does a value not ending
                                    ' in "tab_open", so only an opening tab receives content.
                                    If theFuncRef < 1 Then
                                        Return ""  'forget it
                                    Else
                                        If colQS.Item(sQSkey).EndsWith("tab_open") Then
                                            Return Content_Group(theFuncRef, state.UserName)
                                        Else
                                            Return ""
                                        End If
                                    End If
                                End If

                                'TabContent JQuery tabs callback
                                If sQSkey.StartsWith("EventsFor_") Then
                                    Try
                                        ' The prefix "EventsFor_" is 10 characters, so
                                        ' "EventsFor_7" gives group 7. Its events are rendered
                                        ' with the advanced-mode flag read above and the user
                                        ' name.
                                        theFuncRef = Convert.ToInt32(Val(sQSkey.Trim.Substring(10)))
                                    Catch ex As Exception
                                        theFuncRef = -1
                                    End Try
                                    If theFuncRef < 1 Then
                                        Return ""  'forget it
                                    Else
                                        If colQS.Item(sQSkey).EndsWith("tab_open") Then
                                            Return Content_Group_All_Events(theFuncRef, advMode, state.UserName)
                                        Else
                                            Return ""
                                        End If
                                    End If
                                End If

                                'TabConditions JQuery tabs callback
                                If sQSkey.StartsWith("ConditionsFor_") Then
                                    Try
                                        ' The prefix "ConditionsFor_" is 14 characters. The ref
                                        ' goes straight to Content_Global_Conditions with no event
                                        ' lookup.
                                        theFuncRef = Convert.ToInt32(Val(sQSkey.Trim.Substring(14)))
                                    Catch ex As Exception
                                        theFuncRef = -1
                                    End Try
                                    If theFuncRef < 1 Then
                                        Return ""  'forget it
                                    Else
                                        If colQS.Item(sQSkey).EndsWith("tab_open") Then
                                            Return Content_Global_Conditions(theFuncRef)
                                        Else
                                            Return ""
                                        End If
                                    End If
                                End If

                                'TabActions JQuery tabs callback
                                If sQSkey.StartsWith("ActionsFor_") Then
                                    Try
                                        ' The prefix "ActionsFor_" is 11 characters. Unlike
                                        ' conditions, the actions renderer also receives advMode.
                                        theFuncRef = Convert.ToInt32(Val(sQSkey.Trim.Substring(11)))
                                    Catch ex As Exception
                                        theFuncRef = -1
                                    End Try
                                    If theFuncRef < 1 Then
                                        Return ""  'forget it
                                    Else
                                        If colQS.Item(sQSkey).EndsWith("tab_open") Then
                                            Return Content_Global_Actions(theFuncRef, advMode)
                                        Else
                                            Return ""
                                        End If
                                    End If
                                End If

                                'EventTab JQuery tabs callback
                                'Basically we will rebuild the single-event div markup (per intention of design), but we will leave out the options tab.  Kind of pointless.
                                If sQSkey.StartsWith("EventTab_") Then
                                    Try
                                        ' The prefix "EventTab_" is 9 characters. It cannot match
                                        ' an "EventTabGroup_" key, because that key continues with
                                        ' "G" rather than "_".
                                        theFuncRef = Convert.ToInt32(Val(sQSkey.Trim.Substring(9)))
                                    Catch ex As Exception
                                        theFuncRef = -1
                                    End Try
                                    If theFuncRef < 1 Then
                                        Return ""  'forget it
                                    Else
                                        theEvent = Nothing
                                        Try
                                            ' A ref that GetEvent does not resolve, whether it
                                            ' returns Nothing or throws, gives an empty reply
                                            ' rather than an error page.
                                            theEvent = Scheduler.Global_Vars2.EventManager.GetEvent(theFuncRef)
                                        Catch ex As Exception
                                            theEvent = Nothing
                                        End Try
                                        If theEvent Is Nothing Then
                                            Return ""
                                        End If
                                        If colQS.Item(sQSkey).EndsWith("tab_open") Then
                                            ' The single-event markup is wrapped in a div built
                                            ' from "EntireEvent_" and the event's evRef, with CRLF
                                            ' between the parts. For example, evRef 5 gives
                                            ' "EntireEvent_5".
                                            Return DivStart("EntireEvent_" & theEvent.evRef.ToString, "") & Chr(13) & Chr(10) & Content_SingleEvent(theEvent, advMode) & Chr(13) & Chr(10) & DivEnd & Chr(13) & Chr(10)
                                        Else
                                            Return ""
                                        End If
                                    End If
                                End If

                                'EventOptions JQuery tabs callback
                                If sQSkey.StartsWith("EventOptionsTab_") Then
                                    Dim intEventRef As Integer
                                    Try
                                        ' The prefix "EventOptionsTab_" is 16 characters. The
                                        ' options tab is produced by Content_SingleEvent_Options
                                        ' from the event alone, without advMode.
                                        intEventRef = Convert.ToInt32(Val(sQSkey.Trim.Substring(16)))
                                    Catch ex As Exception
                                        intEventRef = -1
                                    End Try
                                    If intEventRef < 1 Then
                                        Return ""  'forget it
                                    Else
                                        theEvent = Nothing
                                        Try
                                            theEvent = Scheduler.Global_Vars2.EventManager.GetEvent(intEventRef)
                                        Catch ex As Exception
                                            theEvent = Nothing
                                        End Try
                                        If theEvent Is Nothing Then
                                            Return ""
                                        End If
                                        If colQS.Item(sQSkey).EndsWith("tab_open") Then
                                            Return Content_SingleEvent_Options(theEvent)
                                        Else
                                            Return ""
                                        End If
                                    End If
                                End If

                                'TabConditions JQuery tabs callback
                                If sQSkey.StartsWith("ConditionsFor_") Then
                                    Try
                                        theFuncRef = Convert.ToInt32(Val(sQSkey.Trim.Substring(14)))
                                    Catch ex As Exception
                                        theFuncRef = -1
                                    End Try
                                    If theFuncRef < 1 Then
                                        Return ""  'forget it
                                    Else
                                        Return "Conditions callback content - guess it worked! (Group=" & theFuncRef.ToString & ")"
                                    End If
                                End If

                                'TabActions JQuery tabs callback
                                If sQSkey.StartsWith("ActionsFor_") Then
                                    Try
                                        theFuncRef = Convert.ToInt32(Val(sQSkey.Trim.Substring(11)))
                                    Catch ex As Exception
                                        theFuncRef = -1
                                    End Try
                                    If theFuncRef < 1 Then
                                        Return ""  'forget it
                                    Else
                                        Return "Actions callback content - you got some action! (Group=" & theFuncRef.ToString & ")"
                                    End If
                                End If

                                'When the user clicks the 'view' button on devices/status.asp, it sends the client to /events with a 'viewkey' value on the query string.
                                'In the past that was used to navigate the client to the respective event, but now all we do is try to scroll to it. 
                                'The gets the query string value, and scrolls to it. Therefore, all we need here is to clear the query string value so that it doesn't keep jumping to itARF!
                                If sQSkey.Trim.ToLower = "viewkey" Then
                                    Dim EventRef As Integer
                                    Try
                                        EventRef = Convert.ToInt32(Val(colQS.Item(sQSkey)))
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                            ' A first key that matches no prefix, such as viewkey, ends the scan
                            ' and the full page is built below.
                            Exit For
                        End If
                    Next
                End If
            End If

            'Investigating catching the "viewkey" when called like this: http://192.168.1.191/events#viewkey=39 instead of just http://192.168.1.191/events
            'This only happens once, and approximately 80% of the time only. But what forces us to fall back on the page. We'll get to that eventually.
            If state.tPair IsNot Nothing AndAlso state.tPair.Count > 0 Then
                For Each tpr As Pair In state.tPair
                    If Not tpr.Name Is Nothing AndAlso Not String.IsNullOrEmpty(tpr.Name.Trim) AndAlso tpr.Name.Trim.ToLower = "viewkey" Then
                        Dim EventRef As Integer
                        Try
                            EventRef = Convert.ToInt32(Val(tpr.Value.Trim))
                        Catch ex As Exception

                        End Try
                        Exit For
                    End If
                Next
            End If

            ' The whole full-page build shares one Try. On an exception the error is logged and
            ' BuildPage below still runs. However, anything appended to stb before AddBody was
            ' reached, including the title bar, never gets added to the page.
            Try

                'If no events in the database, we create a new one
                If Scheduler.Global_Vars2.EventManager.Count() < 1 Then Call Util_CreateNewEvent()

                ' EventsbyGroup is called with this user's name and returns a list of event lists.
                ' The count taken from it feeds the heading, and the lists themselves go to
                ' GetPage_MainContent.
                Dim colEV As List(Of List(Of EventClass)) = Scheduler.Global_Vars2.EventManager.EventsbyGroup(True, True, state.UserName)
                Dim countEV As Integer = Util_GetPage_EventCount(colEV)

                'table to hold dlg content for creating new groups/events, and changing event orders
                stb.Append(DivStart("dyndialog", ""))
                stb.Append(DivEnd)

                ' Heading, selectors and main content each sit in their own named div, appear on
                ' the page in that order, and are followed by CRLF.
                stb.Append(DivStart("EventPageHeading", "") & vbCrLf)
                stb.Append(Util_GetPage_Heading(countEV) & vbCrLf)
                stb.Append(DivEnd & vbCrLf)

                stb.Append(DivStart("EventPageSelectors", "") & vbCrLf)
                stb.Append(GetPage_Selectors() & vbCrLf)
                stb.Append(DivEnd & vbCrLf)

                stb.Append(DivStart("EventPageContent", "") & vbCrLf)
                stb.Append(GetPage_MainContent(colEV, state.UserName) & vbCrLf)
                stb.Append(DivEnd & vbCrLf)
                .AddBody(stb.ToString)

                stb.Length = 0


                '=================================================================================
            Catch ex As Exception
                WriteMon("Error", "BuildEventsPage Exception: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

            ' The page is built here on both the success path and the logged-exception path. The
            ' access-denied paths build theirs before jumping to Handler_Exit.
            sReturn = .BuildPage
        End With

' Reached by GoTo from the two access-denied branches and by falling out of the With block.
' Callback replies return earlier and never get here.
Handler_Exit:

        Return sReturn

    End Function

    ''' <summary>
    ''' Renders a table with one row per event group. Rows follow the order in which groups are
    ''' first met in colEV, except that the TopGroupRef group goes ahead of the other groups in its
    ''' own list. Only the group of a just-created event, or the TopGroupRef group, is rendered open
    ''' with its Content_Group markup. Every other tab starts with a placeholder that GetPage fills
    ''' on a group callback. On any exception the returned string is an error message instead of
    ''' HTML.
    ''' </summary>
    Private Function GetPage_MainContent(ByRef colEV As List(Of List(Of EventClass)), ByVal UserName As String) As String

        Dim stb As New StringBuilder

        Dim eFunc As EventClass = Nothing
        Dim lsEF As List(Of EventClass)
        Dim strGroup As String = ""
        Dim strPrevGroup As String = ""

        Dim TabGroup As jqSlidingTab
        Dim ptabContent As tabContent = Nothing

        Dim sTagContent As String = ""
        Dim lastEventRef As Integer

        Try
            'this section controls the main page layout
            stb.Append(HTML_StartTable(0, 0, -1, "", "event_Width", HTML_TableAlign.Left, -1, -1) & Chr(13) & Chr(10))

            lastEventRef = -1
            ' NewEventRef is consumed here and set back to -1, so only this build uses it.
            ' lastEventRef ends up holding the Ref of that event's group, not the event's own ref.
            If NewEventRef > 0 Then

                eFunc = Scheduler.Global_Vars2.EventManager.GetEvent(NewEventRef)
                NewEventRef = -1

                If Not eFunc Is Nothing AndAlso Not eFunc.EvGroup Is Nothing Then
                    lastEventRef = eFunc.EvGroup.Ref
                End If

            End If


            'Collection with no duplicates
            Dim colTabGroupStartMap As New Queue
            ' The queue keeps groups in rendering order. The sorted list, keyed "K" plus the group
            ' Ref, serves only to skip a group that is already queued.
            Dim sortedGroupStartMap As New SortedList

            If Not colEV Is Nothing AndAlso colEV.Count > 0 Then

                For Each lsEF In colEV
                    ' Missing or empty inner lists add no groups.
                    If lsEF Is Nothing OrElse lsEF.Count < 1 Then Continue For

                    ' Example: one list holding events of groups C, T and C with TopGroupRef = T.
                    ' This pass queues T, and the pass below then queues only C, so T's row comes
                    ' first.
                    If TopGroupRef > 0 Then
                        'look for the group whose ref matches what's been stored
                        For Each eFunc In lsEF
                            If eFunc Is Nothing Then Continue For
                            If eFunc.EvGroup Is Nothing Then Continue For
                            If eFunc.EvGroup.Ref = TopGroupRef Then
                                If Not sortedGroupStartMap.ContainsKey("K" & eFunc.EvGroup.Ref.ToString) Then
                                    Dim strgr As New strGRef
                                    strgr.sGroup = eFunc.EvGroup.Group.Trim
                                    strgr.sGroupID = eFunc.EvGroup.Ref.ToString
                                    strgr.Ref = eFunc.EvGroup.Ref

                                    colTabGroupStartMap.Enqueue(strgr)
                                    sortedGroupStartMap.Add("K" & eFunc.EvGroup.Ref.ToString, strgr)
                                End If
                            End If
                        Next
                    End If

                    For Each eFunc In lsEF
                        If eFunc Is Nothing Then Continue For
                        'now look for events assigned to the group above with matching id
                        If Not eFunc.EvGroup Is Nothing Then
                            Dim strgr As New strGRef
                            Dim sRefID As String = eFunc.EvGroup.Ref.ToString
                            strGroup = eFunc.EvGroup.Group.Trim
                            ' strPrevGroup holds the Ref of the last group queued, so a run of
                            ' events from one group skips the lookup. The sorted-list check still
                            ' catches a group that reappears later.
                            If sRefID <> strPrevGroup Then

                                If Not sortedGroupStartMap.ContainsKey("K" & eFunc.EvGroup.Ref.ToString) Then
                                    '------------------------------------------
                                    strPrevGroup = eFunc.EvGroup.Ref.ToString
                                    If TopGroupRef > 0 AndAlso eFunc.EvGroup.Ref <> TopGroupRef Then
                                        strgr.sGroupID = strPrevGroup
                                        strgr.sGroup = strGroup
                                        strgr.Ref = eFunc.EvGroup.Ref

                                        colTabGroupStartMap.Enqueue(strgr)
                                        sortedGroupStartMap.Add("K" & eFunc.EvGroup.Ref.ToString, strgr)
                                    Else
                                        strgr.sGroupID = strPrevGroup
                                        strgr.sGroup = strGroup
                                        strgr.Ref = eFunc.EvGroup.Ref

                                        colTabGroupStartMap.Enqueue(strgr)
                                        sortedGroupStartMap.Add("K" & eFunc.EvGroup.Ref.ToString, strgr)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

                ' Each dequeued group produces exactly one table row, and the loop runs until the
                ' queue is empty.
                If colTabGroupStartMap.Count > 0 Then
                    Do Until colTabGroupStartMap.Count < 1
                        Dim strgr As strGRef = colTabGroupStartMap.Dequeue
                        strGroup = strgr.sGroup
                        strPrevGroup = strgr.sGroupID

                        '------------------------------------------
                        stb.Append(HTML_StartRow("", "", HTML_Align.Left, "", HTML_VertAlign.Top) & vbCrLf)
                        stb.Append(HTML_StartCell("GroupSelectCell", 20, HTML_Align.Left, False, 0, "", HTML_VertAlign.Top, 0, "") & vbCrLf)

                        ' The id is "EventTabGroup_" plus the group Ref, so group 12 yields
                        ' "EventTabGroup_12". That matches the key and numbering GetPage parses
                        ' for group callbacks.
                        TabGroup = New jqSlidingTab("EventTabGroup_" & strPrevGroup, "Events", False)
                        TabGroup.width = 1000
                        TabGroup.callGetOnOpenClose = True

                        ' When selected, the tab name is an editable text box, "GroupName_" plus
                        ' the Ref, preloaded with the group name. When unselected, it shows the
                        ' plain group text.
                        sTagContent = New jqTextBox("GroupName_" & strPrevGroup, "text", strGroup, "Events", 60, False) With
                          {.dialogCaption = "Group Name"
                          }.Build & AddNBSP(1)

                        ptabContent = TabGroup.tab
                        ptabContent.tabName.Selected = sTagContent
                        ptabContent.tabName.Unselected = strGroup

                        ' VB binds AndAlso tighter than Or, so this reads (group of the new event
                        ' matches) Or (TopGroupRef matches). Only such a group gets its content
                        ' now and starts open; the others get a single non-breaking space.
                        If lastEventRef > 0 AndAlso lastEventRef = strgr.Ref Or TopGroupRef > 0 AndAlso TopGroupRef = strgr.Ref Then
                            ptabContent.t = Content_Group(strgr.Ref, UserName)
                            TabGroup.initiallyOpen = True
                        Else
                            ptabContent.t = AddNBSP(1)
                        End If

                        ' The wrapping div is fixed at 1000px, the same width set on the tab.
                        stb.Append(DivStart("WidthDiv_" & strPrevGroup, "style='width: 1000px'"))
                        stb.Append(TabGroup.Build)
                        stb.Append(DivEnd)

                        ' A named anchor "bm" plus evRef is emitted for every event of the group,
                        ' of all types. Links to "#bm<ref>" can therefore land on an event's group
                        ' row even while the tab is closed.
                        lsEF = Scheduler.Global_Vars2.EventManager.GetEvents(strgr.Ref, "All Types")
                        For Each eFunc In lsEF
                            stb.Append("<a name=""bm" & eFunc.evRef.ToString & """></a>")
                        Next

                        ' Closes the cell and row opened above. The table itself is closed after
                        ' the loop.
                        stb.Append("</td>" & Chr(13) & Chr(10))
                        stb.Append("</tr>" & Chr(13) & Chr(10) & Chr(13) & Chr(10))
                    Loop
                End If

                lastEventRef = -1
                ' Clearing TopGroupRef stops the next build from opening that group again unless
                ' it is set anew. With a missing or empty colEV this line is not reached, and the
                ' member keeps its value.
                TopGroupRef = -1
            End If

            ' The table is closed even when colEV is empty, which yields an empty table.
            stb.Append("</table>" & Chr(13) & Chr(10) & Chr(13) & Chr(10))

            GetPage_MainContent = stb.ToString
        Catch ex As Exception
            ' The error text replaces the HTML, and GetPage places it in the EventPageContent div
            ' like normal content.
            GetPage_MainContent = "Exception generating main event/group content: " & ex.Message
        End Try

        Return GetPage_MainContent

    End Function

End Class
End Namespace
