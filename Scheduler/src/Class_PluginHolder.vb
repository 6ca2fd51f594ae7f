''' <summary>
''' Keeps two shared registries of plugin holders: IOobjs for loaded ones and IOobjsPending for ones
''' still loading. It looks holders up by id or by name and instance, and the lookups that search
''' both lists check IOobjs first. The nested clsPluginSetting stores a list of name and instance
''' pairs as one comma-separated config value of name:instance items, and every change runs Load,
''' then an edit, then Save, so the stored string is rewritten whole. The remote-load checks compare
''' the registry against the module-level pluginSetting list. PluginHolder wraps a remote plugin
''' interface and forwards calls to it.
''' </summary>
Public Module PluginUtil
    ''' <summary>
    ''' Loaded holders keyed by string; the lookups here never use the key, they scan Values and
    ''' match on each holder's own PluginId or name and instance.
    ''' </summary>
    Public IOobjs As New SortedList(Of String, AbstractPluginHolder)
    ''' <summary>
    ''' Holders not yet in IOobjs; the combined lookups search this list only after IOobjs gives no
    ''' match.
    ''' </summary>
    Public IOobjsPending As New List(Of AbstractPluginHolder)

    ''' <summary>
    ''' Returns the first holder whose PluginId equals id exactly, case and spaces included, or
    ''' Nothing; entries that are Nothing are skipped.
    ''' </summary>
    Function GetPluginHolderByID(id As String) As AbstractPluginHolder

        For i = 0 To IOobjs.Count - 1
            Dim PlugObj As AbstractPluginHolder = IOobjs.Values(i)
            If (PlugObj IsNot Nothing) AndAlso (PlugObj.PluginId = id) Then
                Return PlugObj
            End If
        Next

        ' Any exception while scanning the pending list ends the search with Nothing instead of
        ' propagating.
        Try
            For i = 0 To IOobjsPending.Count - 1
                Dim PlugObj As AbstractPluginHolder = IOobjsPending(i)
                If (PlugObj IsNot Nothing) AndAlso (PlugObj.PluginId = id) Then
                    Return PlugObj
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches names and instances without regard to case, loaded holders first, then pending ones
    ''' through IOobjsPendingGet, which also trims both sides.
    ''' </summary>
    Function GetPlugin(ByVal PluginName As String, ByVal PluginInstance As String) As AbstractPluginHolder
        'filter the plugin name if its in the full format: "name : instance"
        If PluginName.Contains(":") Then
            Dim namesplit() As String
            ' Splitting on the colon turns "Foo : Bar" into PluginName "Foo " and PluginInstance "
            ' Bar" with the spaces kept, so the loaded-list match below compares them as they are,
            ' while the pending lookup trims them; text after a second colon is dropped and the
            ' passed instance is overwritten.
            namesplit = PluginName.Split(":")
            PluginName = namesplit(0)
            PluginInstance = namesplit(1)
        End If

        Dim i As Integer = 0
        For i = 0 To IOobjs.Count - 1
            Dim PlugObj As AbstractPluginHolder = IOobjs.Values(i)
            ' ToLower on both sides makes the match case-insensitive but leaves surrounding spaces
            ' in place.
            If (PlugObj IsNot Nothing) AndAlso (PlugObj.PluginName.ToLower = PluginName.ToLower And PlugObj.InstanceName.ToLower = PluginInstance.ToLower) Then
                Return PlugObj
            End If
        Next

        'maybe it didnt finish loading yet.  Look in the pending.
        i = 0
        ' Fallback to the pending list; the name and instance overload returns Object, which is
        ' converted to PluginHolder here.
        Dim PlugObj2 As PluginHolder = IOobjsPendingGet(PluginName, PluginInstance)
        If PlugObj2 IsNot Nothing Then
            Return PlugObj2
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object. Each pending entry is converted to
    ''' PluginHolder; an entry of another AbstractPluginHolder type raises InvalidCastException,
    ''' which the Catch turns into Nothing, ending the scan. Both sides are compared trimmed and
    ''' lower-cased.
    ''' </summary>
    Function IOobjsPendingGet(name As String, instance As String)
        Try
            For i = 0 To IOobjsPending.Count - 1
                Dim PlugObj As PluginHolder = IOobjsPending.Item(i)
                If (PlugObj IsNot Nothing) Then
                    If PlugObj.PluginName.Trim.ToLower = name.Trim.ToLower And PlugObj.InstanceName.Trim.ToLower = instance.Trim.ToLower Then
                        Return PlugObj
                    End If
                End If
            Next

        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches PluginId trimmed and without regard to case, so " abc " finds "ABC", unlike
    ''' GetPluginHolderByID, which needs an exact match.
    ''' </summary>
    Function IOobjsPendingGet(pluginId As String) As AbstractPluginHolder
        Try
            For i = 0 To IOobjsPending.Count - 1
                Dim PlugObj As AbstractPluginHolder = IOobjsPending(i)
                If (PlugObj IsNot Nothing) Then
                    If PlugObj.PluginId.Trim.ToLower = pluginId.Trim.ToLower Then
                        Return PlugObj
                    End If
                End If
            Next

        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' One name and instance pair, and also the accessor for a stored list of such pairs; the
    ''' config key it reads and writes is the one named by iniEntry.
    ''' </summary>
    Class clsPluginSetting
        Public pluginName As String = ""
        Public instanceName As String = ""
        Public iniEntry As String = ""

        ''' <summary>
        ''' Writes al as name:instance items joined by commas, replacing the stored value; pairs
        ''' (A,1) and (B,"") give "A:1,B:". An empty list stores an empty string, which Load reads
        ''' back as no entries.
        ''' </summary>
        Public Sub Save(al As List(Of clsPluginSetting))
            Dim sout As String = ""
            For i = 0 To al.Count - 1
                If sout = "" Then
                    sout = al(i).pluginName & ":" & al(i).instanceName
                Else
                    sout = sout & "," & al(i).pluginName & ":" & al(i).instanceName
                End If
            Next
            SaveConfigSetting("HomeSeer", "Settings", iniEntry, sout, False, "")
        End Sub

        ''' <summary>
        ''' Accepts letters, digits, space, '-' and '.'; rejects Nothing, blank text, control codes,
        ''' codes 33 to 44, '/', ':' through '@', '[' through '`' and anything above 'z'. Because
        ''' ':' and ',' are rejected, an accepted name cannot break the stored separator format.
        ''' </summary>
        Shared Function CheckName(PlugName As String) As Boolean
            If PlugName Is Nothing Then Return False
            If String.IsNullOrEmpty(PlugName.Trim) Then Return False

            For i = 0 To PlugName.Length - 1
                Select Case Asc(PlugName.Substring(i, 1))
                    Case 0 To 31
                        Return False
                    Case 33 To 44
                        Return False
                    Case 47
                        Return False
                    Case 58 To 64
                        Return False
                    Case 91 To 96
                        Return False
                    Case Is > 122
                        Return False
                End Select
            Next

            Return True
        End Function

        ''' <summary>
        ''' Splits the stored string on commas, then each item on colons; items whose name fails
        ''' CheckName are skipped, a missing instance part leaves instanceName empty and extra colon
        ''' parts are ignored. An empty pluginName returns every valid entry, otherwise only exact,
        ''' case-sensitive name matches; "A:1,b/x:2,C" with "" gives (A,1) and (C,"").
        ''' </summary>
        Public Function Load(pluginName As String) As List(Of clsPluginSetting)
            Dim al As New List(Of clsPluginSetting)
            Dim s As String = ""

            s = GetConfigSetting("HomeSeer", "Settings", iniEntry, "")
            If s = "" Then Return al

            Dim iout() As String

            iout = s.Split(",".ToCharArray)
            For i = 0 To UBound(iout)
                Dim ipl() As String
                Dim cp As New clsPluginSetting
                ipl = iout(i).Split(":".ToCharArray)
                ' CheckName sees the untrimmed name, and spaces pass it, so " A " is accepted and
                ' then stored trimmed as "A".
                If CheckName(ipl(0)) Then
                    Try
                        cp.pluginName = ipl(0).Trim
                    Catch ex As Exception
                        Continue For
                    End Try
                    ' The instance is read only when the item has a part after the colon; index 1
                    ' would be out of range otherwise.
                    If UBound(ipl) > 0 Then
                        Try
                            cp.instanceName = ipl(1).Trim
                        Catch ex As Exception
                            Continue For
                        End Try
                    End If
                    If Not String.IsNullOrEmpty(cp.pluginName.Trim) Then
                        If pluginName = "" Or pluginName = cp.pluginName Then al.Add(cp)
                    End If
                End If
            Next

            Return al
        End Function

        ''' <summary>
        ''' Round-trips through Load, so the result is the stored list with invalid names dropped
        ''' and names trimmed; a stored " A :1,x!:2" comes back as "A:1".
        ''' </summary>
        Public Function GetList() As String
            Dim s As String = ""
            Dim al As List(Of clsPluginSetting)
            al = Load("")
            For i = 0 To al.Count - 1
                If s = "" Then
                    s = al(i).pluginName & ":" & al(i).instanceName
                Else
                    s = s & "," & al(i).pluginName & ":" & al(i).instanceName
                End If
            Next

            Return s
        End Function

        ''' <summary>
        ''' True when an entry has the plugin name in any case and exactly the given instance; the
        ''' stored value is read again on each call.
        ''' </summary>
        Public Function PluginSetToLoad(plugin As String, instance As String) As Boolean
            Dim ipl As List(Of clsPluginSetting) = Load("")
            For i = 0 To ipl.Count - 1
                If plugin.ToLower = ipl(i).pluginName.ToLower And ipl(i).instanceName = instance Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns without saving if the pair is already listed under PluginSetToLoad's matching;
        ''' otherwise it appends the pair and rewrites the whole stored value.
        ''' </summary>
        Public Sub AddPlugin(plugin As String, instance As String)
            If PluginSetToLoad(plugin, instance) = True Then Exit Sub

            Dim al As List(Of clsPluginSetting) = Load("")
            Dim cp As New clsPluginSetting

            cp.pluginName = plugin
            cp.instanceName = instance
            al.Add(cp)

            Save(al)
        End Sub

        ''' <summary>
        ''' Removes only the first entry whose name and instance both match exactly, case included,
        ''' and then saves even when nothing matched.
        ''' </summary>
        Public Sub RemovePlugin(PlugName As String, instance As String)
            Dim al As List(Of clsPluginSetting) = Load("")

            For i = 0 To al.Count - 1
                If al(i).pluginName = PlugName And al(i).instanceName = instance Then
                    ' Exit For is needed because the loop bound was fixed at the original count,
                    ' so going on after RemoveAt would index past the shortened list.
                    al.RemoveAt(i)
                    Exit For
                End If
            Next

            Save(al)
        End Sub

        ''' <summary>
        ''' True when a loaded holder has exactly this name and instance but the module-level
        ''' pluginSetting list does not include it; this instance's own list is not consulted.
        ''' </summary>
        Public Function PluginIsLoadedRemotely(PlugName As String, Instance As String) As Boolean
            For i = 0 To IOobjs.Count - 1
                Dim PlugObj As AbstractPluginHolder = IOobjs.Values(i)
                If PlugObj.PluginName = PlugName And PlugObj.InstanceName = Instance Then
                    If Not pluginSetting.PluginSetToLoad(PlugObj.PluginName, Instance) Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Check if this instance was installed remotely, but is not in the LoadSettings by name OR by plugin id.  This won't catch plugin name mangling or unloadable plugins.  For that uses PluginIsLoadedRemotely(PlugName, instance)
        ''' </summary>
        ''' <param name="plugin">The plugin</param>
        ''' <returns>True if the plugin is installed but will not load remotely.</returns>
        Public Function PluginIsLoadedRemotely(plugin As Scheduler.Classes.clsPlugInfo) As Boolean
            For i = 0 To IOobjs.Count - 1
                Dim PlugObj As AbstractPluginHolder = IOobjs.Values(i)
                'plugin obj is loaded if the name and instance match, or if the obj has id, and it matches.  plugin id in config files is only added after a settings save.
                If (PlugObj.PluginId <> "" And PlugObj.PluginId = plugin.ID) Or
                    (PlugObj.PluginName = plugin.PluginName And PlugObj.InstanceName = plugin.InstanceName) Then
                    'NOT set to load, even though installed remotely. so come back "true".
                    If PlugObj.PluginId <> "" Then
                        ' A matching holder that has an id decides here: if it is not listed the
                        ' result is True, and if it is listed the loop moves to the next holder,
                        ' skipping the name-based check below.
                        If Not pluginSetting.PluginSetToLoad(PlugObj.PluginName, PlugObj.InstanceName) Then
                            Return True
                        Else
                            Continue For
                        End If
                    End If
                    ' Reached only for a matching holder whose PluginId is empty.
                    If Not pluginSetting.PluginSetToLoad(PlugObj.PluginName, PlugObj.InstanceName) Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Function
    End Class

    ''' <summary>
    ''' Shared list that both PluginIsLoadedRemotely overloads check against; it is Nothing until
    ''' assigned, so it must be set before they run.
    ''' </summary>
    Public pluginSetting As clsPluginSetting
    Public pluginSettingInstances As clsPluginSetting
