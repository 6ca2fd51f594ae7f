' Builds the device, feature and status data that web pages and templates read from the
' scheduler's in-memory device list and the CAPI status and control calls.
' root_devices_by_location returns top-level devices with their features nested and sorted.
' child_devices returns the flat, display-ordered feature list for one device. The remaining
' helpers each take a device ref, usually as a string, and return one formatted value: a status
' image, status text, last-change time or voice name. Nearly every helper catches its own
' exceptions and returns an empty string, an empty list or Date.MinValue, so callers never see a
' throw.
Imports System.Runtime.Serialization.Formatters.Binary
Imports Scheduler.Global_Vars2
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports ZenmeTo

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX
    Partial Public Class functions

        ''' <summary>
        ''' Returns every device whose relationship is Parent_Root, Standalone or Not_Set, each with
        ''' its associated devices nested in features. Child devices only appear nested under a root
        ''' and never as top-level entries.
        ''' </summary>
        Public Shared Function root_devices_by_location() As List(Of devicedesc)
            Dim devices As New List(Of devicedesc)
            Dim dev As Scheduler.Classes.DeviceClass
            Try
                For Each kvp As DictionaryEntry In Scheduler.Global_Lists.DeviceListSL
                    dev = kvp.Value
                    ' Not_Set is accepted along with roots and standalone devices, so devices with
                    ' no relationship recorded still appear at the top level.
                    If dev.HSRelationship = Enums.eRelationship.Parent_Root Or dev.HSRelationship = Enums.eRelationship.Standalone Or dev.HSRelationship = Enums.eRelationship.Not_Set Then
                        Dim current_devicedc As New devicedesc
                        Dim cpv() As VSVGPairs.VSPair = dev.VSPairs.GetControlPairs
                        current_devicedc.location = dev.HSLocation
                        current_devicedc.location2 = dev.HSLocation2
                        current_devicedc.ref = dev.HSRef
                        current_devicedc.relationship = dev.HSRelationship
                        current_devicedc.name = dev.HSName
                        current_devicedc.linked_device = dev.HSLinkedDevice
                        current_devicedc.version = dev.Version
                        ' has_controls is set when the device has button scripts or at least one
                        ' control pair. When it has neither, the field is left at its default.
                        If dev.ButtonScriptsCount > 0 Then current_devicedc.has_controls = True
                        If Not (cpv Is Nothing) Then
                            If cpv.Count > 0 Then current_devicedc.has_controls = True
                        End If

                        ' The legacy device type is converted to the modern API type, type and
                        ' subtype. A root whose API type comes back as Device is stored as
                        ' Feature, so Device never appears in device_api for these entries.
                        Dim type_info = PluginLegacyTypeUtil.ToModernType(dev.HSDeviceType)
                        current_devicedc.device_api = type_info.ApiType
                        If current_devicedc.device_api = HomeSeer.PluginSdk.Devices.Identification.EApiType.Device Then
                            current_devicedc.device_api = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature
                        End If
                        current_devicedc.edevice_type = type_info.Type
                        current_devicedc.device_sub_type = type_info.SubType

                        devices.Add(current_devicedc)

                        ' Associated refs that no longer resolve to a device are skipped. Nested
                        ' entries get the same location, name, ref and has_controls fields as the
                        ' root, but no API type or subtype.
                        If Not dev.HSAssociatedDevices Is Nothing Then
                            If dev.HSAssociatedDevices.Count > 0 Then
                                For Each assoc_device_ref As Integer In dev.HSAssociatedDevices
                                    Dim assoc_device As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(assoc_device_ref)
                                    If Not assoc_device Is Nothing Then
                                        Dim cur_sub_c_d As New devicedesc
                                        Dim sub_cpv() As VSVGPairs.VSPair = assoc_device.VSPairs.GetControlPairs
                                        If Not sub_cpv Is Nothing Then
                                            If sub_cpv.Count > 0 Then cur_sub_c_d.has_controls = True
                                        End If
                                        If assoc_device.ButtonScriptsCount > 0 Then cur_sub_c_d.has_controls = True
                                        cur_sub_c_d.location = assoc_device.HSLocation
                                        cur_sub_c_d.location2 = assoc_device.HSLocation2
                                        cur_sub_c_d.ref = assoc_device.HSRef
                                        cur_sub_c_d.relationship = assoc_device.HSRelationship
                                        cur_sub_c_d.name = assoc_device.HSName
                                        cur_sub_c_d.linked_device = assoc_device.HSLinkedDevice
                                        cur_sub_c_d.version = assoc_device.Version
                                        current_devicedc.features.Add(cur_sub_c_d)
                                    End If
                                Next
                                ' Features are sorted by name with ordinal-culture CompareTo. A
                                ' feature with a Nothing name sorts before every named one, and
                                ' two unnamed features compare equal.
                                current_devicedc.features.Sort(Function(x As devicedesc, y As devicedesc)
                                                                   If x.name Is Nothing AndAlso y.name Is Nothing Then
                                                                       Return 0
                                                                   ElseIf x.name Is Nothing Then
                                                                       Return -1
                                                                   ElseIf y.name Is Nothing Then
                                                                       Return 1
                                                                   Else
                                                                       Return x.name.CompareTo(y.name)
                                                                   End If
                                                               End Function)
                            End If
                        End If
                    End If
                Next
                ' bLocationFirst picks which location field leads the sort key. Only the leading
                ' field is checked for Nothing, and such entries go first. The other parts are
                ' joined with &, which treats Nothing as empty. For example, location "Kitchen",
                ' location2 "Main" and name "Lamp" give the key "KitchenMainLamp" when location
                ' comes first, or "MainKitchenLamp" otherwise.
                If Scheduler.Global_Vars.bLocationFirst = True Then
                    devices.Sort(Function(x As devicedesc, y As devicedesc)
                                     If x.location Is Nothing AndAlso y.location Is Nothing Then
                                         Return 0
                                     ElseIf x.location Is Nothing Then
                                         Return -1
                                     ElseIf y.location Is Nothing Then
                                         Return 1
                                     Else
                                         Return (x.location & x.location2 & x.name).CompareTo(y.location & y.location2 & y.name)
                                     End If
                                 End Function)
                Else
                    devices.Sort(Function(x As devicedesc, y As devicedesc)
                                     If x.location2 Is Nothing AndAlso y.location2 Is Nothing Then
                                         Return 0
                                     ElseIf x.location2 Is Nothing Then
                                         Return -1
                                     ElseIf y.location2 Is Nothing Then
                                         Return 1
                                     Else
                                         Return (x.location2 & x.location & x.name).CompareTo(y.location2 & y.location & y.name)
                                     End If
                                 End Function)
                End If
                ' On an exception the catch only logs to the console, and the list built up to
                ' that point is returned unsorted.
                Return devices
            Catch ex As Exception
                Console.WriteLine("Error building device list in root_devices_by_location " & ex.Message)
            End Try
            Return devices
        End Function

        ''' <summary>
        ''' Returns the features shown for one device. The optional flags decide whether features
        ''' without controls are dropped, whether a device with no children stands in as its own
        ''' single entry, and whether the root itself is added after its children.
        ''' </summary>
        Public Shared Function child_devices(ByVal ref As String, Optional ByVal with_controls_only As Boolean = False, Optional ByVal include_standalone As Boolean = False, Optional ByVal include_root_if_has_controls As Boolean = False, Optional ByVal include_root_if_has_values As Boolean = False, Optional ByVal always_include_root As Boolean = False) As List(Of devicedesc)
            Dim c_list As New List(Of devicedesc)
            Try
                Dim pac As List(Of HomeSeerAPI.CAPI.CAPIControl)
                Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)
                If dv Is Nothing Then Return c_list
                ' When the ref is a child, its first associated ref is used as the root.
                ' Everything below then works on that root, so a child ref and its root ref give
                ' the same list.
                If dv.HSRelationship = Enums.eRelationship.Child Then dv = Scheduler.Global_Utils.GetDeviceByRef(dv.HSAssociatedDevices(0))
                If Not dv Is Nothing Then
                    ' The root stands in as its own child only when its associated list is missing
                    ' or empty and include_standalone is set. In every other case the children
                    ' loop below runs, and an empty or missing list there adds nothing but the root rules.
                    If (dv.HSAssociatedDevices Is Nothing OrElse dv.HSAssociatedDevices.Count = 0) AndAlso include_standalone = True Then
                        'no children, use root as child
                        Dim build_device As Boolean = True
                        If with_controls_only = True Then
                            'check if root has valid controls
                            pac = CAPICode.CAPIGetAllControls(dv, True)
                            If pac Is Nothing OrElse pac.Count = 0 Then build_device = False
                        End If
                        If build_device = True Then
                            Dim current_devicedc As New devicedesc
                            current_devicedc.location = dv.HSLocation
                            current_devicedc.location2 = dv.HSLocation2
                            current_devicedc.ref = dv.HSRef
                            current_devicedc.relationship = dv.HSRelationship
                            current_devicedc.name = dv.HSName
                            current_devicedc.linked_device = dv.HSLinkedDevice
                            current_devicedc.vspairs = dv.VSPairs.GetAllPairs
                            current_devicedc.vgpairs = dv.VGPairs.GetAllPairs
                            current_devicedc.display_index = dv.DisplayIndex
                            c_list.Add(current_devicedc)
                        End If
                    Else
                        'build the list of children
                        If Not dv.HSAssociatedDevices Is Nothing Then
                            ' Each associated ref is resolved on its own. Refs that no longer
                            ' resolve are skipped, as are features without controls when
                            ' with_controls_only is set.
                            For Each i As Integer In dv.HSAssociatedDevices
                                Dim cd As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(i)
                                If Not cd Is Nothing Then
                                    If with_controls_only = True Then
                                        pac = CAPICode.CAPIGetAllControls(cd, True)
                                        If pac Is Nothing Then Continue For
                                        If pac.Count = 0 Then Continue For
                                    End If
                                    Dim current_devicedc As New devicedesc
                                    current_devicedc.location = cd.HSLocation
                                    current_devicedc.location2 = cd.HSLocation2
                                    current_devicedc.ref = cd.HSRef
                                    current_devicedc.relationship = cd.HSRelationship
                                    current_devicedc.name = cd.HSName
                                    current_devicedc.vspairs = cd.VSPairs.GetAllPairs
                                    current_devicedc.vgpairs = cd.VGPairs.GetAllPairs
                                    current_devicedc.display_index = cd.DisplayIndex
                                    c_list.Add(current_devicedc)
                                End If
                            Next
                        End If

                        ' The root-inclusion flags are checked in priority order:
                        ' always_include_root first, then include_root_if_has_controls.
                        ' include_root_if_has_values is consulted only when both of those are
                        ' False. When the controls flag is set but the root has no controls, the
                        ' values test is not tried.
                        If always_include_root = True Or include_root_if_has_controls = True Or include_root_if_has_values = True Then
                            'should we include the root device
                            Dim include_root As Boolean = False
                            If always_include_root = True Then
                                include_root = True
                            Else
                                If include_root_if_has_controls = True Then
                                    pac = CAPICode.CAPIGetAllControls(dv, True)
                                    If Not pac Is Nothing Then
                                        If pac.Count > 0 Then include_root = True
                                    End If
                                Else
                                    ' The values test adds the root's status-pair count to its
                                    ' graphic-pair count. For example, 0 status pairs and 2
                                    ' graphic pairs give 2, so the root is included.
                                    Dim tca As Integer = dv.VSPairs.CountStatus + dv.VGPairs.Count
                                    If tca > 0 Then include_root = True
                                End If
                            End If

                            If include_root = True Then
                                Dim current_devicedc As New devicedesc
                                current_devicedc.location = dv.HSLocation
                                current_devicedc.location2 = dv.HSLocation2
                                current_devicedc.ref = dv.HSRef
                                current_devicedc.relationship = dv.HSRelationship
                                current_devicedc.name = dv.HSName
                                current_devicedc.vspairs = dv.VSPairs.GetAllPairs
                                current_devicedc.vgpairs = dv.VGPairs.GetAllPairs
                                current_devicedc.display_index = dv.DisplayIndex
                                c_list.Add(current_devicedc)
                            End If
                        End If
                    End If
                End If

                Try
                    ' OrderBy sorts by display_index and keeps the original order for equal
                    ' indexes, so a root added last stays after children with the same index. If
                    ' ordering throws, the unsorted list is returned.
                    Return c_list.OrderBy(Function(e) e.display_index).ToList
                Catch ex As Exception
                    Console.WriteLine("Error ordering features in child_devices " & ex.Message)
                End Try

                Return c_list
            Catch ex As Exception
                Console.WriteLine("Error in child_devices " & ex.Message)
            End Try
            Return c_list
        End Function

        ''' <summary>
        ''' Lists the EControlUse members whose numeric value is below 1000 as name/value pairs,
        ''' with the value as a decimal string. The order follows Enum.GetValues, which is ascending
        ''' by value.
        ''' </summary>
        Public Shared Function control_use_values() As List(Of NameValue)
            Dim ret As New List(Of NameValue)
            Dim nv As NameValue
            Try
                For Each en In [Enum].GetValues(GetType(EControlUse))
                    Dim cu As EControlUse = en
                    nv = New NameValue
                    Dim num_val As Integer = cu
                    If num_val < 1000 Then
                        nv.Name = cu.ToString
                        nv.Value = CStr(num_val)
                        ret.Add(nv)
                    End If
                Next
            Catch ex As Exception

            End Try
            Return ret
        End Function

        ''' <summary>
        ''' The status list begins with a fixed "Not Specified" entry with value "0", followed by
        ''' EControlUse members above 1000. A member equal to exactly 1000 is in neither this list
        ''' nor the control list.
        ''' </summary>
        Public Shared Function status_use_values() As List(Of NameValue)
            Dim ret As New List(Of NameValue)
            Dim nv As NameValue
            Try
                nv = New NameValue
                nv.Name = "Not Specified"
                nv.Value = CStr(0)
                ret.Add(nv)
                For Each en In [Enum].GetValues(GetType(EControlUse))
                    Dim cu As EControlUse = en
                    nv = New NameValue
                    Dim num_val As Integer = cu
                    If num_val > 1000 Then
                        nv.Name = cu.ToString
                        nv.Value = CStr(num_val)
                        ret.Add(nv)
                    End If
                Next
            Catch ex As Exception

            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Casts the integer straight to EControlUse without checking that it is defined. A number
        ''' with no named member comes back from ToString as its digits rather than a name.
        ''' </summary>
        Public Shared Function control_use_string(ByVal value As Integer) As String
            Try
                Dim cu As EControlUse = Nothing
                cu = value
                Return cu.ToString
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Returns the web path of the device's current status image. An empty image path falls
        ''' back to the nostatus image. A query string is removed, for example "/images/a.png?x=1"
        ''' becomes "/images/a.png".
        ''' </summary>
        Public Shared Function status_image_file(ByVal sref As String) As String
            Try
                Dim pDv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(CInt(sref))
                If Not pDv Is Nothing Then
                    Dim s As String = CAPICode.CAPIGetStatus(pDv.HSRef).ImageFile
                    If s = "" Then
                        s = "/images/HomeSeer/status/nostatus.gif"
                    End If
                    If s.Contains("?") Then
                        s = s.Substring(0, s.IndexOf("?"))
                    End If
                    ' The web path is checked on disk under the html folder next to gExePath. When
                    ' no such file exists, the nostatus path is returned instead of the missing
                    ' one.
                    Dim imgf As String = Global_Utils.FixPath(gExePath & "\html\" & s)
                    If Not IO.File.Exists(imgf) Then
                        s = "/images/HomeSeer/status/nostatus.gif"
                    End If
                    ' The returned value is the web path, not the disk path built for the
                    ' existence check.
                    Return s
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Wraps the status image in an img tag of size by size pixels. Unlike status_image_file,
        ''' it keeps any query string and does not check that the file exists.
        ''' </summary>
        Public Shared Function status_image(ByVal sref As String, ByVal size As Integer) As String
            Try
                Dim pDv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(CInt(sref))
                If Not pDv Is Nothing Then
                    Dim s As String = CAPICode.CAPIGetStatus(pDv.HSRef).ImageFile
                    If s = "" Then
                        s = "/images/HomeSeer/status/nostatus.gif"
                    End If
                    Return "<img src='" & s & "' width='" & size.ToString & "' height='" & size.ToString & "'>"
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Returns the plain Status string from CAPI status, ignoring StatusHTML. A non-numeric ref
        ''' makes CInt throw, and the result is then an empty string.
        ''' </summary>
        Public Shared Function status_text_no_html(ByVal sref As String) As String
            Try
                Dim pDv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(CInt(sref))
                Dim sb As New Text.StringBuilder
                If Not pDv Is Nothing Then Return CAPICode.CAPIGetStatus(pDv.HSRef).Status
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Prefers StatusHTML and falls back to plain Status when StatusHTML is empty. For a
        ''' missing device, or when the lookup throws, the function reaches its end without a
        ''' Return, which yields Nothing for a String.
        ''' </summary>
        Public Shared Function status_text(ByVal sref As String) As String
            Try
                Dim pDv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(CInt(sref))
                Dim sb As New Text.StringBuilder
                If Not pDv Is Nothing Then
                    With CAPICode.CAPIGetStatus(pDv.HSRef)
                        Dim stext As String = .Status
                        If .StatusHTML <> "" Then
                            Return .StatusHTML
                        Else
                            Return .Status
                        End If
                    End With
                End If
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Uses status_text, which may return HTML, and cuts anything over 15 characters to the
        ''' first 15 plus "...". For example, a 20-character status becomes 18 characters.
        ''' </summary>
        Public Shared Function status_text_short(ByVal sref As String) As String
            Dim s As String = String.Empty
            Try
                s = status_text(sref)
                If s.Length > 15 Then
                    s = s.Substring(0, 15) & "..."
                End If
            Catch ex As Exception

            End Try
            Return s
        End Function

        ''' <summary>
        ''' A ref with no device makes the HSAddress access throw, and the catch then returns an
        ''' empty string.
        ''' </summary>
        Public Shared Function device_address(ByVal ref As Integer) As String
            Try
                Dim pdv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)
                Return pdv.HSAddress
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Returns a voice name only when the device has the AUTO_VOICE_COMMAND misc flag. The name
        ''' is the explicit voice command, or the device name when that is empty. Otherwise the
        ''' result is an empty string.
        ''' </summary>
        Public Shared Function device_enabled_for_voice(ByVal sref As String) As String
            Try
                Dim pDv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(CInt(sref))
                If Not pDv Is Nothing Then
                    If pDv.dvMISC_Check(Enums.dvMISC.AUTO_VOICE_COMMAND) Then
                        Dim s As String = pDv.HSVoiceCommand
                        If s = "" Then
                            s = pDv.HSName
                        End If
                        Return s
                    End If
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' For a Parent_Root the time shown is the newest change among the root and all its
        ''' resolvable children. Any other relationship uses only the device's own time. An empty
        ''' string from FormatDate is shown as "Never".
        ''' </summary>
        Public Shared Function last_change(ByVal sref As String) As String
            Dim ret As String = ""
            Try
                Dim pDv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(CInt(sref))
                If Not pDv Is Nothing Then
                    Dim dt = pDv.HSLast_Change
                    If pDv.HSRelationship <> Enums.eRelationship.Child Then
                        If pDv.HSRelationship = Enums.eRelationship.Parent_Root Then
                            ' The loop assumes the root's associated list exists. If it is
                            ' Nothing, the exception is caught and the empty ret is returned.
                            For Each i As Integer In pDv.HSAssociatedDevices
                                Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(i)
                                If Not dv Is Nothing Then
                                    If dv.HSLast_Change > dt Then dt = dv.HSLast_Change
                                End If
                            Next
                        End If
                    End If
                    ret = Global_Utils.FormatDate(dt, True)
                    If ret = "" Then
                        ret = "Never"
                    End If
                End If
            Catch ex As Exception

            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Uses the same newest-of-root-and-children rule as last_change but returns the raw
        ''' DateTime. The result is Date.MinValue when the device is missing or the lookup throws.
        ''' </summary>
        Public Shared Function last_change_date(ByVal sref As String) As DateTime
            Try
                Dim pDv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(CInt(sref))
                If Not pDv Is Nothing Then
                    Dim dt = pDv.HSLast_Change
                    If pDv.HSRelationship <> Enums.eRelationship.Child Then
                        If pDv.HSRelationship = Enums.eRelationship.Parent_Root Then
                            For Each i As Integer In pDv.HSAssociatedDevices
                                Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(i)
                                If Not dv Is Nothing Then
                                    If dv.HSLast_Change > dt Then dt = dv.HSLast_Change
                                End If
                            Next
                        End If
                    End If
                    Return dt
                End If
            Catch ex As Exception

            End Try
            Return Date.MinValue
        End Function

        ''' <summary>
        ''' Looks only at the children's change times, not the root's own. It returns an empty
        ''' string when the device is missing or no child has a time later than DateTime.MinValue.
        ''' </summary>
        Public Shared Function last_change_root(ByVal sref As String) As String
            Dim ret As String = ""
            Dim dt As DateTime = DateTime.MinValue
            Try
                Dim pDv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(CInt(sref))
                If Not pDv Is Nothing Then
                    'find the last change time of all children
                    For Each i As Integer In pDv.HSAssociatedDevices
                        Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(i)
                        If Not dv Is Nothing Then
                            If dv.HSLast_Change > dt Then dt = dv.HSLast_Change
                        End If
                    Next
                    If dt <> DateTime.MinValue Then
                        Return Global_Utils.FormatDate(dt, True)
                    End If

                End If
            Catch ex As Exception

            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Attempts to find thermostat mode status.  Prefers thermostat mode status over thermostat mode control when both are available.
        ''' </summary>
        ''' <param name="ref"></param>
        ''' <returns>
        ''' Returns an HTML image tag.
        ''' </returns>
        Public Shared Function therm_mode_status_image(ByVal ref As String) As String
            Try
                Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(CInt(ref))
                Dim ptr As Scheduler.Classes.DeviceClass = HST_Server.GetThermChildDevice(dv, HomeSeer.PluginSdk.Devices.Identification.EFeatureType.ThermModeStatus, -1, HomeSeer.PluginSdk.Devices.Identification.EThermostatStatusFeatureSubType.Mode)
                If Not ptr Is Nothing Then
                    'they have mode status
                Else
                    'see if they have mode control
                    ptr = HST_Server.GetThermChildDevice(dv, HomeSeer.PluginSdk.Devices.Identification.EFeatureType.ThermModeControl, HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType.[Set], -1)
                    If Not ptr Is Nothing Then
                        'they have mode control
                    Else
                        'they don't have status or control
                        Return ""
                    End If
                End If
                ' ptr is the mode-status child if one was found, otherwise the mode-control child.
                ' An empty image falls back to a transparent image, so the tag still takes up its
                ' 24 by 24 slot. The status text becomes the tooltip title.
                Dim pair As HomeSeerAPI.CAPI.CAPIStatus = CAPICode.CAPIGetStatus(ptr.HSRef)
                Dim sImage As String = pair.ImageFile
                If sImage = "" Then sImage = "/images/HomeSeer/status/transparent.png"
                Return String.Format("<img src='{0}' width='24' height='24' data-toggle='tooltip' data-placement='top' title='{1}'>", sImage, pair.Status)
            Catch ex As Exception

            End Try
            Return ""
        End Function
    End Class
End Module
End Namespace
