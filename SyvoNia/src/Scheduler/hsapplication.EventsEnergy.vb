' Exposes event and energy operations to plugins through the legacy IHSApplication interface, and
' for some members the SDK IHsController interface as well. The event trigger setters first find
' the event by reference. They then strip leading triggers of the same or time type from group 0
' and add one new trigger there. The event info functions fetch SDK-side data from Global_Utils
' and convert each item to its legacy structure. Device and energy helpers share the same lookup
' key, "K" followed by the reference (device 42 becomes "K42"), against DeviceListSync and the
' shared EnergyList. Most energy calls do nothing when gEnableEnergy is off, and Energy_AddData
' registers unknown devices through Energy_SetEnergyDevice before storing data.
Option Strict Off
Option Explicit On

Imports System.CodeDom
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.ScsServices.Client
Imports System.Web
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Net.HttpListenerResponse
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Events
Imports HomeSeer.PluginSdk
Imports System.Net.Http
Imports System.Reflection
Imports Scheduler.SharedFunctions
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeerAPI
Imports PelvaLia.hs
Imports PelvaLia.Database
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui
Imports HomeSeer.Logging
Imports HomeSeer.Media
Imports HSCF.Serialization
Imports HomeSeerAPI.Speak.Objects
Imports HomeSeerAPI.Speak
Imports SyvoNia
Imports ZenmeTo
'Imports Newtonsoft = HomeSeer.PluginSdk.Utils.Json
Imports PelvaLia.HomeSeerAPI
Imports PelvaLia.hs.Classes
Imports System.Security.Cryptography
Imports Scheduler.Classes

Namespace Scheduler

Partial Public Class hsapplication
    Inherits ScsService
    Implements HomeSeer.PluginSdk.IHsController
    Implements IHSApplication

#Region "Unexposed functions for internal use"

#End Region

