' Builds three HTML fragments for the setup page: a table for managing web users, a table of log
' color keywords, and a list of connected speaker clients. Each function appends markup to a
' StringBuilder with the page builder helpers and the jQuery control wrappers, and returns the
' finished string. Control ids carry a row index or a keyword, so every posted value can be tied
' to one entry. The functions read shared state: UserList, gLogSystem.KeyPairs, gLogColorMessage,
' gUserListScriptAccess and the remote speech host list. Building the users tab clears the pending
' new-user fields, and building the log colors table clears gLogColorMessage after showing it.
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
Partial Class WebUISetup
    Inherits clsPageBuilder

#Region "Private"


#End Region

#Region "Web UI module users and cameras"

    ''' <summary>
    ''' Emits a four-column table. It has a header row, one row per UserList entry if any exist, a
    ''' row for adding a user, and a full-width script-access checkbox. Rows are numbered by rowIdx
    ''' in enumeration order, so USERNAME_0, USERPASS_0 and USERRIGHTS_0 all belong to the first
    ''' entry enumerated. The password box always shows "****" rather than the stored password.
    ''' </summary>
    Private Function BuildWebUsersTab() As String
        Dim sb As New Text.StringBuilder
        Dim i As Integer
        Dim csr As Integer
        Dim un As Scheduler.Users
        Dim de As DictionaryEntry
        Dim nextvar As String = ""

        ' Clears the pending new-user name, password and rights each time the tab is rebuilt, so
        ' values from an earlier form do not carry over.
        new_user = ""
        new_pass = ""
        user_rights_new = ""
        sb.Append(HTML_StartTable(0, 1))
        sb.Append(HTML_StartRow())
        sb.Append(HTML_StartCell("tableheader", 4, HTML_Align.center))
        sb.Append("Web/HSTouch User Settings")
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        ' A single drop list object is reused for every user row and for the new-user row. Its id,
        ' name, enabled flag and selected index are reassigned before each Build. The item order
        ' here is the index scheme used below: 0 to 3 are the base rights, and adding 4 gives the
        ' "+ Local" variant.
        Dim dlr As New clsJQuery.jqDropList("dlrights", PAGE_NAME, False)
        dlr.AddItem("Guest", "Guest", False)
        dlr.AddItem("Normal", "Normal", False)
        dlr.AddItem("Admin", "Admin", False)
        dlr.AddItem("No Access", "No Access", False)
        dlr.AddItem("Guest + Local", "Guest + Local", False)
        dlr.AddItem("Normal + Local", "Normal + Local", False)
        dlr.AddItem("Admin + Local", "Admin + Local", False)

        ' When UserList is empty, the column headers and user rows are skipped entirely; only the
        ' new-user row and the checkbox are emitted.
        If UserList.Count > 0 Then


            sb.Append(HTML_StartRow())
            sb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.center, , , "width:150px"))
            sb.Append("User Name")
            sb.Append("</td>")
            sb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.center, , , "width:150px"))
            sb.Append("Password")
            sb.Append("</td>")
            sb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.center, , , "width:150px"))
            sb.Append("User Rights")
            sb.Append("</td>")
            sb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.center))
            sb.Append("Change User")
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)


            csr = 2
            Dim admins As Integer = 0
            Dim localusrs As Integer = 0
            Dim rowIdx As Integer = 0

            ' A first pass counts admin and local users, so the second pass can tell whether a
            ' given user is the only one with that right. For example, if three users exist and
            ' only one has the admin bit, admins is 1 and that user is protected.
            For Each de In UserList
                un = de.Value
                If (un.Rights And USER_ADMIN) <> 0 Then admins += 1
                If (un.Rights And USER_LOCAL) <> 0 Then localusrs += 1
            Next

            For Each de In UserList
                un = de.Value

                nextvar = "tablecell"
                sb.Append(HTML_StartRow())
                sb.Append(HTML_StartCell(nextvar, 1, HTML_Align.left))
                Dim usr As New clsJQuery.jqTextBox("USERNAME_" & rowIdx.ToString, "text", un.username, PAGE_NAME, 14, False)
                sb.Append(usr.Build)
                sb.Append("</td>")
                sb.Append(HTML_StartCell(nextvar, 1, HTML_Align.left))
                Dim pwd As New clsJQuery.jqTextBox("USERPASS_" & rowIdx.ToString, "password", "****", PAGE_NAME, 14, False)
                sb.Append(pwd.Build)
                sb.Append("</td>")


                'build rights control here
                'we need to convert the user bit flags to drop-down values
                '  1 = guest
                '  2 = admin
                '  8 = normal
                'none of these = no access
                '  4 = +local
                i = 3 'no access
                ' Role bits are tested in the order guest, normal, admin, so if several are set
                ' the first match wins. For example, Rights holding both the admin and local bits
                ' gives i = 2 and then 6, which selects "Admin + Local". With no role bit set, i
                ' stays 3, or becomes 7 with the local bit.
                If (un.Rights And USER_GUEST) > 0 Then
                    i = 0 'guest
                Else
                    If (un.Rights And USER_NORMAL) > 0 Then
                        i = 1 'normal
                    Else
                        If (un.Rights And USER_ADMIN) > 0 Then
                            i = 2 'admin
                        End If
                    End If
                End If
                If (un.Rights And USER_LOCAL) > 0 Then
                    i = i + 4 '+ local
                End If

                sb.Append(HTML_StartCell(nextvar, 1, HTML_Align.left))
                ' The enabled flag must be reset on every row because the drop list is shared;
                ' otherwise a disabled state from a protected user would leak into later rows.
                dlr.enabled = True
                If ((admins = 1) And ((un.Rights And USER_ADMIN) <> 0)) Then
                    'prevent disabling the last admin
                    dlr.enabled = False
                ElseIf ((localusrs = 1) And ((un.Rights And USER_LOCAL) <> 0)) Then
                    'prevent removing the only local user
                End If
                dlr.selectedItemIndex = i
                dlr.id = "USERRIGHTS_" & rowIdx.ToString
                dlr.name = "USERRIGHTS_" & rowIdx.ToString
                sb.Append(dlr.Build)
                sb.Append("</td>")
                sb.Append(HTML_StartCell(nextvar, 1, HTML_Align.left, True))
                ' This uses the same tests as the drop list above. When a user is both the sole
                ' admin and the sole local user, the admin message is shown, because that branch
                ' is checked first. Only users matching neither test get a Delete button, with id
                ' USERDELETE_ plus the row index.
                If ((admins = 1) And ((un.Rights And USER_ADMIN) <> 0)) Then
                    sb.Append("Deleting the last<br>Admin user is not allowed")
                ElseIf ((localusrs = 1) And ((un.Rights And USER_LOCAL) <> 0)) Then
                    sb.Append("Deleting the only<br>Local user is not allowed")
                Else     ' user is ok to delete
                    Dim dlbtn As New clsJQuery.jqButton("USERDELETE_" & rowIdx.ToString, "Delete", PAGE_NAME, False)
                    sb.Append(dlbtn.Build)
                End If


                ' The three page-access checkboxes are emitted only for users with the normal bit,
                ' in the same cell as the delete button or message. Each box is pre-checked when
                ' its matching page_access flag is set.
                If (un.Rights And USER_NORMAL) = USER_NORMAL Then
                    Dim pa As Boolean
                    If (un.page_access And Users.ePage_Access.VIEW_EVENTS) <> 0 Then
                        pa = True
                    Else
                        pa = False
                    End If
                    Dim chk As New clsJQuery.jqCheckBox("USEREVENTS_" & rowIdx.ToString, "Event Access", PAGE_NAME, True, True)
                    chk.checked = pa
                    sb.Append(chk.Build)

                    If (un.page_access And Users.ePage_Access.VIEW_COUNTERSTIMERS) <> 0 Then
                        pa = True
                    Else
                        pa = False
                    End If
                    Dim chkct As New clsJQuery.jqCheckBox("USERCOUNTERSTIMERS_" & rowIdx.ToString, "Counters Timers Access", PAGE_NAME, True, True)
                    chkct.checked = pa
                    sb.Append(chkct.Build)

                    If (un.page_access And Users.ePage_Access.VIEW_LOG) <> 0 Then
                        pa = True
                    Else
                        pa = False
                    End If
                    Dim chklog As New clsJQuery.jqCheckBox("USERLOG_" & rowIdx.ToString, "Log Access", PAGE_NAME, True, True)
                    chklog.checked = pa
                    sb.Append(chklog.Build)

                End If

                sb.Append("</td>")
                sb.Append("</tr>" & vbCrLf)
                csr += 1
                rowIdx += 1
            Next
        End If
        ' The new-user row is emitted whether or not any users exist.
        nextvar = "tablecell"
        sb.Append(HTML_StartRow())
        sb.Append(HTML_StartCell(nextvar, 1, HTML_Align.left))
        Dim usrn As New clsJQuery.jqTextBox("NEWUSER", "text", "(New User)", PAGE_NAME, 14, False)
        sb.Append(usrn.Build)
        sb.Append("</td>")
        sb.Append(HTML_StartCell(nextvar, 1, HTML_Align.left))
        Dim pwd2 As New clsJQuery.jqTextBox("NEWPASS", "password", "", PAGE_NAME, 14, False)
        sb.Append(pwd2.Build)
        sb.Append("</td>")

        i = 0

        sb.Append(HTML_StartCell(nextvar, 1, HTML_Align.left))
        ' The shared drop list is renamed to USERRIGHTSNEW, re-enabled, and reset to index 0
        ' (Guest). Without these steps it would keep the id, disabled state and selection of the
        ' last user row.
        dlr.id = "USERRIGHTSNEW"
        dlr.name = "USERRIGHTSNEW"
        dlr.enabled = True
        dlr.selectedItemIndex = 0
        sb.Append(dlr.Build)
        sb.Append("</td>")
        sb.Append(HTML_StartCell(nextvar, 1, HTML_Align.left))
        Dim addnewbtn As New clsJQuery.jqButton("ADDNEWUSER", "Add User", PAGE_NAME, False)
        sb.Append(addnewbtn.Build)
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        csr += 1
        sb.Append(HTML_StartRow())
        sb.Append(HTML_StartCell("tablecell", 4, HTML_Align.left))
        ' The checkbox starts checked only when gUserListScriptAccess is True; otherwise it keeps
        ' the default the wrapper gives it.
        Dim usrScriptAccess As New clsJQuery.jqCheckBox("ScriptAccess", "Allow Scripts and Plug-Ins Access to the User List", PAGE_NAME, True, True)
        If gUserListScriptAccess = True Then
            usrScriptAccess.checked = True
        End If
        sb.Append(usrScriptAccess.Build)
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        sb.Append("</table>" & vbCrLf)

        Return sb.ToString
    End Function

