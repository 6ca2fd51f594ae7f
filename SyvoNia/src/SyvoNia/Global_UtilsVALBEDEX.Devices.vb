Imports HomeSeerAPI

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public NotInheritable Class functions

        Private Shared _cancel_devices As Boolean

        ''' <summary>
        ''' The device sort chosen by the current user, kept with the user's saved filters.
        ''' </summary>
        Public Shared Property sort_mode_current As sort_mode
            Get
                Try
                    Return FiltersList(user).SortDevices
                Catch ex As Exception
                End Try
                Return sort_mode.sort_on_device_asc
            End Get
            Set(value As sort_mode)
                Try
                    FiltersList(user).SortDevices = value
                Catch ex As Exception
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Stops a device list build in progress; the session keeps its previous list.
        ''' </summary>
        Public Shared Sub cancel_devices()
            _cancel_devices = True
        End Sub

        ''' <summary>
        ''' The device list of current_session: root devices with their features, marked against the
        ''' user's filters (locations, categories, filter chips, live filter) and sorted by mode.
        ''' Without refresh an existing list is returned as it is.
        ''' </summary>
        Public Shared Function devices(ByVal mode As sort_mode, ByVal refresh As Boolean) As List(Of device)
            Dim session As String = current_session
            If session Is Nothing Then session = ""
            Dim si As SessionItem = Nothing
            If Not SessionsList.TryGetValue(session, si) OrElse si Is Nothing Then
                si = SessionsList.GetOrAdd(session, New SessionItem)
            End If
            If Not refresh AndAlso si.Devices IsNot Nothing Then Return si.Devices

            Dim list As New List(Of device)
            Dim total As Integer
            _cancel_devices = False
            si.DevicesBuilding = True
            Try
                For Each kvp As DictionaryEntry In Scheduler.Global_Lists.DeviceListSL
                    If _cancel_devices Then
                        If si.Devices Is Nothing Then si.Devices = New List(Of device)
                        Return si.Devices
                    End If
                    Dim dv As Scheduler.Classes.DeviceClass = kvp.Value
                    If dv Is Nothing OrElse dv.HSRelationship = Enums.eRelationship.Child Then Continue For
                    Dim d As New device
                    d.ref = dv.HSRef
                    d.primary_ref = dv.HSRef
                    d.name = dv.HSName
                    d.full_name = device_name_full(dv.HSRef.ToString)
                    d.location = dv.HSLocation
                    d.location2 = dv.HSLocation2
                    d.status = status_text(dv.HSRef.ToString)
                    d.status_short = status_text_short(dv.HSRef.ToString)
                    d.status_image = status_image_file(dv.HSRef.ToString)
                    d.version = dv.Version
                    d.last_change = last_change_date(dv.HSRef.ToString)
                    d.marked_hidden = dv.dvMISC_Check(Enums.dvMISC.HIDDEN)
                    d.has_controls = dv.ButtonScriptsCount > 0 OrElse (dv.VSPairs.GetControlPairs IsNot Nothing AndAlso dv.VSPairs.GetControlPairs.Count > 0)
                    Dim type_info = ZenmeTo.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)
                    d.device_api = type_info.ApiType
                    d.edevice_type = type_info.Type
                    d.device_sub_type = type_info.SubType
                    d.filter_match_root = device_matches_filters(dv)

                    If dv.HSAssociatedDevices IsNot Nothing Then
                        Dim feats As New List(Of Scheduler.Classes.DeviceClass)
                        For Each cref As Integer In dv.HSAssociatedDevices
                            Dim cd As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(cref)
                            If cd IsNot Nothing Then feats.Add(cd)
                        Next
                        For Each cd In feats.OrderBy(Function(f) f.DisplayIndex)
                            Dim c As New child
                            c.ref = cd.HSRef
                            c.name = cd.HSName
                            c.name_short = cd.HSName
                            c.full_name = device_name_full(cd.HSRef.ToString)
                            c.location = cd.HSLocation
                            c.location2 = cd.HSLocation2
                            c.status = status_text(cd.HSRef.ToString)
                            c.status_short = status_text_short(cd.HSRef.ToString)
                            c.status_image = status_image_file(cd.HSRef.ToString)
                            c.version = cd.Version
                            c.last_change = cd.HSLast_Change
                            c.marked_hidden = cd.dvMISC_Check(Enums.dvMISC.HIDDEN)
                            c.has_controls = cd.ButtonScriptsCount > 0 OrElse (cd.VSPairs.GetControlPairs IsNot Nothing AndAlso cd.VSPairs.GetControlPairs.Count > 0)
                            c.vspairs = cd.VSPairs.GetAllPairs
                            c.display_type = cd.DisplayType
                            c.display_index = cd.DisplayIndex
                            c.filter_match_child = device_matches_filters(cd)
                            d.children.Add(c)
                            d.DisplayPriority.Add(New Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard With {.Ref = cd.HSRef, .DisplayType = cd.DisplayType})
                        Next
                    End If
                    d.child_count = d.children.Count
                    d.DisplayPriorityCount = d.DisplayPriority.Count
                    d.DisplayPriorityTemp = New List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
                    For Each p In d.DisplayPriority
                        d.DisplayPriorityTemp.Add(New Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard With {.Ref = p.Ref, .DisplayType = p.DisplayType})
                    Next
                    total += 1 + d.child_count
                    list.Add(d)
                Next

                ' Even modes ascend and odd modes descend on the same key.
                Dim key As Func(Of device, String)
                Select Case mode
                    Case sort_mode.sort_on_location2_asc, sort_mode.sort_on_location2_dec
                        key = Function(x) x.location2 & Chr(1) & x.location & Chr(1) & x.name
                    Case sort_mode.sort_on_location_asc, sort_mode.sort_on_location_dec
                        key = Function(x) x.location & Chr(1) & x.location2 & Chr(1) & x.name
                    Case sort_mode.sort_on_last_change_asc, sort_mode.sort_on_last_change_dec
                        key = Function(x) x.last_change.ToString("yyyyMMddHHmmssfff")
                    Case Else
                        key = Function(x) x.name & Chr(1) & x.location & Chr(1) & x.location2
                End Select
                If (CInt(mode) And 1) = 1 Then
                    list = list.OrderByDescending(key, StringComparer.OrdinalIgnoreCase).ToList
                Else
                    list = list.OrderBy(key, StringComparer.OrdinalIgnoreCase).ToList
                End If

                si.Devices = list
                si.TotalDevicesFeatures = total
            Catch ex As Exception
                Console.WriteLine("Error building device list in devices " & ex.Message)
                If si.Devices Is Nothing Then si.Devices = list
            Finally
                si.DevicesBuilding = False
            End Try
            Return si.Devices
        End Function

        ''' <summary>
        ''' True when the device passes the user's location, category and chip filters and the live
        ''' filter. Chips of one kind are alternatives (refnum=12, refnum=15); different kinds must all
        ''' match. Hidden devices fail while gHideDevices is set.
        ''' </summary>
        Private Shared Function device_matches_filters(dv As Scheduler.Classes.DeviceClass) As Boolean
            Try
                If gHideDevices AndAlso dv.dvMISC_Check(Enums.dvMISC.HIDDEN) Then Return False
                Dim locs = selected_location()
                If locs.Count > 0 AndAlso Not locs.Contains(dv.HSLocation) Then Return False
                Dim locs2 = selected_location2()
                If locs2.Count > 0 AndAlso Not locs2.Contains(dv.HSLocation2) Then Return False
                Dim cats = selected_category()
                If cats.Count > 0 AndAlso Not categories(dv.HSRef.ToString).Intersect(cats).Any Then Return False

                Dim kinds As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
                For Each chip As String In selected_filter(False)
                    If chip Is Nothing Then Continue For
                    If Not chip.Contains("=") Then chip = "any=" & chip
                    Dim kind As String = chip.Substring(0, chip.IndexOf("=")).ToLower
                    Dim value As String = chip.Substring(chip.IndexOf("=") + 1).Trim
                    Dim hit As Boolean
                    Select Case kind
                        Case "refnum" : hit = (value = dv.HSRef.ToString)
                        Case "name" : hit = text_has(dv.HSName, value)
                        Case "category" : hit = categories(dv.HSRef.ToString).Any(Function(c) String.Equals(c, value, StringComparison.OrdinalIgnoreCase))
                        Case "status" : hit = text_has(status_text_no_html(dv.HSRef.ToString), value)
                        Case "address" : hit = text_has(dv.HSAddress, value)
                        Case "any" : hit = device_text_has(dv, value)
                        Case Else
                            If gLocLabel IsNot Nothing AndAlso kind = gLocLabel.ToLower Then
                                hit = text_has(dv.HSLocation, value)
                            ElseIf gLocLabel2 IsNot Nothing AndAlso kind = gLocLabel2.ToLower Then
                                hit = text_has(dv.HSLocation2, value)
                            Else
                                hit = device_text_has(dv, value)
                            End If
                    End Select
                    If Not kinds.ContainsKey(kind) Then kinds(kind) = False
                    If hit Then kinds(kind) = True
                Next
                If kinds.ContainsValue(False) Then Return False

                Dim live As String = get_live_filter()
                If Not String.IsNullOrEmpty(live) AndAlso Not device_text_has(dv, live) Then Return False
                Return True
            Catch ex As Exception
            End Try
            Return True
        End Function

        Private Shared Function text_has(text As String, value As String) As Boolean
            If text Is Nothing Then Return False
            Return text.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        Private Shared Function device_text_has(dv As Scheduler.Classes.DeviceClass, value As String) As Boolean
            Return text_has(dv.HSName, value) OrElse text_has(dv.HSLocation, value) OrElse text_has(dv.HSLocation2, value) OrElse
                text_has(dv.HSAddress, value) OrElse text_has(dv.HSRef.ToString, value) OrElse text_has(status_text_no_html(dv.HSRef.ToString), value)
        End Function

    End Class
End Module
End Namespace
