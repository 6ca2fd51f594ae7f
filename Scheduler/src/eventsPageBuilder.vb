' Builds pieces of the event-editing web page: a toggle button whose image and tooltip show the
' editing mode, and a parser that splits an underscore-delimited control ID into the event, group,
' trigger or action references it encodes. The parser fills an EventWebControlInfo and tags it
' with an enumTAG; any field the ID lacks keeps -1 or an empty string. The two methods share no
' state.
#Region "Imports"

Imports System.Web
Imports System.Web.UI

Imports HomeSeerAPI
#End Region

Class eventsPageBuilder

    ''' <summary>
    ''' Returns the string Build produces for a button whose ID is id, sGroupID, an underscore and
    ''' bAdvanced as True or False; the ID is formed before bFromActions flips the flag, so it
    ''' carries the caller's value, not the mode shown.
    ''' </summary>
    Public Shared Function AddAdvancedButton(ByVal id As String, ByVal bAdvanced As Boolean, ByVal sGroupID As String, ByVal bFromActions As Boolean) As String


        Dim oButton As clsJQuery.jqButton = Nothing

        oButton = New clsJQuery.jqButton(id & sGroupID & "_" & bAdvanced.ToString, "", "Events", False)

        ' From actions the meaning inverts: bAdvanced False gives the advanced image and the
        ' "Advanced Options are Available" tooltip, while True gives the basic image and the
        ' standard-mode tooltip.
        If bFromActions Then bAdvanced = Not bAdvanced

        If bAdvanced Then
            oButton.imagePathNormal = "\images\HomeSeer\ui\advanced.png"
            If bFromActions Then
                oButton.toolTip = "Advanced Options are Available, Click to Enable"
            Else
                oButton.toolTip = "Advanced Editing Mode is Enabled"
            End If
        Else
            oButton.imagePathNormal = "\images\HomeSeer\ui\basic.png"
            oButton.toolTip = "Standard Editing Mode is Enabled"
        End If

        AddAdvancedButton = oButton.Build

    End Function


    ''' <summary>
    ''' Parses an ID such as "ev_G1_T2_45_x". The first part is the name, G sets
    ''' EventTriggerGroupID, L sets GroupID, T, C and A set TriggerORActionID, a bare number sets
    ''' EvRef, and other parts join Additional. That example gives Name_or_ID "ev",
    ''' EventTriggerGroupID 1, TriggerORActionID 2, EvRef 45, Additional "x" and TrigActGroup
    ''' Trigger.
    ''' </summary>
    Friend Overloads Shared Function Util_Get_Control_Info(
            ByVal sIN As String
        ) As EventWebControlInfo
        Dim retMsg As EventWebControlInfo
        Dim sParts() As String
        Dim icount As Integer
        Dim s As String
        ' Assigning Nothing resets the whole structure before the -1 sentinels are set, so an
        ' absent part can be told apart from a real zero.
        retMsg = Nothing
        retMsg.EventTriggerGroupID = -1
        retMsg.GroupID = -1
        retMsg.EvRef = -1
        retMsg.Name_or_ID = ""
        retMsg.TriggerORActionID = -1
        retMsg.Decoded = False
        retMsg.Additional = ""
        retMsg.TrigActGroup = enumTAG.Unknown
        If StringIsNullOrEmpty(sIN) Then
            Return retMsg
        End If
        ' Input without an underscore returns with Decoded still False.
        If Not sIN.Contains("_") Then
            Return retMsg
        End If
        sParts = sIN.Split("_"c)


        If sParts Is Nothing Then
            Return retMsg
        End If
        If sParts.Length < 1 Then
            Return retMsg
        End If
        If sParts.Length = 1 Then
            retMsg.Name_or_ID = sParts(0).Trim
            retMsg.Decoded = True
            Return retMsg
        End If

        For icount = 0 To sParts.Length - 1
            ' Empty parts from doubled or trailing underscores are skipped.
            If StringIsNullOrEmpty(sParts(icount)) Then Continue For
            If icount = 0 Then
                'this should be the name or id
                retMsg.Name_or_ID = sParts(0).Trim
                Continue For
            End If
            If sParts(icount).Trim = "ID" Then
                'this is id
                Continue For
            End If
            ' Each prefix check ends the part, so a part such as "Garage", whose remainder is not
            ' numeric, is dropped rather than added to Additional. When several prefixed parts
            ' appear, the last one decides TrigActGroup.
            If sParts(icount).Trim.StartsWith("G") Then
                s = sParts(icount).Substring(1).Trim
                If IsNumeric(s) Then
                    ' Val returns a Double and Convert.ToInt32 rounds it to even, so "G2.5" gives
                    ' 2, and a value beyond Int32 range throws an OverflowException.
                    retMsg.EventTriggerGroupID = Convert.ToInt32(Val(s))
                    retMsg.TrigActGroup = enumTAG.Trigger
                End If
                Continue For
            End If
            If sParts(icount).Trim.StartsWith("L") Then 'L for logic - for groups
                s = sParts(icount).Substring(1).Trim
                If IsNumeric(s) Then
                    retMsg.GroupID = Convert.ToInt32(Val(s))
                    retMsg.TrigActGroup = enumTAG.Group
                End If
                Continue For
            End If
            If sParts(icount).Trim.StartsWith("T") Then
                s = sParts(icount).Substring(1).Trim
                If IsNumeric(s) Then
                    retMsg.TriggerORActionID = Convert.ToInt32(Val(s))
                    retMsg.TrigActGroup = enumTAG.Trigger
                End If
                Continue For
            End If

            If sParts(icount).Trim.StartsWith("C") Then
                s = sParts(icount).Substring(1).Trim
                If IsNumeric(s) Then
                    retMsg.TriggerORActionID = Convert.ToInt32(Val(s))
                    retMsg.TrigActGroup = enumTAG.ActionCondition
                End If
                Continue For
            End If


            If sParts(icount).Trim.StartsWith("A") Then
                s = sParts(icount).Substring(1).Trim
                If IsNumeric(s) Then
                    retMsg.TriggerORActionID = Convert.ToInt32(Val(s))
                    retMsg.TrigActGroup = enumTAG.Action
                End If
                Continue For
            End If
            If sParts(icount).Trim.StartsWith("Z") Then Continue For
            If sParts(icount).Trim.StartsWith("P") Then Continue For
            ' If several bare numbers appear, the last one becomes EvRef.
            If IsNumeric(sParts(icount).Trim) Then
                retMsg.EvRef = Convert.ToInt32(Val(sParts(icount).Trim))
                Continue For
            End If
            If String.IsNullOrEmpty(retMsg.Additional) Then
                retMsg.Additional = sParts(icount).Trim
            Else
                retMsg.Additional &= "_" & sParts(icount).Trim
            End If

        Next
        ' Decoded means the ID was split, even if only the name was found.
        retMsg.Decoded = True
        Return retMsg
    End Function

    ''' <summary>Defines an EventWebControlInfo structure that can be used to load or retrieve data from a web control.</summary>
    Public Structure EventWebControlInfo

        Dim EventTriggerGroupID As Integer
        Dim GroupID As Integer
        Dim EvRef As Integer
        Dim Name_or_ID As String
        Dim TriggerORActionID As Integer
        Dim Decoded As Boolean
        ''' <summary>
        ''' Unrecognised parts are rejoined here with underscores, in their original order.
        ''' </summary>
        Dim Additional As String
        Dim TrigActGroup As enumTAG

    End Structure

    ''' <summary>
    ''' Records which prefix last set a field: G and T both give Trigger, and Unknown remains when
    ''' none matched.
    ''' </summary>
    Public Enum enumTAG
        Unknown = 0
        Trigger = 1
        Action = 2
        Group = 3
        ActionCondition = 4
    End Enum

End Class
