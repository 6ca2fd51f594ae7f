Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Net
Imports HomeSeerAPI
Imports System.Security.Cryptography
Imports System.Web
Imports System.IO
Imports Scheduler
Imports Scheduler.Classes
Imports System.Data.SQLite
Imports System.Runtime.InteropServices
Imports HomeSeer.Logging
Imports HSCF.Communication.ScsServices.Service
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui.Views
Imports SyvoNia
Imports PageBuilderAndMenu
Imports LogEntry = HomeSeerAPI.LogEntry


Namespace Scheduler
Partial Public Class hsapplication
    Inherits ScsService
    Implements _hsapplication, IHsController, IHSApplication

#Region "Category interface methods"

    ''' <summary>
    ''' Returns the image of the category.
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    Function GetCategoryImageById(id As String) As String Implements IHsController.GetCategoryImageById, _hsapplication.GetCategoryImageById
        Dim groups = SyvoNia.Global_Vars2.gCategories
        ' Nothing is returned when there is no category manager or no category with this GUID.
        Dim cat As clsCategoryManager.category = groups?.GetCategoryByGUID(id)
        Return cat?.image
    End Function

    ''' <summary>
    ''' Returns a deep copy of the device reference IDs assigned to this category.
    ''' </summary>
    ''' <param name="id">The GUID that identifies this category.</param>
    ''' <returns></returns>
    Function GetRefsByCategoryId(id As String) As List(Of Integer) Implements IHsController.GetRefsByCategoryId, _hsapplication.GetRefsByCategoryId
        Dim groups = SyvoNia.Global_Vars2.gCategories
        ' Nothing is returned, not an empty list, when there is no category manager, no such
        ' category, or no include list.
        If groups Is Nothing Then Return Nothing
        Dim cat As clsCategoryManager.category = groups.GetCategoryByGUID(id)
        If cat Is Nothing Then Return Nothing
        Dim set2 As HashSet(Of Integer) = cat.ExplicitIncludeList
        If set2 Is Nothing Then Return Nothing
        ' ToList copies the set, so callers can change the returned list without touching the
        ' category. The order follows the HashSet and is not sorted.
        Return set2.ToList()
    End Function

    ''' <summary>
    ''' Sets the category image using the passed information.
    ''' </summary>
    ''' <param name="id">The GUID that identifies this group.</param>
    ''' <param name="image">The URL of the new image.</param>
    ''' <remarks></remarks>
    Sub SetImageForCategoryById(id As String, image As String) Implements IHsController.SetImageForCategoryById, _hsapplication.SetImageForCategoryById
        Dim groups = SyvoNia.Global_Vars2.gCategories
        ' The manager method takes the image first and the GUID second, the reverse of this
        ' method's parameters.
        groups?.SetImageForCategoryByGUID(image, id)
    End Sub

    ''' <summary>
    ''' Sets the category name using the passed information.
    ''' </summary>
    ''' <param name="id">The GUID that identifies this group.</param>
    ''' <param name="name">The name of the category.</param>
    ''' <remarks></remarks>
    Sub SetNameForCategoryById(id As String, name As String) Implements IHsController.SetNameForCategoryById, _hsapplication.SetNameForCategoryById
        Dim groups = SyvoNia.Global_Vars2.gCategories
        ' The manager method takes the name first and the GUID second.
        groups?.SetNameForCategoryByGUID(name, id)
    End Sub

    ''' <summary>
    ''' Sets the Refs to the passed device IDs.
    ''' </summary>
    ''' <param name="id">The GUID that identifies this group.</param>
    ''' <param name="devRefs">The list of Refs to assign to this group.</param>
    ''' <remarks></remarks>
    Sub SetRefsForCategoryById(id As String, devRefs As List(Of Integer)) Implements IHsController.SetRefsForCategoryById, _hsapplication.SetRefsForCategoryById
        Dim groups = SyvoNia.Global_Vars2.gCategories
        ' The manager method takes the refs first and the GUID second.
        groups?.SetRefsForCategoryByGUID(devRefs, id)
    End Sub

    ''' <summary>
    ''' Adds a device reference to a category
    ''' </summary>
    ''' <param name="id">The GUID that identifies this category.</param>
    ''' <param name="devRef">The ref of the device to add to the category</param>
    ''' <returns>Returns the list of refs in the group.</returns>
    ''' <remarks></remarks>
    Function AddRefToCategory(id As String, devRef As Integer) As List(Of Integer) Implements IHsController.AddRefToCategory, _hsapplication.AddRefToCategory
        Dim groups = SyvoNia.Global_Vars2.gCategories
        ' Without a category manager nothing is added, and the returned list is Nothing.
        groups?.AddCategoryToDeviceByGUID(devRef, id)
        Return GetRefsByCategoryId(id)
    End Function

    ''' <summary>
    ''' Adds device references to a category
    ''' </summary>
    ''' <param name="id">The GUID that identifies this category.</param>
    ''' <param name="devRefs"> The list of refs to be added to the group.</param>
    ''' <returns>Returns the list of Refs in the category.</returns>
    ''' <remarks></remarks>
    Function AddRefsToCategory(id As String, devRefs As List(Of Integer)) As List(Of Integer) Implements IHsController.AddRefsToCategory, _hsapplication.AddRefsToCategory
        ' Any failure, including a Nothing devRefs list, ends the loop without notice. Refs added
        ' before the failure stay added, and the current list is still returned.
        Try
            For Each devRef As Integer In devRefs
                Dim groups = SyvoNia.Global_Vars2.gCategories
                groups?.AddCategoryToDeviceByGUID(devRef, id)
            Next
        Catch objException As Exception
        End Try
        Return GetRefsByCategoryId(id)
    End Function

    ''' <summary>
    ''' Removes a device reference from a category
    ''' </summary>
    ''' <param name="id">The GUID that identifies this category.</param>
    ''' <param name="devRef"> The device refs to be removed from the group.</param>
    ''' <returns>Returns the list of Refs in the group.</returns>
    ''' <remarks></remarks>
    Public Function RemoveRefFromCategory(id As String, devRef As Integer) As List(Of Integer) _
        Implements IHsController.RemoveRefFromCategory, _hsapplication.RemoveRefFromCategory
        Dim groups = SyvoNia.Global_Vars2.gCategories
        groups?.RemoveCategoryFromDeviceByGUID(devRef, id)
        Return GetRefsByCategoryId(id)
    End Function

    ''' <summary>
    ''' Removes a device reference from a category
    ''' </summary>
    ''' <param name="id">The GUID that identifies this category.</param>
    ''' <param name="devRefs"> The list of device refs to be removed from the group.</param>
    ''' <returns>returns the list of Refs in the category.</returns>
    ''' <remarks></remarks>
    Function RemoveRefsFromCategory(id As String, devRefs As List(Of Integer)) As List(Of Integer) _
        Implements IHsController.RemoveRefsFromCategory, _hsapplication.RemoveRefsFromCategory
        Dim groups = SyvoNia.Global_Vars2.gCategories
        If groups IsNot Nothing Then
            ' Unlike AddRefsToCategory, a Nothing devRefs list throws here, because nothing
            ' catches it.
            For Each devRef As Integer In devRefs
                RemoveRefFromCategory(id, devRef)
            Next
        End If
        Return GetRefsByCategoryId(id)
    End Function

    ''' <summary>
    ''' Deletes a category from the list.
    ''' </summary>
    ''' <param name="id">The GUID that identifies the category to be deleted.</param>
    ''' <remarks></remarks>
    Sub DeleteCategoryById(id As String) Implements IHsController.DeleteCategoryById, _hsapplication.DeleteCategoryById
        Dim groups = SyvoNia.Global_Vars2.gCategories
        groups?.DeleteCategoryUsingGUID(id)
    End Sub

