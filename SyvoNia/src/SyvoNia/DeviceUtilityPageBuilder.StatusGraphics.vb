' Builds the HTML fragment for the device utility page where a device's value-to-status-text pairs
' and value-to-graphic pairs are edited. StatusGraphicsContent first emits a status-text table,
' unless device flags suppress it or a plug-in protects the pairs. It then emits a graphics table
' and a Done form. Each editable control sits in its own small post form that carries the device
' ref, an action name and the pair's original array index. Control ids take a suffix from the
' class-level idindex counter, which rises after each form so ids stay distinct across the page.
' Any exception is logged and returned as text instead of markup.
#Region "Imports"
Imports System.IO
Imports System.Text

Imports HomeSeerAPI

Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

#End Region

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
        Inherits clsPageBuilder


#Region "Status Graphics"
#Region "Helpcodez"
        ''' <summary>
        ''' Returns the whole section as one string. A Nothing device yields only a message.
        ''' Protected graphic pairs or the pairs-hidden flag end the output early, after the
        ''' status-text part and without the Done form.
        ''' </summary>
        Private Function StatusGraphicsContent(ByRef dv As Classes.DeviceClass) As String
            ' Holds each pair's position in the array returned by GetAllPairs. Rows are reordered
            ' for display, so this position is what every hidden 'index' input and AddCell call
            ' sends back to identify the pair.
            Dim index As Integer
            Dim stb As New Text.StringBuilder

            Try

                ' Guard before any member access on the device, so a missing reference gives
                ' readable text rather than an exception.
                If dv Is Nothing Then
                    stb.Append("Bad or missing device reference was passed to this page.")
                    Return stb.ToString
                End If

                ' When NO_STATUS_GRAPHICS is set, the whole status-text table is skipped.
                ' Execution falls through to the graphics section.
                If Not dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_STATUS_GRAPHICS) Then


                ' A plug-in name is required for the protected message. Protected pairs with a
                ' blank interface name still get the editable table.
                If Not (dv.VSPairs Is Nothing) AndAlso dv.VSPairs.PairsProtected AndAlso Not [String].IsNullOrEmpty(dv.HSInterface.Trim) Then
                    stb.Append("<b>" + HTML_StartFont("#FF0000"))
                    stb.Append("<br>" + vbCrLf + "The status pairs for this device are protected from editing by the plug-in " & System.Net.WebUtility.HtmlEncode(dv.HSInterface) & "<br>" & vbCrLf)
                    stb.Append("</font></b>")
                Else

                    ' Full-width table. The header cell below spans 7 columns to cover Value,
                    ' Status, Row, Column, Column Span, Status-Control and the unlabelled Delete
                    ' column.
                    stb.Append(HTML_StartTable(0, 0, 100) + vbCrLf)

                    ' The device name is HTML-encoded here and in the graphics header, so markup
                    ' characters in names are shown literally.
                    stb.Append(HTML_StartRow() + HTML_StartCell("tableheader", 7))
                    stb.Append("Edit Status Text for device " & System.Net.WebUtility.HtmlEncode(dv.HSName))
                        stb.Append("</td></tr>" & vbCrLf)

                        stb.Append(HTML_StartRow + vbCrLf)
                        stb.Append(HTML_StartCell("tablecolumn"))
                        stb.Append("Value")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("tablecolumn"))
                        stb.Append("Status")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("tablecolumn"))
                        stb.Append("Row")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("tablecolumn"))
                        stb.Append("Column")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("tablecolumn"))
                        stb.Append("Column<br>Span")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("tablecolumn"))
                        stb.Append("Status-Control")
                        stb.Append("</td>")
                        ' Empty header for the column that holds each row's Delete button.
                        stb.Append(HTML_StartCell("tablecolumn"))
                        stb.Append("")
                        stb.Append("</td></tr>" & vbCrLf)

                        ' display in value order

                        Dim vsplist = If(dv.VSPairs Is Nothing, Nothing, dv.VSPairs.GetAllPairs())
                        ' When there are no pairs, no data rows are written, but the Add buttons
                        ' below still appear.
                        If Not vsplist Is Nothing Then
                            If vsplist.Count > 0 Then
                                ' Keys are the value (or range start) text plus "_" and a letter
                                ' for the pair's control/status mode. A single value can then
                                ' appear once per mode without a key clash.
                                Dim vspdic As New Dictionary(Of String, clsSort)
                                For Each vsp As VSVGPairs.VSPair In vsplist
                                    Dim pre As New clsSort
                                    Dim p As String = ""
                                    ' Remembers the pair's unsorted position before the dictionary
                                    ' reorders everything.
                                    pre.index = index
                                    pre.vsp = vsp
                                    ' The letter distinguishes pairs that share a value but differ
                                    ' in Both/Control/Status use. An unmatched mode leaves the
                                    ' suffix empty.
                                    If vsp.ControlStatus = ePairStatusControl.Both Then p = "B"
                                    If vsp.ControlStatus = ePairStatusControl.Control Then p = "C"
                                    If vsp.ControlStatus = ePairStatusControl.Status Then p = "S"
                                    ' Range pairs are keyed by their start, so a range sorts among
                                    ' single values by where it begins.
                                    If vsp.PairType = VSVGPairs.VSVGPairType.Range Then
                                        ' On a clash the suffix doubles rather than growing by one
                                        ' letter. For example, three status pairs with value 5 get
                                        ' keys "5_S", "5_SS" and "5_SSSS", because the third sees
                                        ' "5_S" taken, doubles to "SS", sees that taken and
                                        ' doubles to "SSSS".
                                        While vspdic.ContainsKey(vsp.RangeStart.ToString & "_" & p)
                                            p &= p
                                        End While
                                        vspdic.Add(vsp.RangeStart.ToString & "_" & p, pre)
                                    Else
                                        While vspdic.ContainsKey(vsp.Value.ToString & "_" & p)
                                            p &= p
                                        End While
                                        vspdic.Add(vsp.Value.ToString & "_" & p, pre)
                                    End If
                                    index += 1
                                Next
                                ' Dictionary order is not meaningful, so the keys are copied to a
                                ' list and sorted explicitly before rendering.
                                Dim keys As List(Of String) = vspdic.Keys.ToList
                                Dim nc As New NumericComparer
                                keys.Sort(nc)
                                ' rowindex is reset per call and counts rendered status rows.
                                ' idindex is not reset in this method, so it keeps rising from
                                ' whatever value it had on entry.
                                rowindex = 0
                                For Each s As String In keys
                                    Dim data As clsSort = vspdic(s)
                                    ' Restores the pair's array position, so every form in this
                                    ' row refers to the right pair even though display order
                                    ' differs.
                                    index = data.index
                                    Dim vsp As VSVGPairs.VSPair = data.vsp
                                    stb.Append(HTML_StartRow())
                                    ' A range row fills the Value and Status columns with two
                                    ' nested tables. The first holds start/end, the second holds
                                    ' formatting and options. A single-value row fills them with
                                    ' one value box and one text box.
                                    If vsp.PairType = VSVGPairs.VSVGPairType.Range Then
                                        stb.Append(HTML_StartCell("tablecell", 1))
                                        stb.Append(HTML_StartTable(0))
                                        stb.Append(HTML_StartRow())
                                        stb.Append(AddCell("Start:", "setrangestart", vsp.RangeStart.ToString, index, dv, 10))
                                        stb.Append("</tr>" & vbCrLf)
                                        stb.Append(HTML_StartRow())
                                        stb.Append(AddCell("End:", "setrangeend", vsp.RangeEnd.ToString, index, dv, 10))
                                        stb.Append("</tr>" & vbCrLf)
                                        stb.Append("</table>" & vbCrLf)
                                        stb.Append("</td>")
                                        ' Second cell, in the Status column: prefix, suffix,
                                        ' decimals, option checkboxes, offset, and control
                                        ' settings for the range.
                                        stb.Append(HTML_StartCell("tablecell", 1))
                                        stb.Append(HTML_StartTable(0))
                                        stb.Append(HTML_StartRow())
                                        stb.Append(AddCell("Prefix:", "RangeStatusPrefix", vsp.RangeStatusPrefix, index, dv, 10))
                                        stb.Append("</tr>" & vbCrLf)
                                        stb.Append(HTML_StartRow())
                                        stb.Append(AddCell("Suffix:", "RangeStatusSufix", vsp.RangeStatusSuffix, index, dv, 10))
                                        stb.Append("</tr>" & vbCrLf)
                                        stb.Append(HTML_StartRow())
                                        stb.Append(AddCell("Dec Places:", "RangeStatusDecimals", vsp.RangeStatusDecimals.ToString, index, dv, 10))
                                        stb.Append("</tr>" & vbCrLf)
                                        stb.Append(HTML_StartRow())
                                        ' The three checkboxes share one cell but each is a
                                        ' separate form with its own action name. Toggling one
                                        ' posts only that flag for this pair.
                                        stb.Append(HTML_StartCell("tablecell", 1))
                                        ' Each form name takes the current idindex. The counter is
                                        ' bumped after each control so the next form and control
                                        ' get a new suffix.
                                        stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                                        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                        stb.Append("<input name='action' value='IncludeValues' type='hidden'>")
                                        stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                                        ' The checkbox id ends with the same idindex as its form,
                                        ' pairing the control with its form's hidden ref, action
                                        ' and index.
                                        Dim checkbox1 As New clsJQuery.jqCheckBox("IncludeValues_" & idindex.ToString, "Include Values", PAGE_NAME, True, True)
                                        idindex += 1
                                        ' Initial checked state mirrors the pair's stored flag.
                                        ' The checkboxes for additional data and scale below
                                        ' follow the same pattern.
                                        If vsp.IncludeValues Then checkbox1.checked = True
                                        stb.Append(checkbox1.Build)
                                        stb.Append(clsPageBuilder.FormEnd)
                                        stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                                        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                        stb.Append("<input name='action' value='HasAdditionalData' type='hidden'>")
                                        stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                                        Dim checkbox2 As New clsJQuery.jqCheckBox("HasAdditionalData_" & idindex.ToString, "Has Additional Data", PAGE_NAME, True, True)
                                        idindex += 1
                                        If vsp.HasAdditionalData Then checkbox2.checked = True
                                        stb.Append(checkbox2.Build)
                                        stb.Append(clsPageBuilder.FormEnd)
                                        stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                                        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                        stb.Append("<input name='action' value='HasScale' type='hidden'>")
                                        stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                                        Dim checkbox3 As New clsJQuery.jqCheckBox("HasScale_" & idindex.ToString, "Has Scale", PAGE_NAME, True, True)
                                        idindex += 1
                                        If vsp.HasScale Then checkbox3.checked = True
                                        stb.Append(checkbox3.Build)
                                        stb.Append(clsPageBuilder.FormEnd)
                                        stb.Append("</td>")
                                        stb.Append("</tr>" & vbCrLf)
                                        stb.Append(HTML_StartRow())
                                        ' ValueOffset is converted to text for the input box. Like
                                        ' the other AddCell fields, it is keyed by the pair's
                                        ' original index.
                                        stb.Append(AddCell("Value Offset:", "ValueOffset", CType(vsp.ValueOffset, String), index, dv, 10))
                                        stb.Append("</tr>" & vbCrLf)
                                        ' Only pairs usable for control get a Control Type choice.
                                        ' Status-only ranges skip this row.
                                        If vsp.ControlStatus = ePairStatusControl.Both Or vsp.ControlStatus = ePairStatusControl.Control Then
                                            stb.Append(HTML_StartRow())
                                            stb.Append(HTML_StartCell("tablecell", 1))
                                            stb.Append("Control Type:")
                                            stb.Append("</td>")
                                            stb.Append(HTML_StartCell("tablecell", 1))
                                            stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                                            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                            stb.Append("<input name='action' value='ControlType' type='hidden'>")
                                            stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                                            ' Offers four render types. Exactly the entry equal to
                                            ' vsp.Render is marked selected; any other render
                                            ' value leaves none marked.
                                            Dim ctl1 As New clsJQuery.jqDropList("controltype_" & idindex.ToString, PAGE_NAME, True)
                                            Dim selected As Boolean = False
                                            ' The selected flag is reset to False before each
                                            ' AddItem so only the matching entry is marked.
                                            If vsp.Render = HomeSeerAPI.Enums.CAPIControlType.TextBox_Number Then selected = True
                                            ctl1.AddItem("Text Box", HomeSeerAPI.Enums.CAPIControlType.TextBox_Number, selected)
                                            selected = False
                                            If vsp.Render = HomeSeerAPI.Enums.CAPIControlType.ValuesRange Then selected = True
                                            ctl1.AddItem("Drop List", HomeSeerAPI.Enums.CAPIControlType.ValuesRange, selected)
                                            selected = False
                                            If vsp.Render = HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider Then selected = True
                                            ctl1.AddItem("Slider", HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider, selected)
                                            selected = False
                                            If vsp.Render = HomeSeerAPI.Enums.CAPIControlType.ColorPicker Then selected = True
                                            ctl1.AddItem("Color Picker", HomeSeerAPI.Enums.CAPIControlType.ColorPicker, selected)
                                            stb.Append(ctl1.Build)
                                            stb.Append(clsPageBuilder.FormEnd)
                                            idindex += 1
                                            stb.Append("</td>")
                                            stb.Append("</tr>" & vbCrLf)
                                        End If
                                        ' Every range pair gets a Control Use row regardless of
                                        ' mode. Its list comes from BuildControlUseDropList for
                                        ' this pair and index.
                                        stb.Append(HTML_StartRow())
                                        stb.Append(HTML_StartCell("tablecell", 1))
                                        stb.Append("Control Use:")
                                        stb.Append("</td>")
                                        stb.Append(HTML_StartCell("tablecell", 1))
                                        stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                                        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                        stb.Append("<input name='action' value='SetControlUse' type='hidden'>")
                                        stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                                        Dim ctl3 As clsJQuery.jqDropList = BuildControlUseDropList(vsp, index)
                                        stb.Append(ctl3.Build)
                                        stb.Append(clsPageBuilder.FormEnd)
                                        idindex += 1
                                        stb.Append("</td>")
                                        stb.Append("</tr>" & vbCrLf)
                                        stb.Append("</table>" & vbCrLf)
                                        stb.Append("</td>")
                                    Else
                                        ' Single-value pairs show the value and the resolved
                                        ' status text. The text is produced by GetPairString from
                                        ' the value plus the device's scale text and additional
                                        ' display data, and is given a wider box of 40.
                                        stb.Append(AddCell("", "setsinglevalue", vsp.Value.ToString, index, dv, 10))
                                        stb.Append(AddCell("", "setstring", vsp.GetPairString(vsp.Value, dv.HSScaleText, dv.HSAdditionalDisplayData), index, dv, 40, vsp))
                                    End If
                                    ' Row, column and span fields appear for both pair types and
                                    ' set where the control is placed when rendered.
                                    stb.Append(AddCell("", "setrow", vsp.Render_Location.Row, index, dv, 4))
                                    stb.Append(AddCell("", "setcol", vsp.Render_Location.Column, index, dv, 4))
                                    stb.Append(AddCell("", "setcolspan", vsp.Render_Location.ColumnSpan, index, dv, 4))
                                    stb.Append(HTML_StartCell("tablecell", 1))
                                    stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                                    stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                    stb.Append("<input name='action' value='SetControlStatus' type='hidden'>")
                                    stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                                    ' Radio group of Both/Control/Status. Its checked value is
                                    ' taken from the pair's current mode in the Select Case below.
                                    Dim optrad1 As New clsJQuery.jqRadioButton("StatusControl_" & idindex.ToString, PAGE_NAME, True)
                                    optrad1.values.Add("both", "Both")
                                    optrad1.values.Add("control", "Control")
                                    optrad1.values.Add("status", "Status")
                                    ' A mode outside these three cases leaves no radio button
                                    ' checked.
                                    Select Case vsp.ControlStatus
                                        Case ePairStatusControl.Both
                                            optrad1.checked = "both"
                                        Case ePairStatusControl.Control
                                            optrad1.checked = "control"
                                        Case ePairStatusControl.Status
                                            optrad1.checked = "status"
                                    End Select
                                    stb.Append(optrad1.Build)

                                    stb.Append(clsPageBuilder.FormEnd)
                                    idindex += 1
                                    stb.Append("</td>")
                                    ' The Delete form has no action field. It sends ref, index and
                                    ' a button id beginning "delvsp_".
                                    stb.Append(HTML_StartCell("tablecell", 1))
                                    stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                                    stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                    stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                                    Dim del As New clsJQuery.jqButton("delvsp_" & idindex.ToString, "Delete", PAGE_NAME, True)
                                    idindex += 1
                                    stb.Append(del.Build)
                                    stb.Append(clsPageBuilder.FormEnd)
                                    stb.Append("</td></tr>" & vbCrLf)
                                    ' One data row finished. The sort order continues with the
                                    ' next key.
                                    rowindex += 1
                                Next


                            End If
                        End If

                        ' Add row spans all 7 columns, matching the header above.
                        stb.Append(HTML_StartRow())

                        stb.Append(HTML_StartCell("tablecolumn", 7, Classes.HTML_Align.Right))
                        stb.Append("<b>Add New Status Text</b>")
                        stb.Append("</td></tr>" & vbCrLf)

                        stb.Append(HTML_StartRow())

                        stb.Append(HTML_StartCell("tablecell", 7))
                        stb.Append(HTML_StartTable(0))
                        stb.Append(HTML_StartRow())
                        stb.Append(HTML_StartCell("tablecell", 1))

                        ' Add forms carry only the device ref. No index is needed because they
                        ' create a new pair rather than edit one.
                        stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                        idindex += 1
                        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                        ' Fixed ids "addvspsingle" and "addvsprange" appear once per page, so they
                        ' need no idindex suffix.
                        Dim add As New clsJQuery.jqButton("addvspsingle", "Add New Single Value", PAGE_NAME, True)
                        stb.Append(add.Build)
                        stb.Append(clsPageBuilder.FormEnd)
                        stb.Append("</td>")

                        stb.Append(HTML_StartCell("tablecell", 1))
                        stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                        idindex += 1
                        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                        Dim add2 As New clsJQuery.jqButton("addvsprange", "Add New Range Value", PAGE_NAME, True)
                        stb.Append(add2.Build)
                        stb.Append(clsPageBuilder.FormEnd)
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                        stb.Append("</table>" & vbCrLf)
                        stb.Append("</td>")


                        stb.Append("</tr>" & vbCrLf)
                        stb.Append("</table>" & vbCrLf)
                        stb.Append("<br>")
                    End If
                End If

                ' Checked even when the status-text table was skipped. A protected graphics set
                ' ends the output here, so no graphics table or Done button is written.
                If Not (dv.VGPairs Is Nothing) AndAlso dv.VGPairs.PairsProtected AndAlso Not [String].IsNullOrEmpty(dv.HSInterface.Trim) Then

                    stb.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
                    stb.Append("<b>" + HTML_StartFont("#FF0000"))
                    stb.Append("<br>" + vbCrLf + "The graphic pairs for this device are protected from editing by the plug-in " & System.Net.WebUtility.HtmlEncode(dv.HSInterface) & "<br>" & vbCrLf)
                    stb.Append("</font></b>")

                    Return stb.ToString
                End If
                ' This flag is tested only after the status-text table has been built. A device
                ' with it set still shows that table, followed by this message instead of
                ' graphics.
                If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.STATUS_GRAPHICS_PAIRS_HIDDEN) Then
                    stb.Append("Device settings prevent editing/adding value/graphics pairs")
                    Return stb.ToString
                End If

                ' graphic
                stb.Append(HTML_StartTable(0, 0, 100) + vbCrLf)

                ' Graphics header spans 7 columns although the column row below defines four:
                ' Value, Graphic, Graphic Path and the button column.
                stb.Append(HTML_StartRow() + HTML_StartCell("tableheader", 7))
                stb.Append("Edit Status Graphic for device " & System.Net.WebUtility.HtmlEncode(dv.HSName))
                stb.Append("</td></tr>" & vbCrLf)

                stb.Append(HTML_StartRow + HTML_StartCell("tablecolumn"))
                stb.Append("Value")
                stb.Append("</td>" + HTML_StartCell("tablecolumn"))
                stb.Append("Graphic")
                stb.Append("</td>" + HTML_StartCell("tablecolumn"))
                stb.Append("Graphic Path")
                stb.Append("</td>" + HTML_StartCell("tablecolumn"))
                stb.Append("")
                stb.Append("</td></tr>" & vbCrLf)

                ' Restarts the position counter for the graphic pair array, which is indexed
                ' separately from the status pairs.
                index = 0

                ' The graphics table is written even with no graphic pairs, so the Add buttons
                ' below are always available here.
                Dim l As VSVGPairs.VGPair() = If(dv.VGPairs Is Nothing, Nothing, dv.VGPairs.GetAllPairs())
                If Not l Is Nothing Then
                    ' SortedList orders entries by the numeric key, the value or range start.
                    ' Unlike the dictionary above, there is no suffix scheme, so two graphic pairs
                    ' with the same key make Add throw, and the Catch turns that into error text.
                    Dim sorted As New SortedList
                    For Each vg As VSVGPairs.VGPair In l
                        Dim tmp As New clsSort
                        tmp.index = index
                        tmp.vgp = vg
                        If vg.PairType = VSVGPairs.VSVGPairType.Range Then
                            ' Ranges are keyed by RangeStart, so they sort among single values by
                            ' their lower bound.
                            sorted.Add(vg.RangeStart, tmp)
                        Else
                            sorted.Add(vg.Value, tmp)
                        End If
                        index += 1
                    Next
                    ' Walks entries in key order. Each one carries the pair and its original array
                    ' position.
                    Dim myenum As IDictionaryEnumerator = sorted.GetEnumerator()

                    While myenum.MoveNext()
                        Dim entry As DictionaryEntry = myenum.Current
                        Dim vg As VSVGPairs.VGPair
                        Dim data As clsSort = entry.Value
                        vg = data.vgp
                        ' Original array position, used below for the hidden index input, the
                        ' image div id and the button ids.
                        index = data.index
                        stb.Append(HTML_StartRow())


                        ' Range pairs show start and end side by side in one nested row. Single
                        ' pairs show one value box.
                        If vg.PairType = VSVGPairs.VSVGPairType.Range Then
                            stb.Append(HTML_StartCell("tablecell", 1))
                            stb.Append(HTML_StartTable(0))
                            stb.Append(HTML_StartRow())
                            stb.Append(AddCell("Start:", "setrangestartvg", vg.RangeStart.ToString, index, dv, 10))
                            stb.Append(AddCell("End:", "setrangeendvg", vg.RangeEnd.ToString, index, dv, 10))
                            stb.Append("</tr>" + vbCrLf)
                            stb.Append("</table>" + vbCrLf)
                            stb.Append("</td>")
                        Else
                            stb.Append(AddCell("", "setsinglevaluevg", vg.Value.ToString, index, dv, 10))
                        End If

                        stb.Append("</td>" + HTML_StartCell("tablecell", 1))
                        ' The graphic path is looked up with vg.Value for both pair types. It is
                        ' rendered as an image inside a div whose id includes the pair's index.
                        Dim tempgraphic As String = vg.GetGraphic(vg.Value)
                        stb.Append("<div id='image" & index.ToString & "'>")
                        stb.Append(HTML_Graphic(tempgraphic))
                        stb.Append("</div>")
                        stb.Append("</td>" + HTML_StartCell("tablecell", 1))
                        ' The same path is shown as HTML-encoded text in the Graphic Path column.
                        stb.Append(System.Net.WebUtility.HtmlEncode(vg.GetGraphic(vg.Value)))
                        stb.Append("</td>" + HTML_StartCell("tablecell", 1))
                        stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                        stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                        ' Edit and Delete ids end with the pair's array index rather than idindex,
                        ' so the button id itself identifies which graphic pair to act on.
                        Dim edt As New clsJQuery.jqButton("editvsg_" & index.ToString, "Edit", PAGE_NAME, True)
                        stb.Append(edt.Build)
                        Dim del As New clsJQuery.jqButton("deletevsg_" & index.ToString, "Delete", PAGE_NAME, True)
                        stb.Append(del.Build)
                        stb.Append(clsPageBuilder.FormEnd)
                        stb.Append("</td></tr>" & vbCrLf)
                        ' The counter advances once per graphic row, since this row uses idindex
                        ' only in its form name.
                        idindex += 1
                    End While
                End If


                ' Row holding the two Add graphic buttons, each in its own form carrying only the
                ' device ref.
                stb.Append(HTML_StartRow())
                stb.Append(HTML_StartCell("tablecell", 4))
                stb.Append(HTML_StartTable(0))
                stb.Append(HTML_StartRow())

                stb.Append(HTML_StartCell("tablecell", 3))

                stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                idindex += 1
                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                Dim addgraphic As New clsJQuery.jqButton("addvsgsingle", "Add New Single Graphic", PAGE_NAME, True)
                stb.Append(addgraphic.Build)
                stb.Append(clsPageBuilder.FormEnd)
                stb.Append("</td>")

                stb.Append(HTML_StartCell("tablecell", 4))
                stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
                idindex += 1
                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                Dim addgraphic2 As New clsJQuery.jqButton("addvsgrange", "Add New Range Graphic", PAGE_NAME, True)
                stb.Append(addgraphic2.Build)
                stb.Append(clsPageBuilder.FormEnd)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append("</table>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                stb.Append("</table>" & vbCrLf)
                stb.Append("<br>")

                ' The Done form posts action edit_device with the device ref under a separate form
                ' name. It is reached only when neither early return above fired.
                stb.Append(FormStart("mod_device_info", "ModDeviceInfo", "Post"))
                stb.Append("<input name='action' value='edit_device' type='hidden'>")
                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                ' Fixed id, so this section expects to appear once per page.
                Dim done As New clsJQuery.jqButton("devdonestatusgraphics", "Done", PAGE_NAME, True)
                stb.Append(done.Build)
                stb.Append(clsPageBuilder.FormEnd)


            Catch ex As Exception
                ' Logs the failure to the monitor before replacing all partial output.
                WriteMon("Error", "Building page deviceutility: " & ex.Message)
                ' Returns the message and stack trace as plain text in place of the HTML built so
                ' far.
                Return "error: " & ex.Message & ":" & ex.StackTrace
            End Try
            ' Normal exit after both tables and the Done form, or after the status table alone
            ' when the pairs-hidden flag is absent but the graphics were skipped by an earlier
            ' return.
            Return stb.ToString
        End Function


#End Region
#End Region


    End Class
End Namespace
