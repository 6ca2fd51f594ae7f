' Holds the device references whose delayed device actions this event action cancels, and renders
' and edits that set on the events page. BuildUI draws one drop list per stored device plus a
' blank one for adding another, all built by DeviceListFiltered so each control name carries the
' device it was drawn with. ProcessPostUI reads those names back from the posted form to add,
' replace or drop references in Devices. FormatUI turns the same list into a read-only summary.
' ActionConfigured keeps the ACTION_CONFIGURED bit in Misc matched to whether any reference is
' stored.
Option Strict On
Option Explicit On
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Serializable lets .NET binary serialization store the action, while the Json attributes below
''' steer Newtonsoft.Json.
''' </summary>
<Serializable()>
Public Class EvACT_REM_DEL_DEVICE
    Implements EvAct_BASE

    Private mvarevref As Integer 'local copy
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Device references to cancel, in the order they were added. ProcessPostUI keeps duplicates
    ''' out, but the selected_devices setter stores any list it is given, including Nothing.
    ''' References below 1 are skipped by BuildUI and FormatUI.
    ''' </summary>
    Private Devices As List(Of Integer)
    ''' <summary>
    ''' Bit set of evActMISC flags, read and changed through MiscCheck, Misc_Set, Misc_Clear and
    ''' Misc.
    ''' </summary>
    Private mvar_aMisc As UInt32 ' used as miscellaneous storage as needed
    Private mvarActionAdvanced As Boolean
    Public work_device As Integer
    <JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' A Nothing backing field is turned into an empty string on read, so callers never
            ' receive Nothing.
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
    Private mvarMessage As String = ""
    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Cancel a Delayed Device Action"
        End Get
    End Property
    ''' <summary>
    ''' Check for 1 or more options in Misc var
    ''' </summary>
    ''' <param name="CheckMisc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' One shared bit is enough, not all of them. With Misc = 6 and a mask of 3, the And gives
        ' 2, so the result is True.
        If (mvar_aMisc And CType(CheckMisc, Integer)) <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Set one or more options in misc var
    ''' </summary>
    ''' <param name="Misc"></param>
    ''' <remarks></remarks>
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' UInt32 Or Integer widens to Long, so the CType back to UInt32 is needed under Option
        ' Strict. Bits not in the mask are kept.
        mvar_aMisc = CType(mvar_aMisc Or CType(Misc, Integer), UInt32)
    End Sub

    ''' <summary>
    ''' Clear one or mor options in misc var
    ''' </summary>
    ''' <param name="Misc"></param>
    ''' <remarks></remarks>
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' Not turns the mask into a negative Integer. After widening to Long, the And keeps only
        ' bits already in the UInt32, so the result always fits back. Example: Misc 6 and mask 2
        ' give Not 2 = -3, and 6 And -3 = 4.
        mvar_aMisc = CType(mvar_aMisc And Not CType(Misc, Integer), UInt32)
    End Sub

    ''' <summary>
    ''' Misc variable to use as storage
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal Value As UInt32)
            mvar_aMisc = Value
        End Set
    End Property
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property
    ''' <summary>
    ''' Action Order in a group of events
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            ' IgnoreAndPopulate makes Newtonsoft.Json leave out an order of 0 when writing and
            ' fill in 0 when the property is absent on reading.
            Return mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property
    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            ' Fixed tag that marks this object as the cancel-delayed-device-action type, whatever
            ' is stored in it.
            Return ACTION_TYPE.ACTION_REMOVE_DELAYED_DV
        End Get
    End Property

    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Advanced mode is always reported, and the setter keeps nothing.
            Return True
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' Hands out the Devices list object itself, so changes made through this property act on
    ''' Devices directly.
    ''' </summary>
    Public Property selected_devices As List(Of Integer)
        Get
            Return Devices
        End Get
        Set(value As List(Of Integer))
            Devices = value
        End Set
    End Property
    ''' <summary>
    ''' Linear scan of the stored references. A Nothing or empty list gives False.
    ''' </summary>
    Public Function ReferencesDevice(dvRef As Integer) As Boolean
        If Devices Is Nothing Then Return False
        If Devices.Count < 1 Then Return False
        For Each dv As Integer In Devices
            If dv = dvRef Then Return True
        Next
        Return False
    End Function
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ' Configured means at least one stored reference, whatever its value and whether or
            ' not that device still exists.
            Dim ret As Boolean = False
            If Devices IsNot Nothing Then
                If Devices.Count > 0 Then
                    ret = True
                End If
            End If

            ' Reading this property has a side effect: the ACTION_CONFIGURED bit in Misc is set or
            ' cleared to match. Misc is therefore only current after this getter has run.
            If ret = True Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Javascript to render the action block
    ''' </summary>
    ''' <param name="sUnique"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        ' Works in two passes. The first maps each stored reference to its DeviceClass and sorts
        ' by device name. The second emits one drop list per found device, each pre-selecting its
        ' device and excluding those already drawn, then a blank list for adding one more.
        Dim stb As New System.Text.StringBuilder
        Dim dv As DeviceClass = Nothing
        Dim SortedList As New SortedList
        Dim SortKey As String = ""

        Dim Exclude As New List(Of Integer)
        Try
            Dim DL2 As clsJQuery.jqDropList
            Dim x As Integer
            DL2 = Nothing
            x = 0
            ' Creating the list here means the code below and DeviceListFiltered never meet a
            ' Nothing Devices.
            If Devices Is Nothing Then Devices = New List(Of Integer)
            If Devices.Count > 0 Then
                For Each dvRef As Integer In Devices
                    If dvRef >= 1 Then
                        Try
                            dv = Nothing
                            ' DeviceListSL is keyed by "K" plus the reference. A missing key or
                            ' failed cast leaves dv Nothing instead of aborting the page.
                            dv = CType(DeviceListSL("K" & dvRef.ToString), DeviceClass)
                        Catch ex As Exception
                            dv = Nothing
                        End Try
                        If (dv Is Nothing) Then
                            ' References with no device get an underscore key and a Nothing value.
                            ' The second pass skips them, so they get no drop list, though
                            ' FormatUI still reports them. A found device with reference 57 named
                            ' Porch Light gets the key "Porch Light _57".
                            SortKey = "______________" & dvRef.ToString
                        Else
                            SortKey = DeviceName(dv, False, False, False) & " _" & dvRef.ToString
                        End If
                        ' SortedList.Add throws on a repeated key, and the outer Try then ends the
                        ' build with the error text.
                        SortedList.Add(SortKey, dv)
                    End If
                Next
            End If
            If (SortedList IsNot Nothing) AndAlso (SortedList.Count > 0) Then
                For cnt As Integer = 0 To SortedList.Count - 1
                    dv = CType(SortedList.GetByIndex(cnt), DeviceClass)
                    If Not dv Is Nothing Then
                        x += 1
                        ' x numbers the lists from 1 so each control name differs. With
                        ' dvRef_Required True, DeviceListFiltered returns Nothing when the device
                        ' is no longer enumerated; that list is then skipped, but the line break
                        ' below is still written.
                        DL2 = DeviceListFiltered(sUnique, x, dv.HSRef, True, Exclude)
                        ' Adding the reference only after the call lets this list show its own
                        ' device while every later list leaves it out.
                        Exclude.Add(dv.HSRef)
                        ' More than one item means the blank entry plus at least one device.
                        If (Not DL2 Is Nothing) AndAlso (Not DL2.items Is Nothing) AndAlso (DL2.items.Count > 1) Then
                            stb.Append(DL2.Build())
                        End If
                        stb.Append("<br>" & vbCrLf)
                    End If
                Next
                ' A count and reference of 0 give a control name without "_dvRef", so
                ' ProcessPostUI treats a choice made here as a pure addition.
                DL2 = DeviceListFiltered(sUnique, 0, 0, False, Exclude)
                If (Not DL2 Is Nothing) AndAlso (Not DL2.items Is Nothing) AndAlso (DL2.items.Count > 1) Then
                    stb.Append(DL2.Build())
                End If
            Else
                DL2 = DeviceListFiltered(sUnique, 0, 0, False, Exclude)
                If (Not DL2 Is Nothing) AndAlso (Not DL2.items Is Nothing) AndAlso (DL2.items.Count > 0) Then
                    stb.Append(DL2.Build())
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and also returned as page text, so the action block shows them.
            WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function
    ''' <summary>
    ''' Applies a posted form to Devices. It returns "" when Data is empty or every key applies
    ''' cleanly, otherwise the exception text. Only keys that Util_Get_Control_Info decodes to this
    ''' ActionID with the name ActionDeviceList are acted on.
    ''' </summary>
    Public Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If Not StringIsNullOrEmpty([Data]) Then
            Dim stb As New System.Text.StringBuilder
            Try
                Dim parts As System.Collections.Specialized.NameValueCollection
                Dim s As String
                Dim value As String
                Dim ctlInfo As eventsPageBuilder.EventWebControlInfo
                Dim dvRef As Integer
                ' ParseQueryString URL-decodes the form body into key/value pairs.
                parts = Web.HttpUtility.ParseQueryString(Data)
                Dim SortedList As New SortedList
                If (parts IsNot Nothing) AndAlso (parts.Count > 0) Then
                    For i = 0 To parts.Count - 1
                        s = parts.GetKey(i)
                        '_____ NOTE: Use of the format "[name]_" at the beginning of the key  ________________
                        value = parts(s).Trim
                        If Not StringIsNullOrEmpty(s) Then
                            If s.Trim <> "id" Then
                                ctlInfo = eventsPageBuilder.Util_Get_Control_Info(s.Trim)
                                If ctlInfo.Decoded Then
                                    If ctlInfo.TriggerORActionID = ActionID Then
                                        Select Case ctlInfo.Name_or_ID
                                            Case Is = "ActionDeviceList" '  This is used for devices in the main trigger or action list.
                                                Try
                                                    ' Val reads the leading number and gives 0 for text,
                                                    ' so a blank or "-1" choice is not positive. A CInt
                                                    ' overflow falls back to -1.
                                                    dvRef = CInt(Val(value.Trim))
                                                Catch ex As Exception
                                                    dvRef = -1
                                                End Try
                                                If (dvRef > 0) Then
                                                    If Devices Is Nothing Then Devices = New List(Of Integer)
                                                    If Devices.Contains(dvRef) = False Then
                                                        Devices.Add(dvRef)
                                                    End If
                                                    ' A key containing "_dvRef" came from a list that
                                                    ' showed a device, so a different choice replaces
                                                    ' that device. Example: a key ending "_xxx2_dvRef57"
                                                    ' posted with "83" adds 83 and removes 57.
                                                    If s.Contains("_dvRef") Then
                                                        ' Adding 6 skips the six characters of "_dvRef", and
                                                        ' Val of the rest yields the reference the list was
                                                        ' drawn with.
                                                        Dim oldRef As Integer = CInt(Val(s.Substring(s.IndexOf("_dvRef") + 6).Trim))
                                                        If oldRef <> dvRef Then Devices.Remove(oldRef)
                                                    End If
                                                Else
                                                    ' A value that is not positive removes the ref
                                                    ' in the key's "_dvRef" part.
                                                    If s.Contains("_dvRef") Then
                                                        Dim remainder As String = ""
                                                        remainder = s.Substring(s.IndexOf("_dvRef") + 6)
                                                        ' IsNumeric guards the parse, so a key whose tail is
                                                        ' not a number removes nothing.
                                                        If IsNumeric(remainder.Trim()) Then
                                                            Try
                                                                dvRef = CInt(Val(remainder.Trim))
                                                            Catch ex As Exception
                                                                dvRef = -1
                                                            End Try
                                                            If (dvRef > 0) Then
                                                                Try
                                                                    ' The empty Catch swallows the exception Add raises
                                                                    ' when the same reference is posted twice.
                                                                    SortedList.Add("K" & dvRef.ToString, dvRef)
                                                                Catch ex As Exception

                                                                End Try
                                                                If (Devices.Contains(dvRef)) Then Devices.Remove(dvRef)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                ' Logged, and the message is returned to the caller as the result.
                WriteMon("Error", "Exception in Remove Delayed Device Actions/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Remove Delayed Device Actions/Process Post UI: " & ex.Message)
            End Try
            Return stb.ToString
        Else
            Return ""
        End If

    End Function
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function
    ''' <summary>
    ''' Javascript to show the selected action
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        ' Builds the summary shown when the action is not being edited: one entry per stored
        ' reference of 1 or more. Known devices show their name, and references missing from
        ' DeviceListSL show an error note.
        Dim stb As New System.Text.StringBuilder
        ' first becomes True after the first entry. From then on, each entry starts on a new line
        ' indented with AddNBSP(60).
        Dim first As Boolean = False
        Dim cnt As Integer = 0
        Dim dv As DeviceClass = Nothing
        Try
            stb.Append("Remove Delayed Device Actions for: ")
            If (Devices IsNot Nothing) AndAlso (Devices.Count > 0) Then
                For Each dvRef As Integer In Devices
                    If (dvRef >= 1) Then
                        dv = Nothing
                        Try
                            dv = CType(DeviceListSL("K" & dvRef.ToString), DeviceClass)
                        Catch ex As Exception
                            dv = Nothing
                        End Try
                        If first Then
                            stb.Append("<br>" & vbCrLf & AddNBSP(60))
                        Else
                            first = True
                        End If
                        If dv Is Nothing Then
                            stb.Append(HTML_Font("", "", "event_Txt_Error") & "-- Device " & dvRef.ToString & " no longer exists in the system. --</font>")
                        Else
                            ' cnt counts only devices that were found.
                            cnt += 1
                            stb.Append(HTML_Font("", "", "event_Txt_Selection") & DeviceName(dv, False, False, False) & "</font>")
                        End If
                    End If
                Next

                ' first is set by any reference of 1 or more, so this note appears only when every
                ' stored reference is below 1.
                If (cnt = 0) And (Not first) Then stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Devices Selected)</font>")
            Else
                stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Devices Selected)</font>")
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Remove Delayed Device Actions/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Remove Delayed Device Actions/Format UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Creates a drop list of devices without the ones allready selected in a previous drop list
    ''' </summary>
    ''' <param name="sUnique"></param>
    ''' <param name="Count"></param>
    ''' <param name="dvRef"></param>
    ''' <param name="dvRef_Required"></param>
    ''' <param name="Exclude"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeviceListFiltered(ByVal sUnique As String, ByVal Count As Integer, ByVal dvRef As Integer,
                                       ByVal dvRef_Required As Boolean, ByVal Exclude As List(Of Integer)) As clsJQuery.jqDropList
        ' An empty sUnique gives Nothing, which BuildUI treats as no list.
        If StringIsNullOrEmpty(sUnique) Then Return Nothing
        Dim DL2 As clsJQuery.jqDropList
        DL2 = Nothing
        If dvRef > 0 Then
            ' The control name packs sUnique, the list number and the shown reference, which
            ' ProcessPostUI later reads back from the posted key.
            DL2 = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString & "_dvRef" & dvRef.ToString, "Events", True)
        Else
            DL2 = New clsJQuery.jqDropList("ActionDeviceList" & sUnique & "_xxx" & Count.ToString, "Events", True)
        End If
        Dim dv As DeviceClass = Nothing
        Dim sorted As New SortedList
        Dim dv_enum As clsDeviceEnumeration = Nothing
        If Devices Is Nothing Then Devices = New List(Of Integer)
        Try
            ' Walks every device. Exclude must not be Nothing because Contains is called on it;
            ' BuildUI always passes a list.
            dv_enum = DV_Request(DeviceList_Request.Get_Enumerator, "")
            ' With no enumerator, the list comes back with no items, which BuildUI's item-count
            ' checks then skip.
            If dv_enum Is Nothing Then Return DL2
            Do While Not dv_enum.Finished
                dv = dv_enum.GetNext()
                If (Not dv Is Nothing) AndAlso (Not Exclude.Contains(dv.HSRef)) Then
                    ' The key is name, a space and the reference, so devices with equal names
                    ' still sort as separate entries.
                    sorted.Add(DeviceName(dv, False, False, False) & " " & dv.HSRef.ToString, dv)
                End If
            Loop
            If sorted Is Nothing Then Return DL2
            If sorted.Count < 1 Then Return DL2
            ' The blank "-1" entry is pre-selected only on a list that shows no device.
            DL2.AddItem(" ", "-1", CType(IIf(dvRef > 0, False, True), Boolean))
            Dim found As Boolean = False
            For i = 0 To sorted.Count - 1
                dv = CType(sorted.GetByIndex(i), DeviceClass)
                If Not dv Is Nothing Then
                    ' The shown device is added selected even though it is in Devices. Other
                    ' devices already in Devices are left out, so no stored device is offered a
                    ' second time.
                    If dv.HSRef = dvRef Then
                        found = True
                        DL2.AddItem(DeviceName(dv, False, False, False), dv.HSRef.ToString, True)
                    ElseIf (Devices IsNot Nothing) AndAlso Devices.Contains(dv.HSRef) = False Then
                        DL2.AddItem(DeviceName(dv, False, False, False), dv.HSRef.ToString, False)
                    End If
                End If
            Next i
            ' When a device is required but no longer enumerated, the whole list becomes Nothing.
            If (Not found) And (dvRef_Required = True) Then Return Nothing
            Return DL2
        Catch ex As Exception
            ' On error, the failure is logged and the list built so far is returned.
            WriteMon("Error", "Exception generating a list of devices for the event action remove delayed device action page: " & ex.Message, "", 0, "HomeSeer", 0, True)
            fDEBUG_EVENTS("Exception generating a list of devices for the event action remove delayed device action page: " & ex.Message)
        End Try
        Return DL2
    End Function

End Class
End Namespace
