Imports System.Text
Imports System.Runtime.Serialization
Imports HomeSeerAPI

Namespace Classes
<Serializable()> Public Class EvACT_SCRIPT
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short     ' from the Trigger part of the MIDevent
    Private mvar_aMisc As UInt32 ' different bits for different types of things
    Private mvarActionAdvanced As Boolean   ' are we using advanced options?

    <OptionalField(VersionAdded:=2)> Public mvarScript As String = ""
    <OptionalField(VersionAdded:=2)> Public mvarMethod As String = ""
    <OptionalField(VersionAdded:=2)> Public mvarParams As String = "" ' specific script and args here.  but on save we will combine them to mvarscript
    <OptionalField(VersionAdded:=2)> Public script_wait As Boolean ' this will call script and wait for completion vs above false = just launch and continue and no need for resume
    <OptionalField(VersionAdded:=2)> Public script_single_instance As Boolean = True

    Private mvarMessage As String = ""    ' the last error message
    Private ForceImmediate As Boolean = False

#Region "EvAct_BASE Properties and Methods"
    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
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

    ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Run a Script or Script Command"
        End Get
    End Property

    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If (mvar_aMisc And CheckMisc) Then Return True
        Return False
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub
    Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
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
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Populate)>
    Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property
    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_SCRIPT
        End Get
    End Property

    ''' <summary>
    ''' The Action Advanced flag.  Determines if an Action is displayed simplified, or is advanced configured.
    ''' </summary>
    ''' <value>True, False</value>
    ''' <returns>True if the Action is Advanced</returns>
    ''' <remarks>Should be used by plugins to force the display of an Action.
    ''' An Action will be advanced because it has settings that can not be configured in simplified mode.</remarks>
    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(value As Boolean)
            ' nothing to set on this one
        End Set
    End Property

    ''' <summary>
    ''' Is this Action configured and ready to be saved?
    ''' </summary>
    ''' <returns>True if the Action is configured and ready to save</returns>
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim bRet As Boolean = False

            If Script Is Nothing Then
                bRet = False
            Else
                If String.IsNullOrEmpty(Script.Trim) Then
                    bRet = False
                Else
                    bRet = True
                End If
            End If

            If bRet Then
                ' enable event
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                ' disable event
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If

            ActionConfigured = bRet
        End Get
    End Property

    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New StringBuilder
        Dim jqt As clsJQuery.jqTextBox = Nothing
        Dim bCmd As Boolean = False
        Dim jqchk As clsJQuery.jqCheckBox
        Dim sTmp As String

        Try

            ' see if we need to show advanced mode, don't hide it if we have something ADVANCED already selected
            If (mvarMethod IsNot Nothing) AndAlso
                Not String.IsNullOrEmpty(mvarMethod.Trim) Then
                mvarActionAdvanced = True
            End If

            ' is this script file an immediate command start with '&'
            If (mvarScript IsNot Nothing) AndAlso
            Not String.IsNullOrEmpty(mvarScript.Trim) AndAlso
            mvarScript.Trim.StartsWith("&") Then
                mvarActionAdvanced = True
                bCmd = True
            End If

            If ForceImmediate Then
                mvarActionAdvanced = True
                bCmd = True
            End If

            If script_single_instance = True Then mvarActionAdvanced = True
            If script_wait = True Then mvarActionAdvanced = True

            ' Start a Form 
            stb.Append(PageBuilderAndMenu.clsPageBuilder.FormStart(sUnique, sUnique, "POST"))
            ' this hidden variable tracks the type of this action
            stb.Append(Web_UI_Util.AddHidden("Act" & sUnique, CInt(ACTION_TYPE.ACTION_SCRIPT).ToString))
            ' start a table for some flexibility
            stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 75))
            ' now a row
            stb.Append(Web_UI_Util.HTML_StartRow)

            ' add options if action advanced
            If mvarActionAdvanced Then
                stb.Append(Web_UI_Util.HTML_StartCell(, 20, HTML_Align.LEFT, True))
                jqchk = New clsJQuery.jqCheckBox("ScriptWait" & sUnique, "", "Events", True, True)
                jqchk.checked = script_wait
                If bCmd Then
                    stb.Append(jqchk.Build & " Wait for command to finish before continuing.")
                Else
                    stb.Append(jqchk.Build & " Wait for script to finish before continuing.")
                End If
                stb.Append(Web_UI_Util.AddNBSP(4))
                jqchk = New clsJQuery.jqCheckBox("SingleInstance" & sUnique, "", "Events", True, True)
                jqchk.checked = script_single_instance
                stb.Append(jqchk.Build & " Only allow a single instance to run at a time.")
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartRow)
            End If

            ' add the start (for CIndent)
            stb.Append(Web_UI_Util.HTML_StartCell(, 20, HTML_Align.LEFT, True))

            ' add the body
            ' IF Immediate command is chosen , show a text edit box for the command
            If mvarActionAdvanced Then
                jqchk = New clsJQuery.jqCheckBox("ChooseImmediate" & sUnique, "", "Events", True, True)
                If bCmd Then
                    jqchk.checked = True
                    stb.Append(jqchk.Build & " Execute immediate script command: ")
                    jqt = New clsJQuery.jqTextBox("ScriptCommand" & sUnique, "text", mvarScript, "Events", 40, True)
                    stb.Append(jqt.Build)
                Else
                    jqchk.checked = False
                    stb.Append(jqchk.Build & " Immediate script command.")
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartRow)
                    stb.Append(Web_UI_Util.HTML_StartCell(, 20, HTML_Align.LEFT, True))
                End If
            End If

            If Not bCmd Then

                ' add a file selector
                Dim jqfile As New clsJQuery.jqLocalFileSelector("ScriptFile" & sUnique & "_Z" & Date.Now.Ticks.ToString, "Events", True)

                ' only allow vb, c#, java script files
                jqfile.AddExtension("*.vb")
                jqfile.AddExtension("*.cs")
                jqfile.AddExtension("*.vben")
                jqfile.AddExtension("*.txt")
                jqfile.AddExtension("*.vbs")
                jqfile.AddExtension("*.vbh")
                jqfile.AddExtension("*.js")
                jqfile.AddExtension("*.jsh")
                jqfile.dialogCaption = "Select a script file."
                If ((mvarScript IsNot Nothing) AndAlso
                     Not String.IsNullOrEmpty(mvarScript.Trim)) AndAlso IO.File.Exists(mvarScript.Trim) Then
                    jqfile.path = Global_Utils.FixPath(mvarScript.Trim)

                    ' make sure we go to the root of the scripts folder as we only allow one level below
                    If jqfile.path.Contains("scripts") Then jqfile.path = jqfile.path.Substring(0, jqfile.path.IndexOf("scripts") + 7)
                Else
                    jqfile.path = Global_Utils.FixPath(gExePath & "\scripts\")
                End If
                stb.Append("Choose or change the script file to run:")
                stb.Append(jqfile.Build)
                stb.Append(Web_UI_Util.AddNBSP(3))

                ' show the current script file already chosen
                If (mvarScript IsNot Nothing) AndAlso
                        Not String.IsNullOrEmpty(mvarScript.Trim) Then
                    stb.Append(mvarScript.Trim)
                End If

                If mvarActionAdvanced Then
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartRow)
                    stb.Append(Web_UI_Util.HTML_StartCell(, 20, HTML_Align.LEFT, True))
                    jqt = New clsJQuery.jqTextBox("ScriptMethod" & sUnique, "text", mvarMethod, "Events", 10, True)
                    jqt.id = "ScriptMethod" & sUnique
                    stb.Append("Sub or Function:")
                    stb.Append(New clsJQuery.jqToolTip("Leave blank to have the Sub Main called when the script runs, otherwise enter the name of a Sub or Function you wish to have executed specifically. (Do not surround it with quotes or double-quotes.)").build)
                    stb.Append(jqt.Build)
                    stb.Append(Web_UI_Util.AddNBSP(4))

                    jqt = New clsJQuery.jqTextBox("ScriptParms" & sUnique, "text", mvarParams, "Events", 30, True)
                    jqt.id = "ScriptParms" & sUnique
                    stb.Append("Parameters:")
                    stb.Append(New clsJQuery.jqToolTip("If you are calling a Sub or Function that requires arguments (parameters) enter them here. Do not put quotes around them. Multiple parameters can be separated with whatever character your script will parse them apart with, typically a comma.").build)
                    stb.Append(jqt.Build)
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)

                    ' if we have a script file name then show it in an editor below
                    If (mvarScript IsNot Nothing) AndAlso
                        Not String.IsNullOrEmpty(mvarScript.Trim) Then

                        stb.Append(Web_UI_Util.HTML_StartRow)
                        stb.Append(Web_UI_Util.HTML_StartCell(, 20, HTML_Align.LEFT, True))
                        stb.Append("Script:")
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                        stb.Append(Web_UI_Util.HTML_StartRow)
                        stb.Append(Web_UI_Util.HTML_StartCell(, 20, HTML_Align.LEFT))
                        Dim sCode As String = ""
                        Dim bEncrypted As Boolean = False
                        If IO.File.Exists(mvarScript.Trim) AndAlso IsInScriptsFolder(mvarScript.Trim) Then
                            ' load the file in for editing
                            sTmp = System.IO.Path.GetExtension(mvarScript.Trim).Trim.ToLower
                            If (sTmp = ".vben") OrElse (sTmp = ".vbh") OrElse (sTmp = ".jsh") Then bEncrypted = True
                            If bEncrypted = False Then
                                sCode = Global_Utils.GetFile(mvarScript)
                                sCode = sCode.Replace("&", "&amp")
                                stb.Append(Web_UI_Util.FormTextArea("", "ScriptEdit" & sUnique, sCode, 20, 90))
                            Else
                                stb.Append(Web_UI_Util.HTML_Font(, , "event_Txt_Error") & "Script file " & mvarScript & " is encrypted and cannot be loaded for editing.</font>")
                            End If
                        Else
                            stb.Append(Web_UI_Util.HTML_Font(, , "event_Txt_Error") & "Script file " & mvarScript & " could not be found or loaded for editing.</font>")
                            bEncrypted = True
                        End If
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)

                        If bEncrypted = False Then
                            stb.Append(Web_UI_Util.HTML_StartRow)
                            stb.Append(Web_UI_Util.HTML_StartCell(, 20, HTML_Align.RIGHT, True))
                            Dim jqsub As New clsJQuery.jqButton("SaveScript" & sUnique, "Save Script Edits", "Events", True)
                            stb.Append(jqsub.Build)
                            stb.Append("</td>")
                            stb.Append("</tr>" & vbCrLf)
                        End If
                    End If

                Else    ' action NOT advanced
                    ' add advanced button
                    stb.Append("<br>" & vbCrLf)
                    stb.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))
                End If
            Else
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If

            ' add the end of table endtable
            stb.Append("</table>" & vbCrLf)

            ' end form
            stb.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd())

        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message)
            stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
        End Try

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Processes action info returned from the configuration web page
    ''' </summary>
    ''' <param name="Data">The post data from the web page</param>
    ''' <param name="ActionID">The Action ID #</param>
    ''' <returns>Return any errors</returns>
    Friend Function ProcessPostUI(ByVal Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' Parse the returned data and return any errors
        If StringIsNullOrEmpty(Data) Then Return ""

        Dim stb As New StringBuilder

        Dim parts As Collections.Specialized.NameValueCollection
        Dim name As String
        Dim value As String
        Dim ctlInfo As eventsPageBuilder.EventWebControlInfo
        Dim bRevised As Boolean = False
        Dim sRevisedScriptText As String = ""
        Dim bToggledCommand As Boolean
        ForceImmediate = False

        Try
            ' retrieve the name/value pairs
            parts = System.Web.HttpUtility.ParseQueryString(Data)

            If (parts IsNot Nothing) AndAlso parts.Count > 0 Then

                Dim iIdx As Integer

                For iIdx = 0 To parts.Count - 1
                    ' get the name and value
                    name = parts.GetKey(iIdx)
                    value = parts(name).Trim

                    ' ignore complex things that are not related to us
                    If StringIsNullOrEmpty(name) Then Continue For
                    If name.Trim = "id" Then Continue For

                    ctlInfo = eventsPageBuilder.Util_Get_Control_Info(name.Trim)
                    If ctlInfo.Decoded Then
                        ' determine if we are part of this msg
                        If ctlInfo.TriggerORActionID = ActionID Then

                            ' check for specific controls and prepare to save them when the events is saved
                            Select Case ctlInfo.Name_or_ID
                                Case "ScriptFile"
                                    ' cannot use Parse_File_Name because GENERALLY we DO NOT want the "#scripts" part
                                    mvarScript = value
                                    If Not IO.File.Exists(FixPath(mvarScript)) AndAlso IsInScriptsFolder(mvarScript) Then
                                        ' create a default script method sub main for this new file
                                        Try
                                            If mvarScript.EndsWith(".txt") Then
                                                IO.File.WriteAllText(mvarScript, "sub main" & vbCrLf & "End Sub" & vbCrLf)
                                            ElseIf mvarScript.EndsWith(".vb") Then
                                                IO.File.WriteAllText(mvarScript, "Sub Main(parm as object)" & vbCrLf & "End Sub" & vbCrLf)
                                            ElseIf mvarScript.EndsWith(".cs") Then
                                                IO.File.WriteAllText(mvarScript, "public Object Main(Object[] parm) {" & vbCrLf & "return null;" & vbCrLf & "}" & vbCrLf)
                                            ElseIf mvarScript.EndsWith(".js") Then
                                                IO.File.WriteAllText(mvarScript, "function Main(parm)" & vbCrLf & "{" & vbCrLf & "}" & vbCrLf)
                                            End If
                                        Catch ex As Exception
                                            WriteMon("Error", "Creating new script file: " & ex.Message)
                                        End Try
                                    End If
                                Case "ScriptMethod"
                                    ' if this was deliberately set (not just default) then set revised to TRUE
                                    If (parts("id") IsNot Nothing) AndAlso parts("id").StartsWith("ScriptMethod") Then bRevised = True
                                    mvarMethod = value.Trim
                                Case "ScriptParms"
                                    ' if this was deliberately set (not just default) then set revised to TRUE
                                    If (parts("id") IsNot Nothing) AndAlso parts("id").StartsWith("ScriptParms") Then bRevised = True
                                    mvarParams = value
                                Case "ChooseImmediate"
                                    ' changes mvarscript to start with '&' but does NOT save the method/parms
                                    ' hides the command text
                                    ' no file selection
                                    If value.Trim.ToLower = "checked" Then
                                        ' disable display for file selection
                                        ' display command text instead
                                        ForceImmediate = True
                                    ElseIf value.Trim.ToLower = "unchecked" Then
                                        ' remove the immediate command token '&' so file selection is displayed
                                        ' is this script file an immediate command start with '&'
                                        If (mvarScript IsNot Nothing) AndAlso
                                                    Not String.IsNullOrEmpty(mvarScript.Trim) AndAlso
                                                    mvarScript.Trim.StartsWith("&") Then
                                            mvarScript = Mid(mvarScript.Trim, 2)
                                            bToggledCommand = True
                                        End If
                                        ForceImmediate = False
                                    End If
                                Case "ScriptWait"
                                    If value.Trim.ToLower = "checked" Then
                                        script_wait = True
                                    ElseIf value.Trim.ToLower = "unchecked" Then
                                        script_wait = False
                                        ' when we are done with the script (CMD) switch to fire and forget
                                    End If
                                Case "SingleInstance"
                                    If value.Trim.ToLower = "checked" Then
                                        script_single_instance = True
                                    ElseIf value.Trim.ToLower = "unchecked" Then
                                        script_single_instance = False
                                    End If
                                Case "ScriptCommand"
                                    ' if this is toggled from FILE, then we are changing from file with text to command (stay with same text mvarScript (without the '&' though)
                                    If bToggledCommand Then Continue For
                                    If String.IsNullOrEmpty(value.Trim) Then
                                        mvarScript = ""
                                    ElseIf value.Trim.StartsWith("&") Then
                                        mvarScript = value
                                    Else
                                        mvarScript = "&" & value.Trim
                                    End If
                                    ' this sets the script command
                                Case "SaveScript"
                                    ' no specific processing needed except to set a flag because we may not have another script thing to mark the revised flag TRUE
                                    bRevised = True
                                Case "ScriptEdit"
                                    ' the Save button as a script button press above triggers this and will ALSO trigger bRevised = true
                                    sRevisedScriptText = value
                            End Select
                        End If ' action part match
                    End If ' decoded control
                Next iIdx
            End If ' (parts.count > 0)

            ' since We dynamically hide the chooser, save file name and command text
            'remove any old parms and method (if any) IF IMMEDIATE COMMAND line (text box) is displayed
            If ForceImmediate Then
                mvarParams = ""
                mvarMethod = ""
            End If

            ' attempt to save script text if it was changed (and bRevised is directly set TRUE when the user presses the Save Script button)
            If bRevised AndAlso
                    (mvarScript IsNot Nothing) AndAlso
                    Not String.IsNullOrEmpty(mvarScript.Trim) AndAlso
                    IO.File.Exists(mvarScript.Trim) AndAlso
                    IsInScriptsFolder(mvarScript.Trim) AndAlso
                    sRevisedScriptText.Length > 10 Then
                ' only save if it exists (because we create an empty one no need to save that)
                ' the flag is set when we see a Save Script button press/postback.  If true AND there is text, save it.
                Try
                    My.Computer.FileSystem.WriteAllText(mvarScript.Trim, sRevisedScriptText, False)
                Catch ex As Exception
                    stb.Append("Exception writing the changed script code to the file (" & mvarScript.Trim & "): " & ex.Message)
                End Try
            End If  ' script and method are filled in

        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message)
            stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
        End Try

        Return stb.ToString

    End Function

    Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        ' API wrapper

        Return Me.FormatUI()

    End Function

    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        ' This sub uses the field values to build a human readable string and returns it.
        Dim stb As New StringBuilder

        Dim bIsCmd As Boolean = False
        Dim bIsFile As Boolean = False

        ' file vs. command (just text box so show it differently
        If (mvarScript IsNot Nothing) AndAlso
        Not String.IsNullOrEmpty(mvarScript.Trim) AndAlso
        mvarScript.Trim.StartsWith("&") Then
            ' command
            bIsCmd = True
            bIsFile = False
        Else
            ' file
            're-adjust just in case the path moved (only if it exists)
            If (mvarScript IsNot Nothing) AndAlso Not String.IsNullOrEmpty(mvarScript.Trim) Then
                If mvarScript.Contains("/") Or mvarScript.Contains("\") Then mvarScript = System.IO.Path.GetFileName(mvarScript)

                If IO.File.Exists(mvarscript.Trim) Then
                    bIsFile = True
                ElseIf IO.File.Exists(Global_Utils.FixPath(gExePath & "\scripts\" & mvarScript)) Then
                    bIsFile = True
                End If
            End If
        End If

        If bIsCmd Then
            stb.Append("Execute the command: " & Web_UI_Util.HTML_Font(, , "event_Txt_Selection") & mvarScript.Trim & "</font>")
            If script_wait Or script_single_instance Then
                stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(21) & "and ")
                If script_wait Then
                    stb.Append(Web_UI_Util.HTML_Font(, , "event_Txt_Selection") & "wait for the command to finish before continuing")
                    If script_single_instance Then
                        stb.Append("</font>, and also " & Web_UI_Util.HTML_Font(, , "event_Txt_Selection"))
                    Else
                        stb.Append(".</font>")
                    End If
                End If
                If script_single_instance Then
                    stb.Append("only allow one instance of the script to run at a time.")
                    stb.Append("</font>")
                End If
            End If
        Else
            ' script
            If bIsFile Then
                stb.Append("Run the script: " & Web_UI_Util.HTML_Font(, , "event_Txt_Selection") & mvarScript.Trim & "</font>")
                If (mvarMethod IsNot Nothing) AndAlso Not String.IsNullOrEmpty(mvarMethod.Trim) Then
                    stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(16))
                    stb.Append("calling method " & Web_UI_Util.HTML_Font(, , "event_Txt_Selection") & mvarMethod.Trim & "</font>")
                    If (mvarParams IsNot Nothing) AndAlso Not String.IsNullOrEmpty(mvarParams) Then
                        stb.Append(" with parameter(s) " & Web_UI_Util.HTML_Font(, , "event_Txt_Selection") & mvarParams & "</font>")
                    End If
                End If
            Else
                stb.Append("Run the script: " & Web_UI_Util.HTML_Font(, , "event_Txt_Error") & "(INVALID) " & mvarScript.Trim & "</font>")
                If (mvarMethod IsNot Nothing) AndAlso Not String.IsNullOrEmpty(mvarMethod.Trim) Then
                    stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(16))
                    stb.Append("calling method " & Web_UI_Util.HTML_Font(, , "event_Txt_String") & mvarMethod.Trim & "</font>")
                    If (mvarParams IsNot Nothing) AndAlso Not String.IsNullOrEmpty(mvarParams) Then
                        stb.Append(" with parameter(s) " & Web_UI_Util.HTML_Font(, , "event_Txt_String") & mvarParams & "</font>")
                    End If
                End If
            End If

            If script_wait Or script_single_instance Then
                stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(21) & "and ")
                If script_wait Then
                    stb.Append(Web_UI_Util.HTML_Font(, , "event_Txt_Selection") & "wait for the command to finish before continuing")
                    If script_single_instance Then
                        stb.Append("</font>, and also " & Web_UI_Util.HTML_Font(, , "event_Txt_Selection"))
                    Else
                        stb.Append(".</font>")
                    End If
                End If
                If script_single_instance Then
                    stb.Append("only allow one instance of the script to run at a time.")
                    stb.Append("</font>")
                End If
            End If
        End If

        ' return the string
        Return stb.ToString

    End Function

#End Region ' end EvAct_Base

    ''' <summary>
    ''' Gets/returns the full line of script run (with method and param(s) if any). Note: No top level script (or method within may return True or False.
    ''' </summary>
    ''' <returns>The script name (IF NOT NULL) followed by the Script method name (IF NOT NULL) followed by the arguments if any.</returns>
    ''' <remarks>The sub method return or function call return value does NOT act as True/False gate anymore in HS3.</remarks>
    Public ReadOnly Property Script As String
        Get
            ' return in format (as script developers are used to)

            ' If no script return ""
            ' else if no method return script name
            ' else if no parms return name("method")
            ' else return name("method","parms")

            If mvarScript Is Nothing Then mvarScript = ""
            If mvarMethod Is Nothing Then mvarMethod = ""
            If mvarParams Is Nothing Then mvarParams = ""

            If String.IsNullOrEmpty(mvarScript) Then
                Return ""
            ElseIf String.IsNullOrEmpty(mvarMethod) Then
                Return mvarScript.Trim
            ElseIf String.IsNullOrEmpty(mvarParams.Trim) Then
                Return mvarScript.Trim & "(""" & mvarMethod.Trim & """)"
            Else
                Return mvarScript.Trim & "(""" & mvarMethod.Trim & """,""" & mvarParams & """)"
            End If
        End Get
    End Property
    Public WriteOnly Property ScriptFileOnly As String
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarScript = value.Trim
        End Set
    End Property
    Public WriteOnly Property ScriptMethod As String
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarMethod = value.Trim
        End Set
    End Property
    Public WriteOnly Property ScriptParms As String
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarParams = value
        End Set
    End Property

    Private Function IsInScriptsFolder(ByVal sPath As String) As Boolean
        Try
            Dim sBase As String = IO.Path.GetFullPath(Global_Utils.FixPath(gExePath & "\scripts\"))
            If Not sBase.EndsWith(IO.Path.DirectorySeparatorChar) Then sBase &= IO.Path.DirectorySeparatorChar
            Dim sFull As String = IO.Path.GetFullPath(sPath)
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace
