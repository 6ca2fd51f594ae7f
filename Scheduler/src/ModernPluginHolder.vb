' Adapts a plugin written against the modern SDK IPlugin interface to the legacy holder contract,
' so the scheduler can drive it like any other holder. Each override forwards to PluginInterface.
' On the way in it converts legacy trigger/action info, form post data, control lists and event
' enums to modern types. On the way out it converts results, status and multi-return values back
' to legacy structures. Most calls use null-conditional access, so once ClearInterface has run the
' plugin is no longer reached. One private flag is shared by the action and trigger
' referenced-device queries.
Imports HomeSeer.Jui.Views
Imports HomeSeerAPI

Public Class ModernPluginHolder
    Inherits AbstractPluginHolder

    ''' <summary>
    ''' Target of every forwarded call. HasNoInterface reports whether it is set, and ClearInterface
    ''' sets it back to Nothing.
    ''' </summary>
    Public PluginInterface As HomeSeer.PluginSdk.IPlugin
    Public SettingsCollectionCache As SettingsCollection
    ''' <summary>
    ''' Created empty with each holder. Nothing in this class reads or writes it.
    ''' </summary>
    Public DeviceConfigPageCache As New Dictionary(Of Integer, Page)

    ''' <summary>
    ''' Sticky flag shared by ActionReferencedDevices and TriggerReferencedDevices. Once either
    ''' query throws, both return Nothing for the life of this holder without calling the plugin
    ''' again.
    ''' </summary>
    Private _referencedDevicesUnsupported As Boolean

    Public Overrides Function GetInterface() As Object
        Return PluginInterface
    End Function

    Public Overrides Function HasNoInterface() As Boolean
        Return PluginInterface Is Nothing
    End Function

    Public Overrides Function AccessLevel() As Integer
        Return PluginInterface?.AccessLevel
    End Function

    Public Overrides Function ActionCount() As Integer
        Return PluginInterface?.ActionCount
    End Function

    Public Overrides Function ActionName(actionNumber As Integer) As String
        Return PluginInterface?.GetActionNameByNumber(actionNumber)
    End Function

    Public Overrides Function ActionBuildUI(unique As String, actInfo As IPlugInAPI.strTrigActInfo) As String
        ' Conversion is skipped for a missing info, so the plugin then receives Nothing rather
        ' than a converted object.
        Dim modernType as HomeSeer.PluginSdk.Events.TrigActInfo = Nothing
        If (Not IsNothing(actInfo))
            modernType = ZenmeTo.PluginLegacyTypeUtil.ToModernType(actInfo)
        End If
        Return PluginInterface?.ActionBuildUI(modernType)
    End Function

    Public Overrides Function ActionConfigured(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Dim modernType as HomeSeer.PluginSdk.Events.TrigActInfo = Nothing
        If (Not IsNothing(actInfo))
            modernType = ZenmeTo.PluginLegacyTypeUtil.ToModernType(actInfo)
        End If
        Return PluginInterface?.ActionConfigured(modernType)
    End Function

    Public Overrides Function ActionFormatUI(actInfo As IPlugInAPI.strTrigActInfo) As String
        Dim modernType as HomeSeer.PluginSdk.Events.TrigActInfo = Nothing
        If (Not IsNothing(actInfo))
            modernType = ZenmeTo.PluginLegacyTypeUtil.ToModernType(actInfo)
        End If
        Return PluginInterface?.ActionFormatUI(modernType)
    End Function

    Public Overrides Function ActionProcessPostUI(
        postData As Specialized.NameValueCollection,
        actInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn

        ' NameValueCollection can hold several values per key, but the dictionary holds one
        ' string. The indexer joins them with commas, so a=1&a=2 becomes "1,2".
        Dim modernPostData = New Dictionary(Of String, String)
        For Each key As String In postData.AllKeys
            modernPostData.Add(key, postData(key))
        Next

        Dim modernType as HomeSeer.PluginSdk.Events.TrigActInfo = Nothing
        If (Not IsNothing(actInfo))
            modernType = ZenmeTo.PluginLegacyTypeUtil.ToModernType(actInfo)
        End If

        ' Declared nullable so the plugin result is converted to the legacy structure only when an
        ' interface is present.
        Dim legacyResult As IPlugInAPI.strMultiReturn? = Nothing
        If PluginInterface IsNot Nothing Then
            legacyResult = ZenmeTo.PluginLegacyTypeUtil.ToLegacyType(PluginInterface.ActionProcessPostUI(modernPostData, modernType))
        End If
        Return legacyResult.Value
    End Function

    Public Overrides Function ActionReferencesDevice(actInfo As IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
        Dim modernType as HomeSeer.PluginSdk.Events.TrigActInfo = Nothing
        If (Not IsNothing(actInfo))
            modernType = ZenmeTo.PluginLegacyTypeUtil.ToModernType(actInfo)
        End If
        Return PluginInterface?.ActionReferencesDevice(modernType, devRef)
    End Function

    Public Overrides Function ActionReferencedDevices(actInfo As IPlugInAPI.strTrigActInfo) As Integer()
        ' Checked before any conversion work, so a holder already marked unsupported does no work
        ' at all.
        If _referencedDevicesUnsupported OrElse PluginInterface Is Nothing
            Return Nothing
        End If

        Dim modernType as HomeSeer.PluginSdk.Events.TrigActInfo = Nothing
        If (Not IsNothing(actInfo))
            modernType = ZenmeTo.PluginLegacyTypeUtil.ToModernType(actInfo)
        End If

        Try
            Return PluginInterface.ActionReferencedDevicesOrFeatures(modernType)
        Catch ex As Exception
            _referencedDevicesUnsupported = True
            Return Nothing
        End Try
    End Function

    Public Overrides Function HandleAction(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Dim modernType as HomeSeer.PluginSdk.Events.TrigActInfo = Nothing
        If (Not IsNothing(actInfo))
            modernType = ZenmeTo.PluginLegacyTypeUtil.ToModernType(actInfo)
        End If
        Return PluginInterface?.HandleAction(modernType)
    End Function

    Public Overrides Function HasTriggers() As Boolean
        ' Guarded explicitly so a missing interface yields False. With 0 triggers the comparison
        ' also gives False.
        If PluginInterface Is Nothing Then Return False
        Return PluginInterface.TriggerCount > 0
    End Function

    Public Overrides Function TriggerCount() As Integer
        Return PluginInterface?.TriggerCount
    End Function

    Public Overrides Function TriggerName(triggerNumber As Integer) As String
        Return PluginInterface?.GetTriggerNameByNumber(triggerNumber)
    End Function

    Public Overrides Function HasConditions(triggerNumber As Integer) As Boolean
        Return PluginInterface?.TriggerCanBeCondition(triggerNumber)
    End Function

    Public Overrides Function SubTriggerCount(triggerNumber As Integer) As Integer
        Return PluginInterface?.GetSubTriggerCount(triggerNumber)
    End Function

    Public Overrides Function SubTriggerName(triggerNumber As Integer, subTriggerNumber As Integer) As String
        Return PluginInterface?.GetSubTriggerNameByNumber(triggerNumber, subTriggerNumber)
    End Function

    Public Overrides Function TriggerConfigured(trigInfo As IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Boolean
        ' The helper stamps isCondition onto the converted info, so the same legacy data can be
        ' evaluated as a trigger or as a condition.
        Dim modernType = ToModernType(trigInfo, isCondition)
        Return PluginInterface?.IsTriggerConfigValid(modernType)
    End Function

    Public Overrides Function TriggerBuildUI(unique As String, trigInfo As IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As String
        Dim modernType = ToModernType(trigInfo, isCondition)
        Return PluginInterface?.TriggerBuildUI(modernType)
    End Function

    Public Overrides Function TriggerProcessPostUI(
        postData As Specialized.NameValueCollection,
        trigInfo As IPlugInAPI.strTrigActInfo,
        Optional isCondition As Boolean = False) As IPlugInAPI.strMultiReturn

        Dim modernPostData = New Dictionary(Of String, String)
        For Each key As String In postData.AllKeys
            modernPostData.Add(key, postData(key))
        Next

        ' Post data is copied first, as in ActionProcessPostUI, so repeated keys also reach the
        ' plugin comma-joined here.
        Dim modernType = ToModernType(trigInfo, isCondition)

        Dim legacyResult As IPlugInAPI.strMultiReturn? = Nothing
        If PluginInterface IsNot Nothing Then
            legacyResult = ZenmeTo.PluginLegacyTypeUtil.ToLegacyType(PluginInterface.TriggerProcessPostUI(modernPostData, modernType))
        End If
        Return legacyResult.Value
    End Function

    Public Overrides Function TriggerFormatUI(trigInfo As IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As String
        Dim modernType = ToModernType(trigInfo, isCondition)
        Return PluginInterface?.TriggerFormatUI(modernType)
    End Function

    ''' <summary>
    ''' Shared by all trigger-side overrides. It returns Nothing for a missing info, otherwise a
    ''' converted copy carrying the caller's condition flag.
    ''' </summary>
    Private Shared Function ToModernType(trigInfo As IPlugInAPI.strTrigActInfo, isCondition as Boolean) As HomeSeer.PluginSdk.Events.TrigActInfo
        If (IsNothing(trigInfo))
            Return Nothing
        End If
                
        Dim modernType as HomeSeer.PluginSdk.Events.TrigActInfo = ZenmeTo.PluginLegacyTypeUtil.ToModernType(trigInfo)
        ' The condition flag arrives as a separate argument, so it has to be written onto the
        ' converted object after conversion.
        modernType.IsCondition = isCondition
        Return modernType
    End Function

    Public Overrides Function TriggerReferencesDevice(trigInfo As IPlugInAPI.strTrigActInfo, devRef As Integer, Optional isCondition As Boolean = False) As Boolean
        Dim modernType = ToModernType(trigInfo, isCondition)
        Return PluginInterface?.TriggerReferencesDeviceOrFeature(modernType, devRef)
    End Function

    Public Overrides Function TriggerReferencedDevices(trigInfo As IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Integer()
        If _referencedDevicesUnsupported OrElse PluginInterface Is Nothing
            Return Nothing
        End If

        ' Converted only after the unsupported/missing-interface check, so a short-circuited call
        ' does no conversion.
        Dim modernType = ToModernType(trigInfo, isCondition)

        Try
            Return PluginInterface.TriggerReferencedDevicesOrFeatures(modernType)
        Catch ex As Exception
            _referencedDevicesUnsupported = True
            Return Nothing
        End Try
    End Function

    Public Overrides Function TriggerTrue(trigInfo As IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Boolean
        Dim modernType = ToModernType(trigInfo, isCondition)
        ' isCondition reaches the plugin twice, both inside the info and as a separate argument.
        Return PluginInterface?.TriggerTrue(modernType, isCondition)
    End Function

    Public Overrides Function LoadCapabilities() As Integer
        ' Capabilities is fixed at 4 and stored on the base field without asking the plugin.
        Capabilities = 4
        Return Capabilities
    End Function

    Public Overrides Function RaisesGenericCallbacks() As Boolean
        Return False
    End Function

    Public Overrides Function InitIO(portNumber As String) As String
        Try
            ' A True result means success and returns an empty string. False, or no interface (the
            ' null-conditional result is then treated as false), returns "Unknown Error". A thrown
            ' exception returns its message instead.
            If PluginInterface?.InitIO() Then
                Return ""
            End If
            Return "Unknown Error"
        Catch ex  As Exception
            Return ex.Message
        End Try
    End Function

    Public Overrides Sub ShutdownIO()
        PluginInterface?.ShutdownIO()
    End Sub

    Public Overrides Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus
        ' Stays empty when there is no interface, so GetValueOrDefault then returns a
        ' default-initialized status structure.
        Dim legacyStatus As IPlugInAPI.strInterfaceStatus? = Nothing
        If PluginInterface IsNot Nothing Then
            legacyStatus = ZenmeTo.PluginLegacyTypeUtil.ToLegacyType(PluginInterface.OnStatusCheck())
        End If
        Return legacyStatus.GetValueOrDefault()
    End Function

    Public Overrides Function Name() As String
        Return PluginInterface?.Name
    End Function

    Public Overrides Function SupportsMultipleInstances() As Boolean
        Return false
    End Function

    Public Overrides Function SupportsMultipleInstancesSingleEXE() As Boolean
        Return false
    End Function

    Public Overrides Function PollDevice(deviceRef As Integer) As IPlugInAPI.PollResultInfo
        Dim PollResult = New IPlugInAPI.PollResultInfo

        ' The plugin's poll response is stored as the result, while the value is read back from
        ' the host's device list.
        Dim result As HomeSeer.PluginSdk.Devices.EPollResponse = PluginInterface?.UpdateStatusNow(deviceRef)
        PollResult.Result = result
        Try
            ' The device list is keyed by "K" plus the reference, so device 42 is looked up as
            ' "K42". A failed lookup or cast is logged, and Value keeps its default.
            Dim TempDevice As Classes.DeviceClass = CType(Global_Lists.DeviceListSync("K" & deviceRef.ToString), Classes.DeviceClass)
            PollResult.Value = TempDevice.HSdevValue
        Catch ex As Exception
            Global_Utils.WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error.ToString, ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        Return PollResult
    End Function

    Public Overrides Sub SetIOMulti(data As List(Of CAPI.CAPIControl))
        Dim modernList as List(of HomeSeer.PluginSdk.Devices.Controls.ControlEvent) = New List(Of HomeSeer.PluginSdk.Devices.Controls.ControlEvent)
        ' Each legacy control is converted in list order before the whole batch goes to the plugin
        ' in one SetIOMulti call.
        For Each capi As CAPI.CAPIControl In data
            Dim modern as HomeSeer.PluginSdk.Devices.Controls.ControlEvent = ZenmeTo.Devices.Util.Controls.ToControlEvent(capi)
            modernList.Add(modern)
        Next

        PluginInterface?.SetIOMulti(modernList)
    End Sub

    Public Overrides Function SupportsConfigDeviceAll() As Boolean
        Return PluginInterface?.SupportsConfigDeviceAll
    End Function

    Public Overrides Function SupportsConfigDevice() As Boolean
        Return PluginInterface?.SupportsConfigDevice
    End Function

    Public Overrides Function SupportsAddDevice() As Boolean
        Return false
    End Function

    Public Overrides Function PluginFunction(func As String, params() As Object) As Object
        Return PluginInterface?.PluginFunction(func, params)
    End Function

    Public Overrides Function PluginPropertyGet(propName As String, params() As Object) As Object
        ' Only the property name is forwarded. The params argument is ignored.
        Return PluginInterface?.PluginPropertyGet(propName)
    End Function

    Public Overrides Sub PluginPropertySet(propName As String, value As Object)
        PluginInterface?.PluginPropertySet(propName, value)
    End Sub

    Public Overrides Function ConfigDevice(deviceRef As Integer, user As String, rights As Integer, isNewDevice As Boolean) As String
        ' Legacy device configuration is not forwarded. The page is always empty and a post always
        ' answers DoneAndCancel.
        Return ""
    End Function

    Public Overrides Function ConfigDevicePost(deviceRef As Integer, data As String, user As String, rights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn
        Return HomeSeerAPI.Enums.ConfigDevicePostReturn.DoneAndCancel
    End Function

    Public Overrides Sub HSEvent(eventType As HomeSeerAPI.Enums.HSEvent, params() As Object)
        ' The legacy event enum is converted to the modern HSEvent enum through Enum.Parse before
        ' forwarding, with params passed through unchanged.
        PluginInterface?.HsEvent(CType([Enum].Parse(GetType(HomeSeer.PluginSdk.Constants.HSEvent), eventType), HomeSeer.PluginSdk.Constants.HSEvent), params)
    End Sub

    Public Overrides Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
        PluginInterface?.SpeakIn(device, txt, w, host)
    End Sub

    Public Overrides Sub ClearInterface()
        ' Afterwards HasNoInterface is True, and the null-conditional calls above no longer reach
        ' the plugin.
        PluginInterface = Nothing
    End Sub

    ''' <summary>
    ''' Forwarded per device reference, unlike SupportsAddDevice, which is hard-wired to False.
    ''' </summary>
    Public Overrides Function HasJuiDeviceConfigPage(deviceRef As Integer) As Boolean
        Return PluginInterface?.HasJuiDeviceConfigPage(deviceRef)
    End Function
End Class
