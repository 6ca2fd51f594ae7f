' Bridges the host controller interface onto the application's legacy device, energy, event and
' plugin structures. Status control and graphic writers look up a device by reference in the
' shared device list, change its value/status or value/graphic pair collection, then persist the
' whole device with a save-device database call. Readers turn stored pairs into SDK status
' graphics. Energy, event and trigger/action members convert arguments and results between modern
' SDK types and legacy types with the converter utilities, then pass the work to legacy overloads,
' global helpers or the plugin interface object.
Option Explicit On

Imports System
Imports System.Runtime.InteropServices

Imports Scheduler.Classes
Imports System.Text.RegularExpressions
Imports System.Net.Sockets
Imports System.Web
Imports System.Data.SQLite

Imports HomeSeerAPI
Imports Scheduler
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports Scheduler.SchedulerTrigger
Imports System.Data.Common
Imports ZenmeTo
Imports SyvoNia

Namespace Scheduler
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService

#Region "New Status Control Handlers"
    ''' <summary>
    ''' Adds one status control to a feature by converting it to a legacy value/status pair and
    ''' saving the device, so the change is persisted at once.
    ''' </summary>
    Public Sub AddStatusControlToFeature(devRef As Integer, statusControl As HomeSeer.PluginSdk.Devices.Controls.StatusControl) Implements HomeSeer.PluginSdk.IHsController.AddStatusControlToFeature
        ' Refs below 1 are ignored without error, so 0 and negative refs do nothing.
        If devRef < 1 Then Return
        Dim devClass As DeviceClass = Nothing
        Try
            ' The device list is keyed by "K" plus the ref, so ref 42 is looked up as "K42"; a
            ' failed lookup is treated the same as a missing device.
            devClass = Global_Lists.DeviceListSync("K" & devRef.ToString)
        Catch ex As Exception
            devClass = Nothing
        End Try
        If devClass Is Nothing Then Return

        ' Only child devices (features) accept controls; a parent or standalone device raises an
        ' exception for the caller instead of returning quietly.
        If devClass.HSRelationship <> HomeSeerAPI.Enums.eRelationship.Child Then Throw New Exception("You can only add controls to features")

        'Add control
        devClass.VSPairs.SetValue(ZenmeTo.Devices.Util.Controls.ToLegacyVsPair(statusControl))
        ' The device is saved after the pair is set, so a device that is not found never triggers
        ' a database write.
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, devClass, devClass.HSRef)
    End Sub

    ''' <summary>
    ''' Returns the result of clearing the pair at the given value. False also comes back for refs
    ''' below 1 or for a device that is not found.
    ''' </summary>
    Public Function DeleteStatusControlByValue(devRef As Integer, value As Double) As Boolean Implements HomeSeer.PluginSdk.IHsController.DeleteStatusControlByValue
        If devRef < 1 Then Return False
        Dim devClass As DeviceClass = Nothing
        Try
            devClass = Global_Lists.DeviceListSync("K" & devRef.ToString)
        Catch ex As Exception
            devClass = Nothing
        End Try
        If devClass Is Nothing Then Return False

        'Remove control
        DeleteStatusControlByValue = devClass.VSPairs.ClearValue(value)
        ' The device is saved even when no pair matched the value.
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, devClass, devClass.HSRef)
    End Function

    ''' <summary>
    ''' Removes every value/status pair from the device and saves it. Unlike the add path, there is
    ''' no check that the device is a feature.
    ''' </summary>
    Public Sub ClearStatusControlsByRef(devRef As Integer) Implements HomeSeer.PluginSdk.IHsController.ClearStatusControlsByRef
        If devRef < 1 Then Return
        Dim devClass As DeviceClass = Nothing
        Try
            devClass = Global_Lists.DeviceListSync("K" & devRef.ToString)
        Catch ex As Exception
            devClass = Nothing
        End Try
        If devClass Is Nothing Then Return

        devClass.VSPairs.ClearAll()
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, devClass, devClass.HSRef)
    End Sub

    ''' <summary>
    ''' Finds the graphic pair matching one value and converts it to an SDK status graphic. A
    ''' missing device, missing pair collection or any exception yields Nothing.
    ''' </summary>
    Public Function GetStatusGraphicForValue(devRef As Integer, value As Double) As HomeSeer.PluginSdk.Devices.StatusGraphic Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicForValue
        Try
            Dim devClass As DeviceClass = Global_Lists.DeviceListSync("K" & devRef.ToString)

            ' The loop body always returns on its first pass, so it runs once.
            While True
                If devClass Is Nothing Then Return Nothing
                Dim pairs As clsVGPairs = devClass.VGPairs
                If pairs Is Nothing Then Return Nothing
                Return ZenmeTo.Devices.Util.Graphics.ToStatusGraphic(pairs.GetPairByValue(value))
            End While
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the device's full status graphic collection, then filters it to the range from min to
    ''' max. Any exception raised by the lookup or the filter returns Nothing.
    ''' </summary>
    Public Function GetStatusGraphicsForRange(devRef As Integer, min As Double, max As Double) As List(Of HomeSeer.PluginSdk.Devices.StatusGraphic) Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicsForRange
        Try
            Dim devClass As DeviceClass = Global_Lists.DeviceListSync("K" & devRef.ToString)

            Dim allGraphics As New HomeSeer.PluginSdk.Devices.StatusGraphicCollection
            allGraphics.AddRange(If(devClass IsNot Nothing, Util.Devices.Graphics.GetStatusGraphicCollection(devClass), Nothing))

            Return allGraphics.GetGraphicsForRange(min, max)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts the graphics returned by GetStatusGraphicsByRef. When that list is Nothing, the
    ''' Nothing count either converts to 0 or fails into the catch, and either way 0 is returned.
    ''' </summary>
    Public Function GetStatusGraphicCountByRef(devRef As Integer) As Integer Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicCountByRef
        Try
            Return GetStatusGraphicsByRef(devRef)?.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Converts all of the device's stored graphics into SDK objects on every call. Nothing means
    ''' the device was not found or the lookup failed.
    ''' </summary>
    Public Function GetStatusGraphicsByRef(devRef As Integer) As List(Of HomeSeer.PluginSdk.Devices.StatusGraphic) Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicsByRef
        Try
            Dim devClass As DeviceClass = Global_Lists.DeviceListSync("K" & devRef.ToString)
            Return If(devClass IsNot Nothing, Util.Devices.Graphics.GetStatusGraphicCollection(devClass), Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors AddStatusControlToFeature, but adds to the graphic pairs and also sets the device's
    ''' Version to 4 before saving.
    ''' </summary>
    Public Sub AddStatusGraphicToFeature(devRef As Integer, statusGraphic As HomeSeer.PluginSdk.Devices.StatusGraphic) Implements HomeSeer.PluginSdk.IHsController.AddStatusGraphicToFeature
        If devRef < 1 Then Return
        Dim devClass As DeviceClass = Nothing
        Try
            devClass = Global_Lists.DeviceListSync("K" & devRef.ToString)
        Catch ex As Exception
            devClass = Nothing
        End Try
        If devClass Is Nothing Then Return

        If devClass.HSRelationship <> HomeSeerAPI.Enums.eRelationship.Child Then Throw New Exception("You can only add controls to features")

        ' This is set before the pair is added, so the saved record carries both changes together.
        devClass.Version = 4

        'Add control
        devClass.VGPairs.SetValue(ZenmeTo.Devices.Util.Graphics.ToLegacyVgPair(statusGraphic))
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, devClass, devClass.HSRef)
    End Sub

    ''' <summary>
    ''' As with the control delete, the return value comes from clearing the graphic pair, and the
    ''' device is saved whether or not anything was removed.
    ''' </summary>
    Public Function DeleteStatusGraphicByValue(devRef As Integer, value As Double) As Boolean Implements HomeSeer.PluginSdk.IHsController.DeleteStatusGraphicByValue
        If devRef < 1 Then Return False
        Dim devClass As DeviceClass = Nothing
        Try
            devClass = Global_Lists.DeviceListSync("K" & devRef.ToString)
        Catch ex As Exception
            devClass = Nothing
        End Try
        If devClass Is Nothing Then Return False

        'Remove control
        DeleteStatusGraphicByValue = devClass.VGPairs.ClearValue(value)
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, devClass, devClass.HSRef)
    End Function

    ''' <summary>
    ''' Clears every value/graphic pair and saves, with the same ref and lookup guards as the other
    ''' writers and no feature check.
    ''' </summary>
    Public Sub ClearStatusGraphicsByRef(devRef As Integer) Implements HomeSeer.PluginSdk.IHsController.ClearStatusGraphicsByRef
        If devRef < 1 Then Return
        Dim devClass As DeviceClass = Nothing
        Try
            devClass = Global_Lists.DeviceListSync("K" & devRef.ToString)
        Catch ex As Exception
            devClass = Nothing
        End Try
        If devClass Is Nothing Then Return

        devClass.VGPairs.ClearAll()
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, devClass, devClass.HSRef)
    End Sub
