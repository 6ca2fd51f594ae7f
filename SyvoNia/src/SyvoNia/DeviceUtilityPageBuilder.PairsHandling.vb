' Handles postbacks from the device utility page that edit a device's value/status pairs and
' value/graphic pairs. Each post is parsed as a query string, and the device is found by its ref.
' The clicked element's id then drives deletes, new pairs and the graphic picker, and the action
' field drives edits to the pair at the posted index. Most branches re-render the
' "StatusGraphicsID" div through divToUpdate, and the device is then saved. The graphic picker
' dialog carries hidden fields action=setvsgpath, ref and index, so submitting it posts back into
' the setvsgpath case.
Imports System.Data.SQLite
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region " Status/Value/Graphic Pairs Handling "

    ''' <summary>
    ''' Handle edits for device status graphics pairs
    ''' </summary>
    Private Sub postBackProcStatusGraphics(ByRef state As Scheduler.StateObject, ByVal Data As String)
        ' Set to True only when the range value/status search times out; in that case the new pair
        ' is not added.
        Dim clone_needed As Boolean = False
        Try

            ' Data is a URL-encoded form body. Missing keys come back as Nothing, and
            ' Convert.ToInt32(Nothing) gives 0, so a post without ref or index uses 0.
            Dim parts As Specialized.NameValueCollection = HttpUtility.ParseQueryString(Data)
            Dim href As Integer = Convert.ToInt32(parts("ref"))

            Dim dv As Scheduler.Classes.DeviceClass = GetDeviceByRef(href)

            '
            Dim index As Integer = Convert.ToInt32(parts("index"))

            ' id names the clicked element and is tested by prefix, so any text after the prefix
            ' is ignored; the pair itself is always chosen by index.
            Dim id As String = parts("id")

            ' An unknown device ends the postback with no page update and no save.
            If dv Is Nothing Then
                Exit Sub

            End If

            ' The id branch and the action Select below are independent, so one post carrying both
            ' an id and an action applies both.
            If id IsNot Nothing Then
                ' Pairs are cleared by their key: single-value pairs by Value, range pairs by
                ' RangeStart.
                If (id.StartsWith("deletevsg_")) Then
                    If dv.VGPairs.GetAllPairs(index).PairType = VSVGPairs.VSVGPairType.SingleValue Then
                        dv.VGPairs.ClearValue(dv.VGPairs.GetAllPairs(index).Value)
                    Else
                        dv.VGPairs.ClearValue(dv.VGPairs.GetAllPairs(index).RangeStart)
                    End If
                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                End If


                ' The current graphic seeds the dialog's path field. The hidden fields make the
                ' dialog's submit come back as action setvsgpath for this same pair.
                If (id.StartsWith("editvsg_")) Then
                    Dim path As String = dv.VGPairs.GetAllPairs(index).GetGraphic(dv.VGPairs.GetAllPairs(index).Value)
                    Dim colKV As New Scheduler.PageBuilderAndMenu.clsPageBuilder.clsKeyValueCollection

                    colKV.Add("action", "setvsgpath")
                    colKV.Add("ref", href.ToString)
                    colKV.Add("index", index.ToString)

                    Call Me.BuildAndShowFileSelectionDialogStatusGraphics(path, "textinputdialog", "status", colKV, 32, 32, False)

                End If


                ' The Clear call is chosen by the pair's ControlStatus and keyed the same way as
                ' the graphic delete above.
                If (id.StartsWith("delvsp")) Then
                    If dv.VSPairs.GetAllPairs(index).PairType = VSVGPairs.VSVGPairType.SingleValue Then
                        Select Case dv.VSPairs.GetAllPairs(index).ControlStatus
                            Case ePairStatusControl.Both
                                dv.VSPairs.ClearBothOnlyValue(dv.VSPairs.GetAllPairs(index).Value)
                            Case ePairStatusControl.Control
                                dv.VSPairs.ClearControlOnlyValue(dv.VSPairs.GetAllPairs(index).Value)
                            Case ePairStatusControl.Status
                                dv.VSPairs.ClearStatusOnlyValue(dv.VSPairs.GetAllPairs(index).Value)
                        End Select

                    Else
                        Select Case dv.VSPairs.GetAllPairs(index).ControlStatus
                            Case ePairStatusControl.Both
                                dv.VSPairs.ClearBothOnlyValue(dv.VSPairs.GetAllPairs(index).RangeStart)
                            Case ePairStatusControl.Control
                                dv.VSPairs.ClearControlOnlyValue(dv.VSPairs.GetAllPairs(index).RangeStart)
                            Case ePairStatusControl.Status
                                dv.VSPairs.ClearStatusOnlyValue(dv.VSPairs.GetAllPairs(index).RangeStart)
                        End Select
                    End If

                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))
                End If

#Region "Adding Pairs"
                ' add value/status pair of type single value
                If parts("id") = "addvspsingle" Then
                    ' A new pair starts at value 0 with role Both and climbs by 1 until no pair
                    ' with that role holds the value; with pairs at 0 and 1 it lands on 2.
                    Dim v As New VSVGPairs.VSPair(ePairStatusControl.Both)
                    v.PairType = VSVGPairs.VSVGPairType.SingleValue
                    v.Value = 0.0
                    v.Status = "Change Me"
                    v.Render = Enums.CAPIControlType.Button

                    While Not dv.VSPairs.GetPairByValue(v.Value, v.ControlStatus) Is Nothing
                        v.Value += 1
                    End While

                    Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, v)
                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))
                End If

                ' add value/status pair of type range
                If parts("id") = "addvsprange" Then
                    ''
                    Dim v As New VSVGPairs.VSPair(ePairStatusControl.Both)
                    ' The new range starts at 0–1 and both ends shift up by 1 until RangeStart is
                    ' not already taken, so the width stays 1.
                    v.PairType = VSVGPairs.VSVGPairType.Range
                    v.RangeStart = 0.0
                    v.RangeEnd = 1.0
                    v.Status = "Change Me"
                    v.Render = Enums.CAPIControlType.ValuesRange
                    v.RangeStatusPrefix = "Value"
                    v.RangeStatusSuffix = ""

                    ' The search is capped at 10 seconds. On timeout a warning is logged and the
                    ' pair is skipped, but the div is still refreshed.
                    Dim clone_needed_timer As New Stopwatch()
                    clone_needed_timer.Start()
                    While Not dv.VSPairs.GetPairByValue(v.RangeStart, v.ControlStatus) Is Nothing
                        v.RangeStart += 1.0
                        v.RangeEnd += 1.0

                        If clone_needed_timer.ElapsedMilliseconds > 10000 Then
                            clone_needed_timer.Stop()
                            WriteMon("Warning", "Unable to add new value range pair, no space.")
                            clone_needed = True
                            Exit While
                        End If
                    End While

                    If Not clone_needed Then
                        Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, v)
                    End If


                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))
                End If

#End Region

#Region "Adding VG Pairs"

                ' add value/graphic pair of type single value
                If parts("id") = "addvsgsingle" Then

                    ' Set_Value writes the single value and Value reads it; the search climbs by 1
                    ' from 0 exactly as for value/status pairs.
                    Dim newpair As New VSVGPairs.VGPair
                    newpair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    newpair.Set_Value = 0.0
                    newpair.Graphic = "/images/HomeSeer/status/custom.gif"
                    While Not dv.VGPairs.GetPairByValue(newpair.Value) Is Nothing
                        newpair.Set_Value = newpair.Value + 1
                    End While
                    Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, newpair)
                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                End If

                ' add value/graphic pair of type range
                If parts("id") = "addvsgrange" Then

                    ' The range shifts by 1 until free. If the pair it hits is a range ending
                    ' above 500000, shifting stops and the candidate resets to 0–100, leaving
                    ' Default_VG_Pairs_AddUpdateUtil to accept or reject it.
                    Dim v As VSVGPairs.VGPair = Nothing
                    Dim newpair As New VSVGPairs.VGPair
                    newpair.PairType = VSVGPairs.VSVGPairType.Range
                    newpair.RangeStart = 0.0
                    newpair.RangeEnd = 1.0
                    newpair.Graphic = "/images/HomeSeer/status/custom.gif"
                    While True
                        v = dv.VGPairs.GetPairByValue(newpair.Value)
                        If v Is Nothing Then Exit While

                        If v.PairType = VSVGPairs.VSVGPairType.Range And v.RangeEnd > 500000 Then
                            newpair.RangeStart = 0.0
                            newpair.RangeEnd = 100.0
                            Exit While
                        Else
                            newpair.RangeStart += 1
                            newpair.RangeEnd += 1
                        End If

                    End While

                    ' A False result from the add utility only produces a popup warning; nothing
                    ' else is changed.
                    If Not Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, newpair) Then
                        Me.pageCommands.Add("popwarningmessage", "Unable to add range, could not find a free range to add. Adjust current ranges first to create space.")
                    End If

                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                End If
#End Region
            End If

            ' These cases mostly edit the pair at index in place through GetAllPairs(index).
            Dim eAction As String = parts("action")
            Select Case eAction
                Case "SetControlStatus" 'fixes items with two drop downs (status and control)
                    Dim idValue As String = parts("id")
                    Dim key As String = ""
                    Dim keyValue As String = ""
                    ' keyValue ends as the trimmed value of the first key starting with
                    ' "StatusControl". If no key matches, it holds the last key's value instead.
                    For i As Integer = 0 To parts.Count - 1
                        key = parts.GetKey(i)
                        keyValue = parts(key).Trim
                        If key.StartsWith("StatusControl") Then
                            Exit For
                        End If
                    Next
                    'find which item we are trying to update
                    Dim stv_old = dv.VSPairs.GetAllPairs(index)
                    ' Any text other than Control, Status or Both leaves -1, so the role is not
                    ' changed, though the device is still saved below.
                    Dim new_pairStatusControl As Integer = -1
                    Select Case keyValue
                        Case "Control" : new_pairStatusControl = ePairStatusControl.Control
                        Case "Status" : new_pairStatusControl = ePairStatusControl.Status
                        Case "Both" : new_pairStatusControl = ePairStatusControl.Both
                    End Select

                    ' Exit Select skips straight to the save.
                    If new_pairStatusControl = -1 Then Exit Select
                    For Each stv As VSVGPairs.VSPair In dv.VSPairs.GetAllPairs
                        ' Conflicts are other pairs with the same Value but a different role. They
                        ' block the change when they already have the requested role or the
                        ' request is Both. Example: pairs at 5 with Status and Control; changing
                        ' the Status one to Both or to Control warns.
                        If stv.Value = stv_old.Value AndAlso (stv.Value = stv_old.Value And stv.ControlStatus = stv_old.ControlStatus) = False Then
                            If (stv.ControlStatus = new_pairStatusControl) Or (new_pairStatusControl = ePairStatusControl.Both) Then
                                pageCommands.Add("popwarningmessage", "Cannot have two equal values with the same status/control setting. Please delete or modify an existing value.")
                                Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))
                                Exit Select
                            End If
                        End If
                    Next

                    ' This runs only if no conflict was found; the pair object from index is
                    ' passed with the new role.
                    dv.VSPairs.ChangePairStatusControl(dv.VSPairs.GetAllPairs(index), new_pairStatusControl)
                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))


#Region "VG Pair Changes"
                Case "setvsgpath"
                    ' The path comes from the dialog's path input. Only the "image" + index
                    ' element is refreshed, not the whole pairs table.
                    dv.VGPairs.GetAllPairs(index).Graphic = parts("path")

                    divToUpdate.Add("image" & parts("index"), Web_UI_Util.HTML_Graphic(dv.VGPairs.GetAllPairs(index).GetGraphic(dv.VGPairs.GetAllPairs(index).Value)))
#End Region

#Region "VS Pair Changes"


                ' Another pair already at newValue blocks the edit when the roles overlap: same
                ' role, or either one is Both. Example: moving a Control pair to 10 beside a
                ' Status pair at 10 is allowed; if that pair is Both, a warning appears.
                Case "setsinglevalue"
                    Dim stv As VSVGPairs.VSPair = dv.VSPairs.GetAllPairs(index)
                    Dim newValue As Double = Convert.ToDouble(getValue("setsinglevalue", parts))
                    For Each stv_find As VSVGPairs.VSPair In dv.VSPairs.GetAllPairs
                        If stv_find.Value = newValue Then
                            If (stv_find.Value = stv.Value And stv_find.ControlStatus = stv.ControlStatus) = False Then
                                If (stv_find.ControlStatus = stv.ControlStatus) Or (stv_find.ControlStatus = ePairStatusControl.Both) Or stv.ControlStatus = ePairStatusControl.Both Then
                                    pageCommands.Add("popwarningmessage", "Value already exists. Please delete the current value first or choose a different value.")
                                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))
                                    Exit Select
                                End If
                            End If
                        End If
                    Next
                    ' The old value is cleared before the change because pairs are keyed by value.
                    ' SetValue then stores the pair under its new key.
                    dv.VSPairs.ClearValue(stv.Value)
                    stv.Value = newValue
                    dv.VSPairs.SetValue(stv)
                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                ' ControlUse is also read here. CInt("") throws when controluse is absent, which
                ' jumps to the Catch with the Status change applied in memory but not saved.
                Case "setstring"
                    dv.VSPairs.GetAllPairs(index).Status = getValue("setstring", parts)
                    dv.VSPairs.GetAllPairs(index).ControlUse = CInt(getValue("controluse", parts))

                Case "SetControlUse"
                    dv.VSPairs.GetAllPairs(index).ControlUse = CInt(getValue("controluse", parts))

                ' RangeStart is the key for a range, so the pair is re-keyed like a single value.
                ' RangeEnd and the other fields below are edited in place without a div refresh.
                Case "setrangestart"
                    Dim stv As VSVGPairs.VSPair = dv.VSPairs.GetAllPairs(index)
                    dv.VSPairs.ClearValue(stv.RangeStart)
                    stv.RangeStart = Convert.ToDouble(getValue("setrangestart", parts))
                    dv.VSPairs.SetValue(stv)

                Case "setrangeend"
                    dv.VSPairs.GetAllPairs(index).RangeEnd = CDbl(getValue("setrangeend", parts))

                Case "RangeStatusPrefix"
                    dv.VSPairs.GetAllPairs(index).RangeStatusPrefix = getValue("RangeStatusPrefix", parts)

                Case "RangeStatusSufix"
                    dv.VSPairs.GetAllPairs(index).RangeStatusSuffix = getValue("RangeStatusSufix", parts)

                Case "RangeStatusDecimals"
                    dv.VSPairs.GetAllPairs(index).RangeStatusDecimals = Convert.ToInt32(getValue("RangeStatusDecimals", parts))

                ' Checkbox fields count as True only when the posted text is exactly "checked".
                Case "IncludeValues"
                    dv.VSPairs.GetAllPairs(index).IncludeValues = Convert.ToBoolean(IIf(getValue("IncludeValues", parts) = "checked", True, False))

                Case "ValueOffset"
                    dv.VSPairs.GetAllPairs(index).ValueOffset = Convert.ToDouble(getValue("ValueOffset", parts))

                Case "HasAdditionalData"
                    dv.VSPairs.GetAllPairs(index).HasAdditionalData = Convert.ToBoolean(IIf(getValue("HasAdditionalData", parts) = "checked", True, False))

                Case "HasScale"
                    dv.VSPairs.GetAllPairs(index).HasScale = Convert.ToBoolean(IIf(getValue("HasScale", parts) = "checked", True, False))

                Case "ControlType"

                    ' Render is changed only for pairs that take part in control (Control or
                    ' Both); status-only pairs keep theirs.
                    If (dv.VSPairs.GetAllPairs(index).ControlStatus = ePairStatusControl.Both) Or (dv.VSPairs.GetAllPairs(index).ControlStatus = ePairStatusControl.Control) Then
                        dv.VSPairs.GetAllPairs(index).Render = getValue("controltype", parts)
                    End If

                ' The posted strings are converted implicitly. A non-numeric value throws and ends
                ' in the Catch without a save.
                Case "setrow"
                    dv.VSPairs.GetAllPairs(index).Render_Location.Row = getValue("setrow", parts)
                Case "setcol"

                    dv.VSPairs.GetAllPairs(index).Render_Location.Column = getValue("setcol", parts)
                Case "setcolspan"

                    dv.VSPairs.GetAllPairs(index).Render_Location.ColumnSpan = getValue("setcolspan", parts)

                ' Value/graphic pairs are re-keyed the same way as value/status pairs, but without
                ' any duplicate check.
                Case "setsinglevaluevg"
                    Dim stv As VSVGPairs.VGPair = dv.VGPairs.GetAllPairs(index)
                    dv.VGPairs.ClearValue(stv.Value)
                    stv.Set_Value = Convert.ToDouble(getValue("setsinglevaluevg", parts))
                    dv.VGPairs.SetValue(stv)
                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))
                Case "setrangestartvg"
                    Dim stv As VSVGPairs.VGPair = dv.VGPairs.GetAllPairs(index)
                    dv.VGPairs.ClearValue(stv.RangeStart)
                    stv.RangeStart = Convert.ToDouble(getValue("setrangestartvg", parts))
                    dv.VGPairs.SetValue(stv)
                    Me.divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))
                Case "setrangeendvg"
                    dv.VGPairs.GetAllPairs(index).RangeEnd = CDbl(getValue("setrangeendvg", parts))

#End Region
            End Select

            ' The save runs after every branch that reaches here, including warnings and unmatched
            ' actions, but not after an exception or a missing device.
            AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, dv.HSRef)

        Catch ex As Exception
            ' Errors are only logged; edits already made to dv in memory stay but are not saved.
            WriteMon("Error", "Editing status/value/graphics pairs: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first posted value whose key starts with id, in posted order, or "" when none
    ''' matches; callers convert that text themselves.
    ''' </summary>
    Private Function getValue(ByVal id As String, ByRef parts As Specialized.NameValueCollection) As String

        Dim index As Integer = Convert.ToInt32(parts("index"))

        For Each key As String In parts.AllKeys
            If key.StartsWith(id) Then
                Return parts(key)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Builds and shows a file selection dialog to allow the user to select graphics files
    ''' </summary>
    Private Function BuildAndShowFileSelectionDialogStatusGraphics(ByVal path As String, ByVal dialogDIV As String, ByVal page As String, ByVal values As Scheduler.PageBuilderAndMenu.clsPageBuilder.clsKeyValueCollection, ByVal size_width As String, ByVal size_height As String, ByVal enablesizing As Boolean) As String
        ' The script binds a jQuery fileTree rooted at html/images/. Picking a file strips the
        ' "html/" prefix and writes the result into the path input and the preview image.
        Dim stb As New StringBuilder
        stb.Append("<script>" & vbCrLf)
        stb.Append("$(function() {" & vbCrLf)
        stb.Append("$('#files').fileTree({ root: 'html/images/',script: 'status'  }, function(file) {" & vbCrLf)
        stb.Append(" file=file.replace('html/','');" & vbCrLf)
        stb.Append(" $('#_filepath').val(file);" & vbCrLf)
        stb.Append(" $('#image').attr('src', file);" & vbCrLf)
        stb.Append(" });" & vbCrLf)
        stb.Append("});" & vbCrLf)
        stb.Append("</script>" & vbCrLf)
        stb.Append(clsPageBuilder.FormStart("fileselectiondialog", "controlform", "post"))

        ' An empty path becomes "/", so the later path <> "" test always passes and a preview is
        ' always written.
        If path = "" Then path = "/"

        Dim colKV As Scheduler.PageBuilderAndMenu.clsPageBuilder.clsKeyValue = Nothing
        ' Each key/value pair becomes a hidden input, attribute-encoded, so it is posted back with
        ' the dialog's form.
        If values IsNot Nothing Then
            For Each colKV In values.col
                stb.Append("<input  name='" & HttpUtility.HtmlAttributeEncode(colKV.Key) & "' value='" & HttpUtility.HtmlAttributeEncode(colKV.Value) & "' type='hidden'>")
            Next
        End If

        stb.Append("Current status image:<br>" & vbCrLf)
        stb.Append("<input id='_filepath' name='path' value='" & HttpUtility.HtmlAttributeEncode(path) & "'>")

        ' The size inputs are written only when enablesizing is True; the graphics caller above
        ' passes False.
        If enablesizing Then
            stb.Append("<br>Image Width:<br>")
            stb.Append("<input id='_sizewidth' name='sizewidth' value='" & size_width & "'>")
            stb.Append("<br>Image Height:<br>")
            stb.Append("<input id='_sizeheight' name='sizeheight' value='" & size_height & "'>")
        End If
        stb.Append("<br><br>")

        If path <> "" Then
            ' The preview falls back to unknown.gif when no file exists under gExePath\html for
            ' the path; the root path "/" is not a file, so it also falls back.
            If Not IO.File.Exists(Global_Utils.FixPath(gExePath & "\html\" & path)) Then
                path = "images\HomeSeer\status\unknown.gif"
            End If

            stb.Append("<img id='image' class='filetree-image' height='64' width='64' src=""" & HttpUtility.HtmlAttributeEncode(path) & """/>")

        End If

        stb.Append("<br><br>")
        stb.Append(clsPageBuilder.DivStart("files", "class='filetreeview'"))
        stb.Append(clsPageBuilder.DivEnd)
        ' The dialog is titled "Select Status Graphic Image" and has a Submit button that posts
        ' the form.
        stb.Append(clsJQuery.AddDialog(dialogDIV, "", 0, True, PAGE_NAME, "", "Select Status Graphic Image", "Submit"))
        stb.Append(clsPageBuilder.FormEnd())

        ' The dialog HTML is delivered as a div update keyed by dialogDIV and then opened by the
        ' "opendialog" page command. The empty return value is ignored by the caller.
        Me.divToUpdate.Add(dialogDIV, stb.ToString)
        Me.pageCommands.Add("opendialog", dialogDIV)

        Return ""

    End Function
#End Region


End Class
End Namespace