#End Region

    ''' <summary>
    ''' Emits a five-column table. It shows an optional one-time message, one row per keyword in
    ''' gLogSystem.KeyPairs, and then a form row for adding a new keyword.
    ''' </summary>
    Private Function BuildLogColorsTable() As String
        Dim sb As New Text.StringBuilder
        Dim idx As Integer
        Dim KeyPair As clsLogging.ColorPair
        Dim KeyWord As String
        Dim newbutton As clsJQuery.jqButton
        Dim FilterTextBox As clsJQuery.jqTextBox
        Dim clrstyle As clsJQuery.jqTextBox
        Dim colorpick As clsJQuery.jqColorPicker
        Dim nextvar As String = ""

        sb.Append(HTML_StartTable(0, 0))
        sb.Append(HTML_StartRow())
        sb.Append(HTML_StartCell("tableheader", 5))
        sb.Append("Log Colors")
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)

        ' The message is shown in red at most once, because it is cleared right after being
        ' appended; a later rebuild shows nothing unless it is set again.
        If Not String.IsNullOrEmpty(gLogColorMessage) Then
            sb.Append(HTML_StartRow() & vbCrLf)
            sb.Append(HTML_StartCell("", 8) & vbCrLf)
            sb.Append(HTML_StartFont("#FF0000") & vbCrLf)
            sb.Append(gLogColorMessage & vbCrLf)
            sb.Append("</font>" & vbCrLf)
            gLogColorMessage = ""
            sb.Append("</td>" & vbCrLf)
            sb.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        sb.Append(HTML_StartRow() & vbCrLf)
        sb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.left, , , LEFT_CELL_WIDTH) & vbCrLf)
        sb.Append("Keyword" & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        sb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.left) & vbCrLf)
        sb.Append("Style Name" & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        sb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.left) & vbCrLf)
        sb.Append("Color" & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        sb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.left) & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        sb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.left) & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        sb.Append("</tr>" & vbCrLf & vbCrLf)

        ' This creates an empty SortedList on the shared log system when none exists, so the loop
        ' below runs zero times instead of failing on Nothing.
        If gLogSystem.KeyPairs Is Nothing Then gLogSystem.KeyPairs = New SortedList

        ' A SortedList is indexed in key order, so rows appear sorted by keyword. GetByIndex and
        ' GetKey use the same idx, which keeps each value paired with its own key.
        For idx = 0 To gLogSystem.KeyPairs.Count - 1
            KeyPair = gLogSystem.KeyPairs.GetByIndex(idx)
            ' Entries with a Nothing value or an empty key produce no row. The GoTo jumps to the
            ' label just before Next, which has the same effect as Continue For.
            If KeyPair Is Nothing Then Continue For
            KeyWord = gLogSystem.KeyPairs.GetKey(idx).ToString

            If String.IsNullOrEmpty(KeyWord) Then GoTo NextLogColorPair

            sb.Append(HTML_StartRow() & vbCrLf)
            sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.left, , , LEFT_CELL_WIDTH) & vbCrLf)
            ' Control ids embed the keyword rather than a position, so each row's Filter_,
            ' ColorStyle_, ColorPicker_ and del_logcolor_ controls share the same suffix.
            FilterTextBox = New clsJQuery.jqTextBox("Filter_" & KeyWord, "text", KeyPair.Filter, PageName, 20, False)
            sb.Append(FilterTextBox.Build)
            sb.Append("</td>" & vbCrLf)

            sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.left) & vbCrLf)
            clrstyle = New clsJQuery.jqTextBox("ColorStyle_" & KeyWord, "text", KeyPair.ColorStyle, PageName, 20, False)
            sb.Append(clrstyle.Build)
            sb.Append("</td>" & vbCrLf)

            sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.left) & vbCrLf)
            colorpick = New clsJQuery.jqColorPicker("ColorPicker_" & KeyWord, PageName, 10, KeyPair.ColorStyle)
            sb.Append(colorpick.Build)
            sb.Append("</td>" & vbCrLf)

            ' The sample cell shows how the style renders. An empty style gives plain text. A
            ' value starting with "#" is used as a font color, so "#FF0000" gives a red sample.
            ' Any other value is passed as the cell's class, the same argument that otherwise
            ' carries "tablecell".
            If String.IsNullOrEmpty(KeyPair.ColorStyle) Then
                sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.center) & vbCrLf)
                sb.Append("Sample" & vbCrLf)
                sb.Append("</td>" & vbCrLf)
            ElseIf KeyPair.ColorStyle.StartsWith("#") Then
                sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.center) & vbCrLf)
                sb.Append(HTML_StartFont(KeyPair.ColorStyle) & vbCrLf)
                sb.Append("Sample" & vbCrLf)
                sb.Append("</font>" & vbCrLf)
                sb.Append("</td>" & vbCrLf)
            Else
                sb.Append(HTML_StartCell(KeyPair.ColorStyle, 1, HTML_Align.center) & vbCrLf)
                sb.Append("Sample" & vbCrLf)
                sb.Append("</td>" & vbCrLf)
            End If

            sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.center) & vbCrLf)
            newbutton = New clsJQuery.jqButton("del_logcolor_" & KeyWord, "Delete", PAGE_NAME, False)
            ' The Delete control is rendered with an image for both its normal and pressed states,
            ' plus a tooltip, instead of showing only its text label.
            newbutton.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
            newbutton.imagePathPressed = "/images/HomeSeer/ui/Delete.png"
            newbutton.toolTip = "Remove this keyword and color pair."
            sb.Append(newbutton.Build)
            sb.Append("</td>" & vbCrLf)

            sb.Append("</tr>" & vbCrLf & vbCrLf)

