' Serves thermostat requests from HSTouch clients and reads thermostat values from HomeSeer
' devices. ThermCommand_GetAllThermostats lists every root device whose converted type is 8 and
' writes a persistent "thermNumber1" into any root that lacks one. ThermCommand_GetThermostatInfo
' checks a single thermostat request, replies with a status record and records a subscription for
' the caller. The helper functions each walk a root device's associated children and pick out the
' first child whose converted type and subtype match a fixed pair, returning its value, its status
' text or whether it exists. Every reply is sent as the command id, a "|", the payload and a
' closing Chr(2).
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Web
Imports System.Net.Sockets
Imports System.Drawing.Imaging
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports System.Reflection
Imports ZenmeTo
Imports SyvoNia

Namespace Scheduler.HSPI_HSTOUCH
Partial Public Class HSTServer

    ''' <summary>
    ''' Lock object for the SyncLock in ThermCommand_GetAllThermostats, so only one listing at a
    ''' time can assign and save thermNumbers.
    ''' </summary>
    Private ThermCommandLock As Object

    ''' <summary>
    ''' Builds one record per thermostat root and sends them all in a single reply, or "NONE" when
    ''' no record was built. It makes two passes over the user's devices. The first pass only
    ''' decides whether any root already has a "thermNumber1". The second pass builds the records
    ''' and fills in missing numbers.
    ''' </summary>
    Protected Sub ThermCommand_GetAllThermostats(ByVal Command_Args As Command_Data)
        Dim nRet As String = ""
        SyncLock ThermCommandLock
            Try
                WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)
                ' Next number to hand out when no root has a stored thermNumber yet; it counts up
                ' from 1 in enumeration order.
                Dim LastThermNumber As Integer = 1

                Dim EnumThatWereThermostats As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
                ' When no enumerator comes back, nRet stays empty and the reply below becomes
                ' "NONE".
                If EnumThatWereThermostats Is Nothing = False Then
                    Dim DevicesWereUpdated As Boolean = False
                    Dim ThermNumberHasBeenFound As Boolean = False
                    'first loop through and check whether any thermostat already has a ThermNumber
                    For Each dev As DeviceClass In EnumThatWereThermostats.LocalCopy
                        ' Only root devices count in both passes; child features are reached later
                        ' through AssociatedDevices.
                        If dev.Relationship(Nothing) = Enums.eRelationship.Parent_Root Then
                            Dim rootTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(dev.HSDeviceType)
                            'look for all therm device control/status items
                            If CInt(rootTypeInfo.ApiType) = 512 And rootTypeInfo.Type = 8 Then
                                Dim ExtraData As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dev.PlugExtraData_Get(Nothing)
                                If ExtraData Is Nothing Then Continue For
                                Dim ThermNumberObject = ExtraData.GetNamed("thermNumber1")
                                If ThermNumberObject Is Nothing Then Continue For

                                ThermNumberHasBeenFound = True

                            End If
                            ' A second test on the legacy DeviceType API, so a root that matches
                            ' either test can set the flag.
                            If dev.DeviceType_Get(Nothing).Device_API = (DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat) Then
                                Dim ExtraData As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dev.PlugExtraData_Get(Nothing)
                                If ExtraData Is Nothing = False Then
                                    Dim ThermNumberObject = ExtraData.GetNamed("thermNumber1")
                                    If ThermNumberObject Is Nothing = False Then
                                        ThermNumberHasBeenFound = True
                                    End If
                                End If
                            End If

                        End If
                    Next

                    'second loop through and add any without a ThermNumber (give em the devref as the thermno). 
                    ' but if no devrefs were found in the loop above then it needs to be compatible so just go one by one  '/**02246
                    EnumThatWereThermostats = GetDeviceEnumerator(Command_Args.sender.user) ' i GOTTA RESET!! '/**23654555****
                    For Each dev As DeviceClass In EnumThatWereThermostats.LocalCopy
                        If dev.Relationship(Nothing) = Enums.eRelationship.Parent_Root Then
                            Dim rootTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(dev.HSDeviceType)
                            ' The second pass filters on converted type 8 alone, whatever the
                            ' ApiType. The set of roots listed here can therefore differ from the
                            ' set tested in the first pass.
                            If rootTypeInfo.Type = 8 Then
                                'look for all therm device control/status items
                                Dim AssocDevs() As Integer = dev.AssociatedDevices(Nothing)
                                Dim HasHeatSet As Boolean = False
                                Dim HasCoolSet As Boolean = False
                                Dim HasAutoHeatCoolSet As Boolean = False
                                Dim HasMode As Boolean = False
                                ' Scans the root's children for capability flags: type 17 with
                                ' subtype 1, 2 or 10 sets the heat, cool or auto setpoint flag,
                                ' and type 16 with subtype 6 sets HasMode. Refs that resolve to no
                                ' device are skipped.
                                For Each devref As Integer In AssocDevs
                                    Dim wrkdev As DeviceClass = GetDeviceByRefLocal(devref)
                                    If wrkdev Is Nothing = False Then
                                        Dim eWorkType As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(wrkdev.HSDeviceType)
                                        If eWorkType.Type = 17 Then
                                            Select Case eWorkType.SubType
                                                Case 1
                                                    HasHeatSet = True
                                                Case 2
                                                    HasCoolSet = True
                                                Case 10
                                                    HasAutoHeatCoolSet = True
                                            End Select
                                        End If
                                        If eWorkType.Type = 16 Then
                                            If eWorkType.SubType = 6 Then
                                                HasMode = True
                                            End If
                                        End If
                                    End If
                                Next

                                ' Records are joined with Chr(5) and fields with Chr(3); a
                                ' separator goes only before the second and later records.
                                If nRet <> "" Then nRet &= Chr(5)
                                nRet &= dev.Ref(Nothing).ToString & Chr(3)
                                nRet &= dev.Name(Nothing) & Chr(3)
                                nRet &= dev.Location(Nothing) & Chr(3)
                                Dim MustSaveThermNumber As Boolean = False
                                Dim MyThermNumber As Integer = 0
                                Dim ExtraData As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dev.PlugExtraData_Get(Nothing)
                                ' A root with no extra data gets a new container, so a newly
                                ' assigned number has somewhere to be stored when the data is
                                ' written back.
                                If ExtraData Is Nothing Then ExtraData = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
                                Dim ThermNumberObject = ExtraData.GetNamed("thermNumber1")
                                ' Choosing a missing number: if any root already had one, the
                                ' device ref is used (ref 345 gets 345). If none had one, numbers
                                ' run in sequence, so three unnumbered roots get 1, 2 and 3.
                                ' Either way the number is saved, and later listings reuse it.
                                If ThermNumberObject Is Nothing Then
                                    If ThermNumberHasBeenFound Then
                                        MyThermNumber = dev.Ref(Nothing)
                                    Else
                                        MyThermNumber = LastThermNumber
                                        LastThermNumber += 1
                                    End If
                                    MustSaveThermNumber = True
                                Else
                                    ' A stored number wins over both rules, so a thermostat keeps
                                    ' its number across listings.
                                    MyThermNumber = CInt(ThermNumberObject)
                                End If
                                If MustSaveThermNumber = True Then
                                    ' The old entry is removed before the add, so the name always
                                    ' holds exactly one value.
                                    ExtraData.RemoveNamed("thermNumber1")
                                    ExtraData.AddNamed("thermNumber1", MyThermNumber)
                                    dev.PlugExtraData_Set(Nothing) = ExtraData
                                    DevicesWereUpdated = True
                                End If
                                ' Record tail after ref, name and location: thermNumber, then "1"
                                ' Chr(4) "1", then the heat, cool and auto flags as
                                ' "True"/"False", then two fixed "False" fields, then HasMode,
                                ' then "0" and Chr(6) to close the record. Example:
                                ' "345[3]Den[3]Main[3]345[3]1[4]1[3]True[3]True[3]False[3]False[3]False[3]True[3]0[6]".
                                nRet &= MyThermNumber.ToString & Chr(3)
                                nRet &= "1" & Chr(4)
                                nRet &= "1" & Chr(3)
                                nRet &= HasHeatSet.ToString & Chr(3)
                                nRet &= HasCoolSet.ToString & Chr(3)
                                nRet &= HasAutoHeatCoolSet.ToString & Chr(3)
                                nRet &= "False" & Chr(3)
                                nRet &= "False" & Chr(3)
                                nRet &= HasMode.ToString & Chr(3)
                                nRet &= "0" & Chr(6)
                            End If
                        End If
                    Next
                    ' Devices are saved only when at least one thermNumber was written in this
                    ' call.
                    If DevicesWereUpdated Then hsiface.SaveEventsDevices()
                    Command_Args.sRet = ""
                End If
                If nRet = "" Then
                    Command_Args.sRet = "NONE"
                Else
                    Command_Args.sRet = nRet
                End If
                ' For debug output each control character is swapped for a bracketed code such as
                ' "[3]", so the record layout can be read in the log.
                If gDebugHSTouch Then
                    Dim z1 As String = nRet
                    z1 = z1.Replace(Chr(3), "[3]")
                    z1 = z1.Replace(Chr(4), "[4]")
                    z1 = z1.Replace(Chr(2), "[2]")
                    z1 = z1.Replace(Chr(6), "[6]")
                    z1 = z1.Replace(Chr(5), "[5]")
                    WriteDebug("SendToClient ThermInfo  Data:" & z1)
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
            Catch ex As Exception
                ' The catch still sends a framed reply for the command id, using whatever sRet
                ' held when the exception was thrown, and then logs the error.
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                WriteDebug("Exception in GetAllThermostats: " & ex.Message & "->" & ex.StackTrace)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Answers a request for one thermostat's state. parms must be "rootref|thermNumber|zone", for
    ''' example "123|2|0". A missing or non-numeric root ref, a missing root device or a thermNumber
    ''' below 1 gets "NOSTAT". Any other exception gets "ERROR".
    ''' </summary>
    Protected Sub ThermCommand_GetThermostatInfo(ByVal Command_Args As Command_Data)
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        Try
            If Command_Args.dataArray Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
            Else
                ' At least three "|"-separated parts are required; extra parts are ignored.
                If Command_Args.dataArray.Length < 3 Then ' /**665465 was 2*
                    Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                Else
                    Command_Args.sRet = ""
                    Dim dvRoot As DeviceClass
                    Dim thermNumber As Integer = -1
                    Dim zoneNumber As Integer = -1
                    Try
                        ' Convert.ToInt32 throws on text that is not a number. The catch turns
                        ' that into a Nothing device, which becomes a NOSTAT reply.
                        dvRoot = GetDeviceByRefLocal(Convert.ToInt32(Command_Args.dataArray(0)))
                    Catch ex As Exception
                        dvRoot = Nothing
                    End Try
                    If dvRoot Is Nothing Then
                        Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                    Else
                        thermNumber = GetStringNumber(Command_Args.dataArray(1))
                        zoneNumber = GetStringNumber(Command_Args.dataArray(2))
                        ' Only thermNumber is range-checked; any zone value is passed on as given.
                        If thermNumber < 1 Then
                            Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                        Else
                            Dim tItem As New ThermostatSubscriptionItem
                            tItem.ConnectionID = Command_Args.sender.ConnectionID
                            tItem.PluginName = Command_Args.dataArray(0).Trim
                            tItem.ThermostatNumber = thermNumber
                            tItem.SensorNumber = zoneNumber
                            ' The subscription key joins root ref, thermNumber and zone with "~",
                            ' for example "123~2~0". PluginName holds the trimmed root ref text
                            ' from the request.
                            tItem.KeyValue = tItem.PluginName & "~" & tItem.ThermostatNumber.ToString & "~" & tItem.SensorNumber.ToString
                            ' The root device above serves only as an existence check; the values
                            ' are taken from the ThermostatInfo returned here.
                            Dim tInfo As ThermostatInfo = ThermCommand_RefreshThermostatInfo(tItem.PluginName, tItem.ThermostatNumber, tItem.SensorNumber)
                            ' Twelve Chr(3)-separated fields in this order, with no separator
                            ' after the last one, IsOperating.
                            Command_Args.sRet &= tInfo.PluginName & Chr(3)
                            Command_Args.sRet &= tInfo.ThermostatNumber & Chr(3)
                            Command_Args.sRet &= tInfo.SensorNumber & Chr(3)
                            Command_Args.sRet &= tInfo.CurrentTemp.ToString & Chr(3)
                            Command_Args.sRet &= tInfo.HeatSet.ToString & Chr(3)
                            Command_Args.sRet &= tInfo.CoolSet.ToString & Chr(3)
                            Command_Args.sRet &= tInfo.ModeSet.ToString & Chr(3)
                            Command_Args.sRet &= tInfo.FanMode.ToString & Chr(3)
                            Command_Args.sRet &= tInfo.HoldMode.ToString & Chr(3)
                            Command_Args.sRet &= tInfo.CurrentMode.ToString & Chr(3)
                            Command_Args.sRet &= tInfo.CurrentFan.ToString & Chr(3)
                            Command_Args.sRet &= tInfo.IsOperating.ToString
                            Console.WriteLine("STAT: " & Command_Args.sRet)
                            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                            ' A repeated request with the same key sends a fresh reply but does
                            ' not add a second subscription.
                            If ThermostatSubscriptions.Contains(tItem.KeyValue) = False Then
                                ThermostatSubscriptions.Add(tItem.KeyValue, tItem)
                            End If
                            tItem = Nothing
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("HSTouch Server Error", "Exception in GetThermostatInfo: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & Chr(2))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first associated child whose converted type equals ThermFeatureType and whose
    ''' subtype matches. If ThermControlSubType is not -1, only that subtype is tested. The status
    ''' subtype is used only when the control subtype is -1. When both are -1, or nothing matches,
    ''' the result is Nothing.
    ''' </summary>
    Public Function GetThermChildDevice(ByRef dvRoot As DeviceClass,
                                        ByVal ThermFeatureType As Devices.Identification.EFeatureType,
                                        ByVal ThermControlSubType As Devices.Identification.EThermostatControlFeatureSubType,
                                        ByVal ThermStatusSubType As Devices.Identification.EThermostatStatusFeatureSubType) As DeviceClass
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = ThermFeatureType Then
                If Not ThermControlSubType = -1 Then ' /* have to do it this way because a 0 is a good value for subtype
                    If tTypeInfo.SubType = ThermControlSubType Then
                        Return tDev
                    End If
                Else
                    If Not ThermStatusSubType = -1 Then
                        If tTypeInfo.SubType = ThermStatusSubType Then
                            Return tDev
                        End If
                    End If
                End If

            End If

        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns HSdevValue of the first child with type 16 and subtype 0. CAPIGetStatus is called on
    ''' it first, and its result is discarded. With no such child, Return Nothing in a Double
    ''' function yields 0.
    ''' </summary>
    Public Function GetTemp(ByRef dvRoot As DeviceClass) As Double
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 16 And tTypeInfo.SubType = 0 Then
                CAPICode.CAPIGetStatus(tDev.HSRef)
                Return tDev.HSdevValue

            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the CAPI status text of the first type 16, subtype 0 child. Both "no such child" and
    ''' any exception during the scan give "?".
    ''' </summary>
    Public Function GetTempString(ByRef dvRoot As DeviceClass) As String
        Try
            For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
                Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
                If tTypeInfo.Type = 16 And tTypeInfo.SubType = 0 Then
                    Return CAPICode.CAPIGetStatus(tDev.HSRef).Status

                End If
            Next
        Catch ex As Exception
        End Try
        Return "?"
    End Function

    ''' <summary>
    ''' Looks up the root by ref and reports whether any child has type 17 with subtype 1, the pair
    ''' that GetHeatSet reads. A missing root or any exception gives False.
    ''' </summary>
    Public Function ThermSupportsHeatSetpoint(ByVal rootref As Integer) As Boolean
        Try

            Dim dvRoot As DeviceClass = GetDeviceByRef(rootref)
            If dvRoot Is Nothing = False Then
                For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
                    Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
                    Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)

                    If tTypeInfo.Type = 17 And tTypeInfo.SubType = 1 Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Same scan as ThermSupportsHeatSetpoint, but for type 17 with subtype 10, the pair that
    ''' GetHeatAutoChangeOverSet reads.
    ''' </summary>
    Public Function ThermSupportsAutoChangeOverSetpoint(ByVal rootref As Integer) As Boolean
        Try

            Dim dvRoot As DeviceClass = GetDeviceByRef(rootref)
            If dvRoot Is Nothing = False Then
                For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
                    Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
                    Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
                    If tTypeInfo.Type = 17 And tTypeInfo.SubType = 10 Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Returns HSdevValue of the type 17, subtype 1 child directly, with no CAPI call first; 0 if
    ''' there is no such child.
    ''' </summary>
    Public Function GetHeatSet(ByRef dvRoot As DeviceClass) As Double
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 17 And tTypeInfo.SubType = 1 Then
                Return tDev.HSdevValue
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Status text of the same heat setpoint child, fetched through CAPI by the child's ref; an
    ''' empty string when there is no such child.
    ''' </summary>
    Public Function GetHeatSetString(ByRef dvRoot As DeviceClass) As String
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 17 And tTypeInfo.SubType = 1 Then
                Return CAPICode.CAPIGetStatus(devref).Status
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Reads the type 17, subtype 10 child, the same pair that sets HasAutoHeatCoolSet in the
    ''' listing; 0 when it is absent.
    ''' </summary>
    Public Function GetHeatAutoChangeOverSet(ByRef dvRoot As DeviceClass) As Double
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 17 And tTypeInfo.SubType = 10 Then
                Return tDev.HSdevValue
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports whether the root has a type 17, subtype 2 child, the pair that GetCoolSet reads. A
    ''' missing root or any exception gives False.
    ''' </summary>
    Public Function ThermSupportsCoolSetpoint(ByVal rootref As Integer) As Boolean
        Try
            Dim dvRoot As DeviceClass = GetDeviceByRef(rootref)
            If dvRoot Is Nothing = False Then
                For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
                    Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
                    Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
                    If tTypeInfo.Type = 17 And tTypeInfo.SubType = 2 Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Unlike GetHeatSet, this calls CAPIGetStatus on the child before returning its HSdevValue.
    ''' The status result is not used, and the function returns 0 when there is no such child.
    ''' </summary>
    Public Function GetCoolSet(ByRef dvRoot As DeviceClass) As Double
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 17 And tTypeInfo.SubType = 2 Then
                CAPICode.CAPIGetStatus(devref)
                Return tDev.HSdevValue
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' CAPI status text of the cool setpoint child; an empty string when absent.
    ''' </summary>
    Public Function GetCoolSetString(ByRef dvRoot As DeviceClass) As String
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 17 And tTypeInfo.SubType = 2 Then
                Return CAPICode.CAPIGetStatus(devref).Status

            End If
        Next
        Return ""
    End Function


    ''' <summary>
    ''' Tests for type 17 with subtype 3, the child that GetModeSet reads. This differs from the
    ''' type 16, subtype 6 child that sets HasMode in the listing.
    ''' </summary>
    Public Function ThermSupportsMode(ByVal rootref As Integer) As Boolean
        Try

            Dim dvRoot As DeviceClass = GetDeviceByRef(rootref)
            If dvRoot Is Nothing = False Then
                For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
                    Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
                    Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
                    If tTypeInfo.Type = 17 And tTypeInfo.SubType = 3 Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Integer value of the type 17, subtype 3 child, truncated by CInt. Return Nothing yields 0
    ''' when there is no such child.
    ''' </summary>
    Public Function GetModeSet(ByRef dvRoot As DeviceClass) As Integer
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 17 And tTypeInfo.SubType = 3 Then
                Return CInt(tDev.HSdevValue)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Tests for the type 17, subtype 4 child that GetFanMode reads; False on a missing root or any
    ''' exception.
    ''' </summary>
    Public Function ThermSupportsFan(ByVal rootref As Integer) As Boolean
        Try

            Dim dvRoot As DeviceClass = GetDeviceByRef(rootref)
            If dvRoot Is Nothing = False Then
                For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
                    Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
                    Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
                    If tTypeInfo.Type = 17 And tTypeInfo.SubType = 4 Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Integer value of the type 17, subtype 4 child; 0 when there is none.
    ''' </summary>
    Public Function GetFanMode(ByRef dvRoot As DeviceClass) As Integer
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 17 And tTypeInfo.SubType = 4 Then
                Return CInt(tDev.HSdevValue)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Integer value of the type 17, subtype 15 child; 0 when there is none. No ThermSupports check
    ''' exists here for this pair.
    ''' </summary>
    Public Function GetHoldMode(ByRef dvRoot As DeviceClass) As Integer
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 17 And tTypeInfo.SubType = 15 Then
                Return CInt(tDev.HSdevValue)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the type 16, subtype 6 child. When the root has no such child, it falls back to
    ''' GetModeSet, so a thermostat without that child reports its set mode, or 0 if that is missing
    ''' too.
    ''' </summary>
    Public Function GetCurrentMode(ByRef dvRoot As DeviceClass) As Integer
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 16 And tTypeInfo.SubType = 6 Then
                Return CInt(tDev.HSdevValue)
            End If
        Next
        Return GetModeSet(dvRoot)
    End Function

    ''' <summary>
    ''' Integer value of the type 16, subtype 7 child; 0 when there is none, with no fallback.
    ''' </summary>
    Public Function GetCurrentFan(ByRef dvRoot As DeviceClass) As Integer
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 16 And tTypeInfo.SubType = 7 Then
                Return CInt(tDev.HSdevValue)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Matches the same type 16, subtype 6 pair as GetCurrentMode. It returns 0 instead of falling
    ''' back when that child is missing.
    ''' </summary>
    Public Function GetOperating(ByRef dvRoot As DeviceClass) As Integer
        For Each devref As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim tDev As DeviceClass = GetDeviceByRefLocal(devref)
            Dim tTypeInfo As Devices.Identification.TypeInfo = PluginLegacyTypeUtil.ToModernType(tDev.HSDeviceType)
            If tTypeInfo.Type = 16 And tTypeInfo.SubType = 6 Then
                Return CInt(tDev.HSdevValue)
            End If
        Next
        Return Nothing
    End Function


End Class
End Namespace