#Region "Remaining visible functions in HSCOM"

    ''' <summary>
    ''' Returns False if the event is not found or any step throws, and True only after the new
    ''' recurring trigger has been added to group 0.
    ''' </summary>
    Public Function EventSetRecurringTrigger(ByVal evRef As Integer, ByVal Frequency As System.TimeSpan, ByVal Once_Per_Hour As Boolean, ByVal Reference_To_Hour As Boolean) As Boolean Implements IHSApplication.EventSetRecurringTrigger, HomeSeer.PluginSdk.IHsController.EventSetRecurringTrigger

        Dim uEvent As EventClass = Nothing
        Dim uTrig As EvTrig_RECURRING = Nothing
        Dim otrig As EvTrig_BASE = Nothing

        Try
            ' An exception from the lookup is treated the same as a missing event.
            uEvent = EventManager.GetEvent(evRef)
        Catch ex As Exception
            uEvent = Nothing
        End Try

        If uEvent Is Nothing Then Return False

        Try
            ' Each pass re-reads the trigger at (0,0) after a removal. The loop ends when that
            ' slot is empty or holds a trigger that is neither recurring nor time, and that
            ' trigger is left in place.
            Do
                otrig = uEvent.Triggers.GetOne(0, 0)
                If otrig Is Nothing Then Exit Do

                If otrig.TriggerType = TRIGGER_TYPE.TYPE_RECURRING Then
                    uEvent.Triggers.RemoveAt(0, 0)
                ElseIf otrig.TriggerType = TRIGGER_TYPE.TYPE_TIME Then
                    uEvent.Triggers.RemoveAt(0, 0)
                Else
                    Exit Do
                End If

            Loop
        Catch ex As Exception
            ' If removal throws partway through, the triggers already removed stay removed and the
            ' call returns False.
            Return False
        End Try

        Try

            uTrig = New EvTrig_RECURRING
            uTrig.Once_Per_Hour = Once_Per_Hour
            uTrig.Reference_Hour = Reference_To_Hour
            ' Maps the flags to a subtype: False/False gives 1, False/True gives 2, True/True
            ' gives 3. True/False matches no branch, so TriggerSubType keeps whatever value a new
            ' EvTrig_RECURRING starts with.
            If Once_Per_Hour = False And Reference_To_Hour = False Then
                uTrig.TriggerSubType = 1 ' Once per day/Time
            ElseIf Once_Per_Hour = False And Reference_To_Hour = True Then
                uTrig.TriggerSubType = 2 ' Every Frequency, referenced to a Time
            ElseIf Once_Per_Hour = True And Reference_To_Hour = True Then
                uTrig.TriggerSubType = 3 ' At ___ every Frequency
            End If
            uTrig.RecurringInterval = Frequency
            ' The trigger takes its evRef from the found event, so it matches the event object it
            ' is added to.
            uTrig.evRef = uEvent.evRef
            uTrig.TriggerGroupID = 0
            uEvent.Triggers.Add(uTrig, 0)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ' This sub adds a voice recognition trigger, if successful, else returns false
    Public Function EventSetVRTrigger(ByVal evRef As Integer, ByVal VR As String, ByVal VRFor As Enums.enumVCMDType) As Boolean Implements IHSApplication.EventSetVRTrigger

        ' Follows the same lookup, strip and add sequence as EventSetRecurringTrigger, but for
        ' voice recognition triggers.
        Dim uEvent As EventClass = Nothing
        Dim uTrig As EvTrig_VOICE_REC = Nothing
        Dim otrig As EvTrig_BASE = Nothing

        Try
            uEvent = EventManager.GetEvent(evRef)
        Catch ex As Exception
            uEvent = Nothing
        End Try

        If uEvent Is Nothing Then Return False

        Try

            ' Removes leading voice recognition and time triggers from position (0,0) until
            ' another trigger type or an empty slot is reached.
            Do
                otrig = uEvent.Triggers.GetOne(0, 0)
                If otrig Is Nothing Then Exit Do

                If otrig.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC Then
                    uEvent.Triggers.RemoveAt(0, 0)
                ElseIf otrig.TriggerType = TRIGGER_TYPE.TYPE_TIME Then
                    uEvent.Triggers.RemoveAt(0, 0)
                Else
                    Exit Do
                End If
            Loop

        Catch ex As Exception
            Return False
        End Try

        Try
            uTrig = New EvTrig_VOICE_REC
            uTrig.evRef = uEvent.evRef
            uTrig.TriggerGroupID = 0
            ' Subtype is always 1 here, and the VRFor argument is stored as the command type.
            uTrig.TriggerSubType = 1
            uTrig.VoiceCommand = VR
            uTrig.VoiceCommandType = VRFor

            uEvent.Triggers.Add(uTrig, 0)
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' With On Error Resume Next, a failure in DefaultAndAddEvent does not stop the function, and
    ''' whatever evRef the new object holds at that point is returned.
    ''' </summary>
    Public Function NewEventEx(ByVal Name As String, ByVal Group As String, ByVal sType As String) As Integer Implements IHSApplication.NewEventEx

        Dim nEvent As EventClass = Nothing

        On Error Resume Next

        nEvent = New EventClass

        SyvoNia.Global_Utils.DefaultAndAddEvent(nEvent, Name, Group, sType, True)

        Return nEvent.evRef ' return the reference ID

    End Function

    ''' <summary>
    ''' Same body as NewEventEx, so both return the reference assigned while the event is defaulted
    ''' and added.
    ''' </summary>
    Public Function NewEventGetRef(ByVal Name As String, ByVal Group As String, ByVal sType As String) As Integer Implements IHSApplication.NewEventGetRef

        Dim nEvent As EventClass = Nothing

        On Error Resume Next

        nEvent = New EventClass

        SyvoNia.Global_Utils.DefaultAndAddEvent(nEvent, Name, Group, sType, True)

        Return nEvent.evRef

    End Function


    Function Event_Group_Info(ByVal GroupRef As Integer) As strEventGroupData Implements IHSApplication.Event_Group_Info
        ' Fetches the SDK group data for the reference and converts it to the legacy
        ' strEventGroupData structure.
        Return PluginLegacyTypeUtil.ToLegacyType(SyvoNia.Global_Utils.Event_Group_Info_Real(GroupRef))
    End Function

    Function Event_Group_Info_All() As strEventGroupData() Implements IHSApplication.Event_Group_Info_All
        ' Each SDK entry is converted in enumeration order, and the result is returned as an
        ' array, empty if no groups come back.
        Dim events_legacy = New List(Of strEventGroupData)
        Dim events_sdk = SyvoNia.Global_Utils.Event_Group_Info_All_Real()
        For Each e In events_sdk
            events_legacy.Add(PluginLegacyTypeUtil.ToLegacyType(e))
        Next
        Return events_legacy.ToArray()
    End Function

    Function Event_Info(ByVal evRef As Integer) As strEventData Implements IHSApplication.Event_Info
        Return PluginLegacyTypeUtil.ToLegacyType(SyvoNia.Global_Utils.Event_Info_Real(evRef))
    End Function

    Function Event_Info_All() As strEventData() Implements IHSApplication.Event_Info_All
        ' Same conversion pattern as Event_Info_All_Real, applied to every event.
        Dim events_legacy = New List(Of strEventData)
        Dim events_sdk = SyvoNia.Global_Utils.Event_Info_All_Real()
        For Each e In events_sdk
            events_legacy.Add(PluginLegacyTypeUtil.ToLegacyType(e))
        Next
        Return events_legacy.ToArray()
    End Function

    Function Event_Info_Group(ByVal GroupID As Integer) As strEventData() Implements IHSApplication.Event_Info_Group
        ' Converts only the events Global_Utils returns for the given group.
        Dim events_legacy = New List(Of strEventData)
        Dim events_sdk = SyvoNia.Global_Utils.Event_Info_Group_Real(GroupID)
        For Each e In events_sdk
            events_legacy.Add(PluginLegacyTypeUtil.ToLegacyType(e))
        Next
        Return events_legacy.ToArray()
    End Function


    ' Returns the Trigger Time of an Event
    Public Function GetEventTriggerTime(ByVal evref As Integer) As Date Implements IHSApplication.GetEventTriggerTime, HomeSeer.PluginSdk.IHsController.GetEventTriggerTime

        Try

            Dim uEvent As EventClass = EventManager.GetEvent(evref)

            If uEvent Is Nothing Then
                Return Nothing
            Else
                ' The first trigger at (0,0) is assigned to an EvTrig_TIME variable. If it is
                ' another trigger type, the conversion throws and the empty catch leads to
                ' returning Nothing.
                Dim uTrig As EvTrig_TIME = uEvent.Triggers.GetOne(0, 0)

                If uTrig IsNot Nothing Then
                    ' With Option Strict Off, the time string is converted back to Date on return.
                    Return uTrig.ev_time.ToString
                End If
            End If
        Catch ex As Exception

        End Try

        ' Nothing for a Date return yields the default Date value, not a null reference.
        Return Nothing

    End Function

    ' Returns the Voice Command of a voice command trigger or a voice command action
    Public Function GetEventVoiceCommand(ByVal evref As Integer) As String Implements IHSApplication.GetEventVoiceCommand, HomeSeer.PluginSdk.IHsController.GetEventVoiceCommand

        Try
            Dim uEvent As EventClass = Nothing
            Try
                uEvent = EventManager.GetEvent(evref)
            Catch ex As Exception
                uEvent = Nothing
            End Try


            If uEvent Is Nothing Then
                Return ""
            End If

            ' Reads the command from the event's VoiceCommand property rather than scanning its
            ' triggers or actions.
            Return uEvent.VoiceCommand

        Catch ex As Exception

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' References below 1, devices that are not found, and lookup exceptions all return False.
    ''' Otherwise the result is the device's NO_LOG misc flag.
    ''' </summary>
    Function DeviceNoLog(dvRef As Integer) As Boolean Implements IHSApplication.DeviceNoLog
        If dvRef < 1 Then Return False
        Dim cDevice As DeviceClass = Nothing
        Try
            cDevice = DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            cDevice = Nothing
        End Try
        If cDevice Is Nothing Then Return False
        Return cDevice.dvMISC_Check(Enums.dvMISC.NO_LOG)
    End Function

    ' can be used to mark a device as having an invalid value
    Public Property DeviceInvalidValue(ByVal dvRef As Integer) As Boolean Implements IHSApplication.DeviceInvalidValue
        Get
            ' Unlike DeviceNoLog, the getter reports True (invalid) for references below 1 and for
            ' devices that are not found.
            If dvRef < 1 Then Return True
            Dim cDevice As DeviceClass = Nothing
            Try
                cDevice = DeviceListSync.Item("K" & dvRef.ToString)
            Catch ex As Exception
                cDevice = Nothing
            End Try

            ' if the device is not found then it must be invalid
            If cDevice Is Nothing Then Return True

            Return cDevice.InvalidValue
        End Get
        Set(ByVal value As Boolean)
            ' The setter silently ignores references below 1 and unknown devices.
            If dvRef < 1 Then Exit Property
            Dim cDevice As DeviceClass = Nothing
            Try
                cDevice = DeviceListSync.Item("K" & dvRef.ToString)
            Catch ex As Exception
                cDevice = Nothing
            End Try
            If cDevice Is Nothing Then Exit Property


            ' Becomes True only when the requested value differs from the current one, and this
            ' change flag is passed on to SetDevInvalid.
            Dim was_invalid As Boolean = False

            Try
                If cDevice.InvalidValue <> value Then was_invalid = True
            Catch ex As Exception

            End Try

            SyvoNia.Global_Utils.SetDevInvalid(cDevice, value, was_invalid)

        End Set
    End Property