#End Region

    ''' <summary>
    ''' This Private member, like the variable and email members below, can be reached only through
    ''' IHsController.
    ''' </summary>
    Private Function DecryptStringHsController(text As String, password As String,
                           Optional keyModifier As String = "") As String _
        Implements IHsController.DecryptString
        Return CryptoAPI.DecryptData(text, password, keyModifier, "")
    End Function

    Private Function CreateVarHsController(name As String) As String Implements IHsController.CreateVar
        Return CreateVar_Real(name)
    End Function

    Private Sub DeleteVarHsController(name As String) Implements IHsController.DeleteVar
        DeleteVar_Real(name)
    End Sub

    Private Function GetVarHsController(name As String) As Object Implements IHsController.GetVar
        Return GetVar_Real(name)
    End Function

    Private Function SaveVarHsController(name As String, obj As Object) As String Implements IHsController.SaveVar
        Return SaveVar_Real(name, obj)
    End Function

    Private Sub SendEmailHsController([to] As String, [from] As String, cc As String, bcc As String,
                                      subject As String, message As String, attach As String) _
        Implements IHsController.SendEmail
        SendEmail([to], [from], cc, bcc, subject, message, attach)
    End Sub

    ''' <summary>
    ''' Version of the API
    ''' </summary>
    ReadOnly Property APIVersion() As Double Implements IHSApplication.APIVersion, _hsapplication.APIVersion, _
        IHsController.APIVersion
        Get
            Return 4.0
        End Get
    End Property

    ''' <summary>
    ''' Return the edition of HomeSeer.
    ''' </summary>
    ''' <returns></returns>
    Function GetHSEdition() As Enums.editions _
        Implements IHSApplication.GetHSEdition, _hsapplication.GetHSEdition
        Return clsRegister.GetHSEdition
    End Function

    ''' <summary>
    ''' Should be called by Plug Ins when they connect to establish a two way communication link.
    ''' Returns true if successful.
    ''' </summary>
    ''' <param name="PluginName">Name of the plug in (must be unique) ex: "ACME Sensors"</param>
    ''' <param name="InstanceName">Instance of the plug in (must be unique) ex: "Bedroom"</param>
    ''' <returns>true if successful.</returns>
    Function Connect(PluginName As String, InstanceName As String) As Boolean _
        Implements IHSApplication.Connect, _hsapplication.Connect
        Try
            ' A missing instance is treated as the empty instance, so the colon check, the
            ' registration and the log text do not fail on Nothing.
            If InstanceName Is Nothing Then InstanceName = ""
            ' The instance name becomes the part after ":" in registered page names, so a colon in
            ' it would make those names ambiguous.
            If InstanceName.Contains(":") Then
                WriteMon("Error",
                         "Plugin cannot connect, instance name cannot contain "":"". IP:" & Me.CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                ' Exit Function returns the Boolean default, False, and the plug-in is not added.
                Exit Function
            End If

            Dim client = Me.CurrentClient
            Dim proxy = client.GetClientProxy(Of IAllRemoteAPI)()
            ' The client proxy is how the server calls back into the plug-in. It is stored
            ' together with the connection and its address.
            SyvoNia.Global_Vars2.gHSPI.AddExePlugin(PluginName, InstanceName, proxy, client, client.ipaddress)

            If InstanceName <> "" Then
                WriteMon("Info",
                         "Plugin " & PluginName & " with instance " & InstanceName & " has connected. IP:" & Me.CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            Else
                WriteMon("Info", "Plugin " & PluginName & " has connected. IP:" & Me.CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            End If
            Return True
        Catch ex As Exception
            WriteMon("Error",
                     "When plugin attempted to connect: " & ex.Message & " IP:" & Me.CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Function

    ''' <summary>
    ''' Sets the content type for a specific page.  Some web browsers can handle different content types.
    ''' </summary>
    ''' <param name="pageName">Name of page</param>
    ''' <param name="contentType">Content type to be sent with the response.</param>
    Sub SetPageContentType(pageName As String, contentType As String) _
        Implements IHSApplication.SetPageContentType, _hsapplication.SetPageContentType
        Try
            Dim aPage = clsPageBuilder.findRegisteredPage(pageName)
            ' A page that is not registered is ignored, and any error is swallowed, so the caller
            ' gets no signal either way.
            If Not aPage Is Nothing Then
                aPage.ContentType = contentType
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Allows Plug Ins to register pages for remote viewing, used with GetRemotePage.
    ''' </summary>
    ''' <param name="pageName">Name of the page.</param>
    ''' <param name="PluginName">The name of this plug in (must match the name registered with the Connect function)</param>
    ''' <param name="pluginInstance">The plug in instance.</param>
    ''' <returns>Empty string if successful</returns>
    ''' <remarks></remarks>
    Public Function RegisterPage(pageName As String, PluginName As String, pluginInstance As String) As String _
        Implements IHSApplication.RegisterPage, _hsapplication.RegisterPage
        Dim page As String = ""
        ' With an instance, the page is registered as "pageName:instance", for example
        ' "status:Bedroom". This is why Connect refuses instance names that contain a colon.
        If Not pluginInstance = "" Then
            page = pageName & ":" & pluginInstance
        Else
            page = pageName
        End If
        Dim proxyPage As New proxyPage(page)
        proxyPage.RemAppObj = PluginUtil.GetPlugin(PluginName, pluginInstance).GetInterface()
        Try
            ' SortedList.Add throws on an existing key. Registering the same plug-in, page and
            ' instance twice therefore returns the error text and keeps the first registration.
            RemotePages.Add(PluginName & vbCr & pageName & vbCr & pluginInstance, proxyPage)
        Catch ex As Exception
            Return "Error, possible duplicate page being added"
        End Try

        ' An empty string means the page was registered.
        Return ""
    End Function

    ''' <summary>
    ''' Removes every remote page that RegisterPage added for this plug-in and instance, from
    ''' RemotePages and from the page builder. Keys have the form plug-in name, vbCr, page name,
    ''' vbCr, instance, for example "ACME Sensors" &amp; vbCr &amp; "status" &amp; vbCr &amp;
    ''' "Bedroom".
    ''' </summary>
    Public Shared Sub UnregisterPages(pluginName As String, pluginInstance As String)
ReEnumerate:
        ' Removing an entry from RemotePages while the For Each is running invalidates its
        ' enumerator, so after each removal the loop starts over at ReEnumerate. Each pass removes
        ' at most one page.
        For Each rPage As DictionaryEntry In RemotePages
            Dim key As String = rPage.Key
            Dim keySplit As String() = key.Split(vbCr)
            ' Keys without a vbCr separator cannot be plug-in pages and are skipped.
            If keySplit Is Nothing OrElse keySplit.Count <= 1 Then Continue For
            ' Plug-in names are compared without regard to case. Page names and instance names
            ' below are compared exactly.
            If Not keySplit(0).ToLower = pluginName.ToLower Then Continue For
            Dim name As String = keySplit(1)
            Dim instance As String = ""
            ' RegisterPage always writes three parts, even for an empty instance. A key with only
            ' two parts is treated as having no instance.
            Try
                instance = keySplit(2)
            Catch ex As Exception

            End Try

            ' And binds tighter than Or, so this reads as (both empty) Or (instances equal). A
            ' page registered without an instance is removed only when pluginInstance is empty,
            ' and a page with an instance only for that same instance.
            If pluginInstance = "" And instance = "" Or instance = pluginInstance Then
                RemotePages.Remove(key)
                If instance <> "" Then
                    ' Builds the same "page:instance" name that RegisterPage gives the proxyPage,
                    ' so the matching page builder entry is unregistered.
                    clsPageBuilder.UnRegisterPage(name & ":" & instance)
                Else
                    clsPageBuilder.UnRegisterPage(name)
                End If
                GoTo ReEnumerate
            End If
        Next
    End Sub

    ''' <summary>
    ''' Retrieves the event log between the two passed dates ( up to a MAX of 1000 entries).
    ''' </summary>
    ''' <param name="StartDate">Earliest date to return events for.</param>
    ''' <param name="EndDate">Latest date to return events for</param>
    ''' <returns>An array of log entries.</returns>
    Public Overloads Function GetLog_Date(StartDate As Date, EndDate As Date) As LogEntry() _
        Implements IHSApplication.GetLog_Date, _hsapplication.GetLog_Date
        Dim log As LogEntry()
        ' A reversed range returns Nothing rather than an empty array. The other log queries below
        ' pass their dates on unchecked.
        If StartDate > EndDate Then
            log = Nothing
        Else
            log = ToLegacyType(GetLogDetail_Real(StartDate, EndDate, "", "", False, -1, -1, True, -1, True))
        End If
        Return log
    End Function

    ''' <summary>
    ''' Returns the event log sorted/filtered by text in the mType and/or mEntry fields (up to 1000 entries).
    ''' </summary>
    ''' <param name="StartDate">Earliest date to return events for</param>
    ''' <param name="EndDate">Latest date to return events for.</param>
    ''' <param name="mType">The mType entry to search on</param>
    ''' <param name="mEntry">The mEntry to search on</param>
    ''' <param name="mEntry_RegEx">Set to TRUE if the mEntry field contains a Regular Expression that should be used to filter</param>
    ''' <returns>An array of log entries.</returns>
    Public Overloads Function GetLog_Date_Text(StartDate As Date, EndDate As Date, mType As String, mEntry As String,
                                               mEntry_RegEx As Boolean) As LogEntry() _
        Implements IHSApplication.GetLog_Date_Text, _hsapplication.GetLog_Date_Text
        Return ToLegacyType(GetLogDetail_Real(StartDate, EndDate, mType, mEntry, mEntry_RegEx, -1, -1, True, -1, True))
    End Function

    ''' <summary>
    ''' Retrieves all the events between two times with a Priority between the Start and End values.
    ''' </summary>
    ''' <param name="StartDate">Earliest date to return events for.</param>
    ''' <param name="EndDate">Latest date to return events for.</param>
    ''' <param name="Priority_Start">Only events with a Priority value equal to or greater than this will be returned.</param>
    ''' <param name="Priority_End">Only events with a Priority value less than this will be returned.</param>
    ''' <param name="Show_No_Priority">True to return events without a Priority.</param>
    ''' <returns>An array of log entries.</returns>
    Public Overloads Function GetLog_Date_Priority(StartDate As Date, EndDate As Date, Priority_Start As Integer,
                                                   Priority_End As Integer,
                                                   Show_No_Priority As Boolean) As LogEntry() _
        Implements IHSApplication.GetLog_Date_Priority, _hsapplication.GetLog_Date_Priority
        Return ToLegacyType(GetLogDetail_Real(StartDate, EndDate, "", "", False, Priority_Start, Priority_End, Show_No_Priority, -1, True))
    End Function

    ''' <summary>
    ''' Returns the events between the dates passed that have a certain error level.
    ''' </summary>
    ''' <param name="StartDate">Earliest date to return events for.</param>
    ''' <param name="EndDate">Latest date to return events for.</param>
    ''' <param name="ErrorCode">ErrorCode to search for.</param>
    ''' <returns>An array of log entries.</returns>
    Public Overloads Function GetLog_Date_ErrorCode(StartDate As Date, EndDate As Date, ErrorCode As Integer) _
        As LogEntry() Implements IHSApplication.GetLog_Date_ErrorCode, _hsapplication.GetLog_Date_ErrorCode
        ' ShowAllErrorCode is False here so that ErrorCode filters the result. The text and
        ' priority arguments match the ones GetLog_Date uses.
        Return ToLegacyType(GetLogDetail_Real(StartDate, EndDate, "", "", False, -1, -1, True, ErrorCode, False))
    End Function

    ''' <summary>
    ''' Retrieves the event log with all available sort/filter options.
    ''' </summary>
    ''' <param name="StartDate">Earliest date to return events for.</param>
    ''' <param name="EndDate">Latest date to return events for.</param>
    ''' <param name="mType">The mType entry to search on (ignored if NULL)</param>
    ''' <param name="mEntry">The mEntry to search on (ignored if NULL)</param>
    ''' <param name="mEntry_RegEx">Set to TRUE if the mEntry field contains a Regular Expression that should be used to filter</param>
    ''' <param name="Priority_Start">Only events with a Priority value equal to or greater than this will be returned.</param>
    ''' <param name="Priority_End">Only events with a Priority value less than this will be returned.</param>
    ''' <param name="Show_No_Priority">True to return events without a Priority.</param>
    ''' <param name="ErrorCode">A error code on which to filter the results. If Error_Code_All = Trut then this is ignored.</param>
    ''' <param name="ShowAllErrorCode">Forces GetLog to ignore error codes.</param>
    ''' <returns>An array of log entries</returns>
    Public Overloads Function GetLog_FullFilter(StartDate As Date, EndDate As Date, mType As String, mEntry As String,
                                                mEntry_RegEx As Boolean, Priority_Start As Integer,
                                                Priority_End As Integer, Show_No_Priority As Boolean, ErrorCode As Integer,
                                                ShowAllErrorCode As Boolean) As LogEntry() _
        Implements IHSApplication.GetLog_FullFilter, _hsapplication.GetLog_FullFilter
        Return ToLegacyType(GetLogDetail_Real(StartDate, EndDate, mType, mEntry, mEntry_RegEx, Priority_Start, Priority_End,
                                 Show_No_Priority, ErrorCode, ShowAllErrorCode))
    End Function

    ''' <summary>
    ''' Determine if a process (exe) is running.
    ''' </summary>
    ''' <param name="ApplicationName">Pass the executable name without the extension. (ex: used "HomeSeer" to check for HomeSeer.exe)</param>
    ''' <returns>True if the process is running or false if not</returns>
    Public Function IsApplicationRunning(ApplicationName As String) As Boolean _
        Implements IHSApplication.IsApplicationRunning, _hsapplication.IsApplicationRunning
        If Global_Utils.IsEXERunning(ApplicationName) Then
            IsApplicationRunning = True
        Else
            IsApplicationRunning = False
        End If
    End Function

    ''' <summary>
    ''' Returns true if a matching hostname has connected to act as a remote voice device.
    ''' </summary>
    ''' <param name="host">Optional hostname</param>
    ''' <param name="instance">Optional instance name</param>
    ''' <returns>True if a speaker is connected</returns>
    ''' <remarks>If either value is passed in then only these will be checked.</remarks>
    Public Function IsSpeakerConnected(Optional host As String = "", Optional instance As String = "") As Boolean _
        Implements IHSApplication.IsSpeakerConnected, _hsapplication.IsSpeakerConnected
        ' With neither argument given, any connected remote host is enough. VB And does not
        ' short-circuit, so the host count is read even when a host was passed.
        If host = "" And instance = "" And gSpeech.REMSpeech.RemoteHostsListCount > 0 Then
            IsSpeakerConnected = True
            Exit Function
        End If
        Dim i As Integer
        For i = 0 To UBound(clsREMSpeech.RemoteHostsList)
            With clsREMSpeech.RemoteHostsList(i)
                If .valid Then
                    ' Both parts must match, ignoring case. Passing only a host therefore matches
                    ' only entries whose instance is empty. Entries not marked valid are skipped.
                    If .hostname.ToUpper = host.ToUpper And .instance.ToUpper = instance.ToUpper Then
                        IsSpeakerConnected = True
                        Exit Function
                    End If
                End If
            End With
        Next i
        IsSpeakerConnected = False
    End Function

    ''' <summary>
    ''' Generates a string suitable for sending a cookie.
    ''' </summary>
    ''' <param name="Name">Name of cookie.</param>
    ''' <param name="Value">Value that should be held by the cookie.</param>
    ''' <param name="expire">Optional expiration value</param>
    ''' <param name="path">Optional path value</param>
    ''' <returns></returns>
    Public Function GenCookieString(Name As String, Value As String, Optional expire As String = "",
                                    Optional path As String = "/") As String _
        Implements IHSApplication.GenCookieString, _hsapplication.GenCookieString
        Return GenCookieString_Real(Name, Value, expire, path, False)
    End Function

    ''' <summary>
    ''' Makes the substitutions in a script or other text containing substitutions.
    ''' </summary>
    ''' <param name="StrIn">The string containing the substitutions to be made, for instance '%sunrise%'.</param>
    ''' <returns>Returns the string after substitutions are made. Substitutions that couldn't be made remain in place.</returns>
    Public Function ReplaceVariables(StrIn As String) As String _
        Implements IHSApplication.ReplaceVariables, _hsapplication.ReplaceVariables
        Return ReplacementVariables(StrIn)
    End Function

    ''' <summary>
    ''' Adds a device action to an action group (there is only one currently, the Conditional Action group). The
    ''' device action is added to the last action list of the Conditional Action Group (only one at the moment).
    ''' </summary>
    ''' <param name="evRef">The Event ref number to add the device action to.</param>
    ''' <param name="CC">The CAPIControl object to create a device action from.</param>
    ''' <returns>Returns an empty string if there is no error or a message if there is an error.</returns>
    Public Function AddDeviceActionToEvent(evRef As Integer, CC As CAPI.CAPIControl) As String _
        Implements IHSApplication.AddDeviceActionToEvent, _hsapplication.AddDeviceActionToEvent
        ' Each failed check returns a message instead of throwing. Only an empty string means the
        ' action was added.
        If evRef < 1 Then
            Return "Bad Event Reference Number"
        End If
        If CC Is Nothing Then
            Return "Bad CAPIControl object"
        End If
        If CC.Ref < 1 Then
            Return "Bad device reference ID in the CAPIControl object"
        End If
        Dim theEvent As EventClass = Nothing
        Try
            theEvent = Global_Vars2.EventManager.GetEvent(evRef)
        Catch ex As Exception
            Return "Could not retrieve event: " & ex.Message
        End Try
        If theEvent Is Nothing Then
            Return "Bad event reference number - could not retrieve event."
        End If
        Dim dv As DeviceClass = Nothing
        Try
            ' Devices are keyed by "K" followed by the reference number, for example "K123" for
            ' device 123.
            dv = Global_Lists.DeviceListSync("K" & CC.Ref.ToString)
        Catch ex As Exception
            Return "Could not retrieve the device using the CAPIControl device reference ID"
        End Try
        If dv Is Nothing Then
            Return "Could not retrieve the device using the CAPIControl device reference ID"
        End If
        Dim devEvAct As New EvACT_DEVICE
        Dim devAct As New EvACT_DEVICE.clsDevAction
        Try
            devAct.ControlLabel = CC.Label
            devAct.dvRef = CC.Ref
            devAct.dvString = CC.ControlString
            devEvAct.DVAdd(devAct)
            devEvAct.evRef = evRef
            ' The note records the local date and time the action was added.
            devEvAct.UIMessage = "This action was added using the script command AddDeviceActionToEvent on " & Now.ToShortDateString & " at " & Now.ToLongTimeString
            ' The action goes into the first list of ConditionalActions, index 0.
            theEvent.ConditionalActions(0).Add(devEvAct)
            ' The event cache entry is refreshed only after the add. If this call throws, the
            ' action stays in the event, but the method still returns an error message.
            Global_UtilsVALBEDEX.functions.UpdateSingleEventCacheItem(theEvent.evRef)
        Catch ex As Exception
            Return "Excepting creating and adding device action to event: " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' This adds a voice command that will have the system release the command string.
    ''' </summary>
    ''' <param name="cmd">The command that will be released by the system if a rec engine responds.</param>
    ''' <param name="host">Optional host designation.</param>
    Public Sub AddVoiceCommand(cmd As String, Optional host As String = "") _
        Implements IHSApplication.AddVoiceCommand, _hsapplication.AddVoiceCommand
        ' Any error, such as an unknown host or a remote host without a recognizer object, skips
        ' that step without notice.
        On Error Resume Next
        Dim hostname As String = ""
        Dim instance As String = ""
        ' SplitHost fills hostname and instance from the single host argument before the lookup.
        gSpeech.SplitHost(host, hostname, instance)
        Dim _rh As RemoteHost
        Dim o As Object
        Dim col As Collection = gSpeech.REMSpeech.GetRemoteHost(hostname, instance)
        For Each _rh In col
            ' vr is used late-bound through Object, which relies on Option Strict Off.
            ' AddCustomCommand is resolved at run time.
            o = _rh.vr
            o.AddCustomCommand(cmd)
        Next _rh
    End Sub
    ''' <summary>
    ''' Returns whether or not the AppStarting flag is set.
    ''' </summary>
    ''' <param name="wait">Optional value of true causes this function to wait for a reset signal.</param>
    ''' <returns>True if the application is starting</returns>
    Public Function AppStarting(Optional wait As Boolean = False) As Boolean _
        Implements IHSApplication.AppStarting, _hsapplication.AppStarting
        If wait Then
            ' A timeout of -1 waits without limit. With wait True, the call blocks until the
            ' start-up signal is set, and only then reads the flag.
            gWaitAppStartingComplete.WaitOne(-1, True)
        End If
        Return gStartingUp
    End Function

    ''' <summary>
    ''' Checks to see if a file is available to read/write
    ''' </summary>
    ''' <param name="fname"></param>
    ''' <returns>True if available</returns>
    Public Function CFF(fname As String) As Boolean
        Return CheckFileFree(fname)
    End Function

    Public Function BackupDB() As String _
        Implements IHSApplication.BackupDB, _hsapplication.BackupDB
    End Function

    ''' <summary>
    ''' Provides the current status to a device for the passed reference Id.
    ''' </summary>
    ''' <param name="dvRef">The device reference Id.</param>
    ''' <returns>The CAPIStatus object for the device if found. If not found then NULL is returned.</returns>
    ''' <remarks>The CAPIStatus object is focused on the main control for the device. So it is isn't useful
    ''' for devices with multiple controls such thermostats.</remarks>
    Public Function CAPIGetStatus(dvRef As Integer) As CAPI.ICAPIStatus _
        Implements IHSApplication.CAPIGetStatus, _hsapplication.CAPIGetStatus
        Return CAPICode.CAPIGetStatus(dvRef)
    End Function

    ''' <summary>
    ''' Provides all the control values for the device.
    ''' </summary>
    ''' <param name="dvRef">The reference Id for the device to look up.</param>
    ''' <returns>An array of control values</returns>
    ''' <remarks>The CAPIControl values provides information for the buttons for a device
    ''' including the route value that should be used for the control.
    ''' </remarks>
    Public Function CAPIGetControl(dvRef As Integer) As CAPI.CAPIControl() _
        Implements IHSApplication.CAPIGetControl, _hsapplication.CAPIGetControl
        Return CAPIGetControl_Real(dvRef, False)
    End Function


End Class
End Namespace
