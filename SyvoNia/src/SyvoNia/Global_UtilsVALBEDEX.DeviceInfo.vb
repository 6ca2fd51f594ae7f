' Supplies small string, number and list values for device pages, looking devices up by a
' reference passed as text and formatting their type, relationship, associated devices,
' categories, display priorities and history settings. Nearly every function wraps its work in Try
' and returns a neutral value ("", 0, False or an empty list) on a missing device, non-numeric
' reference or any exception. Bulk-edit checkbox state is worked out from per-session device and
' checked-ref lists. Init loads saved per-user filters from a JSON file into FiltersList and makes
' sure the current user has an entry.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Classes.Model.Devices
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk.Devices.Identification
Imports ZenmeTo
Imports HomeSeer.PluginSdk.Logging

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public NotInheritable Class functions

        ''' <summary>
        ''' Returns "Api &lt;ApiType&gt; " followed by subtype text, or "" if the reference is not
        ''' numeric, the device is missing or conversion throws.
        ''' </summary>
        Public Shared Function device_type_formatted(ByVal ref As String) As String
            'returns string of HSDeviceType
            Try
                ' The legacy HSDeviceType is converted to the SDK's modern TypeInfo so its Type,
                ' SubType and ApiType can be matched against the SDK enums.
                Dim tinfo As TypeInfo = PluginLegacyTypeUtil.ToModernType(GetDeviceByRef(CInt(ref)).HSDeviceType)
                Dim type As Integer = tinfo.Type
                Dim subtype As String = ""
                ' Each feature-type branch casts the numeric SubType to its matching enum so
                ' ToString prints a member name instead of a bare number.
                If type = HomeSeer.PluginSdk.Devices.Identification.EFeatureType.ThermostatStatus Then
                    Dim status As EThermostatStatusFeatureSubType = tinfo.SubType
                    subtype = "SubType " & status.ToString
                End If

                If type = HomeSeer.PluginSdk.Devices.Identification.EFeatureType.ThermostatControl Then
                    Dim control As EThermostatControlFeatureSubType = tinfo.SubType
                    subtype = "SubType " & control.ToString
                End If

                If type = HomeSeer.PluginSdk.Devices.Identification.EFeatureType.Media Then
                    Dim status As EMediaFeatureSubType = tinfo.SubType
                    subtype = "SubType " & status.ToString
                End If

                If type = HomeSeer.PluginSdk.Devices.Identification.EFeatureType.Energy Then
                    Dim status As EEnergyFeatureSubType = tinfo.SubType
                    subtype = "SubType " & status.ToString
                End If
                ' This branch runs last, so for a Generic API device it replaces whatever subtype
                ' text an earlier branch set, reporting the type as EDeviceType plus the raw
                ' SubType.
                If CInt(tinfo.ApiType) = HomeSeer.PluginSdk.Devices.Identification.EApiType.Generic Then
                    Dim generictype As EDeviceType = tinfo.Type
                    subtype = "Type " & generictype.ToString
                    subtype &= " SubType " & tinfo.SubType.ToString
                End If

                Return "Api " & tinfo.ApiType.ToString & " " & subtype

            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Maps the relationship name to a friendlier label; names other than Child and Parent_Root
        ''' are returned unchanged.
        ''' </summary>
        Public Shared Function device_relationship_formatted(ByVal ref As String) As String
            Try
                Dim s As String = GetDeviceByRef(CInt(ref)).HSRelationship.ToString
                If s = "Child" Then s = "Feature (Child)"
                If s = "Parent_Root" Then s = "Device (Root)"
                Return s
            Catch ex As Exception

                ' A bad reference or a missing device (null lookup) lands here, so the page shows
                ' "Unknown" instead of failing.
                Return "Unknown"
            End Try

        End Function

        ''' <summary>
        ''' Builds a comma-separated "Name (ref)" list of the device's associated devices, or ""
        ''' when there are none or the device can't be found.
        ''' </summary>
        Public Shared Function device_associated_devices_formatted(ByVal ref As String) As String
            Try
                Dim dt As DeviceClass = GetDeviceByRef(CInt(ref))
                If dt Is Nothing = False Then
                    If dt.HSAssociatedDevices_Count > 0 Then
                        Dim s As String = ""
                        For Each d As Integer In dt.HSAssociatedDevices
                            ' References below 1 are skipped. For refs {0, 12, 15} the result is
                            ' "NameA (12), NameB (15)", with no leading comma because the first
                            ' kept entry goes through the empty-string branch.
                            If d < 1 Then

                            ElseIf String.IsNullOrEmpty(s.Trim) Then
                                s = Scheduler.Global_Utils.DeviceName(d) & " (" & d.ToString & ")"
                            Else
                                s &= ", " & Scheduler.Global_Utils.DeviceName(d) & " (" & d.ToString & ")"
                            End If
                        Next
                        Return s
                    End If
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Hands back the web server's shared registration dictionary itself, so callers see and
        ''' can change the live set of registered include links.
        ''' </summary>
        Public Shared Function device_inc_pages() As Dictionary(Of String, WebPageDesc)
            Return Web_Server.gRegDeviceIncLinks
        End Function

        ''' <summary>
        ''' Returns "checked" for the bulk-edit "select all" box when the number of checked refs
        ''' equals every listed device plus all of their children.
        ''' </summary>
        Public Shared Function bulk_edit_all_checked(ByVal session_storage As String) As String
            Try
                Dim count As Integer
                For Each d As device In SessionsList(session_storage).Devices
                    ' Example: two devices with child_count 3 and 0 give 3 + 0 + 2 = 5, so the box
                    ' is checked only when checkedDevices holds 5 entries; only counts are
                    ' compared, not which refs they are.
                    count += d.child_count
                Next
                count += SessionsList(session_storage).Devices.Count
                ' An unknown session_storage key throws on the lookup and falls through to "".
                If count = SessionsList(session_storage).checkedDevices.Count Then Return "checked"
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Returns "checked" when this device's ref is in the session's checked set; a non-numeric
        ''' ref or unknown session yields "".
        ''' </summary>
        Public Shared Function bulk_device_checked(ByVal sref As String, ByVal session_storage As String) As String
            Try
                Dim ref As Integer = Convert.ToInt32(sref)
                If SessionsList(session_storage).checkedDevices.Contains(ref) Then Return "checked"
            Catch ex As Exception

            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Initialized is set before loading, so it stays True even if the filter file is missing
        ''' or unreadable.
        ''' </summary>
        Public Shared Sub Init()
            Initialized = True

            Try
                'load from filters_save.json
                Dim path As String = Global_Utils.FixPath(gExePath + "\Data\filters_save.json")
                If File.Exists(path) Then
                    Dim json As String = File.ReadAllText(path)
                    If Not Global_Utils.StringIsNullOrEmpty(json) Then
                        Dim settings As JsonSerializerSettings = New JsonSerializerSettings()
                        ' TypeNameHandling.Auto lets $type hints in the file pick the concrete
                        ' types stored inside each filterssave entry.
                        settings.TypeNameHandling = TypeNameHandling.Auto
                        Dim d As Concurrent.ConcurrentDictionary(Of String, filterssave) = JsonConvert.DeserializeObject(Of Concurrent.ConcurrentDictionary(Of String, filterssave))(json, settings)
                        ' A null result leaves the existing FiltersList untouched and is only
                        ' logged at debug level.
                        If d IsNot Nothing Then
                            FiltersList = d
                        Else
                            Global_Utils.WriteMon(ELogType.Debug, "HomeSeer", "Deserializing content of filters_save.json returned null")
                        End If
                    End If
                End If
            Catch ex As Exception
                Global_Utils.WriteMon(ELogType.Error, "HomeSeer", $"Exception while loading filters from filters_save.json - message  {ex.Message}")
            End Try

            'persistent filters per user
            'if no filters for this user yet, add new filters
            Try
                ' Runs even when loading failed, so the current user always gets a fresh
                ' filterssave; TryAdd simply does nothing if another thread added the key first.
                If Not FiltersList.ContainsKey(user) Then
                    Dim filters As New filterssave
                    filters.user = user
                    FiltersList.TryAdd(user, filters)
                End If
            Catch ex As Exception

            End Try

        End Sub
        ''' <summary>
        ''' Clears the referencing-device and group selections for every user's filters in memory
        ''' only; nothing is written back to filters_save.json here.
        ''' </summary>
        Public Shared Sub ResetAllEventFilters()
            'also reset filters
            'on new filter_show to avoid lots of empty devices/triggers
            Try
                For Each s As filterssave In FiltersList.Values
                    s.selected_referencing_devices.Clear()
                    s.selected_group_filter.Clear()
                Next
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Copies the category names of one device into a new list; a null array, non-numeric ref
        ''' or error all produce an empty list.
        ''' </summary>
        Public Shared Function categories(ByVal ref As String) As List(Of String)
            Dim list As New List(Of String)
            Try
                Dim sc() As String = gCategories.GetCategoriesForDevice(Convert.ToInt32(ref))
                If sc Is Nothing Then Return list
                For Each s As String In sc
                    list.Add(s)
                Next
                Return list
            Catch ex As Exception
            End Try
            Return list
        End Function
        ''' <summary>
        ''' Same copy as categories but for every category known to gCategories.
        ''' </summary>
        Public Shared Function allcategories() As List(Of String)
            Dim list As New List(Of String)
            Try
                Dim sc() As String = gCategories.GetAllCategories
                If sc Is Nothing Then Return list
                For Each s As String In sc
                    list.Add(s)
                Next
                Return list
            Catch ex As Exception
            End Try
            Return list
        End Function

        ''' <summary>
        ''' Looks through the device's associated devices for the one whose DisplayIndex equals
        ''' index and returns its DisplayType.
        ''' </summary>
        Public Shared Function device_display_priority_by_index(ByVal ref As String, ByVal index As Integer) As PriorityDisplayType
            Try
                Dim dt As DeviceClass = GetDeviceByRef(CInt(ref))
                If dt IsNot Nothing Then
                    If dt.HSAssociatedDevices IsNot Nothing Then
                        If dt.HSAssociatedDevices.Count > 0 Then
                            For Each c As Integer In dt.HSAssociatedDevices
                                ' If a child ref doesn't resolve, reading DisplayIndex throws,
                                ' which ends the whole search and drops to the fallback.
                                Dim d As DeviceClass = GetDeviceByRef(c)
                                If d.DisplayIndex = index Then
                                    Return d.DisplayType
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            ' False converts to 0, so the fallback is the enum's zero value when no child matches
            ' or anything fails.
            Return False
        End Function

        ''' <summary>
        ''' Like the by-index lookup, but matches a child by its ref; featureref is parsed with
        ''' CDbl, so non-numeric text throws and gives the zero-value fallback.
        ''' </summary>
        Public Shared Function device_display_priority_by_feature(ByVal ref As String, ByVal featureref As String) As PriorityDisplayType
            Try
                Dim dt As DeviceClass = GetDeviceByRef(CInt(ref))
                If dt IsNot Nothing Then
                    If dt.HSAssociatedDevices IsNot Nothing Then
                        If dt.HSAssociatedDevices.Count > 0 Then
                            For Each c As Integer In dt.HSAssociatedDevices
                                Dim d As DeviceClass = GetDeviceByRef(c)
                                If d.HSRef = CDbl(featureref) Then
                                    Return d.DisplayType
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns the device's current value; a missing device or error returns 0, which callers
        ''' can't tell apart from a real 0 value.
        ''' </summary>
        Public Shared Function device_value(ByVal ref As String) As Double
            Try
                Dim dt As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                If dt IsNot Nothing Then
                    Return dt.HSdevValue
                End If
            Catch ex As Exception
                ' Errors go to the console rather than the plugin log used elsewhere in this
                ' class.
                Console.WriteLine("Error in device_value " & ex.Message)
            End Try
            Return 0
        End Function

        Public Shared Function device_exists(ByVal ref As String) As Boolean
            Try
                If DeviceExists(Convert.ToInt32(ref)) Then Return True
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' bit is the numeric value of a dvMISC flag; returns "checked" so a page checkbox shows
        ''' whether that flag is set on the device.
        ''' </summary>
        Public Shared Function device_misc(ByVal ref As String, ByVal bit As String) As String
            Try
                Dim dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing Then
                    Dim flagh As UInt32 = Convert.ToUInt32(bit)
                    ' The UInt32 is converted to the enum without validation, so any number is
                    ' passed through to MISC_Check.
                    Dim flag As Enums.dvMISC = flagh
                    If dev.MISC_Check(Nothing, flag) Then Return "checked"
                    Return ""
                End If
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", $"Error in device_misc ref={ref} bit={bit} {ex.Message}")
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Returns the device's history mode as an integer, or 0 for a missing device or error.
        ''' </summary>
        Public Shared Function device_history_mode(ByVal ref As String) As Integer
            Try
                Dim dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing Then
                    Return CInt(dev.HistoryMode)
                End If
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", $"Error in device_history_mode ref={ref} {ex.Message}")
            End Try
            Return 0
        End Function

        Public Shared Function device_history_supported(ByVal ref As String) As Boolean
            Try
                ' The device is passed straight from the lookup, so Supports receives Nothing when
                ' the ref doesn't exist.
                Return DeviceHistoryRecorder.Supports(GetDeviceByRef(Convert.ToInt32(ref)))
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", $"Error in device_history_supported ref={ref} {ex.Message}")
            End Try
            Return False
        End Function

        ''' <summary>
        ''' A device counts as recording only when history is globally enabled, its mode is not None
        ''' and the recorder supports it.
        ''' </summary>
        Public Shared Function device_history_recording(ByVal ref As String) As Boolean
            Try
                ' Checking the global switch first skips the device lookup entirely when history
                ' is off.
                If Not gEnableHistory Then
                    Return False
                End If

                Dim dv As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                Return (dv IsNot Nothing AndAlso dv.HistoryMode <> eDeviceHistoryMode.None AndAlso DeviceHistoryRecorder.Supports(dv))
            Catch ex As Exception

            End Try
            Return False
        End Function

        Public Shared Function device_note(ByVal ref As String) As String
            Try
                Dim dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing Then
                    ' A null note becomes "" so the page never receives Nothing.
                    Return If(dev.HSUserNote, "")
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Builds location groups of devices that either record history now or already have rows in
        ''' the history database, with groups and devices sorted by name ignoring case.
        ''' </summary>
        Public Shared Function history_devices() As List(Of historydevicegroup)
            'a list of devices that have support for history storage
            'either because they support history, and/or history database contains their data
            Dim fullhistorydevices As New List(Of historydevicegroup)
            Try
                'get devices that have history recorded but not own history
                Dim external_devices As New HashSet(Of Integer)
                ' Refs with stored history are gathered first so a device with recording turned
                ' off still appears when old data exists.
                If HSDBHistory IsNot Nothing Then
                    For Each d As Integer In HSDBHistory.GetRefsWithHistory
                        external_devices.Add(d)
                    Next
                End If

                'sort by location1,2 name
                Dim tempdevicegroup As New SortedDictionary(Of String, historydevicegroup)(StringComparer.CurrentCultureIgnoreCase)
                For Each kvp As DictionaryEntry In DeviceListSL
                    Dim device As DeviceClass = TryCast(kvp.Value, DeviceClass)

                    If device IsNot Nothing Then
                        ' recording needs both a mode other than None and recorder support;
                        ' history_stored alone is enough to list the device.
                        Dim supports_history As Boolean = (device.HistoryMode <> eDeviceHistoryMode.None AndAlso DeviceHistoryRecorder.Supports(device))
                        Dim history_stored As Boolean = external_devices.Contains(device.HSRef)
                        If supports_history OrElse history_stored Then
                            Dim location As String
                            ' bLocationFirst picks which location level leads the group label.
                            If bLocationFirst Then
                                location = device.HSLocation & " - " & device.HSLocation2
                            Else
                                location = device.HSLocation2 & " - " & device.HSLocation
                            End If
                            ' Every dash is removed before the emptiness test, so with both
                            ' locations blank the label " - " trims to "" and the group becomes
                            ' "(no location)".
                            Dim location_trimmed = location.Replace("-", "").Trim
                            If StringIsNullOrEmpty(location_trimmed) Then location = "(no location)"

                            Dim group As historydevicegroup = Nothing
                            ' Groups are keyed by the full label in a culture-aware,
                            ' case-insensitive SortedDictionary, so "Kitchen - A" and "kitchen -
                            ' a" share one group and groups come out alphabetically.
                            If Not tempdevicegroup.TryGetValue(location, group) Then
                                group = New historydevicegroup
                                group.label = location
                                tempdevicegroup.Add(location, group)
                            End If

                            Dim d As New historydevice
                            d.ref = device.HSRef
                            d.recording = supports_history
                            d.name = device.HSName
                            ' A child feature with exactly one associated device is named
                            ' "ParentName - FeatureName" so identical feature names under
                            ' different parents can be told apart.
                            If device.HSRelationship = Enums.eRelationship.Child AndAlso device.HSAssociatedDevices IsNot Nothing AndAlso device.HSAssociatedDevices.Count = 1 Then
                                Dim d2 = Scheduler.Global_Utils.GetDeviceByRef(device.HSAssociatedDevices(0))
                                If d2 IsNot Nothing Then
                                    If StringIsNullOrEmpty(d2.HSName) = False Then d.name = d2.HSName & " - " & device.HSName
                                End If
                            End If
                            ' Devices with no usable name fall back to "Ref <number>", e.g. "Ref
                            ' 42".
                            If StringIsNullOrEmpty(d.name) Then d.name = "Ref " & device.HSRef.ToString

                            ' The full name includes the root device; if it comes back empty the
                            ' short name is reused.
                            d.full = Scheduler.Global_Utils.DeviceName(device, True, False, False)
                            If StringIsNullOrEmpty(d.full) Then d.full = d.name


                            group.devices.Add(d)

                        End If
                    End If
                Next

                ' Groups are only copied into the result here, so an exception while scanning
                ' devices returns an empty list, while one during sorting returns the groups added
                ' so far.
                For Each g As historydevicegroup In tempdevicegroup.Values
                    g.devices.Sort(Function(a, b)
                                       Return String.Compare(a.name, b.name, StringComparison.CurrentCultureIgnoreCase)
                                   End Function)
                    fullhistorydevices.Add(g)
                Next

            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", $"Error in history_devices {ex.Message}")
            End Try
            Return fullhistorydevices
        End Function

        ''' <summary>
        ''' Negative days-to-keep values come back as "", leaving the form field blank instead of
        ''' showing a negative number.
        ''' </summary>
        Public Shared Function device_history_days(ByVal ref As String) As String
            Try
                Dim dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing AndAlso dev.HistoryDaysToKeep >= 0 Then
                    Return dev.HistoryDaysToKeep.ToString
                End If
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", $"Error in device_history_days ref={ref} {ex.Message}")
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Same rule as device_history_days: a negative minimum interval in milliseconds is shown
        ''' as "".
        ''' </summary>
        Public Shared Function device_history_interval(ByVal ref As String) As String
            Try
                Dim dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing AndAlso dev.HistoryMinIntervalMs >= 0 Then
                    Return dev.HistoryMinIntervalMs.ToString
                End If
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", $"Error in device_history_interval ref={ref} {ex.Message}")
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Reads any property by name through CallByNameLocal with a Get call, so prop_name must be
        ''' an exact property of the device's runtime type; an unknown name throws and is logged.
        ''' </summary>
        Public Shared Function device_prop(ByVal ref As String, ByVal prop_name As String) As String
            Try
                Dim dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing Then
                    Return CStr(CallByNameLocal(dev, dev.GetType, prop_name, CallType.Get, New Object() {Nothing}))
                End If
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", $"Error in device_prop ref={ref} prop_name={prop_name} {ex.Message}")
            End Try
            Return ""
        End Function

        Public Shared Function device_version(ByVal ref As String) As Double
            Try
                Dim dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing Then
                    ' Nothing for a Double return is 0, so a missing device or error reports
                    ' version 0.
                    Return dev.Version
                End If
            Catch ex As Exception

            End Try
            Return Nothing

        End Function

        ''' <summary>
        ''' Forwards the optional flags to DeviceName, always passing False for its third argument.
        ''' </summary>
        Public Shared Function device_name_full(ByVal sref As String, Optional include_root As Boolean = False, Optional exclude_location As Boolean = False) As String
            Try
                Dim ref As Integer = Convert.ToInt32(sref)
                Dim dv As DeviceClass = GetDeviceByRef(ref)
                If dv IsNot Nothing Then Return DeviceName(dv, include_root, False, exclude_location)
            Catch ex As Exception

            End Try
            Return ""
        End Function
        Public Shared Function on_hsmobile() As Boolean
            Try
                ' Contains is case-sensitive, and a Nothing user_agent throws, which the Catch
                ' turns into False.
                If user_agent.Contains("obberio") Then Return True

            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' Backed by a shared field, so one message is held for all requests rather than per user.
        ''' </summary>
        Public Shared Property error_page_message() As String
            Get
                Return _error_page_message
            End Get
            Set(ByVal Value As String)
                _error_page_message = Value
            End Set
        End Property
        Public Shared Function is_mobile_browser() As Boolean
            Try
                ' Or evaluates all three checks; any one case-sensitive substring match counts as
                ' a mobile browser.
                If user_agent.Contains("Android") Or user_agent.Contains("iPhone") Or user_agent.Contains("Mobile") Then Return True
            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' Any exception from the licence query is treated as unlicensed.
        ''' </summary>
        Public Shared Function hs_licensed() As Boolean
            Try
                If hsiface.IsLicensed Then Return True
            Catch ex As Exception

            End Try
            Return False
        End Function

    End Class

End Module
End Namespace