#End Region

#Region "Plugin Energy Functions"

    ''' <summary>
    ''' Converts the SDK energy record to the legacy type and calls the legacy overload of the same
    ''' name, whose result is returned unchanged.
    ''' </summary>
    Public Function Energy_AddData(ByVal dvRef As Integer, ByVal Data As HomeSeer.PluginSdk.Energy.EnergyData) As Boolean Implements HomeSeer.PluginSdk.IHsController.Energy_AddData
        Return Energy_AddData(dvRef, ZenmeTo.PluginLegacyTypeUtil.ToLegacyType(Data))
    End Function

    ''' <summary>
    ''' Converts each record in order into a legacy list, then passes it on as an array. An empty
    ''' input gives an empty array to the legacy overload.
    ''' </summary>
    Public Function Energy_AddDataArray(ByVal dvRef As Integer, ByVal colData() As HomeSeer.PluginSdk.Energy.EnergyData) As Boolean Implements HomeSeer.PluginSdk.IHsController.Energy_AddDataArray
        Dim data As New List(Of EnergyAPIModule.EnergyData)
        For Each d In colData
            data.Add(ZenmeTo.PluginLegacyTypeUtil.ToLegacyType(d))
        Next
        Return Energy_AddDataArray(dvRef, data.ToArray)
    End Function

    ''' <summary>
    ''' Maps the SDK energy device enum to its legacy counterpart before delegating.
    ''' </summary>
    Public Function Energy_SetEnergyDevice(ByVal dvRef As Integer, ByVal DeviceType As HomeSeer.PluginSdk.Constants.enumEnergyDevice) As Boolean Implements HomeSeer.PluginSdk.IHsController.Energy_SetEnergyDevice
        Return Energy_SetEnergyDevice(dvRef, ZenmeTo.PluginLegacyTypeUtil.ToLegacyType(DeviceType))
    End Function

#End Region

#Region "Plugin Energy Functions part 2"

    ''' <summary>
    ''' Fetches legacy archive records for one device and date range, then converts each one,
    ''' keeping the original order, into a new SDK list.
    ''' </summary>
    Public Function IHsController_Energy_GetArchiveData(dvRef As Integer, dteStart As Date, dteEnd As Date) As List(Of HomeSeer.PluginSdk.Energy.EnergyData) Implements HomeSeer.PluginSdk.IHsController.Energy_GetArchiveData
        Dim old_list As List(Of EnergyAPIModule.EnergyData) = Energy_GetArchiveData(dvRef, dteStart, dteEnd)

        Dim new_list As New List(Of HomeSeer.PluginSdk.Energy.EnergyData)
        For Each ed In old_list
            new_list.Add(ZenmeTo.PluginLegacyTypeUtil.ToModernType(ed))
        Next
        Return new_list
    End Function

    ''' <summary>
    ''' Same as the single-device version, but passes the refs string through unchanged to the
    ''' legacy multi-device overload.
    ''' </summary>
    Public Function IHsController_Energy_GetArchiveDatas(dvRefs As String, dteStart As Date, dteEnd As Date) As List(Of HomeSeer.PluginSdk.Energy.EnergyData) Implements HomeSeer.PluginSdk.IHsController.Energy_GetArchiveDatas
        Dim old_list As List(Of EnergyAPIModule.EnergyData) = Energy_GetArchiveDatas(dvRefs, dteStart, dteEnd)

        Dim new_list As New List(Of HomeSeer.PluginSdk.Energy.EnergyData)
        For Each ed In old_list
            new_list.Add(ZenmeTo.PluginLegacyTypeUtil.ToModernType(ed))
        Next
        Return new_list
    End Function

    ''' <summary>
    ''' Looks up a calculation by name through the legacy call and converts the result to the SDK
    ''' type.
    ''' </summary>
    Public Function IHsController_Energy_GetCalcByName(dvRef As Integer, Name As String) As HomeSeer.PluginSdk.Energy.EnergyCalcData Implements HomeSeer.PluginSdk.IHsController.Energy_GetCalcByName
        Return ZenmeTo.PluginLegacyTypeUtil.ToModernType(Energy_GetCalcByName(dvRef, Name))
    End Function

    Public Function IHsController_Energy_GetCalcByIndex(dvRef As Integer, Index As Integer) As HomeSeer.PluginSdk.Energy.EnergyCalcData Implements HomeSeer.PluginSdk.IHsController.Energy_GetCalcByIndex
        Return ZenmeTo.PluginLegacyTypeUtil.ToModernType(Energy_GetCalcByIndex(dvRef, Index))
    End Function

    ''' <summary>
    ''' Loads legacy graph data by ID and converts it to the SDK type.
    ''' </summary>
    Public Function IHsController_Energy_GetGraphData(ID As Integer) As HomeSeer.PluginSdk.Energy.EnergyGraphData Implements HomeSeer.PluginSdk.IHsController.Energy_GetGraphData
        Return ZenmeTo.PluginLegacyTypeUtil.ToModernType(Energy_GetGraphData(ID))
    End Function

    ''' <summary>
    ''' Converts SDK graph data to the legacy type and returns the integer the legacy save produces.
    ''' </summary>
    Public Function Energy_SaveGraphData(Data As HomeSeer.PluginSdk.Energy.EnergyGraphData) As Integer Implements HomeSeer.PluginSdk.IHsController.Energy_SaveGraphData
        Return Energy_SaveGraphData(ZenmeTo.PluginLegacyTypeUtil.ToLegacyType(Data))
    End Function

    ''' <summary>
    ''' Fetches live (non-archive) legacy energy records for the range and converts them one by one,
    ''' keeping their order.
    ''' </summary>
    Public Function IHsController_Energy_GetData(dvRef As Integer, dteStart As Date, dteEnd As Date) As List(Of HomeSeer.PluginSdk.Energy.EnergyData) Implements HomeSeer.PluginSdk.IHsController.Energy_GetData
        Dim old_list As List(Of EnergyAPIModule.EnergyData) = Energy_GetData(dvRef, dteStart, dteEnd)

        Dim new_list As New List(Of HomeSeer.PluginSdk.Energy.EnergyData)
        For Each ed In old_list
            new_list.Add(ZenmeTo.PluginLegacyTypeUtil.ToModernType(ed))
        Next
        Return new_list
    End Function

#End Region

#Region "New Event Apis"
    ''' <summary>
    ''' Creates an event through NewEventEx with an empty third argument and returns the integer
    ''' that call gives back.
    ''' </summary>
    Public Function CreateEventWithNameInGroup(name As String, ByVal group As String) As Integer Implements HomeSeer.PluginSdk.IHsController.CreateEventWithNameInGroup
        Return NewEventEx(name, group, "")
    End Function

    ''' <summary>
    ''' The event group and event queries delegate directly to global helpers that already return
    ''' SDK types, so no conversion happens here.
    ''' </summary>
    Public Function GetEventGroupById(GroupRef As Integer) As HomeSeer.PluginSdk.Events.EventGroupData Implements HomeSeer.PluginSdk.IHsController.GetEventGroupById
        Return SyvoNia.Global_Utils.Event_Group_Info_Real(GroupRef)
    End Function

    Public Function GetAllEventGroups() As List(Of HomeSeer.PluginSdk.Events.EventGroupData) Implements HomeSeer.PluginSdk.IHsController.GetAllEventGroups
        Return SyvoNia.Global_Utils.Event_Group_Info_All_Real()
    End Function

    Public Function GetEventByRef(eventRef As Integer) As HomeSeer.PluginSdk.Events.EventData Implements HomeSeer.PluginSdk.IHsController.GetEventByRef
        Return SyvoNia.Global_Utils.Event_Info_Real(eventRef)
    End Function

    Public Function GetAllEvents() As List(Of HomeSeer.PluginSdk.Events.EventData) Implements HomeSeer.PluginSdk.IHsController.GetAllEvents
        Return SyvoNia.Global_Utils.Event_Info_All_Real()
    End Function

    Public Function GetEventsByGroup(GroupId As Integer) As List(Of HomeSeer.PluginSdk.Events.EventData) Implements HomeSeer.PluginSdk.IHsController.GetEventsByGroup
        Return SyvoNia.Global_Utils.Event_Info_Group_Real(GroupId)
    End Function

    ''' <summary>
    ''' Converts the SDK control event to the legacy control form and calls the legacy overload,
    ''' returning its string result.
    ''' </summary>
    Public Function AddDeviceActionToEvent(evRef As Integer, CC As HomeSeer.PluginSdk.Devices.Controls.ControlEvent) As String Implements HomeSeer.PluginSdk.IHsController.AddDeviceActionToEvent
        Return AddDeviceActionToEvent(evRef, ZenmeTo.Devices.Util.Controls.ToCapiControl(CC))
    End Function
#End Region

#Region "New Trigger and Action API Extensions"

    ''' <summary>
    ''' Asks the plugin interface object for the actions of the given plugin ID and converts each
    ''' one to the SDK trigger/action info.
    ''' </summary>
    Public Function GetActionsByInterface(pluginId As String) As List(Of HomeSeer.PluginSdk.Events.TrigActInfo) Implements HomeSeer.PluginSdk.IHsController.GetActionsByInterface
        Dim list As New List(Of HomeSeer.PluginSdk.Events.TrigActInfo)
        For Each ti In gHSPI.GetActions(pluginId)
            list.Add(ZenmeTo.PluginLegacyTypeUtil.ToModernType(ti))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Converts the SDK action info to the legacy type and returns the plugin interface's string
    ''' result unchanged.
    ''' </summary>
    Public Function UpdatePlugAction(plugName As String, evRef As Integer, actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As String Implements HomeSeer.PluginSdk.IHsController.UpdatePlugAction
        Return gHSPI.UpdatePlugAction(plugName, evRef, ZenmeTo.PluginLegacyTypeUtil.ToLegacyType(actInfo))
    End Function

    ''' <summary>
    ''' Same conversion path as UpdatePlugAction, but routed to the trigger update.
    ''' </summary>
    Public Function UpdatePlugTrigger(PlugName As String, evRef As Integer, actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As String Implements HomeSeer.PluginSdk.IHsController.UpdatePlugTrigger
        Return gHSPI.UpdatePlugTrigger(PlugName, evRef, ZenmeTo.PluginLegacyTypeUtil.ToLegacyType(actInfo))
    End Function

#End Region

End Class
End Namespace
