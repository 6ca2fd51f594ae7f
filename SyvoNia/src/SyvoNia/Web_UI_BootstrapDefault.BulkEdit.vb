' Processes the bulk-edit form posts of a signed-in web session. Each request is routed by its
' "action" value through two Select blocks that share the session's checkedDevices list of device
' references. The first block only maintains that selection: it toggles single references, checks
' every filter match, or clears the list, and returns. The exceptions are check_one, uncheck_one
' and any other action, which fall through; those other actions first store the posted checkboxes
' with SaveCheckedDevices and stop if nothing ends up selected. The second block then copies,
' deletes, recategorises, relocates, re-flags or adds to a dashboard each selected device, and a
' bulk action that runs to the end queues a page REFRESH command.
Imports System.IO.Ports
Imports System.Web
Imports System.Web.HttpUtility
Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui.Views
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Web
Imports Hs.Classes
Imports SyvoNia.AlvoTra
Imports SyvoNia.Extensions
Imports Microsoft.VisualBasic.CompilerServices
Imports HomeSeer.Jui
Imports SyvoNia.Web.Internals
Imports Scheduler
Imports Scheduler.Classes
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions.Regex
Imports System.Windows.Forms
Imports SyvoNia.Global_UtilsVALBEDEX
Imports SyvoNia.Global_UtilsVALBEDEX.functions
Imports PageBuilderAndMenu = Scheduler.PageBuilderAndMenu

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Returns nothing to the caller. All results go through
    ''' SessionsList(sUsername).checkedDevices, the bulk_all_checked flag, pageCommands and the
    ''' device, category, speech and dashboard managers. The method returns silently, with no
    ''' refresh, when the session header or the action value is missing.
    ''' </summary>
    Private Sub BulkEditPost(ByVal state As StateObject, ByVal parts As Specialized.NameValueCollection)
        ' Counts the devices deleted by bulk_delete, one per selected reference that resolves to a
        ' device.
        Dim devcount As Integer
        ' Set when a changed or deleted device has bit 512 of Misc set, so that
        ' gSpeech.CreateVoiceCommands runs once after the loop instead of once per device.
        Dim hs3needvoicecommandrebuild As Boolean = False
        Dim sAction As String = parts("action")
        Dim sUsername As String = ""
        Try
            ' The session user name is read from the "sessionlocal" header; any failure to read it
            ' leaves sUsername empty, which ends the request on the next line.
            sUsername = gWebServer.GetHeaderByName(state, "sessionlocal")
        Catch ex As Exception

        End Try

        ' Every later step indexes SessionsList by this name, so without it there is no selection
        ' to work on.
        If sUsername = "" Then Exit Sub
        If parts("action") Is Nothing Then Exit Sub 'bad data

        ' Shared by the selection cases below for device lookups; each case reassigns it before
        ' use.
        Dim dv As DeviceClass

        ' First pass, selection maintenance only. The checkroot, checkfeature, check_all and
        ' clear_all actions return from here without queuing a refresh.
        Select Case sAction
            ' Toggles a root device and, separately, each of its associated features in the
            ' session selection.
            Case "checkroot"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                Try
                    ' parts("Name") carries the root's reference. A missing or non-numeric value
                    ' throws inside this Try, and the empty Catch leaves the selection unchanged.
                    dv = GetDeviceByRef(Convert.ToInt32(parts("Name")))
                    If Not dv Is Nothing Then
                        ' Toggle: a reference already in the list is removed, and an absent one is
                        ' added. For example, with a selection of {5}, clicking root 5 leaves {}.
                        If Not SessionsList(sUsername).checkedDevices.Contains(dv.HSRef) Then
                            SessionsList(sUsername).checkedDevices.Add(dv.HSRef)
                        Else
                            SessionsList(sUsername).checkedDevices.Remove(dv.HSRef)
                        End If

                        ' Each feature is flipped on its own rather than made to follow the root.
                        ' With root 10 holding features 11 and 12, and 11 already checked, a click
                        ' adds 10 and 12 but removes 11.
                        If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                            For Each f1 As Integer In dv.HSAssociatedDevices
                                If Not SessionsList(sUsername).checkedDevices.Contains(f1) Then
                                    SessionsList(sUsername).checkedDevices.Add(f1)
                                Else
                                    SessionsList(sUsername).checkedDevices.Remove(f1)
                                End If
                            Next
                        End If
                    End If
                Catch ex As Exception

                End Try
                Exit Sub
            ' Toggles one reference as posted, without looking it up, so the reference need not
            ' resolve to an existing device.
            Case "checkfeature"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                Try
                    Dim dvRef As Integer = Convert.ToInt32(parts("Name"))
                    If Not SessionsList(sUsername).checkedDevices.Contains(dvRef) Then
                        SessionsList(sUsername).checkedDevices.Add(dvRef)
                    Else
                        SessionsList(sUsername).checkedDevices.Remove(dvRef)
                    End If
                Catch ex As Exception

                End Try
                Exit Sub

            ' Rebuilds the selection from scratch using the session's filtered Devices list, so
            ' references checked outside the current filter are dropped.
            Case "check_all"
                SessionsList(sUsername).checkedDevices.Clear()
                For Each d As device In SessionsList(sUsername).Devices
                    ' The Try is per device, so a failure on one entry skips only that entry and
                    ' the loop goes on.
                    Try
                        Dim has_matching_child As Boolean = False
                        ' A device qualifies when its root matches the filter or when at least one
                        ' child does. The child scan stops at the first match.
                        If d.filter_match_root Then
                            has_matching_child = True
                        End If
                        If has_matching_child = False Then
                            For Each child As child In d.children
                                If child.filter_match_child Then
                                    has_matching_child = True
                                    Exit For
                                End If
                            Next
                        End If
                        If has_matching_child Then
                            ' The root's primary_ref is added first. Its associated features are
                            ' then added only if not yet present, so a feature is not listed
                            ' twice.
                            SessionsList(sUsername).checkedDevices.Add(d.primary_ref)
                            dv = GetDeviceByRef(d.primary_ref)
                            If Not dv Is Nothing Then
                                If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                                    For Each f1 As Integer In dv.HSAssociatedDevices
                                        If Not SessionsList(sUsername).checkedDevices.Contains(f1) Then
                                            SessionsList(sUsername).checkedDevices.Add(f1)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
                Exit Sub

            ' Empties the selection and returns without touching bulk_all_checked.
            Case "clear_all"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                SessionsList(sUsername).checkedDevices.Clear()
                Exit Sub

            ' These two actions neither store the posted checkboxes nor require a non-empty
            ' selection, because they edit the selection themselves in the second pass.
            Case "check_one", "uncheck_one"
                ' done there cause this a AJax action in many cases
            Case Else
                ' we only have to save the checked values once for all from the parts variable for all post actions
                SaveCheckedDevices(parts, sUsername)
                ' Every other action needs at least one selected reference. An empty list, or a
                ' session entry that cannot be read (the Catch), ends the request without a
                ' refresh.
                Try
                    If Not SessionsList(sUsername).checkedDevices.Count > 0 Then Exit Sub
                Catch ex As Exception
                    Exit Sub
                End Try

        End Select

        ' Second pass, which performs the action on the references now in
        ' SessionsList(sUsername).checkedDevices.
        Select Case sAction
            'Note: code below assumes a saved control cycle as above or as done after a HSAjLib postback

            Case "uncheck_one"
                ' Each failure inside this case is swallowed, leaving whatever removals happened
                ' before it in place.
                Try
                    ' A missing "id" key yields Nothing, which fails the TypeOf test, so the
                    ' request does nothing here.
                    If TypeOf parts("id") Is String Then
                        ' "chk_all" is the master checkbox; unchecking it empties the selection
                        ' and drops the all-checked state.
                        If parts("id") = "chk_all" Then
                            SessionsList(sUsername).checkedDevices.Clear()
                            bulk_all_checked = False
                        Else
                            ' Everything after the first four characters of the checkbox id is
                            ' parsed as the device reference; an id made of a four-character
                            ' prefix and "42" selects device 42.
                            dv = GetDeviceByRef(Convert.ToInt32(parts("id").Substring(4)))
                            If Not dv Is Nothing Then
                                ' Unchecking a root also removes all of its features, while
                                ' unchecking a feature or standalone device removes only that
                                ' reference.
                                If dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                    SessionsList(sUsername).checkedDevices.Remove(dv.HSRef)
                                    If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                                        For Each f1 As Integer In dv.HSAssociatedDevices
                                            SessionsList(sUsername).checkedDevices.Remove(f1)
                                        Next
                                    End If
                                Else
                                    SessionsList(sUsername).checkedDevices.Remove(dv.HSRef)
                                End If
                            End If
                            ' Any single uncheck means the set is no longer "all", so the flag is
                            ' cleared.
                            If bulk_all_checked = True Then
                                bulk_all_checked = False
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            ' Mirror of uncheck_one: the master box selects everything, and a single box adds one
            ' device or a root with all its features.
            Case "check_one"
                Try
                    If TypeOf parts("id") Is String Then
                        If parts("id") = "chk_all" Then
                            ' add all deviceref to selected list
                            Dim de As DictionaryEntry
                            ' The list is cleared first so that checking all never leaves earlier
                            ' entries twice.
                            SessionsList(sUsername).checkedDevices.Clear()
                            bulk_all_checked = True
                            ' Unlike check_all in the first pass, this takes every device in
                            ' DeviceListSync, whatever the session filter.
                            For Each de In Scheduler.Global_Lists.DeviceListSync
                                dv = CType(de.Value, DeviceClass)
                                If Not dv Is Nothing Then
                                    Try
                                        ' The per-device Try keeps one failing add from stopping
                                        ' the rest of the loop.
                                        SessionsList(sUsername).checkedDevices.Add(dv.HSRef)
                                    Catch ex As Exception

                                    End Try
                                End If
                            Next
                        Else
                            ' add only checked deviceref to selected list
                            dv = GetDeviceByRef(Convert.ToInt32(parts("id").Substring(4)))
                            If Not dv Is Nothing Then
                                ' A single check ends the all-checked state even though the device
                                ' is being added.
                                bulk_all_checked = False
                                ' Checking a root also selects every associated feature; other
                                ' relationships add only the device itself.
                                If dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                    SessionsList(sUsername).checkedDevices.Add(dv.HSRef)
                                    If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                                        For Each f1 As Integer In dv.HSAssociatedDevices
                                            SessionsList(sUsername).checkedDevices.Add(f1)
                                        Next
                                    End If
                                Else
                                    SessionsList(sUsername).checkedDevices.Add(dv.HSRef)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try

            ' Makes new copies of the selected devices. Roots and standalone devices are copied
            ' together with those of their features that are also selected, and a selected feature
            ' is copied on its own only when its root is not selected.
            Case "bulk_copy"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                ' A single Try wraps the whole loop, so the first exception stops the remaining
                ' copies, skips the clear of the selection and writes the message to the console.
                Try

                    Dim dv2 As DeviceClass 'FROM
                    Dim dvnew As DeviceClass

                    ' Each selected reference is visited once; a feature whose root is also
                    ' selected is skipped by the Child test below because the root's branch copies
                    ' it.
                    For Each d As String In SessionsList(sUsername).checkedDevices

                        If d IsNot Nothing Then
                            dv2 = GetDeviceByRef(Convert.ToInt32(d))
                            If Not dv2 Is Nothing Then
                                ' Roots and standalone devices are copied here; features are
                                ' handled by the ElseIf branch further down.
                                If dv2.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Or dv2.HSRelationship = HomeSeerAPI.Enums.eRelationship.Standalone Then

                                    WriteMon("MultiDevice Copy", "Source: " & DeviceName(dv2, False, False, False) & ", Destination location: Copy", "", 0, "HomeSeer", 0, True, 0, 0)

                                    ' Note, this function was cut/copied from the single device copy routine
                                    ' to create the destination device

                                    Dim new_dv As New DeviceClass
                                    ' The copy starts as a full clone of the source. It then gets
                                    ' a fresh reference, a " Copy" name suffix and an empty
                                    ' interface, and its association list is emptied so it does
                                    ' not point at the source's features.
                                    CopyDeviceClass(new_dv, dv2)
                                    new_dv.HSRef = GenDevRef()
                                    new_dv.HSName &= " Copy" 'assumes this is a top level device (not associated type child)
                                    new_dv.HSInterface = "" ' maybe indicate it is copied
                                    new_dv.HSAssociatedDevice_ClearAll()

                                    ' The device is created before its database update and before
                                    ' the change event, which both refer to new_dv.HSRef.
                                    DV_Request(DeviceList_Request.eCreateDevice, new_dv)
                                    DoDBConfigItem(DBDoWhat.eUpdate, new_dv, 0) 'needs to be done before any sub types are created

                                    SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, new_dv.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Added, "Device Added")

                                    ' The relationship was cloned from the source, so this tests
                                    ' whether the source was a root.
                                    If new_dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then

                                        'copy the associated deviceref if and only 
                                        'if they are in the bulk copy selection
                                        For Each assocdv As Integer In dv2.HSAssociatedDevices
                                            ' Only features that are also in the selection are
                                            ' copied. With root 10 holding features 11 and 12 and
                                            ' a selection of {10, 11}, the result is a copy of 10
                                            ' with one new feature cloned from 11.
                                            If SessionsList(sUsername).checkedDevices.Contains(assocdv) Then
                                                Dim new_dvSub As New DeviceClass
                                                Dim dv2sub As DeviceClass = GetDeviceByRef(assocdv)
                                                If dv2sub IsNot Nothing Then
                                                    CopyDeviceClass(new_dvSub, dv2sub)
                                                    new_dvSub.HSRef = GenDevRef()
                                                    new_dvSub.HSInterface = "" ' maybe indicate it is copied
                                                    ' The cloned feature is forced to Child, its cloned
                                                    ' associations are dropped, and it is linked both
                                                    ' ways to the new root so the pair refer to each
                                                    ' other.
                                                    new_dvSub.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child
                                                    new_dvSub.HSAssociatedDevice_ClearAll()
                                                    new_dvSub.HSAssociatedDevice_Add(new_dv.HSRef) 'add this to the new root
                                                    new_dv.HSAssociatedDevice_Add(new_dvSub.HSRef) 'add the new sub to the new root

                                                    ' Each new feature is created after the new root
                                                    ' already exists, with its link to the new root set
                                                    ' beforehand.
                                                    DV_Request(DeviceList_Request.eCreateDevice, new_dvSub)

                                                    SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, new_dvSub.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Added, "Feature Added")
                                                End If
                                            End If
                                        Next
                                    End If
                                ElseIf dv2.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child Then
                                    'copy this root device, if it is an independent child (or of another root device that is not in the bulk copy selection
                                    If dv2.HSAssociatedDevices Is Nothing OrElse dv2.HSAssociatedDevices.Count <> 1 OrElse Not SessionsList(sUsername).checkedDevices.Contains(dv2.HSAssociatedDevices(0)) Then
                                        ' Reached for a feature with no association, with more
                                        ' than one association, or whose single root is not in the
                                        ' selection.
                                        WriteMon("MultiDevice Copy", "Source: " & DeviceName(dv2, False, False, False) & ", Destination location: Copy", "", 0, "HomeSeer", 0, True, 0, 0)

                                        Dim new_dv As New DeviceClass
                                        ' The clone keeps the source's association list, so
                                        ' HSAssociatedDevices(0) still names the source's root.
                                        CopyDeviceClass(new_dv, dv2)
                                        new_dv.HSRef = GenDevRef()
                                        new_dv.HSName &= " Copy" 'assumes this is a top level device (not associated type child)
                                        new_dv.HSInterface = "" ' maybe indicate it is copied

                                        'if parent in associate list, then copy as association
                                        Dim dv2root As DeviceClass = Nothing
                                        If new_dv.HSAssociatedDevices IsNot Nothing AndAlso new_dv.HSAssociatedDevices.Count > 0 Then dv2root = GetDeviceByRef(new_dv.HSAssociatedDevices(0))
                                        If dv2root IsNot Nothing Then
                                            ' The new feature is placed after the root's existing
                                            ' features: a root with 3 features gives it
                                            ' DisplayIndex 4.
                                            new_dv.DisplayIndex = dv2root.HSAssociatedDevices.Count + 1
                                            ' The copied feature joins the same root as its
                                            ' source, and its cloned association already points
                                            ' back to that root.
                                            dv2root.HSAssociatedDevice_Add(new_dv.HSRef) 'add the new sub to the new root
                                        End If

                                        DV_Request(DeviceList_Request.eCreateDevice, new_dv)
                                        DoDBConfigItem(DBDoWhat.eUpdate, new_dv, 0)

                                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, new_dv.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Added, "Feature Added")
                                    End If

                                End If

                            End If
                        End If

                    Next

                    ' The selection is emptied only after every copy succeeded, so the next action
                    ' starts with no devices checked.
                    SessionsList(sUsername).checkedDevices.Clear()

                Catch ex As Exception
                    Console.WriteLine("Error copying device: " & ex.Message)
                End Try

            ' Adds each posted category to every selected device. The selection is kept
            ' afterwards, so further actions can use it.
            Case "bulk_add_category"
                Try
                    Dim VL As New ArrayList 'to handle possible Request names with comma
                    Dim lstCategoriesToAdd As New List(Of String)
                    ' Scans all posted keys for category checkboxes; keys that are Nothing, such
                    ' as values posted without a name, are skipped.
                    For i As Integer = 0 To parts.Count - 1
                        Dim sKey As String = parts.GetKey(i)
                        If sKey Is Nothing Then Continue For
                        Dim sValue As String = parts(sKey).Trim
                        ' The category name is whatever follows the 14-character prefix
                        ' "bulk_category_": the key "bulk_category_Lights" with value "on" adds
                        ' "Lights".
                        If sKey.StartsWith("bulk_category_") And sValue.ToLower = "on" Then
                            lstCategoriesToAdd.Add(sKey.Substring(14))
                        End If
                    Next
                    ' With no category ticked, no device is touched.
                    If lstCategoriesToAdd.Count > 0 Then
                        For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices
                            ' DeviceListSync is keyed by "K" plus the reference, so reference 42
                            ' is looked up as "K42"; unknown references give Nothing and are
                            ' skipped.
                            Dim dev As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                            If dev IsNot Nothing Then
                                For Each sCategory In lstCategoriesToAdd
                                    ' An empty name, as from a bare prefix key, is not applied.
                                    If sCategory <> "" Then gCategories.AddCategoryToDevice(dev.HSRef, sCategory)
                                Next
                            End If
                        Next
                    End If

                Catch ex As Exception

                End Try

            ' Removes each posted category from every selected device, then empties the selection.
            Case "bulk_remove_category"
                Try
                    Dim VL As New ArrayList 'to handle possible Request names with comma
                    Dim lstCategoriesToAdd As New List(Of String)
                    For i As Integer = 0 To parts.Count - 1
                        Dim sKey As String = parts.GetKey(i)
                        If sKey Is Nothing Then Continue For
                        Dim sValue As String = parts(sKey).Trim
                        ' The name follows the 21-character prefix "bulk_category_remove_": the
                        ' key "bulk_category_remove_Lights" with value "on" removes "Lights".
                        If sKey.StartsWith("bulk_category_remove_") And sValue.ToLower = "on" Then
                            lstCategoriesToAdd.Add(sKey.Substring(21))
                        End If
                    Next
                    If lstCategoriesToAdd.Count > 0 Then
                        For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices
                            Dim dev As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                            If dev IsNot Nothing Then
                                For Each sCategory In lstCategoriesToAdd
                                    If sCategory <> "" Then gCategories.AddCategoryToDevice(dev.HSRef, sCategory) 'called ADD to create the category if it is not already existing
                                    If sCategory <> "" Then gCategories.RemoveCategoryFromDevice(dev.HSRef, sCategory)
                                Next
                            End If
                        Next
                    End If

                    ' Reached only when no exception occurred earlier in the Try; an earlier
                    ' failure keeps the selection.
                    SessionsList(sUsername).checkedDevices.Clear()

                Catch ex As Exception

                End Try
            ' Replaces the user-access string of every selected device with the users whose boxes
            ' were posted.
            Case "bulk_set_user_access"
                ' An empty selection gets a warning popup and returns before the refresh is
                ' queued.
                If SessionsList(sUsername).checkedDevices.Count = 0 Then
                    pageCommands.Add("popwarningmessage", "No devices selected!")
                    Exit Sub
                End If
                Try
                    Dim lstUserAccessToAdd As New ArrayList
                    For i As Integer = 0 To parts.Count - 1
                        Dim sKey As String = parts.GetKey(i)
                        If sKey Is Nothing Then Continue For
                        Dim sValue As String = parts(sKey).Trim
                        ' Every key starting with "user_" counts, whatever its value; "user_Alice"
                        ' contributes "Alice".
                        If sKey.StartsWith("user_") Then lstUserAccessToAdd.Add(sKey.Substring(5))
                        ' Checked after every key, so once "Any" appears the list collapses to it
                        ' alone. Posting user_Bob, user_Any and user_Carol gives just "Any".
                        If lstUserAccessToAdd.Contains("Any") Then
                            lstUserAccessToAdd.Clear()
                            lstUserAccessToAdd.Add("Any")
                        End If
                    Next
                    ' The names are joined with "|": Alice and Bob give "Alice|Bob".
                    Dim useraccessstring As String = String.Join("|", lstUserAccessToAdd.ToArray)
                    ' When no user box was posted the string is empty and no device is changed.
                    If useraccessstring <> "" Then
                        For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices
                            Dim dev As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                            If dev IsNot Nothing Then
                                dev.HSUserAccess = useraccessstring
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try

            ' Deletes every selected device through hsiface, with a root taking all of its
            ' features with it.
            Case "bulk_delete"
                ' also delete associated deviceref
                Try
                    For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                        If sCheckboxDevice IsNot Nothing Then
                            Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                            If dv2 IsNot Nothing Then
                                ' The voice bit is read before the device is gone so the
                                ' voice-command rebuild can still be triggered.
                                If (dv2.Misc And 512UI) = 512UI Then hs3needvoicecommandrebuild = True
                                If dv2.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                    ' For a root, each associated feature is deleted before the
                                    ' root itself.
                                    For Each assocdv As Integer In dv2.HSAssociatedDevices
                                        hsiface.DeleteDevice(Convert.ToInt32(assocdv))
                                    Next
                                End If
                                hsiface.DeleteDevice(dv2.HSRef)
                                devcount += 1
                            End If
                        End If
                    Next
                    ' One rebuild after the whole loop covers every deleted device that had bit
                    ' 512 set.
                    If hs3needvoicecommandrebuild = True Then
                        gSpeech.CreateVoiceCommands()
                    End If
                Catch ex As Exception

                End Try

            ' Only devices whose bit 512 of Misc is clear are changed, so already-enabled devices
            ' get no log line, database write or change event.
            Case "bulk_enable_voice"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices ' a list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If Not dv2 Is Nothing Then
                        If Not (dv2.Misc And 512UI) > 0 Then
                            WriteMon("MultiDevice Enable Local Voice Control", "Device: " & DeviceName(dv2, False, False, False) & " is enabled.", "", 0, "HomeSeer", 0, True, 0, 0)
                            ' The flag is set through MISC_Set, then stored with DoDBConfigItem
                            ' and announced with a Changed config event, the same three steps
                            ' every flag case below uses.
                            dv2.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Local Voice Enabled")
                        End If
                    End If
                Next

            ' Sets both ECHOSH and AUTO_VOICE_COMMAND on every selected device without checking
            ' their current state, so each device is logged and written every time.
            Case "bulk_enable_amazon_access"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices ' a list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If Not dv2 Is Nothing Then
                        WriteMon("MultiDevice Enable Amazon Alexa Discovery", "Device: " & DeviceName(dv2, False, False, False) & " is enabled.", "", 0, "HomeSeer", 0, True, 0, 0)
                        dv2.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.ECHOSH)
                        dv2.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
                        DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Amazon Alexa Discovery Enabled")
                    End If
                Next

            ' Clears only ECHOSH, so local voice control stays as it was.
            Case "bulk_disable_amazon_access"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If Not dv2 Is Nothing Then
                        WriteMon("MultiDevice Disable Amazon Alexa Discovery", "Device: " & DeviceName(dv2, False, False, False) & " is disabled.", "", 0, "HomeSeer", 0, True, 0, 0)
                        dv2.MISC_Clear(Nothing, HomeSeerAPI.Enums.dvMISC.ECHOSH)
                        DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Amazon Alexa Discovery Disabled")
                    End If
                Next

            ' Like the Amazon case: sets GOOGLE and AUTO_VOICE_COMMAND unconditionally on every
            ' selected device.
            Case "bulk_enable_google_access"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices ' a list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If Not dv2 Is Nothing Then
                        WriteMon("MultiDevice Enable Google Home Discovery", "Device: " & DeviceName(dv2, False, False, False) & " is enabled.", "", 0, "HomeSeer", 0, True, 0, 0)
                        dv2.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.GOOGLE)
                        dv2.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
                        DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Google Home Discovery Enabled")
                    End If
                Next

            ' Clears Google discovery by masking Misc directly rather than through MISC_Clear.
            Case "bulk_disable_google_access"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If Not dv2 Is Nothing Then
                        WriteMon("MultiDevice Disable Google Home Discovery", "Device: " & DeviceName(dv2, False, False, False) & " is disabled.", "", 0, "HomeSeer", 0, True, 0, 0)
                        ' And Not removes only bit 4194304: a Misc of 4194816 (4194304 + 512)
                        ' becomes 512, and a device without the bit is unchanged.
                        dv2.Misc = dv2.Misc And Not 4194304UI
                        DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Google Home Discovery Disabled")
                    End If
                Next

            ' Acts only on devices with bit 512 set, and turns off local voice, Google and Amazon
            ' discovery together.
            Case "bulk_disable_voice"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices ' a list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If Not dv2 Is Nothing Then
                        If (dv2.Misc And 512UI) > 0 Then
                            WriteMon("MultiDevice Disable Local Voice Control (disables Google/Amazon discovery also)", "Device: " & DeviceName(dv2, False, False, False) & " is disable.", "", 0, "HomeSeer", 0, True, 0, 0)
                            dv2.MISC_Clear(Nothing, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
                            dv2.MISC_Clear(Nothing, HomeSeerAPI.Enums.dvMISC.GOOGLE)
                            dv2.MISC_Clear(Nothing, HomeSeerAPI.Enums.dvMISC.ECHOSH)
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Local Voice Disabled (disables Google/Amazon discovery also)")
                        End If
                    End If
                Next

            ' Sets bit 2097152 of Misc on each selected device that lacks it; devices that already
            ' have it are left alone and not logged.
            Case "bulk_hide_from_mobile"
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        If Not (dv2.Misc And 2097152UI) > 0 Then
                            WriteMon("MultiDevice Hide from Mobile", "Device: " & DeviceName(dv2, False, False, False) & " is being hidden from mobile views.", "", 0, "HomeSeer", 0, True, 0, 0)

                            ' Or adds the bit without touching the others: a Misc of 32 becomes
                            ' 2097184.
                            dv2.Misc = dv2.Misc Or 2097152UI
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "HIDE MOBILE")

                        End If
                    End If
                Next

            ' Reverse of the hide-from-mobile case; it acts only where bit 2097152 is set.
            Case "bulk_show_in_mobile"
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        If (dv2.Misc And 2097152UI) > 0 Then
                            WriteMon("MultiDevice Show in Mobile", "Device: " & DeviceName(dv2, False, False, False) & " is being shown in mobile views.", "", 0, "HomeSeer", 0, True, 0, 0)
                            dv2.Misc = dv2.Misc And Not 2097152UI
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "SHOW MOBILE")
                        End If
                    End If
                Next

            ' Sets bit 32 of Misc on each selected device that lacks it; a Misc of 8 becomes 40.
            Case "bulk_hide"
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        If Not (dv2.Misc And 32UI) > 0 Then
                            WriteMon("MultiDevice Hide", "Device: " & DeviceName(dv2, False, False, False) & " is being hidden.", "", 0, "HomeSeer", 0, True, 0, 0)
                            dv2.Misc = dv2.Misc Or 32UI
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Hidden")
                        End If
                    End If
                Next

            ' Clears bit 32 of Misc where set; a Misc of 40 becomes 8.
            Case "bulk_unhide"
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        If (dv2.Misc And 32UI) > 0 Then
                            WriteMon("MultiDevice UnHide", "Device: " & DeviceName(dv2, False, False, False) & " is being unhidden.", "", 0, "HomeSeer", 0, True, 0, 0)
                            dv2.Misc = dv2.Misc And Not 32UI
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Unhidden")
                        End If
                    End If
                Next

            ' Clears bit 8 of Misc on devices that have it, so only those devices are logged and
            ' written.
            Case "bulk_disable_nolog"
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        If (dv2.Misc And 8UI) > 0 Then
                            WriteMon("MultiDevice Disable No Log", "Device: " & DeviceName(dv2, False, False, False) & " is being set to log.", "", 0, "HomeSeer", 0, True, 0, 0)
                            dv2.Misc = dv2.Misc And Not 8UI
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Logging Enabled")
                        End If
                    End If
                Next

            ' Sets bit 8 of Misc on devices that lack it; a Misc of 32 becomes 40.
            Case "bulk_enable_nolog"
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        If Not (dv2.Misc And 8UI) > 0 Then
                            WriteMon("MultiDevice Enable No Log", "Device: " & DeviceName(dv2, False, False, False) & " is being set to not log.", "", 0, "HomeSeer", 0, True, 0, 0)
                            dv2.Misc = dv2.Misc Or 8UI
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Logging Disabled")
                        End If
                    End If
                Next

            ' One case for all four history actions. The inner Select picks the mode, and the
            ' shared loop applies it.
            Case "bulk_history_value", "bulk_history_string", "bulk_history_both", "bulk_history_off"

                ' bulk_history_off has no inner case, so it keeps this starting value of 0.
                Dim history_mode As eDeviceHistoryMode = 0
                Dim unsupported_count As Integer = 0

                Select Case sAction
                    Case "bulk_history_value"
                        history_mode = eDeviceHistoryMode.value
                    Case "bulk_history_string"
                        history_mode = eDeviceHistoryMode.status
                    Case "bulk_history_both"
                        history_mode = eDeviceHistoryMode.value_and_status
                End Select

                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs

                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then

                        ' Devices that DeviceHistoryRecorder does not support are counted and
                        ' reported in a single summary line instead of one line each.
                        If Not DeviceHistoryRecorder.Supports(dv2) Then
                            unsupported_count += 1
                        Else
                            ' Only devices whose current mode differs are written, so repeating
                            ' the same action causes no database writes.
                            If dv2.HistoryMode <> history_mode Then
                                WriteMon("MultiDevice History Recording", "Device: " & DeviceName(dv2, False, False, False) & " history recording is being set to " & history_mode.ToString & ".", "", 0, "HomeSeer", 0, True, 0, 0)
                                dv2.HistoryMode = history_mode
                                DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                                SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device History Recording Changed")
                            End If
                        End If
                    End If
                Next

                ' The summary appears only when at least one device was skipped.
                If unsupported_count > 0 Then
                    WriteMon("MultiDevice History Recording", unsupported_count.ToString & " VALBEDEX root device(s) skipped: they have no value or status to record. Their features can be recorded instead.", "", 0, "HomeSeer", 0, True, 0, 0)
                End If

            ' Clears bit 128 of Misc on selected devices that have it.
            Case "bulk_disable_powerfail"
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        If (dv2.Misc And 128UI) > 0 Then
                            WriteMon("MultiDevice Disable Powerfail", "Device: " & DeviceName(dv2, False, False, False) & " is being excluded from powerfail.", "", 0, "HomeSeer", 0, True, 0, 0)
                            dv2.Misc = dv2.Misc And Not 128UI
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Logging Enabled")
                        End If
                    End If
                Next

            ' Sets bit 128 of Misc on selected devices that lack it; a Misc of 8 becomes 136.
            Case "bulk_enable_powerfail"
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        If Not (dv2.Misc And 128UI) > 0 Then
                            WriteMon("MultiDevice Enable Powerfail", "Device: " & DeviceName(dv2, False, False, False) & " is included in powerfail.", "", 0, "HomeSeer", 0, True, 0, 0)
                            dv2.Misc = dv2.Misc Or 128UI
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Logging Disabled")
                        End If
                    End If
                Next

                'new bulk ops added 1/18/2017
            Case "bulk_disable_last_change_update"
                ' Clears bit 4096 of Misc where set; devices without it are not touched.
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        If (dv2.Misc And 4096UI) > 0 Then
                            WriteMon("MultiDevice Disable Powerfail", "Device: " & DeviceName(dv2, False, False, False) & " last change updates on change or set.", "", 0, "HomeSeer", 0, True, 0, 0)
                            dv2.Misc = dv2.Misc And Not 4096UI
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Updates on Change or Set")
                        End If
                    End If
                Next

            ' Sets bit 4096 of Misc where clear; a Misc of 0 becomes 4096.
            Case "bulk_enable_last_change_update"
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices 'list of device refs
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        If Not (dv2.Misc And 4096UI) > 0 Then
                            WriteMon("MultiDevice Enable Powerfail", "Device: " & DeviceName(dv2, False, False, False) & " last change updates on status change only.", "", 0, "HomeSeer", 0, True, 0, 0)
                            dv2.Misc = dv2.Misc Or 4096UI
                            DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Updates on Status Change Only")
                        End If
                    End If
                Next


            ' Moves every selected device to the posted first location, then empties the
            ' selection.
            Case "bulk_change_loc1"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                ' A missing field leaves the Select without changing anything, but the refresh
                ' below is still queued.
                If parts("newloc1") Is Nothing Then Exit Select
                ' The value is used as posted, so an empty field sets every selected location to
                ' an empty string.
                Dim newLocation As String = parts("newloc1")
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        WriteMon("MultiDevice Move", "Old " & gLocLabel & ": " & dv2.HSLocation & ", New " & gLocLabel & ": " & newLocation & ", Device name is: " & dv2.HSName, "", 0, "HomeSeer", 0, True, 0, 0)
                        dv2.HSLocation = newLocation
                        ' Moving a device whose bit 512 is set triggers one voice-command rebuild
                        ' after the loop.
                        If (dv2.Misc And 512UI) = 512UI Then hs3needvoicecommandrebuild = True
                        DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                    End If
                Next
                ' The selection is emptied whether or not any device was found.
                SessionsList(sUsername).checkedDevices.Clear()
                If hs3needvoicecommandrebuild = True Then
                    gSpeech.CreateVoiceCommands()
                End If

            ' Same as bulk_change_loc1 but for HSLocation2, labelled with gLocLabel2 in the log.
            Case "bulk_change_loc2"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                If parts("newloc2") Is Nothing Then Exit Select
                Dim newLocation As String = parts("newloc2")
                For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices
                    Dim dv2 As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                    If dv2 IsNot Nothing Then
                        WriteMon("MultiDevice Move", "Old " & gLocLabel2 & ": " & dv2.HSLocation2 & ", New " & gLocLabel2 & ": " & newLocation & ", Device name is: " & dv2.HSName, "", 0, "HomeSeer", 0, True, 0, 0)
                        dv2.HSLocation2 = newLocation
                        If (dv2.Misc And 512UI) = 512UI Then hs3needvoicecommandrebuild = True
                        DoDBConfigItem(DBDoWhat.eUpdate, dv2, 0)
                    End If
                Next
                SessionsList(sUsername).checkedDevices.Clear()
                If hs3needvoicecommandrebuild = True Then
                    gSpeech.CreateVoiceCommands()
                End If

            ' Adds a widget for each selected root, standalone or unset device to a dashboard,
            ' creating the dashboard first when a new name is posted.
            Case "bulk_add_to_dashboard"   'SessionsList(sUsername).checkedDevices is a list of deviceref
                Try
                    Dim new_dashboard As String = ""
                    ' A non-empty "new_dashboard" takes precedence over "select_dashboard", and
                    ' its name is used for the widgets after creation.
                    If Global_Utils.StringIsNullOrEmpty(parts("new_dashboard")) = False Then
                        new_dashboard = parts("new_dashboard")
                        If Not Global_Utils.StringIsNullOrEmpty(new_dashboard) Then
                            Dim result As String = gDashboardManager.GetUserDashboards(GetUserID(user)).NewDashboard(parts("new_dashboard"), GetUserID(user))
                            ' A non-empty result from NewDashboard is shown as a warning, and the
                            ' method returns before any widget or refresh.
                            If result <> "" Then
                                pageCommands.Add("popwarningmessage", result)
                                Exit Sub
                            End If
                        End If
                    Else
                        ' Otherwise the existing dashboard chosen in the form is used.
                        If Not parts("select_dashboard") Is Nothing Then
                            new_dashboard = parts("select_dashboard")
                        End If
                    End If
                    ' With neither field given, no widget is added and the request only refreshes.
                    If Not Global_Utils.StringIsNullOrEmpty(new_dashboard) Then
                        For Each sCheckboxDevice As String In SessionsList(sUsername).checkedDevices
                            Dim hs_dv As DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & sCheckboxDevice)
                            If Not hs_dv Is Nothing Then
                                ' Features (Child) are skipped, so only top-level devices get
                                ' widgets.
                                If hs_dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Or hs_dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Standalone Or hs_dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Not_Set Then

                                    WriteMon("MultiDevice Add to Dashboard", "Dashboard: " & new_dashboard & ", Device name is: " & hs_dv.HSName, "", 0, "HomeSeer", 0, True, 0, 0)
                                    ' The helper's returned widget id is used to look up the
                                    ' widget; an empty id means no display settings are applied.
                                    Dim valbedex_Widget_Ref As String = AddDeviceToDashboardHelper(hs_dv.HSRef.ToString, new_dashboard)
                                    If Not Global_Utils.StringIsNullOrEmpty(valbedex_Widget_Ref) Then
                                        Dim valbedex_Widget As Object = gDashboardManager.GetUserDashboards(GetUserID(user)).WidgetById(valbedex_Widget_Ref)
                                        ' All four display options start off, and each is turned
                                        ' on only when its checkbox was posted as "on".
                                        valbedex_Widget.ShowName = False
                                        valbedex_Widget.ShowLocation2 = False
                                        valbedex_Widget.ShowLocation1 = False
                                        valbedex_Widget.ShowFeatureBar = False
                                        If parts("show_feature_bar") = "on" Then valbedex_Widget.ShowFeatureBar = True
                                        If parts("show_name") = "on" Then valbedex_Widget.ShowName = True
                                        If parts("show_location2") = "on" Then valbedex_Widget.ShowLocation2 = True
                                        If parts("show_location1") = "on" Then valbedex_Widget.ShowLocation1 = True
                                    End If
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try

            ' Any action not listed, including unknown ones, returns without a refresh.
            Case Else
                Exit Sub

        End Select
        ' Reached after every bulk case that did not return early, telling the page to reload and
        ' show the changes.
        pageCommands.Add("REFRESH", "TRUE")

    End Sub


End Class
End Namespace
