' Holds one device record for the Scheduler in private fields: names, address, location, images,
' status pairs, flag bits, associated device refs and a parent/child relationship. Most values
' have an HS-prefixed member that reads or writes the field directly, and a companion taking an
' IHSApplication that picks its path through Local(). In local mode the companion uses the field.
' Otherwise it reads the host's copy of the same ref through GetDev and forwards writes to
' hs.DeviceProperty_* calls, falling back to the field when hs is Nothing or the lookup throws.
' Many setters queue the changed member's name for ChangedSetting_Process to drain into one
' comma-separated list. Reading HSRelationship can run FixRootRelationship, which infers and
' rewrites parent, child and standalone links across this device and the devices it references.
Option Strict On

Imports System.Collections.Generic
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums
Imports HomeSeerAPI.DeviceTypeInfo_m
Imports Scheduler.Classes.Model.Devices

Namespace Classes
''' <summary>
''' Marked Serializable, so every field, including the change-name queue and its in-process flag, is
''' part of the serialized state.
''' </summary>
<Serializable(), System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Public Class DeviceClass

    ''' <summary>
    ''' Extra display strings; stays Nothing until assigned, and both getters hand it back as is, so
    ''' callers have to allow for Nothing.
    ''' </summary>
    Private mvarAddDisplayData() As String
    Private mvarAddress As String = ""
    Private mvarAttention As String = ""
    Private mvarCode As String = ""
    ''' <summary>
    ''' Not_Set is the value FixRootRelationship treats as "infer from the association list" before
    ''' it checks anything else.
    ''' </summary>
    Private mvarRelationship As eRelationship = eRelationship.Not_Set
    ''' <summary>
    ''' Refs of associated devices, created on first use by the accessors. HSAssociatedDevice_Add
    ''' keeps out refs below 1 and duplicates, while FixRootRelationship and ClearAll swap in fresh
    ''' empty lists rather than clearing in place.
    ''' </summary>
    Private mvarAssDevs As List(Of Integer)
    Private mvarbuttons As String = ""
    Private mvarcan_dim As Boolean = False
    Private mvardev_type_string As String = ""
    ''' <summary>
    ''' Stays Nothing until HSDeviceType, DeviceType_Get or a setter fills it; the readers create a
    ''' default instance on demand.
    ''' </summary>
    Private mvarDeviceType As DeviceTypeInfo = Nothing
    Private mvarDevString As String = ""
    Private mvarDevValue As Double
    Private mvarImage As String = ""
    Private mvarImageLarge As String = ""
    Private mvarinterface As String = ""
    Private mvarInterfaceInstance As String = ""
    Private mvarLastChange As Date = Date.MinValue
    ''' <summary>
    ''' Starts at one day (1 day, 0 h, 0 min, 0 s, 0 ms); this class only stores and returns it and
    ''' never derives it from mvarLastChange.
    ''' </summary>
    Private mvarTimeSinceChange As TimeSpan = New TimeSpan(1, 0, 0, 0, 0)
    Private mvarlocation As String = ""
    Private mvarlocation2 As String = ""
    ''' <summary>
    ''' Bit flags read, set and cleared through And/Or masks by the dvMISC members; the constructor
    ''' turns on SHOW_VALUES.
    ''' </summary>
    Private mvarmisc As UInt32 = 0
    Private mvarname As String = ""
    ''' <summary>
    ''' mvarNewDevString, mvarNewDevValue and mvarNewStringOrValue are kept apart from the current
    ''' string and value; nothing in this class copies them across.
    ''' </summary>
    Private mvarNewDevString As String = ""
    Private mvarNewDevValue As Double
    Private mvarNewStringOrValue As Boolean
    Private mvarPlugExtraData As PlugExtraData.clsPlugExtraData = Nothing
    ''' <summary>
    ''' -1 until a ref is assigned. GetDev refuses refs below 1, so a remote read for an unassigned
    ''' device gets Nothing and the caller answers from its own field.
    ''' </summary>
    Private mvarref As Integer = -1
    Private mvarScaleText As String = ""
    Private mvarSortCode As String = ""
    Private mvarSortString As String = ""
    Private mvarSortTime As String = ""
    Private mvarstatus_support As Boolean
    Private mvarUserNote As String = ""
    ''' <summary>
    ''' Both pair collections are created in the constructor and recreated by their properties
    ''' whenever they are Nothing.
    ''' </summary>
    Private mvarVGPairs As clsVGPairs = Nothing
    Private mvarVSPairs As clsVSPairs = Nothing
    Private mvarScriptName As String = ""
    Private mvarScriptFunc As String = ""
    Private mvarStringSelected As Object = Nothing
    Private mvarInvalidValue As Boolean = False
    ''' <summary>
    ''' Defaults to "Any"; UserAccess(hs) also turns Nothing into "Any", whereas HSUserAccess turns
    ''' it into "".
    ''' </summary>
    Private mvarUserAccess As String = "Any"
    Private mvarLinkedDevice As Integer
    Private mvarVoiceCommand As String = ""
    Private mvarHistoryMode As eDeviceHistoryMode = eDeviceHistoryMode.None
    ''' <summary>
    ''' -1 is the lowest value the two history setters accept; anything smaller is raised to -1.
    ''' </summary>
    Private mvarHistoryDaysToKeep As Integer = -1
    Private mvarHistoryMinIntervalMs As Integer = -1

    Private mvarVersion As Double = 3.2
    Private mvarDisplayType As PriorityDisplayType = PriorityDisplayType.DISPLAY_NORMAL
    Private mvarDisplayIndex As Integer

    'the following are added by me for our purposes:
    Public InvalidValue As Boolean = False
    Public NEW_InvalidValue As Boolean = False

    ''' <summary>
    ''' Created in the constructor and again on demand by ButtonScripts and ButtonScriptsCount, so
    ''' neither of them hands out or counts a Nothing table.
    ''' </summary>
    Private mvarButtonScripts As Hashtable

#Region "Changed Setting Vars"
    ''' <summary>
    ''' Guards ChangedSetting_Process against a second drain while one is under way; the re-entrant
    ''' call returns "" at once.
    ''' </summary>
    Private SettingChanged_InProcess As Boolean
    ''' <summary>
    ''' Set to Now by ChangedSetting_Process when a drain finds the queue empty or returns a
    ''' non-empty list.
    ''' </summary>
    Public SettingChanged_Time As Date
    ''' <summary>
    ''' FIFO of member names queued by ChangedSetting. The same name can appear more than once, and
    ''' both ChangedSetting and its readers create the queue lazily.
    ''' </summary>
    Private SettingChanged_What As Queue
#End Region

