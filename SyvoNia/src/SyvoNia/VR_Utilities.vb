' Converts voice commands written in a compact notation (parenthesised alternatives split by "|",
' square-bracket options, trailing "*" and "+" repeat marks, numerals) into XML grammar text built
' from P, OPT, L, RULE and RULEREF elements, and deletes grammar files from the Grammar folder.
' ConvertVcmd and ConvertVcmdNew run one pipeline: flatten and normalise the text, replace each
' outermost parenthesised group with a list (MakeList or MakeListNew), then convert each
' space-separated token with ConvertNumber, or FixRepeat and FixOpt. FixLists finally turns
' "~name!" placeholders into rule references, and ConvertNumber spells digits through NumToWord.
' The two module counters are shared state that give generated rule names their numbers.
#Region "Imports"
Imports System.Text
Imports System.IO
Imports Scheduler

#End Region

Namespace SyvoNia
Partial Module VR_Utilities

    ''' <summary>
    ''' Number appended to "RULELST" by MakeListNew for each list alternative that contains a
    ''' numeral; it is incremented after each use, so successive sub-rules get distinct names.
    ''' </summary>
    Public mLastListRuleNum As Integer
    ''' <summary>
    ''' Shared by MakeListNew ("lisths" names) and ConvertVcmdNew ("RuleHS" names); both increment
    ''' it after use, so the two kinds of name draw from one sequence, e.g. lisths4 then RuleHS5.
    ''' </summary>
    Public mLastListNum As Integer

    Public Sub DeleteGRMFiles()
        ' After voice preprocessing, the grammar files (.xml and .hs) are placed in directory
        ' Grammar. They are no longer needed and so this sub code is called to delete them, in order to
        ' save space.

        Dim gramdir As String
        gramdir = gExePath & "\Grammar"

        Dim di As DirectoryInfo = Nothing

        ' The constructor throws on a malformed path string; there is then nothing to delete, so
        ' the sub returns.
        Try
            di = New DirectoryInfo(gramdir)
        Catch ex As Exception
            Exit Sub
        End Try

        If Not di Is Nothing Then
            ' One Try wraps the whole loop, so a missing folder or the first file that can't be
            ' deleted (locked or read-only) silently ends the loop and the remaining files stay.
            Try
                For Each fi As FileInfo In di.GetFiles
                    ' Lower-casing makes the match case-insensitive, so "RULE.XML" is removed too;
                    ' other extensions and subfolders are kept.
                    If fi.Name.ToLower.EndsWith(".xml") Or fi.Name.ToLower.EndsWith(".hs") Then
                        fi.Delete()
                    End If
                Next
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns the rule body "&lt;P&gt;...&lt;/P&gt;" for one command; each parenthesised group is
    ''' handed to MakeList with mGrammarRules and mGrammarRuleNames, so whatever list rules MakeList
    ''' creates reach the caller through them. Nothing, empty input or an unclosed group yields "".
    ''' </summary>
    Friend Function ConvertVcmd(ByRef vcmd As String, ByRef mGrammarRules As StringBuilder, ByRef mGrammarRuleNames As String) As String

        Dim br As Integer
        Dim er As Integer
        Dim i As Integer
        Dim b1 As String = ""
        Dim ch As String
        Dim rgroup As String = ""
        Dim i1 As Integer
        Dim c1 As Short
        Dim c2 As Integer
        Dim ls As String
        Dim ch1 As String
        Dim cVals() As String
        Dim cmds As String = ""
        Dim b2 As String
        Dim bl As Integer
        Dim rulevals As String = ""


        ' Preset so the early Exit Function on an unclosed group returns "".
        ConvertVcmd = ""

        If vcmd Is Nothing Then Return ""
        If vcmd = "" Then Return ""

        b2 = ""
        ' Line breaks become spaces so a multi-line command splits into tokens the same way as one
        ' line.
        b1 = vcmd.Replace(vbCrLf, " ")
        b2 = CleanText(b1)

        bl = Len(b2)
        ' Clears bit 7 of each character code, folding 128–255 into 0–127; e.g. code 233 becomes
        ' 105.
        For i1 = 1 To bl
            c1 = Asc(Mid(b2, i1, 1))
            If (c1 And 128) <> 0 Then
                c1 = c1 And Not 128
                Mid(b2, i1, 1) = Chr(c1)
            End If
        Next i1

        ' Padding makes "|", ")" and "]" stand apart from words, so "(on|off)" becomes "(on | off
        ' )" and the later Split on spaces and the InStr searches see them as delimiters.
        b2 = b2.Replace("|", " | ")
        b2 = b2.Replace(")", " )")
        b2 = b2.Replace("]", " ]")



        ' br is the 1-based position of the first "("; with none the command takes the simple
        ' path.
        br = InStr(1, b2, "(")
        If br = 0 Then GoTo simcommand

        Do 'While br
            i = br
            ' Finds the ")" closing the group at br by skipping inner groups: when another "("
            ' comes before the next ")", the search restarts after that ")". In "(a (b ) c )" the
            ' first ")" at 7 follows an inner "(" at 4, so the search resumes at 8 and stops at
            ' 11.
            Do 'While i

                er = InStr(i + 1, b2, ")")

                c2 = InStr(i + 1, b2, "(")
                If c2 < er And c2 > i Then
                    i = er + 1
                Else
                    Exit Do
                End If
            Loop While er <> 0

            ' er stays 0 only when no ")" follows; the error goes to WriteMon and the function
            ' returns the preset "".
            If er = 0 Then
                WriteMon("Error", "Voice command is missing closing parens "")"":" & vbCrLf & vcmd, "", 0)

                b1 = ""
                Exit Function
            End If

            ' The whole group, parentheses included, is replaced by MakeList's result.
            rgroup = MakeList(Mid(b2, br, er - br + 1), cmds, mGrammarRules, mGrammarRuleNames)
            b2 = Mid(b2, 1, br - 1) & rgroup & Mid(b2, er + 1)

            ' Searching again from br, not from 1, rescans the inserted text as well as the rest
            ' of the line.
            br = InStr(br, b2, "(")
        Loop While br <> 0

        ' Each token is converted on its own: one starting with a digit becomes a spelled-out
        ' number element; any other has repeat marks and brackets rewritten. Empty tokens from
        ' doubled spaces stay empty.
        cVals = Split(b2, " ")
        ls = ""

        For i = 0 To UBound(cVals)
            ch1 = ""
            If IsNumeric(Mid(cVals(i), 1, 1)) Then
                ch1 = ConvertNumber(cVals(i))
                cVals(i) = ch1
            Else
                ch1 = FixRepeat(cVals(i), "*", "[0" & ChrW(36) & "]")
                ch1 = FixRepeat(ch1, "+", "[1" & ChrW(36) & "]")
                cVals(i) = FixOpt(ch1)
            End If
            ls &= " " & cVals(i)
        Next i
        b1 = ls.Trim
        ' Brackets split across tokens by the padding, such as "[word" and "]", pass the per-token
        ' FixOpt unchanged because it stops when "]" is missing; they are converted here on the
        ' joined text.
        b1 = FixOpt(b1)

        ' Turns any "~name!" placeholder in the joined text into a RULEREF element.
        b1 = FixLists(b1)
        rulevals &= "<P>" & b1 & "</P>" & vbCrLf

        GoTo done

simcommand:

'Simple command
        b2 = b2.Replace(")", "")

        ' Stray ")" have been dropped; the conversion matches the group path, but the result ends
        ' with an extra blank line after </P>.
        cVals = Split(b2, " ")
        ls = ""
        For i = 0 To UBound(cVals)
            ch1 = ""
            If IsNumeric(Mid(cVals(i), 1, 1)) Then
                ch1 = ConvertNumber(cVals(i))
                cVals(i) = ch1
            Else
                ch1 = FixRepeat(cVals(i), "*", "[0" & ChrW(36) & "]")
                ch1 = FixRepeat(ch1, "+", "[1" & ChrW(36) & "]")
                cVals(i) = FixOpt(ch1)
            End If
            ls &= " " & cVals(i)
        Next i
        b1 = ls.Trim
        b1 = FixOpt(b1)
        b1 = FixLists(b1)

        b1 = "<P>" & b1 & "</P>" & vbCrLf
        rulevals = rulevals & b1 & vbCrLf

done:
        ConvertVcmd = rulevals & ""

    End Function

    ''' <summary>
    ''' Same conversion as ConvertVcmd, returned as a VRRule: RuleCommand holds the
    ''' "&lt;P&gt;...&lt;/P&gt;" body, RuleList gathers the list rules built for each group, and
    ''' Rule holds the body or, with MakeRule, a whole RULE element, prefixed with an XML comment
    ''' echoing the input. Nothing or empty input returns Nothing.
    ''' </summary>
    Function ConvertVcmdNew(OldFormatIn As String, Optional MakeRule As Boolean = False, Optional RuleName As String = "", Optional TopLevel As Boolean = False, Optional RuleID As Integer = -1) As VRRule

        Dim br As Integer
        Dim er As Integer
        Dim i As Integer
        Dim b1 As String = ""
        Dim ch As String
        Dim rgroup As String = ""
        Dim i1 As Integer
        Dim c1 As Short
        Dim c2 As Integer
        Dim ch1 As String
        Dim cVals() As String
        Dim b2 As String
        Dim bl As Integer
        Dim rulevals As String = ""
        Dim VRR As New VRRule
        Dim VRL As New VRList

        ConvertVcmdNew = Nothing
        ' Nothing becomes "" so the Trim calls further down can't fail.
        If Not RuleName Is Nothing Then
            RuleName = RuleName
        Else
            RuleName = ""
        End If

        If OldFormatIn Is Nothing Then Return Nothing
        If OldFormatIn = "" Then Return Nothing

        b2 = ""
        b1 = OldFormatIn.Replace(vbCrLf, " ")
        b2 = CleanText(b1)

        bl = Len(b2)
        For i1 = 1 To bl
            c1 = Asc(Mid(b2, i1, 1))
            If (c1 And 128) <> 0 Then
                c1 = c1 And Not 128
                Mid(b2, i1, 1) = Chr(c1)
            End If
        Next i1

        b2 = b2.Replace("|", " | ")
        b2 = b2.Replace(")", " )")
        b2 = b2.Replace("]", " ]")

        br = InStr(1, b2, "(")
        If br = 0 Then GoTo simcommand

        Do 'While br
            i = br
            Do 'While i

                er = InStr(i + 1, b2, ")")

                c2 = InStr(i + 1, b2, "(")
                If c2 < er And c2 > i Then
                    i = er + 1
                Else
                    Exit Do
                End If
            Loop While er <> 0

            ' Unlike ConvertVcmd, an unclosed group still yields a rule: control jumps to done
            ' with Rule empty, so only the MakeRule wrapping, the comment header and any lists
            ' from earlier groups remain.
            If er = 0 Then
                WriteMon("Error", "Voice command is missing closing parens "")"":" & vbCrLf & OldFormatIn, "", 0)

                GoTo done
            End If

            ' MakeListNew builds a named L rule for the group; the group text becomes its
            ' placeholder, e.g. "(on | off )" becomes "~lisths0!" when the counter is 0, and the
            ' list rule plus any RULELST sub-rules are appended to RuleList.
            VRL = MakeListNew(Mid(b2, br, er - br + 1), "")
            b2 = Mid(b2, 1, br - 1) & VRL.RuleIteration & Mid(b2, er + 1)
            VRR.RuleList &= VRL.Rule & VRL.RuleList

            br = InStr(br, b2, "(")

        Loop While br <> 0

        cVals = Split(b2, " ")
        rulevals = ""

        For i = 0 To UBound(cVals)
            ch1 = ""
            If IsNumeric(Mid(cVals(i), 1, 1)) Then
                ch1 = ConvertNumber(cVals(i))
                cVals(i) = ch1
            Else
                ch1 = FixRepeat(cVals(i), "*", "[0" & ChrW(36) & "]")
                ch1 = FixRepeat(ch1, "+", "[1" & ChrW(36) & "]")
                cVals(i) = FixOpt(ch1)
            End If
            rulevals &= " " & cVals(i)
        Next i
        ' FixLists runs before FixOpt here, the reverse of ConvertVcmd; "~lisths0!" becomes
        ' <RULEREF NAME="lisths0"/>.
        b2 = FixLists(rulevals.Trim)
        b2 = FixOpt(b2)

        VRR.Rule &= "<P>" & b2 & "</P>" & vbCrLf


        GoTo done

simcommand:

        'Simple command
        b2 = b2.Replace(")", "")
        ' The simple path calls no FixLists, so a "~" typed in the input stays as is.
        cVals = Split(b2, " ")

        rulevals = ""
        For i = 0 To UBound(cVals)
            ch1 = ""
            If IsNumeric(Mid(cVals(i), 1, 1)) Then
                ch1 = ConvertNumber(cVals(i))
                cVals(i) = ch1
            Else
                ch1 = FixRepeat(cVals(i), "*", "[0" & ChrW(36) & "]")
                ch1 = FixRepeat(ch1, "+", "[1" & ChrW(36) & "]")
                cVals(i) = FixOpt(ch1)
            End If
            rulevals &= " " & cVals(i)
        Next i
        b2 = rulevals.Trim
        b2 = FixOpt(b2)

        b2 = "<P>" & b2 & "</P>" & vbCrLf
        VRR.Rule &= b2


done:

        ' RuleCommand keeps the bare body, which survives when MakeRule rebuilds Rule below.
        VRR.RuleCommand = VRR.Rule

        If MakeRule Then
            VRR.Rule = ""


            ' An unnamed non-top-level rule gets a "RuleHS" name from the shared counter; an
            ' unnamed top-level rule keeps no name and is identified by RuleID alone (default -1).
            If RuleName.Trim = "" AndAlso Not TopLevel Then
                'If just putting this into a rule grammar, we don't want to make a rule for things that
                'can be cascaded, ie. (onn|on) (ververtd|verfd|teheras)
                RuleName = "RuleHS" & mLastListNum.ToString
                mLastListNum += 1
            End If

            ' Top-level rules carry ID and TOPLEVEL="ACTIVE"; in both branches each body line is
            ' indented by one tab by replacing every CRLF with CRLF plus tab.
            If TopLevel Then
                If RuleName.Trim = "" Then
                    VRR.Rule &= vbCrLf & "<RULE ID=""" & RuleID.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf
                Else
                    VRR.Rule &= vbCrLf & "<RULE NAME=""" & RuleName & """ ID=""" & RuleID.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf
                End If
                VRR.Rule &= vbTab
                VRR.Rule &= VRR.RuleCommand.Replace(vbCrLf, vbCrLf & vbTab)
                VRR.Rule &= vbCrLf & "</RULE>" & vbCrLf
            Else
                VRR.Rule &= vbCrLf & "<RULE NAME=""" & RuleName & """>" & vbCrLf
                VRR.Rule &= vbTab
                VRR.Rule &= VRR.RuleCommand.Replace(vbCrLf, vbCrLf & vbTab)
                VRR.Rule &= vbCrLf & "</RULE>" & vbCrLf
            End If
        End If

        ' The echo of the input is added after any wrapping, so it heads Rule in every case.
        VRR.Rule = vbCrLf & "<!-- Original: " & OldFormatIn & " -->" & vbCrLf & vbCrLf & VRR.Rule

        ConvertVcmdNew = VRR
    End Function

    ''' <summary>
    ''' Loops until InStr finds no CRLF, so the result holds none however many FindReplace replaces
    ''' per call; lone CR or LF remain. cmd is ByRef, so the caller's variable changes too.
    ''' </summary>
    Friend Function StripVBCRLF(ByRef cmd As String)
        Do While InStr(1, cmd, vbCrLf) <> 0
            cmd = FindReplace(cmd, vbCrLf, " ")
        Loop
        StripVBCRLF = cmd
    End Function


    Friend Function FixLists(ByVal cmdIn As String) As String

        'Take the form of:
        ' ~listname? and change it to form:
        ' <RULEREF NAME="LISTNAME"/>

        'take the form of:
        ' ~listname! and change it to form:
        ' </RULEREF>

        If cmdIn Is Nothing Then Return ""
        If cmdIn.Trim = "" Then Return ""

        Dim cmd As String
        cmd = cmdIn

        ' Each pass turns "~" into the RULEREF opening and, if a "!" exists, "!" into the closing
        ' quote and "/>", so "~lisths3!" becomes <RULEREF NAME="lisths3"/>. Blank or Nothing input
        ' returns "".
        Do While InStr(1, cmd, "~") <> 0
            cmd = FindReplace(cmd, "~", "<RULEREF NAME=""")
            If InStr(1, cmd, "!") > 0 Then cmd = FindReplace(cmd, "!", """/>")
        Loop
        Return cmd
    End Function


    Friend Function FixOpt(ByRef cmd1 As String) As String

        'Change in the form of:
        '[vanlig | vanlig noe] into form
        '<OPT> vanlig | vanlig noe </OPT>

        Dim cmd As String = ""

        cmd = cmd1
        ' Ends as soon as no "]" remains, leaving an unmatched "[" as typed; cmd1 is ByRef but
        ' only read.
        Do While InStr(1, cmd, "[") <> 0
            If InStr(1, cmd, "]") = 0 Then Exit Do

            cmd = FindReplace(cmd, "[", "<OPT>")
            cmd = FindReplace(cmd, "]", "</OPT>")

        Loop

        Return cmd

    End Function


    ''' <summary>
    ''' Rewrites repeat marks in a token: "*" becomes an OPT element with a MAX attribute, "+" a P
    ''' element, opening tag before the word and closing tag in place of the mark, looping until no
    ''' mark is left. A mark at position 1, or at 2 after "[", leaves the text unchanged.
    ''' </summary>
    Friend Function FixRepeat(ByVal cmd As String, ByVal ch As String, ByVal rep As String) As String

        ' Any run-time error skips to the next statement instead of being raised.
        On Error Resume Next

        Dim b1 As String = ""
        Dim b2 As String = ""
        Dim i As Integer
        Dim i2 As Integer
        Dim acmd As String = ""

        On Error Resume Next

