' Answers control-API requests for devices. It checks control commands and passes them on, builds
' a status for a device (value, text, CSS class and image), and lists the controls a device
' offers. Devices are found through GetDeviceByRef or through the shared DeviceListSL under the
' key "K" plus the reference number. The control list numbers its entries one after another,
' button scripts first and then value-string pairs. CAPIGetControlByRefAndIndex picks from that
' list by position, so both must keep the same order. Failed lookups and caught exceptions end in
' empty or Nothing results rather than thrown errors.
Imports HomeSeerAPI
Imports Scheduler.Util
Imports Scheduler.Classes
Imports ZenmeTo.Devices.Util

Module CAPICode

    ''' <summary>
    ''' Single-control form: a Nothing control counts as success, and any other control is wrapped
    ''' in a one-element array for the array overload.
    ''' </summary>
    Public Function CAPIControlHandler(ByVal CCInfo As CAPI.CAPIControl) As CAPI.CAPIControlResponse
        If CCInfo Is Nothing Then Return CAPI.CAPIControlResponse.All_Success
        Dim controls() As HomeSeerAPI.CAPI.CAPIControl = {CCInfo}
        Return CAPIControlHandler(controls)
    End Function
    ''' <summary>
    ''' Drops null entries, checks that each Ref is at least 1 and that GetDeviceByRef finds a
    ''' device, then sends only the passing controls on. The result comes from the counts. For
    ''' example, with three controls where one has Ref 0, FailedCount is 1 and TotalCount is 3, so
    ''' Some_Failed is returned.
    ''' </summary>
    Public Function CAPIControlHandler(ByVal CCInfo() As CAPI.CAPIControl) As CAPI.CAPIControlResponse
        If CCInfo Is Nothing Then Return CAPI.CAPIControlResponse.All_Success
        ' An empty array is treated like a Nothing array and reports All_Success without sending
        ' anything.
        If CCInfo.Count < 1 Then Return CAPI.CAPIControlResponse.All_Success
        Dim FailedCount As Integer = 0
        Dim TotalCount As Integer
        Dim PassedControls As New List(Of CAPI.CAPIControl)
        Dim dv As DeviceClass = Nothing
        Dim EnumeratedControls As New List(Of CAPI.CAPIControl)
        Dim EnumeratedControl As CAPI.CAPIControl = Nothing

        ' Null entries are counted as failures here but are left out of EnumeratedControls, so
        ' they never reach TotalCount.
        For Each CC As CAPI.CAPIControl In CCInfo
            If CC Is Nothing Then
                FailedCount += 1
            Else
                EnumeratedControls.Add(CC)
            End If
        Next
        ' the list count needs to tell us how many controls we're sending
        TotalCount = EnumeratedControls.Count

        For Each EnumeratedControl In EnumeratedControls 'For each CAPIcontrol
            If EnumeratedControl IsNot Nothing Then
                If EnumeratedControl.Ref < 1 Then 'Lets make sure Ref is valid. If it isn't increment FailedCount
                    FailedCount += 1
                Else    'All checks good. Look up the device by Ref.
                    dv = Nothing
                    ' A lookup that throws is handled the same as a device that is not found.
                    Try
                        dv = GetDeviceByRef(EnumeratedControl.Ref)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    If dv Is Nothing Then
                        FailedCount += 1
                    Else
                        PassedControls.Add(EnumeratedControl)
                    End If
                End If
            End If
        Next

        ' Pass controls On to CoreEvents
        SyvoNiaEvents.ControlDevice(PassedControls, True, "CAPI Control Handler")

        ' ControlDevice has already run by this point, even when PassedControls is empty. The
        ' response is decided only after that call.
        If TotalCount = 0 Then 'No control requests recieved
            Return CAPI.CAPIControlResponse.Indeterminate
        ElseIf FailedCount > 0 Then ' if something failed give counts
            ' When every counted control failed, the whole request is reported as All_Failed
            ' rather than Some_Failed.
            If FailedCount = TotalCount Then Return CAPI.CAPIControlResponse.All_Failed
            Return CAPI.CAPIControlResponse.Some_Failed
        End If
        Return CAPI.CAPIControlResponse.All_Success
    End Function

    <Obsolete("Use Util.Devices.Status.GetCapiStatus() instead")>
    Public Function CAPIGetStatus(ByVal dvRef As Integer) As CAPI.CAPIStatus
        If dvRef < 1 Then Return New CAPI.CAPIStatus
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSL.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Return New CAPI.CAPIStatus
        Return Util.Devices.Status.GetCapiStatus(dv)
    End Function
    <Obsolete("Use Util.Devices.Status.GetCapiStatus() instead")>
    Public Function CAPIGetStatus(ByRef dv As DeviceClass) As CAPI.CAPIStatus
        ' The function name serves as the result variable, so a Nothing device returns a status
        ' that has only the default class.
        CAPIGetStatus = New CAPI.CAPIStatus
        CAPIGetStatus.ClassName = "tablecelldefault"
        If dv Is Nothing Then Exit Function
        Dim st As HomeSeerAPI.ePairControlUse = Nothing
        Dim s As String = dv.HSdevString
        If s Is Nothing Then s = ""

        CAPIGetStatus.Value = dv.HSdevValue
        Try
            ' An unknown value returns at once. The image lookup and the NO_GRAPHICS_DISPLAY check are
            ' skipped, and so is the ".gif" cleanup after the Try.
            If dv.InvalidValue Then
                CAPIGetStatus.ClassName = "tablecellunknown"
                CAPIGetStatus.Status = "Unknown"
                CAPIGetStatus.StatusHTML = "Unknown"
                CAPIGetStatus.ImageFile = "/images/HomeSeer/status/unknown.png"
                Exit Function
            Else
                ' Only the On, Off, Dim and On_Alternate uses change the class. Any other use
                ' keeps "tablecelldefault".
                st = dv.VSPairs.GetControlUse(dv.HSdevValue)
                Select Case st
                    Case HomeSeerAPI.ePairControlUse._On
                        CAPIGetStatus.ClassName = "tablecellon"
                    Case HomeSeerAPI.ePairControlUse._Off
                        CAPIGetStatus.ClassName = "tablecelloff"
                    Case HomeSeerAPI.ePairControlUse._Dim
                        CAPIGetStatus.ClassName = "tablecelldim"
                    Case HomeSeerAPI.ePairControlUse._On_Alternate
                        CAPIGetStatus.ClassName = "tablecellon"
                End Select
            End If
            Dim fn As String
            Dim NewStatus As String = s
            If NewStatus Is Nothing Then NewStatus = ""
            Dim GrabGraphic As Boolean = False

            ' With NO_STATUS_DISPLAY set, none of the status text is worked out here. StatusHTML stays
            ' empty, so only the value-graphic image is looked up below.
            If Not dv.dvMISC_Check(Enums.dvMISC.NO_STATUS_DISPLAY) Then

                ' A non-blank device string takes priority over all pair lookups and sets the
                ' "tablecellcustom" class. Status is the same text with "<br>" turned into line
                ' breaks and HTML stripped.
                If Not String.IsNullOrWhiteSpace(NewStatus) Then
                    CAPIGetStatus.ClassName = "tablecellcustom"
                    CAPIGetStatus.StatusHTML = NewStatus
                    CAPIGetStatus.Status = StripHTML(NewStatus.Replace("<br>", vbCrLf), True)
                Else
                    'this device has the usestring value set
                    If dv.VSPairs?.CountStatus > 0 Then
                        ' this device has string entries

                        'lets get the string
                        NewStatus = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                        If NewStatus Is Nothing Then NewStatus = ""
                        ' A leading "~" is dropped from pair text before it is shown.
                        If NewStatus.StartsWith("~") Then NewStatus = NewStatus.Substring(1)
                        CAPIGetStatus.StatusHTML = NewStatus
                        CAPIGetStatus.Status = StripHTML(NewStatus.Replace("<br>", vbCrLf), True)
                        ' GrabGraphic records that the status text is already set, so the version
                        ' 4 pair lookup below does not overwrite it.
                        GrabGraphic = True
                    End If

                    'ok lets check graphics if we have any

                    If dv.Version >= 4 Then
                        ' this is a newer version so check for string-value pairs as primary and use them if no status was set
                        If dv.VSPairs?.Count > 0 Then
                            'this device has string entries
                            If GrabGraphic = False Then
                                'lets get the string
                                NewStatus = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                                If NewStatus Is Nothing Then NewStatus = ""
                                If NewStatus.StartsWith("~") Then NewStatus = NewStatus.Substring(1)
                                CAPIGetStatus.StatusHTML = NewStatus
                                CAPIGetStatus.Status = StripHTML(NewStatus.Replace("<br>", vbCrLf), True)
                                GrabGraphic = True
                            End If
                        End If

                        ' The value-graphic pair is checked even when status text already exists.
                        ' If TryGetLabelForValue succeeds, its result replaces the earlier text.
                        If dv.VGPairs?.Count > 0 Then
                            ' still didnt have one lets check value-graphic pair
                            Dim pair = dv.VGPairs.GetPairByValue(dv.HSdevValue)
                            Dim statusGraphic = pair?.ToStatusGraphic()

                            If statusGraphic IsNot Nothing Then
                                Dim label As String = Nothing
                                If statusGraphic.TryGetLabelForValue(label, dv.HSdevValue, dv.HSAdditionalDisplayData) Then
                                    ' A successful lookup with a Nothing label keeps the current
                                    ' NewStatus, which may be empty, and still writes it out.
                                    If label IsNot Nothing Then
                                        NewStatus = label
                                    End If

                                    CAPIGetStatus.StatusHTML = NewStatus
                                    CAPIGetStatus.Status = StripHTML(NewStatus.Replace("<br>", vbCrLf), True)
                                    GrabGraphic = True
                                End If
                            End If
                        End If

                    End If


                End If
            End If

            ' Both strings are normalised to empty here so that the Trim calls below cannot fail
            ' on Nothing.
            If CAPIGetStatus.StatusHTML Is Nothing Then CAPIGetStatus.StatusHTML = ""
            If CAPIGetStatus.Status Is Nothing Then CAPIGetStatus.Status = ""

            NewStatus = CAPIGetStatus.StatusHTML
            If NewStatus Is Nothing Then NewStatus = ""
            If Not String.IsNullOrEmpty(NewStatus.Trim) Then
                ' The image name is built from the status text with spaces removed and letters
                ' lowercased. For example, "Motion On" becomes "motionon.gif". Text that contains
                ' an img tag goes to the src extraction branch instead.
                fn = Replace(NewStatus.Trim, " ", "").ToLower & ".gif"
                If (InStr(1, fn, "<img") = 0) Then
                    ' A graphic from the value-graphic pairs wins. The file search below runs only
                    ' when that graphic is empty.
                    CAPIGetStatus.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
                    If CAPIGetStatus.ImageFile Is Nothing Then CAPIGetStatus.ImageFile = ""
                    If String.IsNullOrEmpty(CAPIGetStatus.ImageFile.Trim) Then
                        ' The search tries four folders in a fixed order (html, html/images, the
                        ' status folder, the ui folder) for .gif, then for .png, then for .jpg.
                        ' The first file that exists wins and jumps to Gt2.
                        If IO.File.Exists(FixPath(gExePath & "\html\" & fn)) Then
                            CAPIGetStatus.ImageFile = fn
                            GoTo Gt2
                        End If
                        If IO.File.Exists(FixPath(gExePath & "/html/images/" & fn)) Then
                            CAPIGetStatus.ImageFile = "/images/" & fn
                            GoTo Gt2
                        End If
                        If IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & fn)) Then
                            CAPIGetStatus.ImageFile = "/images/HomeSeer/status/" & fn
                            GoTo Gt2
                        End If
                        If IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & fn)) Then
                            CAPIGetStatus.ImageFile = "/images/HomeSeer/ui/" & fn
                            GoTo Gt2
                        End If


                        ' The name is changed to .png only after all four .gif paths have missed,
                        ' and later to .jpg in the same way.
                        fn = fn.Replace(".gif", ".png")
                        If IO.File.Exists(FixPath(gExePath & "\html\" & fn)) Then
                            CAPIGetStatus.ImageFile = fn
                            GoTo Gt2
                        End If
                        If IO.File.Exists(FixPath(gExePath & "/html/images/" & fn)) Then
                            CAPIGetStatus.ImageFile = "/images/" & fn
                            GoTo Gt2
                        End If
                        If IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & fn)) Then
                            CAPIGetStatus.ImageFile = "/images/HomeSeer/status/" & fn
                            GoTo Gt2
                        End If
                        If IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & fn)) Then
                            CAPIGetStatus.ImageFile = "/images/HomeSeer/ui/" & fn
                            GoTo Gt2
                        End If

                        fn = fn.Replace(".png", ".jpg")
                        If IO.File.Exists(FixPath(gExePath & "\html\" & fn)) Then
                            CAPIGetStatus.ImageFile = fn
                            GoTo Gt2
                        End If
                        If IO.File.Exists(FixPath(gExePath & "/html/images/" & fn)) Then
                            CAPIGetStatus.ImageFile = "/images/" & fn
                            GoTo Gt2
                        End If
                        If IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & fn)) Then
                            CAPIGetStatus.ImageFile = "/images/HomeSeer/status/" & fn
                            GoTo Gt2
                        End If
                        If IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & fn)) Then
                            CAPIGetStatus.ImageFile = "/images/HomeSeer/ui/" & fn
                            GoTo Gt2
                        End If
