' Exposes the HSTouch server to HomeSeer as a plug-in. Most plug-in calls either return fixed
' values or are forwarded to the shared HST_Server object. Event actions move through a cycle:
' ActionBuildUI draws the form from the serialized DataIn, and ActionProcessPostUI turns the
' posted fields into a keyed Util.action that it serializes to DataOut. ActionConfigured and
' ActionFormatUI read that data back to check and summarize it, and HandleAction reads it once
' more to send the command to clients. These methods share the action field; each one replaces it
' before use and finds entries by a field prefix joined to the action's UID. PluginFunction and
' the property get/set pair reach public members by name through reflection, while the trigger and
' media members answer with empty or fixed values.
Imports System.Reflection
Imports System.Collections.Specialized
Imports Scheduler
Imports HomeSeerAPI

Namespace Scheduler.HSPI_HSTOUCH
    ''' <summary>
    ''' Members with an Implements clause are bound through IAllRemoteAPI, which must inherit
    ''' IPlugInAPI and IMediaAPI_HS for those clauses to compile. Members without one, such as
    ''' BroadcastMessage, ClientList or HSOwned, are reached by name through PluginFunction and
    ''' PluginPropertyGet.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class HSTouchHSPI
        Implements IAllRemoteAPI
        'We want to hide this from homescript, so can't use IPlugInAPI
        'This means that everything that was in the IPluginAPI interface has to be defined in this class

        Public OurInstanceFriendlyName As String 'should be empty for no-instance plugins
        ''' <summary>
        ''' Shared, so every instance of the class and any code reading HSTouchHSPI.bShutDown sees
        ''' one value; it starts False.
        ''' </summary>
        Public Shared bShutDown As Boolean = False

        Private AlreadyDisplayedError As Boolean
        Private lPairs As Integer
        Private tPair() As HomeSeerAPI.Pair
        ''' <summary>
        ''' Working set of key/value pairs for the action being built, checked, formatted or run.
        ''' ActionBuildUI, ActionConfigured, ActionFormatUI, ActionProcessPostUI and HandleAction
        ''' each assign a new instance before filling it from DataIn, so no values carry over from
        ''' an earlier call. Those methods DirectCast it to Dictionary(Of String, Object) to walk
        ''' its keys, and they call Add with the value first and the key second.
        ''' </summary>
        Private action As New Util.action
        Private actions As New Util.hsCollection
        ''' <summary>
        ''' Page name handed to every jQuery control built in ActionBuildUI.
        ''' </summary>
        Private Const Pagename As String = "Events"


        ''' <summary>
        ''' Looks up a public instance method of this class by exact name and invokes it with parms,
        ''' returning the method's result. An unknown name is logged to the monitor and yields
        ''' Nothing. Any exception from the lookup or the call is logged with its stack trace and
        ''' also yields Nothing, so a Nothing result can mean either outcome. That covers an
        ''' overloaded name, a wrong parameter count or a type mismatch. Example: proc "ClientList"
        ''' with no parms returns the SortedList from HST_Server.ClientList(True).
        ''' </summary>
        Function PluginFunction(proc As String, parms As Object()) As Object Implements IPlugInAPI.PluginFunction
            Try
                Dim mi As MethodInfo = Me.GetType.GetMethod(proc)

                If mi Is Nothing Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Method " & proc & " does not exist in this plugin.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Return Nothing
                End If

                ' Exceptions thrown inside the invoked method arrive wrapped in
                ' TargetInvocationException, so the message logged below is the wrapper's text.
                Return mi.Invoke(Me, parms)
            Catch ex As Exception
                SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error in PluginProc: " & ex.Message & "->" & ex.StackTrace, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Reads a public property by name; parms is ignored and GetValue gets no index. An indexed
        ''' property such as ActionName therefore throws a parameter-count error, which is swallowed
        ''' like any other failure and returns Nothing without logging. Example: proc "Name" returns
        ''' "HSTouch Server".
        ''' </summary>
        Function PluginPropertyGet(proc As String, parms As Object()) As Object Implements IPlugInAPI.PluginPropertyGet
            Try
                Dim pi As PropertyInfo = Me.GetType.GetProperty(proc)
                If pi Is Nothing Then Return Nothing
                Return pi.GetValue(Me, Nothing)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets a public property by name. An unknown name makes GetProperty return Nothing, and
        ''' the exception that follows is discarded silently, as is any error from a type mismatch
        ''' or the setter itself. Properties here whose setters are empty, such as HSOwned and
        ''' ActionAdvancedMode, accept the value but keep returning their fixed result.
        ''' </summary>
        Sub PluginPropertySet(proc As String, value As Object) Implements IPlugInAPI.PluginPropertySet
            Try
                Me.GetType.GetProperty(proc).SetValue(Me, value, Nothing)
            Catch ex As Exception
            End Try
        End Sub

#Region "HSTouch API Methods"
        ''' <summary>
        ''' Each member in this region passes its arguments straight to the shared HST_Server with
        ''' no checks of its own, so any argument rules are those of HST_Server.
        ''' </summary>
        Public Sub BroadcastMessage(msg As String, duration As String, client As String)
            HST_Server.Broadcast(msg, duration, client)
        End Sub

        ''' <summary>
        ''' action_type is handed on as a raw integer; HandleAction calls this same HST_Server
        ''' method with HSTServer.Actions values.
        ''' </summary>
        Public Sub ClientAction(action_type As Integer, destination As String, parm1 As String, parm2 As String)
            HST_Server.ClientAction(action_type, destination, parm1, parm2)
        End Sub

        Public Sub RestartClient(destination As String)
            HST_Server.RestartClientFromAPI(destination)
        End Sub

        ''' <summary>
        ''' Passes True, the same argument ActionBuildUI uses when listing clients for its check
        ''' boxes.
        ''' </summary>
        Public Function ClientList() As System.Collections.SortedList
            Return HST_Server.ClientList(True)
        End Function

        Public Sub Speak(txt As String, destination As String)
            'network speech
            'send  a message to the plugin running on the hub to play the media on the device specified
            'the string will be played if not by an embedded homeseer PI
            HST_Server.Speak(txt, destination)
        End Sub
#End Region

#Region "IPlugInAPI Methods"
        ''' <summary>
        ''' Returns a fixed string, and the setter discards whatever it is given. With no Implements
        ''' clause, it is read through PluginPropertyGet.
        ''' </summary>
        Property HSOwned As String
            Get
                Return "HSENC2xp79vS13GreByWgMMXB6Lg=="
            End Get
            Set(value As String)

            End Set
        End Property

        Function AccessLevel() As Integer Implements IPlugInAPI.AccessLevel
            Return 1
        End Function

        ''' <summary>
        ''' Always reports False, and writes are ignored.
        ''' </summary>
        Property ActionAdvancedMode As Boolean Implements IPlugInAPI.ActionAdvancedMode
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        ''' <summary>
        ''' Builds the HTML settings form for one action. It rebuilds action from the serialized
        ''' DataIn and picks stored values out by prefix plus UID. It then emits the action-type
        ''' drop-down and, once a stored type other than not_set exists, the client check boxes and
        ''' the text boxes that type needs. Every control name ends in UID &amp; sUnique, which is
        ''' the suffix ActionProcessPostUI matches on. When DataIn is Nothing or deserialization
        ''' returns False, the form is drawn with empty defaults.
        ''' </summary>
        Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionBuildUI
            Dim UID As String = ActInfo.UID
            action = New Util.action
            ' Starts as a plain Object for the deserializer to replace. Because it is typed
            ' Object, consObj.Keys and consObj(key) below are late bound and work on whatever
            ' keyed collection comes back.
            Dim consObj As New Object
            If Not ActInfo.DataIn Is Nothing Then

                Try
                    ' A False return clears consObj, so the copy loop is skipped and the defaults
                    ' below stay empty.
                    If Not Util.DeSerializeObjectHST(ActInfo.DataIn, consObj, "") Then consObj = Nothing
                Catch ex As Exception
                    WriteDebug("Error in ActionBuildUI: " & ex.Message)
                    action = New Util.action
                End Try

                If consObj IsNot Nothing Then
                    For Each key As String In consObj.Keys
                        action.Add(consObj(key), key)
                    Next
                End If

            Else
                action = New Util.action
            End If
            Dim sb As New Text.StringBuilder

            'local variables for each of the controls. These will be loaded from the device record and displayed as the default for each of the fields
            Dim current_client As String = ""
            Dim current_page As String = ""
            Dim current_message As String = ""
            Dim current_element As String = ""
            Dim current_url As String = ""
            Dim current_duration As String = ""
            Dim current_camera As String = ""
            Dim current_action_sub_type As ActionSubType = ActionSubType.not_set


            'load any values that we may already have
            For Each key As String In DirectCast(action, Dictionary(Of String, Object)).Keys
                ' Select Case True runs only the first Case whose test is True, so each key fills
                ' at most one field. InStr returns the 1-based position of a match or 0, so > 0
                ' means the key contains the prefix plus UID anywhere. Example: with UID 7, a
                ' stored key "message-7X" contains "message-7" and sets current_message.
                Select Case True
                    Case InStr(key, "HSType-" & UID) > 0
                        ' The stored type is text or a number converted to Integer and then to the
                        ' enum. Example: "3" becomes 3, which is screen_top.
                        current_action_sub_type = Convert.ToInt32(action(key))
                    Case InStr(key, "client-" & UID) > 0
                        current_client = action(key)
                    Case InStr(key, "screen-" & UID) > 0
                        current_page = action(key)
                    Case InStr(key, "message-" & UID) > 0
                        current_message = action(key)
                    Case InStr(key, "element-" & UID) > 0
                        current_element = action(key)
                    Case InStr(key, "url-" & UID) > 0
                        current_url = action(key)
                    Case InStr(key, "duration-" & UID) > 0
                        current_duration = action(key)
                    Case InStr(key, "camera-" & UID) > 0
                        current_camera = action(key)
                End Select
            Next

            ' Each item's value is the ActionSubType number, and only the item equal to the stored
            ' type is marked selected. With nothing stored, the type stays not_set and "(Choose an
            ' HSTouch Action)" is the selected item.
            Dim actionTypeDropDown As New clsJQuery.jqDropList("HSType-" & UID & sUnique, Pagename, True)
            actionTypeDropDown.className = "mdb-select md-form"
            actionTypeDropDown.AddItem("(Choose an HSTouch Action)", ActionSubType.not_set, IIf(current_action_sub_type = ActionSubType.not_set, True, False))
            actionTypeDropDown.AddItem("Send Message to Client(s)", ActionSubType.message, IIf(current_action_sub_type = ActionSubType.message, True, False))
            actionTypeDropDown.AddItem("Display a Screen by itself", ActionSubType.screen, IIf(current_action_sub_type = ActionSubType.screen, True, False))
            actionTypeDropDown.AddItem("Display a Screen on Top of Another Screen", ActionSubType.screen_top, IIf(current_action_sub_type = ActionSubType.screen_top, True, False))
            actionTypeDropDown.AddItem("Close a Screen", ActionSubType.close_screen, IIf(current_action_sub_type = ActionSubType.close_screen, True, False))
            actionTypeDropDown.AddItem("Set URL property of an Element", ActionSubType.set_url, IIf(current_action_sub_type = ActionSubType.set_url, True, False))
            actionTypeDropDown.AddItem("Simulate a Press of an Element", ActionSubType.sim_press, IIf(current_action_sub_type = ActionSubType.sim_press, True, False))
            actionTypeDropDown.AddItem("Simulate a Release of an Element", ActionSubType.sim_release, IIf(current_action_sub_type = ActionSubType.sim_release, True, False))

            sb.Append(actionTypeDropDown.Build)

            sb.Append("<br>")

            ' not_set is 0, so any chosen type is > 0. A new action shows only the drop-down until
            ' a type has been stored.
            If current_action_sub_type > 0 Then
                'select client to send event to
                sb.Append("Client(s):")
                Dim checked As String = ""
                ' The All box starts ticked only when the stored client value is exactly "All
                ' Clients", the text ActionProcessPostUI writes when the All box was posted.
                If current_client = "All Clients" Then checked = "checked"

                ' The wrapper id clientselector plus UID limits the All box's script to this
                ' action's check boxes, so several actions on one page leave each other's boxes
                ' alone.
                sb.Append("<div class='list-group' id='clientselector" & UID & "'>")
                '<!-- List group item -->
                sb.Append("<div class='row'>")
                sb.Append("<div class='col'>")

                sb.Append("<div class='hs-toggle'>")
                sb.Append("<span class='hs-toggle-control'>")
                sb.Append("<span class='form-check form-check-inline hs-toggle-checkbox'>")
                ' Ticking All first clears every ticked box inside this client group, then
                ' re-ticks the boxes with class checkall plus UID, which is only the All box. The
                ' result is that All and individual clients cannot both stay ticked on the page.
                sb.Append("<input type='checkbox' onclick='if (this.checked){ $(""#clientselector" & UID & """).find(""input[type=checkbox]:checked"").prop(""checked"",false); $("".checkall" & UID & """).prop(""checked"", true);}' class='form-check-input checkall" & UID & "' id='all" & UID & "' name='client_all-" & UID & sUnique & "' " & checked & ">")
                sb.Append("<label class='form-check-label hs-toggle-checkbox-label' for='all" & UID & "'></label>")
                sb.Append("</input>")
                sb.Append("</span>")
                sb.Append("</span>")
                sb.Append("<label class='hs-toggle-text' for='all" & UID & "'>All</label>")
                sb.Append("</div>")
                sb.Append("</div>")
                sb.Append("</div>")


                ' Only each entry's Value is used, as the client name; the list's keys play no
                ' part in the form.
                Dim client_list As SortedList = HST_Server.ClientList(True)
                If client_list.Count > 0 Then
                    Dim addclass As String = ""

                    For Each client As DictionaryEntry In client_list
                        addclass = ""
                        checked = ""
                        Dim client_name As String = client.Value
                        ' Encoding turns characters such as & and ' into entities before the name
                        ' goes into the id, name and label attributes. The unencoded name is kept
                        ' for matching against the stored list.
                        Dim html_name As String = System.Net.WebUtility.HtmlEncode(client_name)
                        If current_client <> "" Then
                            ' The stored client value is a |-separated list matched by whole
                            ' names. Example: "Kitchen|Den" splits into two names, so a client
                            ' named Den is ticked and given class checkitem, while a client named
                            ' "Kitch" is not.
                            If current_client.Split("|").Contains(client_name) Then
                                addclass = "checkitem"
                                checked = "checked"
                            End If
                        End If

                        sb.Append("<div class='row'>")
                        sb.Append("<div class='col'>")

                        sb.Append("<div class='hs-toggle'>")
                        sb.Append("<span class='hs-toggle-control'>")
                        sb.Append("<span class='form-check form-check-inline hs-toggle-checkbox'>")
                        ' Ticking a single client unticks the All box. The posted name is client_
                        ' + encoded name + - + UID + sUnique, and ActionProcessPostUI splits it at
                        ' the last hyphen to recover both parts. Browsers post only ticked boxes,
                        ' so the post lists just the selected clients.
                        sb.Append("<input type='checkbox' onclick='if (this.checked) $("".checkall" & UID & """).prop(""checked"", false);' class='form-check-input " & addclass & "' id='" & html_name & UID & "' name='client_" & html_name & "-" & UID & sUnique & "' " & checked & ">")
                        sb.Append("<label class='form-check-label hs-toggle-checkbox-label' for='" & html_name & UID & "'></label>")
                        sb.Append("</input>")
                        sb.Append("</span>")
                        sb.Append("</span>")
                        sb.Append("<label class='hs-toggle-text' for='" & html_name & UID & "'>" & html_name & "</label>")
                        sb.Append("</div>")
                        sb.Append("</div>")
                        sb.Append("</div>")


                    Next
                End If
                sb.Append("</div>")
                sb.Append("<br>")

                ' Only the text boxes the chosen type uses are rendered. Each is named with the
                ' field prefix plus UID and sUnique, the same prefixes read back in the loop
                ' above.
                Select Case current_action_sub_type
                    Case ActionSubType.message
                        'take a text string to display then the display duration in seconds or 0 to display until
                        'the client is cleared (preferably by the user)
                        Dim message As New clsJQuery.jqTextBoxBootstrap("message-" & UID & sUnique, "text", current_message, Pagename, 40, True)
                        message.label = "Message"
                        sb.Append(message.Build)
                        sb.Append("<br>")
                        ' What is typed here is checked later with TimeSpan.TryParse in
                        ' ActionProcessPostUI and re-formatted in HandleAction.
                        sb.Append("Duration in the format 0:0:00 (hours:minutes:seconds) (0 to display until it is cleared by the user)")
                        Dim duration As New clsJQuery.jqTextBoxBootstrap("duration-" & UID & sUnique, "text", current_duration, Pagename, 10, True)
                        sb.Append(duration.Build)
                    ' Show alone, show on top and close each need only a screen name, so they
                    ' share one text box and the "screen-" key.
                    Case ActionSubType.screen, ActionSubType.screen_top, ActionSubType.close_screen
                        'take text string with the name of the screen to display
                        Dim screen As New clsJQuery.jqTextBoxBootstrap("screen-" & UID & sUnique, "text", current_page, Pagename, 40, True)
                        screen.label = "Screen Name"
                        sb.Append(screen.Build)
                    ' The element text, labelled Screen:Name, is stored and later passed on as
                    ' typed, unparsed, to HST_Server.ClientAction in HandleAction together with
                    ' the URL.
                    Case ActionSubType.set_url
                        'a little more complicated
                        Dim element As New clsJQuery.jqTextBoxBootstrap("element-" & UID & sUnique, "text", current_element, Pagename, 40, True)
                        element.label = "Element Name (Screen:Name)"
                        sb.Append(element.Build)
                        sb.Append("<br>")
                        Dim URL As New clsJQuery.jqTextBoxBootstrap("url-" & UID & sUnique, "text", current_url, Pagename, 40, True)
                        URL.label = "URL"
                        sb.Append(URL.Build)
                    ' Press and release each take only an element name. They differ only in the
                    ' ActionSubType stored, and so in the command HandleAction sends.
                    Case ActionSubType.sim_press
                        Dim element As New clsJQuery.jqTextBoxBootstrap("element-" & UID & sUnique, "text", current_element, Pagename, 40, True)
                        element.label = "Element Name (Screen:Name)"
                        sb.Append(element.Build)
                    Case ActionSubType.sim_release
                        Dim element As New clsJQuery.jqTextBoxBootstrap("element-" & UID & sUnique, "text", current_element, Pagename, 40, True)
                        element.label = "Element Name (Screen:Name)"
                        sb.Append(element.Build)
                End Select
            End If

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Reports whether the stored action has every field its type needs. It returns False when
        ''' DataIn is Nothing, when loading throws, or when action ends up with no keys. Otherwise
        ''' it reads each field by prefix plus UID. A client or screen key that is present but blank
        ''' fails at once, and the Select below adds each type's own required fields.
        ''' </summary>
        Function ActionConfigured(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.ActionConfigured
            'this function is called by homeseer when it does a save from the device config page in the homeseer UI
            'it gets called once for each (curls might have more than one) action that is currently configured for that device


            Dim UID As String = ActInfo.UID
            action = New Util.action
            Dim consObj As New Object
            If Not ActInfo.DataIn Is Nothing Then

                Try
                    Dim evName As String = ""
                    Try
                        ' Finding the event name is best effort. Any failure leaves evName empty
                        ' and only changes the context text handed to the deserializer.
                        If ActInfo.evRef <> 0 Then evName = EventManager.GetEvent(ActInfo.evRef).Name
                    Catch

                    End Try

                    Util.DeSerializeObjectHST(ActInfo.DataIn, consObj, "Event: " & evName)

                    If consObj IsNot Nothing Then
                        For Each key As String In consObj.Keys
                            action.Add(consObj(key), key)
                        Next
                    End If

                Catch ex As Exception
                    Return False
                End Try
            Else
                Return False
            End If

            If action Is Nothing Then Return False
            If DirectCast(action, Dictionary(Of String, Object)).Keys Is Nothing Then Return False
            ' An action with no keys has nothing stored, so it counts as not configured.
            If DirectCast(action, Dictionary(Of String, Object)).Keys.Count = 0 Then Return False

            'variables to hold values
            Dim client As String = ""
            Dim screen As String = ""
            Dim element As String = ""
            Dim message As String = ""
            Dim URL As String = ""
            Dim temp_param As String = ""
            Dim current_action_sub_type As ActionSubType

            ' data_present starts True and is only ever lowered, so one failed check is enough to
            ' return False.
            Dim data_present As Boolean = True
            For Each key As String In DirectCast(action, Dictionary(Of String, Object)).Keys
                Select Case True
                    Case InStr(key, "client-" & UID) > 0
                        client = action(key)
                        If client = "" Then
                            data_present = False
                        End If
                    Case InStr(key, "screen-" & UID) > 0
                        screen = action(key)
                        If screen = "" Then
                            data_present = False
                        End If
                    Case InStr(key, "message-" & UID) > 0
                        message = action(key)
                    Case InStr(key, "element-" & UID) > 0
                        element = action(key)
                    Case InStr(key, "url-" & UID) > 0
                        URL = action(key)
                    Case InStr(key, "duration-" & UID) > 0
                        temp_param = action(key)
                    Case InStr(key, "HSType-" & UID) > 0
                        current_action_sub_type = Convert.ToInt32(action(key))
                End Select
            Next

            ' Required fields by type: a message needs client, message and duration; any screen
            ' type needs client and screen; set_url needs client, element and URL; press and
            ' release need client and element. Example: client "Kitchen", message "Hi" and an
            ' empty duration return False. The duration's format is not checked here.
            Select Case current_action_sub_type
                Case ActionSubType.message
                    If message = "" Or client = "" Or temp_param = "" Then
                        data_present = False
                    End If
                Case ActionSubType.screen, ActionSubType.screen_top, ActionSubType.close_screen
                    If client = "" Or screen = "" Then
                        data_present = False
                    End If
                Case ActionSubType.set_url
                    If client = "" Or URL = "" Or element = "" Then
                        data_present = False
                    End If
                Case ActionSubType.sim_press, ActionSubType.sim_release
                    If client = "" Or element = "" Then
                        data_present = False
                    End If
            End Select

            Return data_present
        End Function

        ''' <summary>
        ''' HomeSeer is offered a single action; the HSTouch variants are picked inside its form
        ''' through ActionSubType rather than listed as separate actions.
        ''' </summary>
        Function ActionCount() As Integer Implements IPlugInAPI.ActionCount
            Return 1
        End Function

        ''' <summary>
        ''' Returns the one-line text shown for a saved action. It rebuilds action from DataIn the
        ''' same way ActionBuildUI does. It then accepts each field under either the prefix-UID form
        ''' or the prefix_evRef form, so data keyed either way is summarized. An unset or unknown
        ''' type adds nothing and yields "". An exception while reading is logged, and whatever text
        ''' was built up to that point is returned.
        ''' </summary>
        Function ActionFormatUI(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionFormatUI
            Dim stb As New Text.StringBuilder 'return value

            Dim name_to_use As String

            'variables to hold values for each of the possible fields
            Dim client As String = ""
            Dim screen As String = ""
            Dim message As String = ""
            Dim element As String = ""
            Dim url As String = ""
            ' Nothing assigned to an enum gives its zero value, not_set.
            Dim action_type As ActionSubType = Nothing
            Dim duration As String = ""


            Dim UID As String = ActInfo.UID

            action = New Util.action
            Dim consObj As New Object
            If Not ActInfo.DataIn Is Nothing Then

                Try
                    If Not Util.DeSerializeObjectHST(ActInfo.DataIn, consObj, "") Then consObj = Nothing
                Catch ex As Exception

                    action = New Util.action
                    WriteDebug("Error in ActionFormatUI:" & ex.Message)
                End Try

                If consObj IsNot Nothing Then
                    For Each key As String In consObj.Keys
                        action.Add(consObj(key), key)
                    Next
                End If

            End If

            Try
                For Each key As String In DirectCast(action, Dictionary(Of String, Object)).Keys
                    Select Case True
                        ' String.Contains is an ordinal, case-sensitive test. Example: with UID 7
                        ' and evRef 42, both "HSType-7X" and "HSType_42" are read as the action
                        ' type.
                        Case (key.Contains("HSType-" & UID) Or key.Contains("HSType_" & ActInfo.evRef.ToString))
                            action_type = Convert.ToInt32(action(key))
                        Case (key.Contains("client-" & UID) Or key.Contains("client_" & ActInfo.evRef.ToString))
                            client = action(key)
                        Case (key.Contains("screen-" & UID) Or key.Contains("screen_" & ActInfo.evRef.ToString))
                            screen = action(key)
                        Case (key.Contains("message-" & UID) Or key.Contains("message_" & ActInfo.evRef.ToString))
                            message = action(key)
                        Case (key.Contains("element-" & UID) Or key.Contains("element_" & ActInfo.evRef.ToString))
                            element = action(key)
                        Case (key.Contains("url-" & UID) Or key.Contains("url_" & ActInfo.evRef.ToString))
                            url = action(key)
                        Case (key.Contains("duration-" & UID) Or key.Contains("duration_" & ActInfo.evRef.ToString))
                            duration = action(key)
                    End Select
                Next

                Select Case action_type
                    Case ActionSubType.screen
                        stb.Append("Switch to Screen " & screen & " on client(s) " & client)
                    Case ActionSubType.close_screen
                        stb.Append("Close Screen " & screen & " on client(s) " & client)
                    Case ActionSubType.screen_top
                        stb.Append("Switch to Screen " & screen & " on top on client(s) " & client)
                    Case ActionSubType.message
                        ' The duration is shown exactly as typed, for example "for 0:0:30", not as
                        ' re-formatted by HandleAction.
                        stb.Append("Send Message  on client(s) " & client & " for " & duration & ". Message:" & message)
                    Case ActionSubType.set_url
                        stb.Append("Set Element " & element & " to url " & url & " on client(s) " & client)
                    Case ActionSubType.sim_press
                        stb.Append("Simulate press on Element " & element & " on client(s) " & client)
                    Case ActionSubType.sim_release
                        stb.Append("Simulate release on Element " & element & " on client(s) " & client)
                End Select
            Catch ex As Exception
                SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error in HSTouch ActionFormatUI:" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

            Return stb.ToString
        End Function

        ''' <summary>
        ''' ActionNumber is ignored; this matches ActionCount returning 1.
        ''' </summary>
        ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements IPlugInAPI.ActionName
            Get
                Return "HSTouch Actions"
            End Get
        End Property

        ''' <summary>
        ''' Turns a posted form into stored data. The entries already in DataIn are loaded first.
        ''' The selected clients are then merged into one |-joined value, and every posted field
        ''' carrying this action's UID or event reference is added. The whole set is serialized to
        ''' result.DataOut. sResult carries an error text, or "" when the post passed.
        ''' </summary>
        Function ActionProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.ActionProcessPostUI
            'PostData Contains the name:value pairs of the controls displayed with ActionBuildUI()
            'the values are collected and serialized to ActInfo.DataOut

            Dim UID As String = ActInfo.UID
            Dim current_action_sub_type As ActionSubType
            Dim temp_param As String = ""
            Dim current_key As String = ""

            Dim result As New IPlugInAPI.strMultiReturn

            ' These defaults hand back the incoming data unchanged, so a Nothing or empty post
            ' leaves the stored action as it was.
            result.sResult = ""
            result.DataOut = ActInfo.DataIn
            result.TrigActInfo = ActInfo

            If PostData Is Nothing Then Return result
            If PostData.Count < 1 Then Return result

            ' Existing stored entries are loaded into action before any posted field is added.
            action = New Util.action
            Dim consObj As New Object
            If Not ActInfo.DataIn Is Nothing Then

                Try
                    If Not Util.DeSerializeObjectHST(ActInfo.DataIn, consObj, "") Then consObj = Nothing
                Catch ex As Exception

                    action = New Util.action
                End Try

                If consObj IsNot Nothing Then
                    For Each key As String In consObj.Keys
                        current_key = key
                        action.Add(consObj(key), key)
                    Next
                End If

            End If


            Dim coll As NameValueCollection = PostData
            'process the passed data and form the bytes we will save in a variable object
            Dim allClients As String = ""
            Dim singleClient As String = ""
            ' Worked case: for posted keys "client_Kitchen-7X" and "client_Den-7X", LastIndexOf
            ' finds the hyphen at index 14, so singleClient is "7X" (UID plus sUnique). tempClient
            ' is Substring(7, 7), which is "Kitchen". allClients becomes "Kitchen|Den" and is
            ' stored under "client-7X", which the other methods find with "client-" & UID. The All
            ' box posts "client_all-7X", which stores "All Clients" under the same key.
            For Each key As String In coll.Keys
                current_key = key
                If key.StartsWith("client_") Then
                    'lets get the device ref from the name
                    Dim sepPos As Integer = key.LastIndexOf("-")
                    singleClient = key.Substring(sepPos + 1)
                    Dim tempClient = key.Substring("client_".Length, sepPos - "client_".Length)
                    If tempClient = "all" Then

                        action.Add("All Clients", "client-" & singleClient)
                        Exit For
                    End If
                    'add the client to the client string
                    If allClients = "" Then
                        allClients = tempClient
                    Else
                        allClients = allClients & "|" & tempClient
                    End If
                End If
            Next
            If allClients <> "" Then
                action.Add(allClients, "client-" & singleClient)
            End If

            Try
                For Each key As String In coll.Keys
                    current_key = key
                    ' NameValueCollection can hold a Nothing key, and such keys and blank ones are
                    ' skipped.
                    If Not key Is Nothing AndAlso Not String.IsNullOrEmpty(key.Trim()) Then
                        Select Case True
                            ' The type is read back at once so the duration check after
                            ' serialization knows whether this is a message action.
                            Case (key.Contains("HSType-" & UID) Or key.Contains("HSType_" & ActInfo.evRef.ToString))
                                action.Add(coll.Item(key), key)
                                current_action_sub_type = Convert.ToInt32(action(key))
                            Case (key.Contains("duration-" & UID) Or key.Contains("duration_" & ActInfo.evRef.ToString))
                                action.Add(coll.Item(key), key)
                                temp_param = action(key)
                            ' These fields are stored as posted with no checks; ActionConfigured
                            ' later decides whether the required ones are filled.
                            Case (key.Contains("screen-" & UID) Or key.Contains("screen_" & ActInfo.evRef.ToString)),
                            (key.Contains("message-" & UID) Or key.Contains("message_" & ActInfo.evRef.ToString)),
                            (key.Contains("element-" & UID) Or key.Contains("element_" & ActInfo.evRef.ToString)),
                            (key.Contains("url-" & UID) Or key.Contains("url_" & ActInfo.evRef.ToString))
                                'these are the destination devices
                                action.Add(coll.Item(key), key)
                        End Select
                    End If
                Next

                ' Serialization runs before the duration check, so when the duration is rejected,
                ' result.DataOut already holds the new data and sResult carries the format
                ' message.
                If SyvoNia.Global_Utils.SerializeObject(action, result.DataOut) = False Then
                    result.sResult = "HSTouch Server Error, Serialization failed. Signal Action not added."
                    Return result
                Else
                    'ok, lets validate the data that we were given
                    If current_action_sub_type = ActionSubType.message Then
                        Dim t As New TimeSpan
                        ' TryParse accepts text such as "0:0:30" (30 seconds), "1:30" (two parts
                        ' read as 1 hour 30 minutes) or "0" (zero), but rejects text such as
                        ' "30s". Only message actions are checked.
                        If Not TimeSpan.TryParse(temp_param, t) Then
                            result.sResult = "Duration is not in the correct format, format is 0:0."
                            Return result
                        End If
                    End If
                End If
            Catch ex As Exception
                result.sResult = "ERROR, Exception in Action UI of HSTouch Server: " & ex.Message
                Return result
            End Try

            result.sResult = ""
            Return result
        End Function

        ''' <summary>
        ''' Reports only the I/O capability flag.
        ''' </summary>
        Function Capabilities() As Integer Implements IPlugInAPI.Capabilities
            Return Enums.eCapabilities.CA_IO
        End Function

        ''' <summary>
        ''' Conditions are not supported: the getter returns False and writes are ignored, matching
        ''' HasConditions.
        ''' </summary>
        Property Condition(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.Condition
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements IPlugInAPI.ConfigDevice
            Return ""
        End Function

        ''' <summary>
        ''' Always returns CallbackOnce whatever was posted; SupportsConfigDevice returns False and
        ''' ConfigDevice renders nothing.
        ''' </summary>
        Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn Implements IPlugInAPI.ConfigDevicePost
            Return Enums.ConfigDevicePostReturn.CallbackOnce
        End Function

        Function GenPage(ByVal link As String) As String Implements IPlugInAPI.GenPage

            Return ""
        End Function

        Function GetPagePlugin(ByVal page As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements IPlugInAPI.GetPagePlugin

            Return ""
        End Function

        ''' <summary>
        ''' The number of each value is what is stored under the HSType key, and it is assigned by
        ''' position: not_set 0, message 1, screen 2, screen_top 3, set_url 4, sim_press 5,
        ''' sim_release 6, close_screen 7. Reordering or inserting values would change the meaning
        ''' of saved actions.
        ''' </summary>
        Private Enum ActionSubType
            not_set
            message
            screen
            screen_top
            set_url
            sim_press
            sim_release
            close_screen
        End Enum

        ''' <summary>
        ''' Runs a saved action. It rebuilds action from DataIn, reads each field under either key
        ''' form, and maps the subtype to one HST_Server call. A Nothing DataIn returns False before
        ''' anything is sent. Errors raised while reading or sending are logged to the monitor under
        ''' "HSTouch Server".
        ''' </summary>
        Function HandleAction(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.HandleAction
            'this is a command for this interface to perform the action given us by the server
            'we take the dataIn and build a HSTouchAction object

            Dim UID As String = ActInfo.UID
            Dim client As String = ""
            Dim screen As String = ""
            Dim message As String = ""
            Dim element As String = ""
            Dim URL As String = ""
            Dim temp_param As String = ""
            Dim action_type As ActionSubType

            action = New Util.action
            Dim consObj As New Object
            Try
                If Not ActInfo.DataIn Is Nothing Then
                    Util.DeSerializeObjectHST(ActInfo.DataIn, consObj, "")


                    If consObj IsNot Nothing Then
                        For Each key As String In consObj.Keys
                            action.Add(consObj(key), key)
                        Next
                    End If

                Else
                    Return False
                End If

                For Each key As String In DirectCast(action, Dictionary(Of String, Object)).Keys
                    Select Case True
                        Case key.Contains("HSType-" & UID) Or key.Contains("HSType_" & ActInfo.evRef.ToString)
                            action_type = Convert.ToInt32(action(key))
                        Case key.Contains("client-" & UID) Or key.Contains("client_" & ActInfo.evRef.ToString)
                            client = action(key)
                        Case key.Contains("screen-" & UID) Or key.Contains("screen_" & ActInfo.evRef.ToString)
                            screen = action(key)
                        Case key.Contains("message-" & UID) Or key.Contains("message_" & ActInfo.evRef.ToString)
                            message = action(key)
                        Case key.Contains("element-" & UID) Or key.Contains("element_" & ActInfo.evRef.ToString)
                            element = action(key)
                        Case key.Contains("url-" & UID) Or key.Contains("url_" & ActInfo.evRef.ToString)
                            URL = action(key)
                        Case key.Contains("duration-" & UID) Or key.Contains("duration_" & ActInfo.evRef.ToString)
                            temp_param = action(key)
                    End Select
                Next
                ' ActionProcessPostUI stores the text "All Clients" when the All box was ticked,
                ' and it is turned into an empty destination here before any HST_Server call.
                If client = "All Clients" Then client = ""
                ' close_screen, screen and screen_top map to Screen_Close, Screen_Show_Only and
                ' Screen_Show_Also; sim_press and sim_release map to Control_Activate and
                ' Control_DeActivate. not_set matches no Case and sends nothing.
                Select Case action_type
                    Case ActionSubType.close_screen
                        HST_Server.ClientAction(HSTServer.Actions.Screen_Close, client, screen)
                    Case ActionSubType.screen
                        HST_Server.ClientAction(HSTServer.Actions.Screen_Show_Only, client, screen)
                    Case ActionSubType.screen_top
                        HST_Server.ClientAction(HSTServer.Actions.Screen_Show_Also, client, screen)
                    Case ActionSubType.message
                        Dim t As New TimeSpan
                        ' The duration is parsed and re-sent as days.hours:minutes:seconds without
                        ' zero padding. Example: "1:02:03" becomes "0.1:2:3", and "0:0:30" becomes
                        ' "0.0:0:30". When parsing fails, TryParse leaves t at zero, giving
                        ' "0.0:0:0".
                        TimeSpan.TryParse(temp_param, t)
                        HST_Server.Broadcast(message, t.Days.ToString & "." & t.Hours.ToString & ":" & t.Minutes.ToString & ":" & t.Seconds.ToString, client)
                    Case ActionSubType.set_url
                        HST_Server.ClientAction(HSTServer.Actions.Control_Set_URL_Norm, client, element, URL)
                    Case ActionSubType.sim_press
                        HST_Server.ClientAction(HSTServer.Actions.Control_Activate, client, element)
                    Case ActionSubType.sim_release
                        HST_Server.ClientAction(HSTServer.Actions.Control_DeActivate, client, element)

                End Select

            Catch ex As Exception
                SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error executing HSTouch action: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)

            End Try

            Return True
        End Function

        ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements IPlugInAPI.HasConditions
            Get
                Return False
            End Get
        End Property

        ReadOnly Property HasTriggers As Boolean Implements IPlugInAPI.HasTriggers
            Get
                Return False 'means cannot be used as an event trigger
            End Get
        End Property

        ReadOnly Property HSCOMPort As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Every HomeSeer event is put on the touch server's queue with its parms; EventType is not
        ''' passed on, and any failure to queue is ignored.
        ''' </summary>
        Sub HSEvent(ByVal EventType As Enums.HSEvent, ByVal parms() As Object) Implements IPlugInAPI.HSEvent

            Try
                HST_Server.EventQueueAddEvent(parms)
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' With no Return statement, the function yields Nothing.
        ''' </summary>
        Function InitIO(ByVal port As String) As String Implements IPlugInAPI.InitIO
            'This will never get called, since this interface is not a com port interface
        End Function

        ''' <summary>
        ''' Not bound to an interface member, and it returns "" without reading the
        ''' OurInstanceFriendlyName field.
        ''' </summary>
        Function InstanceFriendlyName() As String
            Return ""
        End Function

        ''' <summary>
        ''' Status is reported as OK without asking HST_Server anything.
        ''' </summary>
        Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus Implements IPlugInAPI.InterfaceStatus
            Return New IPlugInAPI.strInterfaceStatus With {.intStatus = IPlugInAPI.enumInterfaceStatus.OK}
        End Function

        ReadOnly Property Name As String Implements IPlugInAPI.Name
            Get
                Return "HSTouch Server"
            End Get
        End Property

        Function PagePut(ByVal data As String) As String Implements IPlugInAPI.PagePut
            Dim stat As String = ""

            Return stat
        End Function

        ''' <summary>
        ''' Returns a new PollResultInfo with default fields.
        ''' </summary>
        Function PollDevice(ByVal dvref As Integer) As IPlugInAPI.PollResultInfo Implements IPlugInAPI.PollDevice
            'This function will only get called for com port interfaces that have the CA_COM_POLL flag set in the Capabilities() function
            Dim info As New IPlugInAPI.PollResultInfo
            Return info
        End Function

        Function PostBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements IPlugInAPI.PostBackProc
            Return ""
        End Function

        ''' <summary>
        ''' Reports that no generic callbacks are raised.
        ''' </summary>
        Function RaisesGenericCallbacks() As Boolean Implements IPlugInAPI.RaisesGenericCallbacks
            Return False
        End Function

        Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl)) Implements IPlugInAPI.SetIOMulti
            'we never get this, as we told the server that we were not a com port interface
        End Sub

        Sub ShutdownIO() Implements IPlugInAPI.ShutdownIO
            'we never get this, as we told the server that we were not a com port interface
        End Sub


        ''' <summary>
        ''' HasTriggers is False and TriggerCount is 0, so the trigger members below only return
        ''' empty or fixed answers.
        ''' </summary>
        ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements IPlugInAPI.SubTriggerCount
            Get
                Return 0
            End Get
        End Property

        ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements IPlugInAPI.SubTriggerName
            Get
                Return ""
            End Get
        End Property

        Function SupportsAddDevice() As Boolean Implements IPlugInAPI.SupportsAddDevice
            Return False
        End Function

        Function SupportsConfigDevice() As Boolean Implements IPlugInAPI.SupportsConfigDevice
            Return False
        End Function

        Function SupportsConfigDeviceAll() As Boolean Implements IPlugInAPI.SupportsConfigDeviceAll
            Return False
        End Function

        Function SupportsMultipleInstances() As Boolean Implements IPlugInAPI.SupportsMultipleInstances
            Return False
        End Function

        Function TriggerBuildUI(sUnique As String, TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerBuildUI
            Return ""
        End Function

        ''' <summary>
        ''' Reports True, like TriggerTrue, even though no triggers are offered.
        ''' </summary>
        ReadOnly Property TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerConfigured
            Get
                Return True
            End Get
        End Property

        ReadOnly Property TriggerCount As Integer Implements IPlugInAPI.TriggerCount
            Get
                Return 0
            End Get
        End Property

        Function TriggerFormatUI(TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerFormatUI
            Return ""
        End Function

        ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements IPlugInAPI.TriggerName
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Returns a new strMultiReturn whose fields are all at their defaults, since no trigger
        ''' data exists to process.
        ''' </summary>
        Function TriggerProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal TrigInfoIN As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.TriggerProcessPostUI
            Return New IPlugInAPI.strMultiReturn
        End Function

        Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerTrue
            Return True
        End Function

        ''' <summary>
        ''' Saved HSTouch actions hold clients, screens, elements and URLs but no device reference,
        ''' so no device is ever reported as used.
        ''' </summary>
        Function ActionReferencesDevice(ActInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IPlugInAPI.ActionReferencesDevice
            Return False
        End Function


        ''' <summary>
        ''' Not bound to an interface member; it returns Nothing for any search text.
        ''' </summary>
        Function Search(SearchString As String, RegEx As Boolean) As SearchReturn()
            Return Nothing
        End Function

        Function TriggerReferencesDevice(TrigInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IPlugInAPI.TriggerReferencesDevice
            Return False
        End Function

        Function SupportsMultipleInstancesSingleEXE() As Boolean Implements IPlugInAPI.SupportsMultipleInstancesSingleEXE
            Return False
        End Function

        ''' <summary>
        ''' Speech requests arriving through this member are dropped; the Speak method above is the
        ''' one that forwards to HST_Server.
        ''' </summary>
        Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String) Implements IPlugInAPI.SpeakIn
        End Sub

#End Region

#Region "Media API"
        ''' <summary>
        ''' IAllRemoteAPI holds the media player calls too. The touch server plays nothing itself,
        ''' so its library is empty and its player stays stopped.
        ''' </summary>
        Sub SetPlugin(plugin_name As String, plugin_instance As String) Implements IMediaAPI_HS.SetPlugin
        End Sub

        ''' <summary>
        ''' Returns a new default key, while the list and entry getters below return Nothing, so
        ''' callers have to handle both kinds of empty answer.
        ''' </summary>
        Function CurrentlyPlaying() As Lib_Entry_Key Implements IMediaAPI_HS.CurrentlyPlaying
            Return New Lib_Entry_Key
        End Function

        Function CurrentPlayList() As Lib_Entry_Key() Implements IMediaAPI_HS.CurrentPlayList
            Return Nothing
        End Function

        Function CurrentPlayListAdd(TrackKeys As Lib_Entry_Key()) As Boolean Implements IMediaAPI_HS.CurrentPlayListAdd
            Return False
        End Function

        Sub CurrentPlayListClear() Implements IMediaAPI_HS.CurrentPlayListClear
        End Sub

        Function CurrentPlayListCount() As Integer Implements IMediaAPI_HS.CurrentPlayListCount
            Return 0
        End Function

        ''' <summary>
        ''' Start and Count are ignored; the result is Nothing for any range.
        ''' </summary>
        Function CurrentPlayListRange(Start As Integer, Count As Integer) As Lib_Entry_Key() Implements IMediaAPI_HS.CurrentPlayListRange
            Return Nothing
        End Function

        Function CurrentPlayListSet(TrackKeys As Lib_Entry_Key()) As Boolean Implements IMediaAPI_HS.CurrentPlayListSet
            Return False
        End Function

        Function LibGetAlbums(artist As String, genre As String, Lib_Type As UShort) As String() Implements IMediaAPI_HS.LibGetAlbums
            Return Nothing
        End Function

        Function LibGetArtists(album As String, genre As String, Lib_Type As UShort) As String() Implements IMediaAPI_HS.LibGetArtists
            Return Nothing
        End Function

        Function LibGetEntry(Key As Lib_Entry_Key) As Lib_Entry Implements IMediaAPI_HS.LibGetEntry
            Return Nothing
        End Function

        Function LibGetGenres(Lib_Type As UShort) As String() Implements IMediaAPI_HS.LibGetGenres
            Return Nothing
        End Function

        Function LibGetLibrary() As Lib_Entry() Implements IMediaAPI_HS.LibGetLibrary
            Return Nothing
        End Function

        Function LibGetLibrarybyLibType(Lib_Type As UShort) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibrarybyLibType
            Return Nothing
        End Function

        Function LibGetLibraryCount() As Integer Implements IMediaAPI_HS.LibGetLibraryCount
            Return 0
        End Function

        Function LibGetLibraryCountbyEntryType(EntryType As eLib_Media_Type) As Integer Implements IMediaAPI_HS.LibGetLibraryCountbyEntryType
            Return 0
        End Function

        Function LibGetLibraryCountbyLibType(Lib_Type As UShort) As Integer Implements IMediaAPI_HS.LibGetLibraryCountbyLibType
            Return 0
        End Function

        Function LibGetLibraryCountbyType(Lib_Type As UShort, EntryType As eLib_Media_Type) As Integer Implements IMediaAPI_HS.LibGetLibraryCountbyType
            Return 0
        End Function

        Function LibGetLibraryRange(Start As Integer, Count As Integer) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRange
            Return Nothing
        End Function

        Function LibGetLibraryRangebyEntryType(Start As Integer, Count As Integer, EntryType As eLib_Media_Type) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRangebyEntryType
            Return Nothing
        End Function

        Function LibGetLibraryRangebyLibType(Start As Integer, Count As Integer, LibType As UShort) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRangebyLibType
            Return Nothing
        End Function

        Function LibGetLibraryRangebyType(Start As Integer, Count As Integer, LibType As UShort, EntryType As eLib_Media_Type) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRangebyType
            Return Nothing
        End Function

        Function LibGetLibraryTypes() As Lib_Type() Implements IMediaAPI_HS.LibGetLibraryTypes
            Return Nothing
        End Function

        ''' <summary>
        ''' Lib_Type defaults to 0 when omitted, and every value gives Nothing.
        ''' </summary>
        Function LibGetPlaylists(Optional Lib_Type As UShort = 0) As Playlist_Entry() Implements IMediaAPI_HS.LibGetPlaylists
            Return Nothing
        End Function

        Function LibGetPlaylistTracks(Playlist As Playlist_Entry) As Lib_Entry() Implements IMediaAPI_HS.LibGetPlaylistTracks
            Return Nothing
        End Function

        Function LibGetTracks(artist As String, album As String, genre As String, Lib_Type As UShort) As Lib_Entry_Key() Implements IMediaAPI_HS.LibGetTracks
            Return Nothing
        End Function

        ReadOnly Property LibLoading As Boolean Implements IMediaAPI_HS.LibLoading
            Get
                Return False
            End Get
        End Property

        Sub Play(Key As Lib_Entry_Key) Implements IMediaAPI_HS.Play
        End Sub

        Sub PlayGenre(GenreName As String, Lib_Type As UShort, EntryType As eLib_Media_Type) Implements IMediaAPI_HS.PlayGenre
        End Sub

        Sub PlayGenreAt(GenreName As String, Lib_Type As UShort, EntryType As eLib_Media_Type, Start_Track As Lib_Entry_Key) Implements IMediaAPI_HS.PlayGenreAt
        End Sub

        ''' <summary>
        ''' Every playlist edit reports False and changes nothing.
        ''' </summary>
        Function Playlist_Add(Playlist As Playlist_Entry) As Boolean Implements IMediaAPI_HS.Playlist_Add
            Return False
        End Function

        Function Playlist_Add_Track(Playlist As Playlist_Entry, TrackKey As Lib_Entry_Key) As Boolean Implements IMediaAPI_HS.Playlist_Add_Track
            Return False
        End Function

        Function Playlist_Add_Tracks(Playlist As Playlist_Entry, TrackKeys As Lib_Entry_Key()) As Boolean Implements IMediaAPI_HS.Playlist_Add_Tracks
            Return False
        End Function

        Function Playlist_Delete(Playlist As Playlist_Entry) As Boolean Implements IMediaAPI_HS.Playlist_Delete
            Return False
        End Function

        Function Playlist_Delete_Track(Playlist As Playlist_Entry, TrackKey As Lib_Entry_Key) As Boolean Implements IMediaAPI_HS.Playlist_Delete_Track
            Return False
        End Function

        Function Playlist_Delete_Tracks(Playlist As Playlist_Entry, TrackKeys As Lib_Entry_Key()) As Boolean Implements IMediaAPI_HS.Playlist_Delete_Tracks
            Return False
        End Function

        Sub PlayPlaylist(Playlist As Playlist_Entry) Implements IMediaAPI_HS.PlayPlaylist
        End Sub

        Sub PlayPlaylistAt(Playlist As Playlist_Entry, Start_Key As Lib_Entry_Key) Implements IMediaAPI_HS.PlayPlaylistAt
        End Sub

        Sub PlayMatch(MatchInfo As Play_Match_Info) Implements IMediaAPI_HS.PlayMatch
        End Sub

        Function GetMatch(QData As Query_Object) As Response_Object Implements IMediaAPI_HS.GetMatch
            Return Nothing
        End Function

        Function Playlist_Add_Matched_Tracks(Playlist As Playlist_Entry, MatchInfo As Play_Match_Info) As Boolean Implements IMediaAPI_HS.Playlist_Add_Matched_Tracks
            Return False
        End Function

        Sub Pause() Implements IMediaAPI_HS.Pause
        End Sub

        ''' <summary>
        ''' Amount and Direction are ignored; Volume below keeps reporting 0.
        ''' </summary>
        Sub AdjustVolume(Amount As Integer, Optional Direction As eVolumeDirection = eVolumeDirection.Both) Implements IMediaAPI_HS.AdjustVolume
        End Sub

        Sub Halt() Implements IMediaAPI_HS.Halt
        End Sub

        Sub Mute(Mode As mute_modes) Implements IMediaAPI_HS.Mute
        End Sub

        ReadOnly Property Muted As mute_modes Implements IMediaAPI_HS.Muted
            Get
                Return mute_modes.eUnMuted
            End Get
        End Property

        ''' <summary>
        ''' Position and Volume report 0, while Muted, Repeating and Shuffled report their off
        ''' modes, whatever the matching sub was last given.
        ''' </summary>
        ReadOnly Property PlayerPosition As Integer Implements IMediaAPI_HS.PlayerPosition
            Get
                Return 0
            End Get
        End Property

        Sub Repeat(Mode As repeat_modes) Implements IMediaAPI_HS.Repeat
        End Sub

        ReadOnly Property Repeating As repeat_modes Implements IMediaAPI_HS.Repeating
            Get
                Return repeat_modes.eNoRepeat
            End Get
        End Property

        Sub SelectTrack(TrackKey As Integer, Optional PlaylistKey As Integer = -1) Implements IMediaAPI_HS.SelectTrack
        End Sub

        Sub Shuffle(Mode As shuffle_modes) Implements IMediaAPI_HS.Shuffle
        End Sub

        ReadOnly Property Shuffled As shuffle_modes Implements IMediaAPI_HS.Shuffled
            Get
                Return shuffle_modes.eUnShuffled
            End Get
        End Property

        Sub SkipTracks(SkipValue As Integer) Implements IMediaAPI_HS.SkipTracks
        End Sub

        Sub SkipToTrack(TrackName As String) Implements IMediaAPI_HS.SkipToTrack
        End Sub

        ReadOnly Property State As HomeSeerAPI.player_state_values Implements IMediaAPI_HS.State
            Get
                Return HomeSeerAPI.player_state_values.stopped
            End Get
        End Property

        ReadOnly Property Volume As Integer Implements IMediaAPI_HS.Volume
            Get
                Return 0
            End Get
        End Property

#End Region
    End Class


End Namespace
