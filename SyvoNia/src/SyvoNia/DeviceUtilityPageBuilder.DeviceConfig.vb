' Builds the HTML for one device's edit form as a single string: a table of rows for name, image,
' categories, voice command, locations, code, address, option checkboxes, user access, notes and
' linked device, followed by action buttons. Every row is appended in display order to one
' StringBuilder. The clsJQuery controls are filled from the device's current values, so the form
' opens pre-filled. The hidden ref and action fields tell the post-back which device and operation
' the submit refers to. AddCheckBoxRow builds the repeated label-plus-checkbox row used by the
' options section.
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
    Inherits clsPageBuilder

#Region "Device Editing"
    ''' <summary>
    ''' Returns the complete form markup for dv. newdev only decides whether the closing button is
    ''' "Cancel Add" or "Delete", and user is passed on to the location drop-list helpers. Some
    ''' fields are rendered read-only or disabled, as each section below notes.
    ''' </summary>
    Private Function DeviceConfig(ByVal dv As Classes.DeviceClass, ByVal newdev As Boolean, ByVal user As String) As String
        Dim w As New System.Text.StringBuilder      'w - send to web browser
        Dim i As Integer
        Dim bEdit As Boolean = False
        Dim sHC As String = ""                      'HC - HouseCode
        Dim iUnitCode As Integer
        Dim events_overlay As clsJQuery.jqOverlay
        Dim bCodesChecked As Boolean(,)
        Dim bNoCodes As Boolean
        Dim hc_drop As clsJQuery.jqDropList
        Dim uc_drop As clsJQuery.jqDropList
        Dim bhc_selected As Boolean

        ' The form posts back with the ref and action hidden fields, so the handler receives the
        ' device's HSRef along with every control.
        w.Append(clsPageBuilder.FormStart("mod_device", "ModDevice", "Post"))
        w.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
        w.Append("<input name='action' value='edit_device' type='hidden'>")
        w.Append(Web_UI_Util.HTML_StartTable())

        'Device name
        w.Append(Web_UI_Util.HTML_StartRow())
        w.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        w.Append("Device Name:")
        w.Append("</td>")
        w.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        Dim devname As New clsJQuery.jqTextBox("devname", "text", dv.HSName, PAGE_NAME, 32, True)
        devname.dialogCaption = "Enter device Name"
        ' editable = False keeps the box from being typed into in place; the dialogCaption set
        ' above is the prompt text attached to it.
        devname.editable = False
        w.Append(devname.Build)
        w.Append("</td>")

        'Device Image
        w.Append(Web_UI_Util.HTML_StartCell("tablecelldevice", 1, HTML_Align.NotSet, False, 0, "width:600px; text-align:center;", HTML_VertAlign.NotSet, 19))

        Dim imgfile As String = ""
        Dim imgfile1 As String = ""
        ' GetDeviceImagePaths fills imgfile and imgfile1 through their ByRef arguments; only
        ' imgfile is used below.
        Call GetDeviceImagePaths(dv, imgfile, imgfile1, False, False)

        ' The image is emitted only when the file exists on disk, so a device with no image gets
        ' an empty cell.
        If (IO.File.Exists(imgfile)) Then
            ' Removing the local html folder prefix turns the disk path into a site-relative URL.
            w.Append("<img src='" & imgfile.Replace(FixPath(gExePath & "\html"), "") & "' alt='' style='max-width:300px;max-height:300px'></img>" & vbCrLf)
            If (dv.HSImageLarge.ToLower.Contains("store.vendor.example") Or dv.HSImage.ToLower.Contains("store.vendor.example")) Then
                w.Append("<br><a href='http://store.vendor.example' target='_blank'>Get more of these...</a>")
            End If
        End If

        w.Append("</td>")
        w.Append("</tr>" & vbCrLf)

        'Category(ies)
        w.Append(Web_UI_Util.HTML_StartRow())
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right))
        w.Append("Category:")
        w.Append("</td>")
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right))
        Dim catList As New clsJQuery.jqMultiSelect("categoryselect", PAGE_NAME, True)
        catList.label = "Manage Categories"
        catList.width = 150

        Dim data As String
        Dim mycat As String
        Dim categories As String() = gCategories.GetAllCategories
        Dim devCategories As String() = gCategories.GetCategoriesForDevice(dv.HSRef)
        Dim selected As Boolean
        ' A device with no categories gets a one-element array holding Nothing, so Contains below
        ' finds no match and every category is listed unselected.
        If (devCategories Is Nothing) Then
            ReDim devCategories(0)
        End If
        mycat = ""
        If (categories IsNot Nothing) And (devCategories IsNot Nothing) Then
            For Each data In categories
                If (data Is Nothing) Then
                    'do nothing
                ElseIf data IsNot Nothing Then
                    selected = False
                    ' Matching categories are marked selected in the multi-select and also
                    ' collected into mycat. For example, if the device has "Kitchen" and "Lights",
                    ' mycat becomes "Kitchen<br>Lights", which is printed under the control as a
                    ' read-only summary.
                    If (devCategories.Contains(data)) Then
                        selected = True
                        If mycat <> "" Then
                            mycat &= "<br>" & data
                        Else
                            mycat = data
                        End If
                    End If
                    catList.AddItem(data, data, selected)
                End If
            Next
        End If
        w.Append(catList.Build)
        Dim b As New clsJQuery.jqButton("but_new_category", "New", PAGE_NAME, True)
        w.Append(b.Build)
        w.Append("<br>" & vbCrLf)
        w.Append(mycat)
        w.Append("</td>")

        'Voice command
        w.Append(Web_UI_Util.HTML_StartRow())
        w.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        w.Append("Voice Command:")
        w.Append("</td>")
        w.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        Dim voice_command_text As New clsJQuery.jqTextBox("voice_command_text", "text", dv.HSVoiceCommand, PAGE_NAME, 32, True)
        voice_command_text.dialogCaption = "Voice command overrides device name for Alexa, Google Home, and other voice recognition input"
        voice_command_text.editable = False
        w.Append(voice_command_text.Build)
        w.Append("</td>")
        w.Append("</tr>" & vbCrLf)


        ' Both location rows are built into separate buffers so they can be appended in either
        ' order. When bUseLocation2 is False, Location2RowString stays empty and appending it adds
        ' nothing.
        Dim Location2RowString As New System.Text.StringBuilder
        Dim LocationRowString As New System.Text.StringBuilder
        'Location2 (Area)
        If bUseLocation2 Then
            Location2RowString.Append(Web_UI_Util.HTML_StartRow())
            Location2RowString.Append(Web_UI_Util.HTML_StartCell("tablecell", , , True))
            Location2RowString.Append(gLocLabel2 & ":")
            Location2RowString.Append("</td>")
            Location2RowString.Append(Web_UI_Util.HTML_StartCell("tablecell"))
            Location2RowString.Append("<span id='location2droplist'>" & vbCrLf)
            ' The drop list is wrapped in a span with a fixed id, presumably so its contents can
            ' be refreshed in place, for example after the adjacent "New" button adds a location.
            Location2RowString.Append(location2DropListDiv(dv, user))
            Location2RowString.Append("</span>" & vbCrLf)
            Dim new_location2_button As New clsJQuery.jqButton("but_new_location2", "New " & gLocLabel2, PAGE_NAME, True)
            Location2RowString.Append(new_location2_button.Build)
            Location2RowString.Append("</td>")
            Location2RowString.Append("</tr>" & vbCrLf)
        End If

        'Location (Zone or "Location 1)
        LocationRowString.Append(Web_UI_Util.HTML_StartRow())
        LocationRowString.Append(Web_UI_Util.HTML_StartCell("tablecell", , , True))
        LocationRowString.Append(gLocLabel & ":")
        LocationRowString.Append("</td>")
        LocationRowString.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        LocationRowString.Append("<span id='locationdroplist'>" & vbCrLf)
        LocationRowString.Append(locationDropListDiv(dv, user))
        LocationRowString.Append("</span>" & vbCrLf)
        Dim new_location_button As New clsJQuery.jqButton("but_new_location", "New " & gLocLabel, PAGE_NAME, True)
        LocationRowString.Append(new_location_button.Build)
        LocationRowString.Append("</td>")
        LocationRowString.Append("</tr>" & vbCrLf)


        ' bLocationFirst picks which of the two location rows appears first; each row's content is
        ' the same either way.
        If bLocationFirst Then
            w.Append(LocationRowString.ToString)
            w.Append(Location2RowString.ToString)
        Else
            w.Append(Location2RowString.ToString)
            w.Append(LocationRowString.ToString)
        End If

        events_overlay = New clsJQuery.jqOverlay("codeoverlay", PAGE_NAME, False, "events_overlay")
        events_overlay.toolTip = "This will display the codes available in the system."
        events_overlay.label = "Display Available Codes"
        events_overlay.overlayHTML = "<div><br>" & vbCrLf & "<br>" & vbCrLf & Web_UI_Util.AddNBSP(10) & "This is Overlay HTML" & DivEnd()
        bCodesChecked = CodesAvailable()
        ' The overlay shows the codes already in use. Its HTML comes from CodesAvailable, and
        ' bCodesChecked keeps that result.
        events_overlay.overlayHTML = CodesAvailableFormat(bCodesChecked)
        bNoCodes = False


        ' HSCode is split into a one-letter house code and a numeric unit code. A null or blank
        ' code leaves both unset, so only the blank entries end up selected. Any unexpected
        ' exception in this block is swallowed, and whatever was parsed before it is kept.
        Try
            If (dv.HSCode Is Nothing) Then dv.HSCode = ""

            If (String.IsNullOrEmpty(dv.HSCode.Trim)) Then
                bNoCodes = True
            End If

            If bNoCodes Then
                sHC = ""
                iUnitCode = 0
            Else
                ' For a code of "A12", sHC becomes "A" and the unit code becomes 12. The house
                ' code is uppercased so it can be compared with Chr(i) below.
                sHC = dv.HSCode.Substring(0, 1).ToUpper()
                Try
                    iUnitCode = Convert.ToInt32(dv.HSCode.Substring(1))
                Catch ex As Exception
                    Try
                        ' When strict parsing fails, Val reads the leading digits. For example,
                        ' "A12x" yields 12, and a tail with no leading digits gives 0.
                        iUnitCode = Convert.ToInt32(Val(dv.HSCode.Substring(1)))      '2.0.5.0
                    Catch ex2 As Exception
                        iUnitCode = 0
                    End Try
                End Try
            End If
        Catch ex As Exception
        End Try

        'Codez!
        w.Append(Web_UI_Util.HTML_StartRow())
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right, True))
        w.Append("Code:")
        w.Append("</td>")

        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right, True))

        'house code
        hc_drop = New clsJQuery.jqDropList("hc_drop", PAGE_NAME, True)

        ' The blank first entry is always passed as selected. The letter matching sHC is passed as
        ' selected too.
        hc_drop.AddItem(" ", " ", True)
        bhc_selected = False

        For i = Asc("A") To Asc("Z")

            bEdit = False
            ' The match is tested against the uppercase letter even when the item added is
            ' lowercase. For example, a code starting with "R" (82, past the cutoff of 81, which
            ' is "Q") selects the "r" entry, which is Chr(114).
            If sHC = Chr(i) Then bEdit = True
            If bEdit Then bhc_selected = True

            If (i < 81) Then
                ' for A to P
                hc_drop.AddItem(Chr(i), Chr(i), bEdit)
            Else
                ' for q to z, lower case
                hc_drop.AddItem(Chr(i + 32), Chr(i + 32), bEdit)
            End If
        Next

        w.Append(hc_drop.Build)


        'unit code
        uc_drop = New clsJQuery.jqDropList("uc_drop", PAGE_NAME, True)
        ' Unit codes run from 1 to 999, one past the loop index. A parsed unit code of 0 or above
        ' 999 leaves only the blank entry selected.
        uc_drop.AddItem(" ", " ", True)

        bEdit = False

        For i = 0 To 998
            ' A unit is marked selected only when a house-code letter was also matched, so a code
            ' whose first character isn't A–Z selects no unit. bEdit is reset after each item so
            ' at most one unit is flagged.
            If bhc_selected AndAlso (i + 1) = iUnitCode Then bEdit = True
            uc_drop.AddItem((i + 1).ToString(), (i + 1).ToString(), bEdit)
            bEdit = False
        Next

        w.Append(uc_drop.Build)

        w.Append(events_overlay.Build)

        w.Append("</td>")
        w.Append("</tr>" & vbCrLf)

        'Address code
        w.Append(Web_UI_Util.HTML_StartRow())
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right, True))
        w.Append("Address:")
        w.Append("</td>")
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right, True))
        'txtbox for address
        Dim addrtextbox As New clsJQuery.jqTextBox("dvaddress", "text", dv.HSmvarAddress, PAGE_NAME, 10, True)
        addrtextbox.dialogCaption = "Enter address"
        ' For devices DeviceIsIO reports as I/O, the address box is built disabled.
        If DeviceIsIO(dv) = True Then
            addrtextbox.enabled = False

        End If
        w.Append(addrtextbox.Build)

        If dv.HSCode Is Nothing Then dv.HSCode = ""
        ' A non-blank code is shown as plain text after the address box. For example, address "12"
        ' with code "A5" reads as the box followed by "-A5".
        If (Not String.IsNullOrEmpty(dv.HSCode.Trim)) Then w.Append("-" & dv.HSCode)

        w.Append("</td>")
        w.Append("</tr>" & vbCrLf)

        'Options
        'status only
        w.Append(AddCheckBoxRow(Global_Vars2.RM.GS("Status_only"), "dvmisc_statusonly", IIf(dv.Misc And &H10UI, True, False), IIf(DeviceIsIO(dv), False, True)))

        'dimmable
        w.Append(AddCheckBoxRow(Global_Vars2.RM.GS("Is_Dimmable"), "dvmisc_dimmable", dv.HSCan_Dim, IIf(DeviceIsIO(dv), False, True)))

        'is light
        w.Append(AddCheckBoxRow("Is Light:", "is_light", IIf(dv.Misc And &H2000UI, True, False), True, "Check if device is a lighting device for Alexa groups"))

        'hide from mobile views
        w.Append(AddCheckBoxRow("Hide device from mobile views:", "hide_device_mobile", IIf(dv.Misc And &H200000UI, True, False), True))

        'hide from views
        w.Append(AddCheckBoxRow("Hide device from views:", "hide_device", IIf(dv.Misc And &H20UI, True, False), True))

        'do not log
        w.Append(AddCheckBoxRow("Do not log commands from this device:", "no_logging", IIf(dv.Misc And &H8UI, True, False), True))

        'voice commands
        w.Append(AddCheckBoxRow("Voice command:", "voice_command", IIf(dv.Misc And &H200UI, True, False), True))

        ''speak code
        w.Append(AddCheckBoxRow("Confirm voice command:", "voice_confirm", IIf(dv.Misc And &H400UI, True, False), True))

        'power fail recovery
        w.Append(AddCheckBoxRow("Include in power fail recovery:", "include_pf", IIf(dv.Misc And &H80UI, True, False), True))


        'Use popup dialog
        w.Append(AddCheckBoxRow("Use pop-up dialog for control:", "use_popup", IIf(dv.MISC And &H100000UI, True, False), True))


        'Use last device change time even if value does not change
        w.Append(AddCheckBoxRow("Do not update device last change time" & "<br>" & "if device value does not change:", "no_lastchange_update", IIf(dv.MISC And &H1000UI, True, False), True, "If not checked, any SET to a device will reset the last change, even if the value does not change. If checked, the last change time on a device will only change if the device actually changes."))

        'User Access
        w.Append(Web_UI_Util.HTML_StartRow())
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right, True))
        w.Append("User Access:")
        w.Append("</td>")
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right))

        Dim userlist As New clsJQuery.jqMultiSelect("userselect", PAGE_NAME, True)
        userlist.label = "Select Users"

        Dim sSelUsers As String
        Dim bSelected As Boolean = False
        Dim sUserAccess As String = dv.HSUserAccess

        Dim ausr() As String     'array of users allowed

        ' The "Any" entry is pre-selected only when the access string is exactly "Any".
        If (sUserAccess = "Any") Then bSelected = True
        userlist.AddItem("Any", "Any", bSelected)
        For Each userEntry As DictionaryEntry In Scheduler.Global_Lists.UserList
            Dim hsu As Users = CType(userEntry.Value, Users)

            ' The access string is pipe-separated, and the user name is matched against each
            ' whole entry.
            If (sUserAccess.Split("|"c).Contains(hsu.username)) Then
                bSelected = True
            Else
                bSelected = False
            End If

            ' Only users without the USER_ADMIN bit are offered, so the list can't be used to add
            ' or remove admins.
            If ((hsu.Rights And USER_ADMIN) <> USER_ADMIN) Then
                userlist.AddItem(hsu.username, hsu.username, bSelected)
            End If
        Next

        sSelUsers = ""

        ' This builds the read-only summary shown above the list. Each pipe-separated entry
        ' becomes its own line, and "Any" is shown as "Any User".
        ausr = dv.HSUserAccess.Split("|"c)

        If ausr IsNot Nothing Then
            For Each sUser As String In ausr
                If sUser = "Any" Then sUser = "Any User"
                sSelUsers &= sUser & "<br>"
            Next
        End If

        ' For example, "Any" becomes "Any User" alone, while "bob|ann" becomes a list of "Admin
        ' Users", then bob, then ann.
        If sSelUsers.StartsWith("Any User") Then
            sSelUsers = "Users that have access:<br><br>Any User<br><br>"
        ElseIf sSelUsers = "" Then
            sSelUsers = "Users that have access:<br><br>Admin Users Only<br><br>"
        Else
            sSelUsers = "Users that have access:<br><br>Admin Users<br>" & sSelUsers & "<br>"
        End If

        w.Append(sSelUsers)
        w.Append(userlist.Build)
        w.Append("</td>")
        w.Append("</tr>" & vbCrLf)

        'Notes
        w.Append(Web_UI_Util.HTML_StartRow())
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right, True))
        w.Append("Notes:")
        w.Append("</td>")
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right))
        ' The notes content is wrapped in a span whose id contains the device ref, which makes it
        ' unique per device.
        w.Append(SpanStart("noteimage_" & dv.HSRef.ToString, ""))

        w.Append(BuildUserNoteSpan(dv))

        w.Append(SpanEnd)
        w.Append("</td>")
        w.Append("</tr>" & vbCrLf)


        w.Append(Web_UI_Util.HTML_StartRow())
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right, True))
        w.Append("Linked Device:")
        w.Append("</td>")
        w.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right))
        Dim link_list As New clsJQuery.jqDropList("linked_device", PageName, False)
        ' Each option's value has the form "editedRef|linkedRef", and "Not Linked" uses 0 as the
        ' linked ref. This lets the handler tell which device is being changed.
        link_list.AddItem("Not Linked", dv.HSRef & "|0", False)
        Try
            Dim dvEnum As Classes.clsDeviceEnumeration
            ' The buffer is sized from the full device list count, which is enough room for the
            ' devices the enumeration returns.
            Dim dv_pair(Scheduler.Global_Lists.DeviceListSync.Count) As Pair
            dvEnum = DV_Request(Classes.DeviceList_Request.Dev_Type_Subset_Request)
            Dim thisdv As Classes.DeviceClass
            Dim p As Pair
            Dim dv_index As Integer = 0
            While Not (dvEnum.Finished)
                thisdv = dvEnum.GetNext
                If (thisdv IsNot Nothing) Then
                    ' Only devices with at least one control pair are collected as link
                    ' candidates.
                    If Not (thisdv.VSPairs.CountControl <= 0) Then
                        p = New Pair
                        If bUseLocation2 Then
                            ' The name is used only as the sort key. Prefixing it with the
                            ' location(s) makes the list come out grouped by location and then by
                            ' name.
                            p.Name = thisdv.HSLocation2 & ":" &
                                thisdv.HSLocation & ":" &
                                thisdv.HSName
                        Else
                            p.Name = thisdv.HSLocation & ":" &
                               thisdv.HSName
                        End If

                        p.Value = thisdv.HSRef.ToString
                        dv_pair(dv_index) = p
                        dv_index += 1
                    End If
                End If
            End While
            ' Shrinks the buffer to the entries actually filled before sorting.
            ReDim Preserve dv_pair(dv_index)
            'Sort
            SortAscending(dv_pair)


            For i = 0 To dv_pair.Length - 1
                Dim bLinkSelected As Boolean = False
                p = dv_pair(i)
                If (p.Value = "") Then Continue For
                ' Each candidate is fetched again by ref so that missing devices and devices
                ' without controls are skipped here as well. Any exception stops the list, and
                ' whatever was added before it is still emitted.
                Dim d As Classes.DeviceClass = GetDeviceByRef(CInt(p.Value))
                If (p.Name = "") Then Continue For
                If d Is Nothing Then Continue For
                ' The entry whose ref equals dv.HSLinkedDevice is pre-selected. When none matches,
                ' the browser shows the first entry, "Not Linked".
                If d.HSRef = dv.HSLinkedDevice Then bLinkSelected = True

                If d.VSPairs Is Nothing Then Continue For
                If d.VSPairs.CountControl <= 0 Then Continue For
                link_list.AddItem(d.HSLocation2 & " " &
                    d.HSLocation & " " & d.HSName,
                                  dv.HSRef & "|" & CInt(d.HSRef), bLinkSelected)

            Next
        Catch ex As Exception
        End Try

        w.Append(link_list.Build)
        w.Append("</td>")
        w.Append("</tr>" & vbCrLf)

        w.Append("</table>" & vbCrLf)
        w.Append("<br>")

        ' A device that is still being added gets "Cancel Add" rather than "Delete", so the user
        ' can back out of a new device.
        If (newdev = True) Then
            'Cancel
            Dim cancel_button As New clsJQuery.jqButton("devcancel", "Cancel Add", PAGE_NAME, True)
            w.Append(cancel_button.Build)
        Else
            'Delete
            Dim delete_button As New clsJQuery.jqButton("devdelete", "Delete", PAGE_NAME, True)
            w.Append(delete_button.Build)
        End If

        Dim select_image As New clsJQuery.jqButton("deveditdeviceimagelarge", "Select Device Image", PAGE_NAME, True)
        w.Append(select_image.Build)

        'Done
        Dim b2 As New clsJQuery.jqButton("devdone", "Done", PAGE_NAME, True)
        w.Append(b2.Build)

        w.Append("</form>" & vbCrLf)
        Return w.ToString
    End Function

    ''' <summary>
    ''' Returns one table row: the label in the first cell and a checkbox with id name in the
    ''' second. Its initial state comes from value and whether it can be changed from enabled.
    ''' </summary>
    Private Function AddCheckBoxRow(ByVal label As String, ByVal name As String, ByVal value As Boolean, ByVal enabled As Boolean, Optional tooltip As String = "") As String

        Dim s As New System.Text.StringBuilder

        s.Append(Web_UI_Util.HTML_StartRow())
        s.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right, True))
        s.Append(label)
        s.Append("</td>")
        s.Append(Web_UI_Util.HTML_StartCell("tablecell", , HTML_Align.Right, True))
        Dim cb As New clsJQuery.jqCheckBox(name, "", PAGE_NAME, True, True)
        cb.checked = value
        cb.enabled = enabled

        ' A tooltip is set only when text is given, so rows called without one keep the control's
        ' default.
        If tooltip <> "" Then
            cb.toolTip = tooltip
        End If

        s.Append(cb.Build)

        s.Append("</td>")
        s.Append("</tr>" & vbCrLf)

        Return s.ToString()
    End Function

#End Region

End Class
End Namespace
