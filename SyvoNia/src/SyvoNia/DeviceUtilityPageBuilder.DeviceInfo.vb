' Builds the HTML for a single device's information panel as a two-column table of label and value
' rows read from a DeviceClass, followed by a small posting form with hidden fields and two jQuery
' buttons. DeviceInfo appends everything in a fixed order to one StringBuilder and returns the
' finished string. Many property reads sit in Try/Catch blocks that fall back to an empty string,
' and most rows are skipped when their value is empty. The variable s is reused by many sections,
' so each one assigns it before reading it. The status cell also checks the file system to find
' and size a status image.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports System.Web
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia

    Partial Public Class DeviceUtilityPageBuilder
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Info"

        ''' <summary>
        ''' Returns an HTML fragment rather than a whole page. The table opened below is closed only
        ''' near the end, so every row added in between must be a complete tr element. Label cells
        ''' span 1 column and value cells span 9.
        ''' </summary>
        Private Function DeviceInfo(ByVal dv As DeviceClass) As String
            Dim stb As New StringBuilder
            Dim s As String = ""

            stb.Append("<br>" & vbCrLf & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "width:150px") & "Reference ID" & "</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False) & dv.HSRef.ToString & "</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            Try
                ' If reading HSAddress throws, s becomes empty and the Technology Address row is
                ' left out rather than failing the whole page.
                s = dv.HSAddress
            Catch ex As Exception
                s = ""
            End Try

            If Not String.IsNullOrEmpty(s) Then
                stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Technology Address" & "</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & HttpUtility.HtmlEncode(s) & "</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Status" & "</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT))

            ' Cases are tested in order, so 99, 100 and 255 read as ON before the 1 To 98 range is
            ' tried. For example, 50 gives "50 = Dim", 0 gives "0 = OFF", and 101 or any negative
            ' value gives "Unknown".
            Select Case dv.HSdevValue
                Case 99, 100, 255
                    stb.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = ON"))
                Case 0
                    stb.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = OFF"))
                Case 1 To 98
                    stb.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = Dim"))
                Case Else
                    stb.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = Unknown"))
            End Select
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)


            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Value" & "</td>" & vbCrLf)
            ' This value cell stays open. The value/status text and the status image below are
            ' appended into the same cell until it is closed after the image block.
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & dv.HSdevValue.ToString)


            ' The text is looked up only when the device has status pairs. GetString is given the
            ' value, the scale text and the additional display data. If it throws or returns
            ' nothing, a non-breaking space is written; otherwise the text appears encoded as =
            ' "text".
            If dv.VSPairs.CountStatus > 0 Then
                Dim SV As String
                Try
                    SV = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                Catch ex As Exception
                    SV = ""
                End Try
                If String.IsNullOrEmpty(SV) Then
                    stb.Append("&nbsp;")
                Else
                    stb.Append(HttpUtility.HtmlEncode(" = """ & SV & """"))
                End If
            End If


            ' Separates the value text from the status image that may follow.
            stb.Append("&nbsp;")
            Dim st As CAPI.CAPIStatus = Nothing
            Try
                ' A failing CAPIGetStatus call is treated as no status, which leaves only a
                ' non-breaking space in the cell.
                st = CAPICode.CAPIGetStatus(dv)
            Catch ex As Exception
                st = Nothing
            End Try
            If st IsNot Nothing Then
                If Not String.IsNullOrEmpty(st.ImageFile) Then
                    ' s1 starts as gStatusImageSize and goes into the img tag unchanged unless a
                    ' file is found below and its dimensions are readable.
                    Dim s1 = Global_Vars2.gStatusImageSize
                    Dim s2 = ""
                    Dim ok As Boolean = False
                    ' Three locations are checked in order: the html\images folder under gExePath,
                    ' then gExePath joined straight to the file name with no separator added, and
                    ' then the file name as given. The first existing file is used for sizing.
                    If System.IO.File.Exists(Scheduler.Global_Vars2.gExePath + "\html\images\" + st.ImageFile.Trim) Then
                        s2 = Scheduler.Global_Vars2.gExePath + "\html\images\" + st.ImageFile.Trim
                        ok = True
                    Else
                        If System.IO.File.Exists(Scheduler.Global_Vars2.gExePath & st.ImageFile.Trim) Then
                            s2 = Scheduler.Global_Vars2.gExePath & st.ImageFile.Trim
                            ok = True
                        Else
                            If System.IO.File.Exists(st.ImageFile.Trim) Then
                                s2 = st.ImageFile.Trim
                                ok = True
                            End If
                        End If
                    End If
                    If ok Then
                        If System.IO.File.Exists(s2) Then
                            Dim h = Global_Utils.GetGraphicDimensions(s2)
                            ' Sizing happens only when both measured dimensions are positive. If
                            ' either configured limit is zero, the image's natural width and
                            ' height are used instead.
                            If h.Height > 0 And h.Width > 0 Then
                                If Global_Vars2.gStatusImageSizeHeight = 0 Or Global_Vars2.gStatusImageSizeWidth = 0 Then
                                    s1 = " width=""" + h.Width.ToString + """ height=""" + h.Height.ToString + """"
                                Else
                                    ' Scales down only, never up, and keeps the aspect ratio by
                                    ' fitting height first and then width. For example, a 64 wide
                                    ' by 32 high image with limits of 16 and 16 gives sf=2 with
                                    ' height 16 and width 32, then sf=2 again with width 16 and
                                    ' height 8.
                                    Dim sf As Double
                                    Dim sw As Integer = h.Width
                                    Dim sh As Integer = h.Height
                                    If sh > Global_Vars2.gStatusImageSizeHeight Then
                                        sf = sh / Global_Vars2.gStatusImageSizeHeight
                                        sh = Global_Vars2.gStatusImageSizeHeight
                                        sw = CInt(sw / sf)
                                    End If
                                    If sw > Global_Vars2.gStatusImageSizeWidth Then
                                        sf = sw / Global_Vars2.gStatusImageSizeWidth
                                        sw = Global_Vars2.gStatusImageSizeWidth
                                        sh = CInt(sh / sf)
                                    End If
                                    s1 = " width=""" + sw.ToString + """ height=""" + sh.ToString + """"
                                End If
                            End If
                        End If
                    End If
                    ' The same three locations are checked again to build src. A file under
                    ' html\images is served as /images/name, while the other two cases put the raw
                    ' ImageFile text into src. If none exists, a non-breaking space takes the
                    ' place of the image.
                    If System.IO.File.Exists(Scheduler.Global_Vars2.gExePath + "\html\images\" + st.ImageFile.Trim) Then
                        stb.Append("<img align=""absmiddle"" class=""stat_image"" src=""/images/" + HttpUtility.HtmlAttributeEncode(st.ImageFile.Trim) + """ " + s1 + ">")
                    Else
                        If System.IO.File.Exists(Scheduler.Global_Vars2.gExePath & st.ImageFile.Trim) Then
                            stb.Append("<img align=""absmiddle"" class=""stat_image"" src=""" + HttpUtility.HtmlAttributeEncode(st.ImageFile.Trim) + """ " + s1 + ">")
                        Else
                            If System.IO.File.Exists(st.ImageFile.Trim) Then
                                stb.Append("<img align=""absmiddle"" class=""stat_image"" src=""" + HttpUtility.HtmlAttributeEncode(st.ImageFile.Trim) + """ " + s1 + ">")
                            Else
                                stb.Append("&nbsp;")
                            End If
                        End If
                    End If
                Else
                    stb.Append("&nbsp;")
                End If
            Else
                stb.Append("&nbsp;")
            End If

            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            ' The label text comes from the resource lookup RM.GS using the given key, as do the
            ' other localized labels below.
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & Global_Vars2.RM.GS("Stringx") & "</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT))


            ' Whatever GetDeviceStringPure returns is appended as is, without encoding here. An
            ' empty result becomes a non-breaking space so the cell still renders.
            Dim ss As String = Global_Utils.GetDeviceStringPure(dv)
            If String.IsNullOrEmpty(ss) Then
                stb.Append("&nbsp;")
            Else
                stb.Append(ss)
            End If

            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & Global_Vars2.RM.GS("Supports_Status") & "</td>" & vbCrLf)
            ' The Supports Status and Dimmable rows always appear and show the ToString form of
            ' each property.
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & dv.HSStatus_Support.ToString & "</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & Global_Vars2.RM.GS("Dimmable") & "</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & dv.HSCan_Dim.ToString & "</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)


            ' The Interface and Extra Data Store rows appear only for devices with a non-empty
            ' HSInterface. The instance suffix is added only when the instance is not blank after
            ' trimming.
            If Not String.IsNullOrEmpty(dv.HSInterface) Then
                stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & Global_Vars2.RM.GS("Interface1") & "</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & HttpUtility.HtmlEncode(dv.HSInterface))
                If dv.HSInterfaceInstance IsNot Nothing AndAlso Not String.IsNullOrEmpty(dv.HSInterfaceInstance.Trim) Then
                    stb.Append(" (Instance=" & HttpUtility.HtmlEncode(dv.HSInterfaceInstance) & ")")
                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)

                stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Extra Data Store" & "</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & HttpUtility.HtmlEncode(dv.HSPlugExtraData.NamedCount.ToString & " Named entries, " & dv.HSPlugExtraData.UnNamedCount.ToString & " UnNamed entries."))
                ' Clears s, although the code below assigns s again before reading it.
                s = ""
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If


            Try
                ' Reads the named extra-data entry "iomisc" through CStr. Both a Nothing result
                ' and an exception leave s empty, and the Misc IO row is then omitted.
                s = CStr(dv.HSPlugExtraData.GetNamed("iomisc"))
                If s Is Nothing Then s = ""
            Catch ex As Exception
                s = ""
            End Try
            If Not String.IsNullOrEmpty(s) Then
                stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & Global_Vars2.RM.GS("Misc_IO") & "</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & HttpUtility.HtmlEncode(s))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If


            ' The API, type and subtype descriptions are joined into one line. Any exception
            ' throws away the whole string, so a partly built description is never shown.
            Try
                s = dv.HSDeviceType.Device_API_Description
                s &= ", Type: " & dv.HSDeviceType.Device_Type_Description
                s &= ", SubType: " & dv.HSDeviceType.Device_SubType_Description
            Catch ex As Exception
                s = ""
            End Try
            If Not String.IsNullOrEmpty(s) Then
                stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Device Type Internal" & "</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & HttpUtility.HtmlEncode(s))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If
            ' This row is always shown even when the string is empty, because it holds an editable
            ' box. A Nothing value becomes "" so the text box starts blank.
            s = dv.HSDevice_Type_String
            If s Is Nothing Then s = ""
            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Device Type (String)" & "</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
            ' The text box id includes the device reference, so each device's box has its own id
            ' built from HSRef.
            Dim tb As New clsJQuery.jqTextBox("devicetypestring_" & dv.HSRef.ToString, "text", s, Me.PAGE_NAME, 30, False)
            tb.toolTip = "Change the device type string for this device. Warning, changing this for plugin owned devices may cause the device to stop working."
            stb.Append(tb.Build)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & Global_Vars2.RM.GS("Misc_Settings") & "</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT))

            Dim m As Enums.dvMISC
            s = ""
            ' Goes through every dvMISC enum value and collects the display names of the flags set
            ' on the device as a comma-separated list. If no flag is set, the cell is left empty.
            ' The names are appended without encoding.
            For Each m In [Enum].GetValues(GetType(Enums.dvMISC))
                If dv.dvMISC_Check(m) Then
                    If String.IsNullOrEmpty(s) Then
                        s = Global_Utils.dvMISCName(m)
                    Else
                        s &= ", " & Global_Utils.dvMISCName(m)
                    End If
                End If
            Next
            stb.Append(s)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            Try
                s = dv.HSImageLarge
            Catch ex As Exception
                s = ""
            End Try
            If Not String.IsNullOrEmpty(s) Then
                stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Device Image File" & "</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & HttpUtility.HtmlEncode(s) & "</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            'thumbnail image
            Dim isAutoGenerated = False
            ' In VB an empty comparison is also True for Nothing, so a missing HSImage also marks
            ' the thumbnail as auto generated. If GetDeviceImagePathsForHTML leaves
            ' generatedThumbnailPath empty, s stays empty and the row is omitted.
            Try
                s = dv.HSImage
                If s = "" Then
                    isAutoGenerated = True
                    Dim noImage = ""
                    Dim generatedThumbnailPath = ""
                    Global_Utils.GetDeviceImagePathsForHTML(dv, noImage, generatedThumbnailPath)
                    If generatedThumbnailPath <> "" Then s = generatedThumbnailPath
                End If
            Catch ex As Exception
                s = ""
            End Try
            If Not String.IsNullOrEmpty(s) Then
                stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Thumbnail Image File" & "</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT))
                If isAutoGenerated Then
                    stb.Append("Auto generated based on device image")
                Else
                    stb.Append(HttpUtility.HtmlEncode(s))
                End If
                ' The preview is capped at 16 by 16 pixels by inline style, whatever the source
                ' image's size.
                stb.Append("&nbsp&nbsp<img  style='max-width:16px; max-height:16px;' " & " src=""" & HttpUtility.HtmlAttributeEncode(s) & """/>")
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Relationship Status" & "</td>" & vbCrLf)
            ' The relationship enum name is shown with underscores replaced by spaces. It is not
            ' encoded.
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & dv.HSRelationship.ToString.Replace("_", " ") & "</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            ' References below 1 are skipped. Each remaining device is shown as Name (ref) in a
            ' comma-separated list, and the list is encoded once as a whole. If no valid reference
            ' remains, the row is omitted.
            If dv.HSAssociatedDevices_Count > 0 Then
                s = ""
                For Each i As Integer In dv.HSAssociatedDevices
                    If i >= 1 Then
                        If String.IsNullOrEmpty(s.Trim) Then
                            s = Scheduler.Global_Utils.DeviceName(i) & " (" & i.ToString & ")"
                        Else
                            s &= ", " & Scheduler.Global_Utils.DeviceName(i) & " (" & i.ToString & ")"
                        End If
                    End If
                Next
                If Not String.IsNullOrEmpty(s) Then
                    stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Associated Devices" & "</td>" & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & HttpUtility.HtmlEncode(s) & "</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf & vbCrLf)
                End If
            End If
            Try
                s = dv.HSScaleText
            Catch ex As Exception
                s = ""
            End Try
            If Not String.IsNullOrEmpty(s) Then
                stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Scale Display Text" & "</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & HttpUtility.HtmlEncode(s) & "</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            Try
                s = ""
                ' Each non-blank entry is encoded on its own and followed by a br tag. For that
                ' reason the joined string is appended below without being encoded again, which
                ' keeps the line breaks. An exception at any point throws away every collected
                ' entry.
                If dv.HSAdditionalDisplayData IsNot Nothing Then
                    If dv.HSAdditionalDisplayData.Count > 0 Then
                        For Each a In dv.HSAdditionalDisplayData
                            If a IsNot Nothing Then
                                If Not String.IsNullOrEmpty(a.Trim) Then
                                    s &= HttpUtility.HtmlEncode(a) & "<br>" & vbCrLf
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                s = ""
            End Try
            If Not String.IsNullOrEmpty(s) Then
                stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT) & "Additional Display Data" & "</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT) & s & "</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            stb.Append("</table>" & vbCrLf & vbCrLf)


            stb.Append("<br>")
            ' The form posts a hidden action of edit_device together with the device reference, so
            ' a submit identifies the device being edited.
            stb.Append(clsPageBuilder.FormStart("mod_device_info", "ModDeviceInfo", "Post"))
            stb.Append("<input name='action' value='edit_device' type='hidden'>")
            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")

            ' Both buttons are built as jqButton controls tied to this page's PAGE_NAME and placed
            ' inside the form before it is closed.
            Dim b As New clsJQuery.jqButton("deveditdeviceimagesmall", "Select Thumbnail Image", Me.PAGE_NAME, True)
            stb.Append(b.Build)

            Dim b2 As New clsJQuery.jqButton("devdoneadvanced", "Done", Me.PAGE_NAME, True)
            stb.Append(b2.Build)

            stb.Append(clsPageBuilder.FormEnd)

            ' The caller gets the table and the form as one HTML string.
            Return stb.ToString
        End Function

#End Region

    End Class

End Namespace
