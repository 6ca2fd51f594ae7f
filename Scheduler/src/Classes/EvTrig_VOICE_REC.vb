' Implements a serializable voice-recognition event trigger that keeps its settings (phrase,
' subtype, speaker-client list and bit flags) and exposes them through EvTrig_BASE so the event
' engine can configure, show and evaluate it. Web post-backs reach ProcessPostUI, which reads the
' query-string pairs addressed to this trigger's group and ID and updates the phrase, the speaker
' clients and the confirm flag. It calls CreateVoiceCommands when the phrase changes. FormatUI
' renders an HTML summary from the same state, and TriggerConfigured checks that state and copies
' the result into the TRIGGER_CONFIGURED bit. TriggerTrue decides at run time whether an incoming
' phrase and its source fire the trigger, with subtype 1 matching a phrase and subtype 4 matching
' a speaker client.
Imports HomeSeerAPI
Imports System.Web
Imports Newtonsoft.Json

Namespace Classes

#Region "VOICE_REC TRIGGER OBJECT"
<Serializable()> Public Class EvTrig_VOICE_REC
    Implements EvTrig_BASE

    ''' <summary>
    ''' Backing store for UIMessage; both accessors turn Nothing into an empty string, so readers
    ''' never receive Nothing.
    ''' </summary>
    Private mvarMessage As String = ""
    ''' <summary>
    ''' Compared in ProcessPostUI with the group ID decoded from each posted control name, so only
    ''' controls for this group are applied.
    ''' </summary>
    Private mvarTriggerGroupID As Int16
    ''' <summary>
    ''' When True, SubTriggerName returns an empty string for every subtype.
    ''' </summary>
    Private mvarCondition As Boolean
    Private mvarRef As Integer
    ''' <summary>
    ''' Bit flags read and changed only through Misc, Misc_Set and Misc_Clear; this file uses the
    ''' VOICE_CONFIRM and TRIGGER_CONFIGURED bits.
    ''' </summary>
    Private mvarTrigMISC As UInt32
    ''' <summary>
    ''' Subtype 1 fires on a specific phrase from the microphone; subtype 4 fires on any phrase from
    ''' a listed speaker client.
    ''' </summary>
    Private mvarTriggerSubType As Integer
    ''' <summary>
    ''' Phrase matched for subtype 1; the TriggerSubType setter empties it when subtype 4 is chosen.
    ''' </summary>
    Public VoiceCommand As String = ""
    ''' <summary>
    ''' TriggerConfigured reports False if this holds a value that is not defined in enumVCMDType.
    ''' </summary>
    Public VoiceCommandType As HomeSeerAPI.Enums.enumVCMDType
    ''' <summary>
    ''' Speaker clients for subtype 4; ProcessPostUI replaces the whole list on each post of the
    ''' SpeakerClients control.
    ''' </summary>
    Private SCList As New List(Of clsSpeakerClientInfo)

    ''' <summary>
    ''' Reads the VOICE_CONFIRM bit, which the Confirm control in ProcessPostUI also sets and
    ''' clears.
    ''' </summary>
    Public Function VRConfirm() As Boolean
        Return Misc(evTrigMISC.VOICE_CONFIRM)
    End Function
    Public Sub SetVRConfirm(ByVal value As Boolean)
        If value Then Misc_Set(evTrigMISC.VOICE_CONFIRM) Else Misc_Clear(evTrigMISC.VOICE_CONFIRM)
    End Sub

    ''' <summary>
    ''' Not written to JSON, so this text is not kept across serialization.
    ''' </summary>
    <JsonIgnore()>
    Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
        Get
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                mvarMessage = ""
                Exit Property
            End If
            mvarMessage = value
        End Set
    End Property

    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Both accessors fold 2 and 3 into 1 and 5 into 4. For example, setting 3 stores 1, and
    ''' setting 5 stores 4 and empties VoiceCommand.
    ''' </summary>
    Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
        Get
            If mvarTriggerSubType = 2 Or mvarTriggerSubType = 3 Then mvarTriggerSubType = 1
            If mvarTriggerSubType = 5 Then mvarTriggerSubType = 4
            Return mvarTriggerSubType
        End Get
        Set(ByVal value As Integer)
            If value = 2 Or value = 3 Then value = 1
            If value = 5 Then value = 4

            ' Voice commands are rebuilt only when the subtype changes, after the new state is
            ' stored. Failures are ignored.
            Dim bChanged As Boolean = (value <> mvarTriggerSubType)

            mvarTriggerSubType = value

            Select Case value
                Case 1, 2, 3
                    VoiceCommandType = 1
                ' Subtype 4 matches on the speaker client, not the phrase, so any old phrase is
                ' dropped.
                Case 4
                    VoiceCommandType = 1
                    VoiceCommand = ""
            End Select

            If bChanged Then
                Try
                    ' Runs after VoiceCommand is updated above, so the rebuild sees the new state,
                    ' including an emptied phrase for subtype 4.
                    CreateVoiceCommands()
                Catch
                End Try
            End If
        End Set
    End Property
    Public ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            Return 4
        End Get
    End Property
    Public ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
        Get
            Return Me.SubTriggerName(-1)
        End Get
    End Property
    ''' <summary>
    ''' A negative iSubTrig means the current subtype. Only subtypes 1 and 4 have names; any other
    ''' number returns an empty string.
    ''' </summary>
    Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            If mvarCondition Then Return "" 'no subtriggers if this is a condition

            Dim iST As Integer
            If iSubTrig < 0 Then iST = mvarTriggerSubType Else iST = iSubTrig

            Select Case iST
                Case 1
                    Return "A Specific Phrase was Recognized"
                Case 4
                    Return "Any Phrase was Recognized Coming from a Specific Microphone"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' This getter has a side effect: each read sets or clears the TRIGGER_CONFIGURED bit in
    ''' iTrigMisc to match the result.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            Dim bRet As Boolean = True
            'Parameter options are dependent upon the type of voice rec trigger

            Select Case mvarTriggerSubType
                ' Phrase subtypes need a non-empty VoiceCommand.
                Case 1, 2, 3
                    'There needs to be a phrase to wait for
                    If StringIsNullOrEmpty(VoiceCommand) Then bRet = False Else bRet = True

                ' Needs at least one entry in SCList, even an entry that is Nothing.
                Case 4
                    'Any phrase from any speaker client identified

                    If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                        bRet = True
                    Else
                        bRet = False
                    End If

                Case 5
                    'The nth phrase for a given VC object - Not yet implemented

                    bRet = False

                Case Else
                    bRet = False

            End Select

            ' This check runs after the subtype check, so a valid phrase or client list still
            ' fails when VoiceCommandType is not a defined enum value.
            If [Enum].IsDefined(GetType(HomeSeerAPI.Enums.enumVCMDType), VoiceCommandType) = False Then
                bRet = False
            End If

            If bRet = True Then
                Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
            Else
                Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
            End If

            Return bRet
        End Get
    End Property
    Public ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
        Get
            Return "A Phrase Was Recognized"
        End Get
    End Property

    ''' <summary>
    ''' With DefaultValue 0 and IgnoreAndPopulate, a 0 is left out of the JSON, and a missing value
    ''' is filled with 0 on read.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
        Get
            Return mvarTriggerGroupID
        End Get
        Set(ByVal Value As Short)
            mvarTriggerGroupID = Value
        End Set
    End Property
    Public Property evRef As Integer Implements EvTrig_BASE.evRef
        Get
            Return mvarRef
        End Get
        Set(Value As Integer)
            mvarRef = Value
        End Set
    End Property

    Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
        Get
            Return TRIGGER_TYPE.TYPE_VOICE_REC
        End Get
    End Property
    ''' <summary>
    ''' The flags are not serialized through this property.
    ''' </summary>
    <JsonIgnore()> Public Property iTrigMisc As UInt32 Implements EvTrig_BASE.iTrigMisc
        Get
            Return mvarTrigMISC
        End Get
        Set(value As UInt32)
            mvarTrigMISC = value
        End Set
    End Property
    ''' <summary>
    ''' Bitwise AND, so the result is True if any bit in CheckMisc is set; checking a mask with two
    ''' bits where only one is set still returns True.
    ''' </summary>
    Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
        'Returns True if a MISC bit is set, else False
        If (mvarTrigMISC And CheckMisc) Then Return True Else Return False
    End Function
    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        'SETS a MISC bit in a long word
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        'CLEARS a MISC bit in a long word
        mvarTrigMISC = mvarTrigMISC And Not (Misc)
    End Sub

    ''' <summary>
    ''' Returns an empty string; this trigger builds no markup here.
    ''' </summary>
    Friend Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI

        Dim sb As New Text.StringBuilder

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Returns an empty string on success, the exception text if parsing failed, or a notice when
    ''' some speaker-client entry had no ":" separator.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        'Process the post back from the web server
        'Parse out the data using the query string helper
        'The return string will be empty if everything is processed OK
        Dim s As String

        ' Empty post data changes nothing.
        If StringIsNullOrEmpty(Data) Then Return ""

        Dim parts As Collections.Specialized.NameValueCollection
        Dim sb As New Text.StringBuilder
        Dim sKey As String, sVal As String
        Dim EI As eventsPageBuilder.EventWebControlInfo
        Dim SC As clsSpeakerClientInfo
        Dim Hosts() As String = Nothing
        Dim temp As New List(Of clsSpeakerClientInfo)
        Dim bNewFormat As Boolean = False, bCommandChange As Boolean = False

        Try
            parts = HttpUtility.ParseQueryString(Data)
            If parts IsNot Nothing Then
                'Loop through the name value pairs of the response
                If parts.Count > 0 Then
                    For i As Integer = 0 To parts.Count - 1
                        sKey = parts.GetKey(i)
                        sVal = parts(sKey).Trim

                        If Not StringIsNullOrEmpty(sKey) Then
                            'Note: Ignore the ID field - it is just used in a lookup later on to process the HTML 
                            If sKey.Trim <> "id" Then
                                ' Each key is decoded into a group ID, a trigger ID and a control
                                ' name; keys that fail to decode are ignored.
                                EI = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                                If EI.Decoded Then
                                    With EI
                                        ' Only controls for this trigger group and this TriggerID
                                        ' are applied; all others are skipped.
                                        If .EventTriggerGroupID = mvarTriggerGroupID And .TriggerORActionID = TriggerID Then
                                            Select Case EI.Name_or_ID
                                                Case "SpeakerClients"
                                                    If sVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(sVal.Trim) Then
                                                        ' Clients arrive as one "|"-separated string, and
                                                        ' each piece is decoded by SCStringDecode. Pieces
                                                        ' that decode to Nothing are dropped. For example
                                                        ' "hostA:1|hostB" gives two clients, and the second
                                                        ' sets bNewFormat because it has no ":".
                                                        Hosts = Split(sVal, "|")
                                                        If Hosts IsNot Nothing AndAlso Hosts.Length > 0 Then
                                                            For Each s In Hosts
                                                                SC = SCStringDecode(s)
                                                                If SC IsNot Nothing Then
                                                                    If s.Contains(":") = False Then
                                                                        bNewFormat = True
                                                                    End If
                                                                    temp.Add(SC)
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                    ' The list is replaced even when the posted value is
                                                    ' empty, which clears every selected client.
                                                    If Me.SCList Is Nothing Then Me.SCList = New List(Of clsSpeakerClientInfo) Else Me.SCList.Clear()
                                                    For Each SC In temp
                                                        If SC IsNot Nothing Then Me.SCList.Add(SC)
                                                    Next

                                                Case "Phrase"
                                                    If sVal Is Nothing Then sVal = ""
                                                    If Me.VoiceCommand Is Nothing Then Me.VoiceCommand = ""
                                                    ' Only a real change sets bCommandChange, so voice
                                                    ' commands are not rebuilt when the same phrase is
                                                    ' posted again.
                                                    If Me.VoiceCommand <> sVal Then bCommandChange = True
                                                    Me.VoiceCommand = sVal

                                                Case "Confirm"
                                                    ' Values other than checked and unchecked leave the
                                                    ' VOICE_CONFIRM bit as it is.
                                                    Select Case sVal.Trim.ToLower
                                                        Case "checked"
                                                            Misc_Set(evTrigMISC.VOICE_CONFIRM)

                                                        Case "unchecked"
                                                            Misc_Clear(evTrigMISC.VOICE_CONFIRM)

                                                    End Select

                                            End Select

                                        End If
                                    End With
                                End If
                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Changes applied before the exception stay in place; the message is logged and also
            ' returned to the caller.
            WriteMon("Error", "Exception in Voice Rec Trigger/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Voice Rec Trigger/Process Post UI: " & ex.Message)
        End Try

        ' This is a separate Try block, so a phrase change that was stored before a parsing
        ' exception still triggers the rebuild.
        Try
            'Writes to the XML file if changes have occurred
            If bCommandChange Then CreateVoiceCommands()
        Catch ex As Exception
        End Try


        'Returns empty if everything is successful
        Dim tmp As String = sb.ToString
        If tmp Is Nothing Then tmp = ""
        ' The format notice is returned only when no error text exists, so an error message takes
        ' priority.
        If String.IsNullOrEmpty(tmp) And bNewFormat = True Then tmp =
            "One or more of your Speaker client entries was modified to be in Host:Instance format."
        Return tmp

    End Function

    ''' <summary>
    ''' Returns the HTML description of the trigger. Selections use the event_Txt_Selection font
    ''' class and missing data uses event_Txt_Error. Each opened font tag is closed before the
    ''' method returns.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Dim sb As New Text.StringBuilder
        Try
            Select Case mvarTriggerSubType
                Case 1, 2, 3
                    sb.Append("The phrase ")
                    If String.IsNullOrEmpty(VoiceCommand) Then
                        sb.Append(HTML_Font("", "", "event_Txt_Error"))
                    Else
                        sb.Append("'")
                        sb.Append(HTML_Font("", "", "event_Txt_Selection"))
                    End If
                    ' The phrase is HTML-encoded before output; when it is empty, an error-styled
                    ' placeholder is shown and no quotes are added.
                    sb.Append(IIf(String.IsNullOrEmpty(VoiceCommand), "(No Phrase Configured)", HttpUtility.HtmlEncode(VoiceCommand)))
                    sb.Append("</font>")
                    If Not String.IsNullOrEmpty(VoiceCommand) Then sb.Append("'")
                    sb.Append(" was recognized.")

                Case 4
                    sb.Append("Any phrase was recognized coming from speaker clients ")
                    If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                        Dim bAdded As Boolean = False
                        sb.Append(HTML_Font("", "", "event_Txt_Selection"))
                        ' If the single entry is Nothing, the selection font is closed and an
                        ' error font is opened, and the "</font>" added later closes that error
                        ' font.
                        If SCList.Count = 1 Then
                            If SCList(0) IsNot Nothing Then
                                sb.Append(SCString(SCList(0)))
                            Else
                                sb.Append("</font>" &
                                          HTML_Font("", "", "event_Txt_Error") &
                                          "(Bad Speaker Client Data)")
                            End If

                        Else
                            ' Entries that are Nothing are skipped and the rest are joined with ",
                            ' ", so [A, Nothing, B] shows "A, B".
                            For Each sc As clsSpeakerClientInfo In SCList
                                If sc IsNot Nothing Then
                                    If Not bAdded Then
                                        bAdded = True
                                        sb.Append(SCString(sc))
                                    Else
                                        sb.Append(", " & SCString(sc))
                                    End If
                                End If
                            Next
                        End If
                        sb.Append("</font>")
                    Else
                        sb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Speaker Clients Selected)</font>")
                    End If

                Case Else
                    ' Any other subtype produces no text.
                    Return ""

            End Select
        Catch ex As Exception
            sb.Append("Exception formatting display of voice recognition trigger: " & ex.Message)
        End Try

        Return sb.ToString

    End Function

    <System.ComponentModel.DefaultValue(False)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Condition As Boolean Implements EvTrig_BASE.Condition
        Get
            Return mvarCondition
        End Get
        Set(ByVal Value As Boolean)
            mvarCondition = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates the list if it is Nothing, so AddClient has a list to add to afterwards.
    ''' </summary>
    Public Sub ClearClientList()
        If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
        SCList.Clear()
    End Sub
    ''' <summary>
    ''' Any exception is swallowed, so if SCList is Nothing the client is silently not added.
    ''' </summary>
    Public Sub AddClient(sc As clsSpeakerClientInfo)
        Try
            SCList.Add(sc)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Compares exact "host:instance" strings, case-sensitive and with no "*" wildcard handling,
    ''' unlike TriggerTrue. A Nothing list or entry ends in the Catch and returns False.
    ''' </summary>
    Public Function IsSpeakerSelected(host As String, instance As String) As Boolean
        Try
            For Each sc In SCList
                If sc.Host & ":" & sc.Instance = host & ":" & instance Then Return True
            Next
        Catch ex As Exception
        End Try

        Return False

    End Function
    Public Function TriggerTrue(ByVal Parsed_Phrase As String,
                                ByVal Command_Phrase As String,
                                ByVal VCID As Integer,
                                ByVal FromHost As String,
                                ByVal FromDevice As clsEventTriggerEval_VOICEREC.enumFrom,
                                ByVal Phone_Line As Integer) As Boolean

        ' Nothing inputs are turned into empty strings so the ToLower and decode calls below do
        ' not fail on Nothing.
        If Parsed_Phrase Is Nothing Then Parsed_Phrase = ""
        If Command_Phrase Is Nothing Then Command_Phrase = ""
        If FromHost Is Nothing Then FromHost = ""

        Select Case mvarTriggerSubType
            Case 4
                ' Any phrase identified - the decision is based upon the source:
                ' 	- Any host AND any instance = comes from any source
                ' 	- Any host and specific instance = comes from any client that matches the instance number, no matter which host it comes from
                ' 	- Specific host AND any instance = comes from any client belonging to the specific host
                ' 	- Specific host AND specific instance = comes from a VC that matches both the host and the instance  
                Dim SC_From As clsSpeakerClientInfo
                Dim SCE As clsSpeakerClientInfo

                ' A phone source fires subtype 4 before the client list is checked, even when the
                ' list is empty.
                If FromDevice = clsEventTriggerEval_VOICEREC.enumFrom.Phone Then
                    'Support for the "any speaker client" selection that includes phones 
                    Return True
                Else
                    ' The source host string is decoded the same way as the posted entries; if it
                    ' cannot be decoded, the trigger does not fire.
                    SC_From = Global_Utils.SCStringDecode(FromHost)
                    If SC_From Is Nothing Then Return False 'If the sc from cannot be decoded evaluate to false

                    If SCList Is Nothing Then Return False 'there isn't a client host list
                    If SCList.Count < 1 Then Return False  'there isn't any data in the client host list
                End If

                For Each SCE In SCList
                    If SCE IsNot Nothing Then
                        ' A missing host or instance is written back into the stored entry as "*",
                        ' which changes SCList.
                        If SCE.Host Is Nothing Then SCE.Host = "*"
                        If SCE.Instance Is Nothing Then SCE.Instance = "*"

                        ' The first entry that matches wins. Comparisons are trimmed and
                        ' case-insensitive, and "*" matches anything. For example, entry "*:2"
                        ' matches source "hostX:2", and entry "hostX:*" matches "HOSTX:7".
                        If SCE.Host.Trim = "*" Then '        Any Host, 
                            If SCE.Instance.Trim = "*" Then
                                ' Any Host, Any Instance == match
                                Return True

                            ElseIf SCE.Instance.Trim.ToLower = SC_From.Instance.Trim.ToLower Then
                                ' Any Host, Specific Instance - It also matches since the Instance == SC_From Instance
                                Return True

                            End If

                        ElseIf SCE.Host.Trim.ToLower = SC_From.Host.Trim.ToLower Then
                            ' Specific Host matched
                            If SCE.Instance.Trim = "*" Then
                                ' Specific Host, Any Instance - Host part matches so it is a match
                                Return True

                            ElseIf SCE.Instance.Trim.ToLower = SC_From.Instance.Trim.ToLower Then
                                ' Specific Host, Specific Instance - Host, Instance match
                                Return True

                            End If
                        End If

                    End If
                Next

                Return False

            ' The phrase match uses lowercase copies of both strings and passes 0 to
            ' MatchedVRPhrase.
            Case Else
                'For voice rec events, both a Voice Command Recognized AND Voice Confirmed trigger types.
                'The trigger is true if both the phrase includes/matches the one selected by the trigger,
                'and the sound is coming from the microphone.

                If MatchedVRPhrase(VoiceCommand.ToLower, Command_Phrase.ToLower, 0) Then
                    ' Even with a matching phrase, only subtypes 1 to 3 from the microphone fire;
                    ' any other subtype or source returns False.
                    Select Case mvarTriggerSubType
                        Case 1, 2, 3
                            If FromDevice = clsEventTriggerEval_VOICEREC.enumFrom.Microphone Then
                                'Correct phrase and from microphone

                                Return True
                            End If
                    End Select
                End If

        End Select

        Return False

    End Function

End Class
#End Region

End Namespace