Gt2:
                    End If
                Else
                    Dim istart As Integer
                    Dim iend As Integer
                    ' Finds the src attribute in a lowercased copy, then adds 5 to skip "src=" and
                    ' the opening quote. For "<img src='a.png'>", "src=" starts at 6, so istart is
                    ' 11, the closing quote is at 16, and Mid returns "a.png".
                    istart = InStr(NewStatus.ToLower, "src=")
                    If istart >= 1 Then
                        istart = istart + 5
                        ' The closing quote is looked for as a single quote first, then a double
                        ' quote, then a backtick. If none is found, the image is left empty.
                        iend = InStr(istart, NewStatus, "'")
                        If iend = 0 Then
                            iend = InStr(istart, NewStatus, Chr(34))
                            If iend = 0 Then
                                iend = InStr(istart, NewStatus, "`")
                            End If
                        End If
                        If iend = 0 Then
                            CAPIGetStatus.ImageFile = ""
                        Else
                            CAPIGetStatus.ImageFile = Mid(NewStatus, istart, iend - istart)
                        End If
                    Else
                        CAPIGetStatus.ImageFile = ""
                    End If
                End If
            Else
                'no status so lets try displaying with value
                CAPIGetStatus.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
                If CAPIGetStatus.ImageFile Is Nothing Then CAPIGetStatus.ImageFile = ""
                If String.IsNullOrEmpty(CAPIGetStatus.ImageFile.Trim) Then
                End If
            End If


            ' A Nothing interface name is replaced with an empty string on the device object
            ' itself, so this call changes the device.
            If dv.HSInterface Is Nothing Then dv.HSInterface = ""

            ' lets make sure any other wierd properties that effect graphics are handled here
            If dv.dvMISC_Check(Enums.dvMISC.NO_GRAPHICS_DISPLAY) Then
                ' NO_GRAPHICS_DISPLAY clears any image found above.
                CAPIGetStatus.ImageFile = ""
            End If

        Catch ex As Exception
            ' Any exception is written to the log, and whatever fields were set before the error
            ' are still returned.
            WriteMon("Error", "Exception in GetStatus for " & DeviceName(dv, False, False, False) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        ' A bare ".gif" left as the image name is cleared.
        If CAPIGetStatus.ImageFile.Trim.ToLower = ".gif" Then
            CAPIGetStatus.ImageFile = ""
        End If
    End Function
    ''' <summary>
    ''' Returns Nothing when the device is missing or the index is outside the list. The index is a
    ''' position in the list from CAPIGetAllControls with SingleRangeEntry True, so a range pair
    ''' uses up only one index.
    ''' </summary>
    Public Function CAPIGetControlByRefAndIndex(ByVal dvRef As Integer, ByVal index As Integer) As CAPI.CAPIControl
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSL.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Return Nothing
        Dim cc As List(Of CAPI.CAPIControl) = CAPIGetAllControls(dvRef, True)
        Dim c As CAPI.CAPIControl = Nothing
        Try
            ' An index out of range throws inside the Try and leaves c as Nothing.
            c = cc.Item(index)
        Catch ex As Exception

        End Try
        Return c

    End Function

    ''' <summary>
    ''' A ref below 1 or a key missing from DeviceListSL gives an empty list rather than Nothing.
    ''' </summary>
    Public Function CAPIGetAllControls(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean) As List(Of CAPI.CAPIControl)
        Dim ccList As New List(Of CAPI.CAPIControl)
        If dvRef < 1 Then Return ccList
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSL.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Return ccList
        Return CAPIGetAllControls(dv, SingleRangeEntry)
    End Function
    ''' <summary>
    ''' Button scripts come first and value-string control pairs second. Each entry gets the next
    ''' CCIndex value j, starting at 0. Single-value pairs add one control. Range pairs add one
    ''' control that carries a value range when SingleRangeEntry is True, or one Values control per
    ''' computed value when it is False.
    ''' </summary>
    Public Function CAPIGetAllControls(ByRef dv As DeviceClass, ByVal SingleRangeEntry As Boolean) As List(Of CAPI.CAPIControl)
        Dim ccList As New List(Of CAPI.CAPIControl)
        If dv Is Nothing Then Return ccList
        Dim c As CAPI.CAPIControl
        Dim j As Integer = 0

        ' SHOW_VALUES must be set and STATUS_ONLY must be clear, or no controls are listed.
        If dv.dvMISC_Check(Enums.dvMISC.SHOW_VALUES) = False Then Return ccList
        If dv.dvMISC_Check(Enums.dvMISC.STATUS_ONLY) = True Then Return ccList
        ' A device with neither control pairs nor button scripts returns an empty list.
        If dv.VSPairs.CountControl < 1 AndAlso dv.ButtonScriptsCount < 1 Then Return ccList

        Try

            If dv.ButtonScriptsCount > 0 Then
                Dim bs As DeviceButtonScript = Nothing
                For Each kv As DictionaryEntry In dv.ButtonScripts
                    ' Entries that are null or cannot be cast to DeviceButtonScript are skipped
                    ' and use up no index.
                    If kv.Value Is Nothing Then Continue For
                    Try
                        bs = CType(kv.Value, DeviceButtonScript)
                    Catch ex As Exception
                        bs = Nothing
                    End Try
                    If bs IsNot Nothing Then
                        c = New CAPI.CAPIControl(dv.HSRef)
                        c.ControlLocation = bs.ButtonLocation
                        c.ControlType = HomeSeerAPI.Enums.CAPIControlType.Button_Script
                        c.Label = bs.Label
                        c.ControlValue = bs.Value
                        c.CCIndex() = j
                        j += 1
                        ccList.Add(c)
                    End If
                Next
            End If

        Catch ex As Exception
            WriteMon("Error", "CAPIGetAllControls exception on Script Buttons: " & ex.Message, "", 0, "HomeSeer", 0, True)
            ' An error while reading button scripts returns only the scripts gathered so far, and
            ' the value-string pairs are not read.
            Return ccList
        End Try

        ' A device with button scripts but no control pairs stops here.
        If dv.VSPairs.CountControl < 1 Then Return ccList

        Try
            For Each vsp As VSVGPairs.VSPair In dv.VSPairs.GetControlPairs
                If vsp IsNot Nothing Then
                    c = New CAPI.CAPIControl(dv.HSRef)
                    c.ControlLocation = vsp.Render_Location
                    c.ControlUse = vsp.ControlUse
                    If vsp.PairType = VSVGPairs.VSVGPairType.SingleValue Then
                        c.ControlType = vsp.Render
                        If vsp.PairButtonImage Is Nothing Then
                            c.ControlButtonCustom = ""
                        Else
                            c.ControlButtonCustom = vsp.PairButtonImage
                        End If
                        c.ControlButtonType = vsp.PairButtonImageType
                        ' A string list is copied only for the two list-based render types, and
                        ' only when it has items. Otherwise ControlStringList is set to Nothing.
                        If vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List Or vsp.Render = HomeSeerAPI.Enums.CAPIControlType.List_Text_from_List Then
                            If vsp.StringList IsNot Nothing Then
                                If vsp.StringList.Count > 0 Then
                                    c.ControlStringList = vsp.StringList
                                Else
                                    c.ControlStringList = Nothing
                                End If
                            Else
                                c.ControlStringList = Nothing
                            End If
                        End If
                        c.ControlValue = vsp.Value
                        c.Label = vsp.GetPairString(vsp.Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
                        c.CCIndex = j
                        c.SingleRangeEntry = SingleRangeEntry
                        j += 1
                        ccList.Add(c)
                    ElseIf vsp.PairType = VSVGPairs.VSVGPairType.Range Then
                        c.ControlType = vsp.Render
                        If vsp.PairButtonImage Is Nothing Then
                            c.ControlButtonCustom = ""
                        Else
                            c.ControlButtonCustom = vsp.PairButtonImage
                        End If
                        c.ControlButtonType = vsp.PairButtonImageType
                        ' In single-entry mode the control starts at RangeStart, takes its label
                        ' from the start value, and carries the full range with its formatting
                        ' settings, so the client can pick a value inside it.
                        If SingleRangeEntry Then
                            c.ControlValue = vsp.RangeStart
                            c.Label = vsp.GetRangePairString(vsp.RangeStart, dv.HSScaleText, dv.HSAdditionalDisplayData)
                            Dim crng As New CAPI.CAPIControl.clsValueRange
                            crng.RangeStart = vsp.RangeStart
                            crng.RangeEnd = vsp.RangeEnd
                            crng.RangeStatusDecimals = vsp.RangeStatusDecimals
                            crng.RangeStatusPrefix = vsp.RangeStatusPrefix
                            crng.RangeStatusSuffix = vsp.RangeStatusSuffix
                            crng.RangeStatusValueOffset = vsp.ValueOffset
                            crng.RangeStatusDivisor = vsp.RangeStatusDivisor
                            ' ScaleReplace and HasScale are set only when the pair has a scale.
                            ' Otherwise they keep their defaults.
                            If vsp.HasScale Then crng.ScaleReplace = "@S@" : crng.HasScale = vsp.HasScale
                            c.Range = crng
                            c.CCIndex = j
                            c.SingleRangeEntry = SingleRangeEntry
                            If vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List Or vsp.Render = HomeSeerAPI.Enums.CAPIControlType.List_Text_from_List Then
                                If vsp.StringList IsNot Nothing Then
                                    If vsp.StringList.Count > 0 Then
                                        c.ControlStringList = vsp.StringList
                                    Else
                                        c.ControlStringList = Nothing
                                    End If
                                Else
                                    c.ControlStringList = Nothing
                                End If
                            End If
                            j += 1
                            ccList.Add(c)
                        Else
                            ' Each value from DropListRangeCalculator becomes its own control,
                            ' with the label formatted for that value.
                            Dim vals() As Double = DropListRangeCalculator(vsp.RangeStart, vsp.RangeEnd, vsp.RangeStatusDivisor)
                            Dim i As Integer
                            For i = 0 To vals.Length - 1
                                c = New CAPI.CAPIControl(dv.HSRef)
                                ' The expanded entries always use the Values control type whatever
                                ' the pair's render type is. They get no location and no button
                                ' image.
                                c.ControlType = HomeSeerAPI.Enums.CAPIControlType.Values
                                c.ControlUse = vsp.ControlUse
                                c.ControlValue = vals(i)
                                c.Label = vsp.GetPairString(vals(i), dv.HSScaleText, dv.HSAdditionalDisplayData)
                                c.CCIndex() = j
                                c.SingleRangeEntry = SingleRangeEntry
                                If vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List Or vsp.Render = HomeSeerAPI.Enums.CAPIControlType.List_Text_from_List Then
                                    If vsp.StringList IsNot Nothing Then
                                        If vsp.StringList.Count > 0 Then
                                            c.ControlStringList = vsp.StringList
                                        Else
                                            c.ControlStringList = Nothing
                                        End If
                                    Else
                                        c.ControlStringList = Nothing
                                    End If
                                End If
                                j += 1
                                ccList.Add(c)
                            Next
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' An error part way through the pairs returns the controls built so far, with the
            ' device name written to the log.
            WriteMon("Error", "CAPIGetAllControls exception on VS Pairs with device: " & dv.HSName & " :" & ex.Message, "", 0, "HomeSeer", 0, True)
            Return ccList
        End Try

        Return ccList
    End Function


End Module