#End Region

#Region "Functions for the EnergyAPI"

    Function Energy_SetEnergyDevice(ByVal dvRef As Integer, ByVal DeviceType As EnergyAPIModule.enumEnergyDevice) As Boolean Implements IHSApplication.Energy_SetEnergyDevice
        ' Calls Enum.IsDefined through the instance, so numeric values outside enumEnergyDevice
        ' are rejected with False.
        If Not DeviceType.IsDefined(GetType(EnergyAPIModule.enumEnergyDevice), DeviceType) Then Return False

        Dim uDevice As SyvoNia.EnergyMod.Energy = Nothing
        Try
            ' An existing EnergyList entry skips creation, and only its EnergyType is changed in
            ' the else branch below.
            uDevice = SyvoNia.Global_Lists.EnergyList.Item("K" & dvRef.ToString)
        Catch ex As Exception
            uDevice = Nothing
        End Try
        If uDevice Is Nothing Then
            Dim cDevice As DeviceClass = Nothing

            Try
                ' A new energy record is created only if the reference exists in DeviceListSync,
                ' otherwise the call returns False.
                cDevice = DeviceListSync.Item("K" & dvRef.ToString)
            Catch ex As Exception
                cDevice = Nothing
            End Try
            If cDevice IsNot Nothing Then
                ' The new record copies the device's name and both location fields and is stamped
                ' with the current time.
                uDevice = New SyvoNia.EnergyMod.Energy
                uDevice.dvRef = dvRef
                uDevice.DateAdded = Now
                uDevice.EnergyType = DeviceType

                uDevice.Name = cDevice.HSName
                uDevice.Location = cDevice.HSLocation
                uDevice.Location2 = cDevice.HSLocation2

                Try
                    ' The entry goes into EnergyList before it is stored through HSDBEnergy. If
                    ' the store throws, the list entry remains but the call returns False.
                    SyvoNia.Global_Lists.EnergyList.Add("K" & dvRef.ToString, uDevice)

                    SyvoNia.Global_Vars2.HSDBEnergy.AddUpdateEnergy(uDevice)

                Catch ex As Exception
                    Return False
                End Try

                Return True
            Else
                Return False
            End If
        Else
            ' This branch only changes the type in memory and does not call AddUpdateEnergy.
            uDevice.EnergyType = DeviceType
            Return True
        End If

    End Function

    Function Energy_AddData(ByVal dvRef As Integer, ByVal Data As EnergyAPIModule.EnergyData) As Boolean Implements IHSApplication.Energy_AddData

        ' When energy handling is disabled, the data is dropped but True is returned, so callers
        ' see success.
        If SyvoNia.Global_Vars.gEnableEnergy = False Then
            Return True
        End If

        ' A Nothing data item is rejected before any lookup or auto-registration.
        If Data Is Nothing Then Return False
        Dim uDevice As SyvoNia.EnergyMod.Energy = Nothing
        Try

            If SyvoNia.Global_Lists.EnergyList.ContainsKey("K" & dvRef.ToString) Then
                uDevice = SyvoNia.Global_Lists.EnergyList.Item("K" & dvRef.ToString)
            Else
                ' An unregistered device is registered on the fly as Energy_Device. Its result is
                ' ignored, so if registration failed, the lookup after it yields no entry and the
                ' call returns False.
                Dim e As EnergyAPIModule.enumEnergyDevice = EnergyAPIModule.enumEnergyDevice.Energy_Device
                Energy_SetEnergyDevice(dvRef, e)
                uDevice = SyvoNia.Global_Lists.EnergyList.Item("K" & dvRef.ToString)
            End If
        Catch ex As Exception
            uDevice = Nothing
        End Try

        If uDevice Is Nothing Then
            Return False
        Else
            ' The result of storing the item comes from the energy object's AddData.
            Return uDevice.AddData(Data)
        End If

    End Function

    Function Energy_AddDataArray(ByVal dvRef As Integer, ByVal colData() As EnergyAPIModule.EnergyData) As Boolean Implements IHSApplication.Energy_AddDataArray

        If SyvoNia.Global_Vars.gEnableEnergy = False Then
            Return True
        End If

        If colData Is Nothing Then Return False
        Dim uDevice As SyvoNia.EnergyMod.Energy = Nothing
        Try
            ' Unlike Energy_AddData, an unregistered device is not registered here, and the call
            ' returns False.
            uDevice = SyvoNia.Global_Lists.EnergyList.Item("K" & dvRef.ToString)
        Catch ex As Exception
            uDevice = Nothing
        End Try
        If uDevice Is Nothing Then
            Return False
        Else
            Return uDevice.AddDataArray(colData)
        End If

    End Function

    Function Energy_RemoveData(ByVal dvRef As Integer, ByVal dteStart As Date) As Integer Implements IHSApplication.Energy_RemoveData, HomeSeer.PluginSdk.IHsController.Energy_RemoveData

        ' Returns 0 when energy is disabled or the device has no entry. Otherwise it returns the
        ' count from RemoveData for data starting at dteStart.
        If SyvoNia.Global_Vars.gEnableEnergy = False Then
            Return 0
        End If

        Dim uDevice As SyvoNia.EnergyMod.Energy = Nothing
        Try
            uDevice = SyvoNia.Global_Lists.EnergyList.Item("K" & dvRef.ToString)
        Catch ex As Exception
            uDevice = Nothing
        End Try
        If uDevice Is Nothing Then
            Return 0
        Else
            Return uDevice.RemoveData(dteStart)
        End If

    End Function

    Function Energy_GetData(ByVal dvRef As Integer, ByVal dteStart As Date, ByVal dteEnd As Date) As List(Of EnergyAPIModule.EnergyData) Implements IHSApplication.Energy_GetData

        ' Returns Nothing, not an empty list, when energy is disabled or the device has no
        ' EnergyList entry.
        If SyvoNia.Global_Vars.gEnableEnergy = False Then
            Return Nothing
        End If

        Dim uDevice As SyvoNia.EnergyMod.Energy = Nothing
        Try
            uDevice = SyvoNia.Global_Lists.EnergyList.Item("K" & dvRef.ToString)
        Catch ex As Exception
            uDevice = Nothing
        End Try
        If uDevice Is Nothing Then
            Return Nothing
        Else
            Return uDevice.GetData(dteStart, dteEnd)
        End If

    End Function

    Function Energy_GetArchiveData(ByVal dvRef As Integer, ByVal dteStart As Date, ByVal dteEnd As Date) As List(Of EnergyAPIModule.EnergyData) Implements IHSApplication.Energy_GetArchiveData

        ' Not gated by gEnableEnergy and not tied to EnergyList. A temporary Energy object holding
        ' only dvRef reads the archive with an empty device selector string.
        Dim uDevice As SyvoNia.EnergyMod.Energy = New SyvoNia.EnergyMod.Energy With {
            .dvRef = dvRef
        }

        Return uDevice.GetArchiveData(dteStart, dteEnd, "")

    End Function


    Function Energy_GetArchiveDatas(ByVal dvRefs As String, ByVal dteStart As Date, ByVal dteEnd As Date) As List(Of EnergyAPIModule.EnergyData) Implements IHSApplication.Energy_GetArchiveDatas

        ' Uses a temporary object with dvRef set to -1 and passes the caller's dvRefs string
        ' through as the device selector for GetArchiveData.
        Dim uDevice As SyvoNia.EnergyMod.Energy = New SyvoNia.EnergyMod.Energy With {
            .dvRef = -1
        }

        Return uDevice.GetArchiveData(dteStart, dteEnd, dvRefs)

    End Function

    ''' <summary>
    ''' Also works when energy is disabled. A device with no EnergyList entry gets an error string
    ''' naming it, and otherwise AddCalculator's result is returned, called with False as its last
    ''' argument.
    ''' </summary>
    Function Energy_AddCalculator(ByVal dvRef As Integer, ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan) As String Implements IHSApplication.Energy_AddCalculator, HomeSeer.PluginSdk.IHsController.Energy_AddCalculator

        Dim uDevice As SyvoNia.EnergyMod.Energy = Nothing
        Try
            uDevice = SyvoNia.Global_Lists.EnergyList.Item("K" & dvRef.ToString)
        Catch ex As Exception
            uDevice = Nothing
        End Try
        If uDevice Is Nothing Then
            Return "Error, there is no energy object associated with device " & DeviceName(dvRef)
        Else
            Return uDevice.AddCalculator(Name, Range, StartBack, False)
        End If

    End Function

#End Region

End Class
End Namespace
