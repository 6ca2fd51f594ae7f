' Defines two event actions that share the EvAct_BASE contract: one hands its work to a plug-in
' and one holds a wait period. Both keep a bit mask of misc flags, an event reference and a sort
' order. Both build an HTML editor, read the posted form back and render a summary. The plug-in
' action looks up its plug-in by stored name on every call through Plug(). It passes its mvarAI
' info block to that plug-in and replaces the block with whatever the plug-in returns from post
' processing. BuildUI offers a plug-in drop-down until ProcessPostUI records a chosen name, and
' later posts go to that plug-in.
Option Strict Off
Option Explicit On


Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Text
Imports Newtonsoft.Json

Namespace Classes
  ''' <summary>
  ''' An event action carried out by a plug-in: the stored name picks the plug-in, and mvarAI is the
  ''' state the plug-in reads and rewrites. Most failures are caught and turned into a fallback
  ''' value or an HTML message instead of being thrown.
  ''' </summary>
  <Serializable()>
  Public Class EvACT_PLUGIN
    Implements EvAct_BASE

    Private mvarTriggerGroupID As Short

    ' These are the variables which are specific to an instance of an action which
    ' uses a plug-in (these will be plug-in provided actions, but the plug-in can offer more than one, hence
    ' the multiple instances possible even for one sort of plug-in action).
    <OptionalField(VersionAdded:=2)>
    Public mvarAI As HomeSeerAPI.IPlugInAPI.strTrigActInfo
    <OptionalField(VersionAdded:=2)>
    Public mvarPlugName As String = ""
    <OptionalField(VersionAdded:=2)>
    Public mvarInstanceReal As String = "" '  multiple instances of a plug-in?  Use this name as instance ID.


    ''' <summary>
    ''' Write-only setter that keeps mvarInstanceReal and mvarAI.Instance in step, so the lookup in
    ''' Plug() and the info handed to the plug-in name the same instance. A Nothing value is stored
    ''' as "".
    ''' </summary>
    Public WriteOnly Property mvarInstance() As String
      Set(ByVal Value As String)
        If Value Is Nothing Then Value = ""
        mvarInstanceReal = Value
        mvarAI.Instance = Value
      End Set
    End Property
    Private mvarMessage As String = ""
    ''' <summary>
    ''' JsonIgnore keeps the message out of JSON output, and the getter turns a Nothing into "" so
    ''' callers can concatenate it directly.
    ''' </summary>
    <JsonIgnore>
    Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
      Get
        If mvarMessage Is Nothing Then mvarMessage = ""
        Return mvarMessage
      End Get
      Set(Value As String)
        If Value Is Nothing Then
          mvarMessage = ""
        Else
          mvarMessage = Value
        End If
      End Set
    End Property

    ' various action properties
    Private mvar_aMisc As UInteger
    Private mvarActionAdvanced As Boolean

    ' The following subs are actions which this object needs to carry out by interacting with the plug-in
    Private Function Plug() As AbstractPluginHolder
      ' "HSTouch Server" maps to a dedicated holder, and a blank name returns Nothing. Any other
      ' name is first tried as a plug-in ID, then as a name plus instance. Nothing is cached, so
      ' each call sees the plug-ins running at that moment, and expressions like Plug.ActionName
      ' run a second lookup.
      If pi_Name.Trim = "HSTouch Server" Then
        Return gHSTouchPlug
      End If
      If String.IsNullOrEmpty(pi_Name.Trim) = True Then Return Nothing

      Dim lPlug As AbstractPluginHolder = Nothing
      lPlug = PluginUtil.GetPluginHolderByID(pi_Name)
      If lPlug Is Nothing = True Then
        lPlug = PluginUtil.GetPlugin(pi_Name, pi_Instance)
      End If
      Return lPlug

    End Function

    ''' <summary>
    ''' True only when a plug-in resolves and reports a non-empty PluginId. When Plug() returns
    ''' Nothing, the member access throws, the exception is caught and the result is False.
    ''' </summary>
    Public Function IsJUIPlugin() As Boolean

      Try
        If Plug.PluginId <> "" Then
          Return True
        End If
      Catch ex As Exception

      End Try

      Return False

    End Function

    Public ReadOnly Property pi_Name() As String
      Get
        ' OptionalField members that are missing from older serialized data come back as Nothing,
        ' because field initializers do not run during deserialization, so the getters replace
        ' Nothing with "".
        If mvarPlugName Is Nothing Then mvarPlugName = ""
        Return mvarPlugName
      End Get
    End Property

    Public ReadOnly Property pi_Instance() As String
      Get
        If mvarInstanceReal Is Nothing Then mvarInstanceReal = ""
        Return mvarInstanceReal
      End Get
    End Property

    ''' <summary>
    ''' Falls back to the generic caption when there is no name, the plug-in cannot be found, or the
    ''' plug-in throws or returns a blank for the action number in mvarAI.TANumber.
    ''' </summary>
    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
      Get
        If mvarPlugName Is Nothing Then Return "Carry out a Plug-In's Action"
        If String.IsNullOrEmpty(mvarPlugName.Trim) = True Then Return "Carry out a Plug-In's Action"

        Try
          If Plug() Is Nothing = True Then
            Return "Carry out a Plug-In's Action"
          End If

        Catch ex As Exception

        End Try

        Dim pluginaction As String = ""
        Try
          pluginaction = Plug.ActionName(mvarAI.TANumber)
        Catch ex As Exception
          pluginaction = ""
        End Try
        If pluginaction Is Nothing Then Return "Carry out a Plug-In's Action"
        If String.IsNullOrEmpty(pluginaction.Trim) = True Then Return "Carry out a Plug-In's Action"

        Return pluginaction
      End Get
    End Property
    ''' <summary>
    ''' ANDs the stored mask with the requested bits. Any overlap gives True: with a mask of 6
    ''' (binary 110), a check for 2 gives 2 and True, and a check for 1 gives 0 and False.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
      ' Returns whether this trigger has a certain misc value
      Dim lngMisc As Long = mvar_aMisc And CheckMisc

      ' Option Strict Off lets the Long be used directly as a condition, where any non-zero value
      ' counts as True.
      If lngMisc Then
        MiscCheck = True
      Else
        MiscCheck = False
      End If
    End Function
    ''' <summary>
    ''' Bitwise OR only adds bits: a mask of 4 set with 3 becomes 7, and bits already set stay set.
    ''' </summary>
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
      ' Sets misc bits based on bitnumber.  (First bit is 0.)  TRUE means set, FALSE    means to not change.
      ' (Use Misc_Clear to set a value of 0 (FALSE).
      ' Sum up all of the bits together and set them all at once.  For example:
      ' Misc_Set (PREPOST_ACTION Or GROUP_TRUE)
      mvar_aMisc = (mvar_aMisc Or Misc)
    End Sub
    ''' <summary>
    ''' AND with the complement removes only the named bits: a mask of 7 cleared with 3 becomes 4.
    ''' </summary>
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
      ' Clears misc bits based on bitnumber.  (First bit is 0.)  TRUE means clear it, FALSE means to not change it.
      ' Sum up all of the bits together and clear them all at once.  For example:
      ' Misc_Clear (PREPOST_ACTION Or GROUP_TRUE)
      mvar_aMisc = (mvar_aMisc And (Not Misc))
    End Sub
    ''' <summary>
    ''' Replaces the whole mask, including ACTION_CONFIGURED, which stays as written until
    ''' ActionConfigured is read again.
    ''' </summary>
    Public Property Misc() As UInteger Implements EvAct_BASE.Misc
      Get
        ' Returns mvar_aMisc (returns the field values all at once).
        Misc = mvar_aMisc
      End Get
      Set(ByVal Value As UInteger)
        ' Sets mvar_aMisc (sets the field values all at once).  Do not use
        ' this property if you want to set individual bits since you may
        ' alter them.  Instead use the Misc_Set method.
        mvar_aMisc = Value
      End Set
    End Property
    ''' <summary>
    ''' The event reference is kept inside mvarAI rather than in its own field, so it travels to the
    ''' plug-in with every call. It is replaced whenever ProcessPostUI stores the info block the
    ''' plug-in returns.
    ''' </summary>
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
      Get
        evRef = mvarAI.evRef
      End Get
      Set(ByVal Value As Integer)
        mvarAI.evRef = Value
      End Set
    End Property
    ''' <summary>
    ''' With DefaultValue(0) and IgnoreAndPopulate, Json.NET leaves out an order of 0 when writing
    ''' and fills in 0 when the property is missing on read.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0),
      JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order  ' run in this sort order
      Get
        Return mvaraction_order
      End Get
      Set(value As Integer)
        mvaraction_order = value
      End Set
    End Property

    Private mvaraction_order As Integer

    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
      Get
        Return ACTION_TYPE.ACTION_PLUGIN
      End Get
    End Property

    ''' <summary>
    ''' The getter reports True in every case. The setter ignores Value, sets True on the plug-in's
    ''' interface, and ignores any exception, such as when no plug-in resolves.
    ''' </summary>
    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
      Get
        Try
          Return True
        Catch ex As Exception
          Return False
        End Try

      End Get
      Set(ByVal Value As Boolean)
        Try
          CType(Plug.GetInterface, HomeSeerAPI.IPlugInAPI).ActionAdvancedMode = True
        Catch ex As Exception

        End Try

      End Set
    End Property
    ''' <summary>
    ''' Reading this property has a side effect: it sets or clears the ACTION_CONFIGURED bit to
    ''' match the answer. A missing plug-in or an exception counts as not configured and clears the
    ''' bit.
    ''' </summary>
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
      Get
        Dim PlugConfigured As Boolean = False

        Try
          Dim lPlug As AbstractPluginHolder = Plug()
          If lPlug IsNot Nothing Then PlugConfigured = lPlug.ActionConfigured(mvarAI)
        Catch ex As Exception
          PlugConfigured = False
        End Try

        If PlugConfigured = True Then
          Misc_Set(evActMISC.ACTION_CONFIGURED)
        Else
          Misc_Clear(evActMISC.ACTION_CONFIGURED)
        End If

        Return PlugConfigured
      End Get
    End Property
    ''' <summary>
    ''' Asks the plug-in whether this action uses device dvRef, and answers False when the plug-in
    ''' is missing or throws.
    ''' </summary>
    Public Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean
      Dim PlugConfigured As Boolean = False

      Try
        Dim lPlug As AbstractPluginHolder = Plug()
        If lPlug IsNot Nothing Then PlugConfigured = lPlug.ActionReferencesDevice(mvarAI, dvRef)
      Catch ex As Exception
        PlugConfigured = False
      End Try

      Return PlugConfigured

    End Function
    ''' <summary>
    ''' Returns Nothing, not an empty array, when the plug-in is missing or throws, so callers must
    ''' check for Nothing before use.
    ''' </summary>
    Public Function ActionReferencedDevices() As Integer()

      Try
        Dim lPlug As AbstractPluginHolder = Plug()
        If lPlug IsNot Nothing Then Return lPlug.ActionReferencedDevices(mvarAI)
      Catch ex As Exception

      End Try

      Return Nothing
    End Function
    ''' <summary>
    ''' Three outcomes. With no resolved plug-in and no name, it builds a drop-down of plug-ins that
    ''' offer actions. With a name that does not resolve, it returns a plain message. Otherwise it
    ''' returns the plug-in's own editor HTML. The innerHTML warning is returned only when the
    ''' plug-in collection is missing or empty.
    ''' </summary>
    Friend Overloads Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
      Dim sb As New StringBuilder
      Dim ctlID As eventsPageBuilder.EventWebControlInfo
      Dim innerHTML As String = ""

      innerHTML &= "<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>"
      innerHTML &= "No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer."
      innerHTML &= "</b></font><br>" & vbCrLf


      Try
        ' The "Testing" control is never rendered; its ID is decoded only to recover the event
        ' reference that sUnique carries.
        ctlID = eventsPageBuilder.Util_Get_Control_Info("Testing" & sUnique)    ' don't need the control, just getting the ID info in a standard way
      Catch ex As Exception
        ctlID.Decoded = False
      End Try

      ' Copying the decoded reference into mvarAI lets the plug-in's editor know which event owns
      ' the action.
      If ctlID.Decoded = True Then mvarAI.evRef = ctlID.EvRef    '  if decoded, pass back the event reference here.

      Try
        ' A name made only of spaces resolves to no plug-in but is not empty here, so it skips the
        ' list and reaches the "not running" message below.
        If Plug() Is Nothing AndAlso (mvarPlugName Is Nothing Or String.IsNullOrEmpty(mvarPlugName) = True) Then
          Dim DL As New clsJQuery.jqDropList("PlugSelect" & sUnique, "Events", True)
          Dim plcount As Integer = 0
          DL.toolTip = "Use this list of plug-ins which offer actions to choose the plug-in action that you want to use."
          ' The blank entry comes first; the count test further down treats a list holding only
          ' this entry as having no usable plug-ins.
          DL.AddItem(" ", " ", True)

          If PluginUtil.IOobjs Is Nothing Then Return innerHTML
          If PluginUtil.IOobjs.Count < 1 Then Return innerHTML

          Dim plugin As AbstractPluginHolder = Nothing
          For ip = 0 To PluginUtil.IOobjs.Count - 1
            plugin = PluginUtil.IOobjs.Values(ip)
            ' plcount counts every plug-in that has an interface, with or without actions, so the
            ' two messages below can be told apart. A plug-in whose ActionCount throws is left out
            ' of the list.
            If (plugin IsNot Nothing) AndAlso (plugin.HasNoInterface = False) Then
              plcount += 1
              Try
                If plugin.ActionCount > 0 Then
                  DL.AddItem(plugin.PluginName, plugin.PluginName, False)
                End If
              Catch ex As Exception

              End Try
            End If
          Next ip
          ' For example, three connected plug-ins with no actions leave one item and plcount = 3,
          ' which selects the second message.
          If DL.items.Count = 1 Then ' only a blank was added
            sb.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
            If plcount < 1 Then
              sb.Append("No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer.")
            Else
              sb.Append("No plug-ins that support actions were found.  If you believe this is in error, please make sure your plugins are running and connected to HomeSeer.")
            End If
            sb.Append("</b></font><br>" & vbCrLf)
          Else
            sb.Append(DL.Build & "<br>" & vbCrLf)
          End If
        Else
          Try
            ' These returns bypass sb and return unformatted text, with the stored name
            ' HTML-encoded.
            If Plug() Is Nothing Then
              If mvarPlugName IsNot Nothing AndAlso String.IsNullOrEmpty(mvarPlugName) = False Then
                Return "The plug-in " & Web.HttpUtility.HtmlEncode(mvarPlugName) & " is not running or is not connected to HomeSeer."
              Else
                Return "Error, could not get a reference to the plug-in. Plug-In name is empty."
              End If

            Else
              sb.Append(Plug.ActionBuildUI(sUnique, mvarAI))
            End If

          Catch ex As Exception
            ' Clearing the builder discards any partial output, so only the error is shown.
            sb.Length = 0
            sb.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
            sb.Append("Error calling the plug-in to get the Action UI: " & ex.Message)
            sb.Append("</b></font><br>" & vbCrLf)
          End Try
        End If
      Catch ex As Exception
        sb.Length = 0
        sb.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
        sb.Append("Error generating Action UI for Plug-In Action: " & ex.Message)
        sb.Append("</b></font><br>" & vbCrLf)
      End Try

      Return sb.ToString
    End Function
    ''' <summary>
    ''' Parses the URL-encoded form into fields meant for this action and passes them to the
    ''' plug-in, then stores the info block it returns. The plug-in's result text becomes the return
    ''' value, and an empty string comes back when nothing was sent or the plug-in had nothing to
    ''' say.
    ''' </summary>
    Public Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
      Dim fValue As String, fName As String
      If StringIsNullOrEmpty(Data) Then Return ""

      Dim PostParams As collections.Specialized.NameValueCollection
      Dim objectPostParams As New collections.Specialized.NameValueCollection
      Dim ctlInfo As eventsPageBuilder.EventWebControlInfo
      Dim sb As New Text.StringBuilder


      Try
        ' Set the expected variables for this action.
        PostParams = Web.HttpUtility.ParseQueryString(Data)

        If PostParams Is Nothing = False AndAlso PostParams.Count > 0 Then
          If PostParams("action") = "update_jui_act" Then
            ' viewchange holds Base64 of UTF-16 JSON, matching Encoding.Unicode below. Malformed
            ' Base64 or JSON throws and ends in the outer error message.
            Dim tempJUIOBJ As String = PostParams("viewchange") '"id": id, "value": rawValue
            If tempJUIOBJ IsNot Nothing Then
              Dim jsonNewActUI As Byte() = Convert.FromBase64String(tempJUIOBJ)
              Dim changeView As Web_UI_Util.JuiViewChange = CType(JsonConvert.DeserializeObject(System.Text.Encoding.Unicode.GetString(jsonNewActUI), GetType(Web_UI_Util.JuiViewChange)), Web_UI_Util.JuiViewChange)
              objectPostParams.Add(changeView.Id, CStr(changeView.Value))
            End If
          Else

            For i = 0 To PostParams.Count - 1
              fName = PostParams.GetKey(i)
              fValue = PostParams.Item(fName).Trim

              ' The "id" field is skipped because it is not a control of this action.
              If StringIsNullOrEmpty(fName) = False AndAlso fName.Trim <> "id" Then
                ctlInfo = eventsPageBuilder.Util_Get_Control_Info(fName.Trim)
                ' A field counts only if its name decodes, names this ActionID, and carries either
                ' the event's reference or the UID from mvarAI; all three tests must pass.
                If ctlInfo.Decoded AndAlso ctlInfo.TriggerORActionID = ActionID And (ctlInfo.EvRef = Me.evRef Or ctlInfo.EvRef = mvarAI.UID) Then
                  Select Case ctlInfo.Name_or_ID
                    Case "PlugSelect"
                      ' This is how the drop-down from BuildUI takes effect. Once a name is
                      ' stored, the next BuildUI shows the plug-in's own editor, and a post
                      ' holding only this field never reaches the plug-in.
                      mvarPlugName = fValue.Trim
                    Case "DivEvActDrag", "ActTHENNEVER", "EditAct", "SaveAct", "Act", "DeleteAct", "AddAction", "AdvancedMode",
                         "AddGlobalAction", "DeleteGlobalAct", "DivGActDrag", "GlobalActTHENNEVER", "EditGlobalAct", "SaveGlobalAct", "GlobalAct"
                      ' controls of the event page itself are not passed to the plug-in
                    Case Else
                      objectPostParams.Add(fName, fValue)
                  End Select
                End If
              End If
            Next
          End If
        End If

        ' The plug-in is called only when a name is set and at least one field was collected for
        ' it.
        If mvarPlugName IsNot Nothing AndAlso String.IsNullOrEmpty(mvarPlugName.Trim) = False AndAlso objectPostParams IsNot Nothing AndAlso objectPostParams.Count > 0 Then
          Try
            Dim Results As HomeSeerAPI.IPlugInAPI.strMultiReturn
            Results = Plug.ActionProcessPostUI(objectPostParams, mvarAI)
            ' The whole info block is replaced by the plug-in's copy. DataOut is then moved into
            ' DataIn so the plug-in gets its saved data back on later calls.
            mvarAI = Results.TrigActInfo
            mvarAI.DataIn = Results.DataOut
            If Results.sResult IsNot Nothing AndAlso String.IsNullOrEmpty(Results.sResult.Trim) = False Then
              sb.Length = 0
              sb.Append(Results.sResult)
            End If
          Catch ex As Exception
            sb.Length = 0
            sb.Append("Error, Exception calling Action Post UI in plug-in: " & Web.HttpUtility.HtmlEncode(mvarPlugName) & ": " & ex.Message)
          End Try
        End If
      Catch ex As Exception
        sb.Length = 0
        sb.Append("Error, Exception in Plug-In Action Post UI: " & ex.Message)
      End Try

      Return sb.ToString

    End Function
    ''' <summary>
    ''' Both summary forms give the same result for plug-in actions.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
      Return FormatUI()
    End Function
    ''' <summary>
    ''' Renders the plug-in's own summary of the action. When the plug-in cannot be resolved, or it
    ''' throws, a readable message takes its place, and exceptions are also logged with the
    ''' unencoded name.
    ''' </summary>
    Friend Overloads Function FormatUI() As String Implements EvAct_BASE.FormatUI
      Dim sb As New StringBuilder
      Try

        If Plug() Is Nothing Then
          If mvarPlugName IsNot Nothing AndAlso String.IsNullOrEmpty(mvarPlugName) = False Then
            sb.Append("The action for " & Web.HttpUtility.HtmlEncode(mvarPlugName) & " cannot be displayed as the plug-in is not running or is not connected to HomeSeer.")
          Else
            sb.Append("The action for the plug-in cannot be displayed because the plug-in has not been chosen or set for use with this action.")
          End If
          Return sb.ToString
        End If

        Dim retStr As String = ""
        retStr = Plug.ActionFormatUI(mvarAI)
        If retStr IsNot Nothing AndAlso String.IsNullOrEmpty(retStr) = False Then sb.Append(retStr)

      Catch ex As Exception
        If mvarPlugName IsNot Nothing AndAlso String.IsNullOrEmpty(mvarPlugName) = False Then
          WriteMon("Error", "Exception in Plug-In(" & mvarPlugName & ")/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
          sb.Append("Exception in Plug-In(" & Web.HttpUtility.HtmlEncode(mvarPlugName) & ")/Format UI: " & ex.Message)
        Else
          WriteMon("Error", "Exception in Plug-In/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
          sb.Append("Exception in Plug-In/Format UI: " & ex.Message)
        End If

      End Try

      Return sb.ToString
    End Function
    ''' <summary>
    ''' Runs the action by handing mvarAI to the plug-in; Voice_Command and Phone_Line are not
    ''' passed on. It returns False when no plug-in resolves, and when the plug-in throws it logs
    ''' the error under the event's name and returns False.
    ''' </summary>
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean
      Try
        If Voice_Command Is Nothing Then Voice_Command = ""
        If Plug() Is Nothing Then Return False
        Return Plug.HandleAction(mvarAI)
      Catch ex As Exception
        WriteMon("Error", "Event " & EventName(evRef) & " plugin action failed:" & ex.Message, "", 0, "HomeSeer", 0, True)
      End Try
      Return False
    End Function
  End Class

  ''' <summary>
  ''' An event action whose only setting is the length of a wait. The wait is edited through a
  ''' time-span picker, read back from the post, and rendered as text.
  ''' </summary>
  <Serializable()>
  Public Class EvACT_WAIT
    Implements EvAct_BASE

    ' These are the variables which are specific to an instance of a WAIT action
    Private mvarevref As Integer

    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short

    ''' <summary>
    ''' A public field that holds the length of the wait; its default of zero counts as not
    ''' configured.
    ''' </summary>
    Public WaitPeriod As TimeSpan

    Private mvarMessage As String = ""
    <JsonIgnore>
    Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
      Get
        If mvarMessage Is Nothing Then mvarMessage = ""
        Return mvarMessage
      End Get
      Set(Value As String)
        If Value Is Nothing Then
          mvarMessage = ""
        Else
          mvarMessage = Value
        End If
      End Set
    End Property

    ' various action properties
    Private mvar_aMisc As UInteger
    Private mvarActionAdvanced As Boolean

    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
      Get
        Return "Wait"
      End Get
    End Property
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
      ' Returns whether this trigger has a certain misc value
      Dim lngMisc As Long = mvar_aMisc And CheckMisc

      If lngMisc Then
        MiscCheck = True
      Else
        MiscCheck = False
      End If
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
      ' Sets misc bits based on bitnumber.  (First bit is 0.)  TRUE means set, FALSE    means to not change.
      ' (Use Misc_Clear to set a value of 0 (FALSE).
      ' Sum up all of the bits together and set them all at once.  For example:
      ' Misc_Set (PREPOST_ACTION Or GROUP_TRUE)
      mvar_aMisc = (mvar_aMisc Or Misc)
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
      ' Clears misc bits based on bitnumber.  (First bit is 0.)  TRUE means clear it, FALSE means to not change it.
      ' Sum up all of the bits together and clear them all at once.  For example:
      ' Misc_Clear (PREPOST_ACTION Or GROUP_TRUE)
      mvar_aMisc = (mvar_aMisc And (Not Misc))
    End Sub
    Public Property Misc() As UInteger Implements EvAct_BASE.Misc
      Get
        ' Returns mvar_aMisc (returns the field values all at once).
        Misc = mvar_aMisc
      End Get
      Set(ByVal Value As UInteger)
        ' Sets mvar_aMisc (sets the field values all at once).  Do not use
        ' this property if you want to set individual bits since you may
        ' alter them.  Instead use the Misc_Set method.
        mvar_aMisc = Value
      End Set
    End Property

    ''' <summary>
    ''' Unlike the plug-in action, the event reference is kept in a plain field of its own.
    ''' </summary>
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
      Get
        evRef = mvarevref
      End Get
      Set(ByVal Value As Integer)
        mvarevref = Value
      End Set
    End Property
    <System.ComponentModel.DefaultValue(0),
      JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order  ' run in this sort order
      Get
        Return mvaraction_order
      End Get
      Set(value As Integer)
        mvaraction_order = value
      End Set
    End Property

    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
      Get
        Return ACTION_TYPE.ACTION_WAIT
      End Get
    End Property

    ''' <summary>
    ''' The getter always reports True, and the setter ignores its value.
    ''' </summary>
    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
      Get
        Return True
      End Get
      Set(ByVal Value As Boolean)

      End Set
    End Property
    ''' <summary>
    ''' Only a strictly positive wait counts as configured. A value of 00:00:00.5 gives TotalSeconds
    ''' 0.5 and passes, while zero or a negative span fails. Each read also sets or clears the
    ''' ACTION_CONFIGURED bit to match.
    ''' </summary>
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
      Get
        Dim WaitConfigured As Boolean = False

        If WaitPeriod.TotalSeconds > 0 Then WaitConfigured = True

        If WaitConfigured = True Then
          Misc_Set(evActMISC.ACTION_CONFIGURED)
        Else
          Misc_Clear(evActMISC.ACTION_CONFIGURED)
        End If

        Return WaitConfigured
      End Get
    End Property
    Friend Overloads Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
      Dim sb As New StringBuilder

      Try
        ' The control ID starts with "WaitAction", which is the name ProcessPostUI matches on. The
        ' picker opens with the current period and shows seconds but not days.
        Dim WaitPeriodCtl As New clsJQuery.jqTimeSpanPicker("WaitAction" & sUnique, "Wait:", "Events", False)
        WaitPeriodCtl.defaultTimeSpan = WaitPeriod
        WaitPeriodCtl.showDays = False
        WaitPeriodCtl.showSeconds = True
        WaitPeriodCtl.submitForm = True

        sb.Append("<br>" & vbCrLf & vbCrLf)
        sb.Append(WaitPeriodCtl.Build)


      Catch ex As Exception
        WriteMon("Error", "Exception in (WAIT)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        sb.Append("Exception in (WAIT)/Build UI: " & ex.Message)
      End Try

      Return sb.ToString
    End Function

    ''' <summary>
    ''' Unlike the plug-in action, it checks only the ActionID and not the event reference. It
    ''' returns an empty string unless an exception occurs.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
      Dim fValue As String, fName As String
      If StringIsNullOrEmpty(Data) Then Return ""

      Dim PostParams As collections.Specialized.NameValueCollection
      Dim ctlInfo As eventsPageBuilder.EventWebControlInfo
      Dim sb As New StringBuilder

      Try
        ' Set the expected variables for this action.
        PostParams = Web.HttpUtility.ParseQueryString(Data)

        If PostParams Is Nothing = False AndAlso PostParams.Count > 0 Then

          For i = 0 To PostParams.Count - 1
            fName = PostParams.GetKey(i)
            fValue = PostParams.Item(fName).Trim

            If StringIsNullOrEmpty(fName) = False AndAlso fName.Trim <> "id" Then
              ctlInfo = eventsPageBuilder.Util_Get_Control_Info(fName.Trim)
              If ctlInfo.Decoded AndAlso ctlInfo.TriggerORActionID = ActionID Then
                Select Case ctlInfo.Name_or_ID
                  Case "WaitAction"
                    ' TimeSpan.TryParse writes TimeSpan.Zero to its output on failure, so the old
                    ' period is saved and restored. Input "0:00:45" parses to 45 seconds, and text
                    ' that does not parse leaves the wait unchanged.
                    Dim oldTime As TimeSpan = WaitPeriod
                    If TimeSpan.TryParse(fValue.Trim, WaitPeriod) = False Then
                      WaitPeriod = oldTime
                    End If
                End Select
              End If
            End If
          Next

        End If
      Catch ex As Exception
        WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        sb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
      End Try


      Return sb.ToString

    End Function
    ''' <summary>
    ''' Plain-text summary with a leading space, for example " Wait " followed by the formatted
    ''' period. It returns "" if formatting throws.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
      Try
        Return " Wait " & FormatTimeSpan(WaitPeriod, True, True, True)
      Catch ex As Exception

      End Try
      Return ""
    End Function
    ''' <summary>
    ''' HTML summary that styles the "Wait" label and its value with separate CSS classes, followed
    ''' by 20 non-breaking spaces.
    ''' </summary>
    Friend Overloads Function FormatUI() As String Implements EvAct_BASE.FormatUI
      Dim sb As New StringBuilder
      Try
        sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "Wait " & "</font>" & vbCrLf)
        sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & vbCrLf)
        sb.Append(FormatTimeSpan(WaitPeriod, True, True, True) & vbCrLf)
        sb.Append("</font>" & Web_UI_Util.AddNBSP(20) & vbCrLf)

      Catch ex As Exception
        WriteMon("Error", "Exception in (WAIT)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        sb.Append("Exception in (WAIT)/Format UI: " & ex.Message)
      End Try

      Return sb.ToString
    End Function


  End Class

End Namespace
