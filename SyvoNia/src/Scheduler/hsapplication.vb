' Acts as the host-side object that connected plugins call through the remote service layer,
' covering config reads, plugin registration, licensing checks, web-page links and device creation
' and lookup. Calls arrive through the service base class, whose CurrentClient identifies the
' calling connection; RegisterPlugin binds that client's proxy into the global plugin list, and
' later calls look plugins up by ID. Page registration builds link descriptors for the global web
' server and its device-inclusion link table. Device creation builds entries in the shared device
' list, saves them to the database and only then raises configuration-change events, and lookups
' convert the internal device class to the SDK device type.
Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Net
Imports System.Threading
Imports System.Xml.Serialization
Imports HomeSeer.Data
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Constants
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Systems
Imports HomeSeerAPI
Imports ZenmeTo
Imports HSCF.Communication.Scs.Server
Imports HSCF.Communication.ScsServices.Service
Imports SyvoNia
Imports SyvoNia.AlvoTra
Imports Scheduler.Modules
Imports Scheduler.Util.Devices
Imports REGISTRATION_MODES = HomeSeerAPI.Enums.REGISTRATION_MODES

Namespace Scheduler
<Serializable()>
<ComClass(hsapplication.ClassId, hsapplication.InterfaceId, hsapplication.EventsId)>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Partial Public Class hsapplication
    Inherits ScsService
    Implements IHsController
    Implements IHSApplication

    Public Const ClassId As String = "64349124-0582-498A-A54F-C5C61984D633"
    Public Const InterfaceId As String = "26A29DBD-B67D-445A-AF26-374F69B52B6B"
    Public Const EventsId As String = "15BAEFB2-37FA-450F-9DCD-AC9ED3C7B4C0"

    Public Shared RemotePages As New SortedList

    Public evref As Integer

    Public gLastX10 As String

    Friend Shared gStatusChangeCBScript As List(Of StatusChangeItem)

    Private gMEDIAFilename As String

    ''' <summary>
    ''' A Visual Basic array bound is the upper index, so each array declared with this constant
    ''' holds nine slots, indices 0 through 8.
    ''' </summary>
    Private Const MAX_DYN_COM_PORTS As Integer = 8
    Private msbuf(MAX_DYN_COM_PORTS) As String
    Private mscfunc(MAX_DYN_COM_PORTS) As String
    Private mscmode(MAX_DYN_COM_PORTS) As Integer
    Private mscscript(MAX_DYN_COM_PORTS) As String
    Private mscterm(MAX_DYN_COM_PORTS) As String

    ''' <summary>
    ''' ConcurrentQueue lets any thread enqueue without a lock, and an AutoResetEvent releases one
    ''' waiting thread per Set and then resets itself.
    ''' </summary>
    Public cbqueue As New ConcurrentQueue(Of Object)
    Private cbth As Thread
    Private cbev As New AutoResetEvent(False)
    Private CbQueueFullMessageDisplayed As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function GetIniSectionDict(ByVal section As String, fileName As String) As Dictionary(Of String, String) Implements IHsController.GetIniSection
        Dim configDir As String = gExePath & "\Config\"
        Dim iniPath As String = configDir & fileName
        ' GetFullPath resolves ".." segments, so the prefix test sees the real location; for
        ' example, fileName "..\x.ini" resolves to the parent of Config, fails the test, and the
        ' caller gets an empty dictionary instead of another file's contents.
        Dim fullBase As String = System.IO.Path.GetFullPath(configDir)
        Dim fullPath As String = System.IO.Path.GetFullPath(iniPath)
        If Not fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) Then
            Return New Dictionary(Of String, String)
        End If
        ' The unnormalized path is passed to the reader, but it names the same file that passed
        ' the check.
        Return (New CiniFile With {.INIFile = iniPath}).GetSectionDict(section)
    End Function

    ''' <summary>
    ''' Returns True only after the client proxy is added; a name containing a colon, or any
    ''' exception, falls through and returns the default False.
    ''' </summary>
    Public Function RegisterPlugin(ByVal PluginId As String, Optional ByVal PluginName As String = "") As Boolean Implements IHsController.RegisterPlugin
        Try

            ' Normalizing Nothing to an empty string keeps the Contains and comparison calls below
            ' from throwing on a missing name.
            If PluginName Is Nothing Then PluginName = ""

            'validate plugin name against character requirements
            If PluginName.Contains(":") Then
                WriteMon("Error", "Plugin cannot connect, plugin name cannot contain "":"". IP:" & CurrentClient.ipaddress.ToString)
            Else
                Dim client As IScsServiceClient = CurrentClient
                ' The proxy is typed to the SDK plugin interface, so the host can call back into
                ' this plugin over the same connection that made this call.
                Dim plugin As HomeSeer.PluginSdk.IPlugin = client.GetClientProxy(Of HomeSeer.PluginSdk.IPlugin)()
                gHSPI.AddExePlugin(PluginId, plugin, client, client.ipaddress)

                If PluginName <> "" Then
                    WriteMon("Info", "Plugin " & PluginId & " with instance " & PluginName & " has connected. IP:" & CurrentClient.ipaddress.ToString)
                Else
                    WriteMon("Info", "Plugin " & PluginId & " has connected. IP:" & CurrentClient.ipaddress.ToString)
                End If
                Return True
            End If
        Catch ex As Exception
            ' CurrentClient is read again here, so the log line still names the caller's IP.
            WriteMon("Error", "When plugin attempted to connect: " & ex.Message & " IP:" & CurrentClient.ipaddress.ToString)
        End Try

    End Function

    ''' <summary>
    ''' The link takes the form plugin ID plus "/" plus the file name, for example
    ''' "MyPlug/config.html". Any exception, such as one from the holder lookup, ends the call
    ''' without registering and without logging.
    ''' </summary>
    Public Sub RegisterFeaturePage(PluginId As String, pageFilename As String, LinkText As String) Implements IHsController.RegisterFeaturePage
        Try
            Dim plughold As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(PluginId)
            Dim ws As New WebPageDesc
            ws.link = PluginId & "/" & pageFilename
            ws.linktext = LinkText
            ws.PluginID = PluginId
            ws.plugInName = plughold.PluginName
            ws.IsJUI = False
            ws.JUIPageType = 2

            gWebServer.RegisterLinkEx(ws)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The descriptor is rebuilt with the same link form used at registration so the web server can
    ''' match the entry; no link text is needed here.
    ''' </summary>
    Public Sub UnregisterFeaturePage(pluginId As String, pageFilename As String) Implements IHsController.UnregisterFeaturePage
        Try
            Dim pholder As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(pluginId)
            Dim webs As New WebPageDesc
            webs.link = pluginId & "/" & pageFilename
            webs.PluginID = pluginId
            webs.plugInName = pholder.PluginName
            webs.IsJUI = False
            webs.JUIPageType = 2
            gWebServer.UnRegisterLink(webs)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Keeps at most one inclusion link per plugin ID, so registering again replaces the earlier
    ''' entry. If no plugin info is found, the link is stored without a plugin name.
    ''' </summary>
    Public Sub RegisterDeviceIncPage(pluginId As String, pageFilename As String, linkText As String) Implements IHsController.RegisterDeviceIncPage
        Try
            Dim ws As New WebPageDesc
            ws.PluginID = pluginId
            ws.link = pluginId & "/" & pageFilename
            ws.linktext = linkText
            Dim p As Classes.clsPlugInfo = gHSPI.GetCLSPlugin(pluginId)
            If p IsNot Nothing Then ws.plugInName = p.PluginName
            If SyvoNia.Web_Server.gRegDeviceIncLinks.ContainsKey(pluginId) Then
                SyvoNia.Web_Server.gRegDeviceIncLinks(pluginId) = ws
            Else
                SyvoNia.Web_Server.gRegDeviceIncLinks.Add(pluginId, ws)
            End If
            ' also automatically register as a feature page
            Me.RegisterFeaturePage(pluginId, pageFilename, linkText)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub UnregisterDeviceIncPage(ByVal pluginId As String) Implements IHsController.UnregisterDeviceIncPage
        Try
            If SyvoNia.Web_Server.gRegDeviceIncLinks.ContainsKey(pluginId) Then
                SyvoNia.Web_Server.gRegDeviceIncLinks.Remove(pluginId)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Function IHsController_GetHSEdition() As editions Implements IHsController.GetHSEdition
        ' Converts the host's legacy edition value into the SDK's edition enum.
        Return PluginLegacyTypeUtil.ToModernType(Me.GetHSEdition())
    End Function

    Public Function GetLocationsList() As SortedList Implements IHsController.GetLocationsList
        Dim locations As New SortedList
        Dim locations2 As New SortedList
        Dim locs3 As New SortedList
        ' SetLocationsList fills all three lists; only the first is returned here, and
        ' GetLocations2List makes the same call but returns the second.
        SetLocationsList(locations, locations2, locs3, "Any", False)
        Return locations
    End Function

    Public Function GetLocations2List() As SortedList Implements IHsController.GetLocations2List
        Dim locations As New SortedList
        Dim locations2 As New SortedList
        Dim locs3 As New SortedList
        SetLocationsList(locations, locations2, locs3, "Any", False)
        Return locations2
    End Function


    ''' <summary>
    ''' Returns 0 for an unknown plugin or a failed status query, and otherwise a code from 1 to 4,
    ''' also storing a readable status string on the plugin info.
    ''' </summary>
    Public Function CheckRegistrationStatus(ByVal piname As String) As Integer Implements IHsController.CheckRegistrationStatus
        ' checks whether the specified plugin is either registered, needs registration key, is trial, etc

        Dim o As Classes.clsPlugInfo = DirectCast(gHSPI.TifList(piname & ":"), Classes.clsPlugInfo)
        ' Plugin info is keyed by the plugin name followed by ":".
        If o Is Nothing Then Return 0


        ' An access level of 1 is reported as licensed (3) at once, without querying registration
        ' and without updating the status string.
        If o.AccessLevel = 1 Then
            Return 3
        End If

        Dim rstat As REGISTRATION_MODES = REGISTRATION_MODES.REGISTRATION_MODE_UNLICENSED
        ' The status is preset so that an exception, which returns 0, leaves the plugin shown as
        ' "Unlicensed".
        o.RegistrationStatus = "Unlicensed"
        Try
            rstat = clsRegister.GetRegistrationStatus(o.PluginName, False, False, o.HSOwned, o.ID)

        Catch ex As Exception
            Return 0
        End Try


        ' The mapping is: require license gives 4, single gives 3, trial gives 2, unlicensed gives
        ' 1; any other mode falls through to 1, with the status string left at "Unlicensed".
        Select Case rstat
            Case REGISTRATION_MODES.REGISTRATION_MODE_REQUIRE_LICENSE
                o.RegistrationStatus = "Ready to License"
                Return 4
            Case REGISTRATION_MODES.REGISTRATION_MODE_SINGLE
                o.RegistrationStatus = "Licensed"
                Return 3
            Case REGISTRATION_MODES.REGISTRATION_MODE_TRIAL
                o.RegistrationStatus = "Trial"
                Return 2
            Case REGISTRATION_MODES.REGISTRATION_MODE_UNLICENSED
                o.RegistrationStatus = "Unlicensed"
                Return 1
        End Select

        Return 1
    End Function

    Public Function Modern_GetOsType() As Integer Implements IHsController.GetOsType
        ' Converts the host OS type enum to its integer value for the SDK.
        Return Convert.ToInt32(GetOSType())
    End Function

    Public Function CreateDevice(ByVal deviceData As NewDeviceData) As Integer Implements IHsController.CreateDevice
        ' Creates the root device, then refetches its live entry from the device list by "K" plus
        ' its reference, so the edits below and the save act on the stored object.
        Dim dv As Classes.DeviceClass = NewDeviceEx(CStr(deviceData.Device(EProperty.InterfaceInstance)))
        dv = DirectCast(DeviceListSync("K" & dv.HSRef), Classes.DeviceClass)
        dv.Version = 4
        For Each vPair As KeyValuePair(Of EProperty, Object) In deviceData.Device
            ' Each device property is applied in its own Try, so one bad property is skipped
            ' without stopping the rest; feature properties below have no such guard.
            Try
                Select Case vPair.Key
                    ' Association properties are skipped because the parent's association set is
                    ' assigned only after all features exist.
                    Case EProperty.AssociatedDevices_New, EProperty.AssociatedDevices_VSPair 'these should be handled for new device below
                        Continue For
                    Case Else
                        dv.SetPropertyByType(vPair.Key, vPair.Value)
                End Select
            Catch ex As Exception

            End Try
        Next
        Dim familydevrefs As New HashSet(Of Integer)
        Dim masterfeaturerefs As New HashSet(Of Integer)
        ' The same set instance, holding only the parent's reference, is given to every feature as
        ' its association.
        masterfeaturerefs.Add(dv.HSRef) 'important to add the parent ref first
        Dim cnt As Integer = 1
        For Each featureData As Dictionary(Of EProperty, Object) In deviceData.FeatureData
            Dim featdev As Classes.DeviceClass = NewDeviceEx(CStr(featureData(EProperty.InterfaceInstance)))
            familydevrefs.Add(featdev.HSRef)
            featdev = DirectCast(DeviceListSync("K" & featdev.HSRef), Classes.DeviceClass)
            featdev.Version = 4
            featdev.SetPropertyByType(EProperty.AssociatedDevices_New, masterfeaturerefs)

            ' Numbers features in FeatureData order, so three features get 1, 2 and 3.
            featdev.SetPropertyByType(EProperty.AssociatedDevices_VSPair, cnt)
            cnt += 1
            For Each featprop As KeyValuePair(Of EProperty, Object) In featureData
                Select Case featprop.Key
                    Case EProperty.StatusControls
                        Dim scc As StatusControlCollection = DirectCast(featprop.Value, StatusControlCollection)
                        For Each sc As StatusControl In scc.Values
                            Me.AddStatusControlToFeature(featdev.HSRef, sc)
                        Next
                    Case EProperty.StatusGraphics
                        Dim sgc As StatusGraphicCollection = DirectCast(featprop.Value, StatusGraphicCollection)
                        For Each sg As StatusGraphic In sgc.Values
                            Me.AddStatusGraphicToFeature(featdev.HSRef, sg)
                        Next
                    Case EProperty.Value
                        featdev.SetPropertyByType(featprop.Key, featprop.Value)
                        ' CDbl throws on a non-numeric value, and that exception ends the whole
                        ' call.
                        featdev.NewDevValue = CDbl(featprop.Value)
                    Case Else
                        featdev.SetPropertyByType(featprop.Key, featprop.Value)
                End Select
            Next

            ' Each feature is saved as soon as its properties are applied, before the parent is
            ' saved.
            Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, featdev, featdev.HSRef)

        Next
        'add each feature to this device's family
        dv.SetPropertyByType(EProperty.AssociatedDevices_New, familydevrefs)

        ' The parent is saved once its association set is complete, and change events follow the
        ' saves: first the parent, then each feature.
        Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, dv, dv.HSRef)
        SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Added, "Device Added")
        For Each fdevref As Integer In familydevrefs
            SetConfigChangeEvent(EConfigChangeTarget.Device, 0, fdevref, EConfigChangeAction.Added, "Feature Added")
        Next
        Return dv.HSRef
    End Function

    Public Function CreateFeatureForDevice(ByVal featureData As NewFeatureData) As Integer Implements IHsController.CreateFeatureForDevice
        ' The feature's associations must name exactly one parent device; the set is also applied
        ' to the feature through the property loop below.
        Dim familyfdev As HashSet(Of Integer) = DirectCast(featureData.Feature(EProperty.AssociatedDevices_New), HashSet(Of Integer))
        If (familyfdev.Count <> 1) Then Throw New Exception("Cannot create feature: A feature can only be associated with one device.")

        Dim featdev As Classes.DeviceClass = NewDeviceEx(CStr(featureData.Feature(EProperty.InterfaceInstance)))
        featdev = DirectCast(DeviceListSync("K" & featdev.HSRef), Classes.DeviceClass)
        featdev.Version = 4

        For Each featprop As KeyValuePair(Of EProperty, Object) In featureData.Feature
            If featprop.Key = EProperty.StatusControls Then
                Dim scc As StatusControlCollection = DirectCast(featprop.Value, StatusControlCollection)
                For Each sc As StatusControl In scc.Values
                    Me.AddStatusControlToFeature(featdev.HSRef, sc)
                Next
            ElseIf featprop.Key = EProperty.StatusGraphics Then
                Dim sgc As StatusGraphicCollection = DirectCast(featprop.Value, StatusGraphicCollection)
                For Each sg As StatusGraphic In sgc.Values
                    Me.AddStatusGraphicToFeature(featdev.HSRef, sg)
                Next
            ElseIf featprop.Key = EProperty.Value Then
                featdev.SetPropertyByType(featprop.Key, featprop.Value)
                featdev.NewDevValue = CDbl(featprop.Value)
            Else
                featdev.SetPropertyByType(featprop.Key, featprop.Value)
            End If
        Next

        ' Adding the feature to the parent and then reading the count numbers it last; for
        ' example, a parent with two features gives the new one 3.
        Dim fam As Classes.DeviceClass = DirectCast(DeviceListSync("K" & familyfdev.First()), Classes.DeviceClass)
        fam.HSAssociatedDevice_Add(featdev.HSRef)
        featdev.SetPropertyByType(EProperty.AssociatedDevices_VSPair, fam.HSAssociatedDevices_Count)

        ' Both records are saved because both changed, but only the new feature raises a change
        ' event.
        Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, featdev, featdev.HSRef)
        Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveDevice, fam, fam.HSRef)
        SetConfigChangeEvent(EConfigChangeTarget.Device, 0, featdev.HSRef, EConfigChangeAction.Added, "Feature Added")
        Return featdev.HSRef
    End Function

    Public Function IHsController_GetDeviceByRef(ByVal ref As Integer) As HsDevice Implements IHsController.GetDeviceByRef
        ' Any exception during lookup or conversion returns Nothing to the plugin instead of
        ' propagating.
        Try
            Return Converters.ToModernDevice(DirectCast(DeviceListSync("K" & ref.ToString), Classes.DeviceClass))
        Catch ex As Exception

            Return Nothing
        End Try

    End Function

    Public Function Modern_GetDeviceByAddress(ByVal devAddress As String) As HsDevice Implements IHsController.GetDeviceByAddress
        Try
            ' A missing address and any exception both return Nothing without a log entry.
            Dim hshost_device As Classes.DeviceClass = Global_Utils.GetDeviceByAddress(devAddress)
            If hshost_device Is Nothing Then Return Nothing
            Return Converters.ToModernDevice(hshost_device)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function Modern_GetDeviceByCode(ByVal devCode As String) As HsDevice Implements IHsController.GetDeviceByCode
        Try
            Dim hshost_device As Classes.DeviceClass = Global_Utils.GetDeviceByCode(devCode)
            If hshost_device Is Nothing Then
                ' Unlike the address lookup, a miss here is logged at Info level and an exception
                ' is logged as an error, and both return Nothing.
                WriteMon(ELogType.Info, "Plugin", $"GetDeviceByCode: No device found with code {devCode}")
                Return Nothing
            End If
            Return Converters.ToModernDevice(hshost_device)
        Catch ex As Exception
            WriteMon("Error", $"GetDeviceByCode: Error while getting device with code {devCode} : {ex.Message}")
        End Try
        Return Nothing
    End Function

End Class
End Namespace
