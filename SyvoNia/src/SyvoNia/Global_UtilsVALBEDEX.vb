' Holds the shared state and a few small helpers behind the web page functions, plus two plain
' data classes that describe a device and its child features. The helpers run a script through the
' scheduler's trigger runner, pick the active stylesheet from the html folder under the executable
' path, and read date patterns from the current culture by reflection. Most fields are Shared and
' live for the whole process, so every session and request reads and writes the same values. The
' filter, session and terminal token lists use concurrent dictionaries, while the download cache
' and the device-in-events cache are plain dictionaries, each with its own lock object. The device
' and child classes carry only properties with defaults, and a device holds its children in a list
' that starts empty.
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports Newtonsoft.Json
Imports Scheduler
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler.Classes.Model.Architecture
Imports System.Data.SQLite

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public NotInheritable Class functions
        Public Shared filename As String = ""

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated; every member is used
        ''' through the type itself.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Page Functions"
        Public Shared Function run_script_function(ByVal script As String, ByVal proc As String, ByVal params As Object, ByVal wait As Boolean, ByVal SingleInstance As Boolean)
            Try
                ' Passes the script, procedure and parameters straight to TriggerRunScript with an
                ' Identification trigger context. wait and SingleInstance are forwarded as given.
                ' With no declared return type, the function returns Object.
                Return Trigger.TriggerRunScript(script, SingleInstance, TriggerTypes.clsTrigger.TriggerContext.Identification, "", wait, "", "", -1, proc, params, 0, True)
            Catch ex As Exception
                ' A failure is written to the monitor log under the HomeSeer source instead of
                ' being raised to the page.
                WriteMon(ELogType.Error, "HomeSeer", "Error with HTML tag run_script_function: " & ex.Message)
            End Try
        End Function

        Private Shared _user_agent As String = ""

        Public Shared Function get_style_sheet() As String
            Try
                ' Falls back to style.css when no stylesheet is configured or the configured file
                ' is missing from the html folder. The fallback is stored back into the global, so
                ' an empty setting becomes style.css for every later call.
                If Global_Vars.gStyleSheetFile = "" Or Not IO.File.Exists(FixPath(Scheduler.Global_Vars2.gExePath & "\html\" & Global_Vars.gStyleSheetFile)) Then Global_Vars.gStyleSheetFile = "style.css"
                Return Global_Vars.gStyleSheetFile
            Catch ex As Exception

            End Try
        End Function
        Public Shared Function stylesheetlist() As List(Of String)
            Dim slist As New List(Of String)
            Try
                Dim d As New IO.DirectoryInfo(FixPath(Scheduler.Global_Vars2.gExePath & "\html"))
                Dim f As IO.FileInfo
                ' Only names matching style*.css are returned, such as style.css. A missing folder
                ' throws inside the Try, and the swallowed exception leaves the list empty.
                Dim fis() As IO.FileInfo = d.GetFiles("style*.css")
                For Each f In fis
                    slist.Add(f.Name)
                Next
            Catch ex As Exception

            End Try
            Return slist
        End Function

        Private Shared _setup_tab_selected_id As String = "general"


        Public Shared Function system_date_format(format_name As String) As String
            Try
                Dim ci As DateTimeFormatInfo = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat

                ' Walks each DateTimeFormatInfo property whose name ends in Pattern and compares
                ' its lower-cased name with format_name. The caller must therefore pass a
                ' lower-case name such as shortdatepattern, which under en-US returns M/d/yyyy. No
                ' match or any error falls through to MM/dd/yyyy.
                For Each P In ci.GetType.GetProperties.Where(Function(pi) pi.Name.EndsWith("Pattern"))
                    Dim s As String = TryCast(P.GetValue(ci), String)
                    If P.name.ToLower = format_name Then
                        Return s
                    End If
                Next
            Catch ex As Exception

            End Try
            Return "MM/dd/yyyy"
        End Function
        Public Shared Function system_date_format_date_picker(format_name As String) As String
            Try
                Dim ci As DateTimeFormatInfo = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat

                For Each P In ci.GetType.GetProperties.Where(Function(pi) pi.Name.EndsWith("Pattern"))
                    Dim s As String = TryCast(P.GetValue(ci), String)
                    If P.name.ToLower = format_name Then
                        ' Turns every upper-case M into m for the date picker, so M/d/yyyy becomes
                        ' m/d/yyyy and MMM becomes mmm; d and y letters are left unchanged.
                        s = s.Replace("M", "m")
                        Return s
                    End If
                Next
            Catch ex As Exception

            End Try
            Return "MM/dd/yyyy"
        End Function

        Private Shared _user As String = ""

#If False Then ' second copy of search_result_item: the callers use the one in Utils_Monitor.vb
        Public Class search_result_item
            Public command As String
            Public text As String
            Public url As String

            Sub New(the_command As String, the_text As String, the_url As String)
                command = the_command
                text = the_text
                url = the_url
            End Sub

        End Class
#End If

        Private Shared _state As StateObject

        ''' <summary>
        ''' Keyed by string and shared across requests; the concurrent dictionary allows reads and
        ''' writes from several request threads without a separate lock.
        ''' </summary>
        Public Shared FiltersList As New Concurrent.ConcurrentDictionary(Of String, filterssave)
        Private Shared _Initialized As Boolean

#Region "Events In Cache"
        ' These are Devices and Variables
        Private Shared DevicesInEventsCache As New Dictionary(Of Integer, List(Of event_cache_item))
        ''' <summary>
        ''' Lock object paired with DevicesInEventsCache, a plain Dictionary keyed by integer
        ''' reference that holds a list of event cache items per key.
        ''' </summary>
        Private Shared ReadOnly DevicesInEventsCacheLock As New Object
        Public Shared DeviceInEventsCacheNeedsRebuild As Boolean = True
        Private Shared CacheIsBuilding As Boolean

#End Region


#Region "HTML"
        Private Shared _plugin_html As String = ""

        Private Shared _plugwrapper_pluginid As String

#End Region

#End Region

        ''' <summary>
        ''' Sessions are keyed by string id in a concurrent dictionary. current_session and _session
        ''' are plain shared fields, so each holds one value for the whole process, not one per
        ''' browser.
        ''' </summary>
        Public Shared SessionsList As New Concurrent.ConcurrentDictionary(Of String, SessionItem)
        Public Shared current_session As String
        Private Shared _session As Integer
        Public Shared search_results As New List(Of search_result_item)

        Public Shared bulk_all_checked As Boolean

        Private Shared _error_page_message As String

        Private Shared _edit_pair_ref As Integer
        Private Shared _edit_vgpair_ref As Integer
        Private Shared _edit_pair_index As Integer
        Private Shared _pair_expanded_ref As Integer

        Public Shared last_authorized As Date
        Public Shared last_authorized_linux_user As String = ""
        Public Shared last_authorized_linux_password As String = ""
        ''' <summary>
        ''' StringComparer.Ordinal makes token keys match exactly: case matters and culture rules do
        ''' not apply.
        ''' </summary>
        Private Shared ReadOnly linux_terminal_tokens As New Concurrent.ConcurrentDictionary(Of String, linux_terminal_token_entry)(StringComparer.Ordinal)

        Public Shared _video_to_play As String = ""
        Private Shared recordings As List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)