Loop1:
        i = InStr(1, cmd, ch)

        If i <> 0 And i <> 1 Then
            If i = 2 Then
                If Mid(cmd, 1, 1) = "[" Then
                    GoTo done
                End If
            End If

            b1 = Mid(cmd, 1, i - 1)

            b2 = Mid(cmd, i + 1)

            If ch = "*" Then
                cmd = b1 & "</OPT>" & b2
            Else
                cmd = b1 & "</P>" & b2

            End If

            ' When the mark follows ">" (the word ends in a tag), the opening tag goes before the
            ' nearest "<" to its left; with none, the error is logged and "" returned.
            If Mid(cmd, i - 1, 1) = ">" Then
                For i2 = i - 2 To 1 Step -1
                    If Mid(cmd, i2, 1) = "<" Then GoTo add1
                Next i2

                acmd = ""
                WriteMon("Error", "Voice command is missing (: " & cmd, "", 0)

                Return acmd

add1:
                b1 = Mid(cmd, 1, i2 - 1)
                b2 = Mid(cmd, i2)
                If ch = "*" Then
                    cmd = b1 & "<OPT MAX=""100""> " & b2
                Else
                    cmd = b1 & "<P MAX=""99""> " & b2
                End If
            Else

                ' Otherwise the word starts after the nearest space, "|" or "["; with none the For
                ' loop leaves i2 at 0, putting the tag at the start. "go*" becomes "go</OPT>",
                ' then <OPT MAX="98"> go</OPT>.
                For i2 = i - 1 To 1 Step -1
                    If Mid(cmd, i2, 1) = " " Or Mid(cmd, i2, 1) = "|" Or Mid(cmd, i2, 1) = "[" Then
                        GoTo add2
                    End If
                Next i2