NextLogColorPair:
        Next

        ' Only the add row sits inside the addlogcolor form, which is opened here and closed
        ' before the table ends. Its inputs start empty.
        sb.Append(FormStart("addlogcolor", "addlogcolor", "post", ""))

        sb.Append(HTML_StartRow() & vbCrLf)
        sb.Append(HTML_StartCell("", 8, HTML_Align.left) & vbCrLf)
        sb.Append("<hr noshade>" & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        sb.Append("</tr>" & vbCrLf & vbCrLf)

        Dim txtFilter As clsJQuery.jqTextBox
        Dim txtColorStyle As clsJQuery.jqTextBox
        Dim btnAddLogColor As clsJQuery.jqButton

        sb.Append(HTML_StartRow() & vbCrLf)
        sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.left) & vbCrLf)
        txtFilter = New clsJQuery.jqTextBox("newfilter", "text", "", PageName, 20, False)
        txtFilter.editable = True
        txtFilter.toolTip = "Enter the text that will be set to a specific color."
        sb.Append(txtFilter.Build)
        sb.Append("</td>" & vbCrLf)
        sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.left) & vbCrLf)
        txtColorStyle = New clsJQuery.jqTextBox("newcolorstyle", "text", "", PageName, 20, False)
        txtColorStyle.editable = True
        txtColorStyle.toolTip = "Leave blank if seleting a color, or set a style that is referenced in the Custom.css stylesheet."
        sb.Append(txtColorStyle.Build)
        sb.Append("</td>" & vbCrLf)
        sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.left) & vbCrLf)
        Dim newcolorpicker As New clsJQuery.jqColorPicker("newcolorpicker", PageName, 10, "")
        sb.Append(newcolorpicker.Build)
        sb.Append("</td>" & vbCrLf)
        sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.center) & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.center) & vbCrLf)
        ' Unlike the other buttons in this file, the Add button is constructed with True as its
        ' last argument. It also uses the save image for both states.
        btnAddLogColor = New clsJQuery.jqButton("addnewlogcolor", "Add", PAGE_NAME, True)
        btnAddLogColor.imagePathNormal = "/images/HomeSeer/ui/Save.png"
        btnAddLogColor.imagePathPressed = "/images/HomeSeer/ui/Save.png"
        btnAddLogColor.toolTip = "Add this keyword and color pair."
        sb.Append(btnAddLogColor.Build)
        sb.Append("</td>" & vbCrLf)
        sb.Append("</tr>" & vbCrLf & vbCrLf)

        sb.Append(clsPageBuilder.FormEnd())

        sb.Append("</table>" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Emits a two-column table listing each valid remote speaker host as "Speaker" followed by its
    ''' host and instance. When the count reports zero hosts, a single "No clients connected" row is
    ''' shown instead.
    ''' </summary>
    Private Function BuildConnectedSpeakerClientsTable() As String
        Dim sb As New Text.StringBuilder

        sb.Append(HTML_StartTable(0, 0))
        sb.Append(HTML_StartRow())
        sb.Append(HTML_StartCell("tableheader", 2))
        sb.Append("Connected Speaker Clients")
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)

        If gSpeech.REMSpeech.RemoteHostsListCount() = 0 Then
            sb.Append(HTML_StartRow())
            sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.left, True))
            sb.Append("No clients connected")
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)
        Else
            Dim RemoteHost As New HomeSeerAPI.RemoteHost
            Dim i As Integer

            ' The loop walks the shared RemoteHostsList from index 0 to its upper bound and skips
            ' entries whose valid flag is false. If the count is nonzero but every entry is
            ' invalid, only the header row appears.
            For i = 0 To UBound(clsREMSpeech.RemoteHostsList)
                RemoteHost = clsREMSpeech.RemoteHostsList(i)
                If RemoteHost.valid Then
                    sb.Append(HTML_StartRow())
                    sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.left, True))
                    sb.Append("Speaker")
                    sb.Append("</td>")
                    sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.left, True))
                    ' The host name and instance are joined with a colon, so host "den" with
                    ' instance "2" is shown as "den:2".
                    sb.Append(RemoteHost.hostname & ":" & RemoteHost.instance)
                    sb.Append("</td>")
                    sb.Append("</tr>" & vbCrLf)
                End If
            Next
        End If

        sb.Append("</table>" & vbCrLf)

        Return sb.ToString
    End Function

End Class
End Namespace