#If False Then ' the auto-property timers_counters_selected_tab in Global_UtilsVALBEDEX.SetupLog.vb declares this field
        Private Shared _timers_counters_selected_tab As String = "timers"
#End If

#Region "Logs"
        Private Shared _StartIndex As Integer
        Private Shared EndIndex As Integer
#If False Then ' the auto-property total_log_entries_last_div_update in Global_UtilsVALBEDEX.SetupLog.vb declares this field
        Private Shared _total_log_entries_last_div_update As Integer = -1
#End If

        ' Put a hard limit on the max number of log entries requested by the browser and served.
        ' Protects a lot of our resources when serving log entries to the client.
        '
        Public Const CONST_LOG_PAGE_SIZE As Integer = 1000

#End Region

#If False Then ' the auto-properties camera_id, camera_name (Global_UtilsVALBEDEX.LogPlugins.vb) and selected_plugin_search (.PackagesEvents.vb) declare these fields
        Private Shared _camera_id As String = ""
        Private Shared _camera_name As String = ""
        Private Shared _selected_plugin_search As String = ""
#End If

        Public Shared last_updater_download_time As Date

        Private Shared _queries As New Dictionary(Of String, String)

        Private Shared _postback_data As String
        Public Shared _postback_name_values() As HomeSeerAPI.Pair
        ''' <summary>
        ''' Starts 60 seconds before the module loads, so a comparison against the current time
        ''' already sees a full minute elapsed.
        ''' </summary>
        Public Shared last_notification_download_time As Date = Date.Now.Subtract(New TimeSpan(0, 0, 60))

