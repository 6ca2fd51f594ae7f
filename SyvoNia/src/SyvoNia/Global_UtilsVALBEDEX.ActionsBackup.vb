' Provides static helpers that page-building code calls to fetch event actions, device command
' lists, action-type menus, backup and restore information, account subscription data, voices and
' notification counts. The action helpers share one lookup: with grpact set they take the action
' at the index in an event group's GlobalActions, otherwise in the event's ConditionalActions set
' chosen by groupIndex. Lookup and cast failures are caught, so callers get an empty list, False,
' a placeholder or "" instead of an exception. GetFullActionList builds its menu from
' Util_ActionNameUIStart, one call per action type. The restore-list functions read
' restore_date_selected, so that property must be set before either one is called.
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public Class functions


        ''' <summary>
        ''' Returns the speaker clients chosen on a speak action. If the event, group or index is
        ''' missing, the lookup throws and the catch leads to an empty list. If the found action is
        ''' not an EvACT_SPEAK, the implicit conversion throws InvalidCastException, which also
        ''' leads to an empty list.
        ''' </summary>
        Public Shared Function action_speak_selected_speaker_clients(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer, ByVal grpact As Boolean) As List(Of Scheduler.Classes.clsSpeakerClientInfo)
            Try
                Dim Action As Classes.EvAct_BASE
                If grpact Then
                    Action = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    Action = EventManager.GetEvent(ref).ConditionalActions.Item(groupIndex).GetOne(index)
                End If
                If Action IsNot Nothing Then
                    Dim TSay As Classes.EvACT_SPEAK = Action
                    If TSay IsNot Nothing Then
                        Return TSay.SCList
                    End If
                End If
            Catch ex As Exception

            End Try
            Return New List(Of Scheduler.Classes.clsSpeakerClientInfo)
        End Function

        ''' <summary>
        ''' Reports whether the given host and instance pair is chosen on a play-audio action.
        ''' Assigning another action type to the EvACT_PLAYAUDIOFILE variable throws, so a wrong
        ''' action type gives False, as does a missing event or index.
        ''' </summary>
        Public Shared Function action_audio_speaker_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer, ByVal speaker_host As String, ByVal speaker_instance As String, ByVal grpact As Boolean) As Boolean
            Try
                Dim Action As Classes.EvACT_PLAYAUDIOFILE
                If grpact Then
                    Action = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    Action = EventManager.GetEvent(ref).ConditionalActions.Item(groupIndex).GetOne(index)
                End If
                If Action IsNot Nothing Then
                    Return Action.IsSpeakerSelected(speaker_host, speaker_instance)
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Same lookup as action_audio_speaker_selected, but returns the whole SCList. Any lookup
        ''' or cast failure gives a new empty list.
        ''' </summary>
        Public Shared Function action_audio_speaker_selected_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer, ByVal grpact As Boolean) As List(Of Scheduler.Classes.clsSpeakerClientInfo)
            Try
                Dim Action As Classes.EvACT_PLAYAUDIOFILE
                If grpact Then
                    Action = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    Action = EventManager.GetEvent(ref).ConditionalActions.Item(groupIndex).GetOne(index)
                End If
                If Action IsNot Nothing Then
                    Return Action.SCList
                End If
            Catch ex As Exception

            End Try
            Return New List(Of Scheduler.Classes.clsSpeakerClientInfo)
        End Function

        ''' <summary>
        ''' Counterpart of action_audio_speaker_selected for change-audio actions. It gives False
        ''' when the slot holds some other action type or cannot be found.
        ''' </summary>
        Public Shared Function action_changeaudio_speaker_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer, ByVal speaker_host As String, ByVal speaker_instance As String, ByVal grpact As Boolean) As Boolean
            Try
                Dim Action As Classes.EvACT_CHANGE_AUDIO
                If grpact Then
                    Action = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    Action = EventManager.GetEvent(ref).ConditionalActions.Item(groupIndex).GetOne(index)
                End If
                If Action IsNot Nothing Then
                    Return Action.IsSpeakerSelected(speaker_host, speaker_instance)
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns the speaker list of a change-audio action, or an empty list when the lookup or
        ''' cast fails.
        ''' </summary>
        Public Shared Function action_changeaudio_speaker_selected_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer, ByVal grpact As Boolean) As List(Of Scheduler.Classes.clsSpeakerClientInfo)
            Try
                Dim Action As Classes.EvACT_CHANGE_AUDIO
                If grpact Then
                    Action = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    Action = EventManager.GetEvent(ref).ConditionalActions.Item(groupIndex).GetOne(index)
                End If
                If Action IsNot Nothing Then
                    Return Action.SCList
                End If
            Catch ex As Exception

            End Try
            Return New List(Of Scheduler.Classes.clsSpeakerClientInfo)
        End Function

        ''' <summary>
        ''' Returns the control choices that a device action offers for one device. The result is
        ''' never empty: when the action is missing, the cast fails, or the device has no controls,
        ''' the caller gets a single placeholder labelled "missing" with zero type, value and use.
        ''' </summary>
        Public Shared Function controls_by_ref(ByVal evref As Integer, ByVal dvref As Integer, ByVal action_order As Integer, ByVal groupIndex As Integer, ByVal grpact As Boolean) As List(Of Classes.EvACT_DEVICE.ControlAction)
            Dim returnList As New List(Of Classes.EvACT_DEVICE.ControlAction)
            ' Default result for any failure path that reaches the catch or the final return.
            Dim ca As New Classes.EvACT_DEVICE.ControlAction("missing", 0, 0, 0)
            returnList.Add(ca)
            Try

                Dim deviceAction As Scheduler.Classes.EvACT_DEVICE
                If grpact = True Then
                    deviceAction = EventManager.GetEvGroup(evref).GlobalActions.GetOne(action_order)
                Else
                    deviceAction = EventManager.GetEvent(evref).ConditionalActions.Item(groupIndex).GetOne(action_order)
                End If
                If deviceAction IsNot Nothing Then
                    Dim cal As List(Of Classes.EvACT_DEVICE.ControlAction) = deviceAction.controlsbyref(dvref)
                    ' Swaps an empty result for a fresh list holding the placeholder, so the list
                    ' that controlsbyref returned is not changed.
                    If cal.Count = 0 Then
                        cal = New List(Of Classes.EvACT_DEVICE.ControlAction)
                        Dim ca1 As New Classes.EvACT_DEVICE.ControlAction("missing", 0, 0, 0)
                        cal.Add(ca1)
                    End If
                    Return cal
                End If
            Catch ex As Exception

            End Try
            Return returnList
        End Function

        ''' <summary>
        ''' Builds the control list for a device given its reference as text. An empty string or a
        ''' reference of zero or below gives an empty list. Text that is not numeric makes
        ''' Convert.ToInt32 throw; the outer catch logs the error and returns the list as built so
        ''' far, here still empty.
        ''' </summary>
        Public Shared Function controlsbyref(ByVal sdvRef As String) As List(Of Classes.EvACT_DEVICE.ControlAction)
            Dim dvRef As Integer = 0
            Dim returnList As New List(Of Classes.EvACT_DEVICE.ControlAction)
            If sdvRef = "" Then Return returnList

            Dim dv As Classes.DeviceClass = Nothing
            Dim controls As List(Of HomeSeerAPI.CAPI.CAPIControl)
            Dim control As HomeSeerAPI.CAPI.CAPIControl = Nothing
            Try
                dvRef = Convert.ToInt32(sdvRef)

                If dvRef <= 0 Then Return returnList

                dv = Nothing
                Try
                    ' Device list keys are "K" plus the reference, e.g. ref 123 is looked up as
                    ' "K123". A missing key is caught and treated as no device.
                    dv = DeviceListSL("K" & dvRef.ToString)
                Catch ex As Exception
                    dv = Nothing
                End Try

                If dv IsNot Nothing Then

                    ' The first pass checks only the first control returned with the flag True. If
                    ' it is a colour picker, fvar is set and the device yields an empty list,
                    ' since the labelled-control loop below is skipped.
                    controls = CAPICode.CAPIGetAllControls(dv, True)
                    Dim fvar As Boolean = False
                    If (controls IsNot Nothing) AndAlso (controls.Count >= 1) Then
                        control = controls.Item(0)
                        If control IsNot Nothing Then
                            If control.ControlType = HomeSeerAPI.Enums.CAPIControlType.Color_Picker Then fvar = True
                        End If
                    End If

                    If Not fvar = True Then
                        ' Second pass with the flag False supplies the controls that are actually
                        ' listed. A null or empty result ends the call with an empty list.
                        controls = CAPICode.CAPIGetAllControls(dv, False)
                        If controls Is Nothing Then Return returnList

                        If controls.Count < 1 Then Return returnList

                        Dim l As String = ""
                        For Each control In controls
                            ' Controls with an empty label are left out entirely.
                            If StringIsNullOrEmpty(control.Label) = False Then

                                ' For devices at version 4.0 or above, except script buttons, the
                                ' label is taken from the modern feature's status control for the
                                ' control's value, with the additional status data filled in. Any
                                ' failure in that conversion falls back to the plain CAPI label.
                                If ((dv.Version >= 4.0) And (Not (control.ControlType = HomeSeerAPI.Enums.CAPIControlType.Button_Script))) Then
                                    Dim fe As HomeSeer.PluginSdk.Devices.HsFeature = Util.Devices.Converters.ToModernFeature(dv)

                                    Try
                                        l = fe.StatusControls.Item(control.ControlValue).GetLabelForValue(control.ControlValue, fe.AdditionalStatusData.ToArray())
                                    Catch ex As Exception
                                        l = control.Label
                                    End Try

                                Else
                                    l = control.Label
                                End If
                                returnList.Add(New Classes.EvACT_DEVICE.ControlAction(l, control.ControlType, control.ControlValue,
                                                                                  control.ControlUse))
                            End If

                        Next
                    End If
                End If

                Return returnList
            Catch ex As Exception
                WriteMon("Error", "Exception generating a list of device commands (" & dvRef.ToString & ") for the event action page: " & ex.Message)
                fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)

            End Try
            Return returnList
        End Function

        ''' <summary>
        ''' Renders the editing markup of one action. The id suffix combines the action's own evRef,
        ''' groupIndex and Action_Order: evRef 12, group 2, order 3 gives "_12_G2_A3". Any failure
        ''' gives "".
        ''' </summary>
        Public Shared Function action_build_ui(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer, ByVal grpact As Boolean) As String
            Try
                Dim evAction As Scheduler.Classes.EvAct_BASE
                If grpact Then
                    evAction = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    evAction = EventManager.GetEvent(ref).ConditionalActions.Item(groupIndex).GetOne(index)
                End If
                If evAction IsNot Nothing Then
                    Return evAction.BuildUI("_" & evAction.evRef.ToString & "_G" & CStr(groupIndex) & "_A" & evAction.Action_Order.ToString)
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Builds the action-type menu. Each non-plugin type gives one entry whose Value is the
        ''' type's integer and which is selected when the type equals Act. Plugin actions give one
        ''' entry per plugin action, with a "plugin:instance_sub" Value and selection decided by
        ''' matching Action. Global-action and end-event types are left out unless their flags are
        ''' set. Distinct() keeps enum members that share a value from being listed twice.
        ''' </summary>
        Private Shared Function GetFullActionList(ByVal Act As ACTION_TYPE, ByRef Action As EvAct_BASE, ByVal IncludeGlobalAction As Boolean, ByVal IncludeEndEventAction As Boolean) As List(Of NameValue)

            Dim selected As Boolean = False
            Dim SysTypeCurr As Boolean = System.Enum.IsDefined(GetType(ACTION_TYPE), Act)
            Dim rList As New List(Of NameValue)
            Dim newitem As New NameValue
            Dim AnuiList As structANUI()
            Dim at As ACTION_TYPE
            Dim ePlug As EvACT_PLUGIN = Nothing
            For Each at In System.Enum.GetValues(GetType(ACTION_TYPE)).Cast(Of ACTION_TYPE)().Distinct()
                ' VB reads this as (at = action_plugin) = False, so this branch handles every type
                ' except the plugin type.
                If at = ACTION_TYPE.action_plugin = False Then
                    selected = False
                    If at = Act Then selected = True
                    If (at = ACTION_TYPE.action_globalaction And IncludeGlobalAction = False) Then Continue For
                    If (at = ACTION_TYPE.action_endevent And IncludeEndEventAction = False) Then Continue For

                    ' For a non-plugin type, Util_ActionNameUIStart returns at most one entry,
                    ' built from a freshly created action of that type.
                    AnuiList = Util_ActionNameUIStart(at)
                    If AnuiList IsNot Nothing Then
                        If AnuiList.Count >= 1 Then
                            For Each anu As structANUI In AnuiList
                                If anu.Text IsNot Nothing Then
                                    If String.IsNullOrEmpty(anu.Text.Trim) = False Then
                                        newitem = New NameValue
                                        newitem.Name = anu.Text
                                        newitem.Value = Convert.ToInt32(anu.Action)
                                        newitem.Selected = selected
                                        rList.Add(newitem)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    AnuiList = Util_ActionNameUIStart(at)
                    If AnuiList IsNot Nothing Then
                        If AnuiList.Count >= 1 Then
                            'Then do it again for plugin type events
                            For Each anu As structANUI In AnuiList
                                ' Selection is reset for each plugin entry, because in this branch
                                ' it does not depend on Act.
                                selected = False
                                If anu.Text IsNot Nothing Then
                                    If String.IsNullOrEmpty(anu.Text.Trim) = False Then
                                        'For plug-ins, this determines if the plug-ins are selected or if we are just grabbing the available plug-ins for inclusion in the select list
                                        If Not Action Is Nothing Then
                                            If Action.Action_Type = ACTION_TYPE.action_plugin Then
                                                ePlug = Nothing
                                                Try
                                                    ' Implicit conversion to EvACT_PLUGIN; if the action
                                                    ' object is some other class, the catch leaves ePlug
                                                    ' as Nothing and no entry is selected.
                                                    ePlug = Action
                                                Catch ex As Exception
                                                    ePlug = Nothing
                                                End Try
                                                If ePlug IsNot Nothing Then
                                                    ' Null plugin names and instances become "" so that
                                                    ' the Trim and ToLower calls below and the Value
                                                    ' string work.
                                                    If anu.PlugInInst Is Nothing Then anu.PlugInInst = ""
                                                    If anu.PlugIn Is Nothing Then anu.PlugIn = ""
                                                    ' A match needs the plugin name and instance to be
                                                    ' equal after trimming and ignoring case, and the
                                                    ' stored sub-action number (TANumber) to equal
                                                    ' Action_Sub.
                                                    If ePlug.pi_Name.Trim.ToLower = anu.PlugIn.Trim.ToLower Then
                                                        If ePlug.pi_Instance.Trim.ToLower = anu.PlugInInst.Trim.ToLower Then
                                                            If ePlug.mvarAI.TANumber = anu.Action_Sub Then selected = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        newitem = New NameValue
                                        newitem.Name = anu.Text
                                        ' For example, plugin "MyPlug" with an empty instance and
                                        ' sub-action 3 gives "MyPlug:_3". Callers must parse this
                                        ' form back to identify the plugin action.
                                        newitem.Value = anu.PlugIn.Trim & ":" & anu.PlugInInst.Trim & "_" & anu.Action_Sub.ToString
                                        newitem.Selected = selected
                                        rList.Add(newitem)

                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

            Next
            Return rList
        End Function

        ''' <summary>
        ''' Lists the display entries for one action type. Returns Nothing when EventManager is not
        ''' set or cannot create the type. A throwaway action is created only to read its type and
        ''' name. For the plugin type, entries are gathered from loaded plugins and then from
        ''' gHSTouchPlug. For every other type, the result is a single entry with Action_Sub 0.
        ''' </summary>
        Private Shared Function Util_ActionNameUIStart(ByVal action_type As ACTION_TYPE) As structANUI()
            Dim anu As structANUI
            Dim anuList As New List(Of structANUI)
            Dim _Action As EvAct_BASE = Nothing
            If EventManager Is Nothing Then
                Return Nothing
            End If

            _Action = EventManager.CreateAction(action_type)
            If _Action Is Nothing Then Return Nothing


            If _Action.Action_Type = ACTION_TYPE.action_plugin Then
                ' No plugin host or plugin table means an empty array, not Nothing, so callers
                ' still see a valid list with no plugin entries.
                If Global_Vars2.gHSPI Is Nothing Then Return anuList.ToArray

                Dim pluginCount As Integer = 0

                If PluginUtil.IOobjs Is Nothing Then Return anuList.ToArray

                Dim plug As AbstractPluginHolder = Nothing
                For j As Integer = 0 To PluginUtil.IOobjs.Count - 1
                    plug = PluginUtil.IOobjs.Values(j)
                    If plug IsNot Nothing Then
                        ' Plugins flagged HasNoInterface are skipped. For the rest, actions are
                        ' numbered from 1 to ActionCount, and that number becomes Action_Sub.
                        If plug.HasNoInterface = False Then
                            pluginCount = pluginCount + 1
                            Try
                                If plug.ActionCount < 1 Then Continue For
                                Try
                                    For i As Integer = 1 To plug.ActionCount
                                        anu = New structANUI
                                        Try
                                            anu.Text = plug.ActionName(i)
                                            ' The plugin identifier is PluginId when it is set;
                                            ' otherwise PluginName is used. This is the value that
                                            ' GetFullActionList compares against the stored
                                            ' pi_Name.
                                            If Not plug.PluginId = "" Then
                                                anu.PlugIn = plug.PluginId
                                            Else
                                                anu.PlugIn = plug.PluginName
                                            End If
                                            anu.PlugInInst = plug.InstanceName
                                            anu.Action = ACTION_TYPE.action_plugin
                                            anu.Action_Sub = i

                                        Catch ex As Exception
                                            ' A failing ActionName call clears Text, so the check
                                            ' below drops that one action and the loop goes on
                                            ' with the next.
                                            anu.Text = Nothing
                                        End Try
                                        If anu.Text IsNot Nothing Then
                                            If String.IsNullOrEmpty(anu.Text.Trim) = False Then
                                                anuList.Add(anu)
                                            End If
                                        End If
                                    Next
                                Catch ex As Exception
                                End Try
                            Catch ex2 As Exception

                            End Try
                        End If
                    End If
                Next

                ' gHSTouchPlug's actions are added with a fixed plugin name and an empty instance,
                ' numbered from 1 in the same way.
                If gHSTouchPlug IsNot Nothing Then
                    If gHSTouchPlug.ActionCount >= 1 Then
                        Try
                            For i As Integer = 1 To gHSTouchPlug.ActionCount
                                anu = New structANUI
                                Try
                                    anu.Text = gHSTouchPlug.ActionName(i)
                                    anu.PlugIn = "HSTouch Server"
                                    anu.PlugInInst = ""

                                    anu.Action = ACTION_TYPE.action_plugin
                                    anu.Action_Sub = i

                                Catch ex As Exception
                                    anu.Text = Nothing
                                End Try
                                If anu.Text IsNot Nothing Then
                                    If String.IsNullOrEmpty(anu.Text.Trim) = False Then
                                        anuList.Add(anu)
                                    End If
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Else
                ' Non-plugin types produce exactly one entry, named by the action's own
                ' ActionName.
                anu = New structANUI
                anu.Action = _Action.Action_Type
                anu.Action_Sub = 0
                anu.PlugIn = ""
                anu.Text = _Action.ActionName
                anuList.Add(anu)
            End If

            Return anuList.ToArray
        End Function


        ' ReSharper disable once InconsistentNaming
        Public Shared Function last_local_backup() As String
            ' Delegates to BackupManager.
            Return BackupManager.last_local_backup()
        End Function

        ' ReSharper disable once ConvertToAutoProperty
        Public Shared Property backup_status As String
            ' ReSharper disable once ConvertToAutoProperty
            Get
                ' The value is always read from BackupManager at the time of the get.
                Return BackupManager.backup_status
            End Get
            Set(value As String)
            End Set
        End Property

        ' ReSharper disable once ConvertToAutoProperty
        Public Shared Property backup_progress As Integer
            ' ReSharper disable once ConvertToAutoProperty
            Get
                Return BackupManager.backup_progress
            End Get
            Set(value As Integer)
            End Set
        End Property

        ' ReSharper disable once ConvertToAutoProperty
        Public Shared Property backup_is_running As Boolean
            ' ReSharper disable once ConvertToAutoProperty
            Get
                Return BackupManager.backup_is_running
            End Get
            Set(value As Boolean)
            End Set
        End Property

        Public Shared Function backup_folder() As String
            Return BackupManager.BackupFolder(False)
        End Function

        Public Shared Function auto_backup_time() As String
            Return BackupManager.auto_backup_time()
        End Function


        ''' <summary>
        ''' Tests whether any bit of the mask is set in value. The non-zero result of And converts
        ''' to True. Example: bit 4 with value 6 gives 6 And 4 = 4, so True; with value 3 it gives
        ''' 0, so False.
        ''' </summary>
        Public Shared Function bit_check(ByVal bit As Integer, ByVal value As Integer) As Boolean
            If (value And bit) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Shared Function available_restore_dates() As String
            Return BackupManager.available_restore_dates()
        End Function

        Public Shared Function available_cloud_restore_dates() As String
            Return BackupManager.available_cloud_restore_dates()
        End Function

        Public Shared Property restore_date_selected As String
            Get
                ' Backed by the shared field _restore_date_selected. restore_files_for_date and
                ' cloud_restore_files_for_date read it, so it must be set before they are called.
                Return _restore_date_selected
            End Get
            Set(value As String)
                _restore_date_selected = value
            End Set
        End Property

        ''' <summary>
        ''' Parses restore_date_selected with DateTime.TryParse under the current culture and asks
        ''' BackupManager for the local files of that date. Text that cannot be parsed is written to
        ''' the console and gives an empty list. An exception from BackupManager is caught and also
        ''' gives an empty list.
        ''' </summary>
        Public Shared Function restore_files_for_date() As List(Of BackupManager.restore_item)
            Dim out As New List(Of BackupManager.restore_item)
            Try
                Dim source As DateTime

                If DateTime.TryParse(restore_date_selected, source) = False Then
                    Console.WriteLine("Unable to parse date in cloud_restore_files_for_date, source: " & restore_date_selected)

                    Return out
                End If

                Return BackupManager.GetRestoreList(source)
            Catch ex As Exception

            End Try
            Return out
        End Function

        Public Shared Function cloud_restore_files_for_date() As List(Of BackupManager.restore_item)
            Dim out As New List(Of BackupManager.restore_item)
            ' When no date is chosen, the cloud list is requested for the current time, without
            ' parsing. A Nothing value also compares equal to "" in VB, so it takes this path too.
            If (restore_date_selected = "") Then

                out = BackupManager.GetCloudRestoreList(DateTime.Now)
                Return out
            End If


            Try
                Dim source As DateTime

                ' Text that is set but cannot be parsed gives an empty list rather than falling
                ' back to the current time.
                If DateTime.TryParse(restore_date_selected, source) = False Then
                    Console.WriteLine("Unable to parse date in cloud_restore_files_for_date, source: " & restore_date_selected)

                    Return out
                End If

                out = BackupManager.GetCloudRestoreList(source)
            Catch ex As Exception

            End Try
            Return out
        End Function

        Public Shared Function current_timezone() As String
            Return gLocationTimeZone
        End Function


        ''' <summary>
        ''' Caches the subscription reply for one minute using last_request. For example, with
        ''' last_request at 10:00:00, a call at 10:00:40 returns the cached reply, while a call at
        ''' 10:01:05 makes a new request. last_request is updated only when a reply is present, so a
        ''' failed request is tried again on the next call. With no connection or no reply, an empty
        ''' SubscriptionInfo is returned.
        ''' </summary>
        Public Shared Function myhs_subscription() As ConnectionInfo.SubscriptionInfo
            If myhs IsNot Nothing Then
                If myhs.MyHSConnection IsNot Nothing Then
                    ' Both operands of And are evaluated, and a cached reply is reused only while
                    ' it is non-null and less than a minute old.
                    If (last_request.AddMinutes(1) > Date.Now) And (myhs.MyHSConnection.SubscriptionReturn IsNot Nothing) Then
                        Return myhs.MyHSConnection.SubscriptionReturn
                    Else
                        ' The request is made synchronously here; its reply is read back from
                        ' SubscriptionReturn just after.
                        myhs.MyHSConnection.SubscriptionRequest(True)
                        If myhs.MyHSConnection.SubscriptionReturn IsNot Nothing Then
                            last_request = DateTime.Now
                            Return myhs.MyHSConnection.SubscriptionReturn
                        End If
                    End If
                End If
            End If
            'bail in failure case
            Return New ConnectionInfo.SubscriptionInfo()
        End Function

        Public Shared Function build_timezone_list() As List(Of dropPair)
            Return New List(Of dropPair)
        End Function

        Public Shared Function config_file_name() As String
            Return gConfigFilename
        End Function

        ''' <summary>
        ''' WebHooksLoad runs on every call, so the shared WebHookList is reloaded before it is
        ''' returned.
        ''' </summary>
        Public Shared Function web_hook_list() As List(Of WebHook)
            WebHooksLoad()
            Return WebHookList
        End Function


        ''' <summary>
        ''' Asks the speech API for the installed voices and collects each description, using
        ''' language id 0. If it fails partway, a warning is logged and the voices collected so far
        ''' are returned.
        ''' </summary>
        Public Shared Function tts_voice_list() As List(Of String)
            Dim VoiceList As New List(Of String)
            Dim t As SpeechLib.ISpeechObjectToken
            Dim sVoice As String
            Dim spVoice As SpeechLib.SpVoice
            Try
                sVoice = ""
                spVoice = New SpeechLib.SpVoice
                For Each t In spVoice.GetVoices("", "")
                    sVoice = t.GetDescription(0)
                    VoiceList.Add(sVoice)
                Next
            Catch ex As Exception
                WriteMon("Warning", "Unable to obtain a list of text-to-speech voices for setup. " & ex.Message)
            End Try

            Return VoiceList
        End Function

        ''' <summary>
        ''' Makes one entry per enum name, with its value found by parsing the name back
        ''' case-insensitively.
        ''' </summary>
        Public Shared Function notification_categories() As List(Of notificationitem)
            Dim OutList As New List(Of notificationitem)
            For Each category As String In [Enum].GetNames(GetType(ZenmeTo.NotificationManager.NotificationCategory))
                Dim newitem = New notificationitem()
                newitem.name = category
                newitem.value = [Enum].Parse(GetType(ZenmeTo.NotificationManager.NotificationCategory), category, True)
                OutList.Add(newitem)
            Next
            Return OutList
        End Function

        ''' <summary>
        ''' Counts unread notifications, with promotional and news items left out as the two flags
        ''' direct. If the call throws, the function ends without a Return, so VB returns the
        ''' Integer default of 0.
        ''' </summary>
        Public Shared Function unread_notification_count() As Integer
            Try
                Return gNotificationManager.NumUnread(NotificationsHidePromo, NotificationsHideNews)
            Catch ex As Exception

            End Try
        End Function




    End Class

End Module
End Namespace
