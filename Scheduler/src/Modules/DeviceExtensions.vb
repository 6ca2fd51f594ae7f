' Extends DeviceClass with helpers that map the PluginSdk device model onto the legacy device
' fields. SetPropertyByType is the entry point: it maps one EProperty to its legacy field and
' checks the boxed value's runtime type. It throws ArgumentException on a wrong type or on a
' property that must not be set directly. Setting Version runs CheckVersion4DeviceValidity first,
' so a device is marked version 4 only once its pairs pass. CheckInitDevicePriority renumbers a
' root's children when their DisplayIndex values are zero or repeated, and queues each renumbered
' child for saving through SyvoNiaEvents.
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace Modules
Public Module DeviceExtensions

    ''' <summary>
    ''' Returns True when either the current value or the pending new value appears in VSPairs or
    ''' VGPairs. Or does not short-circuit, so all four lookups always run and both pair collections
    ''' must be non-null.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function IsValueValid(ByVal device As DeviceClass) As Boolean
        Dim gotit = device.VSPairs.ContainsValue(device.HSdevValue) Or device.VSPairs.ContainsValue(device.NewDevValue)
        Dim GotitG = device.VGPairs.ContainsValue(device.HSdevValue) Or device.VGPairs.ContainsValue(device.NewDevValue)
        Return gotit Or GotitG
    End Function

    ''' <summary>
    ''' device is ByRef, but only its members are assigned, so the caller's reference itself never
    ''' changes. Most cases require the exact boxed type: a Value given as Integer 5 fails the
    ''' Double check and throws, while 5.0 passes. InterfaceInstance, UserRoles and DisplayType skip
    ''' the check and rely on conversion or direct assignment instead.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub SetPropertyByType(ByRef device As DeviceClass, ByVal propType As HomeSeer.PluginSdk.Devices.EProperty, ByVal value As Object)
        Select Case propType
            Case HomeSeer.PluginSdk.Devices.EProperty.Address
                If Not (TypeOf (value) Is String) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Address}")
                Else
                    device.HSAddress = CType(value, String)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.AdditionalStatusData
                If Not (TypeOf (value) Is List(Of String)) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.AdditionalStatusData}")
                Else
                    device.HSAdditionalDisplayData = TryCast(value, List(Of String)).ToArray
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.Attention
                If Not (TypeOf (value) Is Boolean) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Attention}")
                Else
                    ' Attention has no field of its own. True sets flag 16384 in the device's MISC
                    ' bits, and False clears it.
                    If Convert.ToBoolean(value) Then
                        device.MISC_Set(Nothing, CType(16384, Enums.dvMISC))
                    Else
                        device.MISC_Clear(Nothing, CType(16384, Enums.dvMISC))
                    End If
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.DeviceType
                If Not (TypeOf (value) Is HomeSeer.PluginSdk.Devices.Identification.TypeInfo) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.DeviceType}")
                Else
                    Dim typeInfo As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = CType(value, HomeSeer.PluginSdk.Devices.Identification.TypeInfo)
                    ' The legacy type is derived by ZenmeTo.PluginLegacyTypeUtil, and the
                    ' TypeInfo's Summary is kept as the readable type string.
                    device.HSDeviceType = ZenmeTo.PluginLegacyTypeUtil.ToLegacyType(typeInfo)
                    device.HSDevice_Type_String = typeInfo.Summary
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.DisplayedStatus
                ' DisplayedStatus and Image are refused whatever the value is.
                Throw New System.ArgumentException($"Do not set DisplayedStatus directly")
            Case HomeSeer.PluginSdk.Devices.EProperty.Image
                Throw New System.ArgumentException($"Do not set Image directly")
            Case HomeSeer.PluginSdk.Devices.EProperty.Interface
                If Not (TypeOf (value) Is String) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Interface}")
                Else
                    device.HSInterface = CType(value, String)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.InterfaceInstance
                ' There is no type check here, and CType converts the value to String, so Nothing
                ' is stored as Nothing.
                device.HSInterfaceInstance = CType(value, String)
            Case HomeSeer.PluginSdk.Devices.EProperty.AssociatedDevices_VSPair
                ' A feature's position under its device (CreateDevice); DeviceClass keeps no place for it.
            Case HomeSeer.PluginSdk.Devices.EProperty.LastChange
                If Not (TypeOf (value) Is DateTime) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.LastChange}")
                Else
                    device.HSLast_Change = CType(value, DateTime)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.Location
                If Not (TypeOf (value) Is String) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Location}")
                Else
                    ' A whitespace-only location such as "   " is stored as an empty string.
                    ' Nothing fails the TypeOf test above and throws instead.
                    If String.IsNullOrWhiteSpace(CType(value, String)) Then
                        device.HSLocation = ""
                    Else
                        device.HSLocation = CType(value, String)
                    End If

                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.Location2
                If Not (TypeOf (value) Is String) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Location2}")
                Else
                    ' Location2 uses the same whitespace normalization as Location.
                    If String.IsNullOrWhiteSpace(CType(value, String)) Then
                        device.HSLocation2 = ""
                    Else
                        device.HSLocation2 = CType(value, String)
                    End If

                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.Name
                If Not (TypeOf (value) Is String) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Name}")
                Else
                    device.HSName = CType(value, String)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.PlugExtraData
                If Not (TypeOf (value) Is HomeSeer.PluginSdk.Devices.PlugExtraData) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.PlugExtraData}")
                Else
                    device.HSPlugExtraData = ZenmeTo.Devices.Util.Ped.ToLegacyType(CType(value, HomeSeer.PluginSdk.Devices.PlugExtraData))
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.Relationship
                If Not (TypeOf (value) Is HomeSeer.PluginSdk.Devices.Identification.ERelationship) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Relationship}")
                Else
                    ' The enum is stored as its integer value in the legacy field.
                    device.HSRelationship = CType(value, Integer)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.UserNote
                If Not (TypeOf (value) Is String) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.UserNote}")
                Else
                    device.HSUserNote = CType(value, String)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.UserRoles
                ' The value is assigned exactly as given, with no type check.
                device.HSUserAccess = value
            Case HomeSeer.PluginSdk.Devices.EProperty.VoiceCommand
                If Not (TypeOf (value) Is String) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.VoiceCommand}")
                Else
                    device.HSVoiceCommand = CType(value, String)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.AssociatedDevices, HomeSeer.PluginSdk.Devices.EProperty.AssociatedDevices_New
                If Not (TypeOf (value) Is ICollection(Of Integer)) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.AssociatedDevices}")
                Else
                    ' The new list replaces the old one rather than merging with it: existing
                    ' associations are cleared, then each reference is added in order.
                    ' AssociatedDevices and AssociatedDevices_New share this path, and the error
                    ' text names AssociatedDevices for both.
                    device.HSAssociatedDevice_ClearAll()
                    For Each devRef As Integer In value
                        device.HSAssociatedDevice_Add(devRef)
                    Next
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.Misc
                ' Requires a boxed UInteger, so an Integer of the same value is rejected.
                If Not (TypeOf (value) Is UInteger) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Misc}")
                Else
                    device.Misc = CType(value, UInteger)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.StatusString, HomeSeer.PluginSdk.Devices.EProperty.ControlString
                If Not (TypeOf (value) Is String) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.StatusString}")
                Else
                    ' StatusString and ControlString share this path, and both write the string to
                    ' the current field and the new field.
                    device.HSdevString = CType(value, String)
                    device.NewDevString = CType(value, String)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.StatusControls
                Throw New System.ArgumentException($"Do not set StatusControls directly")
            Case HomeSeer.PluginSdk.Devices.EProperty.StatusGraphics
                Throw New System.ArgumentException($"Do not set StatusGraphics directly")
            Case HomeSeer.PluginSdk.Devices.EProperty.Value
                If Not (TypeOf (value) Is Double) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Value}")
                Else
                    ' Current and new values are set together, so afterwards IsValueValid tests
                    ' the same number on both sides.
                    device.HSdevValue = CType(value, Double)
                    device.NewDevValue = CType(value, Double)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.Invalid
                If Not (TypeOf (value) Is Boolean) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Invalid}")
                Else
                    ' The current and new invalid flags are kept in step.
                    device.InvalidValue = CType(value, Boolean)
                    device.NEW_InvalidValue = CType(value, Boolean)
                End If
            Case HomeSeer.PluginSdk.Devices.EProperty.DisplayIndex
                If Not (TypeOf (value) Is Integer) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.DisplayIndex}")
                Else
                    device.DisplayIndex = CType(value, Integer)
                End If

            Case HomeSeer.PluginSdk.Devices.EProperty.DisplayType
                ' Converted with CType and no check, so a number outside the enum's defined
                ' members is stored as is.
                device.DisplayType = CType(value, Model.Devices.PriorityDisplayType)

            Case HomeSeer.PluginSdk.Devices.EProperty.Version
                If Not (TypeOf (value) Is Double) Then
                    Throw New System.ArgumentException($"Invalid type for property {HomeSeer.PluginSdk.Devices.EProperty.Version}")
                Else
                    ' Only 4.0 is accepted, so any other Double such as 3.0 throws here.
                    If value <> 4.0 Then
                        Throw New System.ArgumentException($"Property {HomeSeer.PluginSdk.Devices.EProperty.Version} can only be set to 4.0")
                    Else
                        ' Validity is checked before Version is assigned, so a device that fails
                        ' the check keeps its old Version.
                        CheckVersion4DeviceValidity(device)
                        device.Version = CType(value, Double)
                    End If
                End If
            Case Else
                ' Any property without a case above, including enum members added later, throws
                ' ArgumentOutOfRangeException.
                Throw New ArgumentOutOfRangeException
        End Select
    End Sub

    ''' <summary>
    ''' Enforces the version 4 rules. A device whose relationship is not Child must have no VSPairs
    ''' and no VGPairs. A child may keep VSPairs only if every pair is a Control, so a child with
    ''' one pair marked Status throws on that pair. A child's VGPairs are not checked, and null pair
    ''' collections pass.
    ''' </summary>
    Private Sub CheckVersion4DeviceValidity(device As DeviceClass)
        If device.HSRelationship <> Enums.eRelationship.Child Then
            If (device.VSPairs IsNot Nothing AndAlso device.VSPairs.Count > 0) Then
                Throw New Exception("A version 4 device cannot have any status or controls")
            ElseIf (device.VGPairs IsNot Nothing AndAlso device.VGPairs.Count > 0) Then
                Throw New Exception("A version 4 device cannot have any status or graphics")
            End If
        Else
            If device.VSPairs IsNot Nothing Then
                ' GetAllPairs may return Nothing, which is treated the same as having no pairs.
                Dim allPairs = device.VSPairs.GetAllPairs
                If allPairs IsNot Nothing Then
                    For Each myVsPair In allPairs
                        If myVsPair.ControlStatus <> ePairStatusControl.Control Then
                            Throw New Exception("A version 4 feature cannot have a control that is also a status. Status need to be created as StatusGraphics")
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a Parent_Root that has children is examined. Its children are renumbered 1, 2, 3 and so
    ''' on in HSAssociatedDevices order when any resolved child has DisplayIndex 0, or when there is
    ''' not one distinct index per associated reference. Errors are written to the console and not
    ''' rethrown.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub CheckInitDevicePriority(ByRef dvroot As DeviceClass)
        Try
            If dvroot.HSRelationship <> Enums.eRelationship.Parent_Root Then Exit Sub 'not valid
            If dvroot.HSAssociatedDevices.Count > 0 Then
                'do we have devices with priority not set?
                Dim isBad As Boolean
                ' A single resolved child with index 0 marks the set as bad. References that do
                ' not resolve are skipped in this pass.
                For Each child In dvroot.HSAssociatedDevices
                    Dim d = GetDeviceByRef(child)
                    If d IsNot Nothing Then
                        If d.DisplayIndex = 0 Then
                            isBad = True
                            Exit For
                        End If
                    End If
                Next
                If isBad = False Then
                    'check that we don't have duplicate priority
                    Dim pos As Integer = 1
                    ' The dictionary is keyed by DisplayIndex, so a repeated index makes Add
                    ' throw. The exception is swallowed and that child is simply not counted.
                    Dim iList As New Dictionary(Of Integer, Integer)
                    For Each child In dvroot.HSAssociatedDevices
                        Dim d = GetDeviceByRef(child)
                        If d IsNot Nothing Then
                            Try
                                iList.Add(d.DisplayIndex, pos)
                            Catch ex As Exception
                            End Try
                            pos += 1
                        End If
                    Next
                    ' Fewer keys than references means either a repeated index or a reference that
                    ' did not resolve. Children with indexes 1, 2, 2 give 2 keys against 3
                    ' references, so all three are renumbered to 1, 2, 3.
                    If iList.Count <> dvroot.HSAssociatedDevices.Count Then
                        isBad = True
                    End If
                End If
                If isBad = True Then
                    Dim pos As Integer = 1
                    ' pos advances only for children that resolve, so the numbering stays
                    ' contiguous even when a reference is missing.
                    For Each child In dvroot.HSAssociatedDevices
                        Dim d = GetDeviceByRef(child)
                        If d IsNot Nothing Then
                            d.DisplayIndex = pos
                            pos += 1
                            ' Each renumbered child is queued for saving on its own, including
                            ' children whose index ends up unchanged.
                            SyvoNiaEvents.QueueDeviceSave(Scheduler.Classes.DBDoWhat.SaveDevice, d)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Console.WriteLine($"Error in CheckInitDevicePriority: {ex.Message}")
        End Try


    End Sub

End Module
End Namespace