End Module

''' <summary>
''' Holds one remote plugin interface in obj_ref and forwards each overridden call through the
''' null-conditional operator. With no interface attached a Sub does nothing and a Function returns
''' the default of its return type, such as 0 for Integer, False for Boolean and Nothing for String
''' or Object.
''' </summary>
<Serializable(), System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PluginHolder
    Inherits AbstractPluginHolder

    Public regmode As Integer 'loaded single instance, register multlpe, register single. helps us know how to save the ini.
    ''' <summary>
    ''' After ClearInterface sets this to Nothing, HasNoInterface returns True and every forwarder
    ''' falls back to defaults.
    ''' </summary>
    Public obj_ref As HomeSeerAPI.IAllRemoteAPI

    Public Overrides Function GetInterface() As Object
        Return obj_ref
    End Function
    Public SupportsConditionHTML As Boolean = False
    Public SupportsConditionHTML_Set As Boolean = False

#Region "HSEvent Queue Stuff"
    Private HSEventQueue As New Queue
    Private HSEventQueueEvent As New System.Threading.AutoResetEvent(False)
    Dim LastWarning As Date = Date.Now.AddHours(-1)
    Private HSEventTH As System.Threading.Thread
#End Region

    Public Overrides Function HasNoInterface() As Boolean
        Return (obj_ref Is Nothing)
    End Function

    Overrides Function AccessLevel() As Integer
        Return obj_ref?.AccessLevel()
    End Function
    Public Overrides Function ActionCount() As Integer
        Return obj_ref?.ActionCount()
    End Function
    Public Overrides Function ActionName(actionNumber As Integer) As String
        Return obj_ref?.ActionName(actionNumber)
    End Function
    Overrides Function ActionBuildUI(unique As String, actInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Return obj_ref?.ActionBuildUI(unique, actInfo)
    End Function
    Overrides Function ActionConfigured(actInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Return obj_ref?.ActionConfigured(actInfo)
    End Function
    Public Overrides Function ActionFormatUI(actInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Return obj_ref?.ActionFormatUI(actInfo)
    End Function
    Overrides Function ActionProcessPostUI(postData As Specialized.NameValueCollection, trigInfoIn As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn
        Return obj_ref?.ActionProcessPostUI(postData, trigInfoIn)
    End Function

    Overrides Function ActionReferencesDevice(actInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, devRef As Integer) As Boolean
        Return obj_ref?.ActionReferencesDevice(actInfo, devRef)
    End Function

    Overrides Function HandleAction(actInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Return obj_ref?.HandleAction(actInfo)
    End Function

    Public Overrides Function HasTriggers() As Boolean
        Return obj_ref?.HasTriggers
    End Function

    Public Overrides Function TriggerCount() As Integer
        Return obj_ref?.TriggerCount
    End Function

    Public Overrides Function TriggerName(triggerNumber As Integer) As String
        Return obj_ref?.TriggerName(triggerNumber)
    End Function
    Public Overrides Function HasConditions(ByVal TriggerNumber As Integer) As Boolean
        Return obj_ref?.HasConditions(TriggerNumber)
    End Function

    Public Overrides Function SubTriggerCount(triggerNumber As Integer) As Integer
        Return obj_ref?.SubTriggerCount(triggerNumber)
    End Function

    Public Overrides Function SubTriggerName(triggerNumber As Integer, subTriggerNumber As Integer) As String
        Return obj_ref?.SubTriggerName(triggerNumber, subTriggerNumber)
    End Function
    Public Overrides Function TriggerConfigured(trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Boolean
        ' Sets the condition flag on the plugin before each trigger call so the plugin treats
        ' trigInfo as a condition or a trigger; every trigger method below keeps this same order.
        SetCondition(trigInfo, isCondition)
        Return obj_ref?.TriggerConfigured(trigInfo)
    End Function
    Public Overrides Function TriggerBuildUI(unique As String, trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As String
        SetCondition(trigInfo, isCondition)
        Return obj_ref?.TriggerBuildUI(unique, trigInfo)
    End Function
    Public Overrides Function TriggerProcessPostUI(postData As Specialized.NameValueCollection, trigInfoIn As HomeSeerAPI.IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As HomeSeerAPI.IPlugInAPI.strMultiReturn
        SetCondition(trigInfoIn, isCondition)
        Return obj_ref?.TriggerProcessPostUI(postData, trigInfoIn)
    End Function
    Overrides Function TriggerFormatUI(trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As String
        SetCondition(trigInfo, isCondition)
        Return obj_ref?.TriggerFormatUI(trigInfo)
    End Function

    ''' <summary>
    ''' Any exception while setting the flag is swallowed, so the trigger call that follows still
    ''' runs.
    ''' </summary>
    Private Sub SetCondition(trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, isCondition As Boolean)
        Try
            If obj_ref IsNot Nothing Then Me.obj_ref.Condition(trigInfo) = isCondition
        Catch ex As Exception
        End Try
    End Sub
    Overrides Function TriggerReferencesDevice(trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, devRef As Integer, Optional isCondition As Boolean = False) As Boolean
        SetCondition(trigInfo, isCondition)
        Return obj_ref?.TriggerReferencesDevice(trigInfo, devRef)
    End Function

    Public Overrides Function TriggerTrue(trigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, Optional isCondition As Boolean = False) As Boolean
        SetCondition(trigInfo, isCondition)
        Return obj_ref?.TriggerTrue(trigInfo)
    End Function

    Overrides Function LoadCapabilities() As Integer
        ' Caches the plugin's value in Capabilities before returning it; with no interface the
        ' cached value becomes 0.
        Me.Capabilities = obj_ref?.Capabilities
        Return Me.Capabilities
    End Function

    Public Overrides Function RaisesGenericCallbacks() As Boolean
        Return obj_ref?.RaisesGenericCallbacks
    End Function

    ''' <summary>
    ''' Passes back whatever string the plugin returns; with no interface the result is Nothing.
    ''' </summary>
    Public Overrides Function InitIO(PortNumber As String) As String
        Return obj_ref?.InitIO(PortNumber)
    End Function

    Public Overrides Sub ShutdownIO()
        obj_ref?.ShutdownIO()
    End Sub

    Public Overrides Function Name() As String
        Return obj_ref?.Name
    End Function

    Public Overrides Function InterfaceStatus() As HomeSeerAPI.IPlugInAPI.strInterfaceStatus
        Return obj_ref?.InterfaceStatus
    End Function

    Overrides Function SupportsMultipleInstances() As Boolean
        Return obj_ref?.SupportsMultipleInstances
    End Function

    Public Overrides Function SupportsMultipleInstancesSingleEXE() As Boolean
        Return obj_ref?.SupportsMultipleInstancesSingleEXE
    End Function

    Overrides Function PollDevice(deviceRef As Integer) As HomeSeerAPI.IPlugInAPI.PollResultInfo
        Return obj_ref?.PollDevice(deviceRef)
    End Function
    Overrides Sub SetIOMulti(data As List(Of HomeSeerAPI.CAPI.CAPIControl))
        obj_ref?.SetIOMulti(data)
    End Sub
    Overrides Function SupportsConfigDeviceAll() As Boolean
        Return obj_ref?.SupportsConfigDeviceAll
    End Function
    Overrides Function SupportsConfigDevice() As Boolean
        Return obj_ref?.SupportsConfigDevice
    End Function
    Overrides Function SupportsAddDevice() As Boolean
        Return obj_ref?.SupportsAddDevice
    End Function
    Overrides Function PluginFunction(func As String, params As Object()) As Object
        Return obj_ref?.PluginFunction(func, params)
    End Function

    Overrides Function PluginPropertyGet(propName As String, params As Object()) As Object
        Return obj_ref?.PluginPropertyGet(propName, params)
    End Function

    Overrides Sub PluginPropertySet(propName As String, value As Object)
        obj_ref?.PluginPropertySet(propName, value)
    End Sub

    Public Overrides Function ConfigDevice(deviceRef As Integer, user As String, rights As Integer, isNewDevice As Boolean) As String
        'This Function is optional, and only fired for Plugins marked to support it.
        Return obj_ref?.ConfigDevice(deviceRef, user, rights, isNewDevice)
    End Function

    Overrides Function ConfigDevicePost(deviceRef As Integer, data As String, user As String, rights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn
        Return obj_ref?.ConfigDevicePost(deviceRef, data, user, rights)
    End Function

    Overrides Sub HSEvent(eventType As HomeSeerAPI.Enums.HSEvent, params As Object())
        obj_ref?.HSEvent(eventType, params)
    End Sub

    Public Overrides Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
        obj_ref?.SpeakIn(device, txt, w, host)
    End Sub

    ''' <summary>
    ''' Only drops the reference; ShutdownIO is not called first.
    ''' </summary>
    Public Overrides Sub ClearInterface()
        obj_ref = Nothing
    End Sub


    ''' <summary>
    ''' Returns True for any device, even when no interface is attached.
    ''' </summary>
    Public Overrides Function HasJuiDeviceConfigPage(deviceRef As Integer) As Boolean
        Return True
    End Function

End Class
