' Builds HTML fragments for the events page and queues them to refresh single page sections. Two
' shared functions render one event's header. The expanded form has editable name, type and group
' reassignment, end buttons and a voice command box. The collapsed form is a one-row summary with
' the name and last run time. Each DIV_Refresh_ method checks its input, builds content with these
' or other content builders, and adds it to divToUpdate under an element id made of a prefix, the
' group or event reference and a suffix such as "_sel", "_unsel" or "_content". Rendering
' exceptions are written to WriteMon and also into the returned HTML, so the failure shows in the
' refreshed section.
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports System.Text

Imports System.Web
Imports Scheduler.Classes.clsQueue

Imports Newtonsoft.Json

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder

#Region "Event_Page_Section_Refreshes"

    ''' <summary>
    ''' Builds the expanded header of one event as a form holding a table of three rows: labels,
    ''' inputs, and the voice command. A Nothing event returns an empty string. On an exception, the
    ''' HTML built up to that point is returned with the error text appended.
    ''' </summary>
    Private Shared Function Content_Tab_Selected_SingleEvent(ByRef ev As EventClass) As String
        If ev Is Nothing Then
            Return ""
        End If

        Dim stb As New System.Text.StringBuilder
        Dim sCriticalButtonScript As String = ""
        ' Only a starting value; it is always replaced further down from the event's NeedsStatus
        ' flag before the end buttons are built.
        Dim editButtonMode As enumEditButtonMode = enumEditButtonMode.EditTop_Expand
        Dim Criticalbutton As clsJQuery.jqButton = Nothing
        Dim VoiceCommandTextbox As clsJQuery.jqTextBox = Nothing


        Try


            '  ************** BEGIN event details header *****************************************************************

            ' Open the form for the event details
            sCriticalButtonScript = "_" & ev.evRef.ToString
            ' Ids come from the event reference. For event 42 the form name is "EventSelect_42"
            ' and its id "EV_42", and sCriticalButtonScript becomes "_42". The end buttons and the
            ' image button below are named with that same suffix.
            stb.Append(FormStart("EventSelect_" & ev.evRef.ToString, "EV_" & ev.evRef.ToString, "post") & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartTable(1, 0, 100, , , , , -1) & vbCrLf)

            '*************** Row 1 Start **************************************************************************
            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            ' The cells of row 1 line up with those of row 2: name, spacer, type, spacer, group,
            ' spacer, then the buttons column. A cell added or removed here needs the matching
            ' change in row 2.
            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right, True) & vbCrLf)

            stb.Append("Event Name:")

            ' Place the image panel where image are updated from notes.
            stb.Append(SpanStart("noteimage_" & ev.evRef.ToString, ""))
            ' The note output sits inside a span with id "noteimage_" plus the event reference, so
            ' it can be found by that id.
            stb.Append(Util_BuildUserNoteSpan(ev))
            stb.Append(SpanEnd)

            stb.Append("</td>") 'to end row 1: 1st cell
            '******* Start Row 1: 2nd cell ***************************************
            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right) & vbCrLf)
            stb.Append("      ")
            stb.Append("</td>" & vbCrLf)
            '*************************************************
            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right, True) & vbCrLf)
            ' With type reassignment in text box mode the label reads "New Type:", otherwise just
            ' "Type".
            If ev.ReassignTypeTextBoxMode Then
                stb.Append("New")
                stb.Append(Web_UI_Util.AddNBSP(1))
                stb.Append("Type:")
            Else
                stb.Append("Type" & vbCrLf)
            End If
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right) & vbCrLf)
            stb.Append("      ")
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right, True) & vbCrLf)

            ' The flag is tested the other way round from the type label. Normally the label is
            ' "Group Reassign:", and in text box mode it is "New Group Name:".
            If ev.ReassignGroupTextBoxMode = False Then
                stb.Append("Group")
                stb.Append(Web_UI_Util.AddNBSP(1))
                stb.Append("Reassign:" & vbCrLf)
            Else
                stb.Append("New")
                stb.Append(Web_UI_Util.AddNBSP(1))
                stb.Append("Group")
                stb.Append(Web_UI_Util.AddNBSP(1))
                stb.Append("Name:")
            End If

            stb.Append("</td>" & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartCell("", 7, HTML_Align.Right) & vbCrLf)
            stb.Append(Web_UI_Util.AddNBSP(1))
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("", 3, HTML_Align.Left, True) & vbCrLf)
            stb.Append(Web_UI_Util.AddNBSP(1))
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            '*************** Row 1 End *****************************************************************
            '*************** Row 2 ********************************************************************
            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)

            '*************** Row 2: 1st cell ********************************************************************
            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right, True) & vbCrLf)

            ' Event name textbox
            Dim Name As New clsJQuery.jqTextBox("EventName_" & ev.evRef.ToString, "text", ev.Name, "Events", 50, True)
            ' The textbox id "EventName_" plus the reference ties the posted name to this event,
            ' with the current name as its initial value.
            Name.dialogCaption = "Event Name"

            stb.Append(Name.Build)

            stb.Append("</td>") 'to end row 2: 1st cell

            '******* Start Row2: 2nd cell   ***************************************
            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right) & vbCrLf)
            stb.Append("      ")
            stb.Append("</td>" & vbCrLf)

            '******* Start Row 2: 3rd cell     inner table cell ***************************************
            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right, True) & vbCrLf)

            ' Type reassignment dropdown
            stb.Append(Content_Group_Type_Reassign_DropList(ev))

            stb.Append("</td>") 'to end row 2: 3rd cell
            '********************************************************************************************

            '******* Start Row 2: 4th cell ***************************************
            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right) & vbCrLf)
            stb.Append("      ")
            stb.Append("</td>" & vbCrLf)
            '************************************************************************************

            '******* Start Row 2: 5th cell ****************************************************
            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right, True) & vbCrLf)

            ' Group reassignment dropdown (or textbox when in ReassignGroupTextBoxMode)
            stb.Append(Content_Group_Reassign_DropList(ev))

            stb.Append("</td>" & vbCrLf)


            '******* Start Row2: 6th cell ***************************************
            stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.Right) & vbCrLf)
            stb.Append(Web_UI_Util.AddNBSP(1))
            stb.Append("</td>")

            '******* Start Row2: 7th cell Button Col ***************************************
            stb.Append(Web_UI_Util.HTML_StartCell("", 3, HTML_Align.Left, True) & vbCrLf)

            ' An event flagged NeedsStatus gets the collapse form of the edit button; every other
            ' event gets the expand form.
            If ev.MiscCheck(evMISC.NeedsStatus) = True Then
                editButtonMode = enumEditButtonMode.EditTop_Collapse
            Else
                editButtonMode = enumEditButtonMode.EditTop_Expand
            End If
            ' The end buttons take the shared suffix, the form name "EventForm_" plus the
            ' reference, the event reference and the Disabled flag. For event 42 their ids carry
            ' "_42".
            stb.Append(Util_Add_Event_End_Buttons(sCriticalButtonScript, "EventForm_" & ev.evRef.ToString, ev.evRef, editButtonMode, True, True, ev.MiscCheck(evMISC.Disabled), True, False, enumAddButtonsType.Events, True) & vbCrLf)

            ' An image button with a transparent 20 by 20 image, with id "EditDummyDummy" plus the
            ' shared suffix, e.g. "EditDummyDummy_42".
            Criticalbutton = New clsJQuery.jqButton("EditDummyDummy" & sCriticalButtonScript, "", "Events", False)
            Criticalbutton.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"

            stb.Append(Criticalbutton.Build)
            stb.Append("</td>" & vbCrLf)


            stb.Append("</tr>" & vbCrLf & vbCrLf)

            '*************** Row 2 End *****************************************************************

            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            '*************** Voice Command : 1st cell ********************************************************************
            stb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.Right, True) & vbCrLf)
            stb.Append("Voice Command:<br>")
            ' The voice command box follows the naming of the name box, with id "VoiceCommand_"
            ' plus the reference and the event's stored VoiceCommand as its value.
            VoiceCommandTextbox = New clsJQuery.jqTextBox("VoiceCommand_" & ev.evRef.ToString, "text", ev.VoiceCommand, "Events", 50, True)
            VoiceCommandTextbox.dialogCaption = "Voice Command"
            VoiceCommandTextbox.toolTip = "Voice Command to be passed to voice services such as Amazon Alexa and Google Home. If blank, Event Name will be used"
            stb.Append(VoiceCommandTextbox.Build)

            stb.Append("</td>") 'to end voice command row 

            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append("</table>" & vbCrLf & vbCrLf)

            '  ************** END event details header *****************************************************************

            ' Close the form for the event details
            stb.Append(FormEnd() & vbCrLf)


        Catch ex As Exception


            ' The page text HTML-encodes the event name, while the monitor log gets the raw name.
            ' Both carry the reference in parentheses.
            If ev IsNot Nothing Then
                WriteMon("Error", "Exception rendering details for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
                stb.Append("<br>" & vbCrLf & "Exception rendering details for event " & HttpUtility.HtmlEncode(EventName(ev)) & " (" & ev.evRef.ToString & ") : " & ex.Message)
            Else

                WriteMon("Error", "Exception rendering details for event because it is potentially 'Nothing': " & ex.Message)
                stb.Append("<br>" & vbCrLf & "Exception rendering details for event because it is potentially 'Nothing': " & ex.Message)

            End If


        End Try

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Builds the collapsed header: one table row with the encoded name, an icon cell and a "Last
    ''' Ran:" cell. A Nothing event returns an empty string. On an exception, the partial HTML is
    ''' returned followed by the error text.
    ''' </summary>
    Private Shared Function Content_Tab_UnSelected_SingleEvent(ByRef ev As EventClass) As String
        If ev Is Nothing Then
            Return ""
        End If

        Dim stb As New System.Text.StringBuilder

        Try

            '  ************** BEGIN event details header *****************************************************************

            stb.Append(Web_UI_Util.HTML_StartTable(0, 0, -1, , "event_Label_Width") & vbCrLf)

            ' Place the event name
            stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("event_Name_Width", 1, HTML_Align.Right, True) & vbCrLf)
            ' The name is user text placed straight into HTML, so it is encoded here.
            stb.Append(HttpUtility.HtmlEncode(ev.Name))
            stb.Append("</td>")

            ' Disabled events get their own CSS classes on both the icon cell and the last-ran
            ' cell, so styles can mark them. Enabled events get no class on the icon cell.
            If ev.MiscCheck(evMISC.Disabled) Then
                stb.Append(Web_UI_Util.HTML_StartCell("event_LastRan_Disabled_icon", 1, HTML_Align.Right, True) & vbCrLf)
            Else
                stb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.Right, True) & vbCrLf)
            End If
            stb.Append("</td>")

            If ev.MiscCheck(evMISC.Disabled) Then
                stb.Append(Web_UI_Util.HTML_StartCell("event_LastRan_Disabled", 1, HTML_Align.Right, True) & vbCrLf)
            Else
                stb.Append(Web_UI_Util.HTML_StartCell("event_LastRan", 1, HTML_Align.Right, True) & vbCrLf)
            End If
            ' The formatted time is compared to "unknown" after trimming and lowercasing. On a
            ' match, "Never" is shown padded to 24 characters, i.e. "Never" plus 19 spaces.
            ' Otherwise the date is formatted again and padded to 24, keeping the column width
            ' steady.
            Dim s As String = FormatDate(ev.Last_Trigger_Time, True)
            stb.Append("Last Ran: ")
            If s.Trim.ToLower = "unknown" Then
                stb.Append("Never".PadRight(24))
            Else
                stb.Append(FormatDate(ev.Last_Trigger_Time, True).PadRight(24))
            End If

            stb.Append("</td>" & vbCrLf)

            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append("</table>" & vbCrLf & vbCrLf)

            '  ************** END event details header *****************************************************************

        Catch ex As Exception


            If ev IsNot Nothing Then
                WriteMon("Error", "Exception rendering event header for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
                stb.Append("<br>" & vbCrLf & "Exception rendering event header for event " & HttpUtility.HtmlEncode(EventName(ev)) & " (" & ev.evRef.ToString & ") : " & ex.Message)
            Else

                WriteMon("Error", "Exception rendering event header for event because it is potentially 'Nothing': " & ex.Message)
                stb.Append("<br>" & vbCrLf & "Exception rendering event header for event because it is potentially 'Nothing': " & ex.Message)

            End If


        End Try

        Return stb.ToString

    End Function


    ''' <summary>
    ''' Queues the selected (header) view of a group's event slider under
    ''' "EventsFor_&lt;id&gt;_sel". A GroupID below 1 queues nothing. The id goes to the content
    ''' builder as a string, along with the page's user.
    ''' </summary>
    Private Sub DIV_Refresh_Events_Slider_Selected(sGroup As String, GroupID As Integer)
        If GroupID < 1 Then
            Exit Sub
        End If
        divToUpdate.Add("EventsFor_" & GroupID.ToString & "_sel", Content_Tab_Selected_Group_Events(sGroup, GroupID.ToString, PageUserName))

    End Sub

    ''' <summary>
    ''' Reads the page user's ActionModeAdvanced setting. If WebUserInformation is Nothing, UIMode
    ''' keeps its default of False. If the lookup throws, it is set to False. The result picks the
    ''' content variant queued under "ActionsFor_&lt;ref&gt;_content".
    ''' </summary>
    Private Sub DIV_Refresh_Global_Actions_Slider(GroupRef As Integer)
        If GroupRef < 1 Then
            Exit Sub
        End If

        Dim UIMode As Boolean
        If WebUserInformation IsNot Nothing Then
            Try
                UIMode = WebUserInformation.Data(PageUserName).ActionModeAdvanced

            Catch ex As Exception
                UIMode = False

            End Try
        End If

        divToUpdate.Add("ActionsFor_" & GroupRef.ToString & "_content", Content_Global_Actions(GroupRef, UIMode))

    End Sub
    ''' <summary>
    ''' Queues the group's conditions content under "ConditionsFor_&lt;ref&gt;_content". A reference
    ''' below 1 queues nothing.
    ''' </summary>
    Private Sub DIV_Refresh_Global_Conditions_Slider(GroupRef As Integer)
        If GroupRef < 1 Then
            Exit Sub
        End If


        divToUpdate.Add("ConditionsFor_" & GroupRef.ToString & "_content", Content_Global_Conditions(GroupRef))

    End Sub

    ''' <summary>
    ''' The selected view of the conditions slider is only the fixed label "Group Conditions:". No
    ''' group data is read.
    ''' </summary>
    Private Sub DIV_Refresh_Global_Conditions_Slider_Selected(GroupRef As Integer)
        If GroupRef < 1 Then
            Exit Sub
        End If

        divToUpdate.Add("ConditionsFor_" & GroupRef.ToString & "_sel", "Group Conditions:")

    End Sub

    ''' <summary>
    ''' Refreshes a group's full event list. The UI mode comes from PageUserName, while the User
    ''' argument goes only to the content builder.
    ''' </summary>
    Private Sub DIV_Refresh_Group_Events_Slider(GroupRef As Integer, User As String)
        If GroupRef < 1 Then
            Exit Sub
        End If

        Dim EvGroup As Scheduler.Classes.EventGroup

        Dim UIMode As Boolean
        If WebUserInformation IsNot Nothing Then
            Try
                UIMode = WebUserInformation.Data(PageUserName).ActionModeAdvanced

            Catch ex As Exception
                UIMode = False

            End Try
        End If

        EvGroup = Nothing
        Try
            ' A failed lookup is treated the same as a missing group.
            EvGroup = EventManager.GetEvGroup(GroupRef)
        Catch ex As Exception
            EvGroup = Nothing
        End Try

        ' With no group, no content is queued. Instead the page gets commands to close and then
        ' reopen the "EventsFor_<ref>" sliding tab, in that order.
        If EvGroup Is Nothing Then
            pageCommands.Add("slidingtabclose", ("EventsFor_" & GroupRef.ToString))
            pageCommands.Add("slidingtabopen", ("EventsFor_" & GroupRef.ToString))
            Exit Sub
        End If

        divToUpdate.Add("EventsFor_" & GroupRef.ToString & "_content", Content_Group_All_Events(GroupRef, UIMode, User))

    End Sub

    ''' <summary>
    ''' Queues an editable group name box under "EventTabGroup_&lt;ref&gt;_sel". The box has id
    ''' "GroupName_" plus the reference, size 60, and is followed by one non-breaking space. A
    ''' Nothing name is skipped. An empty name is still rendered here, unlike the unselected view.
    ''' </summary>
    Private Sub DIV_Refresh_Group_Name_Selected(GroupRef As Integer, GroupName As String)
        If GroupRef < 1 Then
            Exit Sub
        End If
        If GroupName Is Nothing Then
            Exit Sub
        End If

        Dim text As String = ""

        text &= New clsJQuery.jqTextBox("GroupName_" & GroupRef.ToString, "text", GroupName, "Events", 60, True).Build

        text &= Web_UI_Util.AddNBSP(1)


        divToUpdate.Add("EventTabGroup_" & GroupRef.ToString & "_sel", text)

    End Sub

    ''' <summary>
    ''' Queues the plain group name for the unselected tab under "EventTabGroup_&lt;ref&gt;_unsel".
    ''' It is trimmed and HTML-encoded. Nothing, empty or whitespace-only names queue nothing, so
    ''' the tab keeps whatever label it had.
    ''' </summary>
    Private Sub DIV_Refresh_Group_Name_Unselected(GroupRef As Integer, GroupName As String)
        If GroupRef < 1 Then
            Exit Sub
        End If
        If GroupName Is Nothing Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(GroupName.Trim) Then
            Exit Sub
        End If

        divToUpdate.Add("EventTabGroup_" & GroupRef.ToString & "_unsel", HttpUtility.HtmlEncode(GroupName.Trim))

    End Sub


    ''' <summary>
    ''' Replaces the whole event container "EntireEvent_&lt;ref&gt;" with the content from
    ''' Content_SingleEvent called with False.
    ''' </summary>
    Private Sub DIV_Refresh_SingleEvent(ByRef ev As EventClass)
        If ev Is Nothing Then
            Exit Sub
        End If

        divToUpdate.Add("EntireEvent_" & ev.evRef.ToString, Content_SingleEvent(ev, False))

        ' The flag is set only after the content is queued. It is on the caller's EventClass
        ' object, so later renders see the event as expanded.
        ev.UIExpanded = True

    End Sub

    ''' <summary>
    ''' Queues the expanded header from Content_Tab_Selected_SingleEvent under
    ''' "EventTab_&lt;ref&gt;_sel". A Nothing event queues nothing.
    ''' </summary>
    Private Sub DIV_Refresh_SingleEvent_Slider_Selected(ByRef ev As EventClass)
        If ev Is Nothing Then
            Exit Sub
        End If

        divToUpdate.Add("EventTab_" & ev.evRef.ToString & "_sel", Content_Tab_Selected_SingleEvent(ev))


    End Sub

#End Region




End Class
End Namespace
