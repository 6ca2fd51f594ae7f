' Defines a scheduler action that pauses, resumes, mutes or unmutes audio output on a chosen set
' of speaker clients, or on all of them when none are chosen. Choices arrive as URL-encoded form
' data in ProcessPostUI, which fills SCList and the audio event. AddDestination builds SCList from
' code instead, either from objects or from a comma-separated host:instance string.
' ActionConfigured checks that the event is one of the four defined values and mirrors the result
' into the Misc bit flags. FormatUI turns SCList and the event into the HTML summary line, and the
' remaining EvAct_BASE members hold ordering, event reference and flag state.
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Web
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Classes
<Serializable()>
Public Class EvACT_CHANGE_AUDIO
    Implements EvAct_BASE
    Public Enum CHANGE_AUDIO_EVENT
        PAUSE_AUDIO = 1
        RESUME_AUDIO = 2
        MUTE_AUDIO = 3
        UNMUTE_AUDIO = 4
        ''' <summary>
        ''' The lowercase members are aliases that reuse the values above, so parsing "mute" gives
        ''' the same value as MUTE_AUDIO and no new numbers fall outside the 1 to 4 range the checks
        ''' use.
        ''' </summary>
        mute = MUTE_AUDIO
        unmute = UNMUTE_AUDIO
        pause = PAUSE_AUDIO
        unpause = RESUME_AUDIO
    End Enum
    Dim mvarevref As Integer
    Dim mvaraction_order As Integer
    Dim mvarTriggerGroupID As Short
#Region "Action Specific Attributes"
    'Action Specific attributes
    <OptionalField(VersionAdded:=2)>
    Public SCList As List(Of clsSpeakerClientInfo)
    ''' <summary>
    ''' Bit set of evActMISC flags; MiscCheck, Misc_Set and Misc_Clear treat it as a mask, and
    ''' ActionConfigured keeps the ACTION_CONFIGURED bit in step with the selected event.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean

    ''' <summary>
    ''' Starts at 0, which is outside 1 to 4, so a new action reports not configured until an event
    ''' is chosen.
    ''' </summary>
    Private mvarAudioEvent As CHANGE_AUDIO_EVENT
    ''' <summary>
    ''' Set True only when AudioEvent or ProcessPostUI accepts a defined value and cleared when they
    ''' reject one; audio_value does not touch it.
    ''' </summary>
    Private mvarAudioEventSet As Boolean = False
    Private mvarMessage As String = ""
