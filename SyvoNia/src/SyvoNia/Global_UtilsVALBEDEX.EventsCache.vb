' Provides the shared helpers that page templates call to read the current user's filter
' selections and per-session settings, and maintains DevicesInEventsCache, a map from event
' reference to the devices that its triggers, conditions and actions mention.
' DevicesInEventsCacheInit starts a polling thread that rebuilds the whole cache whenever
' DeviceInEventsCacheNeedsRebuild is set. UpdateSingleEventCacheItem refreshes one event on its
' own thread, or asks for a full rebuild if one is already running. Both paths walk DeviceListSync
' and pass through AddDeviceToEvent into AddEventCacheItem, which writes under
' DevicesInEventsCacheLock and keeps one item per device per event. Each filter lookup catches its
' own exceptions, so a user with no FiltersList entry gets an empty list, an empty string, False
' or True, depending on the method.
#If Not NET6_0 = True Then
Imports System.Management
Imports System.Collections.Concurrent
Imports RssToolkit.Rss
Imports Scriban
Imports System.CodeDom.Compiler
Imports Scheduler
Imports HomeSeerAPI
Imports System.IO.MemoryMappedFiles
Imports HomeSeer.PluginSdk.Logging
Imports HS.Gather.PlugIns
Imports HomeSeer.Jui.Types
Imports HomeSeer.PluginSdk.DeviceFeatures
Imports HomeSeer.PluginSdk
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Scripts
Imports System.Web.WebSockets
Imports HomeSeer.PluginSdk.Utility
Imports Newtonsoft.Json

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX
    Partial Public NotInheritable Class functions
#If False Then ' second copies of SessionsList, FiltersList and CONST_LOG_PAGE_SIZE: the callers use the ones in Global_UtilsVALBEDEX.vb
        Public Shared SessionsList As ConcurrentDictionary(Of String, SessionItem)
        Public Shared FiltersList As ConcurrentDictionary(Of String, filterssave)
        Public Const CONST_LOG_PAGE_SIZE As Integer = 1000
