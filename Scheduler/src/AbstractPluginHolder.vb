' Defines the abstract base that every plugin wrapper extends. Subclasses supply the trigger,
' action, device-configuration, I/O and event members declared MustOverride, while the base holds
' the identity and connection fields all holders share. The only logic in the base runs when the
' client connection raises Disconnected. It logs the drop, unregisters the plugin's links through
' SyvoNiaEvents, then scans IOobjs for holders with the same plugin and instance name. A matching
' remote holder is removed from IOobjs, while a matching local holder keeps its entry and only has
' its interface cleared.
#Region "   Imports "

Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Web.UI
Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.Messages
Imports HSCF.Communication.ScsServices.Service
Imports Newtonsoft.Json
Imports Scheduler.DeviceClass
Imports Scheduler.Utility

#End Region

<Serializable>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public MustInherit Class AbstractPluginHolder

    ''' <summary>
    ''' Flags and identity fields are set by callers. The base class itself reads only
    ''' IsRemotePlugin, PluginName and InstanceName, and only during disconnect handling.
    ''' </summary>
    Public IsRemotePlugin As Boolean
    Public IsWaitingToConnect As Boolean
    Public IsShuttingDown As Boolean
    ''' <summary>
    ''' PluginName and InstanceName together identify a holder on disconnect and are compared
    ''' ignoring case. They start as empty strings rather than Nothing, so the ToLower calls work on
    ''' a holder whose names were never assigned.
    ''' </summary>
    Public PluginName As String = ""
    Public PluginId As String = ""
    Public InstanceName As String = ""

    ''' <summary>
    ''' Declared WithEvents, so whichever client object is assigned here has its Disconnected event
    ''' routed to client_Disconnected. Assigning a different client moves the handler to that
    ''' client.
    ''' </summary>
    Public WithEvents client As IScsServiceClient

    Public NoSetIO As Boolean
    Public NoSetIOCounter As Integer

    Public Const MAX_SETIO_ERRORS As Short = 5
    Public sPortNumber As String = "COM1"
    Public Capabilities As Integer
    Public ipaddress As String = ""

    Public Sub New()
    End Sub

    Public MustOverride Function GetInterface() As Object
    Public MustOverride Function HasNoInterface() As Boolean
    Public MustOverride Function AccessLevel() As Integer
    Public MustOverride Function ActionCount() As Integer
    Public MustOverride Function ActionName(ByVal actionNumber As Integer) As String
    Public MustOverride Function ActionBuildUI(ByVal unique As String, ByVal actInfo As IPlugInAPI.strTrigActInfo) As String
    Public MustOverride Function ActionConfigured(ByVal actInfo As IPlugInAPI.strTrigActInfo) As Boolean
    Public MustOverride Function ActionFormatUI(ByVal actInfo As IPlugInAPI.strTrigActInfo) As String
    Public MustOverride Function ActionProcessPostUI(ByVal postData As Specialized.NameValueCollection, ByVal trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn

    ''' <summary>
    ''' The default returns Nothing rather than an empty array, so callers must handle Nothing for
    ''' any subclass that does not override it. TriggerReferencedDevices below behaves the same way.
    ''' </summary>
    Public Overridable Function ActionReferencedDevices(ByVal actInfo As IPlugInAPI.strTrigActInfo) As Integer()
        Return Nothing
    End Function

    Public MustOverride Function ActionReferencesDevice(ByVal actInfo As IPlugInAPI.strTrigActInfo, ByVal devRef As Integer) As Boolean
    Public MustOverride Function HandleAction(ByVal actInfo As IPlugInAPI.strTrigActInfo) As Boolean
    Public MustOverride Function HasTriggers() As Boolean
    Public MustOverride Function TriggerCount() As Integer
    Public MustOverride Function TriggerName(ByVal triggerNumber As Integer) As String
    Public MustOverride Function HasConditions(ByVal TriggerNumber As Integer) As Boolean
    Public MustOverride Function SubTriggerCount(ByVal triggerNumber As Integer) As Integer
    Public MustOverride Function SubTriggerName(ByVal triggerNumber As Integer, ByVal subTriggerNumber As Integer) As String
    Public MustOverride Function TriggerConfigured(ByVal trigInfo As IPlugInAPI.strTrigActInfo, Optional ByVal isCondition As Boolean = False) As Boolean
    Public MustOverride Function TriggerBuildUI(ByVal unique As String, ByVal trigInfo As IPlugInAPI.strTrigActInfo, Optional ByVal isCondition As Boolean = False) As String
    Public MustOverride Function TriggerProcessPostUI(ByVal postData As Specialized.NameValueCollection, ByVal trigInfoIn As IPlugInAPI.strTrigActInfo, Optional ByVal isCondition As Boolean = False) As IPlugInAPI.strMultiReturn
    Public MustOverride Function TriggerFormatUI(ByVal trigInfo As IPlugInAPI.strTrigActInfo, Optional ByVal isCondition As Boolean = False) As String

    Public Overridable Function TriggerReferencedDevices(ByVal trigInfo As IPlugInAPI.strTrigActInfo, Optional ByVal isCondition As Boolean = False) As Integer()
        Return Nothing
    End Function

    Public MustOverride Function TriggerReferencesDevice(ByVal trigInfo As IPlugInAPI.strTrigActInfo, ByVal devRef As Integer, Optional ByVal isCondition As Boolean = False) As Boolean
    Public MustOverride Function TriggerTrue(ByVal trigInfo As IPlugInAPI.strTrigActInfo, Optional ByVal isCondition As Boolean = False) As Boolean
    Public MustOverride Function LoadCapabilities() As Integer
    Public MustOverride Function RaisesGenericCallbacks() As Boolean
    Public MustOverride Function InitIO(ByVal PortNumber As String) As String

    Public MustOverride Sub ShutdownIO()

    Public MustOverride Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus
    Public MustOverride Function Name() As String
    Public MustOverride Function SupportsMultipleInstances() As Boolean
    Public MustOverride Function SupportsMultipleInstancesSingleEXE() As Boolean
    Public MustOverride Function PollDevice(deviceRef As Integer) As IPlugInAPI.PollResultInfo
    Public MustOverride Sub SetIOMulti(data As List(Of CAPI.CAPIControl))
    Public MustOverride Function SupportsConfigDeviceAll() As Boolean
    Public MustOverride Function SupportsConfigDevice() As Boolean
    Public MustOverride Function SupportsAddDevice() As Boolean
    Public MustOverride Function PluginFunction(func As String, params As Object()) As Object
    Public MustOverride Function PluginPropertyGet(propName As String, params As Object()) As Object

    Public MustOverride Sub PluginPropertySet(propName As String, value As Object)

    Public MustOverride Function ConfigDevice(deviceRef As Integer, user As String, rights As Integer, isNewDevice As Boolean) As String

    Public MustOverride Function ConfigDevicePost(deviceRef As Integer, data As String, user As String, rights As Integer) As Enums.ConfigDevicePostReturn

    Public MustOverride Sub HSEvent(ByVal eventType As Enums.HSEvent, ByVal params() As Object)
    Public MustOverride Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
    Public MustOverride Sub ClearInterface()
    Public MustOverride Function HasJuiDeviceConfigPage(deviceRef As Integer) As Boolean

    ''' <summary>
    ''' Protected Overridable lets a subclass extend this handling. An override that does not call
    ''' MyBase skips the unregistering and cleanup below.
    ''' </summary>
    Protected Overridable Sub client_Disconnected(sender As Object, e As EventArgs) Handles client.Disconnected

        WriteMon("Info", String.Format("Plugin {0} with ID: {1} and Instance: {2} has disconnected", PluginName, PluginId, InstanceName), "", 0, "HomeSeer", 0, True)

        Dim ipos As Integer = 0
        ' Links are unregistered before the holder list is scanned, so this runs even when no
        ' matching holder is found.
        SyvoNiaEvents.UnregisterPluginLinks(PluginName, InstanceName)

        ' Count is re-read on each pass, and the loop walks by position because IOobjs is read
        ' through Values and changed through RemoveAt.
        While ipos < IOobjs.Count
            Dim ip As AbstractPluginHolder

            ' If reading the entry at this position throws, the entry is treated as absent and
            ' skipped rather than ending the handler.
            Try
                ip = IOobjs.Values(ipos)
            Catch
                ip = Nothing
            End Try

            If ip IsNot Nothing Then
                ' Matching ignores case, so a holder named "PlugA" with instance "" matches a
                ' disconnecting "PLUGA" with instance "". And evaluates both comparisons every
                ' time.
                If (ip.PluginName.ToLower = PluginName.ToLower) And (ip.InstanceName.ToLower = InstanceName.ToLower) Then

                    ' If this was a remote plugin
                    If ip.IsRemotePlugin Then
                        ' Returning right after RemoveAt means the loop never continues over
                        ' positions that shifted down by one. It also means at most one remote
                        ' holder is removed per disconnect, and later matches are left untouched.
                        IOobjs.RemoveAt(ipos)
                        Return
                    End If

                    ' Local holders stay in IOobjs and only have their interface cleared. Scanning
                    ' then continues, so every matching local holder is cleared.
                    ip.ClearInterface()
                End If
            End If
            ipos += 1
        End While

    End Sub

End Class
