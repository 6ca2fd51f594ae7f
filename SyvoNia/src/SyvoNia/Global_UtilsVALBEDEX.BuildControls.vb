' Builds the HTML for a device's controls as Bootstrap-style markup: buttons, dropdowns, range
' selects, sliders, text boxes and a color-picker button. BuildControls fetches the device and its
' control list, sizes a two-dimensional col_array, fills one col_item per rendered control, then
' emits either one grid row, every grid row, or a vertical list. In grid mode each control keeps
' its own row and column; when two controls share a cell or a position is out of range, col_full
' switches placement to a reflow cursor instead. Devices with a control-popup flag, or grids too
' large to show inline, get a single "Controls" button. controls_row is the public entry point and
' always asks for grid layout, passing the device's current value so a matching button is marked
' active.
Imports System.Data.SQLite
Imports System.IO.Ports
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Web.HttpUtility
Imports System.Net.Mail
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk
Imports System.IO.Compression
Imports System.Runtime
Imports Newtonsoft.Json.Linq
Imports Scheduler
Imports Scriban
Imports System.Text
Imports System.Security.Cryptography
Imports HomeSeerAPI.CAPI
Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public Class functions

        ''' <summary>
        ''' Returns the control HTML for device ref; row selects one 1-based grid row, and 0 renders
        ''' the whole grid (in list mode row is only used to suppress output). honor_row_col picks
        ''' grid layout over a one-control-per-row list, ignore_misc_control_popup skips the
        ''' popup-only shortcut, value_match marks a button active when not -1, and exclude_on_off
        ''' leaves On and Off controls out of sizing, placement and output.
        ''' </summary>
        Private Overloads Shared Function BuildControls(ByVal ref As String, ByVal row As Integer, ByVal honor_row_col As Boolean, ByVal ignore_misc_control_popup As Boolean, Optional ByVal value_match As Double = -1, Optional ByVal exclude_on_off As Boolean = False) As String
            ' Any exception inside is swallowed by the empty Catch, and the function then returns
            ' Nothing, the default for String, instead of an empty string.
            Try
                Dim cc_all As List(Of CAPIControl) 'all of the controls for this device
                ' A ref that matches no device gives an empty string before any control lookup is
                ' made.
                Dim d As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)
                If d Is Nothing Then Return ""
                Dim result As New System.Text.StringBuilder
                Dim status_list As New List(Of CAPIControl)
                Dim action_list As New List(Of CAPIControl)
                Dim max_row As Integer
                Dim max_col As Integer
                ' Cells of rendered controls, indexed (row, column) from zero; grid positions are
                ' stored as ControlLoc_Row - 1 and ControlLoc_Column - 1.
                Dim col_array(,) As col_item
                ' Occupancy map for the grid: a cell set to 1 already holds a control, so a second
                ' control landing there triggers the reflow.
                Dim col_usage(,) As Integer
                ' Set once the first Values or Single_Text_from_List control has been rendered, so
                ' later controls of those types are skipped and only one combined dropdown is
                ' made.
                Dim use_col As Boolean
                ' True when the stored grid positions cannot be used, either because two controls
                ' claim one cell or because a position falls outside the array; placement then
                ' uses the col_row and col_max cursor.
                Dim col_full As Boolean
                ' Set when the first control is a Single_Text_from_List; every control then goes
                ' into one select rendered without the grid.
                Dim use_simple_control_block As Boolean


                cc_all = CAPICode.CAPIGetAllControls(ref, True)
                ' In this mode rows 2 and 3 get an empty string at once, while any other row value
                ' goes on to render the single dropdown, because row is not consulted again once
                ' grid layout is turned off below.
                If cc_all.Count > 0 AndAlso cc_all(0).ControlType = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List Then
                    use_simple_control_block = True
                    If row = 2 Or row = 3 Then
                        Return ""
                    End If
                End If
                If Not cc_all Is Nothing AndAlso cc_all.Count > 0 Then


                    ' Exactly one of three sizings applies: the one-cell simple block, the grid
                    ' sized from the controls' positions, or a list with one array row per
                    ' control.
                    If use_simple_control_block Then
                        honor_row_col = False
                        ' Gives a 1-by-2 array; only cell (0,0) is filled and read for the simple
                        ' block.
                        ReDim col_array(0, 1) 'col_array(row, column)
                        ReDim col_usage(0, 1)
                    ElseIf honor_row_col Then
                        Dim tmp_control_row As Integer = 1
                        Dim tmp_control_col As Integer = 1
                        Try
                            ' First pass over the controls works out max_row and max_col and
                            ' assigns positions to controls that have none.
                            For Each c As CAPIControl In cc_all
                                If ((c.ControlUse = HomeSeerAPI.ePairControlUse._Off Or c.ControlUse = HomeSeerAPI.ePairControlUse._On) And exclude_on_off) Then
                                    'do nothing, we don't want to set the max_row or max_col based on on/off controls
                                Else
                                    ' A missing row takes the running temporary row, which
                                    ' advances only when auto-assigned columns wrap.
                                    If c.ControlLoc_Row = 0 Then 'no row is assigned, use the current temporary row
                                        c.ControlLoc_Row = tmp_control_row
                                    End If
                                    If c.ControlLoc_Row > max_row Then max_row = c.ControlLoc_Row
                                    If c.ControlLoc_Column = 0 Then
                                        ' Missing columns are dealt out 1, 2, 3 and wrap back to 1
                                        ' on the next row; for example four unplaced controls land
                                        ' at (1,1), (1,2), (1,3) and (2,1), giving max_row 2 and
                                        ' max_col 3. The values are written onto the control
                                        ' objects, so the placement passes below use them.
                                        c.ControlLoc_Column = tmp_control_col
                                        tmp_control_col += 1 'iterate to next column
                                        If tmp_control_col = 4 Then 'next row down
                                            tmp_control_row += 1
                                            tmp_control_col = 1
                                        End If
                                    End If
                                    If c.ControlLoc_Column > max_col Then max_col = c.ControlLoc_Column
                                End If

                            Next
                            ' Bounds equal the largest 1-based position, which leaves one spare
                            ' row and column beyond what zero-based indexing of row - 1 and column
                            ' - 1 needs.
                            ReDim col_array(max_row, max_col)
                            ReDim col_usage(max_row, max_col)
                        Catch ex As Exception
                            ' A failure while sizing marks the layout as unusable so the reflow
                            ' block rebuilds the array.
                            col_full = True
                            Console.WriteLine("Bad grid values: " & ex.Message)
                        End Try


                    Else
                        ' List mode: one array row per control, filled in column 0 through
                        ' ctrl_nbr.
                        ReDim col_array(cc_all.Count - 1, 1) 'col_array(row, column)
                        ReDim col_usage(max_row, max_col)
                    End If
                    If honor_row_col Then
                        ' Second pass checks the grid positions of the placeable types for
                        ' collisions before anything is rendered.
                        For Each c As CAPIControl In cc_all
                            If ((c.ControlUse = HomeSeerAPI.ePairControlUse._Off Or c.ControlUse = HomeSeerAPI.ePairControlUse._On) And exclude_on_off) Then
                                'do nothing, on/off controls are not placed in the grid
                            Else
                                Select Case c.ControlType
                                    Case HomeSeerAPI.Enums.CAPIControlType.Values, HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List,
                                        HomeSeerAPI.Enums.CAPIControlType.Button, HomeSeerAPI.Enums.CAPIControlType.ValuesRange,
                                        HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider, HomeSeerAPI.Enums.CAPIControlType.TextBox_Number,
                                        HomeSeerAPI.Enums.CAPIControlType.TextBox_String, HomeSeerAPI.Enums.CAPIControlType.Button_Script,
                                        HomeSeerAPI.Enums.CAPIControlType.Color_Picker
                                        Try
                                            ' A cell already marked, or an index outside col_usage
                                            ' (zero or oversized position raising an exception),
                                            ' stops the check and switches to reflow layout.
                                            If col_usage(c.ControlLoc_Row - 1, c.ControlLoc_Column - 1) = 1 Then
                                                col_full = True
                                                Exit For
                                            Else
                                                col_usage(c.ControlLoc_Row - 1, c.ControlLoc_Column - 1) = 1
                                            End If
                                        Catch ex As Exception
                                            col_full = True
                                            Exit For
                                        End Try
                                End Select
                            End If


                        Next

                    End If
                    If col_full Then
                        Dim tmp_control_col As Integer = 1

                        'ok so re-organize
                        Dim tmp_rows As Integer = 1
                        Try
                            ' Counts reflow rows by advancing a column counter that starts at 1
                            ' and wraps at 4, so rows = 1 + n \ 3 for n controls; five controls
                            ' give 2 rows. Every control is counted here, including On and Off
                            ' controls that exclude_on_off leaves out.
                            For Each c As CAPIControl In cc_all
                                tmp_control_col += 1 'iterate to next column
                                If tmp_control_col = 4 Then 'next row down
                                    tmp_rows += 1
                                    tmp_control_col = 1
                                End If
                            Next
                            ' The rebuilt array has columns 0 to 3, matching the reflow cursor
                            ' below that fills four columns before moving to the next row.
                            max_col = 3
                            max_row = tmp_rows
                            ReDim col_array(max_row, max_col)
                        Catch ex As Exception
                            col_full = True
                            Console.WriteLine("Bad grid values: " & ex.Message)
                        End Try

                    End If

                    ' Button that opens the #devicecontrol modal through update_devicecontrol for
                    ' this ref, used when controls are not shown inline.
                    Dim DevPopupCtrlPanel = "<button onclick='update_devicecontrol(" & ref.ToString & ")' data-toggle='modal' data-target='#devicecontrol' id='but_" & ref & "' ref='" & ref & "' action='control' type='button' class='btn btn-default'>Controls</button>"

                    ' With the device's CONTROL_POPUP flag set and not ignored, only the popup
                    ' button is produced, for row 0 or 1, and other rows stay empty so the button
                    ' appears once.
                    If Not ignore_misc_control_popup And d.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP) Then
                        'render popup control only
                        If row = 0 Or row = 1 Then
                            Return DevPopupCtrlPanel
                        Else
                            Return ""
                        End If

                    ElseIf honor_row_col And (max_row > 4 Or max_col > 3 Or d.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP)) And row > 0 And Not cc_all(0).ControlType = HomeSeerAPI.Enums.CAPIControlType.Values Then
                        If row = 1 Then
                            Return DevPopupCtrlPanel
                        Else
                            Return ""
                        End If
                    End If

                    ' ctrl_nbr is the list-mode slot index. In grid mode it is not used.
                    Dim ctrl_nbr As Integer = 0 'not using this when honor_row_col is true
                    ' Reflow cursor used only when col_full is set: col_max walks columns 0 to 3
                    ' and col_row moves down one row each time col_max passes 3.
                    Dim col_max As Integer = 0, col_row As Integer = 0
                    ' Third pass renders each control to a col_item and stores it either at its
                    ' grid cell, at the reflow cursor or at list slot ctrl_nbr.
                    For Each c As CAPIControl In cc_all
                        If ((c.ControlUse = HomeSeerAPI.ePairControlUse._Off Or c.ControlUse = HomeSeerAPI.ePairControlUse._On) And exclude_on_off) OrElse c Is Nothing Then
                            Continue For
                        End If
                        ' Blank control strings are normalised to empty so later string use does
                        ' not meet Nothing.
                        If c.ControlString Is Nothing Then c.ControlString = ""

                        Select Case c.ControlType
                            Case HomeSeerAPI.Enums.CAPIControlType.TextBox_String, HomeSeerAPI.Enums.CAPIControlType.TextBox_Number
                                Dim col_control As New col_item
                                col_control.CC = c
                                Dim cstring As String
                                If c.ControlType = HomeSeerAPI.Enums.CAPIControlType.TextBox_Number Then
                                    ' The number box shows the device value after
                                    ' SetDecPlacesForDouble adjusts its decimal places for this
                                    ' device; the string box shows the device string. Either is
                                    ' HTML-encoded into the value attribute.
                                    Dim dblv As Double = Global_Utils.SetDecPlacesForDouble(d.HSRef, d.HSdevValue)
                                    cstring = dblv.ToString
                                Else
                                    cstring = d.HSdevString
                                End If
                                col_control.control_html.Append("<form id='devicecontrol_" & ref.ToString & "'>" & vbCrLf)
                                col_control.control_html.Append("<div class='md-form input-group'>")
                                col_control.control_html.Append("<input type='text' class='form-control' id='textvalue'' name='textvalue' value='" & System.Web.HttpUtility.HtmlEncode(cstring) & "'>" & vbCrLf)
                                col_control.control_html.Append("<label for='value_" & ref.ToString & "'></label>" & vbCrLf)
                                col_control.control_html.Append("<button id='but_" & ref & "' ref='" & ref & "' ccindex='" & c.CCIndex.ToString & "' action='control' type='button' class='mr-1 ml-1 btn btn-default flex-fill' >Submit</button>")
                                col_control.control_html.Append("</div>" & vbCrLf)
                                col_control.control_html.Append("</form>")
                                If honor_row_col Then

                                    If col_full Then
                                        col_array(col_row, col_max) = col_control
                                        col_max += 1
                                        If col_max > 3 Then
                                            col_max = 0 'reset col_max
                                            col_row += 1 'next row
                                        End If
                                    Else

                                        col_array(c.ControlLoc_Row - 1, c.ControlLoc_Column - 1) = col_control
                                    End If

                                Else
                                    col_array(ctrl_nbr, 0) = col_control
                                    ctrl_nbr += 1
                                End If
                            ' Every Values control is merged into one dropdown the first time a
                            ' Values control is met; later Values controls reach Continue For
                            ' through use_col.
                            Case HomeSeerAPI.Enums.CAPIControlType.Values
                                If Not use_col Then
                                    use_col = True
                                    'only one col control allowed per row at the moment
                                    For Each c2 As CAPIControl In cc_all
                                        If Not c2 Is Nothing Then
                                            If c2.ControlString Is Nothing Then c2.ControlString = ""
                                            If Global_Utils.StringIsNullOrEmpty(c2.Label) Then c2.Label = ""
                                            Select Case c2.ControlType
                                                Case HomeSeerAPI.Enums.CAPIControlType.Values
                                                    action_list.Add(c2)
                                                Case HomeSeerAPI.Enums.CAPIControlType.Radio_Option
                                                    status_list.Add(c2)
                                            End Select
                                        End If
                                    Next

                                    'render the first action control in all cases
                                    If action_list.Count > 0 Then

                                        Dim col_control As New col_item
                                        col_control.CC = action_list(0)
                                        ' The dropdown toggle shows the device's current status
                                        ' text from CAPIGetStatus, and each menu item carries its
                                        ' own ccindex and value for the control action.
                                        col_control.control_html.Append("<button id='but_" & ref & "' ref='" & ref & "' class='btn btn-default dropdown-toggle flex-fill' type='button' id='dropdownMenuButton' data-toggle='dropdown' aria-haspopup='true' aria-expanded='false'>" & CAPICode.CAPIGetStatus(d.HSRef).Status & "</button>")
                                        col_control.control_html.Append("<div class='dropdown-menu' aria-labelledby='dropdownMenuButton'>" & vbCrLf)
                                        For Each iti As CAPIControl In action_list
                                            col_control.control_html.Append("<button ccindex='" & iti.CCIndex.ToString & "' ref='" & ref & "' value='" & iti.ControlValue.ToString & "' action='control' class='dropdown-item' type='button'>" & System.Web.HttpUtility.HtmlEncode(iti.Label) & "</button>" & vbCrLf)
                                        Next
                                        col_control.control_html.Append("</div>" & vbCrLf)
                                        If honor_row_col Then
                                            If col_full Then
                                                col_array(col_row, col_max) = col_control
                                                col_max += 1
                                                If col_max > 3 Then
                                                    col_max = 0 'reset col_max
                                                    col_row += 1 'next row
                                                End If
                                            Else
                                                ' The combined dropdown takes the grid cell of the
                                                ' first Values control met, not of any later one.
                                                col_array(c.ControlLoc_Row - 1, c.ControlLoc_Column - 1) = col_control
                                            End If
                                        Else
                                            col_array(ctrl_nbr, 0) = col_control
                                            ctrl_nbr += 1
                                        End If
                                    End If
                                Else
                                    Continue For
                                End If
                            Case HomeSeerAPI.Enums.CAPIControlType.Button, HomeSeerAPI.Enums.CAPIControlType.Button_Script
                                Dim col_control As New col_item

                                Dim class_active = ""
                                ' Highlighting needs both a real match value (not -1) and equality
                                ' with this button's ControlValue; controls_row passes the device
                                ' value, so the button for the current value is shown active.
                                If Not value_match = -1 And value_match = c.ControlValue Then
                                    class_active = "active"
                                End If

                                col_control.control_html.Append("<button id='but_" & ref & "' ref='" & ref & "' ccindex='" & c.CCIndex.ToString & "' action='control' type='button' class='" & class_active & " mr-1 ml-1 btn btn-default flex-fill'  value='" & c.ControlValue & "'>" & System.Web.HttpUtility.HtmlEncode(c.Label) & "</button>")
                                col_control.CC = c
                                If honor_row_col Then
                                    If col_full Then
                                        col_array(col_row, col_max) = col_control
                                        col_max += 1
                                        If col_max > 3 Then
                                            col_max = 0 'reset col_max
                                            col_row += 1 'next row
                                        End If
                                    Else
                                        col_array(c.ControlLoc_Row - 1, c.ControlLoc_Column - 1) = col_control
                                    End If
                                Else
                                    col_array(ctrl_nbr, 0) = col_control
                                    ctrl_nbr += 1
                                End If
                            Case HomeSeerAPI.Enums.CAPIControlType.ValuesRange

                                Dim col_control As New col_item
                                ' A range control becomes a select; with no Range set it is
                                ' emitted as an empty select.
                                col_control.control_html.Append("<Select Class='browser-default custom-select hs-select-input mx-2 '>")
                                If Not c.Range Is Nothing Then
                                    Dim start = c.Range.RangeStart

                                    ' DropListRangeCalculator turns start, end and status divisor
                                    ' into the list of selectable values.
                                    Dim drop_range() As Double = Scheduler.Global_Utils.DropListRangeCalculator(c.Range.RangeStart, c.Range.RangeEnd, c.Range.RangeStatusDivisor)
                                    Dim v_feature = Scheduler.Util.Devices.Converters.ToModernFeature(d)

                                    Dim closest_index As Integer = -1
                                    Dim closest_value As Double = Double.MaxValue
                                    ' Picks the option nearest the device value; for options 0,
                                    ' 10, 20 and a value of 14 the differences are 14, 4 and 6, so
                                    ' 10 is selected. Strict less-than keeps the first option on a
                                    ' tie.
                                    For i As Integer = 0 To drop_range.Length - 1
                                        Dim diff As Double = Math.Abs(drop_range(i) - d.HSdevValue)
                                        If diff < closest_value Then
                                            closest_value = diff
                                            closest_index = i
                                        End If
                                    Next
                                    For i As Integer = 0 To drop_range.Length - 1
                                        Dim selected_attrib As String
                                        If i = closest_index Then
                                            selected_attrib = "selected"
                                        Else
                                            selected_attrib = ""
                                        End If


                                        Dim drop_list_title As String = ""
                                        ' Devices of version 4 or later take labels from the
                                        ' modern feature's status controls; older ones from their
                                        ' value/status pairs with scale text and additional
                                        ' display data.
                                        If d.Version >= 4 Then
                                            drop_list_title = v_feature.StatusControls(drop_range(i)).GetLabelForValue(drop_range(i), v_feature.AdditionalStatusData.ToArray())
                                        Else
                                            drop_list_title = d.VSPairs.GetStringControl(drop_range(i), d.HSScaleText, d.HSAdditionalDisplayData)
                                        End If
                                        col_control.control_html.Append("<option " & selected_attrib & " action='control' value='" & drop_range(i).ToString & "' ref='" & ref & "' ccindex='" & c.CCIndex.ToString & "' >" & drop_list_title & "</Option> ")
                                    Next


                                End If
                                col_control.control_html.Append("</select>")
                                col_control.CC = c
                                If honor_row_col Then
                                    If col_full Then
                                        col_array(col_row, col_max) = col_control
                                        col_max += 1
                                        If col_max > 3 Then
                                            col_max = 0 'reset col_max
                                            col_row += 1 'next row
                                        End If
                                    Else
                                        col_array(c.ControlLoc_Row - 1, c.ControlLoc_Column - 1) = col_control
                                    End If
                                Else
                                    col_array(ctrl_nbr, 0) = col_control
                                    ctrl_nbr += 1
                                End If

                            Case HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider
                                'render slider
                                Dim dblnewpos As Double = d.HSdevValue
                                ' The slider starts at the device value, converted back through
                                ' the control pair at RangeStart when one exists so the position
                                ' is in control units.
                                If Not c.Range Is Nothing Then
                                    Dim p As HomeSeerAPI.VSVGPairs.VSPair = Nothing
                                    p = d.VSPairs.GetPairByValue(c.Range.RangeStart, HomeSeerAPI.ePairStatusControl.Control)
                                    If Not p Is Nothing Then
                                        dblnewpos = p.ReverseRangeStatusToControl(dblnewpos)
                                    End If
                                End If
                                Dim col_control As New col_item
                                ' min and max are written only when a Range exists; without them
                                ' the browser's default range applies, and the step is always 1.
                                col_control.control_html.Append("<input type='range' class='custom-range flex-fill' id='slider_" & ref & "' ref='" & ref & "' ccindex='" & c.CCIndex.ToString & "' action='control' " & If(c.Range Is Nothing, "", "min='" & c.Range.RangeStart.ToString & "' max='" & c.Range.RangeEnd.ToString & "' ") & "step='1' value='" & dblnewpos.ToString & "'/>")
                                col_control.CC = c
                                If honor_row_col Then
                                    If col_full Then
                                        col_array(col_row, col_max) = col_control
                                        col_max += 1
                                        If col_max > 3 Then
                                            col_max = 0 'reset col_max
                                            col_row += 1 'next row
                                        End If
                                    Else
                                        col_array(c.ControlLoc_Row - 1, c.ControlLoc_Column - 1) = col_control
                                    End If
                                Else
                                    col_array(ctrl_nbr, 0) = col_control
                                    ctrl_nbr += 1
                                End If
                            ' The list type renders every control of the device as an option of
                            ' one select, not only list-type controls.
                            Case HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List
                                If Not use_col Then
                                    use_col = True
                                    'only one col control allowed per row at the moment

                                    For Each c2 As CAPIControl In cc_all
                                        action_list.Add(c2)
                                    Next

                                    'render the first action control in all cases
                                    If action_list.Count > 0 Then
                                        Dim col_control As New col_item
                                        col_control.control_html.Append("<Select Class='browser-default custom-select hs-select-input mx-2 '>")
                                        Dim selected_attrib = ""
                                        For Each c2 As CAPIControl In action_list
                                            ' Each option whose value equals the device value is
                                            ' marked selected; with no match the browser shows its
                                            ' first option.
                                            If c2.ControlValue = d.HSdevValue Then
                                                selected_attrib = "selected"
                                            Else
                                                selected_attrib = ""
                                            End If
                                            col_control.control_html.Append("<option " & selected_attrib & " action='control' value='" & c2.ControlValue.ToString & "' ref='" & ref & "' ccindex='" & c2.CCIndex.ToString & "' >" & System.Web.HttpUtility.HtmlEncode(c2.Label) & "</Option> ")
                                        Next
                                        col_control.control_html.Append("</select>")
                                        col_control.CC = c
                                        If honor_row_col Then
                                            If col_full Then
                                                col_array(col_row, col_max) = col_control
                                                col_max += 1
                                                If col_max > 3 Then
                                                    col_max = 0 'reset col_max
                                                    col_row += 1 'next row
                                                End If
                                            Else
                                                col_array(c.ControlLoc_Row - 1, c.ControlLoc_Column - 1) = col_control
                                            End If
                                        Else
                                            col_array(ctrl_nbr, 0) = col_control
                                            ctrl_nbr += 1
                                        End If
                                    End If
                                    ' Exit For ends the render loop here, so no other control is
                                    ' rendered after the list select.
                                    Exit For
                                Else
                                    Continue For
                                End If
                            Case HomeSeerAPI.Enums.CAPIControlType.Color_Picker
                                Dim col_control As New col_item
                                col_control.CC = c
                                Dim color_string As String = Nothing

                                'checks if the stored DeviceValue is actually a color
                                If d.HSdevValue > 0 Then
                                    ' A positive device value is read as a packed RGB integer and
                                    ' written as six hex digits; 16711680 becomes FF0000 and 255
                                    ' becomes 0000FF.
                                    Dim color_int As Integer = Convert.ToInt32(d.HSdevValue)
                                    color_string = color_int.ToString("X6")
                                End If

                                'checks if the DeviceString is hex color code
                                If Not IsHexRGBColor(color_string) AndAlso IsHexRGBColor(d.HSdevString) Then
                                    color_string = d.HSdevString.Replace("#", "")
                                End If

                                'default dark grey color if no pre-set color value
                                If Not IsHexRGBColor(color_string) Then
                                    ' With neither source holding a color, the picker starts at a
                                    ' dark grey.
                                    color_string = "303030"
                                End If

                                'check for horizontal grid settings
                                If Not honor_row_col Then

                                    col_control.control_html.Append("<button onclick='ShowColorPicker(" & ref & "," & c.CCIndex.ToString & ");' type='button' id='color-picker-control_" & ref.ToString & "' class='hscolor-picker btn btn-default' value='#" & color_string & "'>Color</button>" & vbCrLf)

                                    ' Only the grid branch above sets col_full, so in list mode
                                    ' the picker takes the next ctrl_nbr slot.
                                    If col_full Then
                                        col_array(col_row, 0) = col_control
                                        col_row += 1
                                    Else
                                        col_array(ctrl_nbr, 0) = col_control
                                        ctrl_nbr += 1
                                    End If
                                Else
                                    ' In grid mode the picker takes its assigned row and column,
                                    ' or the reflow cursor when col_full is set.
                                    col_control.control_html.Append("<button onclick='ShowColorPicker(" & ref & "," & c.CCIndex.ToString & ");' type='button' id='color-picker-control_" & ref.ToString & "' class='hscolor-picker btn btn-default' value='#" & color_string & "'>Color</button>" & vbCrLf)
                                    If col_full Then
                                        col_array(col_row, col_max) = col_control
                                        col_max += 1
                                        If col_max > 3 Then
                                            col_max = 0 'reset col_max
                                            col_row += 1 'next row
                                        End If
                                    Else
                                        col_array(c.ControlLoc_Row - 1, c.ControlLoc_Column - 1) = col_control
                                    End If
                                End If
                            Case Else
                                Continue For
                        End Select

                    Next
                End If
                ' Output stage: grid mode emits either all rows or one requested row; list mode
                ' emits one block per stored slot.
                If honor_row_col Then
                    ' A requested row beyond the array's first dimension produces no markup.
                    If row - 1 <= UBound(col_array) Then
                        ' Row 0 uses the first grid row to work out slider widths, since a
                        ' whole-grid render has no single row of its own.
                        Dim first_col As Integer = row
                        If first_col = 0 Then first_col = 1
                        Dim col_row_cnt As Integer = 0
                        ' Counts filled cells in that row; out-of-range reads are caught and
                        ' treated as empty.
                        For i As Integer = 0 To max_col
                            Dim t_item As col_item = Nothing
                            Try
                                t_item = col_array(first_col - 1, i)
                            Catch ex As Exception
                                t_item = Nothing
                            End Try

                            If Not t_item Is Nothing Then
                                col_row_cnt += 1
                            End If
                        Next
                        Dim col_width_percentage As Integer
                        If col_row_cnt > 0 Then
                            ' The width is split evenly among the row's cells and converted to
                            ' Integer; three cells give 33 and two give 50. Only slider wrappers
                            ' use it.
                            col_width_percentage = (1 / col_row_cnt) * 100
                        Else
                            col_width_percentage = 100

                        End If

                        ' Row 0 wraps each grid row in a centered flex row div, visiting rows 0 to
                        ' max_row - 1, which are the 1-based positions 1 to max_row.
                        If row = 0 Then
                            For k As Integer = 0 To max_row - 1
                                result.Append("<div class='row no-gutters justify-content-center align-items-center'>")
                                For i As Integer = 0 To max_col
                                    Dim t_item As col_item = col_array(k, i)
                                    If Not t_item Is Nothing Then
                                        ' Sliders get a flex wrapper sized by col_width_percentage
                                        ' so they stretch beside other controls; other controls
                                        ' are appended as built.
                                        If t_item.CC.ControlType = HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider Then
                                            result.Append("<div class='mr-1 ml-1 mt-2 flex-fill' style='width:" & col_width_percentage & "%; '>" & vbCrLf)
                                        End If
                                        result.Append(t_item.control_html.ToString)
                                        If t_item.CC.ControlType = HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider Then
                                            result.Append("</div>")
                                        End If
                                    End If
                                Next
                                result.Append("</div>")
                            Next
                        Else
                            ' A single requested row emits only its cells without a row div, so
                            ' the caller supplies the surrounding row markup.
                            For i As Integer = 0 To max_col
                                Dim t_item As col_item = Nothing
                                Try
                                    t_item = col_array(row - 1, i)
                                Catch ex As Exception

                                End Try

                                If Not t_item Is Nothing Then
                                    If t_item.CC.ControlType = HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider Then
                                        result.Append("<div class='mr-1 ml-1 mt-2 flex-fill' style='width:" & col_width_percentage & "%; '>" & vbCrLf)
                                    End If
                                    result.Append(t_item.control_html.ToString)
                                    If t_item.CC.ControlType = HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider Then
                                        result.Append("</div>")
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    If use_simple_control_block Then
                        ' The simple block holds its one select in cell (0,0) and wraps it in a
                        ' centered row.
                        Dim t_item As col_item = col_array(0, 0)
                        result.Append("<div class='row no-gutters justify-content-center align-items-center'>")
                        result.Append(t_item.control_html.ToString)
                        result.Append("</div>")
                    Else
                        Dim col_width_percentage = 100
                        max_col = 1
                        ' Each list slot becomes its own centered row, full width for sliders;
                        ' slots past the array bound or left empty are skipped.
                        For k As Integer = 0 To cc_all.Count - 1
                            If k <= UBound(col_array) Then
                                Dim t_item As col_item = col_array(k, 0)
                                If Not t_item Is Nothing Then
                                    ' Color-picker buttons are emitted without their own row
                                    ' wrapper.
                                    If Not t_item.CC.ControlType = HomeSeerAPI.Enums.CAPIControlType.Color_Picker Then
                                        result.Append("<div class='row justify-content-center'>")
                                    End If
                                    If t_item.CC.ControlType = HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider Then
                                        result.Append("<div class='mr-1 ml-1 mt-2 flex-fill' style='width:" & col_width_percentage & "%; '>" & vbCrLf)
                                    End If
                                    result.Append(t_item.control_html.ToString)
                                    If t_item.CC.ControlType = HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider Then
                                        result.Append("</div>")
                                    End If
                                    If Not t_item.CC.ControlType = HomeSeerAPI.Enums.CAPIControlType.Color_Picker Then
                                        result.Append("</div>")
                                    End If
                                End If
                            End If
                        Next
                    End If

                End If
                Return result.ToString

            Catch ex As Exception
            End Try
        End Function
        ''' <summary>
        ''' Public entry for one grid row (or all rows for row 0) of the device ref: it confirms the
        ''' device has controls, then calls BuildControls in grid mode, honouring the popup flag,
        ''' with the device's current value as the match for active buttons.
        ''' </summary>
        Public Shared Function controls_row(ByVal ref As String, row As Integer, Optional ByVal exclude_on_off As Boolean = False) As String
            Try
                Dim cc_all As List(Of CAPIControl) = CAPICode.CAPIGetAllControls(ref, True)

                ' With And, both sides are evaluated, so a control list of Nothing raises an
                ' exception on Count; that and a non-numeric ref in the Convert.ToInt32 call below
                ' are caught, giving an empty string.
                If Not cc_all Is Nothing And cc_all.Count > 0 Then
                    Dim d As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
                    ' An empty control list skips rendering and also returns an empty string; a
                    ' missing device makes d.HSdevValue raise, which the Catch turns into the same
                    ' empty result.
                    Return BuildControls(ref, row, True, False, d.HSdevValue, exclude_on_off)
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function
    End Class
End Module
End Namespace