add2:

                b1 = Mid(cmd, 1, i2)
                b2 = Mid(cmd, i2 + 1)
                If ch = "*" Then
                    cmd = b1 & "<OPT MAX=""98""> " & b2
                Else
                    cmd = b1 & "<P MAX=""97""> " & b2
                End If
            End If
            ' Each pass consumes one mark, so the rescan ends.
            GoTo Loop1
        End If
done:
        Return cmd
    End Function


    Friend Function ConvertNumber(ByRef s1 As String) As String
        'String format:
        '   <P PROPNAME="Time Select" VALSTR="4"> four</P>
        '
        'Converted form:
        '   <P PROPNAME="TYPE_STRING" VALSTR="4"> four</P>
        '
        'Note PROPNAME is the final result for property name in the Event Trigger part and VALSTR is the value set in to this template value
        '   the text after the ">" is the voice input processed against the grammar
        Dim s2 As String = ""
        Dim b1, b2 As Boolean
        Dim i As Short
        Dim s3 As String = ""
        Dim d1 As String = ""
        Dim d2 As String = ""
        Dim d3 As String

        Try
            s2 = s1
            ' Any "th", as in "4th", sets the flag and is removed before digits are read.
            If InStr(1, s1, "th") <> 0 Then
                b1 = True
                s2 = FindReplace(s2, "th", "")
            End If

            ' A trailing "*" or "+" is dropped, so a number token gets no repeat element.
            If s1.EndsWith("*") Then
                s2 = Mid(s2, 1, Len(s2) - 1)
            End If

            If s1.EndsWith("+") Then
                s2 = Mid(s2, 1, Len(s2) - 1)
            End If

            ' A trailing "]" is removed and re-appended after the element, so the token still
            ' closes an option for FixOpt.
            If s1.EndsWith("]") Then
                b2 = True
                s2 = Mid(s2, 1, Len(s2) - 1)
            End If

            ' Digits collect in s3; a non-digit flushes the run through NumToWord and is then
            ' copied. "25" gives d2 = " " & " twenty  five".
            For i = 1 To Len(s2)
                d1 = Mid(s2, i, 1)
                If IsNumeric(d1) Then
                    s3 &= d1
                Else
                    If s3 <> "" Then
                        d2 &= NumToWord(CDec(s3)) & " "
                        s3 = ""
                    End If
                    d2 &= d1
                End If
            Next i

            If s3 <> "" Then
                d2 &= " " & NumToWord(CDec(s3))
            End If

            ' VALSTR holds the cleaned digits, the element text the words: "4" gives <P
            ' PROPNAME="TYPE_STRING" VALSTR="4">  four</P>.
            s2 = "<P PROPNAME=""TYPE_STRING"" VALSTR=""" & s2 & """>" & d2 & "</P>"

            If b1 Then
                s2 = s2 & "ith"
            End If

            If b2 Then s2 = s2 & "]"

            Return s2

        Catch ex As Exception
            ' Any failure, e.g. CDec overflowing on a very long digit run, is logged and returns
            ' "", emptying the token.
            WriteMon("Error", "Error in number format: " & s1 & vbCrLf, "", 0)
            Return ""
        End Try

    End Function ' ConvertNumber


    Friend Function MakeListNew(ByVal cmdIn As String, Optional ByVal ListName As String = "") As VRList

        '===========================================================================================================
        '
        'Takes list of: (aa|bb|cc dd)
        '
        'And converts it to:
        '
        '<Rule List>
        ' <Rule Name = "ListArtHS" >
        '     <P> some phrase </P>
        '     <P> rule list #2 </P>
        ' </Rule>
        ' <Rule Name = "ListArtHS2" >
        '     <P> aa </P>
        '     <P> bb </P>
        '     <P> cc </P>
        ' </Rule>
        '</Rule List>
        '
        '<Voice Command List>
        ' <RULEREF Name = "ListArtHS" />
        '</Voice Command List>
        '
        '===========================================================================================================

        Dim bl As Integer
        Dim lv As String = ""
        Dim cmd As String = ""
        Dim i As Integer
        Dim cmd1 As String = ""
        Dim cmdVals() As String
        Dim j As Short
        Dim b1 As Boolean
        Dim VRL As New VRList
        Dim TopLevelName As String = ""

        ' Errors are skipped rather than raised for the whole function.
        On Error Resume Next


        If ListName Is Nothing Then ListName = ""

        ' Without a name the list gets "lisths" plus the shared counter, which is then
        ' incremented.
        If ListName.Trim = "" Then
            TopLevelName = "lisths" & mLastListNum.ToString
            mLastListNum += 1
        Else
            TopLevelName = ListName
        End If

        VRL.ListNameTop = TopLevelName


        i = 0
        ' All parentheses become spaces and one ")" is appended, so only the last alternative
        ' carries the end marker, cut off below.
        cmdIn = cmdIn.Replace("(", " ")
        cmdIn = cmdIn.Trim
        cmdIn = cmdIn.Replace(")", " ")
        cmdIn = cmdIn.Trim & ")"

        Dim lst() As String = Split(cmdIn, "|")

        ' An alternative that is empty or just ")" ends the loop, dropping it and any after it;
        ' "(a|)" yields only "a".
        For Each s1 In lst

            lv = s1

            'If there was a problem processing this List, need to look at it manually.
            If lv = "" Or lv = ")" Then
                Exit For
            End If

            bl = InStr(1, lv, ")")

            If bl <> 0 Then lv = Mid(lv, 1, bl - 1)

            cmdVals = Split(lv, " ")
            lv = ""
            b1 = False
            ' Tokens are converted like ConvertVcmd's, except no FixOpt runs on them here.
            For j = 0 To UBound(cmdVals)
                If IsNumeric(Mid(cmdVals(j), 1, 1)) Then
                    cmdVals(j) = ConvertNumber(cmdVals(j))
                    b1 = True
                Else
                    cmdVals(j) = FixRepeat(cmdVals(j), "*", "[0" & ChrW(36) & "]")
                    cmdVals(j) = FixRepeat(cmdVals(j), "+", "[1" & ChrW(36) & "]")
                End If
                lv &= cmdVals(j) & " "
            Next j
            lv = "<P>" & lv.Trim & "</P>"

            ' An alternative containing a numeral becomes its own RULELST rule, referenced from
            ' the list, e.g. <RULEREF NAME="RULELST0"/>; plain alternatives go straight into the
            ' list.
            If b1 Then
                VRL.RuleCommand &= "<RULEREF NAME=""RULELST" & mLastListRuleNum.ToString & """/>" & vbCrLf

                VRL.RuleList &= "<RULE NAME=""RULELST" & mLastListRuleNum.ToString & """>" & vbCrLf & vbTab & lv & vbCrLf & "</RULE>" & vbCrLf & vbCrLf

                mLastListRuleNum += 1
            Else
                VRL.RuleCommand &= lv & vbCrLf

            End If

        Next s1

        ' The L element offers each alternative as a choice; RuleIteration "~name!" is the
        ' placeholder FixLists later turns into a reference.
        VRL.Rule &= vbCrLf & "<RULE NAME=""" & TopLevelName & """>" & vbCrLf
        VRL.Rule &= vbTab & "<L>" & vbCrLf & vbTab
        VRL.Rule &= VRL.RuleCommand.Replace(vbCrLf, vbCrLf & vbTab)
        VRL.Rule &= vbTab & "</L>" & vbCrLf
        VRL.Rule &= "</RULE>" & vbCrLf
        VRL.RuleIteration = "~" & TopLevelName & "!"

        Return VRL

    End Function


    ''' <summary>
    ''' Spells a whole number by peeling off groups from the largest scale down, naming each group's
    ''' count recursively, then tens and units. The 10^12 group is called "billion". 0 gives "zero
    ''' ", values above 1E+24 "Too big"; words carry leading and doubled spaces.
    ''' </summary>
    Friend Function NumToWord(ByRef numstring As Decimal) As String
        Dim Mil As Decimal
        Dim Hund As Decimal
        Dim K As Decimal
        Dim i As Decimal
        Dim Millions As String = ""
        Dim out As String = ""

        i = numstring

        If i = 0 Then
            NumToWord = "zero "
        ElseIf i > 1.0E+24 Then
            NumToWord = "Too big"
        Else

            ' The remainder is the quotient's fractional part times the divisor, so 1234 leaves
            ' 234 after " one thousand".
            If i >= 1000000000000.0 Then
                Mil = Int(CDec(i / 1000000000000.0))
                Millions = NumToWord(Mil)
                i = (i / 1000000000000.0 - Int(CDec(i / 1000000000000.0))) * 1000000000000.0
                If i = 0 Then
                    out = out & Millions & " billion"
                Else
                    out = out & Millions & " billion"
                End If
            End If

            If i >= 1000000.0 Then
                Mil = Int(CDec(i / 1000000.0))
                Millions = NumToWord(Mil)
                i = (i / 1000000.0 - Int(CDec(i / 1000000.0))) * 1000000.0
                If i = 0 Then
                    out = out & Millions & " million"
                Else
                    out = out & Millions & " million"
                End If
            End If

            If i >= 1000.0 Then
                K = Int(CDec(i / 1000.0))
                Millions = NumToWord(K)
                i = (i / 1000.0 - Int(CDec(i / 1000.0))) * 1000.0
                If i = 0 Then
                    out = out & Millions & " thousand"
                Else
                    out = out & Millions & " thousand"
                End If
            End If

            If i >= 100.0 Then
                Hund = Int(CDec(i / 100.0))
                Millions = NumToWord(Hund)
                i = (i / 100.0 - Int(CDec(i / 100.0))) * 100.0
                If i = 0 Then
                    out = out & Millions & " hundred"
                Else
                    out = out & Millions & " hundred"
                End If
            End If

            ' Tens from twenty up are named here and i keeps the units digit; 34 gives " thirty "
            ' and leaves 4.
            If i >= 20 Then
                Select Case Int(i / 10)
                    Case 2
                        out = out & " twenty "
                    Case 3
                        out = out & " thirty "
                    Case 4
                        out = out & " forty "
                    Case 5
                        out = out & " fifty "
                    Case 6
                        out = out & " sixty "
                    Case 7
                        out = out & " seventy "
                    Case 8
                        out = out & " eighty "
                    Case 9
                        out = out & " ninety "
                End Select

                i = (i / 10 - Int(i / 10)) * 10
            End If

            ' Values 1–19 arrive here, since the tens step runs only from 20; 1234 ends as " one
            ' thousand two hundred thirty  four".
            If i > 0 Then
                Select Case i
                    Case 1
                        out = out & " one"
                    Case 2
                        out = out & " two"
                    Case 3
                        out = out & " three"
                    Case 4
                        out = out & " four"
                    Case 5
                        out = out & " five"
                    Case 6
                        out = out & " six"
                    Case 7
                        out = out & " seven"
                    Case 8
                        out = out & " eight"
                    Case 9
                        out = out & " nine"
                    Case 10
                        out = out & " ten"
                    Case 11
                        out = out & " eleven"
                    Case 12
                        out = out & " twelve"
                    Case 13
                        out = out & " thirteen"
                    Case 14
                        out = out & " fourteen"
                    Case 15
                        out = out & " fifteen"
                    Case 16
                        out = out & " sixteen"
                    Case 17
                        out = out & " seventeen"
                    Case 18
                        out = out & " eighteen"
                    Case 19
                        out = out & " nineteen"
                End Select

                i = (i / 10 - Int(i / 10)) * 10
            End If

            Return out
        End If

    End Function

End Module
End Namespace
