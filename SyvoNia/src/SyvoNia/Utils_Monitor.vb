' Declares plain data holders, nested in the functions class, for sessions, search results, device
' trees, saved filters, history, users, plugins, logs and dashboard cards, plus a numeric string
' comparer and an asynchronous JSON download helper. Most classes only carry fields whose
' defaults, often empty strings and new lists, keep readers from meeting Nothing. The devicedesc
' sorted properties pass the device's ref to sort_vspairs and sort_vgpairs. filterssave marks two
' fields with JsonIgnore, so Newtonsoft.Json leaves them out of its output.
' WebUtils.DownloadJsonAsync checks the URL, runs one GET with a 30 second limit, and wraps
' request failures in a single exception type.
Imports System.Text.RegularExpressions
Imports HSCF
Imports Newtonsoft.Json

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX
Partial Public NotInheritable Class functions

    Partial Public Class SessionItem
        Public LastAccessed As Date = Date.MinValue ' Used to clean up expired sessions
        Public checkedDevices As New ArrayList 'Which devices are selected (checked)
        ''' <summary>
        ''' ConcurrentQueue lets several threads enqueue and dequeue integers without locks;
        ''' TryDequeue returns False on an empty queue instead of throwing.
        ''' </summary>
        Public ChangeQueue As New Concurrent.ConcurrentQueue(Of Integer)
    End Class

    Public Class search_result_item
        Public result_type As search_result_type
        Public result_sub_type As search_result_sub_type
        Public display_name As String = ""
        Public location As String = ""
        Public location2 As String = ""
        Public ref As Integer
        Public event_group_id As Integer
        Public phrase As String = ""
        Public is_root As Boolean
        Public root_ref As Integer
    End Class

    ''' <summary>
    ''' Recursive: each node holds its own children list, so a whole device hierarchy hangs from one
    ''' root item.
    ''' </summary>
    Public Class device_item
        Public ref As Integer
        Public name As String = ""
        Public children As New List(Of device_item)
    End Class

    Public Class filterssave
        Public user As String = ""
        Public selected_filter As New List(Of String)
        Public selected_category As New List(Of String)
        Public selected_location As New List(Of String)
        Public selected_location2 As New List(Of String)
        Public SortDevices As sort_mode
        ''' <summary>
        ''' Newtonsoft.Json skips this field on serialize and deserialize, so it keeps its empty
        ''' default after a load.
        ''' </summary>
        <JsonIgnore>
        Public live_filter As String = ""
        Public selected_group_filter As New List(Of String) '---> Tracks current selected group
        ''' <summary>
        ''' Ignored by JSON as well, so deserializing saved filters gives this field a fresh empty
        ''' list.
        ''' </summary>
        <JsonIgnore>
        Public selected_referencing_devices As New List(Of String) '---> Tracks currently selected referencing devices.
    End Class

    Public Class historydevicegroup
        Public label As String = ""
        Public devices As New List(Of historydevice)
    End Class

    Public Class historydevice
        Public ref As Integer
        Public name As String = ""
        Public full As String = ""
        Public recording As Boolean
    End Class

    ''' <summary>
    ''' features holds nested devicedesc entries of the same shape, so a device and its features
    ''' form a tree.
    ''' </summary>
    Public Class devicedesc
        Public name As String = ""
        Public version As Double
        Public linked_device As Integer
        Public relationship As HomeSeerAPI.Enums.eRelationship
        Public ref As Integer 'device ref
        Public location As String = ""
        Public location2 As String = ""
        Public has_controls As Boolean
        Public features As New List(Of devicedesc)
        Public display_index As Integer

        Public vspairs As HomeSeerAPI.VSVGPairs.VSPair()
        Public vgpairs As HomeSeerAPI.VSVGPairs.VGPair()

        Public Property device_api As HomeSeer.PluginSdk.Devices.Identification.EApiType
        Public Property edevice_type As HomeSeer.PluginSdk.Devices.Identification.EDeviceType
        Public Property device_sub_type As Integer

        ''' <summary>
        ''' Built on each read by passing this item's ref to sort_vspairs; nothing is stored on the
        ''' object.
        ''' </summary>
        ReadOnly Property vspairs_sorted As List(Of HomeSeerAPI.VSVGPairs.VSPair)
            Get
                Return sort_vspairs(ref)
            End Get
        End Property

        ''' <summary>
        ''' Like vspairs_sorted, computed on every access from ref, here through sort_vgpairs,
        ''' giving clsSort entries.
        ''' </summary>
        ReadOnly Property vgpairs_sorted As List(Of clsSort)
            Get
                Return sort_vgpairs(ref)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One entry per status or graphic pair. It holds either the newer StatusControl and
    ''' StatusGraphic objects or the older VSPair and VGPair ones, plus a compare_value and an
    ''' optional range.
    ''' </summary>
    Public Class clsSort
        Public index As Integer
        Public compare_value As Double
        Public sc As HomeSeer.PluginSdk.Devices.Controls.StatusControl
        Public vsp As HomeSeerAPI.VSVGPairs.VSPair
        Public sg As HomeSeer.PluginSdk.Devices.StatusGraphic
        Public vgp As HomeSeerAPI.VSVGPairs.VGPair
        Public is_range As Boolean
        Public range_start As Double
        Public range_end As Double
        Public value As Double
        Public graphic As String = ""
        Public label As String = ""
        Public control_use As HomeSeer.PluginSdk.Devices.Controls.EControlUse
    End Class

    ''' <summary>
    ''' Orders strings by the number before the first underscore; anything from the underscore
    ''' onward is ignored, so "10_a" and "10_b" compare equal.
    ''' </summary>
    Private Class NumericComparerLocal
        Implements IComparer(Of String)
        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Dim retval As Integer
            Dim sx As String
            Dim sy As String
            sx = x
            sy = y
            ' IndexOf finds the first underscore only, so "3_4_5" becomes "3".
            If sx.Contains("_") Then sx = sx.Substring(0, sx.IndexOf("_"))
            If sy.Contains("_") Then sy = sy.Substring(0, sy.IndexOf("_"))
            ' Implicit String to Double conversion: a non-numeric prefix, such as "abc" or the
            ' empty text left by "_x", throws InvalidCastException out of Compare.
            Dim dx As Double = sx
            Dim dy As Double = sy
            ' VB evaluates (dx < dy) = True, so this is a plain less-than test. Example: "10_a"
            ' against "9_b" gives 10 and 9, none of the first two tests hold, and the next line
            ' returns 1.
            If dx < dy = True Then retval = -1
            If dx = dy Then retval = 0
            If dx > dy Then retval = 1
            ' If either value is NaN, none of the three tests holds and retval keeps its default
            ' of 0.
            Return retval
        End Function
    End Class

    Private Class col_item
        Public control_html As New System.Text.StringBuilder
        Public CC As HomeSeerAPI.CAPI.CAPIControl
    End Class

    Private Class plug_menu_info
        Public sPlug As String = ""
        Public sLink As String = ""
        Public sText As String = ""
        Public id As String = ""
    End Class

    Public Class menu_item
        Public link As String = ""
        Public text As String = ""
        Public Sub New(slink As String, stext As String)
            link = slink
            text = stext
        End Sub
    End Class

    Private Class linux_terminal_token_entry
        Public user As String
        Public linux_user As String
        Public linux_password As String
        Public expires_utc As Date
    End Class

    Public Class plug_menu_sub_item
        Public link As String = ""
        Public text As String = ""
    End Class

    Public Class plug_menu_top_item
        Public sub_menu_text As String = ""
        Public sub_menu_items As New List(Of plug_menu_sub_item)
        Public sub_menu_id As String = ""
    End Class

    Public Class tabitem
        Public name As String = ""
        Public id As String = ""
        Public selected As String
        Public is_plugin_tab As Boolean
        Public is_hs3_plugin_tab As Boolean
        Public plugin_html As String = ""
    End Class

#If False Then ' second copy of cam: the callers use the one in Global_UtilsVALBEDEX.Cameras.vb
    Public Class cam
        Public ismanual As Boolean
        Public name As String = ""
        Public mac As String = ""
        Public user As String = ""
        Public pass As String = ""
        Public model As String = ""
        Public model_specific As String = ""
        Public ip As String = ""
        Public supports_pantilt As Boolean
        Public camurl As String = ""
        Public stream As String = ""
        Public pan_right_start As String = ""
        Public pan_right_stop As String = ""
        Public pan_left_start As String = ""
        Public pan_left_stop As String = ""
        Public pan_up_start As String = ""
        Public pan_up_stop As String = ""
        Public pan_down_start As String = ""
        Public pan_down_stop As String = ""
        Public namehex As String = ""
        Public myhscam As Boolean
    End Class
#End If

    Public Class clsuser
        Public Property name As String
        Public Property pass As String
        Public Property isadmin As Boolean
        Public Property isguest As Boolean
        Public Property isnormal As Boolean
        Public Property use_local As Boolean
        Public Property event_access As Boolean
        Public Property counters_access As Boolean
        Public Property log_access As Boolean
        Public Property camera_access As Boolean
        Public Property device_control As Boolean
        Public Property plugin_management As Boolean
        Public Property dashboard_access As Boolean
        Public Property index As Integer
        Public Property id As Integer
    End Class

    Public Class logcolor
        Public keyword As String
        Public color_hex As String
        Public style As String
        Public key As String
    End Class

    Public Class estats
        Public [current] As String()
        Public last_hour As String()
        Public today As String()
        Public this_month As String()
        Public today_projected As String()
        Public this_month_projected As String()
    End Class

    Public Class timer_item
        Public timername As String
        Public id As String
        Public running As Boolean
        Public elapsed As String = ""
    End Class

    Public Class counter_item
        Public countername As String
        Public id As String
        Public value As Double
    End Class

    Public Class lentry
        Public ltime As String
        Public ltype As String
        Public lfrom As String
        Public ltext As String
        Public lstyle As String
        Public lstyle_is_class As Boolean
        Public lstyle_is_color As Boolean
    End Class

    Public Class cam_item
        Public id As String
        Public name As String
        Public model As Scheduler.HSPI_HSTOUCH.FoscamFinder.CameraTypes
    End Class

    Public Class plug_item
        Public Property Name As String = ""
        Public Property Version As String = ""
        Public Property VersionAvailable As String = ""
        Public Property BetaVersionAvailable As String = ""
        Public Property UpdateAvailable As Boolean
        Public Property BetaUpdateAvailable As Boolean
        Public Property LoadedRemotely As Boolean
        Public Property Loaded As Boolean
        Public Property HasCOMPort As Boolean
        Public Property Included As Boolean
        Public Property License As String = ""
        Public Property Status As String = ""
        Public Property icon As String = ""
        Public Property id As String = ""
        Public Property is_beta As Boolean = False
        Public Property hs3index As Integer
        Public Property supports_multiple_instances As Boolean
        Public Property instance_single_exe As Boolean
        Public Property instance_name As String = ""
        Public Property hs3ulinekey As String = ""
        Public Property hs3ulinekey_for_update As String = ""
    End Class

    Public Class port
        Public port_name As String = ""
        Public selected As Boolean
    End Class

    Public Class evgroupitem
        Public name As String = ""
        Public id As String
        Public events As New List(Of Scheduler.Classes.EventClass)
    End Class

    Public Class timespanvalues
        Public days As Integer
        Public hours As Integer
        Public minutes As Integer
        Public seconds As Integer
    End Class

    Public Class notificationitem
        Public name As String = ""
        Public value As Integer
    End Class

    Public Class cards_list_item
        Public name As String = ""
        Public description As String = ""
        Public version As String = ""
        Public author As String = ""
        Public file As String = ""
        ''' <summary>
        ''' Cards are deletable unless whoever fills the list sets this to False.
        ''' </summary>
        Public can_be_deleted As Boolean = True
        ''' <summary>
        ''' Preview path used when a card supplies none of its own.
        ''' </summary>
        Public preview_image As String = "Dashboards/Cards/Custom/Common/missing_image.png"
        Public internal_type As String = ""
        Public save_items As New List(Of String)
    End Class

    Public Class saved_value_item
        Public name As String = ""
        Public value As String = ""
    End Class

    ''' <summary>
    ''' Holds a cached object with the time it was stored and a lifetime in milliseconds. An entry's
    ''' age is measured against lifetime_ms from entry_time.
    ''' </summary>
    Private Class download_cache_entry
        Public item As Object
        Public entry_time As Date
        Public lifetime_ms As Integer
    End Class

#Region "WebUtils"

    ''' <summary>
    ''' Stateless helpers; each call builds and disposes its own HttpClient, so no connection state
    ''' carries between calls.
    ''' </summary>
    Public Class WebUtils

        ''' <summary>
        ''' Asynchronously downloads JSON content from the specified URL and returns it as a string.
        ''' </summary>
        ''' <param name="url">The web address from which to download the JSON content. This parameter cannot be null or an empty
        ''' string.</param>
        ''' <param name="useragent">The user agent to send with the request, or an empty string to send none.</param>
        ''' <returns>A task that represents the asynchronous operation. The task result contains the JSON content as a string.</returns>
        ''' <exception cref="ArgumentException">Thrown if the specified URL is null or an empty string.</exception>
        ''' <exception cref="InvalidOperationException">Thrown if the HTTP request fails or if an error occurs while reading the response content.</exception>
        Public Shared Async Function DownloadJsonAsync(url As String, useragent As String) As Task(Of String)

            ' IsNullOrWhiteSpace also rejects text of only spaces. This throw sits outside the
            ' Try, so callers get the ArgumentException itself, not the wrapper.
            If String.IsNullOrWhiteSpace(url) Then
                Throw New ArgumentException("URL cannot be null or empty.", NameOf(url))
            End If

            ' Using in an Async function disposes the client only after the awaited request and
            ' read finish. A VB string compare treats Nothing as equal to "", so a Nothing user
            ' agent adds no header, while a malformed one makes ParseAdd throw into the Catch.
            Using httpClient As New Net.Http.HttpClient()
                Try
                    ' Optional: Set a timeout or other options

                    If useragent <> "" Then httpClient.DefaultRequestHeaders.UserAgent.ParseAdd(useragent)
                    ' Timeout must be set before the first request is sent, so it comes before
                    ' GetAsync. When the limit passes, the request cancels with a
                    ' TaskCanceledException, which the Catch wraps.
                    httpClient.Timeout = TimeSpan.FromSeconds(30) ' Set maximum wait to 30 seconds

                    ' Initiate the GET request.
                    Dim response As Net.Http.HttpResponseMessage = Await httpClient.GetAsync(url)

                    ' Ensure the request was successful before reading contents
                    response.EnsureSuccessStatusCode()

                    ' Read the response content as a string
                    Dim jsonString As String = Await response.Content.ReadAsStringAsync

                    ' A 2xx reply reaches this return. Any other status makes
                    ' EnsureSuccessStatusCode throw HttpRequestException first, so an error page's
                    ' body is never returned.
                    Return jsonString

                    ' Catch any exceptions and provide more context
                Catch ex As Exception
                    ' Every failure in the Try, whether a bad header, network error, status,
                    ' timeout or read, becomes one InvalidOperationException. The message names
                    ' the URL, and the original is kept as InnerException.
                    Throw New InvalidOperationException($"Error downloading JSON from {url}: {ex.Message}", ex)
                End Try
            End Using
        End Function


    End Class

#End Region

End Class
End Module
End Namespace