#Region "Plugins"
        Private Shared _selected_plugin_id As String = ""
        Private Shared _selected_plugin_version As String = ""
        Private Shared _selected_plugin_beta As String = ""


#End Region

        Private Shared EventConfiguredCache As New Dictionary(Of Integer, Boolean)

        Private Shared _restore_date_selected As String

        ''' <summary>
        ''' Starts one day in the past, so the first elapsed-time check sees the last request as
        ''' long ago.
        ''' </summary>
        Private Shared last_request As DateTime = DateAndTime.Now.AddDays(-1)

#If False Then ' second copy of download_cache_entry: the callers use the one in Utils_Monitor.vb
        Structure download_cache_entry
            Public data As String
            Public timestamp As Date
        End Structure
#End If
        ''' <summary>
        ''' Plain Dictionary keyed by string; download_cache_lock below is its lock object.
        ''' </summary>
        Private Shared download_cache As New Dictionary(Of String, download_cache_entry)
        Private Shared download_cache_lock As New Object

    End Class

    ''' <summary>
    ''' Flat data shape for one root device: names and locations, status text and image, type
    ''' information, display priority cards and its child features.
    ''' </summary>
    Public Class device
        Public Property [ref] As Integer
        Public Property full_name As String = ""
        Public Property name As String = ""
        Public Property location As String = ""
        Public Property location2 As String = ""
        Public Property status As String = ""
        Public Property status_short As String = ""
        Public Property status_image As String = ""
        Public Property status_suffix As String = ""
        ''' <summary>
        ''' Starts as an empty list, so children can be added without a null check. child_count is a
        ''' separate value, and this class does not keep it in step with the list.
        ''' </summary>
        Public Property [children] As List(Of child) = New List(Of child)

        Public Property child_count As Integer

        ' used so the client doesnt have to assume index 0 is primary image
        Public Property primary_ref As Integer
        Public Property device_api As HomeSeer.PluginSdk.Devices.Identification.EApiType
        Public Property device_type As Integer
        Public Property edevice_type As HomeSeer.PluginSdk.Devices.Identification.EDeviceType
        Public Property device_sub_type As Integer
        Public Property filter_match_root As Boolean
        Public Property marked_hidden As Boolean
        Public Property version As Double
        ''' <summary>
        ''' Date.MinValue is the value when no change time has been set.
        ''' </summary>
        Public Property last_change As DateTime = Date.MinValue

        ''' <summary>
        ''' DisplayPriority starts as an empty list, while DisplayPriorityTemp has no initializer
        ''' and stays Nothing until assigned.
        ''' </summary>
        Public Property DisplayPriority As New List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
        Public Property DisplayPriorityTemp As List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
        Public Property DisplayPriorityCount As Integer

        Public Property has_controls As Boolean
    End Class

    ''' <summary>
    ''' Data shape for one child feature of a device. It repeats most device fields and adds a short
    ''' name, value/status pairs, and a display type and index.
    ''' </summary>
    Public Class child
        Public Property [ref] As Integer
        Public Property full_name As String = ""
        Public Property name As String = ""
        Public Property location As String = ""
        Public Property location2 As String = ""
        Public Property name_short As String = ""
        Public Property status As String = ""
        Public Property status_short As String = ""
        Public Property status_image As String = ""
        Public Property status_suffix As String = ""
        Public Property has_controls As Boolean
        ''' <summary>
        ''' Uses the HomeSeerAPI device API enum, whereas device.device_api uses the plugin SDK
        ''' EApiType, so the two properties have different enum types.
        ''' </summary>
        Public Property device_api As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI
        Public Property device_type As Integer
        Public Property edevice_type As HomeSeer.PluginSdk.Devices.Identification.EDeviceType
        Public Property device_sub_type As Integer
        ''' <summary>
        ''' An array with no initializer, so it is Nothing until assigned.
        ''' </summary>
        Public Property vspairs As HomeSeerAPI.VSVGPairs.VSPair()
        Public Property filter_match_child As Boolean
        Public Property marked_hidden As Boolean
        Public Property version As Double
        Public Property last_change As DateTime = Date.MinValue
        Public Property display_type As Scheduler.Classes.Model.Devices.PriorityDisplayType
        Public Property display_index As Integer
    End Class


End Module
End Namespace