#End Region

    <JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' Normalizes Nothing to an empty string, so the getter never returns Nothing.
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


    ''' <summary>
    ''' RESET SPEAKER CLIENT LIST
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SCListReset()
        Try
            ' SCList is marked OptionalField, so an object read from a binary stream that lacks it
            ' holds Nothing here; the list is created in that case and otherwise emptied in place,
            ' so other references to the same list see it cleared.
            If SCList Is Nothing Then
                SCList = New List(Of clsSpeakerClientInfo)
            Else
                SCList.Clear()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' IF SPEAKER CLIENT IS IN SELECTED LIST RETURN TRUE
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsSpeakerSelected(ByVal host As String, ByVal instance As String) As Boolean
        Get
            'IF SPEAKER CLIENT IS IN SELECTED LIST RETURN TRUE
            Try
                ' Matches on the combined "host:instance" text, e.g. host "den" and instance "1"
                ' compare as "den:1"; if SCList is Nothing the loop throws, the catch swallows it
                ' and the result is False.
                For Each smClient As clsSpeakerClientInfo In SCList
                    If smClient.Host & ":" & smClient.Instance = host & ":" & instance Then Return True
                Next
            Catch ex As Exception

            End Try
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    'LEAVE THIS PROPERTY AS READ ONLY
    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Change the System's Audio Output"
        End Get
    End Property
    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' VB treats a nonzero And result as True, so any overlap counts: with mvar_aMisc = 6
        ' (binary 110) a mask of 2 gives True and a mask of 1 gives False.
        If (mvar_aMisc And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Or turns the given bits on and leaves all other bits as they were.
        mvar_aMisc = (mvar_aMisc Or Misc)
    End Sub
    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not clears only the given bits; e.g. 6 with mask 2 becomes 4.
        mvar_aMisc = (mvar_aMisc And Not Misc)
    End Sub
    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(value As UInt32)
            mvar_aMisc = value
        End Set
    End Property
    'Event Reference
    Public Property evRef As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(value As Integer)
            mvarevref = value
        End Set
    End Property
    ''' <summary>
    ''' IgnoreAndPopulate leaves the property out of JSON when it is 0 and sets it to 0 when the
    ''' JSON lacks it.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate), DefaultValue(0)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(value As Integer)
            mvaraction_order = value
        End Set
    End Property
    'LEAVE THIS PROPERTY AS READ ONLY
    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_CHANGE_AUDIO
        End Get
    End Property

    'LEAVE ADVANCED SETTING ALONE, FUTURE USE
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always reports advanced mode, and the setter discards its input, so this value
            ' cannot be changed.
            Return True
        End Get
        Set(value As Boolean)
            'We don't use this setting in this action
        End Set
    End Property

    'Action Must be set for the defined action type
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            'This function should show a fully configured event, by default, it is false
            Dim bRes As Boolean = False
            'if audio event selected then true
            If mvarAudioEvent >= CHANGE_AUDIO_EVENT.PAUSE_AUDIO And mvarAudioEvent <= CHANGE_AUDIO_EVENT.UNMUTE_AUDIO Then bRes = True
            ' Reading ActionConfigured also writes the ACTION_CONFIGURED bit into Misc, so the
            ' flag reflects the event value as of the last read.
            If bRes Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return bRes
        End Get
    End Property


    '''<summary>
    '''BUILD WEB UI
    '''</summary>
    '''<param name="sUnique">String</param>
    '''<remarks>STRING THAT CONTAINS THE WEB UI ELEMENTS FOR ADDING/UPDATING THIS ACTION CLASS OBJECT</remarks>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New StringBuilder()

        'Return HTML to display
        Return stb.ToString()
    End Function

    '''<summary>
    '''PROCESS WEB UI
    '''</summary>
    '''<param name="Data">String</param> 
    '''<param name="ActionID">Integer</param>
    '''<returns>[string] CONTAINING THE RESULTS OF THE UI PROCESSING START</returns>
    '''<remarks>STRING THAT CONTAINS THE RESULTS OF THE UI PROCESSING START</remarks> 
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' Empty or Nothing post data returns an empty result without touching any state.
        If Global_Utils.StringIsNullOrEmpty(Data) Then
            Return ""
        End If
        Dim parts As Collections.Specialized.NameValueCollection
        Dim stb As New StringBuilder
        Dim sKey As String, sVal As String
        Dim ctrlinfo As eventsPageBuilder.EventWebControlInfo
        Dim SpkrArray() As String
        Dim sTmp As List(Of clsSpeakerClientInfo) = New List(Of clsSpeakerClientInfo)
        Try
            ' ParseQueryString URL-decodes the posted body into key/value pairs; each key is then
            ' decoded into control info, so fields that belong to other triggers or actions on the
            ' same page are skipped.
            parts = HttpUtility.ParseQueryString(Data)
            If parts IsNot Nothing Then
                If parts.Count > 0 Then
                    Dim ndx As Integer
                    For ndx = 0 To parts.Count - 1
                        sKey = parts.GetKey(ndx)
                        sVal = (parts(sKey)).Trim
                        If Not Global_Utils.StringIsNullOrEmpty(sKey) Then
                            ' The page's "id" field carries no action setting and is ignored.
                            If sKey.Trim <> "id" Then
                                ctrlinfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                                If ctrlinfo.Decoded Then
                                    ' Only controls whose encoded ID equals ActionID apply to this
                                    ' object.
                                    If ctrlinfo.TriggerORActionID = ActionID Then
                                        Select Case ctrlinfo.Name_or_ID
                                            'CASE STATEMENT FOR FIELD IDENTIFIED BY NAME_OR_ID
                                            Case "SpeakerClients"
                                                If sVal IsNot Nothing Then
                                                    If Not String.IsNullOrEmpty(sVal.Trim) Then
                                                        ' The value is a pipe-separated list of encoded
                                                        ' speaker clients; entries that SCStringDecode
                                                        ' returns as Nothing are dropped.
                                                        SpkrArray = Split(sVal, "|")
                                                        If SpkrArray IsNot Nothing Then
                                                            If SpkrArray.Length > 0 Then
                                                                For Each sItm As String In SpkrArray
                                                                    Dim sc As clsSpeakerClientInfo = Global_Utils.SCStringDecode(sItm)
                                                                    If sc IsNot Nothing Then
                                                                        sTmp.Add(sc)
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                ' The selection is replaced rather than merged, and
                                                ' this runs even when the posted value is empty,
                                                ' leaving an empty list that FormatUI reports as all
                                                ' speaker clients.
                                                If SCList Is Nothing Then
                                                    SCList = New List(Of clsSpeakerClientInfo)
                                                Else
                                                    SCList.Clear()
                                                End If
                                                For Each sc As clsSpeakerClientInfo In sTmp
                                                    If sc IsNot Nothing Then
                                                        SCList.Add(sc)
                                                    End If
                                                Next
                                            Case "AudioEventSelect"
                                                If Not Global_Utils.StringIsNullOrEmpty(sVal) Then
                                                    Dim audioEventValue As Integer
                                                    ' Val returns a Double that is rounded to Integer on
                                                    ' assignment, so "2.6" becomes 3 (MUTE_AUDIO); "7"
                                                    ' passes IsNumeric but is not defined, so the
                                                    ' current event is kept and the set flag is cleared.
                                                    If IsNumeric(sVal) Then
                                                        Try
                                                            audioEventValue = Val(sVal.Trim)
                                                        Catch ex As Exception
                                                            audioEventValue = -1
                                                        End Try
                                                        If [Enum].IsDefined(GetType(CHANGE_AUDIO_EVENT), audioEventValue) Then
                                                            Me.AudioEvent = audioEventValue
                                                            Me.mvarAudioEventSet = True
                                                        Else
                                                            Me.mvarAudioEventSet = False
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
            End If
        Catch ex As Exception
            ' Failures are logged to the monitor and also returned as text; an empty return means
            ' no exception was caught while processing the fields.
            Global_Utils.WriteMon("Error", "Exception in (Change Audio Action)/Process Post UI: " & ex.Message)
            stb.Append("Exception in (Change Audio Action)/Process Post UI: " & ex.Message)
        End Try
        'Return informational string (errors, warnings, etc)
        Return stb.ToString
    End Function


    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        ' The alternate summary is the same HTML that FormatUI builds.
        Return FormatUI()
    End Function

    '''<summary>
    '''FORMAT HTML THAT SHOULD BE DISPLAYED IN THE EVENT SUMMARY
    '''</summary>
    '''<returns>STRING "Change the system audio output for speaker clients: SC1 , sc2</returns>
    '''<remarks>STRING CONTAINING HTML TEXT THAT IS DISPLAYED IN THE EVENT SUMMARY</remarks>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New StringBuilder
        Dim b As Boolean
        Try
            ' A non-empty selection names each client; an empty or missing list falls to the Else
            ' branch, which words the summary as applying to all speaker clients.
            If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                Select Case AudioEvent
                    Case CHANGE_AUDIO_EVENT.MUTE_AUDIO
                        stb.Append("Mute the audio on speaker clients: ")
                    Case CHANGE_AUDIO_EVENT.UNMUTE_AUDIO
                        stb.Append("Unmute the audio on speaker clients: ")
                    Case CHANGE_AUDIO_EVENT.PAUSE_AUDIO
                        stb.Append("Pause the audio output on speaker clients: ")
                    Case CHANGE_AUDIO_EVENT.RESUME_AUDIO
                        stb.Append("Resume the audio output on speaker clients: ")
                    Case Else
                        ' An event outside 1 to 4 still lists the clients but shows the missing
                        ' choice in the error style.
                        stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No Audio Control Action Selected)</font>")
                End Select
                ' b records whether the first client has been written: the first one goes on the
                ' prefix line and each later one on its own line.
                b = False
                If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                    For Each sc As clsSpeakerClientInfo In SCList
                        If sc IsNot Nothing Then
                            If Not b Then
                                stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                stb.Append(Global_Utils.SCString(sc))
                                stb.Append("</font>")
                                b = True
                            Else
                                ' Each later client starts on a new line, indented by 57
                                ' non-breaking spaces so it sits under the first name.
                                stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(57))
                                stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                stb.Append(Global_Utils.SCString(sc))
                                stb.Append("</font>")
                            End If
                        End If
                    Next
                End If
            Else
                ' With no clients and no defined event, no case matches and the summary is an
                ' empty string.
                Select Case AudioEvent
                    Case CHANGE_AUDIO_EVENT.MUTE_AUDIO
                        stb.Append("Mute the audio on all speaker clients." & vbCrLf)
                    Case CHANGE_AUDIO_EVENT.UNMUTE_AUDIO
                        stb.Append("Unmute the audio on all speaker clients." & vbCrLf)
                    Case CHANGE_AUDIO_EVENT.PAUSE_AUDIO
                        stb.Append("Pause the audio output on all speaker clients." & vbCrLf)
                    Case CHANGE_AUDIO_EVENT.RESUME_AUDIO
                        stb.Append("Resume the audio output on all speaker clients." & vbCrLf)
                End Select
            End If
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in (Change Audio Action)/Format UI: " & ex.Message)
            stb.Append("Exception in (Change Audio Action)/Format UI: " & ex.Message)
        End Try
        'Return results
        Return stb.ToString
    End Function

