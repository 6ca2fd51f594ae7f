' Tests whether the moon is in one chosen phase on a given date, as a condition for a scheduled
' event. The chosen phase is kept as an integer subtype from 1 to 8, matching enumMOON_PHASE.
' SubTriggerName and FormatUI turn that subtype into display text. TriggerConfigured checks the
' range and records the result in a bit-flag field. TriggerTrue gets the phase text for a date
' from Global_Utils.Moon_Real and compares it with the text expected for the subtype.
Namespace Classes
<System.Serializable()>
Public Class EvTrig_MOON_PHASE
    Implements EvTrig_BASE

    ''' <summary>
    ''' Kept out of JSON. Both the getter and the setter turn Nothing into "", so callers never
    ''' receive Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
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
    Private mvarMessage As String = ""
    ''' <summary>
    ''' Selected phase, expected to be 1 to 8 as in enumMOON_PHASE. The default of 0 means no phase
    ''' is chosen yet, and TriggerConfigured reports that as False.
    ''' </summary>
    Private mvarTriggerSubType As Integer
    Private mvarCondition As Boolean
    Private mvarTriggerGroupID As Short
    Private mvarRef As Integer
    ''' <summary>
    ''' Bit flags of evTrigMISC, read and changed through Misc, Misc_Set and Misc_Clear.
    ''' </summary>
    Private mvarTrigMISC As UInteger

    ''' <summary>
    ''' We provide a Has Triggers subroutine that returns false if no triggers are
    ''' required by this event trigger - appropraite when the EvTrig is not intentions
    ''' and a state but merely a condition test
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            ' Returns True whatever TriggerNumber is passed.
            Return True
        End Get
    End Property

    <System.Serializable()>
    Public Enum enumMOON_PHASE
        a_WANING_CRESCENT = 1
        b_LAST_QUARTER = 2
        c_WANING_GIBBOUS = 3
        d_FULL_MOON = 4
        e_WAXING_GIBBOUS = 5
        f_FIRST_QUARTER = 6
        g_WAXING_CRESCENT = 7
        h_NEW_MOON = 8
    End Enum

    ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            ' This trigger needs no subtriggers of its own; it is only a condition test.
            Return False
        End Get
    End Property

    Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
        Get
            Return mvarTriggerSubType
        End Get
        Set(value As Integer)
            mvarTriggerSubType = value
        End Set
    End Property

    ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            ' Equals the eight members of enumMOON_PHASE, which are the values TriggerConfigured
            ' accepts.
            Return 8
        End Get
    End Property
    ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
        Get
            ' Passing -1 makes the indexed overload fall back to the stored subtype.
            Return Me.SubTriggerName(-1)
        End Get
    End Property
    ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            Dim index As Integer

            ' Any negative argument uses the stored subtype. For example, SubTriggerName(3)
            ' returns "Waning Gibbous", while SubTriggerName(-1) with a stored subtype of 0 falls
            ' to Case Else and returns "".
            If iSubTrig < 0 Then
                index = mvarTriggerSubType
            Else
                index = iSubTrig
            End If

            Select Case index
                Case enumMOON_PHASE.a_WANING_CRESCENT : Return "Waning Crescent"
                Case enumMOON_PHASE.b_LAST_QUARTER : Return "Last Quarter"
                Case enumMOON_PHASE.c_WANING_GIBBOUS : Return "Waning Gibbous"
                ' These are display labels only. TriggerTrue compares against its own strings,
                ' which are "Full Moon" and "New Moon" for these two phases.
                Case enumMOON_PHASE.d_FULL_MOON : Return "Full"
                Case enumMOON_PHASE.e_WAXING_GIBBOUS : Return "Waxing Gibbous"
                Case enumMOON_PHASE.f_FIRST_QUARTER : Return "First Quarter"
                Case enumMOON_PHASE.g_WAXING_CRESCENT : Return "Waxing Crescent"
                Case enumMOON_PHASE.h_NEW_MOON : Return "New"

                Case Else : Return ""
            End Select
        End Get

    End Property
    ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            Dim b As Boolean = True

            Select Case mvarTriggerSubType
                ' Values outside 1 to 8 are rejected. For example, a subtype of 0 or 9 gives
                ' False.
                Case Is < 1, Is > 8 : b = False
            End Select

            ' Reading this property has a side effect: it sets or clears TRIGGER_CONFIGURED in
            ' mvarTrigMISC, so the flag matches the last check made.
            If b = True Then
                Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
            Else
                Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
            End If

            Return b

        End Get
    End Property
    ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
        Get
            Return "The Moon phase is..."
        End Get
    End Property
    ''' <summary>
    ''' Omitted from JSON when the value is 0, and filled with 0 when it is absent on load.
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate), System.ComponentModel.DefaultValue(0)>
    Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
        Get
            Return mvarTriggerGroupID
        End Get
        Set(value As Short)
            mvarTriggerGroupID = value
        End Set
    End Property
    Property evRef As Integer Implements EvTrig_BASE.evRef
        Get
            Return mvarRef
        End Get
        Set(value As Integer)
            mvarRef = value
        End Set
    End Property
    ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
        Get
            Return TRIGGER_TYPE.TYPE_MOON_PHASE
        End Get
    End Property

    ''' <summary>
    ''' Not serialized, so after a JSON load the flags start at 0 until they are set again, for
    ''' example by reading TriggerConfigured.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property iTrigMisc As UInt32 Implements EvTrig_BASE.iTrigMisc
        Get
            Return mvarTrigMISC
        End Get
        Set(value As UInt32)
            mvarTrigMISC = value
        End Set
    End Property
    Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
        ' True when any bit of CheckMisc is set in the field. For example, a mask of 6 (bits 2 and
        ' 4) against a field of 2 returns True, because one shared bit is enough.
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        End If
        Return False
    End Function
    Public Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        mvarTrigMISC = (mvarTrigMISC Or Misc)
    End Sub
    Public Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        ' And Not clears only the bits given in Misc and leaves every other flag as it was.
        mvarTrigMISC = (mvarTrigMISC And Not Misc)
    End Sub

    Friend Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        ' The Moon phase is x
        Return ""
    End Function
    Friend Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        Return ""
    End Function

    ''' <summary>
    ''' Builds one sentence from the stored subtype. A subtype outside 1 to 8 yields "The moon's
    ''' phase is (Error, undefined)".
    ''' </summary>
    Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Dim sb As New System.Text.StringBuilder

        Try

            sb.Append("The moon's phase is ")
            Select Case mvarTriggerSubType
                Case enumMOON_PHASE.a_WANING_CRESCENT : sb.Append("Waning Crescent")
                Case enumMOON_PHASE.b_LAST_QUARTER : sb.Append("Last Quarter")
                Case enumMOON_PHASE.c_WANING_GIBBOUS : sb.Append("Waning Gibbous")
                Case enumMOON_PHASE.d_FULL_MOON : sb.Append("Full")
                Case enumMOON_PHASE.e_WAXING_GIBBOUS : sb.Append("Waxing Gibbous")
                Case enumMOON_PHASE.f_FIRST_QUARTER : sb.Append("First Quarter")
                Case enumMOON_PHASE.g_WAXING_CRESCENT : sb.Append("Waxing Crescent")
                Case enumMOON_PHASE.h_NEW_MOON : sb.Append("New")
                Case Else : sb.Append("(Error, undefined)")
            End Select

        Catch ex As Exception

        End Try

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Defaults to False, and is left out of JSON while it is False.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)>
    <Newtonsoft.Json.JsonPropertyAttribute(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Property Condition As Boolean Implements EvTrig_BASE.Condition
        Get
            Return mvarCondition
        End Get
        Set(value As Boolean)
            mvarCondition = value
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the moon's phase on TrigDate matches the stored subtype. An undefined subtype
    ''' returns False before Moon_Real is called. Otherwise, the phase text from Moon_Real decides
    ''' the result.
    ''' </summary>
    Public Function TriggerTrue(TrigDate As Date) As Boolean

        Dim rise As Date
        Dim set1 As Date
        Dim illum As Integer
        Dim phase As String = ""

        Dim iSubTrigger As enumMOON_PHASE = CType(mvarTriggerSubType, enumMOON_PHASE)

        ' IsDefined rejects values outside 1 to 8, such as an unconfigured 0, so Moon_Real is not
        ' called for them.
        If Not System.Enum.IsDefined(GetType(enumMOON_PHASE), iSubTrigger) Then Return False

        ' Of the values Moon_Real fills, only phase is read in the comparisons below.
        Global_Utils.Moon_Real(TrigDate, rise, set1, illum, phase)

        Select Case iSubTrigger
            Case enumMOON_PHASE.a_WANING_CRESCENT
                ' Trimming and uppercasing both sides makes the match ignore case and surrounding
                ' spaces. For example, " waning crescent " matches.
                If phase.Trim.ToUpper = "Waning Crescent".ToUpper Then
                    Return True
                Else
                    Return False
                End If

            Case enumMOON_PHASE.b_LAST_QUARTER
                If phase.Trim.ToUpper = "Last Quarter".ToUpper Then
                    Return True
                Else
                    Return False
                End If

            Case enumMOON_PHASE.c_WANING_GIBBOUS
                If phase.Trim.ToUpper = "Waning Gibbous".ToUpper Then
                    Return True
                Else
                    Return False
                End If

            Case enumMOON_PHASE.d_FULL_MOON
                ' Here the expected text is "Full Moon", and below it is "New Moon", not the
                ' shorter labels used by SubTriggerName and FormatUI.
                If phase.Trim.ToUpper = "Full Moon".ToUpper Then
                    Return True
                Else
                    Return False
                End If

            Case enumMOON_PHASE.e_WAXING_GIBBOUS
                If phase.Trim.ToUpper = "Waxing Gibbous".ToUpper Then
                    Return True
                Else
                    Return False
                End If

            Case enumMOON_PHASE.f_FIRST_QUARTER
                If phase.Trim.ToUpper = "First Quarter".ToUpper Then
                    Return True
                Else
                    Return False
                End If

            Case enumMOON_PHASE.g_WAXING_CRESCENT
                If phase.Trim.ToUpper = "Waxing Crescent".ToUpper Then
                    Return True
                Else
                    Return False
                End If

            Case enumMOON_PHASE.h_NEW_MOON
                If phase.Trim.ToUpper = "New Moon".ToUpper Then
                    Return True
                Else
                    Return False
                End If

        End Select

        Return False

    End Function


End Class
End Namespace