#Region "HS Compatibility Properties"
    Public Property HSButtons() As String
        Get
            Return ""
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Default Public Property Buttons(ByVal hs As IHSApplication) As String
        Get
            Return ""
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' True only when gInHomeSeer exists and holds exactly one item; Nothing or any other count
    ''' sends every hs-taking member down its remote path.
    ''' </summary>
    Private Function Local() As Boolean
        If (gInHomeSeer Is Nothing) Then Return False
        If (gInHomeSeer.Count = 1) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the host's DeviceClass for dvRef, or Nothing when dvRef is below 1, hs is Nothing,
    ''' the host returns Nothing, or the call or cast throws. Callers chain a member straight onto
    ''' the result, so a Nothing here raises NullReferenceException inside their own Try, and they
    ''' then answer from their local field.
    ''' </summary>
    Private Function GetDev(ByVal dvRef As Integer, ByRef hs As IHSApplication) As DeviceClass
        Dim RetVal As DeviceClass = Nothing

        If (dvRef < 1) Then Return Nothing
        If (hs Is Nothing) Then Return Nothing
        Dim ret As Object = Nothing
        Try
            ret = hs.GetDeviceByRef(dvRef)
            ' CType throws if the host returns another type; the Catch turns that into Nothing as
            ' well.
            If (ret IsNot Nothing) Then RetVal = CType(ret, DeviceClass)
        Catch ex As Exception
            RetVal = Nothing
        End Try
        Return RetVal
    End Function

    Public Property Version() As Double
        Get
            Return mvarVersion
        End Get
        Set(ByVal value As Double)
            mvarVersion = value
        End Set
    End Property

    Public Property HSLinkedDevice() As Integer
        Get
            Return mvarLinkedDevice
        End Get
        Set(ByVal value As Integer)
            mvarLinkedDevice = value
        End Set
    End Property

    ''' <summary>
    ''' A remote read calls LinkedDevice(Nothing) on the host's copy. On that object the Nothing hs
    ''' selects its own field, so the answer comes from the host copy's field, or from this object's
    ''' field if the lookup fails.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Property LinkedDevice(ByVal hs As IHSApplication) As Integer
        Get
            If (Local()) Then
                Return mvarLinkedDevice
            End If

            If (hs Is Nothing) Then Return mvarLinkedDevice
            Try
                Return GetDev(mvarref, hs).LinkedDevice(Nothing)
            Catch ex As Exception
                Return mvarLinkedDevice
            End Try
        End Get
        Set(ByVal value As Integer)
            If (Local()) Then
                mvarLinkedDevice = value
            Else
                If (hs Is Nothing) Then Return
                ' Remote writes change only the host's copy and leave mvarLinkedDevice as it was;
                ' with a Nothing hs the write is dropped without error. No change name is queued
                ' on either path.
                hs.DeviceProperty_Int(mvarref, eDeviceProperty.Linked_Device, value)
            End If
        End Set
    End Property

    Public Property HSRef() As Integer
        Get
            Return mvarref
        End Get
        Set(ByVal value As Integer)
            mvarref = value
            ' Assigning through HSRef queues "Ref"; the local path of Ref(hs) sets the field
            ' without queuing.
            ChangedSetting("Ref")
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the local ref on every path, since this ref is the key every host call is
    ''' made with.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Ref(ByVal hs As IHSApplication) As Integer
        Get
            Return mvarref
        End Get
        Set(ByVal value As Integer)
            If (Local()) Then
                mvarref = value
            Else
                If (hs Is Nothing) Then Return
                ' The host is addressed by the current mvarref while value carries the new ref, so
                ' this object keeps the old ref afterwards.
                hs.DeviceProperty_Int(mvarref, eDeviceProperty.Ref, value)
            End If
        End Set
    End Property

    Public Property HSVoiceCommand() As String
        Get
            If (mvarVoiceCommand Is Nothing) Then mvarVoiceCommand = ""
            Return mvarVoiceCommand
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then
                mvarVoiceCommand = ""
            Else
                mvarVoiceCommand = value
            End If
        End Set
    End Property

    Public Property HistoryMode() As eDeviceHistoryMode
        Get
            Return mvarHistoryMode
        End Get
        Set(ByVal value As eDeviceHistoryMode)
            If mvarHistoryMode <> value Then
                mvarHistoryMode = value
            End If
        End Set
    End Property
    Public Property HistoryDaysToKeep() As Integer
        Get
            Return mvarHistoryDaysToKeep
        End Get
        Set(ByVal value As Integer)
            ' Example: -5 is raised to -1, while 0 and 30 are stored as given; the comparison
            ' after it skips the write when nothing changes.
            If value < -1 Then
                value = -1
            End If
            If mvarHistoryDaysToKeep <> value Then
                mvarHistoryDaysToKeep = value
            End If
        End Set
    End Property
    Public Property HistoryMinIntervalMs() As Integer
        Get
            Return mvarHistoryMinIntervalMs
        End Get
        Set(ByVal value As Integer)
            ' Same clamping as HistoryDaysToKeep: any value below -1 becomes -1.
            If value < -1 Then
                value = -1
            End If
            If mvarHistoryMinIntervalMs <> value Then
                mvarHistoryMinIntervalMs = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Nothing reads as "" on every path. The local path goes through HSVoiceCommand, and the
    ''' hs-Nothing and failure paths normalize the field before returning it.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Property VoiceCommand(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return HSVoiceCommand()
            End If

            If (hs Is Nothing) Then
                If (mvarVoiceCommand Is Nothing) Then mvarVoiceCommand = ""
                Return mvarVoiceCommand
            End If
            Try
                Return GetDev(mvarref, hs).VoiceCommand(Nothing)
            Catch ex As Exception
                If (mvarVoiceCommand Is Nothing) Then mvarVoiceCommand = ""
                Return mvarVoiceCommand
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                ' Only a real local change queues "VoiceCommand"; HSVoiceCommand itself never
                ' queues anything.
                If (mvarVoiceCommand <> value) Then
                    mvarVoiceCommand = value
                    ChangedSetting("VoiceCommand")
                End If
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.VoiceCommand, value)
            End If
        End Set
    End Property


    Public Property HSAttention() As String
        Get
            If (mvarAttention Is Nothing) Then mvarAttention = ""
            Return mvarAttention
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then
                mvarAttention = ""
            Else
                mvarAttention = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same routing as VoiceCommand. Local reads go through HSAttention, remote reads come from the
    ''' host's copy, and only a changed local value queues "Attention".
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Attention(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return HSAttention()
            End If

            If (hs Is Nothing) Then
                If (mvarAttention Is Nothing) Then mvarAttention = ""
                Return mvarAttention
            End If
            Try
                Return GetDev(mvarref, hs).Attention(Nothing)
            Catch ex As Exception
                If (mvarAttention Is Nothing) Then mvarAttention = ""
                Return mvarAttention
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                If (mvarAttention <> value) Then
                    mvarAttention = value
                    ChangedSetting("Attention")
                End If
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.Attention, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Queues "AdditionalDisplayData" on every assignment, even when the same array is assigned
    ''' again.
    ''' </summary>
    Public Property HSAdditionalDisplayData() As String()
        Get
            Return mvarAddDisplayData
        End Get
        Set(ByVal value As String())
            mvarAddDisplayData = value
            ChangedSetting("AdditionalDisplayData")
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property AdditionalDisplayData(ByVal hs As IHSApplication) As String()
        Get
            If (Local()) Then
                Return mvarAddDisplayData
            End If

            If (hs Is Nothing) Then Return mvarAddDisplayData
            Try
                Return GetDev(mvarref, hs).AdditionalDisplayData(Nothing)
            Catch ex As Exception
                Return mvarAddDisplayData
            End Try
        End Get
        Set(ByVal value As String())
            If (Local()) Then
                mvarAddDisplayData = value
                ChangedSetting("AdditionalDisplayData")
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_StrArray(mvarref, eDeviceProperty.AdditionalDisplayData, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raw address alone, without the code that HSAddress joins to it.
    ''' </summary>
    Public ReadOnly Property HSmvarAddress() As String
        Get
            If (mvarAddress Is Nothing) Then mvarAddress = ""
            Return mvarAddress
        End Get
    End Property

    ''' <summary>
    ''' Joins address and code: "A1" and "5" give "A1-5". A blank or whitespace-only code gives "A1"
    ''' alone, and a blank address gives "5" alone. The blank tests use Trim, but the returned parts
    ''' are not trimmed. The setter writes only mvarAddress, so reading back after a set can give
    ''' the joined form rather than the text assigned.
    ''' </summary>
    Public Property HSAddress() As String
        Get
            If (mvarAddress Is Nothing) Then mvarAddress = ""
            If (mvarCode Is Nothing) Then mvarCode = ""
            If (String.IsNullOrEmpty(mvarCode.Trim)) Then
                Return mvarAddress
            End If
            If (String.IsNullOrEmpty(mvarAddress.Trim)) Then
                Return mvarCode
            End If
            Return mvarAddress & "-" & mvarCode
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            ' VB string comparison treats Nothing as equal to "", so a Nothing field assigned ""
            ' counts as unchanged and stays Nothing until a getter normalizes it.
            If (mvarAddress <> value) Then
                mvarAddress = value
                ChangedSetting("Address")
            End If
        End Set
    End Property

    Public Property HSCode() As String
        Get
            If (mvarCode Is Nothing) Then mvarCode = ""
            Return mvarCode
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (mvarCode <> value) Then
                mvarCode = value
                ChangedSetting("Code")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The hs-Nothing and failure paths repeat HSAddress's joining rule inline, so that rule
    ''' appears three times here and once in HSAddress. The setter, like HSAddress, writes only the
    ''' address part.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Address(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return HSAddress()
            End If

            If (hs Is Nothing) Then
                If (mvarCode Is Nothing) Then mvarCode = ""
                If (mvarAddress Is Nothing) Then mvarAddress = ""
                If (String.IsNullOrEmpty(mvarCode.Trim)) Then
                    Return mvarAddress
                End If
                If (String.IsNullOrEmpty(mvarAddress.Trim)) Then
                    Return mvarCode
                End If
                Return mvarAddress & "-" & mvarCode
            End If
            Try
                Return GetDev(mvarref, hs).Address(Nothing)
            Catch ex As Exception
                If (mvarCode Is Nothing) Then mvarCode = ""
                If (mvarAddress Is Nothing) Then mvarAddress = ""
                If (String.IsNullOrEmpty(mvarCode.Trim)) Then
                    Return mvarAddress
                End If
                If (String.IsNullOrEmpty(mvarAddress.Trim)) Then
                    Return mvarCode
                End If
                Return mvarAddress & "-" & mvarCode
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                If (mvarAddress <> value) Then
                    mvarAddress = value
                    ChangedSetting("Address")
                End If
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.Address, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the code alone, without the address that Address and HSAddress put in front of it.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Code(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return HSCode()
            End If

            If (hs Is Nothing) Then
                If (mvarCode Is Nothing) Then mvarCode = ""
                Return mvarCode
            End If
            Try
                Return GetDev(mvarref, hs).Code(Nothing)
            Catch ex As Exception
                If (mvarCode Is Nothing) Then mvarCode = ""
                Return mvarCode
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                If (mvarCode <> value) Then
                    mvarCode = value
                    ChangedSetting("Code")
                End If
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.Code, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Local reads go through HSRelationship, so they may run FixRootRelationship. A remote read
    ''' returns the host copy's Relationship(Nothing), which takes the hs-Nothing path and yields
    ''' that copy's stored field.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Relationship(ByVal hs As IHSApplication) As eRelationship
        Get
            If (Local()) Then
                Return HSRelationship()
            End If

            If (hs Is Nothing) Then Return mvarRelationship
            Try
                Return GetDev(mvarref, hs).Relationship(Nothing)
            Catch ex As Exception
                Return mvarRelationship
            End Try
        End Get
        Set(ByVal value As eRelationship)
            If (Local()) Then
                If (mvarRelationship <> value) Then
                    mvarRelationship = value
                    ChangedSetting("Relationship")
                End If
            Else
                If (hs Is Nothing) Then Return
                ' The enum goes to DeviceProperty_Int as its integer value.
                hs.DeviceProperty_Int(mvarref, eDeviceProperty.Relationship, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' With gParentChildFixEnable set, every read first runs FixRootRelationship, which can change
    ''' this device's relationship and associations and those of devices it references. The setter
    ''' stores without queuing a change.
    ''' </summary>
    Public Property HSRelationship() As eRelationship
        Get
            If gParentChildFixEnable Then FixRootRelationship()
            Return mvarRelationship
        End Get
        Set(ByVal value As eRelationship)
            mvarRelationship = value
        End Set
    End Property
    ''' <summary>
    ''' Raw access with no repair step. FixRootRelationship reads and writes other devices through
    ''' it, so inspecting a device does not start that device's own repair.
    ''' </summary>
    Public Property HSRelationshipRaw() As eRelationship
        Get
            Return mvarRelationship
        End Get
        Set(ByVal value As eRelationship)
            mvarRelationship = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a ToArray copy, so edits to the returned array never reach the list; an empty list
    ''' gives an empty array, not Nothing.
    ''' </summary>
    Public ReadOnly Property HSAssociatedDevices() As Integer()
        Get
            If (mvarAssDevs Is Nothing) Then mvarAssDevs = New List(Of Integer)

            Return mvarAssDevs.ToArray

        End Get
    End Property

    ''' <summary>
    ''' The list is created before a path is chosen, so even a remote read leaves a non-Nothing list
    ''' behind.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public ReadOnly Property AssociatedDevices(ByVal hs As IHSApplication) As Integer()
        Get
            If (mvarAssDevs Is Nothing) Then mvarAssDevs = New List(Of Integer)

            If (Local()) Then
                Return mvarAssDevs.ToArray
            End If

            If (hs Is Nothing) Then Return mvarAssDevs.ToArray
            Try
                Return GetDev(mvarref, hs).AssociatedDevices(Nothing)
            Catch ex As Exception
                Return mvarAssDevs.ToArray
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Ignores refs below 1 and refs already present. With {12}, adding 12 leaves {12}, adding 15
    ''' gives {12, 15}, and adding 0 changes nothing. No change name is queued.
    ''' </summary>
    Public Sub HSAssociatedDevice_Add(ByVal dvRef As Integer)
        If (mvarAssDevs Is Nothing) Then mvarAssDevs = New List(Of Integer)
        If (dvRef < 1) Then Return
        If (mvarAssDevs.Count < 1) Then
            mvarAssDevs.Add(dvRef)
            Return
        End If

        Dim IsIn As Boolean = False

        For Each val As Integer In mvarAssDevs
            If (val = dvRef) Then
                IsIn = True
                Exit For
            End If
        Next
        If (IsIn = False) Then
            mvarAssDevs.Add(dvRef)
        End If

    End Sub

    Public Sub AssociatedDevice_Add(ByVal hs As IHSApplication, ByVal dvRef As Integer)
        If (Local()) Then
            HSAssociatedDevice_Add(dvRef)
            Return
        End If

        If (hs Is Nothing) Then Return
        hs.DeviceProperty_Int(mvarref, eDeviceProperty.AssociatedDevices_Add, dvRef)
    End Sub

    ''' <summary>
    ''' Reports 0 for a list that was never created, without creating it.
    ''' </summary>
    Public ReadOnly Property HSAssociatedDevices_Count() As Integer
        Get

            If (mvarAssDevs Is Nothing) Then Return 0

            Return mvarAssDevs.Count

        End Get
    End Property

    ''' <summary>
    ''' Unlike the other remote readers, a failed host lookup returns -1 here rather than the local
    ''' count, so -1 means the count could not be read.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public ReadOnly Property AssociatedDevices_Count(ByVal hs As IHSApplication) As Integer
        Get
            If (Local()) Then
                Return HSAssociatedDevices_Count()
            End If

            If (hs Is Nothing) Then
                If (mvarAssDevs Is Nothing) Then Return 0

                Return mvarAssDevs.Count
            End If
            Try
                Return GetDev(mvarref, hs).AssociatedDevices_Count(Nothing)
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Replaces the list with a new empty one; arrays handed out earlier are copies and keep their
    ''' contents.
    ''' </summary>
    Public Sub HSAssociatedDevice_ClearAll()
        mvarAssDevs = New List(Of Integer)

    End Sub

    Public Sub AssociatedDevice_ClearAll(ByVal hs As IHSApplication)
        If (Local()) Then
            HSAssociatedDevice_ClearAll()
            Return
        End If
        Dim ret As Integer
        If (hs Is Nothing) Then Return
        Try
            hs.DeviceProperty_Int(mvarref, eDeviceProperty.AssociatedDevices_ClearAll, ret)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Comma-joins refs in list order: {12, 15} gives "12,15", and Nothing or an empty list gives
    ''' "". The Trim test only tells the first item from the rest, since an Integer's text is never
    ''' blank.
    ''' </summary>
    Public ReadOnly Property HSAssociatedDevices_List() As String
        Get
            If (mvarAssDevs Is Nothing) Then Return ""
            If (mvarAssDevs.Count < 1) Then Return ""
            Dim RetVal As String = ""
            For Each val As Integer In mvarAssDevs
                If (String.IsNullOrEmpty(RetVal.Trim)) Then
                    RetVal = val.ToString
                Else
                    RetVal &= "," & val.ToString
                End If
            Next
            Return RetVal

        End Get
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public ReadOnly Property AssociatedDevices_List(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return (HSAssociatedDevices_List())
            End If

            If (hs Is Nothing) Then Return (HSAssociatedDevices_List())
            Try
                Return GetDev(mvarref, hs).AssociatedDevices_List(Nothing)
            Catch ex As Exception
                Return HSAssociatedDevices_List()
            End Try
        End Get
    End Property


    ''' <summary>
    ''' List.Remove drops only the first match and returns False without throwing when the ref is
    ''' absent. HSAssociatedDevice_Add refuses duplicates, so one call normally removes the ref
    ''' entirely.
    ''' </summary>
    Public Sub HSAssociatedDevice_Remove(ByVal dvRef As Integer)
        If (mvarAssDevs Is Nothing) Then mvarAssDevs = New List(Of Integer)
        If (dvRef < 1) Then Return
        If (mvarAssDevs.Count < 1) Then Return

        Try
            mvarAssDevs.Remove(dvRef)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub AssociatedDevice_Remove(ByVal hs As IHSApplication, ByVal dvRef As Integer)
        If (Local()) Then
            HSAssociatedDevice_Remove(dvRef)
            Exit Sub
        End If

        If (hs Is Nothing) Then Exit Sub
        Try
            hs.DeviceProperty_Int(mvarref, eDeviceProperty.AssociatedDevices_Remove, dvRef)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Queues "Can_Dim" only when the flag actually flips.
    ''' </summary>
    Public Property HSCan_Dim() As Boolean
        Get
            Return mvarcan_dim
        End Get
        Set(ByVal value As Boolean)
            If (mvarcan_dim <> value) Then
                mvarcan_dim = value
                ChangedSetting("Can_Dim")
            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Can_Dim(ByVal hs As IHSApplication) As Boolean
        Get
            If (Local()) Then
                Return HSCan_Dim
            End If

            If (hs Is Nothing) Then Return mvarcan_dim
            Try
                Return GetDev(mvarref, hs).Can_Dim(Nothing)
            Catch ex As Exception
                Return mvarcan_dim
            End Try
        End Get
        Set(ByVal value As Boolean)
            If (Local()) Then
                If (mvarcan_dim <> value) Then
                    mvarcan_dim = value
                    ChangedSetting("Can_Dim")
                End If
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_Boolean(mvarref, eDeviceProperty.Can_Dim, value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Queues "Dev_Type_String" on every assignment, whereas Device_Type_String(hs) queues only on
    ''' a change.
    ''' </summary>
    Public Property HSDevice_Type_String() As String
        Get
            If (String.IsNullOrEmpty(mvardev_type_string)) Then Return ""
            Return mvardev_type_string
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            mvardev_type_string = value
            ChangedSetting("Dev_Type_String")
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Device_Type_String(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return HSDevice_Type_String()
            End If

            If (hs Is Nothing) Then Return mvardev_type_string
            Try
                Return GetDev(mvarref, hs).Device_Type_String(Nothing)
            Catch ex As Exception
                Return mvardev_type_string
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                If (mvardev_type_string <> value) Then
                    mvardev_type_string = value
                    ChangedSetting("Dev_Type_String")
                End If
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.Device_Type_String, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Never returns Nothing: a missing value, whether read or assigned, becomes a new
    ''' DeviceTypeInfo marked No_API. Assigning Nothing still queues "DeviceType".
    ''' </summary>
    Public Property HSDeviceType() As DeviceTypeInfo
        Get
            If (mvarDeviceType Is Nothing) Then
                mvarDeviceType = New DeviceTypeInfo
                mvarDeviceType.Device_API = DeviceTypeInfo.eDeviceAPI.No_API
            End If
            Return mvarDeviceType
        End Get
        Set(ByVal value As DeviceTypeInfo)
            If (value Is Nothing) Then
                mvarDeviceType = New DeviceTypeInfo
                mvarDeviceType.Device_API = DeviceTypeInfo.eDeviceAPI.No_API
                ChangedSetting("DeviceType")
                Return
            End If

            mvarDeviceType = value
            ChangedSetting("DeviceType")
        End Set
    End Property

    ''' <summary>
    ''' Also fills a missing value, but with a bare DeviceTypeInfo whose Device_API is not set to
    ''' No_API as HSDeviceType does.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public ReadOnly Property DeviceType_Get(ByVal hs As IHSApplication) As DeviceTypeInfo
        Get
            If (mvarDeviceType Is Nothing) Then
                mvarDeviceType = New DeviceTypeInfo
            End If
            If (Local()) Then
                Return mvarDeviceType
            End If

            If (hs Is Nothing) Then Return mvarDeviceType
            Try
                Return GetDev(mvarref, hs).DeviceType_Get(Nothing)
            Catch ex As Exception
                Return mvarDeviceType
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Nothing becomes a bare DeviceTypeInfo before a path is chosen, so the host is never sent
    ''' Nothing.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public WriteOnly Property DeviceType_Set(ByVal hs As IHSApplication) As DeviceTypeInfo
        Set(ByVal value As DeviceTypeInfo)
            If (value Is Nothing) Then value = New DeviceTypeInfo
            If (Local()) Then
                mvarDeviceType = value
                ChangedSetting("DeviceType")
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_DevType(mvarref, eDeviceProperty.DeviceType, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Values that StringIsNullOrEmpty flags are stored as "". No change is queued, and
    ''' devString(hs) is read-only, so the current string changes only through this member.
    ''' </summary>
    Public Property HSdevString() As String
        Get
            Return mvarDevString
        End Get
        Set(ByVal value As String)
            If (StringIsNullOrEmpty(value)) Then value = ""
            mvarDevString = value
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public ReadOnly Property devString(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarDevString
            End If

            If (hs Is Nothing) Then Return mvarDevString
            Try
                Return GetDev(mvarref, hs).devString(Nothing)
            Catch ex As Exception
                Return mvarDevString
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Pending string kept apart from mvarDevString, with the same empty-value handling as
    ''' HSdevString.
    ''' </summary>
    Public Property NewDevString() As String
        Get
            Return mvarNewDevString
        End Get
        Set(ByVal value As String)
            If (StringIsNullOrEmpty(value)) Then value = ""
            mvarNewDevString = value
        End Set
    End Property


    ''' <summary>
    ''' Current numeric value. Like HSdevString it is written only through this HS member and queues
    ''' nothing.
    ''' </summary>
    Public Property HSdevValue() As Double
        Get
            Return mvarDevValue
        End Get
        Set(ByVal value As Double)
            mvarDevValue = value
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public ReadOnly Property devValue(ByVal hs As IHSApplication) As Double
        Get
            If (Local()) Then
                Return mvarDevValue
            End If

            If (hs Is Nothing) Then Return mvarDevValue
            Try
                Return GetDev(mvarref, hs).devValue(Nothing)
            Catch ex As Exception
                Return mvarDevValue
            End Try
        End Get
    End Property

    Public Property NewDevValue() As Double
        Get
            Return mvarNewDevValue
        End Get
        Set(ByVal value As Double)
            mvarNewDevValue = value
        End Set
    End Property

    ''' <summary>
    ''' Flag stored alongside NewDevString and NewDevValue; this class only holds it.
    ''' </summary>
    Public Property ChangedValueORString() As Boolean
        Get
            Return mvarNewStringOrValue
        End Get
        Set(ByVal value As Boolean)
            mvarNewStringOrValue = value
        End Set
    End Property

    ''' <summary>
    ''' The getter maps Nothing to "" without writing back to the field.
    ''' </summary>
    Public Property HSImage() As String
        Get
            If (String.IsNullOrEmpty(mvarImage)) Then Return ""
            Return mvarImage
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            ' The Is Nothing test is needed because VB compares Nothing equal to "": without it, a
            ' Nothing field assigned "" would stay Nothing and nothing would be queued.
            If (mvarImage Is Nothing) OrElse (mvarImage <> value) Then
                mvarImage = value
                ChangedSetting("Image")
            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Image(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarImage
            End If

            If (hs Is Nothing) Then Return mvarImage
            Try
                Return GetDev(mvarref, hs).Image(Nothing)
            Catch ex As Exception
                Return mvarImage
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                If (mvarImage <> value) Then
                    mvarImage = value
                    ChangedSetting("Image")
                End If
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.Image, value)
            End If
        End Set
    End Property

    Public Property HSImageLarge() As String
        Get
            If (String.IsNullOrEmpty(mvarImageLarge)) Then Return ""
            Return mvarImageLarge

        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (mvarImageLarge Is Nothing) OrElse (mvarImageLarge <> value) Then
                mvarImageLarge = value
                ' CheckSmallDeviceImage runs with this device after the field is updated and
                ' before "ImageLarge" is queued, and is skipped while gStartingUp is set.
                ' ImageLarge(hs) on its local path sets the field without this call.
                If Not gStartingUp Then CheckSmallDeviceImage(Me)
                ChangedSetting("ImageLarge")

            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property ImageLarge(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarImageLarge
            End If
            If (hs Is Nothing) Then Return mvarImageLarge
            Try
                Return GetDev(mvarref, hs).ImageLarge(Nothing)
            Catch ex As Exception
                Return mvarImageLarge
            End Try

        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                If (mvarImageLarge <> value) Then
                    mvarImageLarge = value
                    ChangedSetting("ImageLarge")
                End If
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.ImageLarge, value)
            End If
        End Set
    End Property


    Public Property HSInterface() As String
        Get
            If (mvarinterface Is Nothing) Then mvarinterface = ""

            Return mvarinterface

        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            ' Same Nothing-aware comparison as HSImage, so a Nothing field is always replaced and
            ' "Interface" queued.
            If (mvarinterface Is Nothing) OrElse (mvarinterface <> value) Then
                mvarinterface = value
                ChangedSetting("Interface")
            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property [Interface](ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarinterface
            End If

            If (hs Is Nothing) Then Return mvarinterface
            Try
                Return GetDev(mvarref, hs).[Interface](Nothing)
            Catch ex As Exception
                Return mvarinterface
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                ' Goes through HSInterface, so its change test and the queued "Interface" entry
                ' apply on this path too.
                HSInterface = value
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.[Interface], value)
            End If
        End Set
    End Property

    Public Property HSInterfaceInstance() As String
        Get
            Return mvarInterfaceInstance

        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (mvarInterfaceInstance <> value) Then
                mvarInterfaceInstance = value
                ChangedSetting("InterfaceInstance")
            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property InterfaceInstance(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarInterfaceInstance
            End If

            If (hs Is Nothing) Then Return mvarInterfaceInstance
            Try
                Return GetDev(mvarref, hs).InterfaceInstance(Nothing)
            Catch ex As Exception
                Return mvarInterfaceInstance
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                ' The local path queues "InterfaceInstance" on every set, while
                ' HSInterfaceInstance queues only on a change.
                mvarInterfaceInstance = value
                ChangedSetting("InterfaceInstance")
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.InterfaceInstance, value)
            End If
        End Set
    End Property


    Public Property HSTimeSinceChange() As TimeSpan
        Get
            Return mvarTimeSinceChange
        End Get
        Set(ByVal value As TimeSpan)
            mvarTimeSinceChange = value
        End Set
    End Property

    Public Property HSLast_Change() As Date
        Get
            Return mvarLastChange
        End Get
        Set(ByVal value As Date)
            mvarLastChange = value
        End Set
    End Property

    ''' <summary>
    ''' Local sets store the date without queuing a change; remote sets go to the host through
    ''' DeviceProperty_Date.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Last_Change(ByVal hs As IHSApplication) As Date
        Get
            If (Local()) Then
                Return mvarLastChange
            End If

            If (hs Is Nothing) Then Return mvarLastChange
            Try
                Return GetDev(mvarref, hs).Last_Change(Nothing)
            Catch ex As Exception
                Return mvarLastChange
            End Try
        End Get
        Set(ByVal value As Date)
            If (Local()) Then
                mvarLastChange = value
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_Date(mvarref, eDeviceProperty.Last_Change, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the name untrimmed, unlike the two location setters.
    ''' </summary>
    Public Property HSName() As String
        Get
            If (mvarname Is Nothing) Then mvarname = ""
            Return mvarname
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            Dim NewValue As String = value
            If (mvarname <> NewValue) Then
                mvarname = NewValue
                ChangedSetting("Name")
            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Name(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarname
            End If

            If (hs Is Nothing) Then Return mvarname
            Try
                Return GetDev(mvarref, hs).Name(Nothing)
            Catch ex As Exception
                Return mvarname
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                ' Goes through HSName, so only a changed name queues "Name".
                HSName = value
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.Name, value)
            End If
        End Set
    End Property

    Public Property HSLocation() As String
        Get
            If (mvarlocation Is Nothing) Then mvarlocation = ""
            Return mvarlocation

        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            ' Trims before comparing, so " Kitchen " and "Kitchen" count as the same location and
            ' the second assignment queues nothing.
            Dim NewValue As String = value.Trim
            If (mvarlocation <> NewValue) Then
                mvarlocation = NewValue
                ChangedSetting("Location")
            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Location(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarlocation
            End If

            If (hs Is Nothing) Then Return mvarlocation
            Try
                Return GetDev(mvarref, hs).Location(Nothing)
            Catch ex As Exception
                Return mvarlocation
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            ' Trimmed before the path is chosen, so the host also receives the trimmed text.
            value = value.Trim
            If (Local()) Then
                HSLocation = value
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.Location, value)
            End If
        End Set
    End Property

    Public Property HSLocation2() As String
        Get
            If (mvarlocation2 Is Nothing) Then mvarlocation2 = ""
            Return mvarlocation2
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            Dim NewValue As String = value.Trim
            If (mvarlocation2 <> NewValue) Then
                mvarlocation2 = NewValue
                ChangedSetting("Location2")
            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Location2(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarlocation2
            End If

            If (hs Is Nothing) Then Return mvarlocation2
            Try
                Return GetDev(mvarref, hs).Location2(Nothing)
            Catch ex As Exception
                Return mvarlocation2
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            ' Same trimming as Location(hs); the local path goes through HSLocation2 for its
            ' change test.
            value = value.Trim
            If (Local()) Then
                HSLocation2 = value
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.Location2, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter creates an empty clsPlugExtraData when the field is Nothing; the setter stores
    ''' Nothing as given and queues nothing.
    ''' </summary>
    Public Property HSPlugExtraData() As PlugExtraData.clsPlugExtraData
        Get
            If (mvarPlugExtraData Is Nothing) Then mvarPlugExtraData = New PlugExtraData.clsPlugExtraData

            Return mvarPlugExtraData
        End Get
        Set(ByVal value As PlugExtraData.clsPlugExtraData)
            mvarPlugExtraData = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike HSPlugExtraData, this reader does not create a missing object, so it can return
    ''' Nothing after Nothing was assigned.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public ReadOnly Property PlugExtraData_Get(ByVal hs As IHSApplication) As PlugExtraData.clsPlugExtraData
        Get
            If (Local()) Then
                Return mvarPlugExtraData
            End If

            If (hs Is Nothing) Then Return mvarPlugExtraData
            Try
                Return GetDev(mvarref, hs).PlugExtraData_Get(Nothing)
            Catch ex As Exception
                Return mvarPlugExtraData
            End Try
        End Get
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public WriteOnly Property PlugExtraData_Set(ByVal hs As IHSApplication) As PlugExtraData.clsPlugExtraData
        Set(ByVal value As PlugExtraData.clsPlugExtraData)
            If (Local()) Then
                mvarPlugExtraData = value
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_PlugData(mvarref, eDeviceProperty.PlugExtraData, value)
            End If
        End Set
    End Property

    Public Property HSScaleText() As String
        Get
            If (mvarScaleText Is Nothing) Then
                mvarScaleText = ""
                Return mvarScaleText
            End If
            Return mvarScaleText
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (mvarScaleText <> value) Then
                mvarScaleText = value
                ChangedSetting("ScaleText")
            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property ScaleText(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarScaleText
            End If

            If (hs Is Nothing) Then Return mvarScaleText
            Try
                Return GetDev(mvarref, hs).ScaleText(Nothing)
            Catch ex As Exception
                Return mvarScaleText
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                ' The local path stores without a change test or queue entry, while HSScaleText
                ' queues "ScaleText" on a change.
                mvarScaleText = value
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.ScaleText, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Queues "ScriptName" on every assignment; ScriptName(hs) queues only on a change.
    ''' </summary>
    Public Property HSScriptName() As String
        Get
            If (mvarScriptName Is Nothing) Then mvarScriptName = ""
            Return mvarScriptName

        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            mvarScriptName = value
            ChangedSetting("ScriptName")
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property ScriptName(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return HSScriptName()
            End If

            If (hs Is Nothing) Then
                If (mvarScriptName Is Nothing) Then mvarScriptName = ""
                Return mvarScriptName
            End If
            Try
                Return GetDev(mvarref, hs).ScriptName(Nothing)
            Catch ex As Exception
                If (mvarScriptName Is Nothing) Then mvarScriptName = ""
                Return mvarScriptName
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                If (mvarScriptName <> value) Then
                    mvarScriptName = value
                    ChangedSetting("ScriptName")
                End If
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.ScriptName, value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Queues "ScriptFunc" on every assignment; ScriptFunc(hs) queues only on a change.
    ''' </summary>
    Public Property HSScriptFunc() As String
        Get
            If (mvarScriptFunc Is Nothing) Then mvarScriptFunc = ""
            Return mvarScriptFunc

        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            mvarScriptFunc = value
            ChangedSetting("ScriptFunc")
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property ScriptFunc(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return HSScriptFunc()
            End If

            If (hs Is Nothing) Then
                If (mvarScriptFunc Is Nothing) Then mvarScriptFunc = ""
                Return mvarScriptFunc
            End If
            Try
                Return GetDev(mvarref, hs).ScriptFunc(Nothing)
            Catch ex As Exception
                If (mvarScriptFunc Is Nothing) Then mvarScriptFunc = ""
                Return mvarScriptFunc
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                If (mvarScriptFunc <> value) Then
                    mvarScriptFunc = value
                    ChangedSetting("ScriptFunc")
                End If
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.ScriptFunc, value)
            End If
        End Set
    End Property

    Public Property SortCode() As String
        Get
            Return mvarSortCode
        End Get
        Set(ByVal value As String)
            mvarSortCode = value
        End Set
    End Property

    Public Property SortString() As String
        Get
            Return mvarSortString
        End Get
        Set(ByVal value As String)
            mvarSortString = value
        End Set
    End Property

    Public Property SortTime() As String
        Get
            Return mvarSortTime
        End Get
        Set(ByVal value As String)
            mvarSortTime = value
        End Set
    End Property

    ''' <summary>
    ''' Queues "Status_Support" on every assignment, whether the flag changed or not.
    ''' </summary>
    Public Property HSStatus_Support() As Boolean
        Get
            Return mvarstatus_support
        End Get
        Set(ByVal value As Boolean)
            mvarstatus_support = value
            ChangedSetting("Status_Support")
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property Status_Support(ByVal hs As IHSApplication) As Boolean
        Get
            If (Local()) Then
                Return mvarstatus_support
            End If

            If (hs Is Nothing) Then Return mvarstatus_support
            Try
                Return GetDev(mvarref, hs).Status_Support(Nothing)
            Catch ex As Exception
                Return mvarstatus_support
            End Try
        End Get
        Set(ByVal value As Boolean)
            If (Local()) Then
                mvarstatus_support = value
                ChangedSetting("Status_Support")
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_Boolean(mvarref, eDeviceProperty.Status_Support, value)
            End If
        End Set
    End Property

    Public Property HSStringSelected() As Object
        Get
            Return mvarStringSelected
        End Get
        Set(ByVal value As Object)
            mvarStringSelected = value
        End Set
    End Property

    ''' <summary>
    ''' The getter ignores hs and returns the local field on every path, so it never reflects the
    ''' host's copy.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Property StringSelected(ByVal hs As IHSApplication) As Object
        Get
            Return mvarStringSelected
        End Get
        Set(ByVal value As Object)
            If (Local()) Then
                mvarStringSelected = value
            Else
                If (hs Is Nothing) Then Return
                ' Only a String or a one-dimensional String array is forwarded to the host; a
                ' value of any other type is dropped without error.
                If (TypeOf (value) Is String) Then
                    hs.DeviceProperty_String(mvarref, eDeviceProperty.StringSelected, Convert.ToString(value))
                Else
                    If (TypeOf (value) Is String()) Then
                        hs.DeviceProperty_StrArray(mvarref, eDeviceProperty.StringSelected, DirectCast(value, String()))
                    End If
                End If
            End If
        End Set
    End Property

    Public Property HSUserNote() As String
        Get
            Return mvarUserNote
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (mvarUserNote <> value) Then
                mvarUserNote = value
                ChangedSetting("UserNote")
            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property UserNote(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarUserNote
            End If

            If (hs Is Nothing) Then Return mvarUserNote
            Try
                Return GetDev(mvarref, hs).UserNote(Nothing)
            Catch ex As Exception
                Return mvarUserNote
            End Try
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                ' The local path stores without a change test and queues nothing, unlike
                ' HSUserNote.
                mvarUserNote = value
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.UserNote, value)
            End If
        End Set
    End Property

    Public Property HSUserAccess() As String
        Get
            Return mvarUserAccess
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (mvarUserAccess <> value) Then
                mvarUserAccess = value
                ChangedSetting("UserAccess")
            End If
        End Set
    End Property

    <System.Reflection.Obfuscation(Exclude:=True)> Public Property UserAccess(ByVal hs As IHSApplication) As String
        Get
            If (Local()) Then
                Return mvarUserAccess
            End If

            If (hs Is Nothing) Then Return mvarUserAccess
            Try
                Return GetDev(mvarref, hs).UserAccess(Nothing)
            Catch ex As Exception
                Return mvarUserAccess
            End Try
        End Get
        Set(ByVal value As String)
            ' Nothing becomes "Any" here but "" in HSUserAccess.
            If (value Is Nothing) Then value = "Any"
            If (Local()) Then
                mvarUserAccess = value
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.UserAccess, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Never returns Nothing: a missing collection is created on read, and assigning Nothing
    ''' installs a new empty one. Neither path queues a change.
    ''' </summary>
    Public Property VGPairs() As clsVGPairs
        Get
            If (mvarVGPairs Is Nothing) Then mvarVGPairs = New clsVGPairs
            Return mvarVGPairs

        End Get
        Set(ByVal value As clsVGPairs)
            If (value Is Nothing) Then
                mvarVGPairs = New clsVGPairs
                Return
            End If
            mvarVGPairs = value
        End Set
    End Property

    ''' <summary>
    ''' Same on-demand creation as VGPairs; HSOLD_values writes every pair it parses through this
    ''' property.
    ''' </summary>
    Public Property VSPairs() As clsVSPairs
        Get
            If (mvarVSPairs Is Nothing) Then mvarVSPairs = New clsVSPairs
            Return mvarVSPairs

        End Get
        Set(ByVal value As clsVSPairs)
            If (value Is Nothing) Then
                mvarVSPairs = New clsVSPairs
                Return
            End If
            mvarVSPairs = value
        End Set
    End Property

    ''' <summary>
    ''' Parses a packed status list into VSPairs. Entries are split on Chr(1), and MidString with
    ''' the Chr(2) delimiter takes field 1 as the text and field 2 as the value. A leading "~" makes
    ''' a Status-only pair, "*" a Control-only pair, and anything else a pair for both. Example:
    ''' "~Off" &amp; Chr(2) &amp; "0" adds a Status pair "Off" for value 0.
    ''' </summary>
    Public WriteOnly Property HSOLD_values() As String
        Set(ByVal value As String)
            Try
                ' Nothing or empty input leaves VSPairs untouched.
                If StringIsNullOrEmpty(value) Then Return

                Dim pairs() As String = Split(value, Chr(1))
                Dim ss As String
                Dim pp As String
                Dim pair As HomeSeerAPI.VSVGPairs.VSPair
                Dim RangeStart As Double
                Dim RangeEnd As Double
                For ctr As Integer = 0 To UBound(pairs)
                    If Not StringIsNullOrEmpty(pairs(ctr)) Then
                        ' Each entry has its own Try, so a malformed entry is skipped and the
                        ' following entries are still parsed.
                        Try
                            ss = MidString(pairs(ctr), 1, Chr(2))
                            pp = MidString(pairs(ctr), 2, Chr(2))
                            If ss.Trim.StartsWith("~") Then
                                VSPairs.GetPairByValue(Val(pp.Trim), ePairStatusControl.Status)
                                pair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
                                ' Leading spaces are trimmed before Substring(1) drops the marker,
                                ' so " ~Off" yields "Off".
                                ss = ss.TrimStart(New Char() {" "c})
                                ss = ss.Substring(1)
                            Else
                                If ss.Trim.StartsWith("*") Then
                                    VSPairs.GetPairByValue(Val(pp.Trim), ePairStatusControl.Control)
                                    pair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Control)
                                    ss = ss.TrimStart(New Char() {" "c})
                                    ss = ss.Substring(1)
                                Else
                                    VSPairs.GetPairByValue(Val(pp.Trim), ePairStatusControl.Both)
                                    pair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Both)
                                End If
                            End If
                            ' A "..." in the value marks a range: "Dim" & Chr(2) & "1...99" gives
                            ' a Both pair from 1 to 99 with 0 decimals. Val reads each side's
                            ' leading number, so "low...high" gives 0 to 0.
                            If pp.Contains("...") Then
                                RangeStart = Val(MidString(pp, 1, "...").Trim)
                                RangeEnd = Val(MidString(pp, 2, "...").Trim)
                                pair.PairType = VSVGPairs.VSVGPairType.Range
                                pair.Status = ss.Trim
                                pair.RangeStart = RangeStart
                                pair.RangeEnd = RangeEnd
                                pair.RangeStatusDecimals = 0
                            Else
                                pair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                pair.Status = ss.Trim
                                ' Val reads the leading number only, so "5 %" stores 5 and
                                ' non-numeric text stores 0.
                                pair.Value = Val(pp.Trim)
                            End If
                            VSPairs.SetValue(pair)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Locally runs the HSOLD_values parser; remotely sends the packed string unparsed to the host.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public WriteOnly Property OLD_Values(ByVal hs As IHSApplication) As String
        Set(ByVal value As String)
            If (value Is Nothing) Then value = ""
            If (Local()) Then
                HSOLD_values = value
            Else
                If (hs Is Nothing) Then Return
                hs.DeviceProperty_String(mvarref, eDeviceProperty.OLD_Values, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning the whole mask queues "Misc" even when the value is unchanged, unlike dvMISC_Set
    ''' and dvMISC_Clear.
    ''' </summary>
    Public Property Misc() As UInt32
        Get
            Dim RetVal As UInt32 = mvarmisc

            Return RetVal
        End Get
        Set(ByVal value As UInt32)
            mvarmisc = value
            ChangedSetting("Misc")
        End Set
    End Property

    ''' <summary>
    ''' Tests whether any bit of the flag is set: with mvarmisc = 5 and a flag of 4, 5 And 4 = 4, so
    ''' True; a flag of 2 gives 0, so False.
    ''' </summary>
    Public Function dvMISC_Check(ByVal Misc As dvMISC) As Boolean
        If (mvarmisc And CUInt(Misc)) <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The remote answer is the host copy's MISC_Check with a Nothing hs, which tests that copy's
    ''' own bits.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Function MISC_Check(ByVal hs As IHSApplication, ByVal Misc As dvMISC) As Boolean
        If (Local()) Then
            Return dvMISC_Check(Misc)
        End If

        If (hs Is Nothing) Then Return dvMISC_Check(Misc)
        Try
            Return GetDev(mvarref, hs).MISC_Check(Nothing, Misc)
        Catch ex As Exception
            Return dvMISC_Check(Misc)
        End Try
    End Function

    ''' <summary>
    ''' Returns early when none of the flag's bits are set, so a clear that changes nothing queues
    ''' no "Misc". Example: with mvarmisc = 5, clearing 4 leaves 1 and queues "Misc", while clearing
    ''' 2 returns at once.
    ''' </summary>
    Public Sub dvMISC_Clear(ByVal MISC As dvMISC)
        If (mvarmisc And (Not CUInt(MISC))) = mvarmisc Then Return
        mvarmisc = mvarmisc And (Not CUInt(MISC))
        ChangedSetting("Misc")
    End Sub

    ''' <summary>
    ''' Remote clear and set send the flag to the host and leave the local mask as it was.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True)> Public Sub MISC_Clear(ByVal hs As IHSApplication, ByVal MISC As dvMISC)
        If (Local()) Then
            dvMISC_Clear(MISC)
            Return
        End If

        If (hs Is Nothing) Then Return
        hs.DeviceProperty_dvMISC(mvarref, eDeviceProperty.MISC_Clear, MISC)
    End Sub

    ''' <summary>
    ''' Mirror of dvMISC_Clear: with mvarmisc = 5, setting 4 changes nothing and returns, while
    ''' setting 2 gives 7 and queues "Misc".
    ''' </summary>
    Public Sub dvMISC_Set(ByVal MISC As dvMISC)
        If (mvarmisc Or CUInt(MISC)) = mvarmisc Then Return
        mvarmisc = mvarmisc Or CUInt(MISC)
        ChangedSetting("Misc")
    End Sub

    <System.Reflection.Obfuscation(Exclude:=True)> Public Sub MISC_Set(ByVal hs As IHSApplication, ByVal MISC As dvMISC)
        If (Local()) Then
            dvMISC_Set(MISC)
            Return
        End If

        If (hs Is Nothing) Then Return
        hs.DeviceProperty_dvMISC(mvarref, eDeviceProperty.MISC_Set, MISC)
    End Sub

#End Region

    ''' <summary>
    ''' Returns a parent only when exactly one associated ref exists. It is looked up in
    ''' DeviceListSync under "K" plus the ref, so ref 42 gives key "K42". Zero or several refs give
    ''' Nothing, and so does any exception from the lookup or the cast.
    ''' </summary>
    Public Function HSGetParent() As DeviceClass
        Dim RetVal As DeviceClass = Nothing
        If (mvarAssDevs Is Nothing) Then Return Nothing
        If (mvarAssDevs.Count < 1) Then Return Nothing
        If (mvarAssDevs.Count > 1) Then Return Nothing
        Try
            RetVal = CType(DeviceListSync("K" & mvarAssDevs(0).ToString), DeviceClass)
        Catch ex As Exception
            RetVal = Nothing
        End Try
        Return RetVal

    End Function

    ''' <summary>
    ''' Blank or whitespace-only names are ignored; every other call enqueues, so repeated changes
    ''' to one member queue its name repeatedly.
    ''' </summary>
    Public Sub ChangedSetting(ByVal What As String)
        If String.IsNullOrEmpty(What) OrElse String.IsNullOrEmpty(What.Trim) Then Exit Sub
        If (SettingChanged_What Is Nothing) Then SettingChanged_What = New Queue
        SettingChanged_What.Enqueue(What)
    End Sub

    ''' <summary>
    ''' Drains the queue into one comma-separated string in arrival order. ChangedSetting("Name")
    ''' followed by ChangedSetting("Location") yields "Name,Location", and a second call then
    ''' returns "". Duplicates are kept, so two name changes give "Name,Name".
    ''' </summary>
    Public Function ChangedSetting_Process() As String
        ' A call made while a drain is running returns "" and leaves the queue to the running
        ' drain.
        If SettingChanged_InProcess Then Return ""
        SettingChanged_InProcess = True
        If SettingChanged_What Is Nothing Then
            SettingChanged_What = New Queue
        End If

        If SettingChanged_What.Count = 0 Then
            SettingChanged_Time = Now
            SettingChanged_InProcess = False
            Return ""
        End If
        Dim tmps As String = ""
        Dim tmpAll As String = ""

        Try
            Do While SettingChanged_What.Count > 0
                Try
                    ' A non-String item makes CType throw; the inner Catch drops that item and the
                    ' loop goes on.
                    tmps = CType(SettingChanged_What.Dequeue, String)
                    If (tmps Is Nothing) Then Continue Do
                    If (String.IsNullOrEmpty(tmps)) Then Continue Do
                    If (String.IsNullOrEmpty(tmps.Trim)) Then Continue Do
                    ' The length test tells the first name from the rest, so no leading comma
                    ' appears.
                    If (tmpAll.Length < 1) Then
                        tmpAll = tmps
                    Else
                        tmpAll &= "," & tmps
                    End If
                Catch ex As Exception
                End Try
            Loop
        Catch ex As Exception
        End Try
        If (tmpAll IsNot Nothing) AndAlso (tmpAll.Length > 0) Then
            SettingChanged_Time = Now
            SettingChanged_InProcess = False
            Return tmpAll
        End If
        ' Reached only if every dequeued item was dropped; the flag is cleared, but
        ' SettingChanged_Time keeps its earlier value.
        SettingChanged_InProcess = False
        Return ""
    End Function

    ''' <summary>
    ''' Creates the queue if needed, so a device that never recorded a change reports 0 rather than
    ''' failing.
    ''' </summary>
    Public Function ChangedSetting_Count() As Integer
        If SettingChanged_What Is Nothing Then SettingChanged_What = New Queue
        Return SettingChanged_What.Count
    End Function

    Public Property ButtonScripts() As Hashtable
        Get
            If Me.mvarButtonScripts Is Nothing Then
                Me.mvarButtonScripts = New Hashtable
            End If
            Return Me.mvarButtonScripts
        End Get
        Set(ByVal value As Hashtable)
            ' Assigning Nothing installs an empty table, so ButtonScripts never returns Nothing.
            If value Is Nothing Then value = New Hashtable
            Me.mvarButtonScripts = value
        End Set
    End Property

    ''' <summary>
    ''' Creates the table when it is missing, so such a device reports a count of 0.
    ''' </summary>
    Public ReadOnly Property ButtonScriptsCount() As Integer
        Get
            If Me.mvarButtonScripts Is Nothing Then
                Me.mvarButtonScripts = New Hashtable
            End If
            Return Me.mvarButtonScripts.Count
        End Get
    End Property

#Region "DashboardSetting"
    Public Property DisplayType As PriorityDisplayType
        Get
            Return Me.mvarDisplayType
        End Get
        Set(value As PriorityDisplayType)
            Me.mvarDisplayType = value
        End Set
    End Property

    Public Property DisplayIndex As Integer
        Get
            Return Me.mvarDisplayIndex
        End Get
        Set(value As Integer)
            Me.mvarDisplayIndex = value
        End Set
    End Property
#End Region

#Region "Create/Destroy"
    ''' <summary>
    ''' Creates the pair collections, the button-script table and the plug data up front, then turns
    ''' on SHOW_VALUES through dvMISC_Set. A new device can therefore start with a "Misc" entry
    ''' already queued.
    ''' </summary>
    Public Sub New()
        mvarVSPairs = New clsVSPairs
        mvarVGPairs = New clsVGPairs
        mvarButtonScripts = New Hashtable
        dvMISC_Set(dvMISC.SHOW_VALUES)
        mvarPlugExtraData = New PlugExtraData.clsPlugExtraData
    End Sub

#End Region

    ''' <summary>
    ''' Works in two stages. First, a Not_Set relationship is inferred from the association list.
    ''' Then the resulting value, new or stored, is checked against the referenced devices, and this
    ''' device's list, its relationship, or an associated device's relationship and list may be
    ''' rewritten. Each decision is logged through WriteMon, and an exception is reported while
    ''' leaving earlier changes in place.
    ''' </summary>
    Private Sub FixRootRelationship()
        'relationship shudve been set (not 0)
        'if not, then try to determine it
        'if set to device parent: shudve no associated child features or none with our ID in their list of parent ids
        'if set to standalone legacy device: shudve no associated child features or associated devices
        'if set to associated child feature: shudve a single associatd device reference as our id and for that target device, shudve that associated feature as a single device in that lists associated features

        Try
            ' Example: refs {3, 8} make this Parent_Root at once. A single ref 3 whose device is
            ' Parent_Root makes this Child, one whose device is Child makes this Parent_Root, and
            ' a ref of 0 or a device not found gives Standalone.
            If (Me.mvarRelationship = eRelationship.Not_Set) Then
                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " has an unknown relationship, attempting to determine type", "", 0, "HomeSeer", 0, True)
                If (Me.mvarAssDevs IsNot Nothing AndAlso Me.mvarAssDevs.Count > 1) Then
                    'legacy device with more than one feature
                    Me.mvarRelationship = eRelationship.Parent_Root
                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as Device", "", 0, "HomeSeer", 0, True)
                ElseIf (Me.mvarAssDevs IsNot Nothing AndAlso Me.mvarAssDevs.Count = 1) Then
                    Dim RefField As Integer = Me.mvarAssDevs(0)
                    If (RefField > 0) Then
                        Dim testdev As DeviceClass = Global_Utils.GetDeviceByRef(RefField)
                        If (testdev IsNot Nothing) Then
                            ' If the referenced device is Standalone or Not_Set, neither branch
                            ' runs and this device stays Not_Set, which the checks below log as an
                            ' unknown relationship.
                            If (testdev.HSRelationshipRaw = eRelationship.Parent_Root) Then
                                'legacy device with one feature
                                Me.mvarRelationship = eRelationship.Child
                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as feature", "", 0, "HomeSeer", 0, True)
                            ElseIf (testdev.HSRelationshipRaw = eRelationship.Child) Then
                                'device with one feature
                                Me.mvarRelationship = eRelationship.Parent_Root
                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as Device", "", 0, "HomeSeer", 0, True)
                            End If
                        Else
                            'either a standalon legacy device with 1 feature that references an invalid feature or 
                            'a device child, but with an invalid device ref. if we treat as a legacy device, it shud
                            'correct when and if the actual child is fixed.
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as standalone legacy device", "", 0, "HomeSeer", 0, True)
                            ' The single ref stays in the list, so the
                            ' Standalone-with-associations check further down runs in this same
                            ' call and empties it, since the device it points to was not found.
                            Me.mvarRelationship = eRelationship.Standalone
                        End If
                    Else
                        'either a standalon legacy device with 1 feature that references an invalid feature or 
                        'a device child, but with an invalid device ref. if we treat as a legacy device, it shud
                        'correct when and if the actual child is fixed.
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as standalone legacy device", "", 0, "HomeSeer", 0, True)
                        ' Likewise the ref of 0 or less stays listed here and is removed by the
                        ' Standalone check further down in this call.
                        Me.mvarRelationship = eRelationship.Standalone
                    End If
                Else
                    'we dont reference anyone, do a search for other devices that reference us. there are events that might not get 
                    'set/fixed until the RA plugin starts after HS starts.
                    Dim devEnum As New clsDeviceEnumeration
                    ' Scans every device the enumerator yields for one whose associations contain
                    ' this device's ref.
                    devEnum = Global_Utils.DV_Request(DeviceList_Request.Get_Enumerator, "")
                    Dim hit As Boolean = False
                    Try
                        If (devEnum IsNot Nothing) Then
                            Do Until devEnum.Finished
                                Dim d As DeviceClass = devEnum.GetNext
                                If (d IsNot Nothing) Then
                                    ' Only a Parent_Root referrer makes this Child and has its ref
                                    ' added to this list; referrers with any other relationship
                                    ' are logged and ignored. Each further Parent_Root referrer is
                                    ' added too, so the list can end with several refs.
                                    If (d.HSAssociatedDevices IsNot Nothing) AndAlso (d.HSAssociatedDevices.Contains(Me.HSRef)) Then
                                        If (d.HSRelationshipRaw = eRelationship.Parent_Root) Then
                                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was marked as standalone but we found a device (" & d.HSRef.ToString & "), so marking as feature", "", 0, "HomeSeer", 0, True)
                                            Me.mvarRelationship = eRelationship.Child
                                            '====================================================
                                            'ensure that the device relationship refers to us in its AssociatedDevices
                                            If (Me.mvarAssDevs Is Nothing) OrElse Not (Me.mvarAssDevs.Contains(d.HSRef)) Then
                                                Me.HSAssociatedDevice_Add(d.HSRef)
                                                WriteMon("DEV-FEA FIX", "Device " & d.HSRef.ToString & " has been added to us as a device reference in associated features", "", 0, "HomeSeer", 0, True)
                                            End If
                                            '====================================================
                                            If (hit) Then
                                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was marked as standalone but we found multiple devices, which is incorrect, marking as feature anyway", "", 0, "HomeSeer", 0, True)
                                            End If
                                            hit = True
                                        Else
                                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was marked as standalone and we found another device that references us, but its not a device parent! ERROR!", "", 0, "HomeSeer", 0, True)
                                        End If
                                    End If
                                End If
                            Loop
                        End If
                    Catch ex As Exception
                        ' An enumeration error goes only to the console; referrers found before it
                        ' still count, and with none found the device becomes Standalone below.
                        Console.WriteLine("Error checking all devices for a device parent: " & ex.Message)
                    End Try
                    If Not (hit) Then
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was set as UNSET, now set as standalone device since no device parent was found and it does not contain any associated features", "", 0, "HomeSeer", 0, True)
                        Me.mvarRelationship = eRelationship.Standalone
                    End If
                End If
            End If

            ' Runs for a relationship just inferred above as well as for a stored one, so a
            ' freshly set Parent_Root is checked in the same call.
            If (Me.mvarRelationship = eRelationship.Parent_Root) Then
                ' Only a Nothing list demotes to Standalone; an empty list keeps Parent_Root, and
                ' the loop below then does nothing.
                If (Me.mvarAssDevs Is Nothing) Then
                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as standalone device", "", 0, "HomeSeer", 0, True)
                    Me.mvarRelationship = eRelationship.Standalone
                Else
                    'it is a device parent, make sure all associated devices are set as features and reference us as their device parent
                    For Each assRef In Me.mvarAssDevs
                        Dim dontadd As Boolean = False
                        If (assRef > 0) Then
                            Dim devevt As DeviceClass = Global_Utils.GetDeviceByRef(assRef)
                            If (devevt IsNot Nothing) Then
                                ' dontadd ends True when the associated device is Child with zero
                                ' refs, one ref to another device, or several refs, or when it is
                                ' Parent_Root. A Child that lists only this device, and a
                                ' Standalone or Not_Set device, are left as they are.
                                If (devevt.HSRelationshipRaw = eRelationship.Child) Then
                                    'they are set as a device child, make sure they ONLY reference us
                                    If (devevt.HSAssociatedDevices Is Nothing) Then
                                        'child with no parent ref, must add a parent ref
                                        dontadd = True
                                    ElseIf (devevt.HSAssociatedDevices.Count = 1) Then
                                        'they are set as a device child with 1 parent ref, make sure we are it
                                        If (devevt.HSAssociatedDevices(0) <> Me.mvarref) Then
                                            'they do not point to us even though we are set as their parent
                                            dontadd = True
                                        End If
                                    Else
                                        'they point to more than one device
                                        dontadd = True
                                    End If
                                ElseIf (devevt.HSRelationshipRaw = eRelationship.Parent_Root) Then
                                    'a parent, cant be both root and child
                                    dontadd = True
                                End If
                                ' The associated device is rewritten through its raw setter and
                                ' list methods, so no change names are queued on it and its own
                                ' repair does not run. Example: if this is ref 10 and device 4 is
                                ' Child listing {7}, device 4 becomes Child listing {10}.
                                If (dontadd = True) Then
                                    'this device truly only references us, make sure they are set as features
                                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as feature and the device parent has been added as a single associated device", "", 0, "HomeSeer", 0, True)
                                    devevt.HSRelationshipRaw = eRelationship.Child
                                    devevt.HSAssociatedDevice_ClearAll()
                                    devevt.HSAssociatedDevice_Add(Me.mvarref)
                                End If
                            End If
                        End If
                    Next
                End If
            ElseIf (Me.mvarRelationship = eRelationship.Standalone And ((Me.mvarAssDevs IsNot Nothing) AndAlso (Me.mvarAssDevs.Count > 0))) Then
                'so we think we are standalone legacy device, but if any devices reference us and or we reference them, we are a child
                '=================================================================================
                'if we only reference one device:
                '  if we are standalone legacy, then it is the reference we have as the device parent, that they reference us back and that they are/will be marked as a parent
                '     if not then we are just standalone with a bad reference
                '=================================================================================
                'otherwise more than one reference
                '=================================================================================
                '        if they are all a parent and have a reference back to us, then we are truly a child
                '        else standalone with a bad reference
                If (Me.mvarAssDevs.Count = 1) Then
                    ' With one reference, the target must list us back, and then this device takes
                    ' the opposite of the target's relationship. Our list is emptied, and we stay
                    ' Standalone, in three cases: the target lists us but is neither Child nor
                    ' Parent_Root, the target does not list us or is missing, or the ref is 0 or less.
                    Dim RefField As Integer = Me.mvarAssDevs(0)
                    If (RefField > 0) Then
                        Dim testdev As DeviceClass = Global_Utils.GetDeviceByRef(RefField)
                        ' Example: this is ref 10 listing {4}. If device 4 lists {10, 11} and is
                        ' Parent_Root, this becomes Child; if device 4 lists only {11}, this
                        ' device's list is emptied.
                        If (testdev IsNot Nothing) AndAlso (testdev.HSAssociatedDevices IsNot Nothing) AndAlso (testdev.HSAssociatedDevices.Count > 0) Then
                            Dim hit As Boolean = False
                            For Each RefField2 In testdev.HSAssociatedDevices
                                If (RefField2 = Me.HSRef) Then
                                    hit = True
                                    Exit For
                                End If
                            Next
                            If (hit) Then
                                Dim testdev_child As DeviceClass = Global_Utils.GetDeviceByRef(RefField)
                                If (testdev_child IsNot Nothing) Then
                                    If (testdev_child.HSRelationshipRaw = eRelationship.Child) Then
                                        Me.mvarRelationship = eRelationship.Parent_Root
                                    ElseIf (testdev_child.HSRelationshipRaw = eRelationship.Parent_Root) Then
                                        Me.mvarRelationship = eRelationship.Child
                                    Else
                                        'neither, so will have to treat ourselves as a device parent
                                        Me.mvarAssDevs = New List(Of Integer)
                                    End If
                                End If
                            Else
                                'we found no valid parent candidate OR child
                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device but has features, removing features", "", 0, "HomeSeer", 0, True)
                                Me.mvarAssDevs = New List(Of Integer)
                            End If
                        Else
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device and associated device does not reference us, removing feature", "", 0, "HomeSeer", 0, True)
                            Me.mvarAssDevs = New List(Of Integer)
                        End If
                    Else
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device and associated device ref is 0, removing feature", "", 0, "HomeSeer", 0, True)
                        Me.mvarAssDevs = New List(Of Integer)
                    End If
                Else
                    ' Every referenced device has to exist and list exactly this device. Refs {7,
                    ' 9} with both listing {10} give Parent_Root, while 9 listing {3} or {10, 3}
                    ' ends the scan and leaves this Standalone with its list unchanged.
                    Dim allmychildren As Boolean = True
                    For Each ref1 In Me.mvarAssDevs
                        Dim d As DeviceClass = Global_Utils.GetDeviceByRef(ref1)
                        If (d IsNot Nothing) AndAlso (d.HSAssociatedDevices IsNot Nothing) AndAlso (d.HSAssociatedDevices.Count = 1) Then
                            If (d.HSAssociatedDevices(0) <> Me.HSRef) Then
                                allmychildren = False
                                Exit For
                            Else
                                allmychildren = True
                            End If
                        Else
                            allmychildren = False
                            Exit For
                        End If
                    Next
                    If (allmychildren) Then
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device but has multiple associated features that reference this device, so setting as device parent", "", 0, "HomeSeer", 0, True)
                        Me.mvarRelationship = eRelationship.Parent_Root
                    End If
                End If
            ElseIf (Me.mvarRelationship = eRelationship.Standalone) Then
                'we actually have no type not devs

            ElseIf (Me.mvarRelationship = eRelationship.Child) Then
                'double check that we DO have a valid relationship. if not set as a legacy device
                If (Me.mvarAssDevs IsNot Nothing) Then
                    ' A Child with several refs is promoted to Parent_Root without the Parent_Root
                    ' checks, which already ran earlier in this call; they run on a later read of
                    ' HSRelationship.
                    If (Me.mvarAssDevs.Count > 1) Then
                        'is set as a feature but references more than one device, might be a legacy device with too many features
                        'since we have already tried to change legacy device to root parent (if required), might be legacy device with
                        'too many features, so making it a legacy device without any features??
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but references more than one device, might acually be a device parent, setting as device parent and will check during second pass", "", 0, "HomeSeer", 0, True)
                        Me.mvarRelationship = eRelationship.Parent_Root
                    ElseIf (Me.mvarAssDevs.Count = 1) Then
                        ' The parent is only checked for listing this device back; its own
                        ' relationship is not examined. In every Standalone outcome of this branch
                        ' the association list is kept as it was.
                        Dim devparent As DeviceClass = Global_Utils.GetDeviceByRef(Me.mvarAssDevs(0))
                        If (devparent IsNot Nothing) Then
                            Dim hit As Boolean = False
                            For Each refid In devparent.HSAssociatedDevices
                                If (refid = Me.HSRef) Then
                                    hit = True
                                    Exit For
                                End If
                            Next
                            If (hit = False) Then
                                'we are a child, and we actually reference a device parent, but it does NOT reference us back,
                                'so must not be a feature
                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but the associated device parent does not reference this feature, so setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                                Me.mvarRelationship = eRelationship.Standalone
                            End If
                        Else
                            'we are a child, and we reference a single device that is NOT a device parent, so it must NOT be a 
                            'valid parent, so we can not be its child
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but does not reference a valid device parent, so setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                            Me.mvarRelationship = eRelationship.Standalone
                        End If
                    Else
                        'we are a child, but we do not reference anyone at all
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but does not referenc any device parent, setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                        Me.mvarRelationship = eRelationship.Standalone
                    End If
                Else
                    'we are a child, but we do not reference anyone at all
                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but does not referenc any device parent, setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                    Me.mvarRelationship = eRelationship.Standalone
                End If
            Else
                ' Reached for a relationship still Not_Set after inference, or any other enum
                ' value; it is logged and left unchanged.
                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " has an unknown relationship type! Type: " & Me.mvarRelationship.ToString, "", 0, "HomeSeer", 0, True)
            End If
        Catch ex As Exception
            ' Reported three ways: to the message log, the console and WriteMon. Changes made
            ' before the exception are not undone.
            Dim ErrString As String = "Error in FixRootRelationship: " & ex.Message
            WriteMessage(ErrString, MessageType.Error_)
            Console.WriteLine(ErrString)
            WriteMon("DEV-FEA FIX", "Error: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub
End Class
End Namespace
