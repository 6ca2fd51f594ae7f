' Stores the settings of a scheduler action that sends an email, and supplies the web editor, the
' posted-form handler and the summary text that the event pages use for it. BuildUI renders the
' To, CC, BCC, From, subject, message and attachment controls, each with an ID made of a field
' name plus sUnique. ProcessPostUI parses the posted form back into the public email_* fields. It
' also sets private flags that BuildUI reads on the next render to choose a textbox or a drop list
' for each address. FormatUI and FormatUIBS summarize the stored values as HTML, and FormatUI
' falls back to the global defaults gSMTPTo, gSMTPDefSubj and gSMTPDefMess when a field is blank.
' Fields can arrive as Nothing after deserialization, so the UI methods and ActionConfigured
' replace a null field with an empty string before trimming it.
Imports Scheduler.clsJQuery
Imports HomeSeerAPI
Imports System.Web
Imports System.Runtime.Serialization

Namespace Classes

''' <summary>
''' Binary serialization stores every field of this object, public or private. Deserialization does
''' not run constructors or field initializers, so any field missing from the stream is left as
''' Nothing rather than "".
''' </summary>
<Serializable()> _
Public Class EvACT_SEND_EMAIL
    Implements Scheduler.Classes.EvAct_BASE

    ''' <summary>
    ''' Backing store for evRef, the reference number this action is identified by in the event
    ''' pages.
    ''' </summary>
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    Private mvarActionAdvanced As Boolean
    ''' <summary>
    ''' Bits are set and cleared through Misc_Set and Misc_Clear using evActMISC values.
    ''' ActionConfigured keeps the ACTION_CONFIGURED bit in step with its own result.
    ''' </summary>
    Private mvar_aMisc As UInteger '32 bit flags
    ''' <summary>
    ''' When True, BuildUI renders the To address as a free-text box instead of a drop list. BuildUI
    ''' forces it to True when there is no people list or when email_to is not one of the list's
    ''' values. ProcessPostUI clears it at the start of each post and sets it again if the "(Enter
    ''' An Address)" item, value "-1", was chosen.
    ''' </summary>
    Private email_to_textbox As Boolean = False 'default
    ''' <summary>
    ''' Set by a checked "Show List" box (posted as Reset). On the next BuildUI it is consumed and
    ''' cleared, and it switches the To field back to the drop list only when the people list has
    ''' entries.
    ''' </summary>
    Private email_to_textbox_reset As Boolean = False
    Private email_to_textbox_CC As Boolean = False 'default
    Private email_to_textbox_CC_reset As Boolean = False
    Private email_to_textbox_BCC As Boolean = False 'default
    Private email_to_textbox_BCC_reset As Boolean = False
    ''' <summary>
    ''' OptionalField lets an older serialized stream that lacks this field load without error; the
    ''' field is then Nothing, which is why the UI methods null-check it before use.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> _
    Public email_subject As String = ""
    <OptionalField(VersionAdded:=2)> _
    Public email_body As String = ""
    <OptionalField(VersionAdded:=2)> _
    Public email_attachment As String = ""
    <OptionalField(VersionAdded:=2)> _
    Public email_to As String = ""
    <OptionalField(VersionAdded:=2)> _
    Public email_from As String = ""
    <OptionalField(VersionAdded:=2)> _
    Public email_cc As String = ""
    <OptionalField(VersionAdded:=2)> _
    Public email_bcc As String = ""
    Private mvarMessage As String = ""
    ''' <summary>
    ''' Excluded from JSON output, so the message is transient and not stored with the action.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnoreAttribute()>
    Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
            ' A deserialized object can hold Nothing here, so the getter normalizes it and callers
            ' always receive a string.
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Fixed display name returned for every instance of this action type.
    ''' </summary>
    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Send an Email"
        End Get
    End Property
    ''' <summary>
    ''' ANDs the stored flags with the requested bits and returns True on any overlap. For example,
    ''' flags 0101b checked against 0100b gives 0100b, which is nonzero, so the result is True.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' The And result is a number that is converted to Boolean: zero becomes False, anything
        ' else becomes True.
        If (mvar_aMisc And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' ORs the bits in, so setting a bit that is already set changes nothing.
    ''' </summary>
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    ''' <summary>
    ''' ANDs with the complement, so only the given bits are cleared and the others are kept.
    ''' </summary>
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        mvar_aMisc = mvar_aMisc And Not (Misc)
    End Sub
    ''' <summary>
    ''' Direct access to the whole flag word, for storing and restoring all bits at once.
    ''' </summary>
    Public Overloads Property Misc() As UInteger Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get 'Misc
        Set(ByVal value As UInteger)
            mvar_aMisc = value
        End Set 'Misc
    End Property 'Misc