#Region "Option Properties"
    ''' <summary>
    ''' Integer view of the event; unlike AudioEvent it stores any number unchecked and leaves
    ''' mvarAudioEventSet alone, so an out-of-range value shows up only as ActionConfigured
    ''' returning False.
    ''' </summary>
    Public Property audio_value As Integer
        Get
            Return mvarAudioEvent
        End Get
        Set(value As Integer)
            mvarAudioEvent = CType(value, CHANGE_AUDIO_EVENT)
        End Set
    End Property
    Public Property AudioEvent() As CHANGE_AUDIO_EVENT
        Get
            Return mvarAudioEvent
        End Get
        Set(value As CHANGE_AUDIO_EVENT)
            ' An undefined value keeps the previous event and only clears the set flag, e.g.
            ' setting 9 after MUTE_AUDIO leaves MUTE_AUDIO in place.
            If [Enum].IsDefined(GetType(CHANGE_AUDIO_EVENT), value) Then
                mvarAudioEvent = value
                mvarAudioEventSet = True
            Else
                mvarAudioEventSet = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Appends the client as given and creates the list on first use; no duplicate or Nothing check
    ''' is made here, and FormatUI skips Nothing entries.
    ''' </summary>
    Public Sub AddDestination(sClient As clsSpeakerClientInfo)
        Try
            Try
                If SCList Is Nothing Then
                    SCList = New List(Of clsSpeakerClientInfo)
                End If
                SCList.Add(sClient)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Accepts one destination or a comma-separated list, each given as host, host:instance or
    ''' host:instance:hst, and appends them to SCList without clearing it.
    ''' </summary>
    Public Sub AddDestination(sDest As String)
        If Not String.IsNullOrEmpty(sDest) Then
            If Not String.IsNullOrEmpty(sDest.Trim) Then
                Dim dstList As List(Of String) = New List(Of String)
                ' Blank segments between commas are dropped; the segments that are kept are
                ' trimmed later, when they are parsed.
                If sDest.Contains(",") Then
                    Dim ddd() As String = Split(sDest, ",")
                    If ddd Is Nothing Then Exit Sub
                    For Each s As String In ddd
                        If s IsNot Nothing Then
                            If Not String.IsNullOrEmpty(s.Trim) Then
                                dstList.Add(s)
                            End If
                        End If
                    Next
                Else
                    dstList.Add(sDest)
                End If
                If dstList IsNot Nothing AndAlso dstList.Count >= 1 Then
                    If SCList Is Nothing Then
                        SCList = New List(Of clsSpeakerClientInfo)
                    End If
                    Dim newSC As clsSpeakerClientInfo
                    For Each smClient As String In dstList
                        If smClient IsNot Nothing Then
                            If Not String.IsNullOrEmpty(smClient.Trim) Then
                                ' For "den:1:HST" the host is "den" and the instance "1", and the
                                ' third part matches "hst" case-insensitively, which sets HSTouch;
                                ' any further parts are ignored.
                                If smClient.Contains(":") Then
                                    Dim sddd() As String = Split(smClient, ":")
                                    If sddd.Length < 2 Then
                                        Exit Sub
                                    Else
                                        newSC = New clsSpeakerClientInfo
                                        newSC.Host = sddd(0).Trim
                                        newSC.Instance = sddd(1).Trim
                                        If sddd.Length > 2 Then
                                            If sddd(2).Trim.ToLower = "hst" Then
                                                newSC.HSTouch = True
                                            End If
                                        End If
                                        SCList.Add(newSC)
                                    End If
                                Else
                                    ' A bare host gets instance "*"; e.g. " kitchen" becomes host
                                    ' "kitchen" with instance "*".
                                    newSC = New clsSpeakerClientInfo
                                    newSC.Host = smClient.Trim
                                    newSC.Instance = "*"
                                    SCList.Add(newSC)
                                End If
                            End If
                        End If
                    Next

                End If
            End If
        End If
    End Sub
#End Region

End Class
End Namespace
