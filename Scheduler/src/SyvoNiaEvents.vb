''' <summary>
''' The whole purpose of this class is to route VALBEDEX Raised events in to the rest of the application.
''' </summary>
Public Class SyvoNiaEvents

    ''' <summary>
    ''' Each delegate fixes the parameter list that handlers of its matching Shared event must
    ''' accept.
    ''' </summary>
    Public Delegate Sub SetConfigChangeEventRaiseEventHandler(ByVal cond_type As HomeSeer.PluginSdk.Systems.EConfigChangeTarget, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As HomeSeer.PluginSdk.Systems.EConfigChangeAction, ByVal WhatChanged As String)
    ''' <summary>
    ''' The events are Shared, so a handler attached once receives raises from every caller until
    ''' RemoveHandler detaches it.
    ''' </summary>
    Public Shared Event SetConfigChangeEventRaise As SetConfigChangeEventRaiseEventHandler
    ''' <summary>
    ''' RaiseEvent runs each attached handler synchronously on the caller's thread, in attach order,
    ''' before returning. With no handler attached, the call does nothing.
    ''' </summary>
    Public Shared Sub SetConfigChangeEvent(ByVal cond_type As HomeSeer.PluginSdk.Systems.EConfigChangeTarget, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As HomeSeer.PluginSdk.Systems.EConfigChangeAction, ByVal WhatChanged As String)
        RaiseEvent SetConfigChangeEventRaise(cond_type, id, dev_or_ev_ref, DAC, WhatChanged)
    End Sub

    Public Delegate Sub DoDBConfigItemRaiseEventHandler(ByVal DoWhat As Classes.DBDoWhat, ByVal SaveThis As Object, ByVal ref As Integer)
    Public Shared Event DoDBConfigItemRaise As DoDBConfigItemRaiseEventHandler
    ''' <summary>
    ''' SaveThis is typed as Object, so the handler has to interpret it from DoWhat and ref.
    ''' </summary>
    Public Shared Sub DoDBConfigItem(ByVal DoWhat As Classes.DBDoWhat, ByVal SaveThis As Object, ByVal ref As Integer)
        RaiseEvent DoDBConfigItemRaise(DoWhat, SaveThis, ref)
    End Sub
    Public Delegate Sub SetSetupChangeEventRaiseEventHandler(section As String, key As String, value As String)
    Public Shared Event SetSetupChangeEventRaise As SetSetupChangeEventRaiseEventHandler
    ''' <summary>
    ''' Section, key and value are forwarded as given, without parsing or validation.
    ''' </summary>
    Public Shared Sub SetSetupChangeEvent(section As String, key As String, value As String)
        RaiseEvent SetSetupChangeEventRaise(section, key, value)
    End Sub
    Public Delegate Sub ControlDeviceRaiseEventHandler(inCC As Object, LogIt As Boolean, From As String)
    Public Shared Event ControlDeviceRaise As ControlDeviceRaiseEventHandler
    ''' <summary>
    ''' inCC is an untyped Object, so a handler must cast it to the type it expects.
    ''' </summary>
    Public Shared Sub ControlDevice(inCC As Object, LogIt As Boolean, From As String)
        RaiseEvent ControlDeviceRaise(inCC, LogIt, From)
    End Sub
    Public Delegate Sub SetDevValueRaiseEventHandler(Ref As Integer, Value As Double, trigger_event As Boolean)
    Public Shared Event SetDevValueRaise As SetDevValueRaiseEventHandler
    Public Shared Sub SetDevValue(Ref As Integer, Value As Double, trigger_event As Boolean)
        RaiseEvent SetDevValueRaise(Ref, Value, trigger_event)
    End Sub
    Public Delegate Sub RemoveDeviceFromHomeSeerRaiseEventHandler(ByRef dv As Classes.DeviceClass)
    Public Shared Event RemoveDeviceFromHomeSeerRaise As RemoveDeviceFromHomeSeerRaiseEventHandler
    ''' <summary>
    ''' Both this method and the delegate take dv ByRef. A handler that reassigns dv therefore
    ''' replaces the caller's variable, and later handlers see the new object.
    ''' </summary>
    Public Shared Sub RemoveDeviceFromHomeSeer(ByRef dv As Classes.DeviceClass)
        RaiseEvent RemoveDeviceFromHomeSeerRaise(dv)
    End Sub
    Public Delegate Sub QueueDeviceSaveRaiseEventHandler(whatToDo As Classes.DBDoWhat, ByRef device As Classes.DeviceClass)
    Public Shared Event QueueDeviceSaveRaise As QueueDeviceSaveRaiseEventHandler
    ''' <summary>
    ''' device is ByRef here too, so a handler may swap the reference and the caller sees the
    ''' swapped object.
    ''' </summary>
    Public Shared Sub QueueDeviceSave(whatToDo As Classes.DBDoWhat, ByRef device As Classes.DeviceClass)
        RaiseEvent QueueDeviceSaveRaise(whatToDo, device)
    End Sub
    Public Delegate Sub UnregisterPluginLinksRaiseEventHandler(PluginName As String, InstanceName As String)
    Public Shared Event UnregisterPluginLinksRaise As UnregisterPluginLinksRaiseEventHandler
    Public Shared Sub UnregisterPluginLinks(PluginName As String, InstanceName As String)
        RaiseEvent UnregisterPluginLinksRaise(PluginName, InstanceName)
    End Sub
    Public Delegate Sub WriteMonRaiseEventHandler(mtype As String, msg As String, color As String, Pri As Integer, sFrom As String, ErrorCode As Integer, DoSetEvent As Boolean)
    Public Shared Event WriteMonRaise As WriteMonRaiseEventHandler
    ''' <summary>
    ''' Optional defaults are filled in at the call site. WriteMon("Info", "x") raises with color
    ''' "", Pri 0, sFrom "HomeSeer", ErrorCode 0 and DoSetEvent True, so handlers always receive all
    ''' seven values.
    ''' </summary>
    Public Shared Sub WriteMon(mtype As String, msg As String, Optional color As String = "", Optional Pri As Integer = 0, Optional sFrom As String = "HomeSeer", Optional ErrorCode As Integer = 0, Optional DoSetEvent As Boolean = True)
        RaiseEvent WriteMonRaise(mtype, msg, color, Pri, sFrom, ErrorCode, DoSetEvent)
    End Sub

End Class
