' Builds the data behind a system "about" listing and gives a few file and setting lookups to the
' web layer. about_info collects name/value pairs about time, edition, license, OS, hardware,
' network, events, plug-ins and memory, and adds the more sensitive or slower entries only when
' full is True. The shared state property must hold the current request's StateObject before
' about_info runs, because the User/Access and Client IP entries read from it. The script and
' audio helpers list or read files under folders next to the executable. The remaining shared
' properties and functions wrap module-level fields and global settings.
Imports System.Management
Imports System.Net
Imports System.IO
Imports System.Collections.Generic
Imports System.IO.Compression
Imports System.Data.SQLite.SQLiteConnection
Imports System.Threading
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices
Imports Utils

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX


#Region "functions"
    Partial Public Class functions

        ''' <summary>
        ''' Returns ordered name/value pairs, each wrapped in its own try so that one failed probe
        ''' drops only that entry. Entries with no local try (License ID, Configuration File,
        ''' Uptime, Lan IP, Device Count and others) fall to the outer catch, which ends the list
        ''' early and returns whatever was gathered up to that point. With full False the
        ''' subscription, user, client, WAN, last-event, script-count and speaker entries are left
        ''' out.
        ''' </summary>
        Public Shared Function about_info(full As Boolean) As List(Of about_item)
            Dim result As New List(Of about_item)
            ' d is reused as a variable, but a fresh about_item is created before each entry so
            ' items already added to result are never changed afterwards.
            Dim d As About_item

            Try

                d = New about_item
                d.name = "Date/time"
                Try
                    Dim tz As String
                    ' Picks the zone name that matches the current season, so a summer timestamp
                    ' carries the daylight name and a winter one the standard name.
                    If Now.IsDaylightSavingTime Then
                        tz = TimeZone.CurrentTimeZone.DaylightName
                    Else
                        tz = TimeZone.CurrentTimeZone.StandardName
                    End If
                    d.value = Now.ToString & " " & tz
                    result.Add(d)
                Catch ex As Exception

                End Try

                d = New about_item
                d.name = "Version"
                Try
                    Dim ver = Global_Utils.GetAssemblyFileVersion
                    d.value = clsRegister.GetHSEditionString & " Edition " & ver
                    d.value &= " (Windows)"
                    result.Add(d)
                Catch ex As Exception

                End Try

                d = New about_item
                d.name = "License"
                Try
                    ' Registration status may be queried twice: once for REGISTERED and, if that
                    ' fails, again for TRIAL. Any other mode reads as Unlicensed.
                    If clsRegister.GetRegistrationStatus("valbedex", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED Then
                        d.value = "Registered"
                    ElseIf clsRegister.GetRegistrationStatus("valbedex", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL Then
                        d.value = "Trial Mode With " & clsRegister.DaysLeftOnTrial("valbedex").ToString & " days left"
                    Else
                        d.value = "Unlicensed"
                    End If
                    result.Add(d)
                Catch ex As Exception
                End Try

                If full Then

                    d = New about_item
                    d.name = "License ID"
                    d.value = clsRegister.GetLicenseID("valbedex")
                    result.Add(d)

                    d = New about_item
                    d.name = "MyHS Subscription"

                    ' success is True only when the request returned a subscription object. The
                    ' entries below read SubscriptionReturn's members only under this flag, so
                    ' they never run against Nothing.
                    Dim success = False
                    Try
                        myhs.MyHSConnection.SubscriptionRequest(True)
                        If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                            d.value = "Unavailable"
                        Else
                            success = True
                        End If

                    Catch ex As Exception
                        d.value = "Unavailable"
                    End Try

                    If success Then
                        d.value = myhs.MyHSConnection.SubscriptionReturn.Name
                    End If

                    result.Add(d)

                    If success Then


                        d = New about_item
                        d.name = "MyHS Subscription Backup Interval"
                        ' A BackupInterval of 0 means no backups; in that case the backup time and
                        ' day entries below are skipped as well.
                        If myhs.MyHSConnection.SubscriptionReturn.BackupInterval = 0 Then
                            d.value = "No Backup"
                        Else
                            d.value = myhs.MyHSConnection.SubscriptionReturn.BackupInterval.ToString()
                        End If
                        result.Add(d)

                        d = New about_item
                        d.name = "MyHS Subscription Max Cameras"
                        d.value = myhs.MyHSConnection.SubscriptionReturn.Cameras.ToString
                        result.Add(d)

                        If myhs.MyHSConnection.SubscriptionReturn.BackupInterval <> 0 Then

                            d = New about_item
                            d.name = "MyHS Subscription Backup Time"
                            d.value = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalTime
                            result.Add(d)

                            ' The backup day is shown only for monthly backups, where
                            ' BackupIntervalValue holds the day.
                            If myhs.MyHSConnection.SubscriptionReturn.BackupInterval = ConnectionInfo.eBackupInterval.Monthly Then
                                d = New about_item
                                d.name = "MyHS Subscription Backup Day"
                                d.value = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalValue.ToString()
                                result.Add(d)
                            End If
                        End If
                    End If
                End If

                d = New about_item
                d.name = "Configuration File"
                d.value = gConfigFilename
                result.Add(d)

                d = New about_item
                d.name = "In Virtual Machine"
                If Global_Utils.DetectVirtualMachine() Then
                    d.value = "Yes"
                Else
                    d.value = "No MFG: " & Global_Utils.MotherboardMFG()
                End If
                result.Add(d)

                Dim av_success As Boolean = False
                d = New about_item
                d.name = "Antivirus"

                Try
                    ' Asks the SecurityCenter2 WMI namespace for installed antivirus products and
                    ' joins their display names with spaces, leaving a trailing space.
                    Dim WmiData As New ManagementObjectSearcher("root\SecurityCenter2", "SELECT * FROM AntiVirusProduct")
                    Dim Queryinstance As ManagementObjectCollection
                    Queryinstance = WmiData.Get()
                    For Each oitem As ManagementObject In Queryinstance
                        Dim name As String = oitem("displayName")
                        d.value &= name & " "
                        av_success = True
                    Next
                Catch Ex As Exception

                End Try

                ' If the first namespace threw or returned no products, the older
                ' root\SecurityCenter namespace is tried instead. The Antivirus entry is added
                ' either way, so it can end up with an empty value.
                If av_success = False Then
                    Try
                        Dim WmiData2 As New ManagementObjectSearcher("root\SecurityCenter", "SELECT * FROM AntiVirusProduct")
                        Dim Queryinstance2 As ManagementObjectCollection
                        Queryinstance2 = WmiData2.Get()
                        For Each oitem2 As ManagementObject In Queryinstance2
                            Dim name2 As String = oitem2("displayName")
                            d.value &= name2 & " "
                        Next

                    Catch ex As Exception

                    End Try

                End If

                result.Add(d)

                ' A single clsWMI snapshot is filled once here and reused for the OS, processor,
                ' load and memory entries below.
                Dim s As New clsWMI
                s.GetSystemInfo()

                d = New about_item
                d.name = "OS"
                Try
                    ' Only the text before the first "|" in OsName is shown, followed by the
                    ' product type.
                    Dim o() As String = Split(s.OsName, "|")
                    d.value = o(0) & " - " & s.OS_Product_Type
                    result.Add(d)
                Catch ex As Exception

                End Try

                d = New about_item
                d.name = "OS Version"
                Try
                    d.value = s.OSVersion
                    result.Add(d)
                Catch ex As Exception

                End Try

                d = New about_item
                d.name = "SQLite Version"
                Try
                    d.value = SQLiteVersion
                    result.Add(d)
                Catch ex As Exception

                End Try

                d = New about_item
                d.name = "Uptime"
                d.value = Global_Utils.GetSystemUpTime
                result.Add(d)

                If full Then
                    d = New about_item
                    d.name = "User/Access"
                    Try
                        ' Access levels are tested in the order Guest, Admin, Normal; the first
                        ' check that passes sets the label. If state is Nothing, the catch drops
                        ' the entry.
                        If Scheduler.Global_Utils.CheckUserAccess(HomeSeerAPI.Enums.eWebPermission.Guest) Then
                            d.value = state.UserName & " (Guest)"
                        ElseIf Scheduler.Global_Utils.CheckUserAccess(HomeSeerAPI.Enums.eWebPermission.Admin) Then
                            d.value = state.UserName & " (Admin)"
                        ElseIf Scheduler.Global_Utils.CheckUserAccess(HomeSeerAPI.Enums.eWebPermission.Normal_User) Then
                            d.value = state.UserName & " (Normal)"
                        Else
                            d.value = state.UserName & " (UNKNOWN)"
                        End If
                        result.Add(d)
                    Catch ex As Exception

                    End Try
                End If

                d = New about_item
                d.name = "Lan IP"
                d.value = gHostIP & " (" & gThisHostName & ")"
                result.Add(d)

                Dim mac As String = Global_Utils.NetworkAdapterUtils.GetMacForIp(gHostIP, True, True)
                d = New about_item
                d.name = "Lan MAC"
                d.value = mac
                result.Add(d)

                If full Then
                    d = New about_item
                    d.name = "Client IP"
                    Try
                        Dim l As New IPHostEntry
                        ' Resolves the client address back to a host name. If that lookup throws,
                        ' for example because there is no reverse record, the whole Client IP
                        ' entry is left out.
                        l = Dns.GetHostEntry(state.remoteip)
                        d.value = state.remoteip.ToString & " (" & l.HostName & ")"
                        result.Add(d)
                    Catch ex As Exception

                    End Try


                    d = New about_item
                    d.name = "WAN IP"
                    Dim s_wan_ip As String = ""
                    s_wan_ip = Global_Utils.GetMyWANIP()
                    ' The WAN entry is added only when GetMyWANIP returns a non-blank string.
                    If s_wan_ip.Trim.Length > 0 Then
                        Try
                            Dim w As New IPHostEntry
                            d.value = s_wan_ip & " (" & w.HostName & ")"
                            If Not gMyHomeSeerEnabled And gDisableFindService Then d.value &= " Unable to get WAN IP, MyHS and Find service disabled in setup"
                            result.Add(d)
                        Catch ex As Exception

                        End Try
                    End If

                End If

                d = New about_item
                d.name = "Device Count"
                d.value = DeviceListSL.Count.ToString
                result.Add(d)


                d = New about_item
                d.name = "Event Count"
                d.value = EventManager.Count().ToString
                result.Add(d)

                If full Then
                    d = New about_item
                    d.name = "Last Event Ran"
                    ' last starts at DateTime.MinValue. If there are no events, the value becomes
                    ' just ", Ran at " followed by that minimum date.
                    Dim last As DateTime = Nothing
                    Dim evt As String = ""
                    Try
                        For Each e As EventClass In EventManager.GetEvents("All Groups", "All Types")
                            If e IsNot Nothing Then
                                ' DateDiff is negative when last is earlier than this event's
                                ' trigger time, so the loop keeps the most recently triggered
                                ' event. For example, with triggers at 10:00 and 10:05, the 10:05
                                ' event is kept with its group and name.
                                If DateDiff(DateInterval.Second, e.Last_Trigger_Time, last) < 0 Then
                                    last = e.Last_Trigger_Time
                                    evt = e.EvGroup.Group & " : " & e.Name
                                End If
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                    d.value = evt & ", Ran at " & last.ToString
                    result.Add(d)

                    'count the total number of unique scripts being used in the system events
                    Dim sortedlist As New System.Collections.SortedList
                    Dim script As String = ""
                    Try
                        For Each evt2 As EventClass In EventManager.GetEvents("All Groups", "All Types")
                            If Not evt2 Is Nothing Then
                                For Each a As EvAct_BASE In evt2.GetEventActions()
                                    If a.Action_Type = ACTION_TYPE.ExecuteScript Then
                                        Dim sa As EvACT_SCRIPT = a
                                        'skip vb scripts for this
                                        If Left(sa.Script.Trim, 1) <> "&" Then
                                            script = sa.Script
                                            ' The script name is cut at the first "(". For
                                            ' example, MyScript.vb("Main","x") has "(" at position
                                            ' 12, so Mid$ keeps the first 11 characters,
                                            ' MyScript.vb. When there is no "(", InStr returns 0
                                            ' and the full text is kept.
                                            Dim x As Int16 = InStr(sa.Script, "(")
                                            If x Then script = Mid$(script, 1, x - 1)
                                            ' Keys are lower-cased, so MyScript.vb and myscript.VB
                                            ' count as one script. The count is the number of
                                            ' distinct keys.
                                            If Not sortedlist.ContainsKey(script.ToLower) Then
                                                sortedlist.Add(script.ToLower, script)
                                            End If
                                        End If
                                    End If

                                Next
                            End If
                        Next
                    Catch ex As Exception

                    End Try

                    d = New about_item
                    d.name = "# of unique event scripts"
                    d.value = sortedlist.Count.ToString
                    result.Add(d)

                    d = New about_item
                    d.name = "Connected Speaker Clients"
                    ' Entries that are not valid are skipped. "&nbsp;" keeps the host name and
                    ' address together when the page wraps the text.
                    If gSpeech.REMSpeech.RemoteHostsListCount() > 0 Then
                        Try
                            Dim rh As New HomeSeerAPI.RemoteHost
                            Dim hosts As String = ""
                            For d4 As Integer = 0 To UBound(clsREMSpeech.RemoteHostsList)
                                rh = clsREMSpeech.RemoteHostsList(d4)
                                If rh.valid Then
                                    If hosts.Length > 0 Then hosts &= ", "
                                    hosts &= rh.hostname & "&nbsp;(" & rh.ipaddr & "):" & rh.instance
                                End If
                            Next
                            d.value = hosts
                            result.Add(d)
                        Catch ex As Exception

                        End Try
                    End If

                End If


                d = New about_item
                d.name = "Plugins Enabled"
                Dim list As String = PluginUtil.pluginSetting.GetList()
                ' The Plugins Enabled entry is left out when the settings list is blank or only
                ' whitespace.
                If Len(list.Trim) > 0 Then
                    d.value = list
                    result.Add(d)
                End If

                d = New about_item
                d.name = "Processor:"
                Try
                    ' CPUSpeed is multiplied by 1,000,000 before formatting; for example, 3400
                    ' becomes 3,400,000,000, which MakeKMG scales and "Hz" then follows.
                    d.value = s.Processor & " at " & Global_Utils.MakeKMG(s.CPUSpeed * 1000000, True, True) & "Hz"
                    result.Add(d)
                Catch ex As Exception

                End Try

                d = New about_item
                d.name = "Modules/Threads"
                Try
                    Dim hsp As Process = Process.GetCurrentProcess()
                    d.value = hsp.Modules.Count.ToString & " Modules, " & hsp.Threads.Count.ToString & " Threads"
                    result.Add(d)
                Catch ex As Exception
                End Try

                Dim iAvailableInternalThreads As Integer
                Dim iAvailableClientThreads As Integer
                ' GetAvailableThreads returns both the worker and the I/O completion counts; only
                ' the worker count is shown.
                ThreadPool.GetAvailableThreads(iAvailableInternalThreads, iAvailableClientThreads)

                d = New about_item
                d.name = "Available Threads"
                d.value = iAvailableInternalThreads.ToString
                result.Add(d)

                d = New about_item
                d.name = "System Load"
                Try
                    d.value = s.Process_Count.ToString & " Processes, " & s.Load_Percent.ToString & "% Load"
                    result.Add(d)
                Catch ex As Exception

                End Try


                If Not s Is Nothing Then
                    ' Both values must be positive, which keeps the division below from dividing
                    ' by zero. The "%" in the format multiplies the ratio by 100; for example, 2
                    ' GB free of 8 GB gives 0.25, shown as "25% free)".
                    If s.Physical_Memory_Free > 0 And s.Physical_Memory_Total > 0 Then
                        d = New about_item
                        d.name = "Free/Total Memory"
                        d.value = Global_Utils.MakeKMG(s.Physical_Memory_Free, True, True) & "Bytes / " & Global_Utils.MakeKMG(s.Physical_Memory_Total, True, True) & "Bytes (" & Format(s.Physical_Memory_Free / s.Physical_Memory_Total, "#0% free)")
                        result.Add(d)
                    End If

                    ' Uses the same guard and percentage format as physical memory, applied to the
                    ' virtual memory figures.
                    If s.Virtual_Memory_Total > 0 And s.Virtual_Memory_Free > 0 Then
                        d = New about_item
                        d.name = "Free/Total Virtual Memory"
                        d.value = Global_Utils.MakeKMG(s.Virtual_Memory_Free, True, True) & "Bytes / " & Global_Utils.MakeKMG(s.Virtual_Memory_Total, True, True) & "Bytes (" & Format(s.Virtual_Memory_Free / s.Virtual_Memory_Total, "#0% free)")
                        result.Add(d)
                    End If

                End If

                d = New about_item
                d.name = "HomeSeer Memory Used"
                Try
                    Dim homeseer As Process = Process.GetCurrentProcess()
                    d.value = Global_Utils.MakeKMG(homeseer.WorkingSet64, False, True) & "bytes"
                    'WorkingSet is like Task Manager's Mem Usage column
                    'PrivateMemorySize is like Task Manager's VM Size column
                    '.WorkingSet64 = the amount of physical memory mapped to the process context.
                    '.PrivateMemorySize = the amount of memory allocated for the process that cannot be shared with other processes.
                    result.Add(d)
                Catch ex As Exception

                End Try


                d = New about_item
                d.name = "Plugin Memory Used"
                Try


                    Dim procArray As Process() = Process.GetProcesses()
                    Dim i As Short
                    Dim processcount As Short = 0
                    Dim processmemory As Int64 = 0
                    For i = 0 To UBound(procArray)
                        ' Names are trimmed and upper-cased before the check, so any process whose
                        ' name starts with HSPI_ or HSPI# in any case is counted, and its working
                        ' set is added to the total.
                        If procArray(i).ProcessName.Trim.ToUpper.StartsWith("HSPI_") Or procArray(i).ProcessName.Trim.ToUpper.StartsWith("HSPI#") Then
                            processmemory = processmemory + procArray(i).WorkingSet64
                            processcount += 1
                        End If
                    Next i

                    ' The entry is added only when at least one such process exists. The wording
                    ' switches to "Plug-Ins" for two or more.
                    If processcount > 0 Then
                        Dim s2 As String = ""
                        If processcount = 1 Then
                            s2 = processcount.ToString & " EXE Plug-In using "
                        Else
                            s2 = processcount.ToString & " EXE Plug-Ins using "
                        End If
                        d.value = s2
                        d.value &= Global_Utils.MakeKMG(processmemory, False, True) & "bytes"
                        result.Add(d)
                    End If
                Catch ex As Exception

                End Try


                Try
                    Dim sb As New Text.StringBuilder()
                    Dim plugs = plugins_installed()
                    If plugs IsNot Nothing Then
                        For Each plug In plugs
                            sb.Append(plug.Name & " " & plug.Version)
                            sb.Append(",")
                        Next
                    End If
                    Dim v = sb.ToString()
                    ' Each plug-in is written as "name version," and the last comma is trimmed;
                    ' for example, "A 1.0,B 2.0," becomes "A 1.0,B 2.0". With no plug-ins the
                    ' entry is still added with an empty value.
                    v = v.TrimEnd(","c)
                    d = New about_item
                    d.name = "Plugins Installed"
                    d.value = v
                    result.Add(d)
                Catch ex As Exception
                End Try


            Catch ex As Exception

            End Try

            Return result

        End Function


        ''' <summary>
        ''' Returns bare file names, not full paths, of every file directly inside the scripts
        ''' folder; subfolders are not searched. If the folder cannot be read, the inner catch
        ''' returns an empty list. Nothing is returned only when building the path itself throws.
        ''' </summary>
        Public Shared Function list_script_files() As List(Of String)
            Try
                Dim result As New List(Of String)

                Dim path As String = FixPath(gExePath & "\scripts")
                Try

                    Dim d As New IO.DirectoryInfo(path)
                    Dim files As IO.FileInfo() = d.GetFiles("*")
                    For Each f As IO.FileInfo In files
                        result.Add(f.Name)
                    Next
                Catch ex As Exception

                End Try
                Return result
            Catch ex As Exception

            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Returns the file's text, or an empty string when the name ends in .vben (checked in any
        ''' case), resolves outside the scripts folder, does not exist, or cannot be read.
        ''' </summary>
        Public Shared Function script_text(filename As String) As String

            Try

                If filename.ToLower.EndsWith(".vben") Then Return ""

                Dim path As String = FixPath(gExePath & "\scripts\" & filename)
                ' A name like ..\config.ini resolves to a path above the scripts folder, so it
                ' yields an empty string instead of that file's contents.
                If Not IsInsideFolder(path, FixPath(gExePath & "\scripts")) Then Return ""
                If IO.File.Exists(path) Then 'user already added it
                    Return IO.File.ReadAllText(path)
                End If

            Catch ex As Exception

            End Try

            Return ""
        End Function

        ''' <summary>
        ''' Both paths are resolved with GetFullPath, which collapses ".." segments, and are then
        ''' compared case-insensitively by prefix.
        ''' </summary>
        Private Shared Function IsInsideFolder(path As String, folder As String) As Boolean
            Dim full As String = IO.Path.GetFullPath(path)
            ' The root gets exactly one trailing separator so that a sibling such as
            ' C:\app\scripts2\a.txt does not match the root C:\app\scripts\.
            Dim root As String = IO.Path.GetFullPath(folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Lists bare file names directly inside the Media folder. A missing or unreadable folder
        ''' gives an empty list, not Nothing.
        ''' </summary>
        Public Shared Function list_audio_files() As List(Of String)
            Dim result As New List(Of String)

            Try

                Dim path As String = FixPath(gExePath & "\Media")
                Dim d As New IO.DirectoryInfo(path)
                Dim files As IO.FileInfo() = d.GetFiles("*")
                For Each f As IO.FileInfo In files
                    result.Add(f.Name)
                Next
            Catch ex As Exception

            End Try

            Return result
        End Function

        ''' <summary>
        ''' Holds the StateObject for the current request. about_info reads UserName and remoteip
        ''' from it when full is True.
        ''' </summary>
        Public Shared Property state As Scheduler.StateObject
            Get
                Return _state
            End Get
            Set(value As Scheduler.StateObject)
                _state = value
            End Set
        End Property

        ''' <summary>
        ''' If Count throws, control falls out of the catch and the function returns 0, the default
        ''' value for Integer.
        ''' </summary>
        Public Shared Function device_count_unfiltered() As Integer
            Try

                Return DeviceListSync.Count
            Catch ex As Exception

            End Try

        End Function

        ''' <summary>
        ''' The getter always reads the edition from clsRegister; the setter stores nothing, so
        ''' assigning to this property has no effect.
        ''' </summary>
        Public Shared Property system_type() As clsRegister.editions
            Get
                Return clsRegister.GetHSEdition
            End Get
            Set(value As clsRegister.editions)

            End Set
        End Property


        Public Shared Property user_agent As String
            Get
                Return _user_agent
            End Get
            Set(value As String)
                _user_agent = value
            End Set
        End Property


        Public Shared Property setup_tab_selected_id As String
            Get
                Return _setup_tab_selected_id
            End Get
            Set(value As String)
                _setup_tab_selected_id = value
            End Set

        End Property


        Public Shared Property Initialized As Boolean
            Get
                Return _Initialized
            End Get
            Set(value As Boolean)
                _Initialized = value
            End Set
        End Property

        Public Shared Property user As String
            Get
                Return _user
            End Get
            Set(value As String)
                _user = value
            End Set
        End Property


        ''' <summary>
        ''' These functions return the global location settings and labels directly, with no caching
        ''' or conversion.
        ''' </summary>
        Public Shared Function location1_display_first() As Boolean
            Return Scheduler.Global_Vars.bLocationFirst
        End Function


        Public Shared Function use_location2() As Boolean
            Return Scheduler.Global_Vars.bUseLocation2
        End Function

        Public Shared Function location_name() As String
            Return gLocLabel
        End Function

        Public Shared Function location2_name() As String
            Return gLocLabel2
        End Function

    End Class

#End Region

End Module

End Namespace
