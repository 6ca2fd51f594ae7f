Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Event action that plays an audio file, optionally to a list of speaker clients. The editor posts
''' form data to ProcessPostUI and FormatUI renders the summary. ActionConfigured both checks the
''' file and copies the result into the Misc flag bits. The class is Serializable, so it can be
''' stored with its event by binary serialization as well as through JSON.
''' </summary>
<System.Serializable()>
Public Class EvACT_PLAYAUDIOFILE
    Implements EvAct_BASE
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short


    ''' <summary>
    ''' OptionalField lets older binary-serialized data without these fields still load. The
    ''' deserializer then leaves them at type defaults (False, Nothing), because initializers such
    ''' as "= True" do not run, which is why the code below tests file_to_play and SCList for
    ''' Nothing.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public play_to_phone As Boolean = True
    <OptionalField(VersionAdded:=2)> Public file_to_play As String = ""
    ''' <summary>
    ''' Playback destinations, filled by ProcessPostUI, AddDestination and SCListReset; it may be
    ''' Nothing until one of those runs.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public SCList As List(Of clsSpeakerClientInfo) ' A List of Speaker, Client Info
    ''' <summary>
    ''' When True, FormatUI adds the "wait for playing to finish" text.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public audio_wait As Boolean

    Private mvarMessage As String = ""
    ''' <summary>
    ''' Kept out of JSON; both getter and setter turn Nothing into "", so callers can concatenate
    ''' the result without a null check.
    ''' </summary>
    <JsonIgnore()> Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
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

    Private mvarGlobal As Boolean

    Public Property GlobalAction() As Boolean
        Get
            Return mvarGlobal
        End Get
        Set(value As Boolean)
            mvarGlobal = value
        End Set
    End Property


    ''' <summary>
    ''' Leaves SCList empty whether it started as Nothing or held entries; an existing list instance
    ''' is cleared in place rather than replaced.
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
    ''' Matches by building "host:instance" on both sides, so the comparison is exact and
    ''' case-sensitive, and a stored Instance of "*" matches only a caller passing "*". If SCList is
    ''' Nothing, the For Each throws inside the Try and the result is False.
    ''' </summary>
    Public Function IsSpeakerSelected(ByVal host As String, ByVal instance As String) As Boolean
        Try
            For Each sc As clsSpeakerClientInfo In SCList
                If (sc.Host & ":" & sc.Instance = host & ":" & instance) Then Return True

            Next
        Catch ex As Exception
        End Try
        Return (False)
    End Function

    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Play an Audio File"
        End Get
    End Property
    ''' <summary>
    ''' Bit set of evActMISC flags; ActionConfigured sets or clears ACTION_CONFIGURED in it.
    ''' </summary>
    Private mvar_aMisc As UInteger
    ''' <summary>
    ''' True when any bit of CheckMisc is also set here. For example, stored 0b0110 checked against
    ''' 0b0010 gives True, and against 0b1000 gives False.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If (mvar_aMisc And CheckMisc) <> 0 Then
            Return (True)
        Else
            Return (False)
        End If
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not clears only the given bits; for example, 0b0110 cleared with 0b0010 leaves
        ' 0b0100.
        mvar_aMisc = mvar_aMisc And Not (Misc)
    End Sub
    Public Property Misc() As UInteger Implements EvAct_BASE.Misc
        Get
            Return (mvar_aMisc)
        End Get
        Set(Value As UInteger)
            mvar_aMisc = Value
        End Set
    End Property
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(value As Integer)
            mvarevref = value
        End Set
    End Property
    ''' <summary>
    ''' DefaultValue together with IgnoreAndPopulate means an order of 0 is left out when writing
    ''' JSON and restored as 0 when the property is missing on read.
    ''' </summary>
    <DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(value As Integer)
            mvaraction_order = value
        End Set
    End Property
    ''' <summary>
    ''' Fixed type tag for this class, independent of any stored data.
    ''' </summary>
    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_WAVE_FILE
        End Get
    End Property
    Private mvarActionAdvanced As Boolean
    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return (True)
        End Get
        Set(Value As Boolean)

        End Set
    End Property
    ''' <summary>
    ''' Resolves file_to_play against several locations, and the first match wins. As a side effect
    ''' it sets or clears ACTION_CONFIGURED in Misc, so reading this property keeps the flag
    ''' current. Example with gExePath "C:\HS" and file_to_play "door.wav": it tries C:\HS\door.wav,
    ''' then door.wav as given, then C:\HS\Media\door.wav.
    ''' </summary>
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim bReturn As Boolean = False

            If file_to_play IsNot Nothing Then
                If String.IsNullOrEmpty(file_to_play.Trim) Then
                    bReturn = False
                ElseIf FixPath(file_to_play.ToLower.Trim).StartsWith(Global_Utils.FixPath(gExePath.ToLower.Trim)) Then
                    If System.IO.File.Exists(FixPath(file_to_play.Trim)) Then
                        bReturn = True
                    Else
                        bReturn = False
                    End If
                ElseIf System.IO.File.Exists(Global_Utils.FixPath(gExePath & "\" & file_to_play.Trim)) Then
                    bReturn = True
                ElseIf System.IO.File.Exists(Global_Utils.FixPath(file_to_play.Trim)) Then
                    bReturn = True
                ElseIf System.IO.File.Exists(FixPath(gExePath & "\Media\" & file_to_play.Trim)) Then
                    bReturn = True
                Else
                    bReturn = False
                End If
            Else
                bReturn = False
            End If

            If bReturn Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If

            Return bReturn
        End Get
    End Property

    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim returnDoc As New Text.StringBuilder

        Return returnDoc.ToString

    End Function

    ''' <summary>
    ''' Applies the posted form fields for this action and returns error or notice text for the
    ''' editor, or "" when everything went through. Keys are decoded by
    ''' eventsPageBuilder.Util_Get_Control_Info. Only keys whose decoded ID equals ActionID are
    ''' applied, so fields for other triggers or actions on the same page are ignored.
    ''' </summary>
    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If StringIsNullOrEmpty(Data) Then Return ""

        Dim collection As System.Collections.Specialized.NameValueCollection
        Dim sRes As New System.Text.StringBuilder
        Dim sThisKey As String
        Dim sThisVal As String
        Dim ctrl As eventsPageBuilder.EventWebControlInfo
        Dim tSpeakers() As String

        ' Set when a posted speaker entry had no colon, so the caller can be told its entry was
        ' stored in another form.
        Dim bFixDestModified As Boolean = False
        Dim bUpDoneOK As Boolean = False
        Dim bUpChangeDone As Boolean = False
        Dim sUploadLocalTempFile As String = ""
        Dim sUploadRealName As String = ""

        Dim tscList As New List(Of clsSpeakerClientInfo)
        Dim tSC As clsSpeakerClientInfo = Nothing

        Try

            ' Data is a URL-encoded query string; ParseQueryString also URL-decodes each value.
            collection = HttpUtility.ParseQueryString(Data)
            If collection IsNot Nothing AndAlso collection.Count > 0 Then

                For pairCount = 0 To collection.Count - 1

                    sThisKey = collection.GetKey(pairCount)
                    sThisVal = collection.Get(sThisKey).Trim

                    Select Case sThisKey.Trim
                        Case "id" 'Need to ignore this one
                        Case Else
                            ctrl = eventsPageBuilder.Util_Get_Control_Info(sThisKey.Trim)
                            If ctrl.Decoded AndAlso ctrl.TriggerORActionID = ActionID Then
                                Select Case ctrl.Name_or_ID
                                    ' The upload arrives as three separate keys told apart by
                                    ' ctrl.Additional (status, file, original_file). They may come
                                    ' in any order, so they are only collected here and acted on
                                    ' after the loop.
                                    Case "PlayFileUpload"
                                        bUpChangeDone = True
                                        Select Case ctrl.Additional.Trim.ToLower
                                            Case "status"
                                                If sThisVal.Trim.ToLower = "success" Then bUpDoneOK = True
                                            Case "file"
                                                sUploadLocalTempFile = sThisVal.Trim
                                            Case "original_file"
                                                sUploadRealName = sThisVal.Trim
                                        End Select
                                    Case "WaitFinish"
                                        ' Values other than "checked" and "unchecked" leave the
                                        ' flag unchanged; the same holds for PlayPhone below.
                                        If sThisVal.Trim.ToLower = "checked" Then
                                            audio_wait = True
                                        ElseIf sThisVal.Trim.ToLower = "unchecked" Then
                                            audio_wait = False
                                        End If
                                    Case "PlayPhone"
                                        If sThisVal.Trim.ToLower = "checked" Then
                                            play_to_phone = True
                                        ElseIf sThisVal.Trim.ToLower = "unchecked" Then
                                            play_to_phone = False
                                        End If

                                    Case "PlayFileName"
                                        If sThisVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(sThisVal.Trim) Then
                                            file_to_play = sThisVal
                                            ' The stored path is the posted value prefixed with
                                            ' the first two characters of gExePath, then passed
                                            ' through FixPath.
                                            file_to_play = FixPath(gExePath.Substring(0, 2) & file_to_play)

                                        End If

                                    ' Each SpeakerClients field replaces the whole destination
                                    ' list with the entries parsed from its pipe-separated value,
                                    ' and an empty value clears the list. Entries that
                                    ' SCStringDecode cannot turn into an object are dropped.
                                    Case "SpeakerClients"
                                        If sThisVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(sThisVal.Trim) Then

                                            tSpeakers = Split(sThisVal, "|")

                                            If Not tSpeakers Is Nothing AndAlso tSpeakers.Length > 0 Then
                                                For Each sDest In tSpeakers
                                                    tSC = SCStringDecode(sDest)
                                                    If tSC IsNot Nothing Then
                                                        ' A bare entry such as "pc2" is accepted but
                                                        ' flagged, which produces the Host:Instance notice
                                                        ' returned at the end.
                                                        If Not (sDest.Contains(":")) Then bFixDestModified = True
                                                        tscList.Add(tSC)
                                                    End If
                                                Next
                                            End If

                                        End If

                                        ' The existing list is cleared in place, so any other
                                        ' holder of the same list object sees the new contents.
                                        If SCList Is Nothing Then
                                            SCList = New List(Of clsSpeakerClientInfo)
                                        Else
                                            SCList.Clear()
                                        End If

                                        For Each tSC In tscList
                                            If tSC IsNot Nothing Then
                                                SCList.Add(tSC)
                                            End If
                                        Next

                                End Select


                            End If
                    End Select

                Next

            End If

            ' The copy runs only when the upload reported success and a temp file name was posted;
            ' otherwise file_to_play keeps whatever PlayFileName set.
            If bUpChangeDone And bUpDoneOK AndAlso Not String.IsNullOrEmpty(sUploadLocalTempFile) Then
                ' The file is in the App Temp directory. Copy to Media and update the file path of this event
                sUploadLocalTempFile = FixPath(sUploadLocalTempFile)
                If System.IO.File.Exists(sUploadLocalTempFile) Then
                    ' We have it
                    Try
                        Dim sMediaDir As String = Global_Utils.FixPath(gExePath & "\Media")
                        ' GetFileName keeps only the last segment of the browser-supplied name, so
                        ' folder parts in it cannot change the target directory. IsInsideFolder
                        ' then rejects any name that still resolves outside Media.
                        Dim sDestFile As String = Global_Utils.FixPath(gExePath & "\Media\" & System.IO.Path.GetFileName(sUploadRealName))
                        If IsInsideFolder(sDestFile, sMediaDir) Then
                            If System.IO.Directory.Exists(sMediaDir) = False Then
                                System.IO.Directory.CreateDirectory(sMediaDir)
                            End If
                            ' An existing media file with the same name is replaced, because
                            ' File.Copy without the overwrite flag would throw.
                            If System.IO.File.Exists(sDestFile) Then System.IO.File.Delete(sDestFile)
                            System.IO.File.Copy(sUploadLocalTempFile, sDestFile)
                            ' On success the action points at the copy in Media by its full path;
                            ' the temp file is left where it was.
                            file_to_play = sDestFile
                        Else
                            sRes.Append(HTML_Font("", "", "event_Txt_Error") & "The name of the uploaded file is not a valid file name for the HomeSeer Media directory.</font>")
                        End If
                    Catch ex As Exception
                        sRes.Append(HTML_Font("", "", "event_Txt_Error") & "The post processing of an uploaded file experienced an exception placing it into the HomeSeer Media directory: </font>" & ex.Message)
                    End Try

                Else
                    sRes.Append(HTML_Font("", "", "event_Txt_Error") & "The file upload succeeded, but the uploaded temporary file was not found.</font>")
                End If
            End If

        Catch ex As Exception
            ' Exceptions are both logged and returned, so the editor shows them as well.
            WriteMon("Error", "Exception in Play Audio File Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sRes.Append("Exception in Play Audio File Action/Process Post UI: " & ex.Message)
        End Try

        ' Error text takes priority: the Host:Instance notice is returned only when nothing else
        ' was reported.
        Dim sTemp As String = sRes.ToString
        If sTemp Is Nothing Then sTemp = ""
        If String.IsNullOrEmpty(sTemp) And bFixDestModified Then
            sTemp = "One or more of your Speaker client entries was modified to be in Host:Instance format."
        End If

        Return sTemp


    End Function

    ''' <summary>
    ''' Both interface entry points produce the same summary.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()

    End Function

    ''' <summary>
    ''' Builds the HTML summary shown in the event list. It also rewrites file_to_play: an existing
    ''' full path under the program directory is shortened to the part after gExePath, so displaying
    ''' the action can change its stored value. Example: with gExePath "C:\HS" (length 5) and file
    ''' "C:\HS\Media\bell.wav", Mid from position 7 gives "Media\bell.wav".
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sRes As New System.Text.StringBuilder

        Dim bFileExists As Boolean = False
        Dim bSpeakerClientAdded As Boolean = False

        Try

            ' A Nothing or blank file_to_play leaves bFileExists False, so the error text is
            ' shown.
            If file_to_play IsNot Nothing AndAlso Not String.IsNullOrEmpty(file_to_play.Trim) Then
                If file_to_play.Trim.ToLower.StartsWith(gExePath.ToLower) Then
                    If System.IO.File.Exists(file_to_play.Trim) Then
                        bFileExists = True
                        file_to_play = Mid(file_to_play.Trim, gExePath.Length + 2)
                    End If
                Else
                    ' Paths outside the program directory are tried as given, then relative to the
                    ' program directory, then relative to Media, the same order ActionConfigured
                    ' uses after its first branch.
                    If System.IO.File.Exists(FixPath(file_to_play.Trim)) Then
                        bFileExists = True
                    Else
                        If System.IO.File.Exists(FixPath(gExePath & "\" & file_to_play.Trim)) Then

                            bFileExists = True
                        End If

                        If Not bFileExists AndAlso System.IO.File.Exists(FixPath(gExePath & "\Media\" & file_to_play.Trim)) Then

                            bFileExists = True
                        End If
                    End If

                End If
            End If

            sRes.Append("Play Audio File: ")
            If bFileExists Then
                sRes.Append(HTML_Font("", "", "event_Txt_Selection") & file_to_play.Trim & "</font>")
            Else
                sRes.Append(HTML_Font("", "", "event_Txt_Error") & "(No File Selected or File Does Not Exist)</font>")
            End If

            If SCList IsNot Nothing AndAlso SCList.Count > 0 Then

                ' The first destination follows "To:" on the same line. Later ones go on their own
                ' lines, indented by 12 non-breaking spaces so they line up under it. Nothing
                ' entries in the list are skipped.
                sRes.Append("<br>" & vbCrLf & AddNBSP(6) & "To:" & "&nbsp;")

                For Each sc In SCList

                    If sc IsNot Nothing Then

                        If Not bSpeakerClientAdded Then
                            sRes.Append(HTML_Font("", "", "event_Txt_Selection"))
                            sRes.Append(SCString(sc))
                            sRes.Append("</font>")
                            bSpeakerClientAdded = True
                        Else

                            sRes.Append("<br>" & vbCrLf & AddNBSP(12))
                            sRes.Append(HTML_Font("", "", "event_Txt_Selection"))
                            sRes.Append(SCString(sc))
                            sRes.Append("</font>")
                        End If
                    End If

                Next


            End If

            ' A line break is added when audio_wait is True or play_to_phone is False.
            If audio_wait Or Not play_to_phone Then
                sRes.Append("<br>" & vbCrLf)
            End If

            If audio_wait Then
                sRes.Append(AddNBSP(8) & "...and wait for playing to finish.")
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in Play Audio File Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sRes.Append("Exception in Play Audio File Action/Format UI: " & ex.Message)
        End Try

        Return sRes.ToString

    End Function

    ''' <summary>
    ''' Returns True only when sPath resolves strictly below sFolder. Both paths are made absolute
    ''' with GetFullPath, which also collapses "..", and the folder gets exactly one trailing
    ''' separator. Example with folder C:\HS\Media: C:\HS\Media\a.wav passes; C:\HS\Media itself
    ''' fails the length test; C:\HS\MediaOld\a.wav fails because the prefix includes the separator;
    ''' C:\HS\Media\..\x.wav resolves to C:\HS\x.wav and fails. Case is ignored.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal sPath As String, ByVal sFolder As String) As Boolean
        Dim sFull As String = System.IO.Path.GetFullPath(sPath)
        Dim sBase As String = System.IO.Path.GetFullPath(sFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Return sFull.Length > sBase.Length AndAlso sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Appends one destination object as given, creating the list if needed. No duplicate or
    ''' Nothing check is made, and any exception is swallowed.
    ''' </summary>
    Public Sub AddDestination(ByVal sClient As clsSpeakerClientInfo)

        Try
            If SCList Is Nothing Then
                SCList = New List(Of clsSpeakerClientInfo)

            End If


            Try
                SCList.Add(sClient)

            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Parses a comma-separated destination string and appends the entries to SCList without
    ''' clearing it. Each entry is host:instance, optionally followed by a third part "hst" (any
    ''' case) that sets HSTouch, or a bare host, which gets Instance "*". Example: "pc1:2:HST, pc2"
    ''' adds Host pc1, Instance 2, HSTouch True, and Host pc2, Instance *.
    ''' </summary>
    Public Sub AddDestination(ByVal sDest As String)
        If String.IsNullOrEmpty(sDest) OrElse String.IsNullOrEmpty(sDest.Trim) Then Return

        Dim tscList As List(Of String)

        Dim tSC As clsSpeakerClientInfo

        tscList = New List(Of String)

        ' Blank pieces between commas, as in "a,,b", are dropped here; the surviving pieces are
        ' trimmed later, when their parts are stored.
        If sDest.Contains(",") Then
            Dim tspl() As String = Split(sDest, ",")

            If tspl Is Nothing Then Return
            For Each t In tspl
                If t IsNot Nothing AndAlso Not String.IsNullOrEmpty(t.Trim) Then
                    tscList.Add(t)
                End If

            Next
        Else
            tscList.Add(sDest)
        End If

        If tscList Is Nothing OrElse tscList.Count < 1 Then Return

        If SCList Is Nothing Then
            SCList = New List(Of clsSpeakerClientInfo)


        End If

        For Each s In tscList
            If s IsNot Nothing AndAlso Not String.IsNullOrEmpty(s.Trim) Then

                If s.Contains(":") Then
                    Dim tSCI() As String = Split(s, ":")
                    If tSCI.Length < 2 Then
                        Return
                    End If

                    tSC = New clsSpeakerClientInfo

                    tSC.Host = tSCI(0).Trim
                    tSC.Instance = tSCI(1).Trim

                    ' Parts after the third are ignored.
                    If tSCI.Length > 2 Then
                        If tSCI(2).Trim.ToLower = "hst" Then tSC.HSTouch = True
                    End If

                    SCList.Add(tSC)
                Else
                    tSC = New clsSpeakerClientInfo

                    tSC.Host = s.Trim
                    tSC.Instance = "*"

                    SCList.Add(tSC)

                End If
            End If

        Next

        Return
    End Sub

End Class


''' <summary>
''' Event action that runs a program with optional parameters, using the same interface as the audio
''' action. BuildUI renders the editor and ProcessPostUI stores the posted values. FormatUI writes
''' the summary, and ActionConfigured checks the path and updates the Misc flag.
''' </summary>
<System.Serializable()>
Public Class EvACT_LAUNCH
    Implements EvAct_BASE
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short

    ''' <summary>
    ''' Target path and the parameter text passed with it. Each method below turns Nothing in these
    ''' into "" before use.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public launch_application As String = ""
    <OptionalField(VersionAdded:=2)> Public launch_application_params As String = ""

    Private mvarMessage As String = ""
    <JsonIgnore()> Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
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
    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Run Another Program or Process"
        End Get
    End Property
    Private mvar_aMisc As UInteger
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If (mvar_aMisc And CheckMisc) <> 0 Then
            Return (True)
        Else
            Return (False)
        End If
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        mvar_aMisc = mvar_aMisc And Not (Misc)
    End Sub
    Public Property Misc() As UInteger Implements EvAct_BASE.Misc
        Get
            Return (mvar_aMisc)
        End Get
        Set(Value As UInteger)
            mvar_aMisc = Value
        End Set
    End Property
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(value As Integer)
            mvarevref = value
        End Set
    End Property
    <DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(value As Integer)
            mvaraction_order = value
        End Set
    End Property
    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_LAUNCH_APP
        End Get
    End Property
    Private mvarActionAdvanced As Boolean
    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return (True)
        End Get
        Set(Value As Boolean)

        End Set
    End Property
    ''' <summary>
    ''' Checks only that the trimmed path exists as given, with no lookup relative to the program
    ''' directory. It then sets or clears ACTION_CONFIGURED, and also writes "" back into fields
    ''' that were Nothing.
    ''' </summary>
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim bReturn As Boolean = False

            If launch_application Is Nothing Then launch_application = ""
            If launch_application_params Is Nothing Then launch_application_params = ""
            If String.IsNullOrEmpty(launch_application.Trim) Then
                bReturn = False
            Else
                If System.IO.File.Exists(launch_application.Trim) Then

                    bReturn = True
                Else
                    bReturn = False
                End If
            End If

            If bReturn Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If

            Return bReturn
        End Get
    End Property

    ''' <summary>
    ''' Builds the editor: a local file selector named "LaunchProg" plus sUnique, the current
    ''' selection if there is one, and then either the parameter text box or an advanced-mode
    ''' button. Control names carry sUnique so the posted keys can be decoded back to this action in
    ''' ProcessPostUI.
    ''' </summary>
    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim returnDoc As New Text.StringBuilder
        Try
            If launch_application Is Nothing Then launch_application = ""
            If launch_application_params Is Nothing Then launch_application_params = ""

            ' Existing parameters request advanced mode so their text box is shown.
            If Not String.IsNullOrEmpty(launch_application_params.Trim) Then
                ActionAdvancedMode = True
            End If

            Dim LaunchFileSelector As New clsJQuery.jqLocalFileSelector("LaunchProg" & sUnique, "Events", True)

            LaunchFileSelector.path = "\"
            LaunchFileSelector.dialogCaption = "Browse"

            returnDoc.Append(LaunchFileSelector.Build)

            If Not String.IsNullOrEmpty(launch_application.Trim) Then
                returnDoc.Append(AddNBSP(4) & "Currently: " & HTML_Font("", "", "event_Txt_Selection") & launch_application & "</font>")
            End If

            If ActionAdvancedMode Then
                returnDoc.Append("<br>" & vbCrLf)

                Dim tText As New clsJQuery.jqTextBox("LaunchProgParms" & sUnique, "text", launch_application_params, "Events", 60, True)
                returnDoc.Append("Enter any command parameters to be appended to the program or file being launched:" & "<br>" & vbCrLf)
                returnDoc.Append(tText.Build)

            Else
                returnDoc.Append("<br>" & vbCrLf)
                ' The advanced button is tied to this event through evRef.
                returnDoc.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))

            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in Launch Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            returnDoc.Append("Exception in Launch Action/Build UI: " & ex.Message)
        End Try

        Return returnDoc.ToString

    End Function

    ''' <summary>
    ''' Uses the same key decoding and ActionID filter as the audio action, but only LaunchProg and
    ''' LaunchProgParms are read, and the only text returned is exception text.
    ''' </summary>
    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If StringIsNullOrEmpty(Data) Then Return ""

        Dim collection As System.Collections.Specialized.NameValueCollection
        Dim sRes As New System.Text.StringBuilder

        Dim sThisKey As String
        Dim sThisVal As String
        Dim ctrl As eventsPageBuilder.EventWebControlInfo

        Try

            collection = HttpUtility.ParseQueryString(Data)
            If collection IsNot Nothing AndAlso collection.Count > 0 Then

                For pairCount = 0 To collection.Count - 1

                    sThisKey = collection.GetKey(pairCount)
                    sThisVal = collection.Get(sThisKey).Trim

                    ' Skips a null key, which ParseQueryString produces for a value posted without
                    ' "=".
                    If Not StringIsNullOrEmpty(sThisKey) Then
                        Select Case sThisKey.Trim
                            Case "id" 'Need to ignore this one
                            Case Else
                                ctrl = eventsPageBuilder.Util_Get_Control_Info(sThisKey.Trim)
                                If ctrl.Decoded AndAlso ctrl.TriggerORActionID = ActionID Then
                                    Select Case ctrl.Name_or_ID
                                        Case "LaunchProg"
                                            ' The stored path always starts with "/":
                                            ' "apps\tool.exe" becomes "/apps\tool.exe", while
                                            ' "/bin/tool" is kept as it is.
                                            If sThisVal.Trim.StartsWith("/") = True Then
                                                launch_application = sThisVal.Trim
                                            Else
                                                launch_application = "/" & sThisVal.Trim
                                            End If

                                        ' Parameters are stored as posted, already trimmed when
                                        ' read above; an empty value clears them.
                                        Case "LaunchProgParms"
                                            If sThisVal Is Nothing Then sThisVal = ""
                                            launch_application_params = sThisVal
                                    End Select

                                End If
                        End Select

                    End If

                Next

            End If


        Catch ex As Exception
            WriteMon("Error", "Exception in Launch Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sRes.Append("Exception in Launch Action/Process Post UI: " & ex.Message)
        End Try

        Return sRes.ToString

    End Function

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()

    End Function

    ''' <summary>
    ''' Builds the summary text. Parameters are shown only when the file exists, and a missing file
    ''' is shown in error style together with its path.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sRes As New System.Text.StringBuilder
        Try

            If launch_application Is Nothing Then launch_application = ""
            If launch_application_params Is Nothing Then launch_application_params = ""

            sRes.Append("Launch ")

            If String.IsNullOrEmpty(launch_application.Trim) Then
                sRes.Append(HTML_Font("", "", "event_Txt_Error") & "(No File Selection for Launch has been made.)</font>")
            Else
                If System.IO.File.Exists(launch_application.Trim) Then
                    sRes.Append(HTML_Font("", "", "event_Txt_Selection") & launch_application.Trim & "</font>")
                    If Not String.IsNullOrEmpty(launch_application_params) Then
                        sRes.Append(" With Parameters: " & HTML_Font("", "", "event_Txt_Selection"))
                        sRes.Append(launch_application_params & "</font>")
                    End If
                Else
                    sRes.Append(HTML_Font("", "", "event_Txt_Error") & "(File Does Not Exist: " & launch_application.Trim & ")</font>")
                End If
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in Launch Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sRes.Append("Exception in Launch Action/Format UI: " & ex.Message)
        End Try

        Return sRes.ToString

    End Function

End Class


End Namespace
