' Holds one event action that speaks either a typed message or the lines of a text file to a list
' of speaker clients, with options to wait for speech to finish and to keep speech off the phone.
' Posted form data from the events page is parsed into the public fields, and the configured
' check, the HTML summary and the file reader then read those same fields. Reading
' ActionConfigured also sets or clears the ACTION_CONFIGURED bit in the shared misc flags, so that
' bit reflects the state at the last read. SCList may be Nothing, for example after deserializing
' older data, so the members that add to it create it on demand.
#Region "Imports"
Imports System.Xml.Serialization
Imports Scheduler.Classes.DeviceClass
Imports Scheduler.Classes.HSTimerClass
Imports HomeSeerAPI
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Namespace Classes

#Region "Speak Event Classes"


    ''' <summary>
    ''' Fields marked OptionalField may be missing from older binary data; field initializers do not
    ''' run during binary deserialization, so such fields come back as Nothing, False or 0, which is
    ''' why the members below guard against Nothing.
    ''' </summary>
    <Serializable>
    Public Class EvACT_SPEAK
        Implements EvAct_BASE

#Region "Declarations"

        ''' <summary>
        ''' Backing store for evRef.
        ''' </summary>
        Private mvarevref As Integer
        Private mvaraction_order As Integer

        <System.Runtime.Serialization.OptionalField(VersionAdded:=2)>
        Public mvarTriggerGroupID As Short
        ''' <summary>
        ''' Backing store for UIMessage; the property never hands out Nothing.
        ''' </summary>
        Private mvarMessage As String = ""
        ''' <summary>
        ''' Bit set of evActMISC flags, tested, set and cleared by MiscCheck, Misc_Set and
        ''' Misc_Clear and replaced whole by Misc.
        ''' </summary>
        Private mvar_aMisc As UInt32
        Private mvarActionAdvanced As Boolean

        ''' <summary>
        ''' JsonIgnore keeps this out of JSON, so after a JSON load it keeps its initial True; when
        ''' False, FormatUI adds a note about not speaking out the phone.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField(VersionAdded:=2)> <Newtonsoft.Json.JsonIgnore>
        Public speak_to_phone As Boolean = True

        ''' <summary>
        ''' IgnoreAndPopulate with a default of True leaves the value out of JSON when it is True
        ''' and fills True back in when it is absent.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField(VersionAdded:=2)> <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> <System.ComponentModel.DefaultValue(True)>
        Public StripHTML As Boolean = True

        <System.Runtime.Serialization.OptionalField(VersionAdded:=2)>
        Public SCList As List(Of clsSpeakerClientInfo)

        ''' <summary>
        ''' Chooses the source of speech: True means the contents of SpeakFileName, False means
        ''' speak_string; ActionConfigured and FormatUI both branch on it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField(VersionAdded:=2)> <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> <System.ComponentModel.DefaultValue(True)>
        Public SpeakFile As Boolean = False

        ''' <summary>
        ''' Full path of the file to speak; ProcessPostUI expands a leading slash or backslash
        ''' against the application folder.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField(VersionAdded:=2)> <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> <System.ComponentModel.DefaultValue("")>
        Public SpeakFileName As String = ""

        Private mvarUnlisted As Boolean

        ''' <summary>
        ''' Message spoken when SpeakFile is False; FormatUI HTML-encodes it before showing it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField(VersionAdded:=2)> <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> <System.ComponentModel.DefaultValue("")>
        Public speak_string As String = ""

        ''' <summary>
        ''' When True, FormatUI adds "Wait for Speaking To Finish" to the summary.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField(VersionAdded:=2)> <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> <System.ComponentModel.DefaultValue(False)>
        Public audio_wait As Boolean

#End Region

#Region "Property Methods"


#Region "Message"

        <Newtonsoft.Json.JsonIgnore()>
        Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
            Get
                ' Repairs a Nothing left by deserialization so callers always get a string.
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

#End Region

#Region "Action Name"
        Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
            Get
                ' Fixed display name, the same for every instance.
                Return "Speak Something"
            End Get
        End Property

#End Region

#Region "Action Misc"

        ' Misc check function.
        Function MiscCheck(ByVal CheckMisc As Classes.evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            ' ANDs the stored bits with the requested flag value; any non-zero result counts as
            ' True, so a value combining several flags matches when any one of them is set.
            If mvar_aMisc And CheckMisc Then
                MiscCheck = True
            Else
                MiscCheck = False
            End If
        End Function

        ' Misc set function.
        Sub Misc_Set(ByVal Misc As Classes.evActMISC) Implements EvAct_BASE.Misc_Set
            ' OR adds the given bits and leaves every other bit as it was.
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub
        ' Misc clear function.
        Sub Misc_Clear(ByVal Misc As Classes.evActMISC) Implements EvAct_BASE.Misc_Clear
            ' AND with the complement clears only the given bits.
            mvar_aMisc = mvar_aMisc And (Not Misc)
        End Sub

        ''' <summary>
        ''' Replaces all flag bits at once, including ACTION_CONFIGURED, which the next read of
        ''' ActionConfigured rewrites.
        ''' </summary>
        Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal Value As UInt32)
                mvar_aMisc = Value
            End Set
        End Property

#End Region

#Region "Event Ref"
        Public Property evRef As Integer Implements EvAct_BASE.evRef
            Get
                Return mvarevref
            End Get
            Set(ByVal Value As Integer)
                mvarevref = Value
            End Set
        End Property

#End Region

#Region "Action Order"

        <System.ComponentModel.DefaultValue(0)> <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(ByVal Value As Integer)
                mvaraction_order = Value
            End Set
        End Property

#End Region

        Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                ' Identifies this class as the speak action type.
                Return ACTION_TYPE.ACTION_SPEAK
            End Get
        End Property

        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                ' Always reports advanced mode; the setter discards any value.
                Return True
            End Get
            Set(ByVal Value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Clears the existing list in place rather than replacing it, so any other holder of the
        ''' same list sees it emptied; exceptions are swallowed.
        ''' </summary>
        Public Sub SCListReset()
            Try
                If SCList Is Nothing Then
                    SCList = New List(Of clsSpeakerClientInfo)
                Else
                    SCList.Clear()
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Matches by joining host and instance with ":" and comparing the strings exactly, so the
        ''' comparison is case-sensitive and an instance of "*" matches only "*"; when SCList is
        ''' Nothing the loop throws, the exception is caught and the result is False.
        ''' </summary>
        Public Function IsSpeakerSelected(ByVal host As String, instance As String) As Boolean
            Try
                For Each si As clsSpeakerClientInfo In SCList
                    If si.Host & ":" & si.Instance = host & ":" & instance Then
                        Return True
                    End If
                Next
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' In file mode the action counts as configured only when a file name is set and that file
        ''' exists at the time of the read; in text mode any non-empty text counts, including
        ''' whitespace only. Nothing values are normalised to "" as a side effect.
        ''' </summary>
        Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim result As Boolean = False
                If SpeakFileName Is Nothing Then SpeakFileName = ""
                If speak_string Is Nothing Then speak_string = ""
                If SpeakFile Then
                    'Simple - does the file exist
                    If Not String.IsNullOrEmpty(SpeakFileName) Then
                        If IO.File.Exists(SpeakFileName) Then
                            result = True
                        End If
                    Else
                        result = False
                    End If
                Else
                    If String.IsNullOrEmpty(speak_string) Then
                        result = False
                    Else
                        result = True
                    End If
                End If              'config = speak dif from file speak

                ' Keeps the flag bits in step with the check, so MiscCheck(ACTION_CONFIGURED)
                ' answers the same as the last read of this property.
                If result Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return result
            End Get
        End Property
#Region "Build/Process POST/Format UI"
        ''' <summary>
        ''' Returns an empty string; this action adds no markup here.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI

            'create a stringbuilder to hold the results
            Dim stb As New Text.StringBuilder

            Return stb.ToString

        End Function
        ''' <summary>
        ''' Parses URL-encoded form data and applies the values of controls that belong to ActionID
        ''' to the fields; returns a message for the user, where "" means nothing to report.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            Dim errString As String = ""
            ' Set when a posted speaker entry lacked ":", so the user can be told it was
            ' rewritten.
            Dim bAddedMissingInstance As Boolean = False

            ' Empty data returns "" and leaves every field untouched.
            If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""

            Dim parts As Collections.Specialized.NameValueCollection
            Dim stb As New Text.StringBuilder


            Dim propertyName As String
            Dim propertyValue As String
            Dim ctrlInfo As eventsPageBuilder.EventWebControlInfo

            Dim si As clsSpeakerClientInfo

            Dim Wrk_SCList = New List(Of clsSpeakerClientInfo)

            Dim iBuff As Integer

            Try

                'First, Get Speaker Client List....
                Global_Utils.GetSpeakerClientList()

                'Now, process the chosen Speaker Client(s)...

                parts = Web.HttpUtility.ParseQueryString(Data)
                If parts IsNot Nothing AndAlso parts.Count > 0 Then

                    For iBuff = 0 To parts.Count - 1
                        propertyName = parts.GetKey(iBuff)
                        ' The value is trimmed here, so SpeakText and every other control below
                        ' receive trimmed text.
                        propertyValue = parts(propertyName).Trim

                        If Global_Utils.StringIsNullOrEmpty(propertyName) Then
                            Continue For
                        ElseIf propertyName.Trim = "id" Then
                            Continue For
                        End If

                        ctrlInfo = eventsPageBuilder.Util_Get_Control_Info(propertyName.Trim)
                        ' The events page may post controls for several actions; only keys that
                        ' decode and carry this ActionID are applied.
                        If Not ctrlInfo.Decoded OrElse Not ctrlInfo.TriggerORActionID = ActionID Then
                            Continue For
                        End If

                        Select Case ctrlInfo.Name_or_ID

                            ' The multi-select sends its choices joined by "|"; each piece is
                            ' decoded on its own, and pieces that decode to Nothing are dropped.
                            Case "SpeakerClients" 'Multi-Select Control sends multi = |
                                If Not propertyValue Is Nothing Then
                                    If Not String.IsNullOrEmpty(propertyValue.Trim) Then
                                        Dim spArray As String() = Strings.Split(propertyValue, "|")
                                        If spArray IsNot Nothing AndAlso spArray.Length > 0 Then
                                            For Each spss As String In spArray
                                                si = Global_Utils.SCStringDecode(spss) 'decode the String
                                                If si IsNot Nothing Then
                                                    If Not spss.Contains(":") Then bAddedMissingInstance = True
                                                    Wrk_SCList.Add(si)
                                                End If
                                            Next
                                        End If
                                    End If

                                End If

                                ' The list is replaced only when this key is posted; a post
                                ' without it leaves the destinations as they were, while an empty
                                ' value clears them. Clearing in place keeps the same list
                                ' instance.
                                If SCList Is Nothing Then
                                    SCList = New List(Of clsSpeakerClientInfo)
                                Else
                                    SCList.Clear()
                                End If

                                For Each si In Wrk_SCList
                                    If si IsNot Nothing Then
                                        SCList.Add(si)
                                    End If
                                Next

                            ' Checkbox values "checked" and "unchecked" are compared without
                            ' regard to case; any other value leaves the field unchanged, and
                            ' WaitFinish and SpeakFile follow the same rule.
                            Case "RouteToPhone"
                                If propertyValue.Trim.ToLower = "checked" Then
                                    speak_to_phone = True
                                ElseIf propertyValue.Trim.ToLower = "unchecked" Then
                                    speak_to_phone = False
                                End If
                            Case "SpeakText"
                                speak_string = propertyValue

                            Case "WaitFinish"
                                If propertyValue.Trim.ToLower = "checked" Then
                                    audio_wait = True
                                ElseIf propertyValue.Trim.ToLower = "unchecked" Then
                                    audio_wait = False
                                End If
                            Case "SpeakFile"
                                If propertyValue.Trim.ToLower = "checked" Then
                                    SpeakFile = True
                                ElseIf propertyValue.Trim.ToLower = "unchecked" Then
                                    SpeakFile = False
                                End If
                            Case "SpeakFileName"
                                SpeakFileName = propertyValue.Trim

                                ' A leading separator means a path relative to the application
                                ' folder: the first character is dropped and the rest is appended
                                ' to the full name of the folder from FixPath("/"), with no
                                ' separator added between them.
                                If propertyValue.StartsWith("\") Or propertyValue.StartsWith("/") Then
                                    Dim di As IO.DirectoryInfo = Nothing

                                    di = New IO.DirectoryInfo(Global_Utils.FixPath("/"))
                                    SpeakFileName = di.FullName & SpeakFileName.Substring(1)

                                End If

                                'Check for file
                                Try
                                    ' A missing file only produces a message; the name is kept,
                                    ' and the text is HTML-encoded because it is shown in the
                                    ' page.
                                    If Not IO.File.Exists(SpeakFileName) Then
                                        stb.Append("The file " & Web.HttpUtility.HtmlEncode(SpeakFileName) & " does not exist.")
                                    End If
                                Catch ex As Exception
                                End Try

                        End Select
                    Next iBuff
                End If

            Catch ex As Exception
                ' On an exception the error is logged and its text returned; fields already
                ' assigned from earlier keys keep their new values.
                Global_Utils.WriteMon("Error", "Exception in Speak Action/Process Post UI: " & _
                                               ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Speak Action/Process Post UI: " & ex.Message)
            End Try

            errString = stb.ToString
            If errString Is Nothing Then errString = ""
            ' The Host:Instance notice is shown only when there is no other message to report.
            If String.IsNullOrEmpty(errString) And bAddedMissingInstance Then
                errString = "One or more of your Speaker client entries was modified to be in Host:Instance format."
            End If

            Return errString
        End Function
#End Region
        ''' <summary>
        ''' Delegates to FormatUI so both callers receive the same HTML.
        ''' </summary>
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function

        ''' <summary>
        ''' Builds an HTML summary: what is spoken, the destinations and any non-default options,
        ''' with error styling where something is missing; values from the user are HTML-encoded.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            'create a stringbuilder to hold the results
            Dim stb As New Text.StringBuilder
            Dim AddedFirst As Boolean = False
            Try

                stb.Append("Speak ")
                If speak_string Is Nothing Then speak_string = ""
                ' File mode has three outcomes: no name set, file not found, or the encoded file
                ' name in selection style.
                If SpeakFile Then

                    If String.IsNullOrEmpty(SpeakFileName) Then
                        stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & _
                                   "(No File Set To Be Spoken)" & "</font>")
                    ElseIf Not IO.File.Exists(SpeakFileName) Then
                        stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & _
                                               "(File To Speak Not Found:" & Web.HttpUtility.HtmlEncode(SpeakFileName) & ")" & "</font>")
                    Else
                        stb.Append("the contents of file: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & _
                                   Web.HttpUtility.HtmlEncode(SpeakFileName) & "</font>")
                    End If
                Else
                    If String.IsNullOrEmpty(speak_string) Then
                        stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & _
                                    "(Nothing Set To Speak)" & "</font>")
                    Else
                        stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & _
                               Web.HttpUtility.HtmlEncode(Me.speak_string) & "</font>")
                    End If
                End If              'config = speak dif from file speak

                ' The first client goes on the "To:" line and each later one goes on its own line
                ' indented twelve spaces; Nothing entries are skipped.
                If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                    stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(6) & "To:&nbsp;")
                    For Each sci As clsSpeakerClientInfo In SCList
                        If sci IsNot Nothing Then
                            If Not AddedFirst Then
                                stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                stb.Append(Web.HttpUtility.HtmlEncode(Global_Utils.SCString(sci)))
                                stb.Append("</font>")
                                AddedFirst = True
                            Else
                                stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(12))
                                stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                stb.Append(Web.HttpUtility.HtmlEncode(Global_Utils.SCString(sci)))
                                stb.Append("</font>")
                            End If
                        End If
                    Next
                End If

                ' The "And" line appears only when at least one option differs from its default,
                ' waiting turned on or phone speech turned off.
                If audio_wait Or Not speak_to_phone Then
                    stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(6) & "And ")
                End If

                If audio_wait Then
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Option"))
                    stb.Append("Wait for Speaking To Finish")
                    stb.Append("</font>")
                End If

                If Not speak_to_phone Then
                    ' When both options apply they are joined by " and also " on the same line.
                    If audio_wait Then
                        stb.Append(" and also ")
                    End If
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Option"))
                    stb.Append("Do Not Speak out the Phone if this Event is Triggered by Phone")
                    stb.Append("</font>")

                End If
            Catch ex As Exception
                Global_Utils.WriteMon("Error", "Exception in Speak Action/Format UI: " & _
                                               ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Speak Action/Format UI: " & ex.Message)
            End Try

            'return the formatted string
            Return stb.ToString
        End Function
        ''' <summary>
        ''' Reads the speak file and splits it into pieces to speak; returns Nothing when there is
        ''' no name, the file is missing or the file is empty.
        ''' </summary>
        Public Function GetSpeakFileContents() As String()
            Dim sList As New List(Of String)

            If SpeakFileName Is Nothing Then Return Nothing
            If Not (System.IO.File.Exists(SpeakFileName)) Then Return Nothing
            Dim s2Speak = My.Computer.FileSystem.ReadAllText(SpeakFileName)

            Dim filext As String = IO.Path.GetExtension(SpeakFileName).ToLower
            If s2Speak Is Nothing Then
                Return Nothing
            ElseIf s2Speak.Length < 1 Then
                Return Nothing
            Else
                Dim s2speakArray As String()
                Dim wrk_Bool As Boolean = False

                ' The separator is chosen by the first one found in the order CRLF, CR, LF, so
                ' with mixed endings the other breaks stay inside the pieces. With no line break
                ' at all the text is split on periods and a period is added back, e.g. "One. Two."
                ' splits into "One", " Two" and "" and yields "One." and " Two.".
                If s2Speak.Contains(vbCrLf) Then
                    s2speakArray = Strings.Split(s2Speak, vbCrLf)
                ElseIf s2Speak.Contains(vbCr) Then
                    s2speakArray = Strings.Split(s2Speak, vbCr)
                ElseIf s2Speak.Contains(vbLf) Then
                    s2speakArray = Strings.Split(s2Speak, vbLf)
                Else
                    s2speakArray = Strings.Split(s2Speak, ".")
                    wrk_Bool = True
                End If

                If s2speakArray Is Nothing Then
                    Return Nothing
                ElseIf s2speakArray.Length < 1 Then
                    Return Nothing
                Else
                    For Each st As String In s2speakArray
                        ' Blank or whitespace-only pieces are dropped; kept pieces are not
                        ' trimmed.
                        If st Is Nothing Then
                        ElseIf String.IsNullOrEmpty(st.Trim) Then
                        Else
                            If wrk_Bool Then
                                sList.Add(st & ".")
                            Else
                                sList.Add(st)
                            End If
                        End If
                    Next
                    Return sList.ToArray
                End If
            End If

        End Function

        ''' <summary>
        ''' If SCList is Nothing, a new list is created before adding.
        ''' </summary>
        Public Sub AddDestination(ByVal sClient As clsSpeakerClientInfo)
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
        ''' Accepts a comma-separated list of Host, Host:Instance or Host:Instance:hst entries;
        ''' blank entries are ignored.
        ''' </summary>
        Public Sub AddDestination(ByVal sDest As String)
            If String.IsNullOrEmpty(sDest) Then Return
            If String.IsNullOrEmpty(sDest.Trim) Then Return
            Dim wrk_loc_speaker_arr As List(Of String)
            Dim sdi As clsSpeakerClientInfo
            wrk_loc_speaker_arr = New List(Of String)
            ' Blank pieces are filtered here, and the later loop checks again before parsing.
            If sDest.Contains(",") Then
                Dim spArray As String() = Strings.Split(sDest, ",")
                If spArray Is Nothing Then
                    Exit Sub
                Else
                    For Each spss As String In spArray
                        If spss Is Nothing Then
                        ElseIf String.IsNullOrEmpty(spss.Trim) Then
                        Else
                            wrk_loc_speaker_arr.Add(spss)
                        End If
                    Next
                End If
            Else
                wrk_loc_speaker_arr.Add(sDest)
            End If

            If wrk_loc_speaker_arr Is Nothing OrElse wrk_loc_speaker_arr.Count < 1 Then
            Else

                If SCList Is Nothing Then
                    SCList = New List(Of clsSpeakerClientInfo)
                End If

                For Each spss As String In wrk_loc_speaker_arr
                    If spss Is Nothing Then
                    ElseIf String.IsNullOrEmpty(spss.Trim) Then
                    Else
                        ' A third part equal to "hst", in any case, marks the client as HSTouch;
                        ' any parts after the third are ignored, and host and instance are
                        ' trimmed.
                        If spss.Contains(":") Then
                            Dim spArray As String() = Strings.Split(spss, ":")
                            If spArray.Length < 2 Then Return
                            sdi = New clsSpeakerClientInfo
                            sdi.Host = spArray(0).Trim
                            sdi.Instance = spArray(1).Trim
                            If spArray.Length > 2 Then
                                If spArray(2).Trim.ToLower = "hst" Then
                                    sdi.HSTouch = True
                                End If
                            End If
                            SCList.Add(sdi)
                        Else
                            ' A bare host stands for every instance on it, e.g. "Kitchen" becomes
                            ' Host "Kitchen" with Instance "*".
                            sdi = New clsSpeakerClientInfo
                            sdi.Host = spss.Trim
                            sdi.Instance = "*"
                            SCList.Add(sdi)
                        End If
                    End If
                Next
            End If
        End Sub

#End Region

    End Class


#End Region

End Namespace
