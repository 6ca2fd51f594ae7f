' Event action that sets one or more devices to chosen commands, can optionally write a device
' string, and can first wait for a delay. The state is the devices OrderedDictionary, which maps
' the key K plus the device reference to a clsDevAction, together with delay and a bit-flag word.
' BuildUI renders the editor through DeviceListFiltered and CommandListFiltered. Their control ids
' carry the action's unique suffix, a row number and _dvRef plus the reference, and ProcessPostUI
' decodes those ids from the posted form to rebuild devices from scratch. FormatUI and FormatUIBS
' render read-only summaries, ActionConfigured validates the entries, and the DV helpers and
' controlsbyref let other code read and edit the collection directly.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Web
Imports System.Text
Imports System.Runtime.Serialization
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports HomeSeerAPI.Enums

Namespace Classes
''' <summary>
''' Serializable, so the action can be stored by binary serialization as well as through the Json
''' attributes on its members. Because devices is marked OptionalField, a stream written before that
''' field existed still loads, but it leaves devices as Nothing. That is why most methods here
''' replace or check devices for Nothing before using it.
''' </summary>
<Serializable()> _
Public Class EvACT_DEVICE
    Implements EvAct_BASE
    ''' <summary>
    ''' Backing store for evRef. Inside this class it is read only when the advanced-mode button is
    ''' built.
    ''' </summary>
    Private mvarevref As Integer
    ''' <summary>
    ''' Backing store for Action_Order. The class stores it and does not use it in any of its own
    ''' logic.
    ''' </summary>
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bit-flag word exposed through Misc and changed by Misc_Set and Misc_Clear. ActionConfigured
    ''' writes the ACTION_CONFIGURED bit here each time it is read.
    ''' </summary>
    Private mvar_aMisc As UInt32
    ''' <summary>
    ''' Backing store for UIMessage. Both accessors keep it from being Nothing when it is read
    ''' through the property.
    ''' </summary>
    Private mvarMessage As String = ""
    Private mvarActionAdvanced As Boolean

    'Version 2
    <OptionalField(VersionAdded:=2)>
    Public devices As New Collections.Specialized.OrderedDictionary
    <JsonIgnore()>
    Public work_device As Integer

    'Delay can be used to delay the actual execution of the device action.  Default without delay is Zero Seconds
    Public delay As New TimeSpan(0)

    ''' <summary>
    ''' Excluded from Json output. Both accessors turn Nothing into an empty string, so callers can
    ''' append the message without a null check.
    ''' </summary>
    <JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' A binary-deserialized instance does not run field initializers, so the field can
            ' still be Nothing at this point even though it is declared with "".
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property

    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            ' Fixed display name for this kind of action. It does not depend on the configured
            ' devices.
            Return "Control a Device"
        End Get
    End Property

    ''' <summary>
    ''' Returns True when any bit of CheckMisc is also set in the flag word. For example, flags 0101
    ''' tested against 0100 give a nonzero And, so True; tested against 0010 they give zero, so
    ''' False.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If (mvar_aMisc And CheckMisc) Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    ''' <summary>
    ''' Sets the given bits with Or and leaves every other bit as it was.
    ''' </summary>
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = (mvar_aMisc Or Misc)
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' Clears the given bits by And-ing with their complement. For example, 0111 And Not 0010
        ' leaves 0101.
        mvar_aMisc = (mvar_aMisc And (Not Misc))
    End Sub

    ''' <summary>
    ''' Raw access to the whole flag word. The setter replaces every bit at once, including
    ''' ACTION_CONFIGURED.
    ''' </summary>
    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal value As UInt32)
            mvar_aMisc = value
        End Set
    End Property

    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            evRef = mvarevref
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property

    ''' <summary>
    ''' With DefaultValue 0 and IgnoreAndPopulate, Json.NET leaves the property out of the output
    ''' when it is 0. It assigns 0 when the property is missing from the input.
    ''' </summary>
    <DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            'This property is used to determine the order in which this action will be executed by the event
            Action_Order = mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            'This property is used to determine the order in which this action will be executed by the event
            mvaraction_order = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed type tag that marks this action as the device-control kind.
    ''' </summary>
    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_DEVICE
        End Get
    End Property

    ''' <summary>
    ''' The getter returns True whatever is assigned, and the setter discards its value. So every
    ''' test of ActionAdvancedMode in this class takes the advanced path: the clear hint and the
    ''' device-string text boxes are rendered, and the advanced-mode button is not.
    ''' </summary>
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Walks devices in order and stops at the first entry that has a reference below 1, a device
    ''' DeviceExists no longer finds, or an empty ControlLabel. Entries that are Nothing are passed
    ''' over. A Nothing or empty collection also gives False. Reading the property has a side
    ''' effect: the result is written into the ACTION_CONFIGURED flag.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get

            '********************************************************************************
            'The routine will verify if the plug-in action has been properly configured.
            '


            Dim ret As Boolean = True
            Dim DVA As clsDevAction = Nothing
            If devices IsNot Nothing Then
                If devices.Count > 0 Then
                    For i As Integer = 0 To devices.Count - 1
                        ' Indexing an OrderedDictionary with an Integer reads by position, not by
                        ' key. The loop therefore visits entries in insertion order.
                        DVA = CType(devices(i), clsDevAction)
                        If DVA IsNot Nothing Then
                            If DVA.dvRef < 1 Then
                                ret = False
                                Exit For
                            End If

                            'Verify that the device still exists
                            If Not DeviceExists(DVA.dvRef) Then
                                ret = False
                                Exit For
                            End If
                            ' A label is required because ProcessPostUI records the chosen command
                            ' as its label. A device that was picked without choosing a command is
                            ' left with an empty label and fails this check.
                            If StringIsNullOrEmpty(DVA.ControlLabel) Then
                                ret = False
                                Exit For
                            End If
                        End If
                    Next i
                Else
                    ret = False ' no devices actually configured
                End If
            Else
                ret = False
            End If
            ' Mirrors the result into the flag word. MiscCheck(ACTION_CONFIGURED) therefore
            ' reflects the last time this property was read, not the current contents of devices.
            If ret = True Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If

            ActionConfigured = ret

            '
            'The routine will verify if the plug-in action has been properly configured.
            '********************************************************************************
        End Get
    End Property

    ''' <summary>
    ''' Builds the editor HTML in two passes. The first pass copies valid entries into KeyedD under
    ''' a display key. The second pass gives each entry a row with a device drop list, then either a
    ''' color picker or a command drop list, then a device-string text box. After the rows come a
    ''' drop list for adding one more device and the delay picker. Any exception is logged and its
    ''' message is appended to the partial HTML instead of being thrown.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        'sUnique is a unique identifier that is pasted to the end of any objects that could possibly
        'repeat like lists and checkboxes

        Dim s As New StringBuilder
        Dim IsColorCtrl As Boolean 'v6.22 Added for color cntrl events

        Dim dev As DeviceClass = Nothing
        Dim DVA As clsDevAction = Nothing
        ' Holds the same entries as devices in the same insertion order, keyed by display name
        ' plus reference. OrderedDictionary does not sort, so row order follows devices.
        Dim KeyedD As New Collections.Specialized.OrderedDictionary
        Dim s1 As String = ""
        ' References that already have a row. DeviceListFiltered receives this list so later rows
        ' and the add-device list do not offer those devices again.
        Dim Exclusion_List As New List(Of Integer)

        Try

            Dim id As Integer
            Dim lstdev As clsJQuery.jqDropList = Nothing


            ' Replaces a collection that a binary load left as Nothing, so the loops below can
            ' run.
            If devices Is Nothing Then devices = New Collections.Specialized.OrderedDictionary

            If devices.Count > 0 Then

                For i As Integer = 0 To devices.Count - 1

                    DVA = Nothing
                    ' An entry of some other type fails the cast, is treated as Nothing, and gets
                    ' no row.
                    Try
                        DVA = CType(devices(i), clsDevAction)
                    Catch ex As Exception
                        DVA = Nothing
                    End Try

                    If DVA IsNot Nothing Then
                        If DVA.dvRef >= 1 Then

                            dev = Nothing
                            Try
                                ' DeviceListSL is looked up with K plus the reference, the same
                                ' key form that devices uses.
                                dev = CType(DeviceListSL("K" & DVA.dvRef.ToString), DeviceClass)
                            Catch ex As Exception
                                dev = Nothing
                            End Try
                            ' A device that is no longer found still gets a row. Its key is a run
                            ' of underscores followed by the reference, so reference 57 gives the
                            ' underscores followed by 57.
                            If dev Is Nothing Then
                                s1 = "______________" & DVA.dvRef.ToString
                            Else
                                s1 = DeviceName(dev, False, False, False) & " _" & DVA.dvRef.ToString
                            End If

                            ' OrderedDictionary.Add throws on a duplicate key. The reference
                            ' suffix keeps keys distinct as long as devices holds each reference
                            ' once, which its own K keys ensure.
                            KeyedD.Add(s1, DVA)
                        End If
                    End If

                Next

            End If


            If KeyedD IsNot Nothing Then
                If KeyedD.Count > 0 Then

                    ' Because ActionAdvancedMode returns True, this hint is rendered once above
                    ' the rows whenever at least one row exists.
                    If ActionAdvancedMode Then
                        s.Append(HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                        s.Append("Use 'clear' in the Set Display field to CLEAR the current device string setting.<br>" & vbCrLf & vbCrLf)
                        s.Append("</font>" & vbCrLf)
                    End If

                    For i As Integer = 0 To KeyedD.Count - 1

                        DVA = Nothing
                        Try
                            DVA = CType(KeyedD(i), clsDevAction)
                        Catch ex As Exception
                            DVA = Nothing
                        End Try

                        If DVA IsNot Nothing Then
                            If DVA.dvRef >= 1 Then


                                ' id numbers the rows from 1. It is embedded in every control id
                                ' of the row, so controls stay distinct when one action shows
                                ' several devices.
                                id += 1

                                'get a list of devices (never include a list of devices that have already been seleted
                                'Also don't put a device in the list if it has already been selected
                                lstdev = DeviceListFiltered(sUnique, id, DVA.dvRef, True, Exclusion_List)
                                ' The reference is added only after the call. That keeps the row's
                                ' own device in its own list while the devices of earlier rows are
                                ' left out.
                                Exclusion_List.Add(DVA.dvRef)

                                ' DeviceListFiltered returns Nothing when the row's own device
                                ' cannot be listed, for example because it is gone or has no
                                ' controls. That sends the row to the message branch below.
                                If lstdev IsNot Nothing AndAlso lstdev.items IsNot Nothing AndAlso lstdev.items.Count > 0 Then
                                    s.Append(lstdev.Build)
                                    s.Append(" ")
                                    lstdev = Nothing

                                    Dim c As List(Of CAPIControl)
                                    Dim cc As CAPIControl = Nothing
                                    Dim i11 As Integer
                                    dev = Nothing
                                    Try
                                        dev = CType(DeviceListSL("K" & DVA.dvRef.ToString), DeviceClass)
                                    Catch ex As Exception
                                        dev = Nothing
                                    End Try
                                    IsColorCtrl = False
                                    ' Only the first control is inspected. A device whose first
                                    ' control is a color picker gets a picker instead of a command
                                    ' list.
                                    c = CAPIGetAllControls(dev, True)
                                    If Not c Is Nothing Then
                                        cc = c.Item(0)
                                        If Not cc Is Nothing Then
                                            If cc.ControlType = CAPIControlType.Color_Picker Then
                                                'It's a color control so output the color picker object
                                                i11 = Convert.ToInt32(DVA.ControlValue)
                                                ' This id begins with ActionCommandList, the same as
                                                ' the command list, so both post under that name.
                                                ' They differ only by ccp here versus ccc in
                                                ' CommandListFiltered, which ProcessPostUI tests in
                                                ' the decoded control's Additional text to read a
                                                ' hex color instead of a label.
                                                Dim psuedoColorControl As New clsJQuery.jqColorPicker("ActionCommandList" & sUnique & "_ccp" & id.ToString & "_dvRef" & dev.HSRef.ToString, "Events", 8, i11.ToString("X6"))
                                                psuedoColorControl.submitForm = True
                                                s.Append(psuedoColorControl.Build)
                                                IsColorCtrl = True
                                            End If
                                        End If
                                    End If

                                    If IsColorCtrl = False Then
                                        ' The stored ControlLabel is passed in so the matching
                                        ' command is preselected when the page is drawn again.
                                        lstdev = CommandListFiltered(sUnique, id, DVA.dvRef, DVA.ControlLabel)
                                        If lstdev IsNot Nothing AndAlso lstdev.items IsNot Nothing AndAlso lstdev.items.Count > 0 Then
                                            s.Append(lstdev.Build)
                                        Else
                                            s.Append("(No Control Options)")
                                        End If
                                    End If
                                Else
                                    'This error should never be executed, but just in case
                                    dev = Nothing
                                    Try
                                        dev = CType(DeviceListSL("K" & DVA.dvRef.ToString), DeviceClass)
                                    Catch ex As Exception
                                        dev = Nothing
                                    End Try

                                    If dev IsNot Nothing Then
                                        s.Append(DeviceName(dev, False, False, False) & " does not support the selected command." & vbCrLf)
                                    Else
                                        s.Append("Device with ref=" & DVA.dvRef.ToString & " is no longer in the system. " & vbCrLf)
                                    End If
                                End If

                                If ActionAdvancedMode Then
                                    s.Append("<br>Set Device String to:")
                                    ' The id uses ccc plus the row number, then _dvRef plus the
                                    ' reference. ProcessPostUI reads the reference back from the
                                    ' text after _dvRef.
                                    Dim tb As New clsJQuery.jqTextBox("ActionStringSet" & sUnique & "_ccc" & id.ToString & "_dvRef" & DVA.dvRef.ToString, "text", DVA.dvString, "Events", 40, True)
                                    s.Append(tb.Build())
                                End If

                                s.Append("<br>" & vbCrLf)
                            End If
                        End If

                    Next

                    ' The add-device list passes Count 0 and dvRef 0, so its id has no _dvRef.
                    ' dvRef_Required is False, so the list is returned without a preselected
                    ' device. DeviceListFiltered returns either no items or a blank item plus at
                    ' least one device, so this greater-than-1 test and the greater-than-0 test
                    ' below accept the same lists.
                    lstdev = DeviceListFiltered(sUnique, 0, 0, False, Exclusion_List)
                    If lstdev IsNot Nothing Then
                        If lstdev.items IsNot Nothing Then
                            If lstdev.items.Count > 1 Then
                                s.Append(lstdev.Build)
                            End If
                        End If
                    End If

                Else

                    ' With no rows the exclusion list is empty, so every device that has controls
                    ' and is not already in devices is offered.
                    lstdev = DeviceListFiltered(sUnique, 0, 0, False, Exclusion_List)
                    If lstdev IsNot Nothing Then
                        If lstdev.items IsNot Nothing Then
                            If lstdev.items.Count > 0 Then s.Append(lstdev.Build)
                        End If
                    End If

                End If

            End If


            ' The picker id includes sUnique so ProcessPostUI can match its value to this action.
            ' The picker starts at the stored delay.
            Dim wcDelay As New clsJQuery.jqTimeSpanPicker("DeviceActionDelay" & sUnique, "After Waiting:", "Events", False)
            wcDelay.defaultTimeSpan = delay
            wcDelay.showDays = True
            wcDelay.showSeconds = True
            wcDelay.submitForm = True

            s.Append("<br>" & vbCrLf & vbCrLf)
            s.Append(wcDelay.Build)


            s.Append("<br>" & vbCrLf)

            If (Not ActionAdvancedMode) Then
                s.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            s.Append("Exception in (Action Name)/Build UI: " & ex.Message)
        End Try
        Return s.ToString
    End Function

    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI


        '*************************************************************************************************************
        'data will be URL Decoded but will contain the entire post string of name value pairs regarding the trigger
        'Return any error or a blank string for success

        '**********************************************
        'Process the post back data
        '
        '  *Add any device based nay2way actions to the Action_Devices collection if they are not already there
        '  also update all the information if necessary
        '  *Add any other data to the trigger that is important and not submitted via an html object that has a unique ID
        '**********************************************

        '*************************************************************************************************************

        If StringIsNullOrEmpty(Data) Then Return ""

        Dim s As New StringBuilder
        Dim col As Collections.Specialized.NameValueCollection
        Dim key As String
        Dim sValue As String
        Dim c_info As eventsPageBuilder.EventWebControlInfo

        ' Working set keyed by K plus the reference. Its insertion order becomes the new order of
        ' devices when the method finishes.
        Dim KeyedD As New Collections.Specialized.OrderedDictionary
        ' References the user asked to remove in this post. Command and string fields that arrive
        ' later for those references are ignored.
        Dim KeyedNumeric As New Collections.SortedList
        Dim DVA As clsDevAction = Nothing

        Try
            ' ParseQueryString splits the posted name=value pairs and URL-decodes both names and
            ' values.
            col = HttpUtility.ParseQueryString(Data)

            If Not col Is Nothing Then
                If col.Count > 0 Then

                    Dim i As Integer
                    Dim Dev_Ref As Integer
                    For i = 0 To col.Count - 1

                        'Get a key
                        key = col.GetKey(i)
                        sValue = col(key).Trim

                        If Not StringIsNullOrEmpty(key) Then
                            ' The id field identifies the page item rather than a control of this
                            ' action, so it is skipped.
                            If key.Trim <> "id" Then

                                ' Decodes a control id into its name, the trigger-or-action id and
                                ' extra text. Fields that belong to other actions fail the
                                ' ActionID test and are ignored.
                                c_info = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                                If c_info.Decoded Then
                                    If c_info.TriggerORActionID = ActionID Then


                                        Select Case c_info.Name_or_ID
                                            ' A device was picked, either in a row's own list or
                                            ' in the add-device list.
                                            Case "ActionDeviceList"
                                                'user has selected a device from the list
                                                Try
                                                    ' Val reads a leading number and gives 0 for text
                                                    ' that has none, so the blank choice becomes 0. The
                                                    ' -1 and -2 values that DeviceListFiltered emits
                                                    ' stay negative, so all three take the removal
                                                    ' branch.
                                                    Dev_Ref = CInt(Val(sValue.Trim))
                                                Catch ex As Exception
                                                    Dev_Ref = -1
                                                End Try
                                                ' A positive value adds the chosen device as a new
                                                ' entry with an empty label. If that reference is
                                                ' already in KeyedD, the earlier entry is kept
                                                ' unchanged.
                                                If Dev_Ref > 0 Then
                                                    'This is a new device action that originates from the drop box list 'Group and Device Selectors' 
                                                    If Not KeyedD.Contains("K" & Dev_Ref.ToString) Then
                                                        ' Every entry created here is a new object, so
                                                        ' ControlValue keeps its -10000 default unless a
                                                        ' color is picked later in the same post.
                                                        DVA = New clsDevAction
                                                        DVA.dvRef = Dev_Ref
                                                        KeyedD.Add("K" & Dev_Ref.ToString, DVA)
                                                    End If
                                                Else
                                                    'The device list box must have been set to 
                                                    'Get the device reference, process the action and exit the function
                                                    If key.Contains("_dvRef") Then

                                                        Dim tmp as String = ""
                                                        ' Everything after _dvRef is taken as the reference,
                                                        ' and the +6 skips the six characters of _dvRef. For
                                                        ' example, ActionDeviceList plus the unique suffix
                                                        ' plus _xxx2_dvRef345 yields 345.
                                                        tmp = key.Substring(key.IndexOf("_dvRef") + 6)
                                                        If IsNumeric(tmp.Trim) Then


                                                            Try
                                                                Dev_Ref = CInt(Val(tmp.Trim))
                                                            Catch ex As Exception
                                                                Dev_Ref = -1
                                                            End Try
                                                            If Dev_Ref > 0 Then
                                                                DVA = Nothing
                                                                ' SortedList.Add throws on a duplicate key. A second
                                                                ' removal field for the same reference is absorbed
                                                                ' here.
                                                                Try
                                                                    'Removing an Action, so it will no longer be sorted
                                                                    KeyedNumeric.Add("K" & Dev_Ref.ToString, Dev_Ref)
                                                                Catch ex As Exception

                                                                End Try

                                                                ' Both branches drop the reference from devices. The
                                                                ' KeyedD entry is removed only when an earlier field
                                                                ' of this post already created it. devices is
                                                                ' cleared and refilled from KeyedD at the end
                                                                ' anyway.
                                                                If KeyedD.Contains("K" & Dev_Ref.ToString) Then
                                                                    'already exists... so... updating the device information
                                                                    KeyedD.Remove("K" & Dev_Ref.ToString)
                                                                    If devices IsNot Nothing Then
                                                                        If devices.Contains("K" & Dev_Ref.ToString) Then
                                                                            devices.Remove("K" & Dev_Ref.ToString)
                                                                        End If
                                                                    End If

                                                                Else
                                                                    If devices IsNot Nothing Then
                                                                        If devices.Contains("K" & Dev_Ref.ToString) Then
                                                                            devices.Remove("K" & Dev_Ref.ToString)
                                                                        End If
                                                                    End If


                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If


                                            ' Both the command drop list and the color picker post
                                            ' under this name.
                                            Case "ActionCommandList"
                                                If key.Contains("_dvRef") Then

                                                    Dim tmp as String = ""
                                                    tmp = key.Substring(key.IndexOf("_dvRef") + 6)
                                                    If IsNumeric(tmp.Trim) Then


                                                        Try
                                                            Dev_Ref = CInt(Val(tmp.Trim))
                                                        Catch ex As Exception
                                                            Dev_Ref = -1
                                                        End Try
                                                        If Dev_Ref > 0 Then

                                                            DVA = Nothing
                                                            ' Only updates an entry that this post's
                                                            ' ActionDeviceList field for the same reference has
                                                            ' already created. That field must therefore come
                                                            ' earlier in the post data. A reference marked for
                                                            ' removal is never updated.
                                                            If Not KeyedNumeric.ContainsKey("K" & Dev_Ref.ToString) Then

                                                                If KeyedD.Contains("K" & Dev_Ref.ToString) Then
                                                                    DVA = CType(KeyedD.Item("K" & Dev_Ref.ToString), clsDevAction)

                                                                    'mod v1_6_9 Deal with Custom Color Selection
                                                                    If c_info.Additional.Contains("ccp") Then
                                                                        Dim i_R As Double = HexToDec(sValue.Split(CChar(","))(0))
                                                                        DVA.ControlValue = i_R
                                                                        DVA.ControlLabel = "Custom Color"
                                                                    Else
                                                                        ' From a command list the posted value is the
                                                                        ' command's trimmed label, because
                                                                        ' CommandListFiltered uses that as each item's
                                                                        ' value.
                                                                        DVA.ControlLabel = sValue
                                                                    End If

                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If

                                            Case "ActionStringSet"

                                                'This is the device string that will be set after the action is performed
                                                If key.Contains("_dvRef") Then
                                                    Dim tmp as String = ""
                                                    tmp = key.Substring(key.IndexOf("_dvRef") + 6)
                                                    If IsNumeric(tmp.Trim) Then


                                                        Try
                                                            Dev_Ref = CInt(Val(tmp.Trim))
                                                        Catch ex As Exception
                                                            Dev_Ref = -1
                                                        End Try
                                                        If Dev_Ref > 0 Then
                                                            DVA = Nothing
                                                            ' Unlike the command case, a string field for a
                                                            ' reference not yet in KeyedD creates a new entry
                                                            ' with that reference and string.
                                                            If Not KeyedNumeric.ContainsKey("K" & Dev_Ref.ToString) Then

                                                                If KeyedD.Contains("K" & Dev_Ref.ToString) Then
                                                                    DVA = CType(KeyedD.Item("K" & Dev_Ref.ToString), clsDevAction)
                                                                    DVA.dvString = sValue
                                                                Else
                                                                    '****NEW*****
                                                                    DVA = New clsDevAction
                                                                    DVA.dvRef = Dev_Ref
                                                                    DVA.dvString = sValue
                                                                    KeyedD.Add("K" & Dev_Ref.ToString, DVA)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If


                                            Case "DeviceActionDelay"
                                                ' TimeSpan.TryParse writes TimeSpan.Zero into delay
                                                ' when parsing fails. The old value is saved first
                                                ' so it can be put back.
                                                Dim tsPrevious As TimeSpan = delay

                                                If TimeSpan.TryParse(sValue.Trim, delay) = False Then
                                                    'If the user just typed something junk, put the original back in the delay so as not to
                                                    'corrupt a trigger
                                                    delay = tsPrevious
                                                End If

                                            Case Else
                                                'nothing to see here
                                        End Select
                                    End If

                                End If
                            End If
                        End If
                    Next
                End If
            End If

            'clean up and update the device array
            If devices IsNot Nothing Then
                ' Clearing and refilling replaces the whole configuration. Any earlier entry that
                ' was not re-posted in this form is dropped.
                devices.Clear()
            Else
                ' A Nothing collection is replaced so the refill below has somewhere to put
                ' entries.
                devices = New Collections.Specialized.OrderedDictionary
            End If

            'Update the devices object with any first time devices.
            If KeyedD.Count > 0 Then
                For i As Integer = 0 To KeyedD.Count - 1

                    DVA = CType(KeyedD(i), clsDevAction)
                    If DVA IsNot Nothing Then
                        ' This Contains test keeps Add from throwing on a duplicate key.
                        If Not devices.Contains("K" & DVA.dvRef.ToString) Then
                            devices.Add("K" & DVA.dvRef.ToString, DVA)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            s.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
        End Try
        Return s.ToString

    End Function

    ''' <summary>
    ''' Read-only summary built from divs with row and col classes. It has a Set Device or Set
    ''' Devices heading, one line per entry with device name, target label, an optional color swatch
    ''' and an optional string, and the delay when it is positive. A Nothing or empty devices
    ''' returns an empty string. (No Devices Selected) appears only when devices has entries but
    ''' none of them casts to clsDevAction. Errors are logged and the HTML built so far is returned.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS

        Dim s As New StringBuilder
        Dim dev As DeviceClass = Nothing
        Dim DVA As clsDevAction = Nothing
        Dim s1 As String = ""
        Dim KeyedD As New Collections.Specialized.OrderedDictionary


        Try

            If devices IsNot Nothing Then 'Version 2
                If devices.Count > 0 Then
                    For i As Integer = 0 To devices.Count - 1
                        'Do we really have a device?

                        DVA = Nothing
                        Try
                            DVA = CType(devices(i), clsDevAction)
                        Catch ex As Exception
                            DVA = Nothing
                        End Try

                        If DVA IsNot Nothing Then
                            dev = Nothing
                            Try
                                dev = CType(DeviceListSL("K" & DVA.dvRef.ToString), DeviceClass)
                            Catch ex As Exception
                                dev = Nothing
                            End Try

                            If dev Is Nothing Then
                                s1 = "___________" & DVA.dvRef.ToString
                            Else
                                ' The reference suffix keeps two devices with the same name from
                                ' colliding as keys. An Add that still throws is swallowed, and
                                ' that entry is left out of the summary.
                                s1 = DeviceName(dev, True, False, False) & " _____" & DVA.dvRef.ToString
                            End If

                            Try
                                KeyedD.Add(s1, DVA)
                            Catch ex As Exception

                            End Try
                        End If
                    Next

                    If KeyedD IsNot Nothing Then
                        If KeyedD.Count > 0 Then
                            s.Append("<div class='row'>")
                            s.Append("<div class='col'>")
                            ' The singular or plural choice counts devices, not KeyedD, so entries
                            ' that were skipped still count.
                            If devices.Count > 1 Then
                                s.Append("Set Devices:")
                            Else
                                s.Append("Set Device:")
                            End If
                            s.Append("</div></div>")
                            For i As Integer = 0 To KeyedD.Count - 1
                                s.Append("<div class='row'>")
                                s.Append("<div class='col'>")
                                DVA = Nothing
                                Try
                                    DVA = CType(KeyedD(i), clsDevAction)
                                Catch ex As Exception
                                    DVA = Nothing
                                End Try
                                If DVA IsNot Nothing Then
                                    If DVA.dvRef >= 1 Then
                                        Try
                                            dev = CType(DeviceListSL("K" & DVA.dvRef.ToString), DeviceClass)
                                        Catch ex As Exception
                                            dev = Nothing
                                        End Try
                                        If dev Is Nothing Then
                                            s1 = "(Device not found: Ref=" & DVA.dvRef.ToString & ")"
                                            s.Append(s1)
                                        Else
                                            s1 = DeviceName(dev, True, False, False)
                                            s.Append(s1)
                                        End If
                                        s.Append(" to ")
                                        ' HtmlEncode keeps a label that contains characters such
                                        ' as < or & from breaking the surrounding markup.
                                        s.Append(HttpUtility.HtmlEncode(DVA.ControlLabel) & vbCrLf)

                                        If DVA.ControlLabel = "Custom Color" Then
                                            'v6.22 Mod to add color
                                            Dim i_Red As Integer
                                            Dim i_Grn As String
                                            Dim i_Blu As Integer

                                            ' Worked example: ControlValue 16744448 gives hex
                                            ' FF8000, split into FF, 80 and 00, so the swatch is
                                            ' drawn as rgb(255,128,0).
                                            Dim i_VC As Integer = Convert.ToInt32(DVA.ControlValue)
                                            Dim hs As String = i_VC.ToString("X6")
                                            i_Red = Convert.ToInt32(hs.Substring(0, 2), 16)
                                            i_Grn = Convert.ToInt32(hs.Substring(2, 2), 16)
                                            i_Blu = Convert.ToInt32(hs.Substring(4, 2), 16)

                                            s.Append("<img style='width:16px; height:16px; background-color: rgb(" & i_Red.ToString & "," & i_Grn.ToString & "," & i_Blu.ToString & ");' src='/images/HomeSeer/ui/20-x-20_trans.png'>")
                                            'end v6.22
                                        End If


                                        'mod v1_4_0
                                        If Not StringIsNullOrEmpty(DVA.dvString) Then
                                            s.Append(" and set the string to ")
                                            s.Append(HttpUtility.HtmlEncode(DVA.dvString))
                                        End If
                                        s.Append("</div></div>")
                                        'end mod v1_4_0

                                    End If
                                End If
                            Next

                            ' A zero delay is left out of the summary entirely.
                            If delay.TotalSeconds > 0 Then

                                s.Append("<div class='row'>")
                                s.Append("<div class='col'>")
                                s.Append("after a delay of ")
                                s.Append(FormatTimeSpan(delay, True, True, True) & vbCrLf)
                                s.Append("</div></div>")

                            End If

                        Else
                            s.Append("<div class='row'>")
                            s.Append("<div class='col'>")
                            s.Append("(No Devices Selected)")
                            s.Append("</div></div>")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return s.ToString

    End Function
    ''' <summary>
    ''' Gives the same summary as FormatUIBS, laid out as an HTML table. The first row opens with a
    ''' Set Device or Set Devices label cell. Each following row opens with an empty cell so the
    ''' device cells line up in one column. A delay row is added when the delay is positive. Unlike
    ''' FormatUIBS, an exception message is also appended to the output.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI

        Dim s As New StringBuilder
        Dim dev As DeviceClass = Nothing
        Dim DVA As clsDevAction = Nothing
        Dim s1 As String = ""
        Dim KeyedD As New Collections.Specialized.OrderedDictionary


        Try

            If devices IsNot Nothing Then 'Version 2
                If devices.Count > 0 Then
                    For i As Integer = 0 To devices.Count - 1
                        'Do we really have a device?

                        DVA = Nothing
                        Try
                            DVA = CType(devices(i), clsDevAction)
                        Catch ex As Exception
                            DVA = Nothing
                        End Try

                        If DVA IsNot Nothing Then
                            dev = Nothing
                            Try
                                dev = CType(DeviceListSL("K" & DVA.dvRef.ToString), DeviceClass)
                            Catch ex As Exception
                                dev = Nothing
                            End Try

                            If dev Is Nothing Then
                                s1 = "___________" & DVA.dvRef.ToString
                            Else
                                s1 = DeviceName(dev, False, False, False) & " _____" & DVA.dvRef.ToString
                            End If

                            Try
                                KeyedD.Add(s1, DVA)
                            Catch ex As Exception

                            End Try
                        End If
                    Next

                    If KeyedD IsNot Nothing Then
                        If KeyedD.Count > 0 Then
                            s.Append(HTML_StartTable(0, -1, -1, "", "", , -1, -1))
                            s.Append(HTML_StartRow("", "", , ""))
                            s.Append(HTML_StartCell("set_devices", 1, , False, 0, "", , 0, ""))
                            s.Append(HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                            If devices.Count > 1 Then
                                s.Append("Set Devices ")
                            Else
                                s.Append("Set Device ")
                            End If
                            s.Append(vbCrLf & "</font>" & vbCrLf)
                            s.Append("</td>")
                            For i As Integer = 0 To KeyedD.Count - 1
                                ' Row 0 shares the row already opened for the heading. Later rows
                                ' need their own row and a blank first cell.
                                If i > 0 Then
                                    s.Append(HTML_StartRow("", "", , ""))
                                    s.Append(HTML_StartCell("", 1, , False, 0, "", , 0, ""))
                                    s.Append("</td>")
                                End If
                                s.Append(HTML_StartCell("set_devices", 1, , False, 0, "", , 0, ""))
                                DVA = Nothing
                                Try
                                    DVA = CType(KeyedD(i), clsDevAction)
                                Catch ex As Exception
                                    DVA = Nothing
                                End Try
                                If DVA IsNot Nothing Then
                                    If DVA.dvRef >= 1 Then
                                        Try
                                            dev = CType(DeviceListSL("K" & DVA.dvRef.ToString), DeviceClass)
                                        Catch ex As Exception
                                            dev = Nothing
                                        End Try
                                        If dev Is Nothing Then
                                            s1 = "(Device not found: Ref=" & DVA.dvRef.ToString & ")"
                                            s.Append(s1 & vbCrLf)
                                        Else
                                            s1 = DeviceName(dev, False, False, False)
                                            s.Append(s1 & vbCrLf)
                                        End If

                                        s.Append(HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                                        s.Append("to </font>" & vbCrLf)

                                        s.Append(HTML_Font("", "", "event_Txt_Option") & vbCrLf)
                                        s.Append(HttpUtility.HtmlEncode(DVA.ControlLabel) & vbCrLf)
                                        s.Append("</font>" & vbCrLf)

                                        'Mod v 6.22
                                        If DVA.ControlLabel = "Custom Color" Then
                                            'Mod v6.22 Add color
                                            Dim i_VC As Integer = Convert.ToInt32(DVA.ControlValue)
                                            ' Same hex split as in FormatUIBS. For example,
                                            ' ControlValue 255 gives 0000FF, which is drawn as
                                            ' rgb(0,0,255).
                                            Dim hs As String = i_VC.ToString("X6")
                                            Dim i_Red As Integer = Convert.ToInt32(hs.Substring(0, 2), 16)
                                            Dim i_Grn As String = (Convert.ToInt32(hs.Substring(2, 2), 16))
                                            Dim i_Blu As Integer = Convert.ToInt32(hs.Substring(4, 2), 16)

                                            s.Append("<img style='width:16px; height:16px; background-color: rgb(" & i_Red.ToString & "," & i_Grn.ToString & "," & i_Blu.ToString & ");' src='/images/HomeSeer/ui/20-x-20_trans.png'>")
                                            'end mod 6.22
                                        End If

                                        'mod v1_4_0
                                        If Not StringIsNullOrEmpty(DVA.dvString) Then
                                            s.Append(HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                                            s.Append(" and set the string to ")
                                            s.Append(vbCrLf & "</font>" & vbCrLf)
                                            s.Append(HTML_Font("", "", "event_Txt_String") & vbCrLf)
                                            s.Append(HttpUtility.HtmlEncode(DVA.dvString))
                                            s.Append(vbCrLf & "</font>" & vbCrLf)
                                        End If
                                        s.Append("</td>")
                                        s.Append("</tr>" & vbCrLf)
                                        'end mod v1_4_0

                                    End If
                                End If
                            Next

                            If delay.TotalSeconds > 0 Then

                                s.Append(HTML_StartRow("", "", , ""))
                                s.Append(HTML_StartCell("set_devices", 1, , False, 0, "", , 0, ""))
                                s.Append(HTML_Font("", "", "event_Txt_Selection") & vbCrLf)
                                s.Append("after a delay of</font>" & vbCrLf)
                                s.Append("</td>")

                                s.Append(HTML_StartCell("set_devices", 1, , False, 0, "", , 0, ""))
                                s.Append(HTML_Font("", "", "event_Txt_Option") & vbCrLf)
                                s.Append(FormatTimeSpan(delay, True, True, True) & vbCrLf)
                                s.Append("</font>" & vbCrLf)
                                s.Append("</td>")
                                s.Append("</tr>" & vbCrLf)

                            End If

                            s.Append("</table>" & vbCrLf)
                        Else
                            s.Append("(No Devices Selected)")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            s.Append("<br>" & vbCrLf & "Exception in (Action Name)/Format UI: " & ex.Message & "<br>" & vbCrLf)
        End Try
        Return s.ToString

    End Function

    ''' <summary>
    ''' Builds a drop list of devices sorted by name. It includes only devices that have at least
    ''' one control, are not in Exclude, and are either dvRef itself or not yet in devices. The
    ''' first item is a blank with value -1 when dvRef is not among the candidates, or (Remove this
    ''' Device) with value -2 when it is. Returns Nothing when sUnique is empty, when dvRef_Required
    ''' is set and dvRef was not listed, or when no device item was added.
    ''' </summary>
    Public Function DeviceListFiltered(ByVal sUnique As String, ByVal Count As Integer, ByVal dvRef As Integer, ByVal dvRef_Required As Boolean, ByVal Exclude As List(Of Integer)) As clsJQuery.jqDropList

        If StringIsNullOrEmpty(sUnique) Then Return Nothing

        Dim dl As clsJQuery.jqDropList = Nothing
        ' A row's list carries _dvRef plus that row's reference so the posted choice can be tied
        ' back to the row. The add-device list has no such suffix.
        If dvRef > 0 Then
            dl = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString & "_dvRef" & dvRef.ToString, "Events", True)
        Else
            dl = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString, "Events", True)
        End If
        dl.style = "width: 300px"

        Dim dev As DeviceClass = Nothing
        Dim SortedDevs As New Collections.SortedList
        Dim DE As clsDeviceEnumeration = Nothing
        If devices Is Nothing Then devices = New Collections.Specialized.OrderedDictionary
        Dim c As List(Of CAPIControl)
        Dim Found As Boolean = False

        Try
            ' Enumerates every device through DV_Request. A missing enumerator gives back the list
            ' with no items.
            DE = DV_Request(DeviceList_Request.Get_Enumerator, "")
            If DE Is Nothing Then Return dl

            Do While Not DE.Finished
                dev = DE.GetNext
                If dev IsNot Nothing Then
                    If Not Exclude.Contains(dev.HSRef) Then
                        c = CAPIGetAllControls(dev, True)
                        If c IsNot Nothing Then
                            If c.Count >= 1 Then
                                If dev.HSRef = dvRef Then Found = True
                                ' The key is the name plus the reference, so the SortedList orders
                                ' by name and same-named devices stay distinct. For example, two
                                ' devices named Lamp with references 12 and 40 become the keys
                                ' Lamp 12 and Lamp 40.
                                SortedDevs.Add(DeviceName(dev, False, False, False) & " " & dev.HSRef.ToString, dev)
                            End If
                        End If
                    End If
                End If
            Loop

            If SortedDevs Is Nothing Then Return dl
            If SortedDevs.Count < 1 Then Return dl

            If Not Found Then
                dl.AddItem(" ", "-1", True)
            Else
                dl.AddItem("(Remove this Device)", CStr(-2), False)
            End If

            ' Found is reset and set again in this loop, where dvRef is added as the selected
            ' item. The return test below therefore depends on this loop.
            Found = False
            Dim Added As Boolean = False
            For i As Integer = 0 To SortedDevs.Count - 1
                dev = CType(SortedDevs.GetByIndex(i), DeviceClass)
                If dev IsNot Nothing Then
                    If dev.HSRef = dvRef Then
                        Found = True
                        dl.AddItem(DeviceName(dev, False, False, False), dev.HSRef.ToString, True)
                        Added = True
                    ElseIf devices IsNot Nothing Then
                        ' Devices already in this action are left out, except dvRef itself. That
                        ' way a device cannot be chosen twice in one action.
                        If Not devices.Contains("K" & dev.HSRef.ToString) Then
                            dl.AddItem(DeviceName(dev, False, False, False), dev.HSRef.ToString, False)
                            Added = True
                        End If
                    End If
                End If
            Next

            If Not Found And dvRef_Required Then Return Nothing
            If Not Added Then Return Nothing

            Return dl
        Catch ex As Exception
            ' On an exception the list is returned as far as it was built, not Nothing, so callers
            ' see whatever items were added.
            WriteMon("Error", "Exception generating a list of devices for the event action page: " & ex.Message, "", 0, "HomeSeer", 0, True)
            fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)
            Return dl
        End Try

    End Function

    ''' <summary>
    ''' Builds the command drop list for one device. It starts with a blank item, then adds one item
    ''' per control with a non-blank label, using the trimmed label as the value. The item whose
    ''' label matches Control_Label, ignoring case and surrounding spaces, is preselected. An
    ''' unknown or non-positive reference, or a device without controls, gives a list with no items,
    ''' which BuildUI shows as (No Control Options).
    ''' </summary>
    Public Function CommandListFiltered(ByVal sUnique As String, ByVal Count As Integer, ByVal dvRef As Integer, ByVal Control_Label As String) As clsJQuery.jqDropList

        If StringIsNullOrEmpty(sUnique) Then Return Nothing

        Dim dl As New clsJQuery.jqDropList("ActionCommandList" & sUnique & "_ccc" & Count.ToString & "_dvRef" & dvRef.ToString, "Events", True)
        ' Turns Nothing into an empty string so the Trim in the comparison below always has a
        ' string to work on.
        If StringIsNullOrEmpty(Control_Label) Then Control_Label = ""

        Dim dev As DeviceClass = Nothing
        Dim c As List(Of CAPIControl)
        Dim cc As CAPIControl = Nothing

        Try
            If dvRef > 0 Then
                dev = Nothing
                Try
                    dev = CType(DeviceListSL("K" & dvRef.ToString), DeviceClass)
                Catch ex As Exception
                    dev = Nothing
                End Try

                If dev IsNot Nothing Then
                    c = CAPIGetAllControls(dev, False)
                    If c Is Nothing Then Return dl
                    If c.Count < 1 Then Return dl

                    dl.AddItem(" ", " ", True)
                    For Each cc In c
                        If Not StringIsNullOrEmpty(cc.Label) Then
                            ' The match ignores case and surrounding spaces. For example, a stored
                            ' label of "on " matches a control labelled On.
                            If cc.Label.Trim.ToLower = Control_Label.Trim.ToLower Then
                                dl.AddItem(cc.Label, cc.Label.Trim, True)
                            Else
                                dl.AddItem(cc.Label, cc.Label.Trim, False)
                            End If
                        End If
                    Next
                End If
            End If

            Return dl
        Catch ex As Exception
            WriteMon("Error", "Exception generating a list of device commands (" & dvRef.ToString & ") for the event action page: " & ex.Message, "", 0, "HomeSeer", 0, True)
            fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)
            Return dl
        End Try

    End Function

    ''' <summary>
    ''' One device setting inside the action: the device reference, the command as ControlLabel with
    ''' its numeric ControlValue, and an optional string to write. dvRef starts at -1, which every
    ''' reference check in the outer class treats as not set.
    ''' </summary>
    <Serializable()>
    Public Class clsDevAction

        Public dvRef As Integer = -1

        Private mvarString As String = "" 'Version 1.4
        ''' <summary>
        ''' dvString and ControlLabel normalize on both write and read. Nothing or whitespace-only
        ''' text becomes an empty string, and any other text is stored untrimmed. The Json settings
        ''' leave out an empty dvString and restore an empty one when it is absent.
        ''' </summary>
        <DefaultValue("")>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property dvString As String
            'Mod v1_4_3c
            Get
                ' The getter checks again because a binary-loaded object can hold a field value
                ' that never passed through the setter.
                If String.IsNullOrEmpty(mvarString) Then
                    dvString = ""
                Else
                    If String.IsNullOrEmpty(mvarString.Trim) Then
                        dvString = ""
                    Else
                        dvString = mvarString
                    End If
                End If
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    mvarString = ""
                Else
                    If String.IsNullOrEmpty(value.Trim) Then
                        mvarString = ""
                    Else
                        mvarString = value
                    End If
                End If
            End Set
        End Property

        Public LegacyCheck As Double = -5
        'Second Generation Plugin Device Support
        '


        Private mvarCLabel As String = "" 'Version 2
        ''' <summary>
        ''' Holds the chosen command's label, or Custom Color for a picked color. ActionConfigured
        ''' requires it to be non-empty.
        ''' </summary>
        Public Property ControlLabel As String
            Get
                If String.IsNullOrEmpty(mvarCLabel) Then
                    ControlLabel = ""
                Else
                    If String.IsNullOrEmpty(mvarCLabel.Trim) Then
                        ControlLabel = ""
                    Else
                        ControlLabel = mvarCLabel
                    End If
                End If
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    mvarCLabel = ""
                Else
                    If String.IsNullOrEmpty(value.Trim) Then
                        mvarCLabel = ""
                    Else
                        mvarCLabel = value
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' -10000 stays until a color is picked or SetControlValueFromControlLabel finds a match.
        ''' controlsbyref treats any negative value as no stored color.
        ''' </summary>
        Private mvarCValue As Double = -10000
        Public Property ControlValue As Double
            Get
                Return mvarCValue
            End Get
            Set(ByVal value As Double)
                mvarCValue = value
            End Set
        End Property
        ''' <summary>
        ''' Copies the ControlValue of the first control whose label equals ControlLabel exactly,
        ''' with case counting. For devices of version 4 or above, except script buttons, the label
        ''' compared is the one the feature's status controls give for that value. Otherwise the
        ''' control's own label is used. Nothing changes when dvRef is below 1, the device is not in
        ''' DeviceListSync, or no label matches.
        ''' </summary>
        Public Sub SetControlValueFromControlLabel()
            'Version 2 Added
            'This sub is set this.ControlValue based on the value in this.ControlLabel
            'Note that if the Control Label can not be found, the ControlValue will not be changed

            If dvRef < 1 Then Exit Sub

            Dim dev As DeviceClass
            Try
                ' This method and SetControlLabelFromControlValue look the device up in
                ' DeviceListSync. The outer class uses DeviceListSL instead.
                dev = CType(DeviceListSync("K" & dvRef.ToString), DeviceClass)
            Catch ex As Exception
                dev = Nothing
            End Try

            If dev Is Nothing Then Exit Sub


            Dim c As List(Of CAPIControl) = Nothing
            c = CAPIGetAllControls(dev, False)

            Dim Label As String

            For Each cc As CAPI.CAPIControl In c

                ' Except for script buttons, version 4 and later devices compare against the label resolved from the
                ' feature's status controls for that value, not the control's own label.
                If dev.Version >= 4 And cc.ControlType <> CAPIControlType.Button_Script Then
                    'if can resolve against a feature then resolve.

                    Dim resolvedFeature As HomeSeer.PluginSdk.Devices.HsFeature = Scheduler.Util.Devices.Converters.ToModernFeature(dev)

                    ' The label comes from the feature's status control for this value, computed
                    ' with the feature's additional status data.
                    Label = resolvedFeature.StatusControls(cc.ControlValue).GetLabelForValue(cc.ControlValue, resolvedFeature.AdditionalStatusData.ToArray())
                Else
                    Label = cc.Label
                End If

                If ControlLabel = Label Then
                    ControlValue = cc.ControlValue
                    Exit Sub
                End If

            Next
        End Sub
        ''' <summary>
        ''' Inverse lookup of SetControlValueFromControlLabel. The first control whose value equals
        ''' ControlValue sets ControlLabel, using the same version-dependent label rule.
        ''' ControlLabel is unchanged when no control matches.
        ''' </summary>
        Public Sub SetControlLabelFromControlValue()
            'Version 2 Added
            'This sub is set this.ControlLabel based on the value in this.ControlValue
            'Note that if the Control Item can not be found, the ControlLabel will not be changed

            If dvRef < 1 Then Exit Sub

            Dim dev As DeviceClass
            Try
                dev = CType(DeviceListSync("K" & dvRef.ToString), DeviceClass)
            Catch ex As Exception
                dev = Nothing
            End Try

            If dev Is Nothing Then Exit Sub


            Dim c As List(Of CAPIControl) = Nothing
            c = CAPIGetAllControls(dev, False)

            For Each cc As CAPI.CAPIControl In c
                ' This is an exact Double comparison. For example, a stored 100 matches only a
                ' control whose value is exactly 100.
                If ControlValue = cc.ControlValue Then
                    If dev.Version >= 4 And cc.ControlType <> CAPIControlType.Button_Script Then
                        Dim resolvedFeature As HomeSeer.PluginSdk.Devices.HsFeature = Scheduler.Util.Devices.Converters.ToModernFeature(dev)
                        ControlLabel = resolvedFeature.StatusControls(cc.ControlValue).GetLabelForValue(cc.ControlValue, resolvedFeature.AdditionalStatusData.ToArray())
                    Else
                        ControlLabel = cc.Label
                    End If

                    Exit Sub
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Plain description of one selectable command, as returned by controlsbyref: display text,
    ''' control type, value and control use.
    ''' </summary>
    Public Class ControlAction
        Public label As String = ""
        Public value As Double
        Public control_type As Integer
        Public controluse As HomeSeer.PluginSdk.Devices.Controls.EControlUse

        Public Sub New(s_control_string As String, i_control_type As Integer, d_control_value As Double, i_control_use As Integer)
            label = s_control_string
            control_type = i_control_type
            value = d_control_value
            ' The Integer control use is converted implicitly to the EControlUse enum.
            controluse = i_control_use
        End Sub
    End Class


    ''' <summary>
    ''' Lists the commands for a device that is already in this action, and returns an empty list
    ''' for a reference not in devices. If the device's first control is a color picker, the list
    ''' has one entry labelled with the stored color as #RRGGBB. Otherwise it has one entry per
    ''' labelled control, using the same version-dependent label rule as clsDevAction. Exceptions
    ''' are logged and the entries built so far are returned.
    ''' </summary>
    Public Function controlsbyref(dvRef As Integer) As List(Of ControlAction)

        Dim dev As DeviceClass = Nothing
        Dim c As List(Of CAPIControl)
        Dim cc As CAPIControl = Nothing
        Dim ret As New List(Of ControlAction)

        ' An OrderedDictionary returns Nothing for a missing key instead of throwing, which the
        ' next test relies on.
        Dim conv_value As clsDevAction = devices.Item("K" & dvRef.ToString)

        If conv_value Is Nothing Then Return ret

        Try

            If dvRef > 0 Then

                dev = Nothing
                Try
                    dev = CType(DeviceListSL("K" & dvRef.ToString), DeviceClass)
                Catch ex As Exception
                    dev = Nothing
                End Try

                If dev IsNot Nothing Then
                    c = CAPIGetAllControls(dev, True)

                    Dim handled = False

                    If Not c Is Nothing Then
                        If c.Count > 0 Then
                            cc = c.Item(0)
                            If Not cc Is Nothing Then
                                If cc.ControlType = CAPIControlType.Color_Picker Then

                                    ' #303030 is the color reported when no color is stored.
                                    Dim hex_color = "#303030"
                                    ' Negative values, including the -10000 default, mean no color
                                    ' is stored. For example, a stored 255 becomes #0000FF.
                                    If conv_value.ControlValue >= 0 Then

                                        Dim i_VC As Integer = Convert.ToInt32(conv_value.ControlValue)
                                        hex_color = "#" & i_VC.ToString("X6")

                                    End If

                                    ' The entry's value is the picker control's own ControlValue,
                                    ' not the stored color. The stored color appears only in the
                                    ' label text.
                                    ret.Add(New ControlAction(hex_color, cc.ControlType, cc.ControlValue, cc.ControlUse))

                                    handled = True

                                End If
                            End If

                        End If

                    End If

                    If handled = False Then

                        'This is not a color control

                        c = CAPIGetAllControls(dev, False)

                        If c Is Nothing Then Return ret 'No devices controls at this point
                        If c.Count < 1 Then Return ret 'No devices controls at this point


                        'We have a list of controls
                        'Add this command list to the generic drop list.
                        Dim s_control_string As String = ""

                        For Each cc In c
                            If StringIsNullOrEmpty(cc.Label) = False Then

                                ' Uses the same label rule as SetControlLabelFromControlValue, so
                                ' labels listed here match what that method would store.
                                If dev.Version >= 4 And cc.ControlType <> CAPIControlType.Button_Script Then

                                    Dim resolvedFeature As HomeSeer.PluginSdk.Devices.HsFeature = Scheduler.Util.Devices.Converters.ToModernFeature(dev)
                                    Try
                                        s_control_string = resolvedFeature.StatusControls(cc.ControlValue).GetLabelForValue(cc.ControlValue, resolvedFeature.AdditionalStatusData.ToArray())
                                    Catch
                                    End Try
                                Else
                                    s_control_string = cc.Label
                                End If
                                ret.Add(New ControlAction(s_control_string, cc.ControlType, cc.ControlValue, cc.ControlUse))
                            End If
                        Next
                    End If

                End If

            End If

            Return ret
        Catch ex As Exception
            WriteMon("Error", "Exception generating a list of device commands (" & dvRef.ToString & ") for the event action page: " & ex.Message, "", 0, "HomeSeer", 0, True)
            fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)

            Return ret
        End Try

    End Function

    ''' <summary>
    ''' Replaces the entry at position index with DVA, keyed by K plus its reference. A DVA that is
    ''' Nothing or has a reference below 1 is ignored. Exceptions, such as an index outside the
    ''' collection, are swallowed.
    ''' </summary>
    Public Sub DVInsert(ByVal index As Integer, ByRef DVA As clsDevAction)

        Try
            'Used to add at a particular location.
            If DVA Is Nothing Then Exit Sub
            If DVA.dvRef < 1 Then Exit Sub
            If devices Is Nothing Then devices = New Collections.Specialized.OrderedDictionary
            ' The removal runs first, so inserting an entry under the same key as the old one does
            ' not collide with it.
            devices.RemoveAt(index)
            devices.Insert(index, "K" & DVA.dvRef.ToString, DVA)

        Catch ex As Exception
            'nothing to see here
        End Try

    End Sub
    ''' <summary>
    ''' Appends DVA at the end unless its reference is already present. In that case the existing
    ''' entry is kept and DVA is not stored.
    ''' </summary>
    Public Sub DVAdd(ByRef DVA As clsDevAction)
        'Used to add this device if it doesn't already exist in the collection.
        If DVA Is Nothing Then Exit Sub
        If DVA.dvRef < 1 Then Exit Sub
        If devices Is Nothing Then devices = New Collections.Specialized.OrderedDictionary
        If Not devices.Contains("K" & DVA.dvRef.ToString) Then devices.Add("K" & DVA.dvRef.ToString, DVA)
    End Sub
    ''' <summary>
    ''' Removes the entry keyed by K plus dvref. It returns True whenever no exception occurs, even
    ''' when the reference was not present. It returns False only when the removal throws, for
    ''' example when devices is Nothing.
    ''' </summary>
    Friend Function DVRemove(dvref As Integer) As Boolean

        'Used to remove a dv from the collection. Returns true if it existed.
        Dim dvrefp1 As String = "K" & dvref.ToString

        Try
            If devices.Contains(dvrefp1) Then devices.Remove(dvrefp1)
            DVRemove = True
        Catch ex As Exception
            DVRemove = False
        End Try

    End Function
    ''' <summary>
    ''' Looks up the key K plus dvref. devices must not be Nothing when this is called.
    ''' </summary>
    Public Function DVRefsContain(dvref As Integer) As Boolean

        'Test for presence of dv in collection.
        Return devices.Contains("K" & dvref.ToString)

    End Function

    ''' <summary>
    ''' Returns the entries in collection order as a new array and skips entries that are Nothing. A
    ''' Nothing or empty collection gives an empty array. The array is new, but its elements are the
    ''' same clsDevAction objects, so changing an element changes the action.
    ''' </summary>
    Public Function DVGetAll() As clsDevAction()

        Dim ret As New List(Of clsDevAction)

        If devices Is Nothing Then
            Return ret.ToArray
        End If
        If devices.Count < 1 Then
            Return ret.ToArray
        End If

        Dim o As clsDevAction = Nothing

        Dim i As Integer = 0
        Do While i < devices.Count
            o = CType(devices.Item(i), clsDevAction)
            If o IsNot Nothing Then ret.Add(o)
            i += 1
        Loop

        Return ret.ToArray

    End Function
End Class
End Namespace
