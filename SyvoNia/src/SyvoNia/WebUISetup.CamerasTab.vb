' Builds the HTML for the cameras setup tab and returns it as one string holding two tables. The
' first table lists auto-discovered cameras, with editable credentials read from hspi_HSTouch.ini.
' The second lists manually configured cameras, with snapshot, stream and pan/tilt URL fields. The
' discovered list is read while holding its SyncRoot lock. The manual list is reloaded before it
' is read. Each input or button id joins a field prefix with EncodeHex of the camera's MAC or
' name, so every posted control names both its field and its camera.
Imports Scheduler
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports System.Text

Namespace SyvoNia

Partial Friend Class WebUISetup
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Builds the markup in a single StringBuilder and reads shared state: the gFoscamDiscover flag
    ''' and the camera lists on HST_Server.
    ''' </summary>
    Private Function BuildCamerasTab() As String
        Dim stb As New StringBuilder
        ' The header cell spans six columns, matching the six cells of the discovered-camera rows:
        ' name, model, IP, username, password and delete.
        stb.Append(HTML_StartTable(0, 0, 100))
        stb.Append(HTML_StartRow())
        stb.Append(HTML_StartCell("tableheader", 6))
        stb.Append("Auto Camera Setup")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        ' With discovery off, only an empty row of five blank column cells follows the header, so
        ' no camera rows appear.
        If gFoscamDiscover = False Then
            stb.Append(HTML_StartRow())
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        Else
            ' Column headings; the last, unlabeled cell sits above the delete-button column.
            stb.Append(HTML_StartRow())
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("Camera Name")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("Model")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("IP Address")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("Username")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("Password")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn"))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            ' The lock is held for the whole loop so the list keeps its contents while it is
            ' walked by index from 0 to Count - 1.
            SyncLock HST_Server.FoscamAccess.CamList.SyncRoot
                For i As Integer = 0 To HST_Server.FoscamAccess.CamList.Count - 1
                    Dim d As HSPI_HSTOUCH.FoscamFinder.CamDesc = HST_Server.FoscamAccess.CamList.GetByIndex(i)
                    ' A Nothing entry at an index produces no row rather than an exception.
                    If d Is Nothing Then Continue For
                    stb.Append(HTML_StartRow())
                    stb.Append(HTML_StartCell("tablecell"))
                    ' Name, model and IP are HTML-encoded before they are placed into the cell
                    ' text.
                    stb.Append(System.Net.WebUtility.HtmlEncode(d.CamName))
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell"))
                    stb.Append(System.Net.WebUtility.HtmlEncode(d.CamModel.ToString))
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell"))
                    stb.Append(System.Net.WebUtility.HtmlEncode(d.CamIP))
                    stb.Append("</td>")

                    ' The username is looked up first under "user_" plus the MAC, then under
                    ' "user_" plus the camera name. An empty string counts as not found, so a
                    ' blank value under the MAC key falls through to the name key. If both are
                    ' blank, the box starts empty.
                    Dim cpuser As String = GetSettingWithFile("", "Cameras", "user_" & d.CamMAC, "", "hspi_HSTouch.ini")
                    If cpuser = "" Then
                        cpuser = GetSettingWithFile("", "Cameras", "user_" & d.CamName, "", "hspi_HSTouch.ini")
                    End If

                    ' Same MAC-then-name fallback as the username, using the "pass_" keys.
                    Dim cppass As String = GetSettingWithFile("", "Cameras", "pass_" & d.CamMAC, "", "hspi_HSTouch.ini")
                    If cppass = "" Then
                        cppass = GetSettingWithFile("", "Cameras", "pass_" & d.CamName, "", "hspi_HSTouch.ini")
                    End If

                    stb.Append(HTML_StartCell("tablecell"))
                    ' Width 20; the text box starts with the looked-up username as its value.
                    Dim jst_username As New clsJQuery.jqTextBox("camuserauto_" & EncodeHex(d.CamMAC), "text", cpuser, Me.PageName, 20, False)
                    stb.Append(jst_username.Build)
                    stb.Append("</td>")

                    stb.Append(HTML_StartCell("tablecell"))
                    ' Type "password" masks the characters in the browser, but the stored password
                    ' is still written as the box's initial value.
                    Dim jst_pass As New clsJQuery.jqTextBox("campassauto_" & EncodeHex(d.CamMAC), "password", cppass, Me.PageName, 20, False)
                    stb.Append(jst_pass.Build)
                    stb.Append("</td>")

                    ' Right-aligns the delete button in the row's last cell.
                    stb.Append(HTML_StartCell("tablecell", , HTML_Align.RIGHT, False, , , , , ))
                    ' The id is keyed on the MAC, like the credential boxes, so all controls in a
                    ' discovered row share one camera identity.
                    Dim jst_autodel As New clsJQuery.jqButton("delauto_" & EncodeHex(d.CamMAC), "", Me.PageName, False)
                    jst_autodel.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
                    jst_autodel.toolTip = "Remove this Camera (will re-appear when camera comes online)"
                    stb.Append(jst_autodel.Build)
                    stb.Append("</td>")

                    stb.Append("</tr>" & vbCrLf)
                Next
            End SyncLock
        End If
        stb.Append("</table>" & vbCrLf)

        HST_Server.ManualCameraAccess.LoadCameras() 'needed to reload here in case old setting file is currently loaded, as may have been some changes

        'manual cameras
        stb.Append(HTML_StartTable(0, 0, 100))
        stb.Append(HTML_StartRow())
        ' Three columns: name, the URL block, and delete.
        stb.Append(HTML_StartCell("tableheader", 3))
        stb.Append("Manual Camera Setup   ")
        ' The add button has the fixed id "add_cam", so there is one per page regardless of how
        ' many cameras are listed.
        Dim jst_addnew As New clsJQuery.jqButton("add_cam", "", Me.PageName, False)
        jst_addnew.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
        jst_addnew.toolTip = "Add a new camera"
        stb.Append(jst_addnew.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)


        stb.Append(HTML_StartRow())
        stb.Append(HTML_StartCell("tablecolumn"))
        stb.Append("Camera Name")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecolumn"))
        stb.Append("URL's")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablecolumn"))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)


        ' One row per manual camera, in CamList index order; Nothing entries are skipped as in the
        ' discovered table.
        For i As Integer = 0 To HST_Server.ManualCameraAccess.CamList.Count - 1
            Dim d As HSPI_HSTOUCH.ManualCamera.CamDescManual = HST_Server.ManualCameraAccess.CamList.GetByIndex(i)

            If d Is Nothing Then Continue For
            stb.Append(HTML_StartRow())
            stb.Append(HTML_StartCell("tablecell"))
            ' Manual cameras have no MAC, so every control id here is keyed on EncodeHex of
            ' CamName. The name box's own id holds the name as it was when the page was built.
            Dim jst_camname As New clsJQuery.jqTextBox("cam_" & EncodeHex(d.CamName), "text", d.CamName, Me.PageName, 20, False)
            stb.Append(jst_camname.Build)
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecell"))
            ' Snapshot and stream boxes are 100 wide and share the second cell, separated by a
            ' line break.
            Dim jst_camurl As New clsJQuery.jqTextBox("url_" & EncodeHex(d.CamName), "text", d.CamURL, Me.PageName, 100, False)
            jst_camurl.toolTip = "This URL is passed to HSTouch clients then passed back to the plugin for display. If a stream URL is also entered, the stream will be accessed instead."
            ' This cell stays open past the stream box; the pan/tilt sliding tab is also placed
            ' inside it before the cell closes.
            stb.Append("SnapShot:" & jst_camurl.Build)
            stb.Append("<br>" & vbCrLf)
            Dim jst_camurlstream As New clsJQuery.jqTextBox("urlstream_" & EncodeHex(d.CamName), "text", d.CamURLStream, Me.PageName, 100, False)
            jst_camurlstream.toolTip = "If entering a stream URL, you must also enter the snapshot URL for HSTouch clients to use."
            stb.Append("MJPEG Stream:" & jst_camurlstream.Build)

            ' The sliding tab id uses the loop index i rather than the name. For the third camera
            ' in the list, i is 2, so the id is "campan2".
            Dim dtabcam As New clsJQuery.jqSlidingTab("campan" & i.ToString, Me.PageName, False)
            dtabcam.tab.tabName.Unselected = "Pan/Tilt Control"
            dtabcam.tab.tabName.Selected = "Pan/Tilt Control"
            Dim stb2 As New StringBuilder
            ' The pan/tilt fields are built as a nested table in a separate StringBuilder because
            ' the tab takes its content as one string. The table has eight label/URL rows: start
            ' and stop for each of right, left, up and down.
            stb2.Append(HTML_StartTable(0, , , , , , , , ))
            stb2.Append(HTML_StartRow())
            stb2.Append(HTML_StartCell("", 1))
            stb2.Append("Pan Right Start:")
            stb2.Append("</td>")
            stb2.Append(HTML_StartCell("", 1))
            Dim jst_urlpanrightstart As New clsJQuery.jqTextBox("urlpanrightstart_" & EncodeHex(d.CamName), "text", d.CamURLPanRightStart, Me.PageName, 100, False)
            stb2.Append(jst_urlpanrightstart.Build)
            stb2.Append("</td>")
            stb2.Append("</tr>" & vbCrLf)
            stb2.Append(HTML_StartRow())
            stb2.Append(HTML_StartCell("", 1))
            stb2.Append("Pan Right Stop:")
            stb2.Append("</td>")
            stb2.Append(HTML_StartCell("", 1))
            Dim jst_urlpanrightstop As New clsJQuery.jqTextBox("urlpanrightstop_" & EncodeHex(d.CamName), "text", d.CamURLPanRightStop, Me.PageName, 100, False)
            stb2.Append(jst_urlpanrightstop.Build)
            stb2.Append("</td>")
            stb2.Append("</tr>" & vbCrLf)
            stb2.Append(HTML_StartRow())
            stb2.Append(HTML_StartCell("", 1))
            stb2.Append("Pan Left Start:")
            stb2.Append("</td>")
            stb2.Append(HTML_StartCell("", 1))
            Dim jst_urlpanleftstart As New clsJQuery.jqTextBox("urlpanleftstart_" & EncodeHex(d.CamName), "text", d.CamURLPanLeftStart, Me.PageName, 100, False)
            stb2.Append(jst_urlpanleftstart.Build)
            stb2.Append("</td>")
            stb2.Append("</tr>" & vbCrLf)
            stb2.Append(HTML_StartRow())
            stb2.Append(HTML_StartCell("", 1))
            stb2.Append("Pan Left Stop:")
            stb2.Append("</td>")
            stb2.Append(HTML_StartCell("", 1))
            Dim jst_urlpanleftstop As New clsJQuery.jqTextBox("urlpanleftstop_" & EncodeHex(d.CamName), "text", d.CamURLPanLeftStop, Me.PageName, 100, False)
            stb2.Append(jst_urlpanleftstop.Build)
            stb2.Append("</td>")
            stb2.Append("</tr>" & vbCrLf)
            stb2.Append(HTML_StartRow())
            stb2.Append(HTML_StartCell("", 1))
            stb2.Append("Pan Up Start:")
            stb2.Append("</td>")
            stb2.Append(HTML_StartCell("", 1))
            Dim jst_urlpanupstart As New clsJQuery.jqTextBox("urlpanupstart_" & EncodeHex(d.CamName), "text", d.CamURLPanUpStart, Me.PageName, 100, False)
            stb2.Append(jst_urlpanupstart.Build)
            stb2.Append("</td>")
            stb2.Append("</tr>" & vbCrLf)
            stb2.Append(HTML_StartRow())
            stb2.Append(HTML_StartCell("", 1))
            stb2.Append("Pan Up Stop:")
            stb2.Append("</td>")
            stb2.Append(HTML_StartCell("", 1))
            Dim jst_urlpanupstop As New clsJQuery.jqTextBox("urlpanupstop_" & EncodeHex(d.CamName), "text", d.CamURLPanUpStop, Me.PageName, 100, False)
            stb2.Append(jst_urlpanupstop.Build)
            stb2.Append("</td>")
            stb2.Append("</tr>" & vbCrLf)
            stb2.Append(HTML_StartRow())
            stb2.Append(HTML_StartCell("", 1))
            stb2.Append("Pan Down Start:")
            stb2.Append("</td>")
            stb2.Append(HTML_StartCell("", 1))
            Dim jst_urlpandownstart As New clsJQuery.jqTextBox("urlpandownstart_" & EncodeHex(d.CamName), "text", d.CamURLPanDownStart, Me.PageName, 100, False)
            stb2.Append(jst_urlpandownstart.Build)
            stb2.Append("</td>")
            stb2.Append("</tr>" & vbCrLf)
            stb2.Append(HTML_StartRow())
            stb2.Append(HTML_StartCell("", 1))
            stb2.Append("Pan Down Stop:")
            stb2.Append("</td>")
            stb2.Append(HTML_StartCell("", 1))
            Dim jst_urlpandownstop As New clsJQuery.jqTextBox("urlpandownstop_" & EncodeHex(d.CamName), "text", d.CamURLPanDownStop, Me.PageName, 100, False)
            stb2.Append(jst_urlpandownstop.Build)
            stb2.Append("</td>")
            stb2.Append("</tr>" & vbCrLf)

            stb2.Append("</table>" & vbCrLf)


            ' Content is added before dtabcam.Build is called, so the generated tab markup
            ' includes the nested table.
            dtabcam.tab.AddContent(stb2.ToString)

            ' The </td> after the tab closes the URL cell opened before the snapshot box.
            stb.Append(dtabcam.Build)
            stb.Append("</td>")

            stb.Append(HTML_StartCell("tablecell"))
            ' The delete button id is keyed on the camera name, like the other controls in the
            ' row.
            Dim jst_del As New clsJQuery.jqButton("del_" & EncodeHex(d.CamName), "", Me.PageName, False)
            jst_del.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
            jst_del.toolTip = "Delete this Setting"
            stb.Append(jst_del.Build)
            stb.Append("</td>")

            stb.Append("</tr>" & vbCrLf)
        Next
        ' Closes the manual table; the returned string is the discovered table followed directly
        ' by the manual table.
        stb.Append("</table>" & vbCrLf)

        Return stb.ToString
    End Function

End Class
End Namespace
