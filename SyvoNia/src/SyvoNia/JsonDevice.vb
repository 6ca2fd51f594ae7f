Imports System.IO
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports System.Runtime.Serialization.Formatters.Binary

Namespace SyvoNia
<JsonObject(MemberSerialization.OptIn)>
Public Class JsonDevice

    ' These properties are copied from HomeSeerAPI.DeviceClass

    ''' <summary>
    ''' Array of additional strings that plugins can use to supply information to client device pages.
    ''' </summary>
    <JsonProperty("addDisplayData")>
    Private mvarAddDisplayData() As String = Nothing

    ''' <summary>
    ''' Holds additional information about a device like a COM port or IP address.
    ''' </summary>
    <JsonProperty("address")>
    Private mvarAddress As String = Nothing

    ''' <summary>
    ''' A string that can be used by plugins to indicate that some attention is required for this device
    ''' and to show the user some information in the Main page device list.
    ''' </summary>
    <JsonProperty("attention")>
    Private mvarAttention As String = Nothing

    ''' <summary>
    '''Holds code to be executed by a configure device script prior to the configuration of a device
    ''' </summary>
    <JsonProperty("code")>
    Private mvarCode As String = Nothing

    '''<summary>
    '''The device's relationship status
    '''</summary>
    <JsonProperty("relationship")>
    Private mvarRelationship As HomeSeerAPI.Enums.eRelationship

    ''' <summary>
    ''' Array of device ref ids to hold the associated devices.
    ''' </summary>
    <JsonProperty("assDevs")>
    Private mvarAssDevs As List(Of Integer)


    '''<summary>
    ''' Holds the html code to be displayed in the main device page.
    ''' </summary>
    <JsonProperty("buttons")>
    Private mvarbuttons As String = Nothing

    ''' <summary>
    ''' Determines if a device can be dimmed. This does not need to be set for hscf scripts pressed as the dimmer value
    ''' is checked for blank or not blank. This value is set by the system from a function call in piClass or the info in hs.SupportedStatesAndVals.
    ''' </summary>
    <JsonProperty("canDim")>
    Private mvarcan_dim As Boolean = False

    ''' <summary>
    ''' The device's textual description
    ''' </summary>
    <JsonProperty("devTypeString")>
    Private mvardev_type_string As String = Nothing

    ''' <summary>
    ''' The device type
    ''' </summary>
    <JsonProperty("devType")>
    Private mvarDeviceType As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo = Nothing 'hs 3.2.1.6

    ''' <summary>
    ''' The current textual status for the device
    ''' </summary>
    <JsonProperty("devString")>
    Private mvarDevString As String = Nothing

    ''' <summary>
    ''' The current value for the device
    ''' </summary>
    <JsonProperty("devValue")>
    Private mvarDevValue As Double

    ''' <summary>
    ''' The displayed image file for the device
    ''' </summary>
    <JsonProperty("image")>
    Private mvarImage As String = Nothing

    '''<summary>
    ''' The displayed large image file for the device (unused internally)
    '''</summary>
    <JsonProperty("imageLarge")>
    Private mvarImageLarge As String = Nothing

    ''' <summary>
    ''' Device interface
    ''' </summary>
    <JsonProperty("interface")>
    Private mvarinterface As String = Nothing

    ''' <summary>
    ''' Device interface instance
    ''' </summary>
    <JsonProperty("interfaceInstance")>
    Private mvarInterfaceInstance As String = Nothing

    ''' <summary>
    ''' The date of the last change to the device
    ''' </summary>
    <JsonProperty("lastChange")>
    Private mvarLastChange As Date

    '''<summary>
    ''' The device's location
    '''</summary>
    <JsonProperty("location")>
    Private mvarlocation As String = Nothing

    ''' <summary>
    ''' The device's second location
    ''' </summary>
    <JsonProperty("location2")>
    Private mvarlocation2 As String = Nothing

    '''<summary>
    ''' Holds miscellaneous flags for the device. Can be set while configuring a device using hs.configure, then set misc_flag 
    ''' to the value from the next MISC_xx enumeration that represents the desired flag.
    '''</summary>
    <JsonProperty("misc")>
    Private mvarmisc As UInt32

    ''' <summary>
    ''' The device's primary name
    ''' </summary>
    <JsonProperty("name")>
    Private mvarname As String = Nothing

    '''<summary>
    '''If a new device string is set this will be the string that the system will be set to in the future. This can be used to 
    ''' set the system to check back in the future to check on a device and used with NewDevValue. Temporarily, this may also be the
    ''' new target value.
    '''</summary>
    <JsonProperty("newDevString")>
    Private mvarNewDevString As String = Nothing

    ''' <summary>
    ''' Holds a new device value if the setup scripts sets a device to a new value. This can be temporary or permanent.
    ''' </summary>
    <JsonProperty("newDevValue")>
    Private mvarNewDevValue As Double

    ''' <summary>
    ''' This is a generic space for storing data from the plug in. It can be an array or a single variable. Can retrieve using the
    ''' GetPlugExtraData_ methods and set using the SetPlugExtraData_ methods
    ''' </summary>
    <JsonProperty("plugExtraData")>
    Private mvarPlugExtraData As String

    ''' <summary>
    ''' The internal HomeSeer device reference id for the device
    ''' </summary>
    <JsonProperty("ref")>
    Private mvarref As Integer = -1

    ''' <summary>
    ''' The text describing the scale for a device (Ex. Inches, Fahrenheit) Is also the text suffix that can be shown in the Events->Triggers page if it contains a valid value.
    ''' </summary>
    <JsonProperty("scaleText")>
    Private mvarScaleText As String = Nothing

    '''<summary>
    ''' Holds the location sort order code for organizing devices by their locations in the Main page. Used only if ENABLE_SORTING is enabled. Must begin with a letter.
    '''</summary>
    <JsonProperty("sortCode")>
    Private mvarSortCode As String = Nothing

    ''' <summary>
    ''' Used in the Config Page and the Edit Page (advanced). Allows the user to enter a value that can be used to sort devices
    ''' </summary>
    <JsonProperty("sortString")>
    Private mvarSortString As String = Nothing

    ''' <summary>
    ''' Holds a time code for sorting devices when scheduling events. Must begin with a number (0-9).
    ''' </summary>
    <JsonProperty("sortTime")>
    Private mvarSortTime As String = Nothing

    ''' <summary>
    ''' Determines if a device should be added to the status_list by the system so it can be used in the status to page.
    ''' </summary>
    <JsonProperty("statusSupport")>
    Private mvarstatus_support As Boolean = False

    ''' <summary>
    ''' A text entry made by the user in the devices page contained in a &lt;div&gt; block.
    ''' </summary>
    <JsonProperty("userNote")>
    Private mvarUserNote As String = Nothing

    ''' <summary>
    ''' vg_pairs Holds the value-status pairs associated with this device. Can be any value and a corresponding display string.
    ''' Set it using the clsVGPairs object.
    ''' </summary>
    <JsonProperty("vgPairs")>
    Private mvarVGPairs As String

    ''' <summary>
    ''' vs_pairs Holds the value-status pairs associated with this device. Can be any value and a corresponding display string.
    ''' </summary>
    <JsonProperty("vsPairs")>
    Private mvarVSPairs As String

    '''<summary>
    ''' HSScriptName is used when an event is triggered for this device with a change to a specific value. This can be used to 
    ''' trigger an event from a change in value when a control event is polling.
    '''</summary>
    <JsonProperty("scriptName")>
    Private mvarScriptName As String = Nothing

    ''' <summary>
    ''' The script function to be triggered in hsscriptname when the value for the device changes.
    ''' </summary>
    <JsonProperty("scriptFunc")>
    Private mvarScriptFunc As String = Nothing


    ''' <summary>
    ''' The selected string in a selection list
    ''' </summary>
    <JsonProperty("stringSelected")>
    Private mvarStringSelected As Object

    ''' <summary>
    ''' The value is set to invalid by a plugin. The invalid last value is kept.
    ''' </summary>
    <JsonProperty("invalidValue")>
    Private mvarInvalidValue As Boolean = False

    ''' <summary>
    ''' Indicates the user permission level from "Admin" to "Any" necessary to fire a trigger for the device
    ''' </summary>
    <JsonProperty("userAccess")>
    Private mvarUserAccess As String = "Any"

    <JsonProperty("linkedDevice")>
    Private mvarLinkedDevice As Integer

    ''' <summary>
    ''' Holds a voice command used to control this device
    ''' </summary>
    <JsonProperty("voiceCommand")>
    Private mvarVoiceCommand As String = Nothing


    'These properties are unique to the .NET version of this app - not found in HomeSeerAPI.DeviceClass

    ''' <summary>
    ''' The device history recording mode.
    ''' </summary>
    <JsonProperty("historyMode")>
    Private mvarHistoryMode As Scheduler.Classes.eDeviceHistoryMode

    ''' <summary>
    ''' The number of days to retain history data for this device. Negative inherits the system default (Options page value).
    ''' </summary>
    <JsonProperty("historyDaysToKeep")>
    Private mvarHistoryDaysToKeep As Integer = -1

    ''' <summary>
    ''' The minimum interval between two history records, in ms. Negative inherits the system default (Options page value).
    ''' </summary>
    <JsonProperty("historyMinIntervalMs")>
    Private mvarHistoryMinIntervalMs As Integer = -1


    ''' <summary>
    ''' Version number to track updates
    ''' </summary>
    <JsonProperty("version")>
    Private mvarVersion As Double = 3.2


    ' This property is controlled by the object that owns it.

    ''' <summary>
    ''' Holds hScript to be used when a button is pressed on the device page of a thermostat device.
    ''' </summary>
    <JsonProperty("ButtonScripts")>
    Private mvarButtonScripts As Hashtable


    ' These properties are unique to the .NET version of this app - not found in HomeSeerAPI.DeviceClass
    ' These are serialized fields. Make sure all of the internal types are serializable

    ''' <summary>
    ''' Holds the display type for priority devices
    ''' </summary>
    <JsonProperty("DisplayType")>
    Private mvarDisplayType As Scheduler.Classes.Model.Devices.PriorityDisplayType

    ''' <summary>
    ''' The position to be displayed at in the Main Page.
    ''' </summary>
    <JsonProperty("DisplayIndex")>
    Private mvarDisplayIndex As Integer

    ' This is only for internal use. It is converted to JSON and back.
    Friend Sub New(dc As DeviceClass)
        mvarAddDisplayData = dc.HSAdditionalDisplayData
        mvarAddress = If(dc.HSmvarAddress = "", Nothing, dc.HSmvarAddress)
        mvarAttention = If(dc.HSAttention = "", Nothing, dc.HSAttention)
        mvarCode = If(dc.HSCode = "", Nothing, dc.HSCode)
        mvarRelationship = dc.HSRelationship
        mvarAssDevs = If(dc.HSAssociatedDevices?.Length = 0, Nothing, dc.HSAssociatedDevices?.ToList)
        mvarbuttons = If(dc.HSButtons = "", Nothing, dc.HSButtons)
        mvarcan_dim = dc.HSCan_Dim
        mvardev_type_string = If(dc.HSDevice_Type_String = "", Nothing, dc.HSDevice_Type_String)
        mvarDeviceType = dc.HSDeviceType
        mvarDevString = If(dc.HSdevString = "", Nothing, dc.HSdevString)
        mvarDevValue = dc.HSdevValue
        mvarImage = If(dc.HSImage = "", Nothing, dc.HSImage)
        mvarImageLarge = If(dc.HSImageLarge = "", Nothing, dc.HSImageLarge)
        mvarinterface = If(dc.HSInterface = "", Nothing, dc.HSInterface)
        mvarInterfaceInstance = If(dc.HSInterfaceInstance = "", Nothing, dc.HSInterfaceInstance)
        mvarLastChange = dc.HSLast_Change
        mvarlocation = dc.HSLocation
        mvarlocation2 = dc.HSLocation2
        mvarmisc = dc.Misc
        mvarname = dc.HSName
        mvarNewDevString = If(dc.NewDevString = "", Nothing, dc.NewDevString)
        mvarNewDevValue = dc.NewDevValue
        mvarref = dc.HSRef
        mvarScaleText = If(dc.HSScaleText = "", Nothing, dc.HSScaleText)
        mvarSortCode = If(dc.SortCode = "", Nothing, dc.SortCode)
        mvarSortString = If(dc.SortString = "", Nothing, dc.SortString)
        mvarSortTime = If(dc.SortTime = "", Nothing, dc.SortTime)
        mvarstatus_support = dc.HSStatus_Support
        mvarUserNote = If(dc.HSUserNote = "", Nothing, dc.HSUserNote)
        mvarScriptName = If(dc.HSScriptName = "", Nothing, dc.HSScriptName)
        mvarScriptFunc = If(dc.HSScriptFunc = "", Nothing, dc.HSScriptFunc)
        mvarStringSelected = dc.HSStringSelected
        mvarInvalidValue = dc.InvalidValue
        mvarUserAccess = If(dc.HSUserAccess = "", Nothing, dc.HSUserAccess)
        mvarLinkedDevice = dc.HSLinkedDevice
        mvarVoiceCommand = If(dc.HSVoiceCommand = "", Nothing, dc.HSVoiceCommand)
        mvarHistoryMode = dc.HistoryMode
        mvarHistoryDaysToKeep = dc.HistoryDaysToKeep
        mvarHistoryMinIntervalMs = dc.HistoryMinIntervalMs
        mvarVersion = dc.Version
        mvarButtonScripts = dc.ButtonScripts
        mvarDisplayType = dc.DisplayType
        mvarDisplayIndex = dc.DisplayIndex

        Dim bPlug() As Byte
        Dim bf As BinaryFormatter = New BinaryFormatter()
        Dim bVGPairs(), bVSPairs() As Byte

        Using ms As MemoryStream = New MemoryStream()
            bf.Serialize(ms, dc.HSPlugExtraData)
            bPlug = ms.ToArray()
        End Using

        mvarPlugExtraData = Convert.ToBase64String(bPlug)

        bf = New BinaryFormatter()
        Using ms As MemoryStream = New MemoryStream()
            bf.Serialize(ms, dc.VGPairs)
            bVGPairs = ms.ToArray()
        End Using

        mvarVGPairs = Convert.ToBase64String(bVGPairs)

        bf = New BinaryFormatter()
        Using ms As MemoryStream = New MemoryStream()
            bf.Serialize(ms, dc.VSPairs)
            bVSPairs = ms.ToArray()
        End Using

        mvarVSPairs = Convert.ToBase64String(bVSPairs)
    End Sub


    <JsonConstructor>
    Friend Sub New()
        ' Nothing to do.
    End Sub

    Friend Function GetDeviceClass() As Scheduler.Classes.DeviceClass

        Dim dv As DeviceClass
        dv = New DeviceClass

        dv.HSAdditionalDisplayData = mvarAddDisplayData
        dv.HSAddress = mvarAddress
        dv.HSAttention = mvarAttention
        dv.HSCode = mvarCode
        dv.HSRelationship = mvarRelationship
        dv.HSButtons = mvarbuttons
        dv.HSCan_Dim = mvarcan_dim
        dv.HSDevice_Type_String = mvardev_type_string
        dv.HSDeviceType = mvarDeviceType
        dv.HSdevString = mvarDevString
        dv.HSdevValue = mvarDevValue
        dv.HSImage = mvarImage
        dv.HSImageLarge = mvarImageLarge
        dv.HSInterface = mvarinterface
        dv.HSInterfaceInstance = mvarInterfaceInstance
        dv.HSLast_Change = mvarLastChange
        dv.HSLocation = mvarlocation
        dv.HSLocation2 = mvarlocation2
        dv.Misc = mvarmisc
        dv.HSName = mvarname
        dv.NewDevString = mvarNewDevString
        dv.NewDevValue = mvarNewDevValue
        dv.HSRef = mvarref
        dv.HSScaleText = mvarScaleText
        dv.SortCode = mvarSortCode
        dv.SortString = mvarSortString
        dv.SortTime = mvarSortTime
        dv.HSStatus_Support = mvarstatus_support
        dv.HSUserNote = mvarUserNote
        dv.HSScriptName = mvarScriptName
        dv.HSScriptFunc = mvarScriptFunc
        dv.HSStringSelected = mvarStringSelected
        dv.InvalidValue = mvarInvalidValue
        dv.HSUserAccess = mvarUserAccess
        dv.HSLinkedDevice = mvarLinkedDevice
        dv.HSVoiceCommand = mvarVoiceCommand
        dv.HistoryMode = mvarHistoryMode
        dv.HistoryDaysToKeep = mvarHistoryDaysToKeep
        dv.HistoryMinIntervalMs = mvarHistoryMinIntervalMs
        dv.Version = mvarVersion
        dv.ButtonScripts = mvarButtonScripts
        dv.DisplayIndex = mvarDisplayIndex
        dv.DisplayType = mvarDisplayType

        Dim bf As BinaryFormatter
        bf = New BinaryFormatter

        Try
            Using ms = New MemoryStream
                Dim bPlug As Byte() = Convert.FromBase64String(mvarPlugExtraData)
                ms.Write(bPlug, 0, bPlug.Length)
                ms.Seek(0, SeekOrigin.Begin)
                dv.HSPlugExtraData = TryCast(bf.Deserialize(ms), HomeSeerAPI.PlugExtraData.clsPlugExtraData)
            End Using
        Catch ex As Exception
            WriteMon(CStr(4), "Error deserializing PlugExtraData, device (" & dv.HSName & ") may be missing some plugin information: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        bf = New BinaryFormatter
        Using ms2 = New MemoryStream

            Dim bVGPairs() As Byte = Convert.FromBase64String(mvarVGPairs)
            ms2.Write(bVGPairs, 0, bVGPairs.Length)
            ms2.Seek(0, SeekOrigin.Begin)
            dv.VGPairs = TryCast(bf.Deserialize(ms2), clsVGPairs)
        End Using

        bf = New BinaryFormatter
        Using ms3 = New MemoryStream

            Dim bVSPairs() As Byte = Convert.FromBase64String(mvarVSPairs)
            ms3.Write(bVSPairs, 0, bVSPairs.Length)
            ms3.Seek(0, SeekOrigin.Begin)
            dv.VSPairs = TryCast(bf.Deserialize(ms3), clsVSPairs)
        End Using

        If mvarAssDevs Is Nothing OrElse mvarAssDevs.Count = 0 Then
            Return dv
        Else
            For Each ref As Integer In mvarAssDevs
                dv.HSAssociatedDevice_Add(ref)
            Next
            Return dv
        End If

    End Function

End Class
End Namespace
