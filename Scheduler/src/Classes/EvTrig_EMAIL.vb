Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace Classes
''' <summary>
''' Represents an event trigger that fires when a received email matches sender, subject and body
''' criteria, and it renders and stores its own settings. BuildUI emits a three-row form whose
''' control IDs carry a unique suffix. ProcessPostUI parses the posted form back into the public
''' fields, reports validation problems as HTML text, and on any change clears the stored match data
''' and makes sure the owning event has an email command action. FormatUI renders the settings as a
''' sentence, and TriggerTrue tests a message against them, gated by TriggerConfigured, recording
''' the matching message's fields. State lives in the public fields and the mvar backing fields,
''' with the misc bit flags shared between TriggerConfigured and the Misc methods.
''' </summary>
<Serializable()> Public Class EvTrig_EMAIL
  Implements EvTrig_BASE

  ''' <summary>
  ''' Backing store for UIMessage; the property keeps it non-null on both get and set, so callers
  ''' can concatenate it without a null check.
  ''' </summary>
  Private mvarMessage As String = ""

  ''' <summary>
  ''' Marked JsonIgnore, so the message is not persisted with the trigger.
  ''' </summary>
  <JsonIgnore()> Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
    Get
      If (mvarMessage Is Nothing) Then mvarMessage = ""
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
  ''' This trigger never acts as a condition, whatever TriggerNumber is passed.
  ''' </summary>
  ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
    Get
      Return False
    End Get
  End Property

  ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
    Get
      Return True
    End Get
  End Property

  Private mvarTriggerSubType As Integer

  Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
    Get
      Return mvarTriggerSubType
    End Get
    Set(value As Integer)
      mvarTriggerSubType = value
    End Set
  End Property

  ''' <summary>
  ''' Zero sub-triggers; both SubTriggerName overloads accordingly return an empty string, by
  ''' assigning to the property name rather than using Return.
  ''' </summary>
  ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
    Get
      Return 0
    End Get
  End Property

  ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
    Get
      SubTriggerName = ""
    End Get
  End Property

  ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
    Get
      SubTriggerName = ""
    End Get
  End Property

  ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
    Get
      ' Starts as True and each failing rule clears it; nothing short-circuits, so every check
      ' runs before the misc flag is updated.
      Dim bResult As Boolean = True

      ' A sender is required unless Anybody is set; e.g. EmailFrom = "" with Anybody False fails
      ' here even when From regex mode is on.
      If StringIsNullOrEmpty(EmailFrom) And EmailFrom_Anybody = False Then bResult = False
      ' Only a literal address is checked for email syntax; an empty address is not tested again
      ' here because the line above has already failed it.
      If EmailFrom_Anybody = False And EmailFrom_RegEx = False Then
        If Not StringIsNullOrEmpty(EmailFrom) Then
          If ValidEmailAddress(EmailFrom) = False Then bResult = False
        End If
      End If
      ' In regex mode the pattern must be present and compile; this applies even when Anybody is
      ' also set, since this block does not look at that flag.
      If EmailFrom_RegEx Then
        If StringIsNullOrEmpty(EmailFrom) Then
          bResult = False
        Else
          If RegExPatternValid(EmailFrom) = False Then
            bResult = False
          End If
        End If
      End If
      ' Subject and body are optional in text mode, but once their regex flag is on, an empty or
      ' invalid pattern makes the trigger unconfigured.
      If EmailSubject_RegEx Then
        If StringIsNullOrEmpty(EmailSubject) Then
          bResult = False
        Else
          If RegExPatternValid(EmailSubject) = False Then
            bResult = False
          End If
        End If
      End If
      If EmailBody_RegEx Then
        If StringIsNullOrEmpty(EmailBody) Then
          bResult = False
        Else
          If RegExPatternValid(EmailBody) = False Then
            bResult = False
          End If
        End If
      End If
      ' Reading this property has a side effect: it mirrors the result into the TRIGGER_CONFIGURED
      ' bit of the misc flags, so Misc(TRIGGER_CONFIGURED) reflects the last evaluation.
      If bResult Then
        Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
      Else
        Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
      End If
      Return bResult
    End Get
  End Property

  ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
    Get
      Return "A Received Email..."
    End Get
  End Property

  ''' <summary>
  ''' Group ID that ProcessPostUI compares against decoded control info, so only posted fields
  ''' belonging to this trigger's group are applied.
  ''' </summary>
  Private mvarTriggerGroupID As Short
  ''' <summary>
  ''' With IgnoreAndPopulate, a zero group ID is left out when serialized and is filled back in as 0
  ''' when absent from the JSON.
  ''' </summary>
  <System.ComponentModel.DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
  Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
    Get
      Return mvarTriggerGroupID
    End Get
    Set(value As Short)
      mvarTriggerGroupID = value
    End Set
  End Property

  ''' <summary>
  ''' Reference of the owning event; ProcessPostUI looks the event up by this value to inspect and
  ''' add actions.
  ''' </summary>
  Private mvarRef As Integer

  Public Property evRef As Integer Implements EvTrig_BASE.evRef
    Get
      Return mvarRef
    End Get
    Set(value As Integer)
      mvarRef = value
    End Set
  End Property

  Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
    Get
      Return TRIGGER_TYPE.TYPE_POP_MAIL
    End Get
  End Property

  ''' <summary>
  ''' Bit flags for this trigger; they are not serialized, because the iTrigMisc property is marked
  ''' JsonIgnore.
  ''' </summary>
  Private mvarTrigMISC As UInteger

  <JsonIgnore()> Property iTrigMisc As UInteger Implements EvTrig_BASE.iTrigMisc
    Get
      Return mvarTrigMISC
    End Get
    Set(value As UInteger)
      mvarTrigMISC = value
    End Set
  End Property

  ''' <summary>
  ''' Tests for any overlap of bits; with Option Strict Off the UInteger result converts to Boolean,
  ''' so flags 5 checked against 4 give 4, i.e. True, while checked against 2 give 0, i.e. False.
  ''' </summary>
  Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
    If (mvarTrigMISC And CheckMisc) Then Return True Else Return False
  End Function

  ''' <summary>
  ''' Sets the given bits without touching the others; e.g. 1 Or 4 = 5.
  ''' </summary>
  Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
    mvarTrigMISC = (mvarTrigMISC Or Misc)
  End Sub

  ''' <summary>
  ''' Clears only the given bits; e.g. 5 And Not 4 = 1.
  ''' </summary>
  Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
    mvarTrigMISC = (mvarTrigMISC And (Not Misc))
  End Sub

  ''' <summary>
  ''' Literal sender text, or a regex when EmailFrom_RegEx is set; the literal test is skipped when
  ''' EmailFrom_Anybody is set.
  ''' </summary>
  Public EmailFrom As String = ""
  Public EmailFrom_RegEx As Boolean = False   ' if TRUE, emailfrom is a regex pattern
  Public EmailFrom_Anybody As Boolean = False
  ''' <summary>
  ''' Subject and body criteria are substring text by default, honoring the CaseSensitive flag, or a
  ''' regex pattern when the _RegEx flag is set, in which case the case flag is not used.
  ''' </summary>
  Public EmailSubject As String = ""
  Public EmailSubject_RegEx As Boolean = False
  Public EmailSubject_CaseSensitive As Boolean = False
  Public EmailBody As String = ""
  Public EmailBody_RegEx As Boolean = False
  Public EmailBody_CaseSensitive As Boolean = False
  ''' <summary>
  ''' Fields of the last message that satisfied TriggerTrue; ProcessPostUI blanks them whenever the
  ''' settings change.
  ''' </summary>
  Public TriggerTrue_Body As String = ""
  Public TriggerTrue_BodyHTML As String = ""
  Public TriggerTrue_Subject As String = ""
  Public TriggerTrue_From As String = ""
  Public TriggerTrue_Time As Date

  ''' <summary>
  ''' Every control ID is a base name plus sUnique, and ProcessPostUI selects its Case by those base
  ''' names after decoding the posted keys, so renaming a control here requires renaming its Case
  ''' there.
  ''' </summary>
  Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
    Dim stb As New StringBuilder
    Dim oTB As clsJQuery.jqTextBox = Nothing
    Dim oCB As clsJQuery.jqCheckBox = Nothing

    Try

      stb.Append(HTML_StartTable())

      'First row
      stb.Append(HTML_StartRow())
      ' With Anybody set, the address box and From regex checkbox are not rendered, only the
      ' Anybody checkbox plus two padding cells, so the row keeps the same number of cells.
      If Not EmailFrom_Anybody Then
        stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT))
        oTB = New clsJQuery.jqTextBox("EmailFrom" & sUnique, "text", Me.EmailFrom, "Events", 30, True)
        ' The label reflects the mode stored at render time.
        If EmailFrom_RegEx Then
          stb.Append("eMail From (Regular Expression):" & vbCrLf)
        Else
          stb.Append("eMail From (eMail Address):" & vbCrLf)
        End If
        stb.Append("</td>")
        stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
        stb.Append(oTB.Build() & vbCrLf)
        stb.Append("</td>")
        stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
        oCB = New clsJQuery.jqCheckBox("FromAnybody" & sUnique, "Anybody", "Events", True, True)
        oCB.checked = EmailFrom_Anybody
        stb.Append(oCB.Build)
        stb.Append("</td>")
        stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
        oCB = New clsJQuery.jqCheckBox("RegExFrom" & sUnique, "Regular Expression", "Events", True, True)
        oCB.checked = EmailFrom_RegEx
        stb.Append(oCB.Build)
        stb.Append("</td>")
      Else
        'anybody
        stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT))
        stb.Append("An eMail is received from ")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
        oCB = New clsJQuery.jqCheckBox("FromAnybody" & sUnique, "Anybody", "Events", True, True)
        oCB.checked = EmailFrom_Anybody
        stb.Append(oCB.Build)
        stb.Append("</td>")
        stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
        stb.Append(AddNBSP(1))
        stb.Append("</td>")
        stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
        stb.Append(AddNBSP(1))
        stb.Append("</td>")
      End If
      stb.Append("</tr>" & vbCrLf)

      'Second row
      stb.Append(HTML_StartRow())
      stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT))
      oTB = New clsJQuery.jqTextBox("SubjectText" & sUnique, "text", Me.EmailSubject, "Events", 30, True)
      If EmailSubject_RegEx Then
        stb.Append("The eMail Subject Matches (Regular Expression):" & vbCrLf)
      Else
        stb.Append("The eMail Subject Contains (Matching Text):" & vbCrLf)
      End If
      stb.Append("</td>")
      stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
      stb.Append(oTB.Build & vbCrLf)
      stb.Append("</td>")
      stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
      ' TriggerTrue ignores case sensitivity in regex mode, so this checkbox is replaced by a
      ' non-breaking space when the subject is a regex.
      If EmailSubject_RegEx = False Then
        oCB = New clsJQuery.jqCheckBox("CaseSensitiveSubject" & sUnique, "Case Sensitive", "Events", True, True)
        oCB.checked = EmailSubject_CaseSensitive
        stb.Append(oCB.Build)
      Else
        stb.Append(AddNBSP(1))
      End If
      stb.Append("</td>")
      stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
      oCB = New clsJQuery.jqCheckBox("RegExSubject" & sUnique, "Regular Expression", "Events", True, True)
      oCB.checked = EmailSubject_RegEx
      stb.Append(oCB.Build)
      stb.Append("</td>")
      stb.Append("</tr>" & vbCrLf)

      'Third row
      stb.Append(HTML_StartRow())
      stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT))
      oTB = New clsJQuery.jqTextBox("BodyText" & sUnique, "text", Me.EmailBody, "Events", 30, True)
      If EmailBody_RegEx Then
        stb.Append("The Body of the eMail Matches (Regular Expression):" & vbCrLf)
      Else
        stb.Append("The Body of the eMail Contains (Matching Text):" & vbCrLf)
      End If
      stb.Append("</td>")
      stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
      stb.Append(oTB.Build & vbCrLf)
      stb.Append("</td>")
      stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
      If EmailBody_RegEx = False Then
        oCB = New clsJQuery.jqCheckBox("CaseSensitiveBody" & sUnique, "Case Sensitive", "Events", True, True)
        oCB.checked = EmailBody_CaseSensitive
        stb.Append(oCB.Build)
      Else
        stb.Append(AddNBSP(1))
      End If
      stb.Append("</td>")
      stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT))
      oCB = New clsJQuery.jqCheckBox("RegExBody" & sUnique, "Regular Expression", "Events", True, True)
      oCB.checked = EmailBody_RegEx
      stb.Append(oCB.Build)
      stb.Append("</td>")
      stb.Append("</tr>" & vbCrLf)

      stb.Append("</table>" & vbCrLf)

    Catch ex As Exception
      ' Errors are logged and also returned inline, so the page still receives whatever part of
      ' the table was built before the failure.
      WriteMon("Error", "Exception building email trigger UI: " & ex.Message)
      stb.Append("<br>" & vbCrLf & "Error building trigger UI: " & ex.Message & "<br>" & vbCrLf)
    End Try
    Return stb.ToString
  End Function

  ''' <summary>
  ''' Interprets a posted checkbox value: True only for "checked" or "on" after trimming and
  ''' lowercasing, so " ON " gives True, while null, empty, blank or any other text gives False.
  ''' </summary>
  Private Function CheckOn(ByRef sIn As String) As Boolean
    If sIn Is Nothing Then Return False
    If String.IsNullOrEmpty(sIn) Then Return False
    If String.IsNullOrEmpty(sIn.Trim) Then Return False
    If sIn.Trim.ToLower = "checked" Then Return True
    If sIn.Trim.ToLower = "on" Then Return True
    Return False
  End Function

  ''' <summary>
  ''' Returns text for the page: an empty string when nothing needs saying, validation messages
  ''' joined by &lt;br&gt;, an error line, or the marker REFRESHACTIONS when an action was just
  ''' added and no other message was produced.
  ''' </summary>
  Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
    If StringIsNullOrEmpty(Data) Then Return ""
    Dim ObjNVC As System.Collections.Specialized.NameValueCollection
    Dim stb As New StringBuilder
    Dim sKey As String, sVal As String
    Dim ECI As eventsPageBuilder.EventWebControlInfo
    Dim bChange As Boolean = False

    Try

      ObjNVC = System.Web.HttpUtility.ParseQueryString(Data)
      If ObjNVC Is Nothing = False Then
        If ObjNVC.Count > 0 Then
          ' Only keys present in the post are applied; a field or checkbox whose key is not posted
          ' keeps its stored value.
          For i = 0 To ObjNVC.Count - 1
            sKey = ObjNVC.GetKey(i)
            sVal = ObjNVC.Item(sKey).Trim
            If StringIsNullOrEmpty(sKey) Then Continue For
            If sKey.Trim = "id" Then Continue For
            ' Posted keys are decoded back into a group ID, a trigger or action ID and the base
            ' control name; keys that do not decode, or that belong to another group or trigger,
            ' are skipped.
            ECI = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
            If ECI.Decoded = False Then Continue For
            If ECI.EventTriggerGroupID <> mvarTriggerGroupID Then Continue For
            If ECI.TriggerORActionID <> TriggerID Then Continue For
            Select Case ECI.Name_or_ID
              Case "EmailFrom"
                ' bChange tracks any real difference, so the reset and the action check below run
                ' only when a setting changed or validation failed.
                If EmailFrom <> sVal Then bChange = True
                EmailFrom = sVal
              Case "FromAnybody"
                If CheckOn(sVal) Then
                  'checkbox is checked
                  If EmailFrom_Anybody = False Then bChange = True
                  EmailFrom_Anybody = True
                Else
                  If EmailFrom_Anybody = True Then bChange = True
                  EmailFrom_Anybody = False
                End If
              Case "RegExFrom"
                If CheckOn(sVal) Then
                  'checkbox is checked
                  If EmailFrom_RegEx = False Then bChange = True
                  EmailFrom_RegEx = True
                Else
                  If EmailFrom_RegEx Then bChange = True
                  EmailFrom_RegEx = False
                End If
              Case "SubjectText"
                If EmailSubject <> sVal Then bChange = True
                EmailSubject = sVal
              Case "CaseSensitiveSubject"
                If CheckOn(sVal) Then
                  'checkbox is checked
                  If EmailSubject_CaseSensitive = False Then bChange = True
                  EmailSubject_CaseSensitive = True
                Else
                  If EmailSubject_CaseSensitive = True Then bChange = True
                  EmailSubject_CaseSensitive = False
                End If
              Case "RegExSubject"
                If CheckOn(sVal) Then
                  'checkbox is checked
                  If EmailSubject_RegEx = False Then bChange = True
                  EmailSubject_RegEx = True
                Else
                  If EmailSubject_RegEx = True Then bChange = True
                  EmailSubject_RegEx = False
                End If
              Case "BodyText"
                If EmailBody <> sVal Then bChange = True
                EmailBody = sVal
              Case "CaseSensitiveBody"
                If CheckOn(sVal) Then
                  'checkbox is checked
                  If EmailBody_CaseSensitive = False Then bChange = True
                  EmailBody_CaseSensitive = True
                Else
                  If EmailBody_CaseSensitive = True Then bChange = True
                  EmailBody_CaseSensitive = False
                End If
              Case "RegExBody"
                If CheckOn(sVal) Then
                  'checkbox is checked
                  If EmailBody_RegEx = False Then bChange = True
                  EmailBody_RegEx = True
                Else
                  If EmailBody_RegEx Then bChange = True
                  EmailBody_RegEx = False
                End If
            End Select
          Next

          ' Validation repeats the TriggerConfigured rules but produces messages instead of a
          ' flag; it does not undo the assignments above, so the posted values are kept even when
          ' a message is produced.
          If EmailFrom_Anybody = False And EmailFrom_RegEx = False Then
            If Not StringIsNullOrEmpty(EmailFrom) Then
              If ValidEmailAddress(EmailFrom) = False Then
                stb.Append("Please enter a valid eMail From address.")
                ' A failed check also counts as a change, which forces the stored match data to be
                ' cleared below.
                bChange = True
              End If
            End If
          End If
          If EmailFrom_RegEx Then
            If StringIsNullOrEmpty(EmailFrom) Then
              ' The separator is added only when earlier text exists; every message appended
              ' before this point is longer than 10 characters.
              If stb.Length > 10 Then stb.Append("<br>" & vbCrLf)
              stb.Append("To use a regular expression for the FROM address, please enter the expression string in the Email From field.")
              bChange = True
            Else
              If RegExPatternValid(EmailFrom) = False Then
                If stb.Length > 10 Then stb.Append("<br>" & vbCrLf)
                stb.Append("The Regular Expression pattern string entered (Email From) does not appear to be a valid pattern.")
                bChange = True
              End If
            End If
          End If

          If EmailSubject_RegEx Then
            If StringIsNullOrEmpty(EmailSubject) Then
              If stb.Length > 10 Then stb.Append("<br>" & vbCrLf)
              stb.Append("To use a regular expression for the Subject, please enter the expression string in the Email Subject field.")
              bChange = True
            Else
              If RegExPatternValid(EmailSubject) = False Then
                If stb.Length > 10 Then stb.Append("<br>" & vbCrLf)
                stb.Append("The Regular Expression pattern string entered (Email Subject) does not appear to be a valid pattern.")
                bChange = True
              End If
            End If
          End If

          If EmailBody_RegEx Then
            If StringIsNullOrEmpty(EmailBody) Then
              If stb.Length > 10 Then stb.Append("<br>" & vbCrLf)
              stb.Append("To use a regular expression for the message Body, please enter the expression string in the Email Body field.")
              bChange = True
            Else
              If RegExPatternValid(EmailBody) = False Then
                If stb.Length > 10 Then stb.Append("<br>" & vbCrLf)
                stb.Append("The Regular Expression pattern string entered (Email Body) does not appear to be a valid pattern.")
                bChange = True
              End If
            End If
          End If
        End If
      End If

      ' Match data recorded under the previous criteria is discarded.
      If bChange Then
        'reset pertinent info
        TriggerTrue_Body = ""
        TriggerTrue_BodyHTML = ""
        TriggerTrue_Subject = ""
        TriggerTrue_From = ""
        TriggerTrue_Time = Nothing

        ' after change our event may need actions, if none create one
        Dim ev As EventClass = Nothing
        ' A lookup failure is treated like a missing event: the error text is returned at once,
        ' without the action check.
        Try
          ev = EventManager.GetEvent(mvarRef)
        Catch
          ev = Nothing
        End Try
        If ev Is Nothing Then
          stb.Append("ERROR This trigger has an invalid associated event reference! (" & mvarRef.ToString & ")")
          Return stb.ToString
        End If
        Dim actions() As EvAct_BASE
        actions = ev.GetEventActions
        Dim bActions As Boolean = False
        ' Looks for at least one email command action; null entries are skipped and the first hit
        ' ends the loop.
        If actions Is Nothing = False Then
          If actions.Count > 0 Then
            For Each ac As EvAct_BASE In actions
              If ac Is Nothing = False Then
                If ac.Action_Type = ACTION_TYPE.ACTION_EMAIL_COMMAND Then
                  bActions = True
                  Exit For
                End If
              End If
            Next
          End If
        End If
        ' When none exists, one default email command action bound to the same event reference is
        ' added to ConditionalActions(0), and the events are saved so the addition persists.
        If bActions = False Then
          Dim ac As EvACT_eMail_COMMAND = New EvACT_eMail_COMMAND ' put one action default in
          ac.evRef = ev.evRef
          ev.ConditionalActions(0).Add(ac)
          SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
          ' REFRESHACTIONS is returned only when no validation text exists, so any message takes
          ' precedence over the refresh marker.
          If stb.Length < 1 Then stb.Append("REFRESHACTIONS")
        End If

      End If

    Catch ex As Exception
      WriteMon("Error", "Exception processing email trigger settings: " & ex.Message)
      ' The error is appended after any validation text already collected.
      If stb.Length > 0 Then stb.Append("<br>" & vbCrLf)
      stb.Append("Error processing trigger settings: " & ex.Message)
    End Try
    Return stb.ToString

  End Function

  ''' <summary>
  ''' Builds a sentence from whichever criteria are set; e.g. Anybody on, subject "alarm"
  ''' case-sensitive and an empty body give "an email is received from anybody, and the subject
  ''' contains 'alarm' (Exact Case)." with font tags around the chosen values.
  ''' </summary>
  Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
    Dim stb As New StringBuilder
    Dim bContinue As Boolean = False

    Try
      ' In the sender wording, Anybody takes precedence over regex, and regex over a literal
      ' address; the pattern itself is not shown, only that one is used.
      If EmailFrom_Anybody Then
        stb.Append("an email is received from " & HTML_Font(, , "event_Txt_Selection") & "anybody</font>")
        bContinue = True
      ElseIf EmailFrom_RegEx Then
        stb.Append("an email is received that matches a " & HTML_Font(, , "event_Txt_Selection") & "regular expression</font>")
        bContinue = True
      Else
        If StringIsNullOrEmpty(EmailFrom) = False Then
          stb.Append("an email is received from " & HTML_Font(, , "event_Txt_Option") & EmailFrom & "</font>")
          bContinue = True
        End If
      End If

      ' bContinue records whether a clause has already been written, choosing between an ", and"
      ' continuation and wording that starts the description.
      If EmailSubject_RegEx Then
        If bContinue Then
          stb.Append(", and the subject matches a " & HTML_Font(, , "event_Txt_Selection") & "regular expression</font>")
        Else
          stb.Append("an email is received and the subject matches a " & HTML_Font(, , "event_Txt_Selection") & "regular expression</font>")
          bContinue = True
        End If
      ElseIf StringIsNullOrEmpty(EmailSubject) = False Then
        If bContinue Then
          stb.Append(", and the subject contains '" & HTML_Font(, , "event_Txt_Option") & EmailSubject & "</font>'" & IIf(EmailSubject_CaseSensitive, " (Exact Case)", ""))
        Else
          stb.Append("an email is received and the subject contains '" & HTML_Font(, , "event_Txt_Option") & EmailSubject & "</font>'" & IIf(EmailSubject_CaseSensitive, " (Exact Case)", ""))
          bContinue = True
        End If
      End If

      If EmailBody_RegEx Then
        If bContinue Then
          stb.Append(", and the body text matches a " & HTML_Font(, , "event_Txt_Selection") & "regular expression</font>")
        Else
          stb.Append("an email is received and the message body matches a " & HTML_Font(, , "event_Txt_Selection") & "regular expression</font>")
          bContinue = True
        End If
      ElseIf StringIsNullOrEmpty(EmailBody) = False Then
        If bContinue Then
          stb.Append(", and the message body contains '" & HTML_Font(, , "event_Txt_Option") & EmailBody & "</font>'" & IIf(EmailBody_CaseSensitive, " (Exact Case)", ""))
        Else
          stb.Append("an email is received and the message body contains '" & HTML_Font(, , "event_Txt_Option") & EmailBody & "</font>'" & IIf(EmailBody_CaseSensitive, " (Exact Case)", ""))
          bContinue = True
        End If
      End If

      ' The period is always appended, so with no criteria set the result is just ".".
      stb.Append(".")

    Catch ex As Exception
      ' On error the partial sentence is discarded and replaced by the message.
      stb.Length = 0
      stb.Append("Error formatting the email trigger: " & ex.Message)
    End Try
    Return stb.ToString
  End Function

  Private mvarCondition As Boolean
  ''' <summary>
  ''' Persisted only when True; an absent value deserializes as False because of DefaultValue with
  ''' IgnoreAndPopulate.
  ''' </summary>
  <System.ComponentModel.DefaultValue(False), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
  Public Property Condition As Boolean Implements EvTrig_BASE.Condition
    Get
      Return mvarCondition
    End Get
    Set(value As Boolean)
      mvarCondition = value
    End Set
  End Property

  ''' <summary>
  ''' Keeps only the text between the opening body tag and the last &lt;/body&gt;,
  ''' case-insensitively and across line breaks; e.g. "&lt;html&gt;&lt;body
  ''' id=a&gt;Hi&lt;/body&gt;&lt;/html&gt;" gives "Hi". Input with no body element is returned
  ''' unchanged because the pattern does not match.
  ''' </summary>
  Public Function ExtractBody(ByVal page As String) As String
    Return Regex.Replace(page, ".*<body[^>]*>(.*)</body>.*", "$1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
  End Function

  ''' <summary>
  ''' Returns True only when every configured criterion matches m, storing that message's fields in
  ''' the TriggerTrue_ fields; any exception, such as a regex failure, is logged and yields False.
  ''' </summary>
  Public Function TriggerTrue(ByVal m As eMailEntry, ByVal TimeVal As Date) As Boolean
    If m Is Nothing Then Return False
    Try
      ' Unconfigured triggers never fire; this read also refreshes the TRIGGER_CONFIGURED flag.
      If TriggerConfigured = False Then Return False
      ' Null parts are replaced by empty strings on the message object itself, so later Contains
      ' and regex calls never see Nothing; the HTML body is also reduced to its body contents in
      ' place.
      If m.mBody Is Nothing Then m.mBody = ""
      If m.mSubject Is Nothing Then m.mSubject = ""
      If m.mFrom Is Nothing Then m.mFrom = ""
      If m.mBodyHTML Is Nothing Then
        m.mBodyHTML = ""
      Else
        m.mBodyHTML = ExtractBody(m.mBodyHTML)
      End If
      If m.mTo Is Nothing Then m.mTo = ""
      If m.UID Is Nothing Then m.UID = ""

      fDEBUG_EVENTS("POP EMAIL Trigger info:" & _
                  "UID=" & m.UID & ", From=" & m.mFrom & ", To=" & m.mTo & ", Sub=" & m.mSubject & ", Body=" & m.mBody _
                                      & ", HTML=" & m.mBodyHTML)

      fDEBUG_EMAIL("Checking email message for trigger, from: " & EmailFrom)

      If EmailFrom_Anybody = False And EmailFrom_RegEx = False Then
        If Not StringIsNullOrEmpty(EmailFrom) Then
          If m.mFrom Is Nothing Then Return False
          If m.mFrom.ToLower.Contains(EmailFrom.Trim.ToLower) = False Then Return False
        End If
      End If
      ' Patterns are compiled on every call without options, so sender, subject and body regexes
      ' match case-sensitively unless the pattern itself says otherwise.
      If EmailFrom_RegEx Then
        Dim rx As Regex = New Regex(EmailFrom)
        If rx.IsMatch(m.mFrom) = False Then Return False
      End If

      If EmailSubject_RegEx Then
        Dim rx As Regex = New Regex(EmailSubject)
        If rx.IsMatch(m.mSubject) = False Then Return False
      Else
        ' Whitespace-only text disables the test, but the untrimmed text is what must be
        ' contained; e.g. subject text " alarm" does not match "alarm on".
        If String.IsNullOrEmpty(EmailSubject.Trim) = False Then
          If EmailSubject_CaseSensitive Then
            If m.mSubject.Contains(EmailSubject) = False Then Return False
          Else
            If m.mSubject.ToLower.Contains(EmailSubject.ToLower) = False Then Return False
          End If
        End If
      End If

      If EmailBody_RegEx Then
        Dim rx As Regex = New Regex(EmailBody)
        ' The body criterion passes if either the plain body or the extracted HTML body matches.
        If rx.IsMatch(m.mBody) = False And rx.IsMatch(m.mBodyHTML) = False Then Return False
      Else
        If String.IsNullOrEmpty(EmailBody.Trim) = False Then
          If EmailBody_CaseSensitive Then
            If m.mBody.Contains(EmailBody) = False And m.mBodyHTML.Contains(EmailBody) = False Then Return False
          Else
            If m.mBody.ToLower.Contains(EmailBody.ToLower) = False And m.mBodyHTML.ToLower.Contains(EmailBody.ToLower) = False Then Return False
          End If
        End If
      End If

      ' Stored only after all tests pass, so a failed check leaves the previous match data in
      ' place.
      TriggerTrue_Body = m.mBody
      TriggerTrue_BodyHTML = m.mBodyHTML
      TriggerTrue_Time = TimeVal
      TriggerTrue_Subject = m.mSubject
      TriggerTrue_From = m.mFrom
      ' Records the message index in the shared gMailTrigger.
      gMailTrigger = m.mIndex 'to view the first trigger

      Return True

    Catch ex As Exception
      WriteMon("Error", "Checking POP MAIL trigger true: " & ex.Message)
      Return False
    End Try
  End Function

End Class
End Namespace
