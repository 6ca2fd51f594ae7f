' Converts free-text voice command phrases into XML grammar rule text made of RULE, P, L and
' RULEREF elements, and fires or cancels scheduler work when a command is spoken.
' ConvertVcmdToRule normalises a phrase with CleanText and hands each parenthesised group of
' alternatives to MakeList. It then wraps the result in a numbered top-level rule. MakeList
' appends list rules to the caller's names buffer and number-bearing alternatives to the caller's
' rules buffer, naming them from the counters mLastListNum and mLastListRuleNum, which are only
' ever incremented here, so names stay distinct across successive commands. MakeTopRule, MakeRule
' and RuleRef each build a single element, while VoiceCommandEventSimple enqueues every event
' whose name matches a spoken command.
Imports Scheduler.Classes
Imports System.Text
Imports HomeSeerAPI

Namespace SyvoNia
Partial Module VR_Utilities

    ''' <summary>
    ''' Returns one top-level rule whose ID is index, or "" for an empty command or an unclosed "(".
    ''' Any list rules created along the way go into mGrammarRules and mGrammarRuleNames instead of
    ''' the return value, so the caller must emit those buffers together with the rule. vcmd itself
    ''' is only read.
    ''' </summary>
    Friend Function ConvertVcmdToRule(ByRef vcmd As String, ByRef index As Integer, ByRef mGrammarRules As Text.StringBuilder, ByRef mGrammarRuleNames As String) As String
        Dim cmd As String = ""
        Dim i As Integer
        Dim temp As Short
        Dim lst As String = ""
        Dim rp, lp As Integer
        Dim parPos As Integer
        Dim sRule As String = ""
        Dim words() As String
        Dim s As String = ""
        Dim ns As String = ""
        ConvertVcmdToRule = ""
        If vcmd = "" Then Exit Function
        cmd = vcmd

        ' CleanText turns "{" and "}" into parentheses before the scan below, so brace groups also
        ' become lists.
        cmd = StripVBCRLF(cmd)
        cmd = CleanText(cmd)

        For i = 1 To Len(cmd)
            ' Worked example: a character code of 233 with bit 128 set becomes 233 And &HFF7F =
            ' 105.
            temp = Asc(Mid(cmd, i, 1))

            ' any characters with their high bit set represent grammar control characters
            '   ((, ), [, ], <, and >)
            ' in order to use any spoken text containing numbers that make use of Roman 
            '   extended characters, we clear the high bit used as a control flag.
            If (temp And 128) Then
                ' if the high bit was set, in this case, we know we have an extended ASCII
                '   number and not a grammar control character, so we clear the control bit
                '   set by HS so we can accept the text.
                temp = temp And &HFF7FS
                ' replace the character in the string with its extended ASCII equivalent
                '   without the control bit set
                Mid(cmd, i, 1) = Chr(temp)
            End If
        Next i


        ' Padding these symbols makes each one a separate token when the text is later split on
        ' single spaces; "(on|off)" becomes "(on | off )".
        cmd = cmd.Replace("|", " | ")
        cmd = cmd.Replace(")", " )")
        cmd = cmd.Replace("]", " ]")

        'look for pars
        i = InStr(1, cmd, "(")
        If i Then
            Do
                lp = i
                Do
                    rp = InStr(lp + 1, cmd, ")")
                    parPos = InStr(lp + 1, cmd, "(")
                    ' When another "(" lies between lp and the candidate ")", the search moves
                    ' past that ")" and looks for a later one, so a nested group is taken up to a
                    ' later closing paren.
                    If parPos < rp And parPos > lp Then
                        lp = rp + 1
                    Else
                        Exit Do
                    End If
                Loop While rp
                ' Lists already built for earlier groups of this command have been appended to the
                ' buffers by the time this error return happens.
                If rp = 0 Then
                    'error
                    WriteMon("Error", "Voice command is missing closing parens "")"":" & vbCrLf & vcmd)
                    ConvertVcmdToRule = ""
                    Exit Function
                Else
                    ' Example: "turn (on | off ) light" with mLastListNum at 0 sends "(on | off )"
                    ' to MakeList, which returns "~lisths0!". The command becomes "turn ~lisths0!
                    ' light".
                    lst = MakeList(Mid(cmd, i, rp - i + 1), ns, mGrammarRules, mGrammarRuleNames)
                    cmd = Mid(cmd, 1, i - 1) & lst & Mid(cmd, rp + 1)
                    ' The inserted token contains no "(", so searching again from i finds the next
                    ' group, if there is one.
                    i = InStr(i, cmd, "(")
                End If
            Loop While i

            'Break out the array
            words = cmd.Split(" ")
            s = ""
            For i = 0 To UBound(words)
                ' A word whose first character is a digit goes through ConvertNumber. Any other
                ' word has "*" and "+" rewritten as repeat markers before FixOpt runs on it.
                If IsNumeric(Mid(words(i), 1, 1)) Then
                    words(i) = ConvertNumber(words(i))
                Else
                    words(i) = FixRepeat(words(i), "*", "[0$]")
                    words(i) = FixRepeat(words(i), "+", "[1$]")
                    words(i) = FixOpt(words(i))
                End If
                s = s & " " & words(i)
            Next i
            cmd = s.Trim
            cmd = FixOpt(cmd)

            ' FixLists is applied only in this branch, because "~...!" list tokens exist only when
            ' MakeList has run.
            cmd = FixLists(cmd)

            ' Top-level rules are keyed by a numeric ID, whereas MakeRule produces rules keyed by
            ' NAME.
            sRule = vbCrLf & "<RULE ID=""" & index.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf
            sRule = sRule & "<P>" & cmd & "</P>" & vbCrLf
            sRule = sRule & "</RULE>" & vbCrLf
        Else
            'Break out the array
            cmd = cmd.Replace(")", "")
            cmd = cmd.Replace("]", "")
            words = cmd.Split(" ")
            s = ""
            For i = 0 To UBound(words)
                If IsNumeric(Mid(words(i), 1, 1)) Then
                    words(i) = ConvertNumber(words(i))
                Else
                    words(i) = FixRepeat(words(i), "*", "[0$]")
                    words(i) = FixRepeat(words(i), "+", "[1$]")
                    words(i) = FixOpt(words(i))
                End If
                s = s & " " & words(i)
            Next i
            cmd = s.Trim
            cmd = FixOpt(cmd)
            cmd = "<P>" & cmd & "</P>" & vbCrLf
            sRule = vbCrLf & "<RULE ID=""" & index.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf
            sRule = sRule & cmd & vbCrLf
            sRule = sRule & "</RULE>" & vbCrLf
        End If
        ConvertVcmdToRule = sRule

    End Function


    ''' <summary>
    ''' Wraps sCommand in an active top-level rule with the given ID, or returns "" when the command
    ''' is Nothing or blank.
    ''' </summary>
    Friend Function MakeTopRule(ByRef ID As Integer, ByRef sCommand As String) As String

        Dim sb As New StringBuilder

        If sCommand Is Nothing Then Return ""
        If (sCommand.Trim) = "" Then Return ""
        sb.Append(vbCrLf & "<RULE ID=""" & ID.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf & vbTab)
        ' Each line of the command body is indented one tab inside the RULE element.
        sb.Append(sCommand.Replace(vbCrLf, vbCrLf & vbTab))
        sb.Append("</RULE>" & vbCrLf)

        Return sb.ToString

    End Function


    ''' <summary>
    ''' Builds a list rule from one "( a | b )" group and returns the inline token "~name!" that
    ''' stands for it. The list rule is appended to mGrammarRuleNames. Any alternative that contains
    ''' a number becomes its own RULELST rule in mGrammarRules and is referenced from the list.
    ''' </summary>
    Friend Function MakeList(ByVal cmd As String, ByRef ListName As String,
                             ByRef mGrammarRules As Text.StringBuilder, ByRef mGrammarRuleNames As String) As String
        Dim i As Integer
        Dim coz As Integer
        Dim p() As String
        Dim s As String = ""
        Dim sb As New StringBuilder
        Dim l As String = ""

        ' Any runtime error below continues at the next statement, so a partially built list can
        ' still be written out.
        On Error Resume Next
        ' The name uses the counter before it is incremented; a counter of 3 yields "lisths3" and
        ' leaves the counter at 4.
        l = "lisths" & mLastListNum.ToString
        mLastListNum = mLastListNum + 1
        ListName = l

        i = 0
        ' These four steps strip the outer parentheses and then append a single ")" as an end
        ' marker. For example, "(on | off )" becomes "on | off)".
        cmd = cmd.Replace("(", " ")
        cmd = cmd.Trim
        cmd = cmd.Replace(")", " ")
        cmd = cmd.Trim & ")"
        p = cmd.Split("|")
        Do While i <= UBound(p)
            s = p(i)
            If s = "" Then
                i = i + 1
                Continue Do
            End If
            ' A segment that is only ")" comes from a trailing "|", as in "(a|b|)". It ends the
            ' list without adding an empty alternative.
            If s = ")" Then Exit Do
            ' Everything from ")" onward is dropped, which removes the end marker from the last
            ' alternative.
            coz = InStr(1, s, ")")
            If coz Then
                s = Mid(s, 1, coz - 1)
            End If
            ' Splitting on single spaces can produce empty entries, which the Trim after the loop
            ' absorbs.
            Dim x() As String = s.Split(New String() {" "}, StringSplitOptions.None)
            s = ""
            Dim hasInt = False
            For j As Short = 0 To x.GetUpperBound(0)
                If IsNumeric(Mid(x(j), 1, 1)) Then
                    ' If the term begins with a digit, then see if it is numeric, like 3, 42, or 15
                    '   If it is numeric, convert it to Digits2words
                    x(j) = ConvertNumber(x(j))
                    hasInt = True
                Else
                    'If this is a wildcard, then change the form from "*" to "[0$]"
                    x(j) = FixRepeat(x(j), "*", "[0$]")
                    '     "+" to "[1$]"
                    x(j) = FixRepeat(x(j), "+", "[1$]")
                End If
                s = s & x(j) & " "
            Next
            s = s.Trim
            s = "<P>" & s & "</P>"

            ' Example: an alternative containing the number 5, with mLastListRuleNum at 2, adds
            ' RULEREF RULELST2 to the list and appends a RULE named RULELST2 holding the converted
            ' phrase.
            If hasInt Then
                sb.Append("<RULEREF NAME=""RULELST" & mLastListRuleNum.ToString & """/>" & vbCrLf)

                mGrammarRules.Append("<RULE NAME=""RULELST" & mLastListRuleNum.ToString & """>" & vbCrLf & s & _
                                     "</RULE>" & vbCrLf & vbCrLf)
                mLastListRuleNum += 1
            Else
                sb.Append(s & vbCrLf)
            End If
            i = i + 1
        Loop

        mGrammarRuleNames = mGrammarRuleNames & vbCrLf & "<RULE NAME=""" & l & """>" & vbCrLf
        mGrammarRuleNames = mGrammarRuleNames & "<L>" & vbCrLf
        mGrammarRuleNames = mGrammarRuleNames & sb.ToString
        mGrammarRuleNames = mGrammarRuleNames & "</L>" & vbCrLf
        mGrammarRuleNames = mGrammarRuleNames & "</RULE>" & vbCrLf

        ' The name is returned with "~" and "!" around it. ListName keeps the bare name.
        l = "~" & l & "!"
        sb = Nothing

        Return l
    End Function


    ''' <summary>
    ''' Builds a named, non-top-level rule, or returns "" when the name or command is Nothing or
    ''' blank. With a non-blank Type_String, the phrase is tagged with a TYPE_STRING property whose
    ''' value is Type_String.
    ''' </summary>
    Friend Function MakeRule(ByRef sName As String, ByRef sCommand As String, Optional ByRef Type_String As String = "") As String

        Dim lp As Integer
        Dim sp As Integer
        Dim sb As New StringBuilder
        Dim sComStr As String = ""
        Dim sRulePhrase As String = ""

        If sCommand Is Nothing Then Return ""
        If (sCommand.Trim) = "" Then Return ""
        If sName Is Nothing Then Return ""
        If (sName.Trim) = "" Then Return ""
        If Type_String Is Nothing Then Type_String = ""


        If (Type_String.Trim) = "" Then
            sComStr = sCommand
        Else
            'String Received from device interface
            'we need to strip the return characters
            sRulePhrase = sCommand.Replace(vbCrLf, "")
            sRulePhrase = sRulePhrase.Replace(vbTab, "")
            sRulePhrase = sRulePhrase.Trim.ToUpper

            'STRIP OFF ANY PRECEEDING P TAGS </P>
            If sRulePhrase.StartsWith("<P>") And sRulePhrase.EndsWith("</P>") Then
                ' Example: sCommand "<p>lights on</p>" keeps "lights on". The closing tag is found
                ' by a 0-based index and the opening tag by 1-based InStr, and Mid starts just
                ' past the three characters of "<P>".
                sp = sCommand.ToUpper.LastIndexOf("</P>")
                sRulePhrase = sCommand.Substring(0, sp)
                'look for the opening P
                sp = InStr(sRulePhrase.ToUpper, "<P>")
                sRulePhrase = Mid(sRulePhrase, sp + 3)
            Else
                'Leave sCommand Intact
                sRulePhrase = sCommand
            End If

            'Now bild the rule string
            sComStr = "<P PROPNAME=""TYPE_STRING"" VALSTR=""" & Type_String & """>" & sRulePhrase & "</P>" & vbCrLf


        End If

        sb.Append("<RULE NAME=""" & sName & """>" & vbCrLf & vbTab)
        sb.Append(sComStr.Replace(vbCrLf, vbCrLf & vbTab))
        sb.Append("</RULE>" & vbCrLf)

        Return sb.ToString

    End Function


    ''' <summary>
    ''' Returns a reference element for the trimmed name. Because the parameter is ByRef, a Nothing
    ''' argument also sets the caller's variable to "".
    ''' </summary>
    Friend Function RuleRef(ByRef RuleName As String) As String

        If RuleName Is Nothing Then RuleName = ""

        RuleRef = "<RULEREF NAME=""" & RuleName.Trim & """/>"

    End Function

    ''' <summary>
    ''' Rewrites symbols that recognition cannot use into words or spaces, turns slashes into
    ''' spaces, and spells out all-capital words letter by letter. Exceptions in the later stages
    ''' are swallowed and the text processed so far is returned.
    ''' </summary>
    Friend Function CleanText(ByRef txt As String) As String

        Dim i, j, l, k As Integer
        Dim c As Integer
        Dim words() As String
        Dim repeatOK As Boolean = False
        Dim newWord As String = ""

        CleanText = ""
        Dim result As String = ""
        result = txt
        ' VOICE RECOG does not handle some punctuation
        'replace "-" with a space
        result = result.Replace(" + ", " plus ")
        ' The earlier " + " rule only matches a plus sign with spaces on both sides. A "+"
        ' attached to a word survives for the repeat-marker handling in ConvertVcmdToRule and
        ' MakeList.
        result = result.Replace("&", " and ")
        result = result.Replace("#", " number ")
        result = result.Replace("@", " at ")
        result = result.Replace("-", " ")
        result = result.Replace("=", " equals ")
        result = result.Replace(":", " ")
        ' Braces become parentheses, so ConvertVcmdToRule treats a brace group as a list of
        ' alternatives.
        result = result.Replace("{", "(")
        result = result.Replace("}", ")")
        result = result.Replace("\", " ")
        result = result.Replace("%", "percent")
        result = result.Replace("||", "|")
        result = result.Replace("!", "") 'Not supported


        'clean spaces between slashes
        If result.Trim.StartsWith("/") Then
            ' Only the first leading slash and the last trailing slash are removed.
            i = result.IndexOf("/")
            result = result.Substring(0, i) & result.Substring(i + 1)
        End If

        If result.Trim.EndsWith("/") Then
            i = result.LastIndexOf("/")
            result = result.Substring(0, i) & result.Substring(i + 1)
        End If

        i = 1
        Try
            Do
                ' A slash is kept when it follows "<" or precedes ">", which keeps closing tags
                ' such as "</P>" intact. Otherwise, "on/off" becomes "on off".
                i = InStr(i, result, "/")
                If (i <> 0 And i > 1) Then
                    ' slash is embedded within a command that has a list or
                    '   other special grammar characters separated by spaces
                    '   for this purpose, so don't touch it.
                    If (Mid(result, i - 1, 1) <> "<") And (Mid(result, i + 1, 1) <> ">") Then
                        Mid(result, i, 1) = " "
                    End If
                    i = i + 1
                End If
            Loop While i <> 0 And i > 1
        Catch ex As Exception

        End Try

        'This should leave just single spaces
        result = result.Replace("  ", " ")

        Try
            Dim wasCaps As Boolean = False
            'Now take out character only words with dots
            words = result.Split(" ")
            ' A word made only of characters A–Z is spelled out, so "turn on TV" becomes "turn on
            ' T V".
            repeatOK = True
            For i = 0 To UBound(words)
                If words(i) Is Nothing Then words(i) = ""
                If (words(i).Trim) <> "" Then
                    repeatOK = True
                    l = Len(words(i))
                    j = 1
                    Do While j <= l
                        c = Asc(Mid(words(i), j, 1))
                        ' Codes 65 to 90 are ASCII A–Z. A word containing any lowercase letter,
                        ' digit or punctuation is left unchanged.
                        If c < 65 Or c > 90 Then
                            repeatOK = False
                            Exit Do
                        End If
                        j = j + 1
                    Loop
                    If repeatOK = True Then
                        newWord = ""
                        For k = 1 To Len(words(i))
                            newWord = newWord & Mid(words(i), k, 1) & " "
                        Next k
                        words(i) = newWord.Trim
                        wasCaps = True
                    End If
                End If
            Next i
            ' The words are rejoined only when at least one word was spelled out.
            If wasCaps Then
                result = String.Join(" ", words)
            End If

        Catch ex As Exception

        End Try
        Return result
    End Function


    ''' <summary>
    ''' Finds every event whose name equals command, ignoring case, and enqueues each as a voice
    ''' trigger carrying host and voice_command. Events with duplicate names all fire.
    ''' </summary>
    Public Sub VoiceCommandEventSimple(ByVal command As String, ByVal host As String, ByVal voice_command As String)

        Dim tevent As EventClass = Nothing
        Dim mCollection As Microsoft.VisualBasic.Collection
        mCollection = New Microsoft.VisualBasic.Collection

        Try
            Dim temp As List(Of EventClass) = Scheduler.Global_Vars2.EventManager.GetEvents("All Groups", "All Types")

            If temp IsNot Nothing AndAlso temp.Count > 0 Then
                For Each tevent In temp
                    Try
                        ' Nothing entries are skipped, and an error on one event is logged without
                        ' stopping the scan.
                        If tevent Is Nothing Then
                            'this must happen or we get errors
                        ElseIf UCase(tevent.Name) = UCase(command) Then
                            mCollection.Add(tevent)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In VoiceCommand: " & ex.Message)
                    End Try
                Next
            End If

        Catch ex As Exception
            WriteMon("Error", "VoiceCommand error, " & ex.Message)
        End Try

        ' Matches are gathered first and enqueued only after the event list has been fully
        ' scanned. A failure on one enqueue is logged and the rest still run.
        For Each tevent In mCollection
            Try
                If Not tevent Is Nothing Then
                    Scheduler.Trigger.EventEnqueue(tevent, "Voice Trigger (" & tevent.Name & ")", Now, host, voice_command, True, False)
                End If
            Catch ex As Exception
                WriteMon("Error", "In VoiceCommand 2: " & ex.Message)
            End Try
        Next
        mCollection = Nothing
        Exit Sub
    End Sub

    Public Sub VoiceCommandEventCancel(ByVal mLastCommand As String, ByVal mLastCommandID As Integer,
                                       ByVal mLastDeviceVR As String, Optional ByVal host As String = "")

    End Sub

    ''' <summary>
    ''' Resolves the device named by the command and, when one is found, speaks a confirmation that
    ''' names it and then scans the delayed-action event group.
    ''' </summary>
    Public Sub VoiceCommandDeviceCancel(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String, Optional ByVal host As String = "")
        Dim dv As DeviceClass = Nothing
        Dim ev As EventClass = Nothing

        dv = VoiceCommandGetDevice(VCommand, id, phrase)

        ' When no device matches, the method returns without speaking.
        If dv Is Nothing Then Exit Sub

        Try
            ' Exceptions raised while speaking or scanning the events are swallowed.
            gSpeech.speakdev(100, "OK, removing delayed action events for " & Scheduler.Global_Utils.DeviceName(dv, False, False, False), True, host, True, True)

            Dim temp As List(Of EventClass) = Scheduler.Global_Vars2.EventManager.GetEvents("All Groups", "All Types")
            If temp IsNot Nothing AndAlso temp.Count > 0 Then
                For Each ev In temp
                    If ev IsNot Nothing AndAlso ev.EvGroup.Group = "Delayed Voice Actions" Then
                        If (ev.MiscCheck(evMISC.HasConditions) And ev.MiscCheck(evMISC.TriggerDisabled)) Then
                            For Each ea In ev.GetEventActions
                            Next
                        End If
                    End If
                Next
            End If


        Catch ex As Exception

        End Try

    End Sub

End Module
End Namespace
