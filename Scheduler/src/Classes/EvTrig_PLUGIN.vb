' Represents an event trigger whose logic lives in an external plug-in. It stores the plug-in
' name, the instance and a trigger-info record (mvarTI), and forwards nearly every question to the
' plug-in holder found by Plug(). Editing runs BuildUI to render either a plug-in picker or the
' plug-in's own trigger form, then ProcessPostUI to route posted fields back to the plug-in and
' keep the record it returns. FormatUI renders the saved trigger as text, and TriggerTrue asks the
' plug-in whether the trigger fires. Calls into the plug-in are mostly wrapped so that failures
' become default values or messages.
Imports System.Text
Imports HomeSeerAPI

Namespace Classes

    <Serializable()>
    Public Class EvTrig_PLUGIN
        Implements EvTrig_BASE

        ''' <summary>
        ''' Write-only setter for the chosen plug-in name. Null becomes an empty string, so pi_Name
        ''' and Plug() can call Trim without a null check. ProcessPostUI sets it from the
        ''' "PlugSelect" field.
        ''' </summary>
        Public WriteOnly Property mvarPIName() As String
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                mvarPlugName = Value
            End Set
        End Property
        ''' <summary>
        ''' Unlike the name setter, this also copies the instance into mvarTI.Instance, so the
        ''' record passed to the plug-in names the same instance that Plug() looks up.
        ''' </summary>
        Public WriteOnly Property mvarPIInstance() As String
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                mvarInstance = Value
                mvarTI.Instance = Value
            End Set
        End Property

        Private mvarMessage As String = ""
        ''' <summary>
        ''' Not written to JSON, since the message is transient UI text. It reads back as an empty
        ''' string rather than null.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Resolves the plug-in holder again on every call: first by ID using the name, then by
        ''' name plus instance. A blank name returns Nothing at once, and callers treat Nothing as
        ''' no plug-in chosen or not running. Code that calls Plug() several times, as BuildUI does,
        ''' repeats the lookup each time.
        ''' </summary>
        Private Function Plug() As AbstractPluginHolder
            If String.IsNullOrEmpty(Me.pi_Name.Trim()) Then Return Nothing
            Dim oPIh As AbstractPluginHolder = Nothing
            oPIh = PluginUtil.GetPluginHolderByID(Me.pi_Name)
            If oPIh Is Nothing Then
                oPIh = PluginUtil.GetPlugin(Me.pi_Name, Me.pi_Instance)
            End If
            Return oPIh
        End Function
        ''' <summary>
        ''' True only when a holder is found and it reports a non-empty PluginId. Any lookup
        ''' exception also yields False.
        ''' </summary>
        Public Function IsJUIPlugin() As Boolean
            Try
                Dim oPlug As AbstractPluginHolder = Me.Plug
                If oPlug IsNot Nothing AndAlso oPlug.PluginId <> "" Then Return True
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' With no holder, Plug returns Nothing and the member access throws, which the Catch turns
        ''' into False.
        ''' </summary>
        Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Try
                    Return Me.Plug.HasConditions(TriggerNumber)
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property
        ''' <summary>
        ''' An exception here reports True, while a missing holder reports False.
        ''' </summary>
        Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Try
                    Dim oPlug As AbstractPluginHolder = Me.Plug
                    If oPlug IsNot Nothing Then Return oPlug.HasTriggers
                    Return False
                Catch ex As Exception
                    Return True
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Counts subtriggers for the trigger number currently stored in mvarTI.TANumber. It gives
        ''' zero when there is no plug-in or on error.
        ''' </summary>
        Private ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Try
                    If Me.Plug IsNot Nothing Then
                        Return Me.Plug.SubTriggerCount(mvarTI.TANumber)
                    Else
                        Return 0
                    End If
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property
        Public ReadOnly Property TriggerCount() As Integer
            Get
                Try
                    Dim oPlug As AbstractPluginHolder = Me.Plug
                    If oPlug IsNot Nothing Then Return oPlug.TriggerCount
                    Return 0
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Parameterless form required by the interface; it always returns an empty string.
        ''' </summary>
        Private ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Uses the trigger number stored in mvarTI. The two-argument form below takes any trigger
        ''' number.
        ''' </summary>
        Private ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Try
                    Return Me.Plug.SubTriggerName(mvarTI.TANumber, iSubTrig)
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property
        Public ReadOnly Property SubTriggerName(ByVal iTrigger As Integer, ByVal iSubTrig As Integer) As String

            Get
                Try
                    Return Me.Plug.SubTriggerName(iTrigger, iSubTrig)
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Besides asking the plug-in, this getter writes the answer into the TRIGGER_CONFIGURED
        ''' bit of mvarTrigMISC, so reading it keeps Misc(TRIGGER_CONFIGURED) in step with the
        ''' plug-in. No plug-in or an error counts as not configured and clears the bit.
        ''' </summary>
        Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim bRes As Boolean = False
                Try
                    Dim oPlug As AbstractPluginHolder = Me.Plug
                    If oPlug IsNot Nothing Then bRes = oPlug.TriggerConfigured(mvarTI, mvarCondition)
                Catch
                    bRes = False
                End Try
                If bRes Then
                    Me.Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Me.Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return bRes
            End Get
        End Property

        ''' <summary>
        ''' Asks the plug-in whether this trigger uses device dvRef, passing the stored record and
        ''' the condition flag. It returns False when there is no plug-in or on error.
        ''' </summary>
        Public Function TriggerReferencesDevice(ByVal dvRef As Integer) As Boolean
            Dim bRes As Boolean = False
            Try
                Dim oPIh As AbstractPluginHolder = Me.Plug
                If oPIh IsNot Nothing Then bRes = oPIh.TriggerReferencesDevice(mvarTI, dvRef, mvarCondition)
            Catch
                bRes = False
            End Try

            Return bRes
        End Function

        ''' <summary>
        ''' Returns Nothing, not an empty array, when there is no plug-in or the call fails, so
        ''' callers must test for Nothing.
        ''' </summary>
        Public Function TriggerReferencedDevices() As Integer()
            Try
                Dim oPIh As AbstractPluginHolder = Me.Plug
                If oPIh IsNot Nothing Then Return oPIh.TriggerReferencedDevices(mvarTI, mvarCondition)
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' With IgnoreAndPopulate, a group ID of 0 is left out of the JSON and is restored as 0
        ''' when the property is missing on read.
        ''' </summary>
        <System.ComponentModel.DefaultValue(CShort(0)),
            Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal Value As Short)
                mvarTriggerGroupID = Value
            End Set
        End Property
        Private mvarTriggerGroupID As Short
        Private mvarLast_Trigger_Time As DateTime
        Private mvarlasttriggertimevalid As Boolean
        Private mvarRetrigger_Delay As Integer
        Private mvarTriggered As Boolean

        ''' <summary>
        ''' The event reference lives inside mvarTI rather than in a separate field, so every
        ''' plug-in call that receives mvarTI also carries the owning event. BuildUI may overwrite
        ''' it from decoded control info.
        ''' </summary>
        Public Property evRef() As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarTI.evRef
            End Get
            Set(ByVal Value As Integer)
                mvarTI.evRef = Value
            End Set
        End Property

        Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_PLUGIN
            End Get
        End Property

        Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
            Get
                Try
                    ' For example, a trimmed name "Z" gives "A Z Event Occurs". A blank name, or
                    ' any error, gives the generic text.
                    If String.IsNullOrEmpty(pi_Name.Trim()) Then Return "A Plug-In Event Occurs"
                    Return "A " & pi_Name.Trim() & " Event Occurs"
                Catch
                    Return "A Plug-In Event Occurs"
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Name of plug-in trigger number iTrig, or an empty string when there is no plug-in or on
        ''' error.
        ''' </summary>
        Public ReadOnly Property PlugTriggerName(ByVal iTrig As Integer) As String

            Get
                Try
                    If Me.Plug IsNot Nothing Then
                        Return Me.Plug.TriggerName(iTrig)
                    Else
                        Return ""
                    End If
                Catch
                    Return ""
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Selects which of the plug-in's triggers this is, stored as mvarTI.TANumber. The
        ''' one-argument SubTriggerName and SubTriggerCount read it.
        ''' </summary>
        Public Property PlugTriggerType() As Integer
            Get
                Return mvarTI.TANumber
            End Get
            Set(ByVal Value As Integer)
                mvarTI.TANumber = Value
            End Set
        End Property
        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTI.SubTANumber
            End Get
            Set(ByVal Value As Integer)
                ' A failed assignment to mvarTI.SubTANumber is ignored and leaves the old value in
                ' place.
                Try
                    mvarTI.SubTANumber = Value
                Catch
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Bit mask of evTrigMISC flags, read and changed through Misc, Misc_Set and Misc_Clear.
        ''' </summary>
        Private mvarTrigMISC As UInteger
        ''' <summary>
        ''' Excluded from JSON, so flags such as TRIGGER_CONFIGURED are not written with the
        ''' trigger. TriggerConfigured recomputes that flag whenever it is read.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal Value As UInteger)
                Me.mvarTrigMISC = Value
            End Set
        End Property

        ''' <summary>
        ''' Tests flags by bitwise And. With a mask of 6 and a flag of 2, 6 And 2 = 2, which is
        ''' nonzero, so the result is True. With a flag of 1 the result is 0, so False. Passing
        ''' several flags at once returns True if any of them is set.
        ''' </summary>
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If (Me.mvarTrigMISC And CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Or sets the given bit or bits and leaves the others alone. Setting a bit that is already
        ''' set changes nothing.
        ''' </summary>
        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub

        ''' <summary>
        ''' And Not clears only the given bit or bits. A mask of 6 cleared of 2 gives 6 And Not 2 =
        ''' 4.
        ''' </summary>
        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = mvarTrigMISC And Not (Misc)
        End Sub

        ''' <summary>
        ''' Renders the editing HTML for this trigger. With no plug-in chosen, it offers a drop list
        ''' of running plug-ins that have triggers. Once a name is set, it either reports the
        ''' plug-in as unavailable or returns the plug-in's own TriggerBuildUI output. Errors
        ''' replace the output with a red message.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Dim sb As New StringBuilder
            Dim s As String = ""

            ' Fallback text returned only by the early exits when the plug-in collection is
            ' missing or empty. The normal paths build their result in sb instead.
            s &= "<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>"
            s &= "No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer."
            s &= "</b></font><br>" & vbCrLf

            'Test for no ID
            Dim ctrlinfo As eventsPageBuilder.EventWebControlInfo
            Try
                ' Decodes the control name "Testing" plus the unique suffix. A failed decode
                ' leaves Decoded False and mvarTI.evRef unchanged.
                ctrlinfo = eventsPageBuilder.Util_Get_Control_Info("Testing" & sUnique)
            Catch ex As Exception
                ctrlinfo.Decoded = False
            End Try
            If ctrlinfo.Decoded Then
                mvarTI.evRef = ctrlinfo.EvRef
            End If
            Try

                ' Picker branch: no holder and no name stored. A stored name whose plug-in is down
                ' goes to the Else branch instead, so the user sees an unavailable message rather
                ' than a fresh picker.
                If Plug() Is Nothing AndAlso String.IsNullOrEmpty(Me.pi_Name.Trim()) Then
                    Dim dl As New clsJQuery.jqDropList("PlugSelect" & sUnique, "Events", True)
                    Dim plugCount As Integer = 0
                    dl.toolTip = "Use this list of plug-ins which offer Triggers to choose the plug-in trigger that you want to use."
                    ' The blank first item is selected by default, which is why a count of 1 later
                    ' means that no plug-in qualified.
                    dl.AddItem(" ", " ", True)
                    If PluginUtil.IOobjs Is Nothing Then
                        Return s
                    End If
                    If PluginUtil.IOobjs.Count < 1 Then Return s
                    Dim One As AbstractPluginHolder = Nothing
                    For c As Integer = 0 To PluginUtil.IOobjs.Count - 1
                        One = PluginUtil.IOobjs.Values(c)
                        ' Holders flagged HasNoInterface are skipped and not counted. plugCount
                        ' counts the rest, so the later message can tell "no plug-ins" apart from
                        ' "none with triggers".
                        If One IsNot Nothing AndAlso Not One.HasNoInterface Then
                            plugCount += 1
                            Try
                                ' A plug-in is listed if it reports triggers, or otherwise if any
                                ' of its trigger numbers from 1 to TriggerCount has conditions.
                                ' Exit For stops after the first match so the name is added once.
                                ' A failure for one plug-in is swallowed and the loop moves on.
                                If One.HasTriggers Then
                                    dl.AddItem(One.PluginName, One.PluginName, False)
                                Else
                                    For i As Integer = 1 To One.TriggerCount
                                        If One.HasConditions(i) Then
                                            dl.AddItem(One.PluginName, One.PluginName, False)
                                            Exit For
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                            End Try

                        End If
                    Next
                    If dl.items.Count = 1 Then
                        'only blank item
                        sb.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
                        If plugCount < 1 Then
                            sb.Append("No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer.")
                        Else
                            sb.Append("No plug-ins that support triggers were found.  If you believe this is in error, please make sure your plugins are running and connected to HomeSeer.")
                        End If
                        sb.Append("</b></font><br>" & vbCrLf)
                    Else
                        sb.Append(dl.Build & "<br>" & vbCrLf)
                    End If
                Else
                    Try
                        If Plug() Is Nothing Then
                            If Not String.IsNullOrEmpty(Me.pi_Name.Trim()) Then
                                ' The stored name is HTML-encoded before it goes into the page
                                ' text.
                                Return "The plug-in " & System.Web.HttpUtility.HtmlEncode(Me.pi_Name) & " is not running or is not connected to HomeSeer."
                            Else
                                Return "Error, could not get a reference to the plug-in. Plug-In name is empty."
                            End If
                        End If

                        ' The plug-in receives the unique suffix, the stored record and the
                        ' condition flag, and builds its own controls.
                        sb.Append(Plug().TriggerBuildUI(sUnique, mvarTI, mvarCondition))

                    Catch ex As Exception
                        ' Clearing sb drops any partial output, so only the error message is
                        ' returned.
                        sb.Length = 0
                        sb.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
                        sb.Append("Error calling the plug-in to get the trigger UI: " & ex.Message)
                        sb.Append("</b></font><br>" & vbCrLf)
                    End Try
                End If

            Catch ex As Exception
                sb.Length = 0
                sb.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
                sb.Append("Error generating Trigger UI for Plug-In Trigger: " & ex.Message)
                sb.Append("</b></font><br>" & vbCrLf)
            End Try

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Handles a form post for this trigger. It collects the posted fields that belong to this
        ''' trigger into a name/value set, hands them to the plug-in's TriggerProcessPostUI and
        ''' keeps the record the plug-in returns. The return string is empty unless the plug-in
        ''' returns a message or an error occurs.
        ''' </summary>
        Public Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            If Global_Utils.StringIsNullOrEmpty(Data) Then
                Return ""
            End If
            Dim parts As System.Collections.Specialized.NameValueCollection
            Dim pair As System.Collections.Specialized.NameValueCollection = New System.Collections.Specialized.NameValueCollection
            Dim sb As New System.Text.StringBuilder
            Try
                ' Data is a URL-encoded query string. A string with no pairs returns an empty
                ' result.
                parts = System.Web.HttpUtility.ParseQueryString(Data)
                If parts Is Nothing OrElse parts.Count <= 0 Then Return ""

                Dim key, value As String
                ' In the JUI path, "viewchange" holds Base64 of UTF-16 JSON describing one control
                ' change, and its Id and Value become the single forwarded pair. A bad Base64 or
                ' JSON string throws and is reported by the outer Catch.
                If parts("action") = "update_jui_trig" Then
                    'special processing for new JUI view
                    Dim encoded_data As String = parts("viewchange")
                    If encoded_data IsNot Nothing Then
                        Dim bytes() As Byte = Convert.FromBase64String(encoded_data)
                        Dim v As Web_UI_Util.JuiViewChange = Newtonsoft.Json.JsonConvert.DeserializeObject(Encoding.Unicode.GetString(bytes), GetType(Web_UI_Util.JuiViewChange))
                        pair.Add(v.Id, CStr(v.Value))
                    End If
                Else
                    'Trying to find the incoming vars for this plug-in
                    For i As Integer = 0 To parts.Count - 1
                        key = parts.GetKey(i)
                        value = parts(key).Trim

                        ' Blank keys and the "id" key are never forwarded.
                        If Not Global_Utils.StringIsNullOrEmpty(key) AndAlso key.Trim <> "id" Then

                            Dim PageControl As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                            ' Keys are encoded control names. Only controls from this trigger's
                            ' group with the given TriggerID are taken, so fields belonging to
                            ' other triggers on the same page are ignored.
                            If PageControl.Decoded AndAlso PageControl.EventTriggerGroupID = TriggerGroupID And PageControl.TriggerORActionID = TriggerID Then
                                Select Case PageControl.Name_or_ID
                                    Case "PlugSelect"
                                        ' Choosing a plug-in in the picker stores its name during
                                        ' the same pass, so the call below can already use it when
                                        ' other fields were posted too.
                                        Me.mvarPIName = value.Trim
                                    ' These are controls of the event page itself and are not
                                    ' passed to the plug-in.
                                    Case "Trigger_Select", "AddTrigger", "Delete", "DivTrigDrag", "TrigIFANDIFORIF",
                                         "EditTrig", "SaveTrig", "Trig", "SubTrig",
                                         "NewGlobalCondition", "DivGCondDrag", "GlobalCondEditAll", "AddGlobalCondition",
                                         "GlobalCondTrigIFANDIFORIF", "EditGlobalCond", "SaveGlobalCond", "GlobalCond",
                                         "SubGlobalCond", "DeleteGlobalCond"
                                        'do nothing
                                    Case Else
                                        ' Any other field of this trigger is treated as belonging
                                        ' to the plug-in.
                                        pair.Add(key, value)
                                End Select

                            End If
                        End If

                    Next
                End If
                'Does the plug-in have any info?


                If Not String.IsNullOrEmpty(pi_Name.Trim) AndAlso pair IsNot Nothing AndAlso pair.Count > 0 Then
                    Try
                        ' The returned record replaces mvarTI wholesale, and DataOut is moved into
                        ' DataIn so the next call sees the data the plug-in produced. If Plug
                        ' returns Nothing here, the call throws and the Catch reports it with the
                        ' plug-in name.
                        Dim result As HomeSeerAPI.IPlugInAPI.strMultiReturn = Me.Plug.TriggerProcessPostUI(pair, Me.mvarTI, mvarCondition)
                        Me.mvarTI = result.TrigActInfo
                        Me.mvarTI.DataIn = result.DataOut
                        'do returned values have anything for us?
                        If result.sResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(result.sResult.Trim) Then
                            ' A non-blank message from the plug-in becomes the return value.
                            sb.Length = 0
                            sb.Append(result.sResult)
                        End If
                    Catch ex As Exception
                        sb.Length = 0
                        sb.Append("Error, Exception calling Trigger Post UI in plug-in: " & Me.pi_Name & ": " & ex.Message)
                    End Try
                End If
            Catch ex As Exception
                sb.Length = 0
                sb.Append("Error, Exception in Plug-In Trigger Post UI: " & ex.Message)
            End Try

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Builds read-only text for the saved trigger from the plug-in's TriggerFormatUI. When no
        ''' plug-in is available, the text explains whether the name is missing or the plug-in is
        ''' not running.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            Dim sbReturn As New StringBuilder

            Try
                If Me.Plug Is Nothing Then
                    If Not String.IsNullOrEmpty(pi_Name.Trim()) Then
                        sbReturn.Append("The trigger for " & System.Web.HttpUtility.HtmlEncode(Me.pi_Name) & " cannot be displayed as the plug-in is not running or is not connected to HomeSeer.")
                    Else
                        sbReturn.Append("The trigger for the plug-in cannot be displayed because the plug-in has not been chosen or set for use with this trigger.")
                    End If
                    ' Exit Try skips the plug-in call and goes straight to the return.
                    Exit Try
                End If

                Dim sResult As String = ""
                sResult = Me.Plug.TriggerFormatUI(mvarTI, mvarCondition)
                ' A null or empty result from the plug-in leaves the output empty.
                If sResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(sResult) Then
                    sbReturn.Append(sResult)
                End If
            Catch ex As Exception
                If Not String.IsNullOrEmpty(pi_Name.Trim()) Then
                    sbReturn.Append(" ERROR: The trigger for " & System.Web.HttpUtility.HtmlEncode(pi_Name.Trim()) & " cannot be displayed due to this exception: " & ex.Message)
                Else
                    sbReturn.Append(" ERROR: The trigger for a plug-in cannot be displayed due to this exception: " & ex.Message)
                End If
            End Try

            Return sbReturn.ToString
        End Function

        ''' <summary>
        ''' The default False is left out of JSON and restored on read when missing.
        ''' </summary>
        <System.ComponentModel.DefaultValue(False),
            Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal Value As Boolean)
                ' The local copy is always updated. The plug-in's interface is told only when the
                ' holder is a PluginHolder, and any error in doing so is ignored, so the two
                ' values can differ.
                mvarCondition = Value
                Try
                    If TypeOf (Plug()) Is PluginHolder Then
                        DirectCast(Plug().GetInterface(), IPlugInAPI).Condition(mvarTI) = Value
                    End If
                Catch ex As Exception
                End Try
            End Set
        End Property
        ''' <summary>
        ''' Passed to the plug-in together with mvarTI in each trigger call; see Condition.
        ''' </summary>
        Private mvarCondition As Boolean 'local copy
        ''' <summary>
        ''' Public field backing pi_Name. mvarPIName writes it with null mapped to an empty string.
        ''' </summary>
        Public mvarPlugName As String = ""
        ''' <summary>
        ''' Never returns null, because a null field is reset to an empty string on read.
        ''' </summary>
        Public ReadOnly Property pi_Name() As String
            Get
                If mvarPlugName Is Nothing Then mvarPlugName = ""
                Return mvarPlugName
            End Get
        End Property

        ''' <summary>
        ''' Backing field for pi_Instance. It is written through mvarPIInstance, which also updates
        ''' mvarTI.Instance.
        ''' </summary>
        Public mvarInstance As String = ""
        Public ReadOnly Property pi_Instance() As String
            Get
                If mvarInstance Is Nothing Then mvarInstance = ""
                Return mvarInstance
            End Get
        End Property

        ''' <summary>
        ''' Record handed to the plug-in on every call. It holds evRef, TANumber, SubTANumber,
        ''' Instance and DataIn, and ProcessPostUI replaces it with what the plug-in returns.
        ''' </summary>
        Public mvarTI As IPlugInAPI.strTrigActInfo = New IPlugInAPI.strTrigActInfo ' Plug-in trigger information
        ''' <summary>
        ''' Decides whether the trigger fires for TrigInfo. The owning event is looked up by evRef,
        ''' and if it is missing the answer is False.
        ''' </summary>
        Public Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
            Dim evClass As EventClass = Nothing
            Try
                evClass = Scheduler.Global_Vars2.EventManager.GetEvent(Me.evRef)
            Catch ex As Exception
                evClass = Nothing
            End Try
            If evClass Is Nothing Then
                Return False
            ElseIf Global_Vars2.gCatchingUp AndAlso Not evClass.MiscCheck(evMISC.INCLUDE_PF) Then
                Return False
            End If
            Dim oPlug As AbstractPluginHolder = Me.Plug
            ' If the holder is missing, the answer is False whether or not a pending entry exists
            ' for this name and instance.
            If oPlug Is Nothing AndAlso PluginUtil.IOobjsPendingGet(Me.pi_Name, Me.pi_Instance) IsNot Nothing Then
                Return False
            Else
                'Now ask the plug-in if the trigger is true
                Try
                    If oPlug Is Nothing Then
                        Return False
                    Else
                        ' The plug-in gets the caller's TrigInfo, not mvarTI, with True as the
                        ' second argument.
                        Return oPlug.TriggerTrue(TrigInfo, True)
                    End If
                Catch ex As Exception
                    ' An exception from the plug-in is logged as a warning naming the event and
                    ' treated as not triggered.
                    Global_Utils.WriteMon("Warning", "Exception attempting to evaluate a plug-in trigger in event " & Global_Utils.EventName(TrigInfo.evRef) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return False
                End Try
            End If
        End Function
    End Class

End Namespace