#Region "   Properties"
    ''' <summary>
    ''' Reference number used to tie this action to its event. Nothing in this class reads it apart
    ''' from the advanced button in BuildUI.
    ''' </summary>
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            evRef = mvarevref
        End Get
        Set(ByVal value As Integer)
            mvarevref = value
        End Set
    End Property
    ''' <summary>
    ''' DefaultValue(0) together with IgnoreAndPopulate means an order of 0 is left out of JSON
    ''' output, and a missing value is set to 0 when the JSON is read back.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> _
Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Action_Order = mvaraction_order
        End Get
        Set(ByVal value As Integer)
            mvaraction_order = value
        End Set
    End Property
    ''' <summary>
    ''' Fixed per class, so callers can tell the action kind without a type check.
    ''' </summary>
    Public ReadOnly Property Action_Type() As Scheduler.Classes.ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Action_Type = Scheduler.Classes.ACTION_TYPE.ACTION_SEND_EMAIL
        End Get
    End Property
    ''' <summary>
    ''' The getter returns True regardless of what was set, and the setter discards its value.
    ''' </summary>
    Public Overloads Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' Reports whether the action has enough data to run. It checks two things: a non-blank subject
    ''' of its own or from gSMTPDefSubj, and an attachment that, if set, exists on disk. Reading it
    ''' also updates the ACTION_CONFIGURED bit and normalizes null fields to "".
    ''' </summary>
    Public Overloads ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ' Starts as configured, and each failed check below turns the result to False.
            ActionConfigured = True

            'we don't check for valid email addresses here as they can be replcements that are not known 'till run time, so cannot test them now
            If email_to Is Nothing Then email_to = ""
            ' Normalized here because the Trim calls below would fail on Nothing.
            If email_subject Is Nothing Then email_subject = ""
            If gSMTPDefSubj Is Nothing Then gSMTPDefSubj = ""

            ' Fails only when both the action's subject and the global default subject are blank.
            ' For example, a subject of "   " with gSMTPDefSubj set to "Alert" still passes.
            If String.IsNullOrEmpty(email_subject.Trim) AndAlso String.IsNullOrEmpty(gSMTPDefSubj.Trim) Then
                ActionConfigured = False
            End If

            If email_body Is Nothing Then email_body = ""
            If gSMTPDefMess Is Nothing Then gSMTPDefMess = ""

            ' The body and default message are normalized above but not tested, so an empty
            ' message does not make the action unconfigured.
            If email_attachment Is Nothing Then email_attachment = ""
            ' An empty attachment is allowed. A set attachment must exist on disk, trimmed, at
            ' the stored path or resolved against gExePath as FormatUI does.
            If Not String.IsNullOrEmpty(email_attachment.Trim) Then
                'check if attachment exists
                If Not IO.File.Exists(email_attachment.Trim) AndAlso Not IO.File.Exists(gExePath & email_attachment.Trim) Then
                    ' Both the raw path and gExePath plus the path are tried. For example,
                    ' "/files/a.txt" fails as is and is then checked as gExePath & "/files/a.txt".
                    ActionConfigured = False
                End If
            End If

            ' Keeps the stored flag in agreement with the value just computed, so code reading the
            ' flag through MiscCheck sees the same answer.
            If ActionConfigured = True Then
                Me.Misc_Set(Scheduler.Classes.evActMISC.ACTION_CONFIGURED)
            Else
                Me.Misc_Clear(Scheduler.Classes.evActMISC.ACTION_CONFIGURED)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Builds the HTML edit form for this action as a table of label and control rows. Each control
    ''' ID is a field name plus sUnique, and those IDs are what ProcessPostUI later decodes. For
    ''' each address field it uses the private textbox and reset flags to choose between a free-text
    ''' box and a drop list of people, and it updates those flags along the way.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New Text.StringBuilder
        Dim oEmailTo As Object = Nothing
        Dim oPeople As SortedList = Nothing
        Dim bTo_in_List As Boolean = False
        Dim bCC_in_List As Boolean = False
        Dim bBCC_in_List As Boolean = False
        Dim bDefaultTo_in_List As Boolean = False
        Dim i As Integer
        Dim ctlBodySave As clsJQuery.jqButton
        Dim ctlFileUpload As clsJQuery.jqLocalFileSelector

        Try

            ' The table is opened here and closed only after the attachment row, so every later
            ' row is nested inside it.
            stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 75))
            stb.Append(Web_UI_Util.HTML_StartRow)

            ' These fields are compared after Trim and ToLower below, so Nothing must be replaced
            ' first.
            If email_to Is Nothing Then email_to = ""
            If email_from Is Nothing Then email_from = ""
            If gSMTPTo Is Nothing Then gSMTPTo = ""
            If email_cc Is Nothing Then email_cc = ""
            If email_bcc Is Nothing Then email_bcc = ""

            Dim sPersonText As String = ""
            Dim sPersonValue As String = ""


            ' Get_Email_To returns Nothing, so oPeople is Nothing here, PeopleExist stays False,
            ' and all three address fields are set to textbox mode.
            oPeople = Get_Email_To()

            ' PeopleExist is True only when the list is non-null and has at least one entry. The
            ' reset handling below depends on it.
            Dim PeopleExist As Boolean = False
            If Not oPeople Is Nothing Then
                If oPeople.Count > 0 Then PeopleExist = True Else PeopleExist = False
            End If

            ' Without a list there is nothing to choose from, so every address field falls back to
            ' a free-text box.
            If PeopleExist = False Then
                email_to_textbox = True
                email_to_textbox_CC = True
                email_to_textbox_BCC = True
            End If

            ' This scan only records whether each current address, and the default To address,
            ' matches a list value. The matches decide textbox versus drop list and preselect the
            ' default item.
            If Not oPeople Is Nothing Then
                If oPeople.Count > 0 Then
                    For i = 0 To oPeople.Count - 1
                        oEmailTo = oPeople.GetByIndex(i)

                        If Not oEmailTo Is Nothing Then
                            Try
                                sPersonValue = oEmailTo.ToString
                            Catch ex As Exception
                                Continue For
                            End Try

                            If sPersonValue Is Nothing OrElse String.IsNullOrEmpty(sPersonValue.Trim) Then
                            Continue For
                            Else
                                If Not String.IsNullOrEmpty(email_to.Trim) AndAlso sPersonValue.Trim.ToLower = email_to.Trim.ToLower Then bTo_in_List = True
                                If Not String.IsNullOrEmpty(email_cc.Trim) AndAlso sPersonValue.Trim.ToLower = email_cc.Trim.ToLower Then bCC_in_List = True
                                If Not String.IsNullOrEmpty(email_bcc.Trim) AndAlso sPersonValue.Trim.ToLower = email_bcc.Trim.ToLower Then bBCC_in_List = True
                            If Not String.IsNullOrEmpty(gSMTPTo.Trim) AndAlso sPersonValue.Trim.ToLower = gSMTPTo.Trim.ToLower Then bDefaultTo_in_List = True
                            ' Stops scanning once all four addresses have been found, since no
                            ' later entry can change any flag.
                            If bTo_in_List = True And bCC_in_List = True And bBCC_in_List = True And bDefaultTo_in_List = True Then Exit For

                        End If
                        End If
                    Next

                    ' An address that is not in the list cannot be shown as a drop-list selection,
                    ' so its field is switched to a textbox to keep the stored value visible and
                    ' editable.
                    If bTo_in_List = False Then email_to_textbox = True
                    If bCC_in_List = False Then email_to_textbox_CC = True
                    If bBCC_in_List = False Then email_to_textbox_BCC = True
                End If
            End If


            ' A reset posted from the "Show List" box overrides the textbox choice above, but only
            ' when a list exists. The reset flag is cleared either way, so it affects a single
            ' render.
            If email_to_textbox_reset = True Then
                email_to_textbox_reset = False
                If PeopleExist = True Then email_to_textbox = False
            End If
            If email_to_textbox_CC_reset = True Then
                email_to_textbox_CC_reset = False
                If PeopleExist = True Then email_to_textbox_CC = False
            End If
            If email_to_textbox_BCC_reset = True Then
                email_to_textbox_BCC_reset = False
                If PeopleExist = True Then email_to_textbox_BCC = False
            End If

            ' In textbox mode the current address is shown. When email_to is blank the box is
            ' prefilled with gSMTPTo, and saving the form unchanged then stores that default as
            ' email_to.
            If email_to_textbox = True Then
                'add textbox
                Dim ctlTo As New clsJQuery.jqTextBox("EmailTo" & sUnique, "text", IIf(String.IsNullOrEmpty(email_to.Trim), gSMTPTo, email_to), "Events", 40, True)
                ctlTo.dialogCaption = "Email To"
                ctlTo.toolTip = "Enter ; between multiple addresses"


                stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                stb.Append("To:")
                stb.Append("</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
                stb.Append(ctlTo.Build)
                If Not oPeople Is Nothing Then
                    If oPeople.Count > 0 Then
                        ' The "Show List" box is offered only when a non-empty list exists to
                        ' switch back to. When it is checked, ProcessPostUI sets
                        ' email_to_textbox_reset.
                        Dim oChk As New clsJQuery.jqCheckBox("Reset" & sUnique, "", "Events", True, True)
                        oChk.checked = False
                        stb.Append(oChk.Build & "Show List")
                    End If
                End If
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            Else
                'add dropdown
                Dim ctlTo As New clsJQuery.jqDropList("EmailTo" & sUnique, "Events", True)
                ' The blank first item is added as selected, so a field with no match shows an
                ' empty choice.
                ctlTo.AddItem(" ", " ", True)
                ctlTo.AddItem("(Enter An Address)", "-1", False)
                ' The default To address is offered as its own item and is preselected when it was
                ' found in the people list.
                If Not String.IsNullOrEmpty(gSMTPTo.Trim) Then ctlTo.AddItem("Default 'To' Address (" & gSMTPTo.Trim & ")", gSMTPTo.Trim, bDefaultTo_in_List)

                ' Each list entry becomes an item with the key as its text and the value's string
                ' form as its value. Entries whose value is null, blank or throws in ToString are
                ' skipped.
                For i = 0 To oPeople.Count - 1
                    oEmailTo = oPeople.GetByIndex(i)

                    If Not oEmailTo Is Nothing Then
                        Try
                            sPersonValue = oEmailTo.ToString
                        Catch ex As Exception
                            Continue For
                        End Try

                        If sPersonValue Is Nothing OrElse String.IsNullOrEmpty(sPersonValue.Trim) Then

                            Continue For
                        Else
                            sPersonText = oPeople.GetKey(i).ToString
                            ' An item is marked selected when its value equals the stored To
                            ' address, compared trimmed and without regard to case.
                            ctlTo.AddItem(sPersonText, sPersonValue, IIf(sPersonValue.Trim.ToLower = email_to.Trim.ToLower, True, False))
                        End If
                    End If
                Next

                stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                stb.Append("To:")
                stb.Append("</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
                stb.Append(ctlTo.Build)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)

            End If

            ' A stored CC or BCC requests advanced mode so that those fields are shown for
            ' editing.
            If (Not String.IsNullOrEmpty(email_cc.Trim) Or Not String.IsNullOrEmpty(email_bcc.Trim)) Then

                Me.ActionAdvancedMode = True
            End If

            ' The CC and BCC rows follow the same textbox or drop list rules as the To row, using
            ' their own flags and reset checkboxes.
            If ActionAdvancedMode = True Then
                If email_to_textbox_CC = True Then
                    ' Unlike the To box, the CC box has no default to fall back on and shows only
                    ' the stored value.
                    Dim ctlToCC As New clsJQuery.jqTextBox("EmailToCC" & sUnique, "text", email_cc.Trim, "Events", 40, True)
                    ctlToCC.dialogCaption = "To CC"

                    stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                    stb.Append("CC:")
                    stb.Append("</td>")
                    stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
                    stb.Append(ctlToCC.Build)
                    If Not oPeople Is Nothing Then
                        If oPeople.Count > 0 Then
                            Dim oChk As New clsJQuery.jqCheckBox("ResetCC" & sUnique, "", "Events", True, True)
                            oChk.checked = False
                            stb.Append(oChk.Build & "Show List")
                        End If
                    End If
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                Else
                    'add dropdown
                    Dim ctlCC As New clsJQuery.jqDropList("EmailToCC" & sUnique, "Events", True)
                    ' The CC list offers the same default To address item as the To list, with the
                    ' same preselection.
                    ctlCC.AddItem(" ", " ", True)
                    ctlCC.AddItem("(Enter An Address)", "-1", False)
                    If Not String.IsNullOrEmpty(gSMTPTo.Trim) Then ctlCC.AddItem("Default 'To' Address (" & gSMTPTo.Trim & ")", gSMTPTo.Trim, bDefaultTo_in_List)

                    For i = 0 To oPeople.Count - 1
                        oEmailTo = oPeople.GetByIndex(i)

                        If Not oEmailTo Is Nothing Then
                            Try
                                sPersonValue = oEmailTo.ToString
                            Catch ex As Exception
                                Continue For
                            End Try

                            If sPersonValue Is Nothing OrElse String.IsNullOrEmpty(sPersonValue.Trim) Then
                                Continue For
                            Else
                                sPersonText = oPeople.GetKey(i).ToString
                                ctlCC.AddItem(sPersonText, sPersonValue, IIf(sPersonValue.Trim.ToLower = email_cc.Trim.ToLower, True, False))
                            End If
                        End If
                    Next

                    stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                    stb.Append("CC:")
                    stb.Append("</td>")
                    stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
                    stb.Append(ctlCC.Build)
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                End If


                ' BCC uses its own textbox and reset flags, independent of CC.
                If email_to_textbox_BCC = True Then
                    'add textbox
                    Dim ctlToBCC As New clsJQuery.jqTextBox("EmailToBCC" & sUnique, "text", email_bcc.Trim, "Events", 40, True)
                    ctlToBCC.dialogCaption = "To BCC"

                    stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                    stb.Append("BCC:")
                    stb.Append("</td>")
                    stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
                    stb.Append(ctlToBCC.Build)
                    If Not oPeople Is Nothing Then
                        If oPeople.Count > 0 Then
                            Dim oChk As New clsJQuery.jqCheckBox("ResetBCC" & sUnique, "", "Events", True, True)
                            oChk.checked = False
                            stb.Append(oChk.Build & "Show List")
                        End If
                    End If
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                Else
                    'add dropdown
                    Dim ctlBCC As New clsJQuery.jqDropList("EmailToBCC" & sUnique, "Events", True)
                    ' The "-1" value marks the "(Enter An Address)" item. When it is posted,
                    ' ProcessPostUI switches this field to textbox mode and leaves email_bcc
                    ' unchanged.
                    ctlBCC.AddItem(" ", " ", True)
                    ctlBCC.AddItem("(Enter An Address)", "-1", False)
                    If Not String.IsNullOrEmpty(gSMTPTo.Trim) Then ctlBCC.AddItem("Default 'To' Address (" & gSMTPTo.Trim & ")", gSMTPTo.Trim, bDefaultTo_in_List)

                    For i = 0 To oPeople.Count - 1
                        oEmailTo = oPeople.GetByIndex(i)

                        If Not oEmailTo Is Nothing Then
                            Try
                                sPersonValue = oEmailTo.ToString
                            Catch ex As Exception
                                Continue For
                            End Try

                            If sPersonValue Is Nothing OrElse String.IsNullOrEmpty(sPersonValue.Trim) Then
                                Continue For
                            Else
                                sPersonText = oPeople.GetKey(i).ToString
                                ctlBCC.AddItem(sPersonText, sPersonValue, IIf(sPersonValue.Trim.ToLower = email_bcc.Trim.ToLower, True, False))
                            End If
                        End If
                    Next

                    stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                    stb.Append("BCC:")
                    stb.Append("</td>")
                    stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
                    stb.Append(ctlBCC.Build)
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                End If

            End If

            ' The From row is rendered only in advanced mode, and a blank From means the default
            ' sender from setup is used.
            If ActionAdvancedMode = True Then
                stb.Append(Web_UI_Util.HTML_StartRow)
                Dim ctlFrom As New clsJQuery.jqTextBox("EmailFrom" & sUnique, "text", email_from, "Events", 40, True)
                ctlFrom.dialogCaption = "From address"
                ctlFrom.toolTip = "Email From, leave blank to use default from setup, CAUTION: many ISP's will not allow random from addresses!"

                stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                stb.Append("From:")
                stb.Append("</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
                stb.Append(ctlFrom.Build)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If

            stb.Append(Web_UI_Util.HTML_StartRow)
            If email_subject Is Nothing Then email_subject = ""
            If gSMTPDefSubj Is Nothing Then gSMTPDefSubj = ""
            ' A blank subject is displayed as the global default subject, the same fallback that
            ' ActionConfigured accepts.
            Dim ctlSubject As New clsJQuery.jqTextBox("EmailSubject" & sUnique, "text", IIf(String.IsNullOrEmpty(email_subject.Trim), gSMTPDefSubj, email_subject), "Events", 80, True)
            ctlSubject.dialogCaption = "Subject"

            stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
            stb.Append("Subject:")
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
            stb.Append(ctlSubject.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow)
            If email_body Is Nothing Then email_body = ""
            If gSMTPDefMess Is Nothing Then gSMTPDefMess = ""

            stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
            stb.Append("Message:")
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
            ' The message area is 20 rows by 80 columns and is prefilled with gSMTPDefMess when
            ' the action has no body of its own. Because the posted EmailBody is stored as is,
            ' saving unchanged copies the default into email_body.
            stb.Append(Web_UI_Util.FormTextArea("", "EmailBody" & sUnique, IIf(String.IsNullOrEmpty(email_body.Trim), gSMTPDefMess, email_body), 20, 80, False))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow)

            stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
            stb.Append(Web_UI_Util.AddNBSP(1))
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
            ' ProcessPostUI has an empty case for SaveBody, so this button's own posted value
            ' stores nothing.
            ctlBodySave = New clsJQuery.jqButton("SaveBody" & sUnique, "Save Message", "Events", True)
            stb.Append(ctlBodySave.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)


            stb.Append(Web_UI_Util.HTML_StartRow)

            If email_attachment Is Nothing Then email_attachment = ""

            ' The file selector's value is posted as EmailAttach and is normalized in
            ' ProcessPostUI.
            ctlFileUpload = New clsJQuery.jqLocalFileSelector("EmailAttach" & sUnique, "Events", True)
            ' Browsing starts at the root path "/".
            ctlFileUpload.path = "/"
            ctlFileUpload.dialogCaption = "Browse"

            stb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True))
            stb.Append("Attach File:")
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("", 26, HTML_Align.LEFT, True))
            stb.Append(ctlFileUpload.Build)
            ' The current attachment path is HTML-encoded so that any characters in it display as
            ' text rather than markup.
            If Not String.IsNullOrEmpty(email_attachment.Trim) Then stb.Append(Web_UI_Util.AddNBSP(4) & "Currently: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_attachment) & "</font>")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            stb.Append("</table>" & vbCrLf & vbCrLf)

            ' The advanced-mode button is added only when not already in advanced mode, and it
            ' carries evRef as its target.
            If ActionAdvancedMode = False Then
                stb.Append("<br>" & vbCrLf)
                stb.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))
            End If

        Catch ex As Exception
            ' The error is logged and also appended to the returned HTML, so the caller gets
            ' whatever was built before the failure plus the message.
            WriteMon("Error", "Exception in Send E-Mail Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Send E-Mail Action/Build UI: " & ex.Message)
        End Try

        ' The table is closed inside the Try, so after an exception the returned HTML can contain
        ' an unclosed table.
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Applies a posted form to this action and returns an error message, or "" when there is no
    ''' error. The data is parsed as a URL query string. Only keys that decode, through
    ''' Util_Get_Control_Info, to a control of this ActionID are used, and each one is dispatched on
    ''' its field name.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim aspnet_Request As Specialized.NameValueCollection
        Dim stbErr As New System.Text.StringBuilder
        Dim i As Integer
        Dim sKey As String
        Dim sValue As String
        Dim p As eventsPageBuilder.EventWebControlInfo

        'set flags so we can see that these were submitted and need to be set null if not found later
        email_to_textbox = False
        email_to_textbox_CC = False
        email_to_textbox_BCC = False

        Try
            aspnet_Request = System.Web.HttpUtility.ParseQueryString(Data)

            ' A post with no fields returns with no error, but the textbox flags have already been
            ' cleared above.
            If aspnet_Request Is Nothing OrElse aspnet_Request.Count < 1 Then Return ""

            For i = 0 To aspnet_Request.Count - 1
                sKey = aspnet_Request.GetKey(i)
                ' For a key that appears more than once, NameValueCollection joins the values with
                ' commas into a single string. The value is trimmed once here, so later Trim calls
                ' on sValue change nothing.
                sValue = aspnet_Request.Item(sKey).Trim
                If StringIsNullOrEmpty(sKey) Then Continue For
                If sKey.Trim() = "id" Then Continue For

                ' Keys such as "EmailTo" plus the unique suffix are split into a field name and an
                ' owner ID here.
                p = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                ' Fields that belong to another trigger or action on the same page are ignored, so
                ' one post can carry several editors.
                If p.Decoded = False OrElse p.TriggerORActionID <> ActionID Then Continue For

                Select Case p.Name_or_ID

                    Case "EmailFrom"
                        If sValue Is Nothing Then sValue = ""
                        Me.email_from = sValue.Trim
                    Case "EmailTo"
                        If sValue Is Nothing Then sValue = ""
                        ' "-1" is the "(Enter An Address)" item, so it only switches the field to
                        ' textbox mode and keeps the previous email_to. Any other value, including
                        ' a blank one, replaces email_to.
                        If sValue.Trim = "-1" Then
                            email_to_textbox = True
                        Else
                            Me.email_to = sValue.Trim
                        End If
                    Case "Reset"
                        ' Checkbox values are compared case-insensitively against "checked". An
                        ' unchecked box leaves the reset flag unchanged, since this code never
                        ' clears it.
                        If sValue.Trim.ToLower = "checked" Then email_to_textbox_reset = True


                    Case "EmailToCC"
                        If sValue Is Nothing Then sValue = ""
                        If sValue.Trim = "-1" Then
                            email_to_textbox_CC = True
                        Else
                            Me.email_cc = sValue.Trim
                        End If
                    Case "ResetCC"
                        ' Same handling as Reset, but for the CC field.
                        If sValue.Trim.ToLower = "checked" Then email_to_textbox_CC_reset = True
                    Case "EmailToBCC"
                        If sValue Is Nothing Then sValue = ""
                        If sValue.Trim = "-1" Then
                            email_to_textbox_BCC = True
                        Else
                            Me.email_bcc = sValue.Trim
                        End If
                    Case "ResetBCC"
                        If sValue.Trim.ToLower = "checked" Then email_to_textbox_BCC_reset = True

                    Case "EmailSubject"
                        ' The subject and body are stored exactly as posted after the trim above,
                        ' including an unchanged default that was prefilled by BuildUI.
                        Me.email_subject = sValue
                    Case "EmailBody"
                        Me.email_body = sValue
                    ' The Save Message button posts under this name, but it needs no handling
                    ' because the body arrives in EmailBody.
                    Case "SaveBody"
                    Case "EmailAttach"
                        ' A posted attachment path is stored beginning with "/" before FixPath is
                        ' applied; an empty one is stored as "".
                        ' FormatUI resolves any path not starting with gExePath against gExePath.
                        If sValue.Trim = "" Then
                            ' For example, a posted " docs/a.pdf " becomes "/docs/a.pdf" and is
                            ' then passed through FixPath.
                            Me.email_attachment = ""
                        ElseIf sValue.Trim.StartsWith("/") Then
                            Me.email_attachment = sValue.Trim
                        Else
                            Me.email_attachment = "/" & sValue.Trim
                        End If
                        ' FixPath is applied only to non-empty paths, so clearing the selector
                        ' stores an empty attachment.
                        If Me.email_attachment <> "" Then Me.email_attachment = FixPath(Me.email_attachment)

                End Select
            Next
        Catch ex As Exception
            ' Errors are logged and returned, and any fields already applied before the exception
            ' keep their new values.
            WriteMon("Error", "Exception in Send E-Mail Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stbErr.Append("Exception in Send E-Mail Action/Process Post UI: " & ex.Message)
        End Try

        Return stbErr.ToString
    End Function

    ''' <summary>
    ''' Builds a short one-line summary of the stored values without the global defaults. A To
    ''' address of Nothing is HTML-encoded and appears as an empty name.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Dim stb As New System.Text.StringBuilder
        ' Each address and the subject are HTML-encoded before being inserted into the markup.
        stb.Append("Send an Email to " & HttpUtility.HtmlEncode(email_to))
        If email_cc <> "" Then stb.Append(" and CC " & HttpUtility.HtmlEncode(email_cc))
        If email_bcc <> "" Then stb.Append(" and BCC " & HttpUtility.HtmlEncode(email_bcc))

        If email_subject <> "" Then
            stb.Append("<br>With subject:" & HttpUtility.HtmlEncode(email_subject))
        End If

        ' The body itself is never shown here, only a note on whether one exists. A body of
        ' Nothing compares equal to "" in Visual Basic and reports as no message.
        If email_body <> "" Then
            stb.Append("<br>(Edit to see the message)")
        Else
            stb.Append(" with no message")
        End If

        ' The attachment is listed by its stored path without checking that the file exists.
        If email_attachment <> "" Then
            stb.Append("<br>With attachment: " & HttpUtility.HtmlEncode(email_attachment))
        End If

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds the detailed HTML description of the action. Each blank field falls back to its
    ''' global default, and a field that is still blank is shown with the error style. In advanced
    ''' mode it also adds CC, BCC, a shortened copy of the message and an attachment line with an
    ''' existence check.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New System.Text.StringBuilder
        Dim sBody As String

        Try

            stb.Append("Send an Email")


            If email_to Is Nothing Then email_to = ""
            If gSMTPTo Is Nothing Then gSMTPTo = ""
            ' The To line is marked as an error only when both the action's address and gSMTPTo
            ' are blank. Otherwise the action's address is preferred, and the default is shown in
            ' its place.
            If String.IsNullOrEmpty(email_to.Trim) AndAlso String.IsNullOrEmpty(gSMTPTo.Trim) Then
                stb.Append(" to " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No Email TO Address Provided)</font>")
            Else
                stb.Append(" to " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                'just use the emailTo first if found else use the default
                If String.IsNullOrEmpty(email_to.Trim) Then
                    stb.Append(HttpUtility.HtmlEncode(gSMTPTo.Trim))
                Else
                    stb.Append(HttpUtility.HtmlEncode(email_to.Trim))
                End If

                stb.Append("</font>")
            End If
            ' From is shown without trimming or a fallback, because a blank From uses the sender
            ' from setup.
            If email_from <> "" Then stb.Append(" From " & HttpUtility.HtmlEncode(email_from))


            ' CC and BCC go on a single indented line. "with" is used for the first one present
            ' and " and " joins the second.
            If Me.ActionAdvancedMode = True Then
                If email_cc Is Nothing Then email_cc = ""
                If email_bcc Is Nothing Then email_bcc = ""
                If Not String.IsNullOrEmpty(email_cc.Trim) Or Not String.IsNullOrEmpty(email_bcc.Trim) Then
                    stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(4))

                    ' Despite its name, this flag records that a CC was written, so the BCC text
                    ' starts with " and BCC" instead of "with BCC".
                    Dim bccBefore As Boolean = False
                    If Not String.IsNullOrEmpty(email_cc.Trim) Then
                        stb.Append("with CC to " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_cc.Trim) & "</font>")
                        bccBefore = True
                    End If
                    If Not String.IsNullOrEmpty(email_bcc.Trim) Then
                        If bccBefore = True Then
                            stb.Append(" and BCC to " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_bcc.Trim) & "</font>")
                        Else
                            stb.Append("with BCC to " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_bcc.Trim) & "</font>")
                        End If
                    End If

                End If
            End If


            ' The subject always starts on a new line, after the address details.
            stb.Append("<br>" & vbCrLf)

            If email_subject Is Nothing Then email_subject = ""
            If gSMTPDefSubj Is Nothing Then gSMTPDefSubj = ""
            ' Subject selection follows the same rule as To: the action's subject first, then
            ' gSMTPDefSubj, and the error style when both are blank.
            If String.IsNullOrEmpty(email_subject.Trim) AndAlso String.IsNullOrEmpty(gSMTPDefSubj.Trim) Then
                stb.Append(Web_UI_Util.AddNBSP(4) & "with the subject " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No Email SUBJECT Provided)</font>")
            Else
                stb.Append(Web_UI_Util.AddNBSP(4) & "with the subject " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                'just use the subject first if found else use the default
                If String.IsNullOrEmpty(email_subject.Trim) Then
                    stb.Append(HttpUtility.HtmlEncode(gSMTPDefSubj.Trim))
                Else
                    stb.Append(HttpUtility.HtmlEncode(email_subject.Trim))
                End If
                stb.Append("</font>")
            End If

            If email_attachment Is Nothing Then email_attachment = ""

            If email_body Is Nothing Then email_body = ""
            If gSMTPDefMess Is Nothing Then gSMTPDefMess = ""
            ' When neither the action nor the default supplies a message, advanced mode is
            ' requested so the missing content can be reported below.
            If String.IsNullOrEmpty(email_body.Trim) AndAlso String.IsNullOrEmpty(gSMTPDefMess.Trim) Then
                Me.ActionAdvancedMode = True
            End If

            ' In the non-advanced branch only a short note about an attachment is added, with no
            ' existence check.
            If Me.ActionAdvancedMode = False Then
                If Not String.IsNullOrEmpty(email_attachment.Trim) Then
                    stb.Append(" " & Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & " and a file attachment</font>")
                End If
            Else
                stb.Append("<br>" & vbCrLf)

                If String.IsNullOrEmpty(email_body.Trim) AndAlso String.IsNullOrEmpty(gSMTPDefMess.Trim) Then
                    stb.Append(Web_UI_Util.AddNBSP(4) & "and message " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No Email CONTENT Provided)</font>")
                Else
                    stb.Append("<br>" & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 75))
                    stb.Append(Web_UI_Util.HTML_StartRow)
                    stb.Append(Web_UI_Util.HTML_StartCell("", 8, HTML_Align.RIGHT, False))
                    stb.Append(Web_UI_Util.AddNBSP(4) & "Message:")
                    stb.Append("</td>")
                    stb.Append(Web_UI_Util.HTML_StartCell("", 22, HTML_Align.LEFT, False))
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                    ' The displayed body is the action's own text, or gSMTPDefMess when that is
                    ' blank, and IIf returns it as Object before it is assigned to the string.
                    sBody = IIf(String.IsNullOrEmpty(email_body.Trim), gSMTPDefMess, email_body)
                    If sBody Is Nothing Then sBody = ""

                    If String.IsNullOrEmpty(sBody.Trim) Then
                        stb.Append(Web_UI_Util.AddNBSP(4))
                    Else
                        ' The text is encoded before the line breaks are added, so the inserted
                        ' <br> tags stay markup while any tags in the message itself display as
                        ' text.
                        sBody = HttpUtility.HtmlEncode(sBody)
                        ' Windows line breaks become visible breaks in the HTML. Lines separated
                        ' only by vbLf stay together and count as one line in the shortening
                        ' below.
                        sBody = sBody.Replace(vbCrLf, "<br>" & vbCrLf)
                        If sBody.Contains("<br>" & vbCrLf) Then
                            Dim sParts() As String = Nothing
                            sParts = Split(sBody, "<br>" & vbCrLf)
                            If sParts Is Nothing Then
                                stb.Append(sBody)
                            Else
                                If sParts.Length < 7 Then
                                    stb.Append(sBody)
                                Else
                                    ' sBody is rebuilt from the split parts, so the full text is
                                    ' no longer needed once it has been split.
                                    sBody = ""
                                    sBody = sBody & sParts(0) & "<br>" & vbCrLf
                                    sBody = sBody & sParts(1) & "<br>" & vbCrLf
                                    sBody = sBody & sParts(2) & "<br>" & vbCrLf
                                    sBody = sBody & Web_UI_Util.HTML_Font("", "", "event_Txt_String") & " ... (Edit the Action to View Entire Message) ...</font><br>" & vbCrLf
                                    sBody = sBody & sParts(sParts.Length - 3) & "<br>" & vbCrLf
                                    sBody = sBody & sParts(sParts.Length - 2) & "<br>" & vbCrLf
                                    sBody = sBody & sParts(sParts.Length - 1) & "<br>" & vbCrLf
                                    stb.Append(sBody)
                                End If
                            End If
                        Else
                            stb.Append(sBody)
                        End If
                    End If

                    stb.Append("</font>")
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                    stb.Append("</table>" & vbCrLf)
                End If

                If Not String.IsNullOrEmpty(email_attachment.Trim) Then
                    stb.Append("<br>" & vbCrLf)
                    ' A path that already begins with gExePath, compared without regard to case,
                    ' is checked on disk as stored.
                    If email_attachment.Trim.ToLower.StartsWith(gExePath.ToLower) Then
                        'check if email attachment is in exe path
                        'this checks the full path 
                        If Not IO.File.Exists(email_attachment.Trim) Then
                            stb.Append(Web_UI_Util.AddNBSP(4) & "with attachment " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(Email attachment " & HttpUtility.HtmlEncode(email_attachment.Trim) & " does not exist.)</font>")
                        Else
                            stb.Append(Web_UI_Util.AddNBSP(4) & "with attachment " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_attachment.Trim) & "</font>")
                        End If
                    Else
                        'this checks the exe path + the attachment path
                        If Not IO.File.Exists(gExePath & email_attachment.Trim) Then
                            ' Other paths are checked with gExePath prefixed, and the error text
                            ' shows that combined path. For example, "/files/a.txt" is checked as
                            ' gExePath & "/files/a.txt".
                            stb.Append(Web_UI_Util.AddNBSP(4) & "with attachment " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(Email attachment " & HttpUtility.HtmlEncode(gExePath & email_attachment.Trim) & " does not exist.)</font>")
                        Else
                            stb.Append(Web_UI_Util.AddNBSP(4) & "with attachment " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_attachment.Trim) & "</font>")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' As in BuildUI, the error is logged and also appended to the partial description that
            ' is returned.
            WriteMon("Error", "Exception in Send E-Mail Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Send E-Mail Action/Format UI: " & ex.Message)
        End Try

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Returns Nothing, so BuildUI receives no list of people and takes its no-list path.
    ''' </summary>
    Private Function Get_Email_To() As SortedList
        Get_Email_To = Nothing
        Return Get_Email_To
    End Function


#End Region


End Class
End Namespace