#End If

        ''' <summary>
        ''' Fills three sorted lists through SetLocationsList for the current user and returns the
        ''' values of the first one, in the list's key order; the other two lists are discarded. If
        ''' SetLocationsList yields no entries, the array is sized -1 and the result is an empty
        ''' array. If an exception is thrown, the result is never assigned and the function returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function locations() As String()
            Try

                Dim lLocationsList As New SortedList
                Dim loldLocationsList As New SortedList
                Dim lLocation2sList As New SortedList
                SetLocationsList(lLocationsList, loldLocationsList, lLocation2sList, state.UserName, False)
                Dim lLocations(lLocationsList.Count - 1) As String
                lLocationsList.Values.CopyTo(lLocations, 0)
                locations = lLocations
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Does the same work as locations, but returns the values of the second list,
        ''' loldLocationsList.
        ''' </summary>
        Public Shared Function locations2() As String()
            Try

                Dim lLocationsList As New SortedList
                Dim loldLocationsList As New SortedList
                Dim lLocation2sList As New SortedList
                SetLocationsList(lLocationsList, loldLocationsList, lLocation2sList, state.UserName, False)
                Dim lLocations2(loldLocationsList.Count - 1) As String
                loldLocationsList.Values.CopyTo(lLocations2, 0)
                locations2 = lLocations2
            Catch ex As Exception

            End Try
        End Function


        ''' <summary>
        ''' Returns a new empty list when the user has no FiltersList entry, because the failed
        ''' dictionary lookup lands in the Catch.
        ''' </summary>
        Public Shared Function selected_location2() As List(Of String)
            Try
                selected_location2 = FiltersList(user).selected_location2
            Catch ex As Exception
                selected_location2 = New List(Of String)
            End Try
        End Function
        Public Shared Function selected_location() As List(Of String)
            Try
                selected_location = FiltersList(user).selected_location
            Catch ex As Exception
                selected_location = New List(Of String)
            End Try
        End Function
        ''' <summary>
        ''' Returns 0 for an unknown session, because the exception is swallowed and the Integer
        ''' result keeps its default value.
        ''' </summary>
        Public Shared Function total_devices_features(session As String) As Integer
            Try
                total_devices_features = SessionsList(session).TotalDevicesFeatures
            Catch ex As Exception
            End Try

        End Function
        Public Shared Function selected_group_filter() As List(Of String)
            Try
                selected_group_filter = FiltersList(user).selected_group_filter
            Catch ex As Exception
                selected_group_filter = New List(Of String)
            End Try
        End Function
        ''' <summary>
        ''' Returns False both when the group is not selected and when the user has no filter entry.
        ''' </summary>
        Public Shared Function check_group_in_filter(groupid As String) As Boolean
            Try
                If FiltersList(user).selected_group_filter.Contains(groupid) Then
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Checks if a device referenced in an event condition or trigger is within the current filter
        ''' </summary>
        ''' <returns> True if the device is in the filter, otherwise False</returns>
        Public Shared Function check_device_ref_in_filter(ref As String) As Boolean
            Try
                If FiltersList(user).selected_referencing_devices.Contains(ref) Then
                    Return True
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function
        Public Shared Function selected_referencing_devices() As List(Of String)
            Try
                selected_referencing_devices = FiltersList(user).selected_referencing_devices
            Catch ex As Exception
                selected_referencing_devices = New List(Of String)
            End Try
        End Function
        ''' <summary>
        ''' An empty device filter shows every group. Otherwise the method scans every cached event
        ''' for an item whose group id matches and whose device is in the filter. This costs events
        ''' × items × filter entries.
        ''' </summary>
        Public Shared Function check_device_referenced_in_group(groupid As String) As Boolean
            Try
                'If we aren't filtering with referencing devices, we want all groups to show up, so just return True
                If FiltersList(user).selected_referencing_devices.Count = 0 Then Return True

                'If we get to here, we need to check each referenced device before we return true/false
                For Each ev In DevicesInEventsCache
                    For Each dv In ev.Value
                        If dv.groupid = groupid Then
                            'Check which devices are included in the selected_referencing_devices list.
                            'If any of this event's referenced devices are included, return True
                            For Each filteredref In FiltersList(user).selected_referencing_devices
                                If filteredref = dv.device Then
                                    Return True
                                End If
                            Next
                        End If
                    Next
                Next
                'if we get here, no devices were found for this group in the filtered Referencing Devices list, no need to display this group then
                Return False

            Catch ex As Exception
            End Try

            ' Reached only when an exception was thrown, so a failed lookup shows the group
            ' instead of hiding it.
            Return True
        End Function
        ''' <summary>
        ''' Check if the given event has at least one referenced device that is part of the current filter
        ''' </summary>
        ''' <param name="sevref">The event to check</param>
        ''' <returns>True if referencing devices are not being filtered, or if the referenced device is within the filter</returns>
        Public Shared Function check_device_referenced_in_event(ByVal sevref As String) As Boolean
            Try
                ' Non-numeric text makes Convert.ToInt32 throw, which falls through to the final
                ' Return True.
                Dim evref As Integer = Convert.ToInt32(sevref)
                'If we aren't filtering with referencing devices, we want all events to show up, so just return True
                If FiltersList(user).selected_referencing_devices.Count = 0 Then Return True
                ' Check devices in events cache for filtered devices
                ' So... is this event in the cache at all?
                If DevicesInEventsCache.ContainsKey(evref) Then
                    'A double loop. yuck, but it's only being run once per event
                    For Each dv In DevicesInEventsCache(evref)
                        ' Each filter string is converted to Double, so the comparison with the
                        ' device ref is numeric: "12" matches device 12. A non-numeric entry
                        ' throws and ends in the Catch, which makes the method return True.
                        For Each filteredref As Double In FiltersList(user).selected_referencing_devices
                            If filteredref = dv.device Then
                                Return True
                            End If
                        Next
                    Next
                    ' The event is in the cache, but none of its devices is in the filter.
                    Return False
                Else
                    ' While a device filter is active, an event with no cache entry is hidden.
                    Return False
                End If
            Catch ex As Exception
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Collects one event_name_item for each cached event that mentions the device. When
        ''' include_all_features is set and the device has associated refs, those refs match as
        ''' well. The result is never Nothing: errors return whatever was collected so far.
        ''' </summary>
        Public Shared Function events_referenced_for_device(ref As Integer, include_all_features As Boolean) As List(Of event_name_item)
            Dim l As New List(Of event_name_item)
            Try
                Dim all_device_refs(0) As Integer
                If include_all_features Then
                    ' not sure if ever hid features associated with devices with events but wtf...
                    Dim thisDevice As Classes.DeviceClass = GetDeviceByRef(ref)
                    If thisDevice.HSAssociatedDevices IsNot Nothing AndAlso thisDevice.HSAssociatedDevices.Count > 0 Then
                        all_device_refs = thisDevice.HSAssociatedDevices
                    End If
                End If
                ' Each event appears at most once, taken from its first matching cache item, even
                ' when both the device and one of its features are in it.
                For Each te In DevicesInEventsCache
                    For Each dv In te.Value
                        'A double loop. yuck, but it's only being run once per event
                        If dv.device = ref Or all_device_refs.Contains(dv.device) Then
                            Dim itm As New event_name_item
                            ' If the group or event lookup fails, the item keeps only the fields
                            ' set before the failure and is still added below.
                            Try
                                'event exists, but could be deleted, etc.
                                itm.group_name = EventManager.GetEvGroup(dv.groupid).Group
                                itm.eventref = te.Key
                                itm.name = EventManager.GetEvent(te.Key).Name
                            Catch ex As Exception

                            End Try
                            l.Add(itm)
                            ' Exit For leaves only the loop over this event's items; the outer
                            ' loop moves on to the next event.
                            Exit For
                        End If
                    Next
                Next

            Catch ex As Exception
            End Try
            Return l

        End Function

#If False Then ' second copy of DevicesInEventsCache: the callers use the one in Global_UtilsVALBEDEX.vb
        Private Shared DevicesInEventsCache As Dictionary(Of Integer, List(Of event_cache_item))   ' list of devices found in events
#End If

        ''' <summary>
        ''' The thread is not marked as background. It keeps running until gInShutDown is seen as
        ''' True at the end of a polling cycle.
        ''' </summary>
        Public Shared Sub DevicesInEventsCacheInit()
            Try
                Dim newthread As New Threading.Thread(AddressOf DevicesInEventsCacheMonitor)
                newthread.Start()
            Catch ex As Exception

            End Try
        End Sub
        Private Shared Sub DevicesInEventsCacheMonitor()
            Try
                Do
                    ' Thread.Sleep takes milliseconds, so this constant also serves as the polling
                    ' interval.
                    System.Threading.Thread.Sleep(CONST_LOG_PAGE_SIZE)
                    If DeviceInEventsCacheNeedsRebuild Then
                        ' One rebuild will take care of all queued up rebuilds in the the last CONST_LOG_PAGE_SIZE / 1000 seconds
                        DeviceInEventsCacheNeedsRebuild = False
                        DevicesInEventsCacheRebuild()
                    End If
                Loop While gInShutDown = False
            Catch ex As Exception
                ' An exception here ends the loop and the monitor thread with it.
                Console.WriteLine("Error in DevicesInEventsCacheMonitor: " & ex.Message)
            End Try
        End Sub

#If False Then ' second copies of DeviceInEventsCacheNeedsRebuild and CacheIsBuilding: the callers use the ones in Global_UtilsVALBEDEX.vb
        Public Shared DeviceInEventsCacheNeedsRebuild As Boolean
        Private Shared CacheIsBuilding As Boolean
#End If

        ''' <summary>
        ''' Clears the cache, then checks every device in DeviceListSync against every event, so the
        ''' work grows with devices × events. While CacheIsBuilding is True,
        ''' check_device_in_any_event answers True and single-event updates become full-rebuild
        ''' requests.
        ''' </summary>
        Private Shared Sub DevicesInEventsCacheRebuild()
            Try
                CacheIsBuilding = True
                If PluginDebug Then WriteMon(ELogType.Info, "HomeSeer", "Starting rebuild of device references cache...")
                Dim refdevcls As New Classes.PluginReferencedDevices
                Dim kvp As DictionaryEntry
                SyncLock DevicesInEventsCacheLock
                    ' Because the cache is cleared first, readers see an empty or partial cache
                    ' until this pass finishes.
                    DevicesInEventsCache.Clear()
                End SyncLock
                For Each kvp In DeviceListSync
                    ' A new rebuild request abandons this pass. The partial cache stays in place
                    ' until the monitor's next cycle starts a fresh rebuild.
                    If DeviceInEventsCacheNeedsRebuild Then
                        CacheIsBuilding = False
                        Return
                    End If
                    ' Passing Nothing as the event makes find_device_in_events_real scan every
                    ' event in colEventsRaw.
                    find_device_in_events_real(CType(kvp.Value, Classes.DeviceClass).HSRef, Nothing, refdevcls)
                Next
                If PluginDebug Then WriteMon(ELogType.Info, "HomeSeer", "Done rebuild of device references cache")
            Catch ex As Exception
                WriteMon(ELogType.Warning, "HomeSeer", "Error rebuilding device cache: " & ex.Message)
            End Try
            ' Runs after both a normal finish and the Catch, so the building flag is cleared
            ' either way.
            CacheIsBuilding = False
        End Sub

        ''' <summary>
        ''' Cache reads do not wait for this update: the work runs on a new thread per call, and the
        ''' event ref travels to it in a thread_parms value passed to Thread.Start.
        ''' </summary>
        Public Shared Sub UpdateSingleEventCacheItem(evref As Integer)
            Try
                If CacheIsBuilding = True Then
                    ' Just rebuild the full cache when it's convenient
                    DeviceInEventsCacheNeedsRebuild = True
                Else
                    Dim newthread As New Threading.Thread(AddressOf UdpateSingleEventCacheItemTH)
                    Dim th_parms As thread_parms
                    th_parms.evref = evref
                    newthread.Start(th_parms)
                End If
            Catch ex As Exception
            End Try
        End Sub
        Private Structure thread_parms
            Dim evref As Integer
        End Structure
        ''' <summary>
        ''' A cached event has its entry removed and is then rebuilt by checking every device
        ''' directly against it. An uncached event is looked up first; if it exists, it goes through
        ''' find_device_in_events_real, which skips refs that GetDeviceByRef cannot resolve. Only
        ''' this second branch stops when a full rebuild is requested.
        ''' </summary>
        Private Shared Sub UdpateSingleEventCacheItemTH(ByVal th_parms As thread_parms)
            Try
                Dim refdevcls As New Classes.PluginReferencedDevices
                If DevicesInEventsCache.ContainsKey(th_parms.evref) Then
                    SyncLock DevicesInEventsCacheLock
                        DevicesInEventsCache.Remove(th_parms.evref)
                    End SyncLock
                    For Each kvp As DictionaryEntry In DeviceListSync
                        Dim dv As Classes.DeviceClass = CType(kvp.Value, Classes.DeviceClass)
                        AddDeviceToEvent(EventManager.GetEvent(th_parms.evref), dv.HSRef, refdevcls)
                    Next
                Else
                    Dim evt As Classes.EventClass = EventManager.GetEvent(th_parms.evref)
                    ' A deleted or unknown event adds nothing, so it stays out of the cache.
                    If (evt IsNot Nothing) Then
                        For Each kvp In DeviceListSync
                            If DeviceInEventsCacheNeedsRebuild Then
                                Return
                            End If
                            find_device_in_events_real(CType(kvp.Value, Classes.DeviceClass).HSRef, evt, refdevcls)
                        Next
                    End If
                End If

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns True while a rebuild runs and when the scan throws, so an uncertain answer
        ''' counts the device as used. False comes only from a full scan with no match.
        ''' </summary>
        Public Shared Function check_device_in_any_event(devref As Integer) As Boolean
            If CacheIsBuilding = True Then
                ' If the cache is being rebuilt, temporarily return true
                Return True
            End If
            Try
                For Each kvp In DevicesInEventsCache
                    For Each dv In kvp.Value
                        If dv.device = devref Then
                            Return True
                        End If
                    Next
                Next
            Catch ex As Exception
                Return True
            End Try
            Return False
        End Function

        Private Shared Sub find_device_in_events_real(device_ref As Integer, ByRef ev_passed As Classes.EventClass, referencedDevices As Classes.PluginReferencedDevices)
            Try
                ' Refs that GetDeviceByRef cannot resolve are skipped, so they never enter the
                ' cache.
                If GetDeviceByRef(device_ref) Is Nothing Then Return
                'colEventsRaw replaces the old function "gEvents" in the past
                Dim ev As Classes.EventClass
                'Iterate through all of the events, or just one if it is passed
                If ev_passed IsNot Nothing Then
                    AddDeviceToEvent(ev_passed, device_ref, referencedDevices)
                Else
                    For Each e As DictionaryEntry In EventManager.colEventsRaw
                        ev = CType(e.Value, Classes.EventClass)
                        AddDeviceToEvent(ev, device_ref, referencedDevices)
                    Next
                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Checks five sources in order: triggers, actions, global actions, action conditions and
        ''' the group's global conditions. Global actions count only if one of the event's own
        ''' actions is eTagGlobal. Group global conditions count only if a trigger is eTagGlobal and
        ''' the condition is eTrigger_Device. AddEventCacheItem keeps only the first item per
        ''' device, so a device found in both an action and a global action is stored with is_global
        ''' False.
        ''' </summary>
        Private Shared Sub AddDeviceToEvent(ByRef ev As Classes.EventClass, dvref As Integer, referencedDevices As Classes.PluginReferencedDevices)
            Dim found_global_toggle_in_triggers As Boolean, foound_global_toggle_in_actions As Boolean
            Try
                Dim evtl As Classes.EvTrig_BASE() = ev.Triggers.GetAll()
                For Each evt As Classes.EvTrig_BASE In evtl
                    If evt.TriggerType = Classes.TRIGGER_TYPE.eTagGlobal Then found_global_toggle_in_triggers = True
                    If EventManager.CheckTriggerForDevice(evt, dvref, referencedDevices) Then
                        AddEventCacheItem(ev.evRef, dvref, ev.EvGroup.Ref, False)
                    End If
                Next

                Dim eval As Classes.EvAct_BASE() = ev.GetEventActions()
                For Each eva As Classes.EvAct_BASE In eval
                    If eva.Action_Type = Classes.ACTION_TYPE.eTagGlobal Then foound_global_toggle_in_actions = True
                    If EventManager.CheckActionForDevice(eva, dvref, referencedDevices) Then
                        AddEventCacheItem(ev.evRef, dvref, ev.EvGroup.Ref, False)
                    End If
                Next

                Dim ea_actions As Classes.EvAct_BASE() = ev.GetEventGlobalActions
                For Each eva As Classes.EvAct_BASE In ea_actions
                    ' The eTagGlobal flag is final here, because the action loop above has already
                    ' finished. And evaluates both sides, so CheckActionForDevice runs even when
                    ' the flag is False.
                    If EventManager.CheckActionForDevice(eva, dvref, referencedDevices) And foound_global_toggle_in_actions Then
                        AddEventCacheItem(ev.evRef, dvref, ev.EvGroup.Ref, True)
                    End If
                Next

                Dim ea_triggers As Classes.EvTrig_BASE() = ev.GetAllActionConditions
                For Each eva As Classes.EvTrig_BASE In ea_triggers
                    If EventManager.CheckTriggerForDevice(eva, dvref, referencedDevices) Then
                        AddEventCacheItem(ev.evRef, dvref, ev.EvGroup.Ref, False)
                    End If
                Next
                ' The Count check skips groups that have no global conditions, as well as a
                ' Nothing collection.
                If ev.EvGroup.GlobalConditions IsNot Nothing AndAlso ev.EvGroup.GlobalConditions.Count() > 0 Then
                    Dim etglist As Classes.EvTrig_BASE() = ev.EvGroup.GlobalConditions.GetAll()
                    For Each etg As Classes.EvTrig_BASE In etglist
                        If etg.TriggerType = Classes.TRIGGER_TYPE.eTrigger_Device Then
                            If EventManager.CheckTriggerForDevice(etg, dvref, referencedDevices) And found_global_toggle_in_triggers Then
                                AddEventCacheItem(ev.evRef, dvref, ev.EvGroup.Ref, True)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Creates the event's list on its first item. It returns without adding when the device is
        ''' already listed, so groupid and is_global always come from the first match for that
        ''' device. Returning inside SyncLock still releases the lock.
        ''' </summary>
        Private Shared Sub AddEventCacheItem(evref As Integer, devref As Integer, groupref As Integer, isglobal As Boolean)
            Try
                Dim itm As New event_cache_item
                itm.device = devref
                itm.groupid = groupref
                itm.is_global = isglobal
                SyncLock DevicesInEventsCacheLock
                    If Not DevicesInEventsCache.ContainsKey(evref) Then DevicesInEventsCache.Add(evref, New List(Of event_cache_item))
                    For Each itms In DevicesInEventsCache(evref)
                        If itms.device = devref Then Return
                    Next
                    DevicesInEventsCache(evref).Add(itm)
                End SyncLock

            Catch ex As Exception

            End Try
        End Sub

        Public Shared Function selected_category() As List(Of String)
            Try
                selected_category = FiltersList(user).selected_category
            Catch ex As Exception
                selected_category = New List(Of String)
            End Try
        End Function

        ''' <summary>
        ''' With for_web set, each entry is escaped with backslashes for use inside a quoted string:
        ''' a'b becomes a\'b, and x+y becomes x\+y. Without for_web, the stored list is returned as
        ''' is.
        ''' </summary>
        Public Shared Function selected_filter(Optional for_web As Boolean = False) As List(Of String)
            Try
                Dim keepme = FiltersList(user).selected_filter
                If for_web Then
                    Dim out_list As New List(Of String)
                    Dim filtercount As Integer = 0
                    For Each itm In keepme
                        ' The backslash is escaped first. Doing it later would double the
                        ' backslashes that the following replacements add, turning ' into \\'.
                        itm = itm.Replace("\", "\\")
                        itm = itm.Replace("'", "\'")
                        itm = itm.Replace("&", "\&")
                        itm = itm.Replace("+", "\+")
                        out_list.Add(itm)
                        filtercount += 1
                    Next
                    Return out_list
                Else
                    Return keepme
                End If
            Catch ex As Exception
                selected_filter = New List(Of String)
            End Try
        End Function
        ''' <summary>
        ''' Does nothing if the user has no filter entry, because the failed lookup is caught.
        ''' </summary>
        Public Shared Sub set_live_filter(new_filter As String)
            Try
                FiltersList(user).live_filter = new_filter
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Returns "" for a user with no filter entry.
        ''' </summary>
        Public Shared Function get_live_filter() As String
            Try
                Return FiltersList(user).live_filter
            Catch ex As Exception

            End Try
            Return ""
        End Function

        Public Shared Sub clear_live_filter()
            Try
                ' The ContainsKey check means that clearing never throws for a user without
                ' filters.
                If FiltersList.ContainsKey(user) Then
                    FiltersList(user).live_filter = ""
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Replaces only double quotes, using the HTML entity &amp;quot;, and leaves every other
        ''' character unchanged. For example, say "hi" becomes say &amp;quot;hi&amp;quot;.
        ''' </summary>
        Public Shared Function urlencodequotes(txt As String) As String
            Try
                If txt.Contains("""") Then txt = txt.Replace("""", "&quot;")
            Catch ex As Exception
            End Try
            Return txt
        End Function

        ''' <summary>
        ''' UTF-8 form encoding turns spaces into + and reserved characters into %XX: a b&amp;c
        ''' becomes a+b%26c. On an exception, the input is returned unchanged.
        ''' </summary>
        Public Shared Function urlencode(txt As String) As String
            Try
                Return System.Web.HttpUtility.UrlEncode(txt, System.Text.Encoding.UTF8)
            Catch ex As Exception
            End Try
            Return txt
        End Function
        ''' <summary>
        ''' Escapes the value for use inside a JavaScript string literal, without adding surrounding
        ''' quotes. Returns "" if encoding throws.
        ''' </summary>
        Public Shared Function js_string_encode(value As String) As String
            Try
                Return System.Web.HttpUtility.JavaScriptStringEncode(value)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Falls back to the global gDeviceViewFormat for an unknown session, a Nothing entry or
        ''' any exception.
        ''' </summary>
        Public Shared Function device_view_format(session As String) As DeviceViewFormatValues
            Try
                If SessionsList.ContainsKey(session) Then
                    If SessionsList(session) Is Nothing Then Return gDeviceViewFormat
                    Return SessionsList(session).device_view_format
                End If
            Catch ex As Exception
            End Try
            Return gDeviceViewFormat
        End Function


        ''' <summary>
        ''' Bulk editing is off unless the session exists and has it enabled.
        ''' </summary>
        Public Shared Function bulk_edit_enabled(session As String) As Boolean
            Try
                If SessionsList.ContainsKey(session) Then
                    If SessionsList(session) Is Nothing Then Return False
                    Return SessionsList(session).BulkEditEnabled
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

    End Class
End Module
End Namespace
#End If
