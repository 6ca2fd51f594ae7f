' Implements a date and day condition for events: the subtype stored through TriggerSubType picks
' one of twelve checks, and the public mvar fields hold that check's settings. BuildUI renders
' HTML controls whose IDs are a fixed control name plus the sUnique suffix. ProcessPostUI decodes
' the posted form by those same names back into the fields. FormatUI turns the fields into a
' plain-text sentence, TriggerConfigured validates them and mirrors the result into the
' TRIGGER_CONFIGURED flag, and TriggerTrue evaluates the condition. Setting TriggerSubType resets
' the fields the new subtype does not use, so the subtype has to be assigned before its settings
' or they are wiped.
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports System.ComponentModel
Imports System.Text
Imports System.Globalization

Namespace Classes
    ''' <summary>
    ''' Trigger The current date is...
    ''' </summary>
    <Serializable()>
    Public Class EvTrig_DATE_DAY
        Implements EvTrig_BASE

#Region "Constructors"
        ''' <summary>
        ''' Parameterless constructor; every setting comes from the field initializers, so a new
        ''' instance has the selections at -1, mvarHSDOW at 0, mvarCompare at AT (0), an empty date
        ''' list and subtype 0, which matches no enumDATE_Subtrigger member.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "Base Code (Unique for each trigger class)"
        ''' <summary>
        ''' Backing text for UIMessage; the getter and setter both coerce Nothing to an empty
        ''' string, so readers of UIMessage never receive Nothing.
        ''' </summary>
        Private mvarMessage As String = ""
        ''' <summary>
        ''' Kept out of JSON, so after deserialization the message is whatever the field initializer
        ''' gives, an empty string.
        ''' </summary>
        <JsonIgnore()>
        Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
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

        ''' <summary>
        ''' Reports True for every TriggerNumber; the argument is not consulted.
        ''' </summary>
        Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns False whatever the settings are.
        ''' </summary>
        Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Holds the enumDATE_Subtrigger number (1 to 12) that every Select Case in this class
        ''' switches on; 0 and other unknown numbers make TriggerConfigured and TriggerTrue return
        ''' False and SubTriggerName return an empty string.
        ''' </summary>
        Private mvarTriggerSubType As Integer
        ''' <summary>
        ''' Assigning a subtype also resets the fields the new subtype does not use. SPECIFIC_DAY
        ''' keeps mvarHSMonth and mvarDayType, AMOUNT_LEFT keeps mvarNumberLeft and mvarCompare,
        ''' DAY_WEEK_NUMBER keeps mvarNumberOf and mvarCompare, DAYS_BETWEEN keeps mvarBetweenType
        ''' and mvarCompare. No case touches mvarHSDOW, mvarNumValue, mvarDates or the two date-pair
        ''' strings, so those survive a subtype change.
        ''' </summary>
        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(ByVal Value As Integer)
                ' The value is stored before the reset; a number that matches no Case below is
                ' still stored and leaves every other field as it was.
                mvarTriggerSubType = Value

                'Clear the selections
                Select Case Value
                    Case enumDATE_Subtrigger.DATE_IS
                        mvarHSMonth = -1
                        mvarEvenOddType = -1
                        mvarDayType = -1
                        mvarNumberLeft = -1
                        mvarNumberOf = -1
                        mvarBetweenType = -1
                        ' Nothing converts to 0 for an enum, which is enumDATE_Compare.AT, so
                        ' DATE_IS ends with an AT comparison that passes the IsDefined check in
                        ' TriggerConfigured.
                        mvarCompare = Nothing

                    ' DATE_BEFORE and DATE_AFTER preset the comparison to match the subtype;
                    ' BuildUI shows only a date picker for them, so nothing else sets mvarCompare
                    ' for these two.
                    Case enumDATE_Subtrigger.DATE_BEFORE
                        mvarHSMonth = -1
                        mvarEvenOddType = -1
                        mvarDayType = -1
                        mvarNumberLeft = -1
                        mvarNumberOf = -1
                        mvarBetweenType = -1
                        mvarCompare = enumDATE_Compare.BEFORE

                    Case enumDATE_Subtrigger.DATE_AFTER
                        mvarHSMonth = -1
                        mvarEvenOddType = -1
                        mvarDayType = -1
                        mvarNumberLeft = -1
                        mvarNumberOf = -1
                        mvarBetweenType = -1
                        mvarCompare = enumDATE_Compare.AFTER

                    ' DOW clears every other selection, including the comparison (-1); its
                    ' TriggerConfigured branch only looks at mvarHSDOW.
                    Case enumDATE_Subtrigger.DOW
                        mvarHSMonth = -1
                        mvarEvenOddType = -1
                        mvarDayType = -1
                        mvarNumberLeft = -1
                        mvarNumberOf = -1
                        mvarBetweenType = -1
                        mvarCompare = -1

                    ' SPECIFIC_DAY leaves mvarHSMonth and mvarDayType in place because its three
                    ' drop lists (ordinal, day, month) edit them together with mvarHSDOW.
                    Case enumDATE_Subtrigger.SPECIFIC_DAY
                        mvarEvenOddType = -1
                        mvarNumberLeft = -1
                        mvarNumberOf = -1
                        mvarBetweenType = -1
                        mvarCompare = -1

                    Case enumDATE_Subtrigger.MONTH_EVEN
                        mvarHSMonth = -1
                        ' The four even/odd subtypes record their kind in mvarEvenOddType;
                        ' TriggerTrue switches on that field, not on the subtype number, so it
                        ' must stay in step with the subtype.
                        mvarEvenOddType = enumDAY_EVENODD_TYPE.MONTH_EVEN
                        mvarDayType = -1
                        mvarNumberLeft = -1
                        mvarNumberOf = -1
                        mvarBetweenType = -1
                        mvarCompare = -1

                    Case enumDATE_Subtrigger.MONTH_ODD
                        mvarHSMonth = -1
                        mvarEvenOddType = enumDAY_EVENODD_TYPE.MONTH_ODD
                        mvarDayType = -1
                        mvarNumberLeft = -1
                        mvarNumberOf = -1
                        mvarBetweenType = -1
                        mvarCompare = -1

                    Case enumDATE_Subtrigger.YEAR_EVEN
                        mvarHSMonth = -1
                        mvarEvenOddType = enumDAY_EVENODD_TYPE.YEAR_EVEN
                        mvarDayType = -1
                        mvarNumberLeft = -1
                        mvarNumberOf = -1
                        mvarBetweenType = -1
                        mvarCompare = -1

                    Case enumDATE_Subtrigger.YEAR_ODD
                        mvarHSMonth = -1
                        mvarEvenOddType = enumDAY_EVENODD_TYPE.YEAR_ODD
                        mvarDayType = -1
                        mvarNumberLeft = -1
                        mvarNumberOf = -1
                        mvarBetweenType = -1
                        mvarCompare = -1

                    ' AMOUNT_LEFT keeps mvarNumberLeft and mvarCompare, which its period list and
                    ' comparison list edit; mvarNumValue is also kept because no case resets it.
                    Case enumDATE_Subtrigger.AMOUNT_LEFT
                        mvarHSMonth = -1
                        mvarEvenOddType = -1
                        mvarDayType = -1
                        mvarBetweenType = -1
                        mvarNumberOf = -1

                    ' DAY_WEEK_NUMBER keeps mvarNumberOf and mvarCompare and clears the
                    ' AMOUNT_LEFT period, since both subtypes share the comparison and
                    ' mvarNumValue.
                    Case enumDATE_Subtrigger.DAY_WEEK_NUMBER
                        mvarHSMonth = -1
                        mvarEvenOddType = -1
                        mvarDayType = -1
                        mvarBetweenType = -1
                        mvarNumberLeft = -1

                    ' DAYS_BETWEEN keeps mvarBetweenType and mvarCompare; the start and end
                    ' strings are not cleared either.
                    Case enumDATE_Subtrigger.DAYS_BETWEEN
                        mvarHSMonth = -1
                        mvarEvenOddType = -1
                        mvarDayType = -1
                        mvarNumberLeft = -1
                        mvarNumberOf = -1

                End Select
            End Set
        End Property

        ''' <summary> 
        ''' The number of subtriggers this trigger currently has. 
        ''' </summary> 
        Public ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                ' Fixed at 12, the count of enumDATE_Subtrigger members DATE_IS (1) through
                ' DAYS_BETWEEN (12).
                Return 12
            End Get
        End Property

        ''' <summary> 
        ''' Get the name of the current subtrigger. 
        ''' </summary> 
        Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                ' Delegates with -1 so the overload below falls back to the stored subtype.
                Return SubTriggerName(-1)
            End Get
        End Property

        ''' <summary> 
        ''' Get the name of the specified subtrigger, or of the current subtrigger 
        ''' if iSubTrig is less than 0. 
        ''' </summary> 
        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                ' A negative iSubTrig selects the stored subtype; zero or a positive number is
                ' looked up as given, e.g. 5 returns the SPECIFIC_DAY text whatever subtype is
                ' stored.
                Dim TSub As Integer
                If iSubTrig < 0 Then
                    TSub = mvarTriggerSubType
                Else
                    TSub = iSubTrig
                End If

                Select Case TSub
                    Case enumDATE_Subtrigger.DATE_IS
                        Return "The Date is..."
                    Case enumDATE_Subtrigger.DATE_BEFORE
                        Return "The Date is Before..."
                    Case enumDATE_Subtrigger.DATE_AFTER
                        Return "The Date is After..."
                    Case enumDATE_Subtrigger.DOW
                        Return "The Day is..."
                    Case enumDATE_Subtrigger.SPECIFIC_DAY
                        Return "The Date is a Specific Day of the Week of the Month."
                    Case enumDATE_Subtrigger.MONTH_EVEN
                        Return "The Date is an Even day of the Month."
                    Case enumDATE_Subtrigger.MONTH_ODD
                        Return "The Date is an Odd day of the Month."
                    Case enumDATE_Subtrigger.YEAR_EVEN
                        Return "The Date is an Even day of the Year."
                    Case enumDATE_Subtrigger.YEAR_ODD
                        Return "The Date is an Odd day of the Year."
                    Case enumDATE_Subtrigger.AMOUNT_LEFT
                        Return "The Number of Days or Weeks Left in the Month or Year are..."
                    Case enumDATE_Subtrigger.DAY_WEEK_NUMBER
                        Return "The Day or Week Number of the Year is..."
                    Case enumDATE_Subtrigger.DAYS_BETWEEN
                        Return "The Number of Weekend Days or Weekdays Between Two Dates is..."
                    ' Numbers outside 1 to 12, including the initial subtype 0, yield an empty
                    ' name.
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary> 
        ''' Whether or not this trigger's conditions have been fully configured. 
        ''' </summary> 
        Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                ' Starts True and each failed check clears it; there is no early exit, so the
                ' result is the AND of every check for the subtype.
                Dim bRet As Boolean = True

                Select Case mvarTriggerSubType
                    Case enumDATE_Subtrigger.DATE_IS
                        ' IsDefined accepts only 0, 1 or 2; the -1 that other subtypes' resets
                        ' leave in mvarCompare fails here.
                        If Not [Enum].IsDefined(GetType(Scheduler.Classes.EvTrig_DATE_DAY.enumDATE_Compare), mvarCompare) Then
                            bRet = False
                        End If
                        ' Only the number of stored strings is checked; the strings are not
                        ' parsed, so a list holding only unreadable dates still counts as
                        ' configured.
                        If mvarDates Is Nothing Then
                            bRet = False
                        ElseIf mvarDates.Count < 1 Then
                            bRet = False
                        End If

                    ' Only the count is tested for these two; the comparison was preset by the
                    ' TriggerSubType setter.
                    Case enumDATE_Subtrigger.DATE_BEFORE, enumDATE_Subtrigger.DATE_AFTER
                        If Not [Enum].IsDefined(GetType(Scheduler.Classes.EvTrig_DATE_DAY.enumDATE_Compare), mvarCompare) Then
                            bRet = False
                        End If
                        If mvarDates.Count = 0 Then bRet = False

                    ' DOW needs at least one of the seven day bits; see ValidHSDay.
                    Case enumDATE_Subtrigger.DOW
                        If Not ValidHSDay(mvarHSDOW) Then
                            bRet = False
                        End If

                    ' SPECIFIC_DAY needs a day, an ordinal and a month value from 0 to 12, where
                    ' 12 is Any_Month.
                    Case enumDATE_Subtrigger.SPECIFIC_DAY
                        If Not ValidHSDay(mvarHSDOW) Then
                            bRet = False
                        End If
                        If Not [Enum].IsDefined(GetType(enumDAY_IS_TYPE), mvarDayType) Then
                            bRet = False
                        End If
                        If Not [Enum].IsDefined(GetType(enumHSMonth), mvarHSMonth) Then
                            bRet = False
                        End If

                    ' The even/odd subtypes carry no settings of their own, so they always count
                    ' as configured.
                    Case enumDATE_Subtrigger.MONTH_EVEN, enumDATE_Subtrigger.MONTH_ODD, enumDATE_Subtrigger.YEAR_EVEN, enumDATE_Subtrigger.YEAR_ODD
                        'nothing to do here

                    Case enumDATE_Subtrigger.AMOUNT_LEFT
                        ' The amount must lie in 0 to 366 whatever period is chosen; ProcessPostUI
                        ' applies the tighter per-period limits (52 weeks, 31 days) when the value
                        ' is posted.
                        If Not [Enum].IsDefined(GetType(Scheduler.Classes.EvTrig_DATE_DAY.enumD_W_LEFT_M_Y), mvarNumberLeft) Then
                            bRet = False
                        End If
                        If Not [Enum].IsDefined(GetType(Scheduler.Classes.EvTrig_DATE_DAY.enumDATE_Compare), mvarCompare) Then
                            bRet = False
                        End If
                        If mvarNumValue < 0 Then bRet = False
                        If mvarNumValue > 366 Then bRet = False

                    Case enumDATE_Subtrigger.DAY_WEEK_NUMBER
                        If Not [Enum].IsDefined(GetType(enumNUMBER_of_M_Y), mvarNumberOf) Then
                            bRet = False
                        End If
                        If Not [Enum].IsDefined(GetType(enumDATE_Compare), mvarCompare) Then
                            bRet = False
                        End If
                        If mvarNumValue < 0 Then bRet = False
                        If mvarNumValue > 366 Then bRet = False

                    ' Requires a valid weekday/weekend choice, a comparison, a non-negative amount
                    ' and two non-empty date strings; unlike the other numeric subtypes there is
                    ' no upper limit on the amount here.
                    Case enumDATE_Subtrigger.DAYS_BETWEEN
                        If Not [Enum].IsDefined(GetType(enumDAYS_BETWEEN), mvarBetweenType) Then
                            bRet = False
                        End If
                        If Not [Enum].IsDefined(GetType(enumDATE_Compare), mvarCompare) Then
                            bRet = False
                        End If
                        If mvarNumValue < 0 Then bRet = False
                        If StringIsNullOrEmpty(mvarBetween_Start) Then bRet = False
                        If StringIsNullOrEmpty(mvarBetween_End) Then bRet = False


                        ' Failed parses fall back to sentinels, MaxValue for the start and
                        ' MinValue for the end, so either failure also makes the end-after-start
                        ' test below fail.
                        Dim dt As Date = System.DateTime.MaxValue
                        Try
                            dt = System.DateTime.Parse(DateStringReplaceWildcards(mvarBetween_Start.Trim()))
                        Catch ex As Exception
                            dt = System.DateTime.MaxValue
                        End Try
                        Dim dte As Date = Date.MinValue
                        Try
                            dte = System.DateTime.Parse(DateStringReplaceWildcards(mvarBetween_End.Trim()))
                        Catch ex As Exception
                            dte = System.DateTime.MinValue
                        End Try
                        ' Besides the sentinel checks, the end must be strictly later than the
                        ' start; e.g. start and end on the same day gives dte = dt and the trigger
                        ' is unconfigured.
                        If dt = Date.MaxValue Then bRet = False
                        If dte = Date.MinValue Then bRet = False
                        'the end date must be after the start date
                        If dte <= dt Then
                            bRet = False
                        End If

                    ' Subtype 0 and any other unknown number are unconfigured.
                    Case Else
                        bRet = False
                End Select


                ' Reading this property has a side effect: it sets or clears TRIGGER_CONFIGURED in
                ' mvarTrigMISC, so Misc(TRIGGER_CONFIGURED) reflects the fields as they were at
                ' the last read.
                If bRet Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If

                Return bRet
            End Get
        End Property
        ''' <summary>
        ''' True when at least one of the seven single-day bits is set; each group test also implies
        ''' set day bits, so the result reduces to (intHSDOW And 127) &lt;&gt; 0. E.g. 96 passes, 4
        ''' passes, 0 fails, 128 fails, and -1 passes because all its bits are set.
        ''' </summary>
        Private Function ValidHSDay(ByVal intHSDOW As Integer) As Boolean
            Dim bRet As Boolean
            If (intHSDOW And HSDAY.All_Days) = HSDAY.All_Days Then
                bRet = True
            ElseIf (intHSDOW And HSDAY.Weekends) = HSDAY.Weekends Then
                bRet = True
            ElseIf (intHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                bRet = True
            ElseIf (intHSDOW And HSDAY.Sunday) = HSDAY.Sunday Then
                bRet = True
            ElseIf (intHSDOW And HSDAY.Monday) = HSDAY.Monday Then
                bRet = True
            ElseIf (intHSDOW And HSDAY.Tuesday) = HSDAY.Tuesday Then
                bRet = True
            ElseIf (intHSDOW And HSDAY.Wednesday) = HSDAY.Wednesday Then
                bRet = True
            ElseIf (intHSDOW And HSDAY.Thursday) = HSDAY.Thursday Then
                bRet = True
            ElseIf (intHSDOW And HSDAY.Friday) = HSDAY.Friday Then
                bRet = True
            ElseIf (intHSDOW And HSDAY.Saturday) = HSDAY.Saturday Then
                bRet = True
            Else
                bRet = False
            End If
            Return bRet
        End Function
        ''' <summary>
        ''' Fixed display name for the trigger as a whole; SubTriggerName gives the per-subtype
        ''' text.
        ''' </summary>
        Public ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
            Get
                Return "The Date or Day is..."
            End Get
        End Property
        ''' <summary>
        ''' Group identifier stored with the trigger; ProcessPostUI accepts posted controls only
        ''' when their decoded group ID equals this value.
        ''' </summary>
        Private mvarTriggerGroupID As Int16

        ''' <summary>
        ''' DefaultValue(0) with IgnoreAndPopulate makes the JSON serializer omit the value when it
        ''' is 0 and fill in 0 when the property is absent on read.
        ''' </summary>
        <DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID() As Int16 Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal Value As Int16)
                ' Needs to be set before ProcessPostUI runs, or the group filter there rejects
                ' every posted control.
                mvarTriggerGroupID = Value
            End Set
        End Property

        ' ***** "Ref" value code *****
        Private mvarRef As Integer
        ''' <summary>
        ''' The getter returns through the property name, the older Visual Basic form of Return
        ''' mvarRef.
        ''' </summary>
        Public Property evRef() As Integer Implements EvTrig_BASE.evRef
            Get
                evRef = mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property

        ''' <summary>
        ''' Always TYPE_DATE_DAY, independent of the subtype.
        ''' </summary>
        Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_DATE_DAY
            End Get
        End Property

        ''' <summary>
        ''' Bit set of evTrigMISC flags, read and changed through Misc, Misc_Set and Misc_Clear.
        ''' </summary>
        Private mvarTrigMISC As UInt32
        ''' <summary>
        ''' Kept out of JSON, so a deserialized trigger starts with no flags; TRIGGER_CONFIGURED
        ''' comes back once TriggerConfigured is read.
        ''' </summary>
        <JsonIgnore()>
        Public Property iTrigMisc() As UInt32 Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal Value As UInt32)
                mvarTrigMISC = Value
            End Set
        End Property
        ''' <summary>
        ''' Not validated.  Returns What the Misc property combined with the mask indicates.
        ''' </summary>
        ''' <param name="CheckMisc"></param>
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            ' ANDs the stored bits with the mask and reports whether anything overlaps, so a mask
            ' with several bits is True when any one of them is set. E.g. stored 5 and mask 4
            ' gives 4, which is not 0, hence True.
            Misc = If((mvarTrigMISC And CheckMisc) <> Nothing, True, False)
        End Function
        ''' <summary>
        ''' Not validated.  Turns one of the Misc properties on or off (based on the index) 
        ''' </summary>
        ''' <param name="Misc"></param>
        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            ' ORs the mask into the stored bits and leaves the others, e.g. 1 Or 4 = 5.
            mvarTrigMISC = CUInt(mvarTrigMISC Or Misc)
        End Sub
        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            ' Clears just the mask bits, e.g. 5 And Not 4 = 1.
            mvarTrigMISC = CUInt(mvarTrigMISC And Not Misc)
        End Sub

        ''' <summary>
        ''' Builds the HTML for the current subtype. Each control ID is a fixed name plus sUnique,
        ''' and ProcessPostUI later recognises those fixed names, so renaming a control here without
        ''' changing its Case there stops its value from being saved.
        ''' </summary>
        Friend Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Dim sb As New StringBuilder
            ' Any exception ends rendering silently; the text appended up to that point is still
            ' returned. The helpers return Nothing for a blank sUnique, so Build on their result
            ' would throw here.
            Try
                Select Case mvarTriggerSubType
                    Case enumDATE_Subtrigger.DATE_IS, enumDATE_Subtrigger.DATE_BEFORE, enumDATE_Subtrigger.DATE_AFTER
                        ' One multi-date picker serves all three date comparisons; the comparison
                        ' itself comes from the preset made in TriggerSubType.
                        sb.Append(Select_SingleDates(sUnique))

                    Case enumDATE_Subtrigger.DOW
                        ' A negative day mask is turned into 127 (all seven bits) in the field
                        ' itself, so such a DOW condition renders with All Days checked; a mask of
                        ' 0 is left as is and renders with nothing checked.
                        If mvarHSDOW < 0 Then mvarHSDOW = &H7F
                        sb.Append(Select_HSDay(sUnique))

                    ' Renders as a sentence, e.g. 'Today is the [ordinal][day] of [month]', with
                    ' the three drop lists in place of the brackets.
                    Case enumDATE_Subtrigger.SPECIFIC_DAY
                        sb.Append("Today is the ")
                        sb.Append(Select_DayType(sUnique).Build())
                        sb.Append(Select_SingleHSDay(sUnique).Build())
                        sb.Append(" of ")
                        sb.Append(Select_Month(sUnique).Build())

                    ' These subtypes need no settings, so they add nothing and BuildUI returns an
                    ' empty string.
                    Case enumDATE_Subtrigger.MONTH_EVEN, enumDATE_Subtrigger.MONTH_ODD, enumDATE_Subtrigger.YEAR_EVEN, enumDATE_Subtrigger.YEAR_ODD
                        'DOES NOT NEED UI ELEMENTS

                    Case enumDATE_Subtrigger.AMOUNT_LEFT
                        ' Sentence form 'The [period] [comparison] [number]'; the comparison list
                        ' maps 'is', 'is less than' and 'is more than' to AT, BEFORE and AFTER.
                        sb.Append("The ")
                        sb.Append(Select_NumberLeftType(sUnique).Build())
                        sb.Append(" ")
                        sb.Append(Select_DateCompareType2(sUnique).Build())
                        sb.Append(" ")
                        ' AmountLeft, AmountOf and AmountBetween all show mvarNumValue, the one
                        ' number shared by the three numeric subtypes; a new instance shows -1
                        ' there.
                        Dim t As New clsJQuery.jqTextBox("AmountLeft" & sUnique, "text", mvarNumValue.ToString(), "Events", 2, True)
                        sb.Append(t.Build())

                    Case enumDATE_Subtrigger.DAY_WEEK_NUMBER
                        sb.Append("The ")
                        sb.Append(Select_NumberOfType(sUnique).Build())
                        sb.Append(" ")
                        sb.Append(Select_DateCompareType2(sUnique).Build())
                        sb.Append(" ")
                        Dim t As New clsJQuery.jqTextBox("AmountOf" & sUnique, "text", mvarNumValue.ToString(), "Events", 2, True)
                        sb.Append(t.Build())

                    ' Sentence form 'The number of [weekdays|weekend days] between [start] and
                    ' [end] [comparison] [number]'.
                    Case enumDATE_Subtrigger.DAYS_BETWEEN
                        sb.Append("The number of ")
                        sb.Append(Select_DaysBetweenType(sUnique).Build())
                        sb.Append(" between ")
                        ' Select_DatePairs already returns markup, so it is appended without a
                        ' Build call.
                        sb.Append(Select_DatePairs(sUnique))
                        sb.Append(" ")
                        sb.Append(Select_DateCompareType2(sUnique).Build())
                        sb.Append(" ")
                        Dim t As New clsJQuery.jqTextBox("AmountBetween" & sUnique, "text", mvarNumValue.ToString(), "Events", 2, True)
                        sb.Append(t.Build())

                    ' An unknown subtype returns an empty string immediately.
                    Case Else
                        Return ""
                End Select
            Catch ex As Exception
            End Try
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Accepts the encoded Web_UI information for this trigger and decodes/saves it to the current instance of this Trigger object.
        ''' </summary>
        ''' <param name="Data">The string containing the web UI control information generated by the BuildUI method.</param>
        ''' <param name="TriggerID">The TriggerID is passed for triggers with multiple subtriggers because they need this to properly decode the control IDs.  
        ''' This may tell you which trigger instance is calling it but this is not guaranteed to work.</param>
        ''' <returns>Returns a success/error message in the event of a decoding error or empty string indicating success.  
        ''' This message may or may not be displayed to the end user.</returns>
        ''' <remarks>This is used and could be important in multi-instance trigger logic.</remarks>
        Public Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            ' Empty posted data is treated as nothing to change and reported as success.
            If StringIsNullOrEmpty(Data) Then
                Return ""
            End If

            Dim retMsg As New System.Text.StringBuilder
            Dim objNVC As Specialized.NameValueCollection = Nothing
            Dim sKeyName As String
            Dim sKeyValue As String
            Dim objCtrlInfo As eventsPageBuilder.EventWebControlInfo
            ' Several dates are joined with a comma unless the current culture's date separator is
            ' itself a comma, in which case '!' is used; Select_SingleDates gives its picker the
            ' same delimiter, so this split matches it.
            Dim sDateDelim As String = ","

            If DateTimeFormatInfo.CurrentInfo.DateSeparator = "," Then
                sDateDelim = "!"
            End If

            Try
                ' The posted body is decoded as a URL query string into name/value pairs; a body
                ' that yields no pairs is also success.
                objNVC = System.Web.HttpUtility.ParseQueryString(Data)
                If objNVC Is Nothing OrElse objNVC.Count <= 0 Then Return ""
                For idx As Integer = 0 To objNVC.Count - 1
                    sKeyName = objNVC.GetKey(idx)
                    sKeyValue = objNVC(sKeyName).Trim()

                    ' Unnamed keys and the 'id' key carry no control value for this trigger and
                    ' are skipped before decoding.
                    If StringIsNullOrEmpty(sKeyName) Then Continue For
                    If sKeyName.Trim() = "id" Then Continue For


                    ' Splits the posted key back into its parts; keys that do not decode are
                    ' ignored.
                    objCtrlInfo = eventsPageBuilder.Util_Get_Control_Info(sKeyName.Trim())

                    'The decoded control ID holds the TriggerGroupID and the trigger number of the owner,
                    'and the original name of the wrapped control.
                    If Not objCtrlInfo.Decoded Then Continue For
                    ' Only controls of this trigger group and this TriggerID are applied, so
                    ' values posted for other triggers in the same form are ignored.
                    If objCtrlInfo.EventTriggerGroupID <> mvarTriggerGroupID Then Continue For
                    If objCtrlInfo.TriggerORActionID <> TriggerID Then Continue For

                    ' Name_or_ID is the fixed control name that BuildUI joined to sUnique; any
                    ' name not listed below is ignored.
                    Select Case objCtrlInfo.Name_or_ID
                        ' Checkbox values arrive as 'checked' or 'unchecked', compared
                        ' case-insensitively; any other value leaves the mask unchanged.
                        Case "HSDayAllDays"
                            Select Case sKeyValue.Trim().ToLower()
                                Case "checked"
                                    ' All Days replaces the whole mask: checked gives 127,
                                    ' unchecked gives 0 and drops every other day.
                                    mvarHSDOW = HSDAY.All_Days
                                Case "unchecked"
                                    mvarHSDOW = 0
                            End Select
                        Case "HSDayWeekends"
                            Select Case sKeyValue.Trim().ToLower()
                                Case "checked"
                                    ' Weekends (96) is exactly the Saturday (32) and Sunday (64)
                                    ' bits, so checked ends with both set and unchecked with
                                    ' neither. E.g. 33 (Monday and Saturday) checked becomes 97,
                                    ' unchecked becomes 1.
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Saturday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Sunday
                                    mvarHSDOW = mvarHSDOW Or HSDAY.Weekends
                                Case "unchecked"
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Saturday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Sunday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Weekends
                            End Select
                        Case "HSDayWeekdays"
                            Select Case sKeyValue.Trim().ToLower()
                                Case "checked"
                                    ' Weekdays (31) is exactly the Monday through Friday bits;
                                    ' checked ends with all five set, unchecked with none. E.g. 5
                                    ' (Monday and Wednesday) checked becomes 31, unchecked becomes
                                    ' 0.
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Monday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Tuesday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Wednesday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Thursday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Friday
                                    mvarHSDOW = mvarHSDOW Or HSDAY.Weekdays

                                Case "unchecked"
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Monday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Tuesday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Wednesday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Thursday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Friday
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Weekdays
                            End Select
                        ' Sunday and Saturday toggle their own bit with no group test, so a later
                        ' Weekends post in the same loop can still override them.
                        Case "HSDaySunday"
                            Select Case sKeyValue.Trim().ToLower()
                                Case "checked"
                                    mvarHSDOW = mvarHSDOW Or HSDAY.Sunday
                                Case "unchecked"
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Sunday
                            End Select
                        Case "HSDayMonday"
                            Select Case sKeyValue.Trim().ToLower()
                                Case "checked"
                                    ' When all five weekday bits are already set, the single-day
                                    ' checkbox neither sets nor clears Monday, leaving the group
                                    ' to the Weekdays checkbox; e.g. mask 31 with Monday unchecked
                                    ' stays 31, while mask 3 with Monday unchecked becomes 2.
                                    ' Tuesday through Friday follow the same rule.
                                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                        'nothing to do
                                    Else
                                        mvarHSDOW = mvarHSDOW Or HSDAY.Monday
                                    End If
                                Case "unchecked"
                                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                        'nothing to do
                                    Else
                                        mvarHSDOW = mvarHSDOW And Not HSDAY.Monday
                                    End If
                            End Select
                        Case "HSDayTuesday"
                            Select Case sKeyValue.Trim().ToLower()
                                Case "checked"
                                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                        'nothing to do
                                    Else
                                        mvarHSDOW = mvarHSDOW Or HSDAY.Tuesday
                                    End If
                                Case "unchecked"
                                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                        'nothing to do
                                    Else
                                        mvarHSDOW = mvarHSDOW And Not HSDAY.Tuesday
                                    End If
                            End Select
                        Case "HSDayWednesday"
                            Select Case sKeyValue.Trim().ToLower()
                                Case "checked"
                                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                        'nothing to do
                                    Else
                                        mvarHSDOW = mvarHSDOW Or HSDAY.Wednesday
                                    End If
                                Case "unchecked"
                                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                        'nothing to do
                                    Else
                                        mvarHSDOW = mvarHSDOW And Not HSDAY.Wednesday
                                    End If
                            End Select
                        Case "HSDayThursday"
                            Select Case sKeyValue.Trim().ToLower()
                                Case "checked"
                                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                        'nothing to do
                                    Else
                                        mvarHSDOW = mvarHSDOW Or HSDAY.Thursday
                                    End If
                                Case "unchecked"
                                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                        'nothing to do
                                    Else
                                        mvarHSDOW = mvarHSDOW And Not HSDAY.Thursday
                                    End If
                            End Select
                        Case "HSDayFriday"
                            Select Case sKeyValue.Trim().ToLower()
                                Case "checked"
                                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                        'nothing to do
                                    Else
                                        mvarHSDOW = mvarHSDOW Or HSDAY.Friday
                                    End If
                                Case "unchecked"
                                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                        'nothing to do
                                    Else
                                        mvarHSDOW = mvarHSDOW And Not HSDAY.Friday
                                    End If
                            End Select
                        Case "HSDaySaturday"
                            Select Case sKeyValue.Trim().ToLower()
                                Case "checked"
                                    mvarHSDOW = mvarHSDOW Or HSDAY.Saturday
                                Case "unchecked"
                                    mvarHSDOW = mvarHSDOW And Not HSDAY.Saturday
                            End Select

                        Case "SingleHSDay"
                            ' The single-day list replaces the whole mask with one day value (1,
                            ' 2, 4, ... 64) or -1 from '(Select Day)'; Val yields 0 for text that
                            ' does not start with a number.
                            mvarHSDOW = Val(sKeyValue.Trim())

                        Case "MonthName"
                            ' Month values are 0 to 12 as Select_Month posts them; -1 from
                            ' '(Select)' is stored and later fails IsDefined in TriggerConfigured.
                            mvarHSMonth = CType(Val(sKeyValue.Trim()), enumHSMonth)
                        Case "DayType"
                            mvarDayType = CType(Val(sKeyValue.Trim()), enumDAY_IS_TYPE)

                        ' The posted period is stored even when it is not defined; only a message
                        ' is added for the user.
                        Case "NumberLeftType" 'Days left in the month/year, weeks left in the year
                            mvarNumberLeft = CType(Val(sKeyValue.Trim()), enumD_W_LEFT_M_Y)
                            If Not [Enum].IsDefined(GetType(enumD_W_LEFT_M_Y), mvarNumberLeft) Then
                                retMsg.Append("Please select a valid time period type.")
                            End If
                        ' The allowed range depends on mvarNumberLeft, so it is the period set
                        ' before this key is reached (earlier in this loop or stored before) that
                        ' decides the limit. Out of range restores the previous number and adds a
                        ' message; e.g. WEEKS_LEFT with 60 is refused, 30 is kept. With no valid
                        ' period (-1) no range is applied.
                        Case "AmountLeft"
                            Dim oldValue As Integer
                            oldValue = mvarNumValue
                            mvarNumValue = Val(sKeyValue.Trim())
                            Select Case mvarNumberLeft
                                Case enumD_W_LEFT_M_Y.WEEKS_LEFT
                                    If mvarNumValue > 52 Or mvarNumValue < 0 Then
                                        mvarNumValue = oldValue
                                        retMsg.Append("The number of weeks left must be in the range of 0 to 52 inclusive.")
                                    End If
                                Case enumD_W_LEFT_M_Y.DAYS_LEFT_YEAR
                                    If mvarNumValue > 366 Or mvarNumValue < 0 Then
                                        mvarNumValue = oldValue
                                        retMsg.Append("The number of days left must be in the range of 0 to 366 inclusive.")
                                    End If
                                Case enumD_W_LEFT_M_Y.DAYS_LEFT_MONTH
                                    If mvarNumValue > 31 Or mvarNumValue < 0 Then
                                        mvarNumValue = oldValue
                                        retMsg.Append("The number of days left must be in the range of 0 to 31 inclusive.")
                                    End If
                            End Select

                        ' Same pattern as AmountLeft, keyed on mvarNumberOf: weeks 0 to 52, day of
                        ' year 0 to 366, day of month 0 to 31, and no limit while the period is
                        ' unset.
                        Case "AmountOf" 'Day of the year, day of the month, week of the year
                            Dim oldValue As Integer
                            oldValue = mvarNumValue
                            mvarNumValue = Val(sKeyValue.Trim())
                            Select Case mvarNumberOf
                                Case enumNUMBER_of_M_Y.WEEK_OF_YEAR_IS
                                    If mvarNumValue > 52 Or mvarNumValue < 0 Then
                                        mvarNumValue = oldValue
                                        retMsg.Append("The number of the week must be in the range of 0 to 52 inclusive.")
                                    End If
                                Case enumNUMBER_of_M_Y.DAY_OF_YEAR_IS
                                    If mvarNumValue > 366 Or mvarNumValue < 0 Then
                                        mvarNumValue = oldValue
                                        retMsg.Append("The day of the year must be in the range of 0 to 366 inclusive.")
                                    End If
                                Case enumNUMBER_of_M_Y.DAY_OF_MONTH_IS
                                    If mvarNumValue > 31 Or mvarNumValue < 0 Then
                                        mvarNumValue = oldValue
                                        retMsg.Append("The day of the month must be in the range of 0 to 31 inclusive.")
                                    End If
                            End Select
                        ' The comparison list posts 0, 1 or 2; -1 from '(Select)' is still stored
                        ' but produces a message.
                        Case "DateCompareType2" 'When applicable...
                            'Decode enumDATE_Compare from the HTTP UI ctrl id in sKeyName
                            mvarCompare = CType(Val(sKeyValue.Trim()), enumDATE_Compare)
                            If Not [Enum].IsDefined(GetType(enumDATE_Compare), mvarCompare) Then
                                retMsg.Append("Please select a valid date comparison type.")
                            End If
                        Case "NumberOfType" 'Day of the year, day of the month, week of the year
                            mvarNumberOf = CType(Val(sKeyValue.Trim()), enumNUMBER_of_M_Y)
                            If Not [Enum].IsDefined(GetType(enumNUMBER_of_M_Y), mvarNumberOf) Then
                                retMsg.Append("Please select a valid time period type.")
                            End If
                        ' Weekdays post 1 and weekend days 2; anything else is stored and flagged.
                        Case "DaysBetweenType" 'Weekdays and weekend days
                            mvarBetweenType = CType(Val(sKeyValue.Trim()), enumDAYS_BETWEEN)
                            If Not [Enum].IsDefined(GetType(enumDAYS_BETWEEN), mvarBetweenType) Then
                                retMsg.Append("Please select weekdays or weekend days.")
                            End If
                        ' The pair strings are stored as trimmed raw text; wildcards and parsing
                        ' are dealt with later by TriggerConfigured and TriggerTrue.
                        Case "DatePairStart"
                            mvarBetween_Start = sKeyValue.Trim()
                        Case "DatePairEnd"
                            mvarBetween_End = sKeyValue.Trim()
                        ' Limits are 260 weekdays and 104 weekend days; a value outside them
                        ' restores the previous number, e.g. 105 weekend days is refused. With no
                        ' between-type set no limit applies.
                        Case "AmountBetween"
                            Dim oldValue As Integer
                            oldValue = mvarNumValue
                            mvarNumValue = Val(sKeyValue.Trim())
                            Select Case mvarBetweenType
                                Case enumDAYS_BETWEEN.WEEKDAYS_BETWEEN
                                    If mvarNumValue > 260 Or mvarNumValue < 0 Then
                                        mvarNumValue = oldValue
                                        retMsg.Append("The number of weekdays must be in the range of 0 to 260 inclusive.")
                                    End If
                                Case enumDAYS_BETWEEN.WEEKEND_DAYS_BETWEEN
                                    If mvarNumValue > 104 Or mvarNumValue < 0 Then
                                        mvarNumValue = oldValue
                                        retMsg.Append("The number of weekend days must be in the range of 0 to 104 inclusive.")
                                    End If
                            End Select

                        ' The date list is replaced by the split, trimmed, non-empty pieces of the
                        ' posted text; a conversion failure only adds a message and processing
                        ' continues.
                        Case "SingleDates"
                            Try
                                Me.DateString_to_Dates(sKeyValue, sDateDelim)
                            Catch ex As Exception
                                retMsg.Append("The string of dates failed to be converted.  Dates=" & sKeyValue & ", Exception=" & ex.Message)
                            End Try
                    End Select

                Next

            Catch ex As Exception
                ' An exception while looping stops the remaining keys; assignments already made
                ' stay in the fields.
                retMsg.Append("The posted values failed to be processed.  Exception=" & ex.Message)
            End Try
            ' Empty means success; otherwise the messages are joined with no separator between
            ' them.
            Return retMsg.ToString()
        End Function

        ''' <summary>
        ''' Returns the UI information for a selected/configured instance of this Trigger in plain text (text only - no HTML).
        ''' </summary>
        ''' <returns>A string describing the configured condition.</returns>
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            ' Describes the current settings in one sentence; for DOW it also rewrites mvarHSDOW
            ' in place, so calling it can change state.
            Dim sb As New StringBuilder
            Try
                Select Case mvarTriggerSubType
                    Case enumDATE_Subtrigger.DATE_IS
                        sb.Append("The date is ")
                        ' No dates gives a placeholder; a single date uses the space-joined form,
                        ' which for one entry is just that date; several dates are joined with '
                        ' or ', e.g. 'The date is 1/1 or 2/1'. Both calls also trim the stored
                        ' entries and drop empty ones.
                        If mvarDates.Count < 1 Then
                            sb.Append("(Not Yet Set)")
                        ElseIf mvarDates.Count = 1 Then
                            sb.Append(Dates_to_DateString)
                        Else
                            sb.Append(Dates_to_DateString(" or "))
                        End If

                    Case enumDATE_Subtrigger.DATE_BEFORE
                        sb.Append("The date is before ")
                        If mvarDates.Count < 1 Then
                            sb.Append("(Not Yet Set)")
                        ElseIf mvarDates.Count = 1 Then
                            sb.Append(Dates_to_DateString)
                        Else
                            sb.Append(Dates_to_DateString(" or "))
                        End If

                    Case enumDATE_Subtrigger.DATE_AFTER
                        sb.Append("The date is after ")
                        If mvarDates.Count < 1 Then
                            sb.Append("(Not Yet Set)")
                        ElseIf mvarDates.Count = 1 Then
                            sb.Append(Dates_to_DateString)
                        Else
                            sb.Append(Dates_to_DateString(" or "))
                        End If

                    Case enumDATE_Subtrigger.DOW
                        'make sure 'Everyday' is selected properly, in case something external has changed the selections
                        If ((mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends And (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays) Then
                            ' Any value with all seven low bits set is reduced to exactly 127,
                            ' e.g. 255 becomes 127.
                            mvarHSDOW = HSDAY.All_Days
                        End If
                        'make sure that weekend days properly represent the selections
                        If ((mvarHSDOW And HSDAY.Sunday) = HSDAY.Sunday And (mvarHSDOW And HSDAY.Saturday) = HSDAY.Saturday) Then
                            ' Clears Saturday and Sunday and then sets Weekends, whose value is
                            ' those same two bits; e.g. 97 (Monday, Saturday, Sunday) becomes 1
                            ' and then 97 again.
                            mvarHSDOW = mvarHSDOW And Not HSDAY.Sunday
                            mvarHSDOW = mvarHSDOW And Not HSDAY.Saturday
                            mvarHSDOW = mvarHSDOW Or HSDAY.Weekends
                        End If
                        ' The weekday group is handled the same way: the five single bits are
                        ' cleared and Weekdays (31) sets those same bits again.
                        If ((mvarHSDOW And HSDAY.Monday) = HSDAY.Monday And (mvarHSDOW And HSDAY.Tuesday) = HSDAY.Tuesday And (mvarHSDOW And HSDAY.Wednesday) = HSDAY.Wednesday And (mvarHSDOW And HSDAY.Thursday) = HSDAY.Thursday And (mvarHSDOW And HSDAY.Friday) = HSDAY.Friday) Then
                            mvarHSDOW = mvarHSDOW And Not HSDAY.Monday
                            mvarHSDOW = mvarHSDOW And Not HSDAY.Tuesday
                            mvarHSDOW = mvarHSDOW And Not HSDAY.Wednesday
                            mvarHSDOW = mvarHSDOW And Not HSDAY.Thursday
                            mvarHSDOW = mvarHSDOW And Not HSDAY.Friday
                            mvarHSDOW = mvarHSDOW Or HSDAY.Weekdays
                        End If
                        ' DayNames is Sunday-first in .NET, index 0 Sunday through 6 Saturday,
                        ' which is why Sunday uses sDays(0) and Saturday sDays(6) below; the names
                        ' follow the current culture.
                        Dim sDays As String() = DateTimeFormatInfo.CurrentInfo.DayNames
                        Dim sbDow As New StringBuilder
                        Dim bAppended As Boolean = False

                        ' -1 reports an unset mask and 0 an empty selection; any positive mask
                        ' builds a list of group and day names.
                        If mvarHSDOW < 0 Then
                            sb.Append("The day of the week is (Not Set)")
                        ElseIf mvarHSDOW = 0 Then
                            sb.Append("The day of the week is NONE SELECTED (Condition is never true.)")
                        Else
                            ' Group names come first: Everyday for all seven bits, otherwise
                            ' Weekend days and/or Weekdays; single names are added only for days
                            ' whose group is not fully set. E.g. 97 gives 'Weekend days, Monday'.
                            If (mvarHSDOW And HSDAY.All_Days) = HSDAY.All_Days Then
                                sbDow.Append("Everyday")
                                bAppended = True
                            ElseIf (mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends Or (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                If (mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends Then
                                    If bAppended Then sbDow.Append(", ")
                                    sbDow.Append("Weekend days")
                                    bAppended = True
                                End If
                                If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                    If bAppended Then sbDow.Append(", ")
                                    sbDow.Append("Weekdays")
                                    bAppended = True
                                End If
                            End If

                            If (mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends And (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                                'everyday
                            Else
                                If (mvarHSDOW And HSDAY.Weekends) <> HSDAY.Weekends Then
                                    If (mvarHSDOW And HSDAY.Sunday) = HSDAY.Sunday Then
                                        If bAppended Then sbDow.Append(", ")
                                        sbDow.Append(sDays(0))
                                        bAppended = True
                                    End If
                                End If
                                If (mvarHSDOW And HSDAY.Weekdays) <> HSDAY.Weekdays Then
                                    If (mvarHSDOW And HSDAY.Monday) = HSDAY.Monday Then
                                        If bAppended Then sbDow.Append(", ")
                                        sbDow.Append(sDays(1))
                                        bAppended = True
                                    End If
                                    If (mvarHSDOW And HSDAY.Tuesday) = HSDAY.Tuesday Then
                                        If bAppended Then sbDow.Append(", ")
                                        sbDow.Append(sDays(2))
                                        bAppended = True
                                    End If
                                    If (mvarHSDOW And HSDAY.Wednesday) = HSDAY.Wednesday Then
                                        If bAppended Then sbDow.Append(", ")
                                        sbDow.Append(sDays(3))
                                        bAppended = True
                                    End If
                                    If (mvarHSDOW And HSDAY.Thursday) = HSDAY.Thursday Then
                                        If bAppended Then sbDow.Append(", ")
                                        sbDow.Append(sDays(4))
                                        bAppended = True
                                    End If
                                    If (mvarHSDOW And HSDAY.Friday) = HSDAY.Friday Then
                                        If bAppended Then sbDow.Append(", ")
                                        sbDow.Append(sDays(5))
                                        bAppended = True
                                    End If
                                End If

                                If (mvarHSDOW And HSDAY.Weekends) <> HSDAY.Weekends Then
                                    If (mvarHSDOW And HSDAY.Saturday) = HSDAY.Saturday Then
                                        If bAppended Then sbDow.Append(", ")
                                        sbDow.Append(sDays(6))
                                        bAppended = True
                                    End If
                                End If

                            End If
                        End If
                        ' Plural wording is chosen when the list has a comma or any group name; a
                        ' single plain day uses 'is', e.g. mask 4 in an English culture gives 'The
                        ' day of the week is Wednesday'.
                        If sbDow.ToString().Contains(",") Or sbDow.ToString().Contains("Weekend") Or sbDow.ToString().Contains("Weekdays") Or sbDow.ToString().Contains("Everyday") Then
                            sb.Append("The days of the week are: " & sbDow.ToString())
                        Else
                            sb.Append("The day of the week is " & sbDow.ToString())
                        End If

                    ' SPECIFIC_DAY text is built from three lookups that each keep '(Invalid
                    ' Selection)' unless their field matches a value exactly.
                    Case enumDATE_Subtrigger.SPECIFIC_DAY
                        Dim sDayType As String = "(Invalid Selection)"
                        Dim sDayofWeek As String = "(Invalid Selection)"
                        Dim sonMonth As String = "(Invalid Selection)"

                        Select Case mvarDayType
                            Case enumDAY_IS_TYPE.FIRST : sDayType = "First"
                            Case enumDAY_IS_TYPE.SECOND : sDayType = "Second"
                            Case enumDAY_IS_TYPE.THIRD : sDayType = "Third"
                            Case enumDAY_IS_TYPE.FOURTH : sDayType = "Fourth"
                            Case enumDAY_IS_TYPE.FIFTH : sDayType = "Fifth"
                            Case enumDAY_IS_TYPE.LAST : sDayType = "Last"
                        End Select

                        Dim sDays As String() = DateTimeFormatInfo.CurrentInfo.DayNames
                        ' Only a single-day value matches; a mask with several bits, e.g. 31 or
                        ' 96, keeps the placeholder text.
                        Select Case mvarHSDOW
                            Case HSDAY.Sunday : sDayofWeek = sDays(0)
                            Case HSDAY.Monday : sDayofWeek = sDays(1)
                            Case HSDAY.Tuesday : sDayofWeek = sDays(2)
                            Case HSDAY.Wednesday : sDayofWeek = sDays(3)
                            Case HSDAY.Thursday : sDayofWeek = sDays(4)
                            Case HSDAY.Friday : sDayofWeek = sDays(5)
                            Case HSDAY.Saturday : sDayofWeek = sDays(6)
                        End Select

                        ' MonthNames index 0 is January, lining up with enumHSMonth's 0-based
                        ' values; Any_Month (12) gets fixed text instead.
                        Dim sMonths As String() = DateTimeFormatInfo.CurrentInfo.MonthNames
                        Select Case mvarHSMonth
                            Case enumHSMonth.January : sonMonth = sMonths(0)
                            Case enumHSMonth.February : sonMonth = sMonths(1)
                            Case enumHSMonth.March : sonMonth = sMonths(2)
                            Case enumHSMonth.April : sonMonth = sMonths(3)
                            Case enumHSMonth.May : sonMonth = sMonths(4)
                            Case enumHSMonth.June : sonMonth = sMonths(5)
                            Case enumHSMonth.July : sonMonth = sMonths(6)
                            Case enumHSMonth.August : sonMonth = sMonths(7)
                            Case enumHSMonth.September : sonMonth = sMonths(8)
                            Case enumHSMonth.October : sonMonth = sMonths(9)
                            Case enumHSMonth.November : sonMonth = sMonths(10)
                            Case enumHSMonth.December : sonMonth = sMonths(11)
                            Case enumHSMonth.Any_Month : sonMonth = "Any Month"
                        End Select
                        sb.Append("The date is the ")
                        sb.Append(sDayType)
                        sb.Append(" ")
                        sb.Append(sDayofWeek)
                        sb.Append(" of ")
                        sb.Append(sonMonth)
                    Case enumDATE_Subtrigger.MONTH_EVEN
                        sb.Append("The date is an EVEN day of the MONTH.")

                    Case enumDATE_Subtrigger.MONTH_ODD
                        sb.Append("The date is an ODD day of the MONTH.")

                    Case enumDATE_Subtrigger.YEAR_EVEN
                        sb.Append("The date is an EVEN day of the YEAR.")

                    Case enumDATE_Subtrigger.YEAR_ODD
                        sb.Append("The date is an ODD day of the YEAR.")

                    ' For the numeric subtypes BEFORE reads 'less than' and AFTER 'more than';
                    ' e.g. DAYS_LEFT_MONTH, BEFORE and 5 give 'The number of days left in the
                    ' month is less than 5'.
                    Case enumDATE_Subtrigger.AMOUNT_LEFT
                        sb.Append("The ")
                        Select Case mvarNumberLeft
                            Case enumD_W_LEFT_M_Y.DAYS_LEFT_MONTH
                                sb.Append("number of days left in the month ")
                            Case enumD_W_LEFT_M_Y.DAYS_LEFT_YEAR
                                sb.Append("number of days left in the year ")
                            Case enumD_W_LEFT_M_Y.WEEKS_LEFT
                                sb.Append("number of weeks left in the year ")
                            Case Else
                                sb.Append("(invalid time period) ")
                        End Select

                        Select Case mvarCompare
                            Case enumDATE_Compare.AT
                                sb.Append("is ")
                            Case enumDATE_Compare.BEFORE
                                sb.Append("is less than ")
                            Case enumDATE_Compare.AFTER
                                sb.Append("is more than ")
                            Case Else
                                sb.Append("(invalid comparison) ")
                        End Select
                        sb.Append(mvarNumValue.ToString())

                    ' Same wording scheme for day or week numbers, e.g. WEEK_OF_YEAR_IS, AT and 10
                    ' give 'The week of the year is 10'.
                    Case enumDATE_Subtrigger.DAY_WEEK_NUMBER
                        sb.Append("The ")
                        Select Case mvarNumberOf
                            Case enumNUMBER_of_M_Y.DAY_OF_MONTH_IS
                                sb.Append("day of the month ")
                            Case enumNUMBER_of_M_Y.DAY_OF_YEAR_IS
                                sb.Append("day of the year ")
                            Case enumNUMBER_of_M_Y.WEEK_OF_YEAR_IS
                                sb.Append("week of the year ")
                            Case Else
                                sb.Append("(invalid time period chosen) ")
                        End Select

                        Select Case mvarCompare
                            Case enumDATE_Compare.AT
                                sb.Append("is ")
                            Case enumDATE_Compare.AFTER
                                sb.Append("is more than ")
                            Case enumDATE_Compare.BEFORE
                                sb.Append("is less than ")
                            Case Else
                                sb.Append("(invalid comparison)")
                        End Select
                        sb.Append(mvarNumValue.ToString())

                    ' An unset between-type adds nothing after 'The number of '; the two date
                    ' strings are shown as stored, wildcards included.
                    Case enumDATE_Subtrigger.DAYS_BETWEEN
                        sb.Append("The number of ")
                        Select Case mvarBetweenType
                            Case enumDAYS_BETWEEN.WEEKDAYS_BETWEEN
                                sb.Append("weekdays between ")
                            Case enumDAYS_BETWEEN.WEEKEND_DAYS_BETWEEN
                                sb.Append("weekend days between ")
                        End Select
                        sb.Append(mvarBetween_Start)
                        sb.Append(" and ")
                        sb.Append(mvarBetween_End)
                        sb.Append(" ")
                        Select Case mvarCompare
                            Case enumDATE_Compare.AT
                                sb.Append("is ")
                            Case enumDATE_Compare.AFTER
                                sb.Append("is more than ")
                            Case enumDATE_Compare.BEFORE
                                sb.Append("is less than ")
                            Case Else
                                sb.Append("(invalid comparison)")
                        End Select
                        sb.Append(mvarNumValue.ToString())

                    Case Else
                        Return ""
                End Select
            Catch ex As Exception
            End Try
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Stored flag with no logic in this class; reading and writing it has no side effects.
        ''' </summary>
        Private mvarCondition As Boolean
        ''' <summary>
        ''' DefaultValue(False) with IgnoreAndPopulate omits the flag from JSON when False and fills
        ''' False when it is absent.
        ''' </summary>
        <DefaultValue(False)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal Value As Boolean)
                mvarCondition = Value
            End Set
        End Property

#End Region

#Region "Constants"
        ''' <summary>
        ''' These numbers are what mvarTriggerSubType stores and SubTriggerName accepts; 0 belongs
        ''' to no member, so a new instance has no valid subtype.
        ''' </summary>
        <Serializable()>
        Public Enum enumDATE_Subtrigger
            'The Date Is
            'The Date Is Before
            'The Date Is After
            'The Day Is
            'The Date Is a Specific Day Of Week In The Month
            'The Date Is An Even Day Of The Month
            'The Date Is An Odd Day Of The Month
            'The Date Is An Even Day Of The Year
            'The Date Is An Odd Day Of The Year
            'The Number of Days or Weeks Left in the Month or Year Are
            'The Day or Week Number Of The Year Is
            'The Number Of Weekend Days Or Weekdays Between Two Dates Is...
            DATE_IS = 1
            DATE_BEFORE = 2
            DATE_AFTER = 3
            DOW = 4
            SPECIFIC_DAY = 5 'HSDAY from HSDOW, Day Of the Week, HSMonth
            MONTH_EVEN = 6
            MONTH_ODD = 7
            YEAR_EVEN = 8
            YEAR_ODD = 9
            AMOUNT_LEFT = 10 'days/weeks left in the month/year
            DAY_WEEK_NUMBER = 11 'day of the month, day of the year, week of the year
            DAYS_BETWEEN = 12 'Weekend and weekdays...
        End Enum

        ''' <summary>
        ''' AT = 0, AFTER = 1, BEFORE = 2; the comparison lists post these numbers. For the numeric
        ''' subtypes BEFORE means the measured number is below the value and AFTER above it.
        ''' </summary>
        <Serializable()>
        Public Enum enumDATE_Compare
            AT = 0
            AFTER
            BEFORE
        End Enum

        ''' <summary>
        ''' Zero-based to line up with DateTimeFormatInfo.MonthNames indexes; TriggerTrue adds 1
        ''' when calling GetMonthName, which is one-based.
        ''' </summary>
        <Serializable()>
        Public Enum enumHSMonth
            January = 0
            February = 1
            March = 2
            April = 3
            May = 4
            June = 5
            July = 6
            August = 7
            September = 8
            October = 9
            November = 10
            December = 11
            Any_Month = 12
        End Enum

        ''' <summary>
        ''' One bit per day with Monday lowest, unlike .NET DayOfWeek where Sunday is 0. The group
        ''' values are ORs of those bits: Weekdays 31 = 1+2+4+8+16, Weekends 96 = 32+64, All_Days
        ''' 127; masks are tested with (mask And group) = group.
        ''' </summary>
        <Serializable()>
        Public Enum HSDAY As Integer
            Monday = 1
            Tuesday = 2
            Wednesday = 4
            Thursday = 8
            Friday = 16
            Saturday = 32
            Sunday = 64

            All_Days = 127
            Weekends = 96
            Weekdays = 31
        End Enum

        ''' <summary>
        ''' Values 1 to 3 are what the NumberLeftType list posts and what IsDefined accepts.
        ''' </summary>
        <Serializable()>
        Public Enum enumD_W_LEFT_M_Y
            DAYS_LEFT_YEAR = 1
            DAYS_LEFT_MONTH = 2
            WEEKS_LEFT = 3
        End Enum

        ''' <summary>
        ''' Values 4 to 6 are what the NumberOfType list posts; they do not overlap
        ''' enumD_W_LEFT_M_Y.
        ''' </summary>
        <Serializable()>
        Public Enum enumNUMBER_of_M_Y
            DAY_OF_YEAR_IS = 4
            DAY_OF_MONTH_IS = 5
            WEEK_OF_YEAR_IS = 6
        End Enum

        ''' <summary>
        ''' Values 1 and 2 are what the DaysBetweenType list posts.
        ''' </summary>
        <Serializable()>
        Public Enum enumDAYS_BETWEEN
            WEEKDAYS_BETWEEN = 1
            WEEKEND_DAYS_BETWEEN = 2
        End Enum

        ''' <summary>
        ''' Set by the TriggerSubType setter for the four even/odd subtypes and read by TriggerTrue.
        ''' </summary>
        <Serializable()>
        Public Enum enumDAY_EVENODD_TYPE
            MONTH_EVEN = 1
            MONTH_ODD = 2
            YEAR_EVEN = 3
            YEAR_ODD = 4
        End Enum

        ''' <summary>
        ''' Settings for every subtype live in these shared fields; -1 marks 'not chosen' and fails
        ''' IsDefined. Being public, they are written and read by the JSON serializer along with the
        ''' public properties.
        ''' </summary>
        Public mvarDayType As enumDAY_IS_TYPE = -1
        Public mvarNumberLeft As enumD_W_LEFT_M_Y = -1
        Public mvarNumberOf As enumNUMBER_of_M_Y = -1
        Public mvarBetweenType As enumDAYS_BETWEEN = -1

        ''' <summary>
        ''' Nothing converts to 0, so the default comparison is AT.
        ''' </summary>
        Public mvarCompare As enumDATE_Compare = Nothing

        ''' <summary>
        ''' A bit mask of HSDAY values for DOW, or a single HSDAY value chosen from the SPECIFIC_DAY
        ''' list; 0 means no day selected.
        ''' </summary>
        Public mvarHSDOW As Integer = 0

        ''' <summary>
        ''' Zero-based month from enumHSMonth, or 12 for Any_Month; -1 until chosen.
        ''' </summary>
        Public mvarHSMonth As enumHSMonth = -1
        ''' <summary>
        ''' Private, so the JSON serializer skips it by default; it is restored when the
        ''' TriggerSubType setter runs for an even/odd subtype.
        ''' </summary>
        Private mvarEvenOddType As enumDAY_EVENODD_TYPE = -1
        ''' <summary>
        ''' The one number shared by AMOUNT_LEFT, DAY_WEEK_NUMBER and DAYS_BETWEEN; TriggerSubType
        ''' never resets it, so switching among those subtypes keeps the old value.
        ''' </summary>
        Public mvarNumValue As Integer = -1
        ''' <summary>
        ''' Date strings as posted or added, not parsed; parsing happens in TriggerTrue through
        ''' ParseDateString.
        ''' </summary>
        Public mvarDates As New System.Collections.Generic.List(Of String)

        ''' <summary>
        ''' Start and end of the DAYS_BETWEEN range as raw text, which may contain wildcards
        ''' replaced before parsing.
        ''' </summary>
        Public mvarBetween_Start As String = ""
        Public mvarBetween_End As String = ""
        Private mvarDateBeforeAfter As String = ""

#End Region

#Region "Code for UI controls in Events page"

        ''' <summary>
        ''' Two single-date pickers named DatePairStart and DatePairEnd, prefilled from the stored
        ''' strings and allowing wildcards; a blank sUnique yields an empty string.
        ''' </summary>
        Private Function Select_DatePairs(ByVal sUnique As String) As String
            If String.IsNullOrEmpty(sUnique) Then Return ""
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return ""
            Dim sb As New StringBuilder
            ' Same delimiter rule as ProcessPostUI and Select_SingleDates: '!' when the culture's
            ' date separator is a comma.
            Dim sDateDelim As String = ","

            If DateTimeFormatInfo.CurrentInfo.DateSeparator = "," Then
                sDateDelim = "!"
            End If

            Dim ctrl As New clsJQuery.jqDatePicker("DatePairStart" & sUnique, "", "Events", True, sDateDelim)
            ctrl.allowWildcards = True
            ctrl.multipleDates = False
            ctrl.defaultDate = mvarBetween_Start
            sb.Append(ctrl.Build())

            sb.Append(" and ")

            ctrl = New clsJQuery.jqDatePicker("DatePairEnd" & sUnique, "", "Events", True, sDateDelim)
            ctrl.allowWildcards = True
            ctrl.multipleDates = False
            ctrl.defaultDate = mvarBetween_End
            sb.Append(ctrl.Build())
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Builds the multi-date picker; sName defaults to 'SingleDates', the only date-list name
        ''' ProcessPostUI recognises.
        ''' </summary>
        Private Function Select_SingleDates(ByVal sUnique As String, Optional ByVal sName As String = "", Optional ByVal AllowWildCards As Boolean = True) As String
            If String.IsNullOrEmpty(sUnique) Then Return ""
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return ""
            If String.IsNullOrEmpty(sName) Then sName = ""
            If String.IsNullOrEmpty(sName.Trim()) Then sName = "SingleDates"
            Dim sDateDelim As String = ","

            If DateTimeFormatInfo.CurrentInfo.DateSeparator = "," Then
                sDateDelim = "!"
            End If
            Dim ctrl As New clsJQuery.jqDatePicker(sName & sUnique, "", "Events", True, sDateDelim)
            ctrl.allowWildcards = AllowWildCards
            ctrl.multipleDates = True
            ' Prefills the picker with the stored dates joined by the delimiter it posts with;
            ' this call also trims mvarDates and drops its empty entries.
            ctrl.defaultDate = Dates_to_DateString(sDateDelim)
            ctrl.width = 50
            Return ctrl.Build()
        End Function

        Private Function Select_EvenOdd(ByVal sUnique As String) As clsJQuery.jqDropList
            If String.IsNullOrEmpty(sUnique) Then Return Nothing
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return Nothing
            Dim ctrl As New clsJQuery.jqDropList("EvenOdd" & sUnique, "Events", True)
            If Not [Enum].IsDefined(GetType(enumDAY_EVENODD_TYPE), mvarEvenOddType) Then
                ctrl.AddItem("(Select)", "-1", True)
            End If
            Dim bOdd As Boolean
            Select Case mvarEvenOddType
                Case enumDAY_EVENODD_TYPE.MONTH_EVEN : bOdd = False
                Case enumDAY_EVENODD_TYPE.MONTH_ODD : bOdd = True
                Case enumDAY_EVENODD_TYPE.YEAR_EVEN : bOdd = False
                Case enumDAY_EVENODD_TYPE.YEAR_ODD : bOdd = True
            End Select

            ctrl.AddItem("Even", "even", IIf(bOdd = True, False, True))
            ctrl.AddItem("Odd", "odd", IIf(bOdd = True, True, False))
            Return ctrl
        End Function

        Private Function Select_MonthYear(ByVal sUnique As String) As clsJQuery.jqDropList
            If String.IsNullOrEmpty(sUnique) Then Return Nothing
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return Nothing
            Dim ctrl As New clsJQuery.jqDropList("MonthYear" & sUnique, "Events", True)
            If Not [Enum].IsDefined(GetType(enumDAY_EVENODD_TYPE), mvarEvenOddType) Then
                ctrl.AddItem("(Select)", "-1", True)
            End If
            Dim bMonth As Boolean
            Select Case mvarEvenOddType
                Case enumDAY_EVENODD_TYPE.MONTH_EVEN : bMonth = True
                Case enumDAY_EVENODD_TYPE.MONTH_ODD : bMonth = True
                Case enumDAY_EVENODD_TYPE.YEAR_EVEN : bMonth = False
                Case enumDAY_EVENODD_TYPE.YEAR_ODD : bMonth = False
            End Select

            ctrl.AddItem("Month", "month", IIf(bMonth = True, True, False))
            ctrl.AddItem("Year", "year", IIf(bMonth = True, False, True))
            Return ctrl
        End Function

        ''' <summary>
        ''' Ordinal list; a '(Select)' entry with value -1 is added and preselected only when no
        ''' valid ordinal is stored. Option values are the enum numbers, which ProcessPostUI reads
        ''' back with Val.
        ''' </summary>
        Private Function Select_DayType(ByVal sUnique As String) As clsJQuery.jqDropList
            If String.IsNullOrEmpty(sUnique) Then Return Nothing
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return Nothing
            Dim ctrl As New clsJQuery.jqDropList("DayType" & sUnique, "Events", True)

            If Not [Enum].IsDefined(GetType(enumDAY_IS_TYPE), mvarDayType) Then
                ctrl.AddItem("(Select)", "-1", True)
            End If

            ctrl.AddItem("First", CInt(enumDAY_IS_TYPE.FIRST).ToString(), IIf(mvarDayType = enumDAY_IS_TYPE.FIRST, True, False))
            ctrl.AddItem("Second", CInt(enumDAY_IS_TYPE.SECOND).ToString(), IIf(mvarDayType = enumDAY_IS_TYPE.SECOND, True, False))
            ctrl.AddItem("Third", CInt(enumDAY_IS_TYPE.THIRD).ToString(), IIf(mvarDayType = enumDAY_IS_TYPE.THIRD, True, False))
            ctrl.AddItem("Fourth", CInt(enumDAY_IS_TYPE.FOURTH).ToString(), IIf(mvarDayType = enumDAY_IS_TYPE.FOURTH, True, False))
            ctrl.AddItem("Fifth", CInt(enumDAY_IS_TYPE.FIFTH).ToString(), IIf(mvarDayType = enumDAY_IS_TYPE.FIFTH, True, False))
            ctrl.AddItem("Last", CInt(enumDAY_IS_TYPE.LAST).ToString(), IIf(mvarDayType = enumDAY_IS_TYPE.LAST, True, False))
            Return ctrl
        End Function

        ''' <summary>
        ''' Period list for AMOUNT_LEFT, shown in the order month days, year days, year weeks with
        ''' values 2, 1, 3.
        ''' </summary>
        Private Function Select_NumberLeftType(ByVal sUnique As String) As clsJQuery.jqDropList
            If String.IsNullOrEmpty(sUnique) Then Return Nothing
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return Nothing
            Dim ctrl As New clsJQuery.jqDropList("NumberLeftType" & sUnique, "Events", True)

            If Not [Enum].IsDefined(GetType(enumD_W_LEFT_M_Y), mvarNumberLeft) Then
                ctrl.AddItem("(Select)", "-1", True)
            End If

            ctrl.AddItem("Days Left in the Month", CInt(enumD_W_LEFT_M_Y.DAYS_LEFT_MONTH).ToString(), IIf(mvarNumberLeft = enumD_W_LEFT_M_Y.DAYS_LEFT_MONTH, True, False))
            ctrl.AddItem("Days Left in the Year", CInt(enumD_W_LEFT_M_Y.DAYS_LEFT_YEAR).ToString(), IIf(mvarNumberLeft = enumD_W_LEFT_M_Y.DAYS_LEFT_YEAR, True, False))
            ctrl.AddItem("Weeks Left in the Year", CInt(enumD_W_LEFT_M_Y.WEEKS_LEFT).ToString(), IIf(mvarNumberLeft = enumD_W_LEFT_M_Y.WEEKS_LEFT, True, False))
            Return ctrl
        End Function

        ''' <summary>
        ''' Period list for DAY_WEEK_NUMBER with values 5, 4, 6, the enumNUMBER_of_M_Y numbers.
        ''' </summary>
        Private Function Select_NumberOfType(ByVal sUnique As String) As clsJQuery.jqDropList
            If String.IsNullOrEmpty(sUnique) Then Return Nothing
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return Nothing
            Dim ctrl As New clsJQuery.jqDropList("NumberOfType" & sUnique, "Events", True)

            If Not [Enum].IsDefined(GetType(enumNUMBER_of_M_Y), mvarNumberOf) Then
                ctrl.AddItem("(Select)", "-1", True)
            End If

            ctrl.AddItem("Day of the Month", CInt(enumNUMBER_of_M_Y.DAY_OF_MONTH_IS).ToString(), IIf(mvarNumberOf = enumNUMBER_of_M_Y.DAY_OF_MONTH_IS, True, False))
            ctrl.AddItem("Day of the Year", CInt(enumNUMBER_of_M_Y.DAY_OF_YEAR_IS).ToString(), IIf(mvarNumberOf = enumNUMBER_of_M_Y.DAY_OF_YEAR_IS, True, False))
            ctrl.AddItem("Week of the Year", CInt(enumNUMBER_of_M_Y.WEEK_OF_YEAR_IS).ToString(), IIf(mvarNumberOf = enumNUMBER_of_M_Y.WEEK_OF_YEAR_IS, True, False))
            Return ctrl
        End Function

        ''' <summary>
        ''' Weekday or weekend choice for DAYS_BETWEEN, posting 1 or 2.
        ''' </summary>
        Private Function Select_DaysBetweenType(ByVal sUnique As String) As clsJQuery.jqDropList
            If String.IsNullOrEmpty(sUnique) Then Return Nothing
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return Nothing
            Dim ctrl As New clsJQuery.jqDropList("DaysBetweenType" & sUnique, "Events", True)

            If Not [Enum].IsDefined(GetType(enumDAYS_BETWEEN), mvarBetweenType) Then
                ctrl.AddItem("(Select)", "-1", True)
            End If

            ctrl.AddItem("Weekdays", CInt(enumDAYS_BETWEEN.WEEKDAYS_BETWEEN).ToString(), IIf(mvarBetweenType = enumDAYS_BETWEEN.WEEKDAYS_BETWEEN, True, False))
            ctrl.AddItem("Weekend Days", CInt(enumDAYS_BETWEEN.WEEKEND_DAYS_BETWEEN).ToString(), IIf(mvarBetweenType = enumDAYS_BETWEEN.WEEKEND_DAYS_BETWEEN, True, False))
            Return ctrl
        End Function

        Private Function Select_DateCompareType(ByVal sUnique As String) As clsJQuery.jqDropList
            If String.IsNullOrEmpty(sUnique) Then Return Nothing
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return Nothing
            Dim ctrl As New clsJQuery.jqDropList("DateCompareType" & sUnique, "Events", True)

            If Not [Enum].IsDefined(GetType(enumDATE_Compare), mvarCompare) Then
                ctrl.AddItem("(Select)", "-1", True)
            End If

            ctrl.AddItem("At", CInt(enumDATE_Compare.AT).ToString(), IIf(mvarCompare = enumDATE_Compare.AT, True, False))
            ctrl.AddItem("Before", CInt(enumDATE_Compare.BEFORE).ToString(), IIf(mvarCompare = enumDATE_Compare.BEFORE, True, False))
            ctrl.AddItem("After", CInt(enumDATE_Compare.AFTER).ToString(), IIf(mvarCompare = enumDATE_Compare.AFTER, True, False))
            Return ctrl
        End Function

        ''' <summary>
        ''' Comparison list used by all three numeric subtypes; options are shown AT, BEFORE, AFTER
        ''' with their enum numbers 0, 2, 1 as values.
        ''' </summary>
        Private Function Select_DateCompareType2(ByVal sUnique As String) As clsJQuery.jqDropList
            If String.IsNullOrEmpty(sUnique) Then Return Nothing
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return Nothing
            Dim ctrl As New clsJQuery.jqDropList("DateCompareType2" & sUnique, "Events", True)

            If Not [Enum].IsDefined(GetType(enumDATE_Compare), mvarCompare) Then
                ctrl.AddItem("(Select)", "-1", True)
            End If

            ctrl.AddItem("is", CInt(enumDATE_Compare.AT).ToString(), IIf(mvarCompare = enumDATE_Compare.AT, True, False))
            ctrl.AddItem("is less than", CInt(enumDATE_Compare.BEFORE).ToString(), IIf(mvarCompare = enumDATE_Compare.BEFORE, True, False))
            ctrl.AddItem("is more than", CInt(enumDATE_Compare.AFTER).ToString(), IIf(mvarCompare = enumDATE_Compare.AFTER, True, False))
            Return ctrl
        End Function

        ''' <summary>
        ''' Only an exact single-day value preselects an option; negatives, 0 and the group values
        ''' 31, 96 and 127 add '(Select Day)' instead, and other multi-bit masks such as 3 preselect
        ''' nothing.
        ''' </summary>
        Private Function Select_SingleHSDay(ByVal sUnique As String) As clsJQuery.jqDropList 'This is a single "HSDAY" not the Bitwise HS_DOW value
            If String.IsNullOrEmpty(sUnique) Then Return Nothing
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return Nothing
            Dim ctrl As New clsJQuery.jqDropList("SingleHSDay" & sUnique, "Events", True)

            If mvarHSDOW < 1 Or mvarHSDOW = HSDAY.All_Days Or mvarHSDOW = HSDAY.Weekdays Or mvarHSDOW = HSDAY.Weekends Then
                ctrl.AddItem("(Select Day)", "-1", True)
            End If

            ' Option values are HSDAY bits, not DayOfWeek numbers: Sunday posts 64, Monday 1,
            ' Saturday 32.
            Dim sDays As String() = DateTimeFormatInfo.CurrentInfo.DayNames
            ctrl.AddItem(sDays(0), CInt(HSDAY.Sunday).ToString(), IIf(mvarHSDOW = HSDAY.Sunday, True, False))
            ctrl.AddItem(sDays(1), CInt(HSDAY.Monday).ToString(), IIf(mvarHSDOW = HSDAY.Monday, True, False))
            ctrl.AddItem(sDays(2), CInt(HSDAY.Tuesday).ToString(), IIf(mvarHSDOW = HSDAY.Tuesday, True, False))
            ctrl.AddItem(sDays(3), CInt(HSDAY.Wednesday).ToString(), IIf(mvarHSDOW = HSDAY.Wednesday, True, False))
            ctrl.AddItem(sDays(4), CInt(HSDAY.Thursday).ToString(), IIf(mvarHSDOW = HSDAY.Thursday, True, False))
            ctrl.AddItem(sDays(5), CInt(HSDAY.Friday).ToString(), IIf(mvarHSDOW = HSDAY.Friday, True, False))
            ctrl.AddItem(sDays(6), CInt(HSDAY.Saturday).ToString(), IIf(mvarHSDOW = HSDAY.Saturday, True, False))
            Return ctrl
        End Function
        ''' <summary>
        ''' Renders the DOW checkboxes; the layout depends on the mask. With all 127 bits only All
        ''' Days is shown; otherwise a Weekends box appears when both weekend bits are set, a
        ''' Weekdays box always, and single-day boxes only for days whose group is not fully set.
        ''' E.g. mask 33 shows Weekdays unchecked, Sunday unchecked, Monday checked, Tuesday to
        ''' Friday unchecked and Saturday checked.
        ''' </summary>
        Private Function Select_HSDay(ByVal sUnique As String) As String 'This is the Bitwise HS_DOW value
            If String.IsNullOrEmpty(sUnique) Then Return ""
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return ""
            ' The grouping steps below write back to mvarHSDOW before any checkbox is built, in
            ' the same way as FormatUI.
            Dim sb As New StringBuilder
            'combine the single days into weekdays and weekend days
            If ((mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends And (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays) Then
                mvarHSDOW = HSDAY.All_Days
            End If
            If ((mvarHSDOW And HSDAY.Sunday) = HSDAY.Sunday And (mvarHSDOW And HSDAY.Saturday) = HSDAY.Saturday) Then
                mvarHSDOW = mvarHSDOW And Not HSDAY.Sunday
                mvarHSDOW = mvarHSDOW And Not HSDAY.Saturday
                mvarHSDOW = mvarHSDOW Or HSDAY.Weekends
            End If
            If ((mvarHSDOW And HSDAY.Monday) = HSDAY.Monday And (mvarHSDOW And HSDAY.Tuesday) = HSDAY.Tuesday And (mvarHSDOW And HSDAY.Wednesday) = HSDAY.Wednesday And (mvarHSDOW And HSDAY.Thursday) = HSDAY.Thursday And (mvarHSDOW And HSDAY.Friday) = HSDAY.Friday) Then
                mvarHSDOW = mvarHSDOW And Not HSDAY.Monday
                mvarHSDOW = mvarHSDOW And Not HSDAY.Tuesday
                mvarHSDOW = mvarHSDOW And Not HSDAY.Wednesday
                mvarHSDOW = mvarHSDOW And Not HSDAY.Thursday
                mvarHSDOW = mvarHSDOW And Not HSDAY.Friday
                mvarHSDOW = mvarHSDOW Or HSDAY.Weekdays
            End If
            Dim ctrl As clsJQuery.jqCheckBox

            Dim sDays As String() = DateTimeFormatInfo.CurrentInfo.DayNames

            ' The All Days box is always rendered checked because this branch is reached only when
            ' all seven bits are set.
            If (mvarHSDOW And HSDAY.All_Days) = HSDAY.All_Days Then
                ctrl = New clsJQuery.jqCheckBox("HSDayAllDays" & sUnique, "All Days", "Events", True, True)
                ctrl.checked = True
                sb.Append(ctrl.Build())
            ElseIf (mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends Or (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                'Weekend
                If (mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends Then
                    ctrl = New clsJQuery.jqCheckBox("HSDayWeekends" & sUnique, "Weekends", "Events", True, True)
                    ctrl.checked = IIf(((mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends), True, False)
                    sb.Append(ctrl.Build() & Web_UI_Util.AddNBSP(2))
                End If
            End If

            ' Everything below is skipped when all seven bits are set, so the All Days box stands
            ' alone.
            If Not ((mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends And (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays) Then
                'Weekdays
                ctrl = New clsJQuery.jqCheckBox("HSDayWeekdays" & sUnique, "Weekdays", "Events", True, True)
                ctrl.checked = IIf(((mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays), True, False)
                sb.Append(ctrl.Build() & Web_UI_Util.AddNBSP(2))


                'Sunday
                If (mvarHSDOW And HSDAY.Weekends) <> HSDAY.Weekends Then
                    ' Sunday and Saturday boxes are omitted when both weekend bits are set, since
                    ' the Weekends box covers them.
                    ctrl = New clsJQuery.jqCheckBox("HSDaySunday" & sUnique, "", "Events", True, True)
                    ctrl.checked = IIf(((mvarHSDOW And HSDAY.Sunday) = HSDAY.Sunday), True, False)
                    sb.Append(ctrl.Build())
                    sb.Append(sDays(0) & Web_UI_Util.AddNBSP(2))
                End If

                ' Monday to Friday boxes are omitted when all five weekday bits are set, since the
                ' Weekdays box covers them; ProcessPostUI's group test on those five days matches
                ' this.
                If (mvarHSDOW And HSDAY.Weekdays) <> HSDAY.Weekdays Then

                    ctrl = New clsJQuery.jqCheckBox("HSDayMonday" & sUnique, "", "Events", True, True)
                    ctrl.checked = IIf(((mvarHSDOW And HSDAY.Monday) = HSDAY.Monday), True, False)
                    sb.Append(ctrl.Build())
                    sb.Append(sDays(1) & Web_UI_Util.AddNBSP(2))

                    'Tuesday
                    ctrl = New clsJQuery.jqCheckBox("HSDayTuesday" & sUnique, "", "Events", True, True)
                    ctrl.checked = IIf(((mvarHSDOW And HSDAY.Tuesday) = HSDAY.Tuesday), True, False)
                    sb.Append(ctrl.Build())
                    sb.Append(sDays(2) & Web_UI_Util.AddNBSP(2))

                    'Wednesday
                    ctrl = New clsJQuery.jqCheckBox("HSDayWednesday" & sUnique, "", "Events", True, True)
                    ctrl.checked = IIf(((mvarHSDOW And HSDAY.Wednesday) = HSDAY.Wednesday), True, False)
                    sb.Append(ctrl.Build())
                    sb.Append(sDays(3) & Web_UI_Util.AddNBSP(2))

                    'Thursday
                    ctrl = New clsJQuery.jqCheckBox("HSDayThursday" & sUnique, "", "Events", True, True)
                    ctrl.checked = IIf(((mvarHSDOW And HSDAY.Thursday) = HSDAY.Thursday), True, False)
                    sb.Append(ctrl.Build())
                    sb.Append(sDays(4) & Web_UI_Util.AddNBSP(2))

                    'Friday
                    ctrl = New clsJQuery.jqCheckBox("HSDayFriday" & sUnique, "", "Events", True, True)
                    ctrl.checked = IIf(((mvarHSDOW And HSDAY.Friday) = HSDAY.Friday), True, False)
                    sb.Append(ctrl.Build())
                    sb.Append(sDays(5) & Web_UI_Util.AddNBSP(2))
                End If

                'Saturday
                If (mvarHSDOW And HSDAY.Weekends) <> HSDAY.Weekends Then
                    ctrl = New clsJQuery.jqCheckBox("HSDaySaturday" & sUnique, "", "Events", True, True)
                    ctrl.checked = IIf(((mvarHSDOW And HSDAY.Saturday) = HSDAY.Saturday), True, False)
                    sb.Append(ctrl.Build())
                    sb.Append(sDays(6))
                End If
            End If

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Month list; a '(Select)' entry is added when the stored month is not a defined value.
        ''' </summary>
        Private Function Select_Month(ByVal sUnique As String) As clsJQuery.jqDropList
            If String.IsNullOrEmpty(sUnique) Then Return Nothing
            If String.IsNullOrEmpty(sUnique.Trim()) Then Return Nothing
            Dim ctrl As New clsJQuery.jqDropList("MonthName" & sUnique, "Events", True)

            If Not [Enum].IsDefined(GetType(enumHSMonth), mvarHSMonth) Then
                ctrl.AddItem("(Select)", "-1", True)
            End If

            Dim sMonths As String() = DateTimeFormatInfo.CurrentInfo.MonthNames

            ' MonthNames has a thirteenth entry, empty in 12-month calendars, so the loop stops at
            ' index 11; each index is posted as the value and matches enumHSMonth.
            For idx As Integer = 0 To 11
                ctrl.AddItem(sMonths(idx), idx.ToString(), IIf(CInt(mvarHSMonth) = idx, True, False))
            Next
            ' Any Month is added last with value 12.
            ctrl.AddItem("Any Month", CInt(enumHSMonth.Any_Month).ToString(), IIf(mvarHSMonth = enumHSMonth.Any_Month, True, False))
            Return ctrl
        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Exposes mvarNumValue under the control name AmountBetween; AmountOf and AmountLeft read
        ''' the same field.
        ''' </summary>
        Public Property AmountBetween As Integer
            Get
                Return mvarNumValue
            End Get
            Set(value As Integer)

            End Set
        End Property

        Public Property DatePairStart As String
            Get
                Return mvarBetween_Start
            End Get
            Set(value As String)

            End Set
        End Property

        Public Property DatePairEnd As String
            Get
                Return mvarBetween_End
            End Get
            Set(value As String)

            End Set
        End Property

        Public Property DaysBetweenType As Integer
            Get
                Return CInt(mvarBetweenType)
            End Get
            Set(value As Integer)

            End Set
        End Property

        Public Property NumberOfType As Integer
            Get
                Return CInt(mvarNumberOf)
            End Get
            Set(value As Integer)

            End Set
        End Property

        Public Property AmountOf As Integer
            Get
                Return mvarNumValue
            End Get
            Set(value As Integer)

            End Set
        End Property

        Public Property AmountLeft As Integer
            Get
                Return mvarNumValue
            End Get
            Set(value As Integer)

            End Set
        End Property

        Public Property NumberLeftType As Integer
            Get
                Return CInt(mvarNumberLeft)
            End Get
            Set(value As Integer)

            End Set
        End Property

        Public Property DateCompareType2 As Integer
            Get
                Return CInt(mvarCompare)
            End Get
            Set(value As Integer)

            End Set
        End Property

        Public Property DayType As Integer
            Get
                Return mvarDayType
            End Get
            Set(value As Integer)

            End Set
        End Property

        ''' <summary>
        ''' Returns the whole mvarHSDOW mask, which holds a group mask for DOW and a single day for
        ''' SPECIFIC_DAY.
        ''' </summary>
        Public Property SingleHSDay As Integer
            Get
                Return mvarHSDOW
            End Get
            Set(value As Integer)


            End Set
        End Property

        Public Property MonthName As Integer
            Get
                Return mvarHSMonth
            End Get
            Set(value As Integer)

            End Set
        End Property

#End Region

        Public Function GetDOW() As Integer
            Return mvarHSDOW
        End Function

        ''' <summary>
        ''' Returns the stored list itself, so changes made through it reach the trigger until
        ''' DateString_to_Dates replaces the list with a new one.
        ''' </summary>
        Public Function GetDates() As System.Collections.Generic.List(Of String)
            Return mvarDates
        End Function

        ''' <summary>
        ''' Appends the date in the current culture's short date format; duplicates are not checked
        ''' and the time of day is dropped.
        ''' </summary>
        Public Sub AddDateToList(dt As DateTime)
            Try
                mvarDates.Add(dt.ToShortDateString())
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' List.Remove deletes the first entry whose text matches exactly; text that is not present
        ''' leaves the list unchanged.
        ''' </summary>
        Public Sub DeleteDateFromList(sdt As String)
            Try
                mvarDates.Remove(sdt)
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Replaces the whole list with this one date, because DateString_to_Dates assigns a new
        ''' list built from its input.
        ''' </summary>
        Public Sub AddSingleDate(dt As DateTime)
            Try
                DateString_to_Dates(dt.ToShortDateString, ",")
            Catch ex As Exception

            End Try
        End Sub
        'mvarDates collection to a string of dates.
        Private Function Dates_to_DateString(ByVal Sep As String) As String
            ' Trims each entry, drops empty ones, rewrites mvarDates with the cleaned entries in
            ' order, then joins them with Sep; a Sep that is blank after trimming becomes ','.
            ' E.g. ' 1/1', '' and '2/1' with ' or ' return '1/1 or 2/1' and leave two entries
            ' stored.
            If String.IsNullOrEmpty(Sep) Then Sep = ""
            If String.IsNullOrEmpty(Sep.Trim) Then Sep = ","

            If mvarDates Is Nothing Then Return ""
            If mvarDates.Count < 1 Then Return ""

            Dim listTemp As New System.Collections.Generic.List(Of String)
            For Each sDate As String In mvarDates
                If Not String.IsNullOrEmpty(sDate) Then
                    If Not String.IsNullOrEmpty(sDate.Trim) Then
                        listTemp.Add(sDate.Trim)
                    End If
                End If
            Next

            ' The list is cleared and refilled rather than replaced, so a reference obtained from
            ' GetDates still sees the cleaned entries.
            mvarDates.Clear()
            Dim bFirst As Boolean = False
            Dim sRetVal As String = ""

            For Each sDate As String In listTemp
                mvarDates.Add(sDate)
                If bFirst = False Then
                    sRetVal = sDate
                    bFirst = True
                Else
                    sRetVal = sRetVal & Sep & sDate
                End If
            Next
            Return sRetVal
        End Function

        ''' <summary>
        ''' Same cleaning and rewrite of mvarDates as the overload above, joined with a single
        ''' space; with one entry the result is that entry alone.
        ''' </summary>
        Private Function Dates_to_DateString() As String


            If mvarDates Is Nothing Then Return ""
            If mvarDates.Count < 1 Then Return ""

            Dim listTemp As New System.Collections.Generic.List(Of String)
            For Each sDate As String In mvarDates
                If Not String.IsNullOrEmpty(sDate) Then
                    If Not String.IsNullOrEmpty(sDate.Trim) Then
                        listTemp.Add(sDate.Trim)
                    End If
                End If
            Next

            mvarDates.Clear()
            Dim bFirst As Boolean = False
            Dim sRetVal As String = ""

            For Each sDate As String In listTemp
                mvarDates.Add(sDate)
                If bFirst = False Then
                    sRetVal = sDate
                    bFirst = True
                Else
                    sRetVal = sRetVal & " " & sDate
                End If
            Next
            Return sRetVal
        End Function

        'string of dates to mvarDates collection.
        Private Sub DateString_to_Dates(sIN As String, ByVal Sep As String)
            ' Splits sIN on Sep, trims each piece, drops empty ones and replaces mvarDates with
            ' the resulting new list; empty or blank input clears the existing list instead. E.g.
            ' '1/1, 2/1,' gives two entries. A blank Sep becomes ','.
            If String.IsNullOrEmpty(Sep) Then Sep = ""
            If String.IsNullOrEmpty(Sep.Trim) Then Sep = ","

            Dim listTemp As New System.Collections.Generic.List(Of String)
            If Not String.IsNullOrEmpty(sIN) Then
                If Not String.IsNullOrEmpty(sIN.Trim) Then
                    Dim sDates As String() = sIN.Split(Sep)
                    If sDates IsNot Nothing Then
                        If sDates.Count >= 1 Then
                            For Each sDate As String In sDates
                                If Not String.IsNullOrEmpty(sDate) Then
                                    If Not String.IsNullOrEmpty(sDate.Trim) Then
                                        listTemp.Add(sDate.Trim)
                                    End If
                                End If
                            Next
                            ' Assigns a new list object, so references to the old list taken
                            ' through GetDates no longer affect the trigger.
                            mvarDates = listTemp
                            Exit Sub
                        End If
                    End If

                End If
            End If
            mvarDates.Clear()
        End Sub
        ''' <summary>
        ''' Returns Date.MinValue as 'no date' for empty input and for text that neither
        ''' Date.TryParse nor the numeric fallback can read; TriggerTrue treats MinValue as an
        ''' unusable entry.
        ''' </summary>
        Private Function ParseDateString(dte As String) As Date
            If StringIsNullOrEmpty(dte) Then
                Return Date.MinValue
            End If
            Dim sret As String = ""
            Dim dtRet As Date = Date.MinValue
            ' The text first goes through DateStringDisplayFormat, and the parse is done on that
            ' result rather than on the raw input.
            sret = DateStringDisplayFormat(dte, True)
            ' Only purely numeric text reaches ParseExact with the listed formats; if that also
            ' fails the result is MinValue.
            If Date.TryParse(sret, dtRet) = False Then
                If IsNumeric(sret) Then
                    Try
                        Dim formats As String() = {"m", "mm", "mmm"}
                        dtRet = Date.ParseExact(sret, formats, CultureInfo.CurrentCulture, Globalization.DateTimeStyles.NoCurrentDateDefault)
                    Catch ex As Exception
                        If sret = "" Then
                            dtRet = DateAdd(DateInterval.Minute, 0, TimeSpan.Zero)
                        Else
                            dtRet = Date.MinValue
                        End If
                    End Try
                Else
                    dtRet = Date.MinValue
                End If
            End If
            Return dtRet
        End Function

        Private Function myDateStringToCollection(DS As String) As System.Collections.Generic.List(Of DateTime)

            If DS Is Nothing Then
                Return Nothing
            End If

            If DS.Trim() = "" Then
                Return Nothing
            End If
            Dim ListDate As New System.Collections.Generic.List(Of Date)

            Dim rDate As Date
            Dim idx As Integer
            Dim DStringArray() As String = Split(DS, ",")


            For idx = 0 To UBound(DStringArray)
                If Not String.IsNullOrEmpty(DStringArray(idx)) Then
                    If Not String.IsNullOrEmpty(DStringArray(idx).Trim()) Then
                        Try
                            rDate = ParseDateString(DStringArray(idx).Trim())
                            If rDate = Nothing Then
                            Else
                                ListDate.Add(rDate)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next

            Return ListDate

        End Function

        ''' <summary>
        ''' Maps the lowest set HSDAY bit to a .NET DayOfWeek number: Monday bit 1 gives 1 through
        ''' Saturday bit 32 gives 6, and Sunday bit 64 gives 0. Only the lowest bit counts, e.g. 65
        ''' (Monday and Sunday) gives 1, and no bit set also gives 1.
        ''' </summary>
        Private Function ConvertHSDOWToNetDOW(ByVal hsDOW As Integer) As Integer
            If hsDOW And 1 Then
                Return 1
            ElseIf hsDOW And 2 Then
                Return 2
            ElseIf hsDOW And 4 Then
                Return 3
            ElseIf hsDOW And 8 Then
                Return 4
            ElseIf hsDOW And 16 Then
                Return 5
            ElseIf hsDOW And 32 Then
                Return 6
            ElseIf hsDOW And 64 Then
                Return 0
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Determines whether this trigger's condition is true for the given date.
        ''' </summary>
        ''' <param name="TrigDate"></param>
        Public Function TriggerTrue(ByVal TrigDate As DateTime) As Boolean
            ' Evaluates the condition for TrigDate; the subtype is cast and any number outside 1
            ' to 12 returns False before dispatch.
            Dim enSubtrig As EvTrig_DATE_DAY.enumDATE_Subtrigger = CType(mvarTriggerSubType, EvTrig_DATE_DAY.enumDATE_Subtrigger)

            'make sure...
            If Not [Enum].IsDefined(GetType(enumDATE_Subtrigger), enSubtrig) Then
                Return False
            End If

            Select Case enSubtrig
                ' True when TrigDate's calendar day equals any stored date that parses; time of
                ' day is ignored on both sides and unreadable entries are skipped.
                Case EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_IS
                    'Evaluate date itself
                    Dim dtList As New System.Collections.Generic.List(Of DateTime)
                    If mvarDates Is Nothing Then
                        Return False
                    ElseIf mvarDates.Count < 1 Then
                        Return False
                    Else
                        Dim dt As DateTime
                        For Each sDate As String In mvarDates
                            If Not StringIsNullOrEmpty(sDate) Then
                                dt = ParseDateString(sDate)
                                If Not Date.Equals(dt, Date.MinValue) Then
                                    dtList.Add(dt)
                                End If
                            End If
                        Next
                    End If
                    For Each dt As Date In dtList
                        If TrigDate.Date = dt.Date Then
                            Return True
                        End If
                    Next
                    Return False

                ' Every stored date must parse and fall strictly after TrigDate's day, so TrigDate
                ' must precede the earliest one. Any unreadable entry returns False, and an empty
                ' list returns True because the loop never runs. E.g. dates on the 10th and 20th
                ' with TrigDate on the 15th: the 10th is not after the 15th, so False.
                Case EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_BEFORE
                    'Evaluate date itself
                    For Each sDate As String In Me.mvarDates
                        If Not StringIsNullOrEmpty(sDate) Then
                            Dim dtBefore As Date = Date.MinValue
                            dtBefore = ParseDateString(sDate)
                            If Date.Equals(dtBefore.Date, Date.MinValue) Then Return False
                            If TrigDate.Date >= dtBefore.Date Then Return False
                        End If
                    Next
                    Return True

                ' Mirror of DATE_BEFORE: every stored date must parse and fall strictly before
                ' TrigDate's day, so TrigDate must follow the latest one; an empty list again
                ' returns True.
                Case EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_AFTER
                    'Evaluate date itself
                    For Each sDate As String In mvarDates
                        If Not StringIsNullOrEmpty(sDate) Then
                            Dim dtAfter As Date = Date.MinValue
                            dtAfter = ParseDateString(sDate)
                            If Date.Equals(dtAfter.Date, Date.MinValue) Then Return False
                            If TrigDate.Date <= dtAfter.Date Then Return False
                        End If
                    Next
                    Return True
                ' All_Days returns True at once; otherwise the trigger day matches when its own
                ' bit or its group's full bits are set. TrigDate.DayOfWeek uses .NET numbering and
                ' is matched to HSDAY bits by name here.
                Case EvTrig_DATE_DAY.enumDATE_Subtrigger.DOW
                    'Check for "All"
                    If (mvarHSDOW And HSDAY.All_Days) = HSDAY.All_Days Then Return True
                    'Check for weekends and weekdays, and specific days
                    Select Case TrigDate.DayOfWeek
                        Case DayOfWeek.Sunday
                            If (mvarHSDOW And HSDAY.Sunday) = HSDAY.Sunday Then Return True
                            If (mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends Then Return True
                        Case DayOfWeek.Monday
                            If (mvarHSDOW And HSDAY.Monday) = HSDAY.Monday Then Return True
                            If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then Return True
                        Case DayOfWeek.Tuesday
                            If (mvarHSDOW And HSDAY.Tuesday) = HSDAY.Tuesday Then Return True
                            If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then Return True
                        Case DayOfWeek.Wednesday
                            If (mvarHSDOW And HSDAY.Wednesday) = HSDAY.Wednesday Then Return True
                            If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then Return True
                        Case DayOfWeek.Thursday
                            If (mvarHSDOW And HSDAY.Thursday) = HSDAY.Thursday Then Return True
                            If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then Return True
                        Case DayOfWeek.Friday
                            If (mvarHSDOW And HSDAY.Friday) = HSDAY.Friday Then Return True
                            If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then Return True
                        Case DayOfWeek.Saturday
                            If (mvarHSDOW And HSDAY.Saturday) = HSDAY.Saturday Then Return True
                            If (mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends Then Return True
                    End Select
                    Return False
                ' Finds the date of the chosen ordinal day in the anchor month and compares it
                ' with TrigDate; the three settings are checked first and any invalid one returns
                ' False.
                Case EvTrig_DATE_DAY.enumDATE_Subtrigger.SPECIFIC_DAY 'HSDAY from HSDOW, Day Of the Week, HSMonth
                    If Not [Enum].IsDefined(GetType(enumDAY_IS_TYPE), mvarDayType) Then Return False
                    If Not ValidHSDay(mvarHSDOW) Then
                        Return False
                    End If

                    If Not [Enum].IsDefined(GetType(enumHSMonth), mvarHSMonth) Then Return False
                    Dim dtWhat As DateTime
                    Dim dtGet As DateTime

                    ' The anchor is today's date for Any_Month, otherwise the first of the chosen
                    ' month in the current year; in both cases the system clock, not TrigDate,
                    ' decides the month and year.
                    If mvarHSMonth = enumHSMonth.Any_Month Then
                        dtWhat = DateTime.Now
                        dtGet = Date.Parse(dtWhat.ToShortDateString())
                    Else
                        ' GetMonthName is one-based, so the zero-based enumHSMonth gets +1, e.g.
                        ' March (2) asks for month 3; the text built from it is parsed back with
                        ' Date.Parse in the current culture.
                        Dim csm As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(CInt(mvarHSMonth) + 1)
                        Dim csd As String = " 1, "
                        Dim csy As String = DateAndTime.Year(DateAndTime.Now).ToString
                        dtGet = Date.Parse(csm & csd & csy)
                    End If
                    Dim dateSelected As Date
                    Dim dayob As Date
                    Dim dt1 As Date
                    Dim dtm As Date
                    ' With all five weekday bits set, the ordinal counts weekdays of the month
                    ' rather than one particular day.
                    If (mvarHSDOW And HSDAY.Weekdays) = HSDAY.Weekdays Then
                        'This uses the first weekday of the month as the starting point.
                        If mvarDayType = enumDAY_IS_TYPE.LAST Then
                            ' For LAST, the latest of the five last-Monday through last-Friday
                            ' dates is the last weekday of the month.
                            dt1 = Date.MinValue
                            For DayOfWeek2 As System.DayOfWeek = DayOfWeek.Monday To DayOfWeek.Friday
                                dtWhat = GetSpecialDay_Real(DayOfWeek2, mvarDayType, dtGet, False)
                                dayob = dtWhat
                                If dayob > dt1 Then
                                    dt1 = dayob
                                End If
                            Next
                        Else
                            ' Otherwise the earliest of the five first-weekday dates is the
                            ' month's first weekday.
                            dt1 = Date.MaxValue
                            For DayOfWeek2 As System.DayOfWeek = DayOfWeek.Monday To DayOfWeek.Friday
                                dtWhat = GetSpecialDay_Real(DayOfWeek2, enumDAY_IS_TYPE.FIRST, dtGet, False)
                                dayob = dtWhat
                                If dayob < dt1 Then
                                    dt1 = dayob
                                End If
                            Next
                            dayob = dt1
                            ' Steps forward by the ordinal's numeric value minus one and moves two
                            ' days on if that lands on a weekend; e.g. with the 1st on a Thursday,
                            ' an ordinal of value 3 gives Saturday the 3rd and then Monday the
                            ' 5th.
                            dt1 = DateAdd(DateInterval.Day, CInt(mvarDayType) - 1, dayob)
                            If dt1.DayOfWeek = DayOfWeek.Saturday Or dt1.DayOfWeek = DayOfWeek.Sunday Then
                                dt1 = DateAdd(DateInterval.Day, 2, dt1)
                            End If
                        End If
                        If TrigDate.Date = dt1.Date Then
                            Return True
                        Else
                            Return False
                        End If

                    ElseIf (mvarHSDOW And HSDAY.Weekends) = HSDAY.Weekends Then
                        ' With both weekend bits set, dtm starts at the earliest first Saturday or
                        ' Sunday, or for LAST the latest last Saturday or Sunday; the loop with
                        ' Step 6 visits just DayOfWeek 0 and 6.
                        If mvarDayType = enumDAY_IS_TYPE.LAST Then
                            dtm = Date.MinValue
                            For DayOfWeek2 As System.DayOfWeek = DayOfWeek.Sunday To DayOfWeek.Saturday Step 6
                                dtWhat = GetSpecialDay_Real(DayOfWeek2, mvarDayType, dtGet, False)
                                dayob = dtWhat
                                If dayob > dtm Then
                                    dtm = dayob
                                End If
                            Next
                        Else
                            dtm = Date.MaxValue
                            For DayOfWeek2 As System.DayOfWeek = DayOfWeek.Sunday To DayOfWeek.Saturday Step 6
                                dtWhat = GetSpecialDay_Real(DayOfWeek2, enumDAY_IS_TYPE.FIRST, dtGet, False)
                                dayob = dtWhat
                                If dayob < dtm Then
                                    dtm = dayob
                                End If
                            Next
                        End If
                        ' Offsets from the first weekend day reach the nth weekend day. With the
                        ' 1st a Sunday the weekend days are 1, 7, 8, 14, 15, so SECOND adds 6,
                        ' THIRD 7, FOURTH 13, FIFTH 14; with the 1st a Saturday they are 1, 2, 8,
                        ' 9, 15. FIRST and LAST keep dtm.
                        Select Case mvarDayType
                            Case enumDAY_IS_TYPE.FIRST
                            Case enumDAY_IS_TYPE.SECOND
                                If dtm.DayOfWeek = DayOfWeek.Saturday Then
                                    dtm = DateAdd(DateInterval.Day, 1, dtm)
                                ElseIf dtm.DayOfWeek = DayOfWeek.Sunday Then
                                    dtm = DateAdd(DateInterval.Day, 6, dtm)
                                End If
                            Case enumDAY_IS_TYPE.THIRD
                                dtm = DateAdd(DateInterval.Day, 7, dtm)
                            Case enumDAY_IS_TYPE.FOURTH
                                If dtm.DayOfWeek = DayOfWeek.Saturday Then
                                    dtm = DateAdd(DateInterval.Day, 8, dtm)
                                ElseIf dtm.DayOfWeek = DayOfWeek.Sunday Then
                                    dtm = DateAdd(DateInterval.Day, 13, dtm)
                                End If
                            Case enumDAY_IS_TYPE.FIFTH
                                If dtm.DayOfWeek = DayOfWeek.Saturday Then
                                    dtm = DateAdd(DateInterval.Day, 14, dtm)
                                ElseIf dtm.DayOfWeek = DayOfWeek.Sunday Then
                                    dtm = DateAdd(DateInterval.Day, 14, dtm)
                                End If
                            Case enumDAY_IS_TYPE.LAST
                        End Select

                        'We have the weekend day of the month
                        If TrigDate.Date = dtm.Date Then
                            Return True
                        Else
                            Return False
                        End If

                    Else 'a single day of the week
                        ' A single day is converted to its .NET DayOfWeek by its lowest bit, and
                        ' GetSpecialDay_Real finds that ordinal in the anchor month.
                        dateSelected = GetSpecialDay_Real(CType(ConvertHSDOWToNetDOW(mvarHSDOW), [DayOfWeek]), mvarDayType, dtGet, False)

                        If TrigDate.Date = dateSelected.Date Then Return True
                    End If
                    'Day of the week that both fits the required day of the week AND the daytype (first, second third fourth fifth last)
                    Return False

                ' Parity of TrigDate's day of month or day of year decides the result.
                Case EvTrig_DATE_DAY.enumDATE_Subtrigger.MONTH_EVEN, EvTrig_DATE_DAY.enumDATE_Subtrigger.MONTH_ODD, EvTrig_DATE_DAY.enumDATE_Subtrigger.YEAR_EVEN, EvTrig_DATE_DAY.enumDATE_Subtrigger.YEAR_ODD

                    ' Switches on mvarEvenOddType, set by the TriggerSubType setter, so a subtype
                    ' and even/odd type that disagree follow the even/odd type; an unset type
                    ' returns False.
                    Select Case mvarEvenOddType
                        Case EvTrig_DATE_DAY.enumDAY_EVENODD_TYPE.MONTH_EVEN 'check for even day of the month
                            If EvenOddMonth_Real(TrigDate) = enumDAY_EvenOdd.Even Then Return True
                        Case EvTrig_DATE_DAY.enumDAY_EVENODD_TYPE.MONTH_ODD 'check for odd day of the month
                            If EvenOddMonth_Real(TrigDate) = enumDAY_EvenOdd.Odd Then Return True
                        Case EvTrig_DATE_DAY.enumDAY_EVENODD_TYPE.YEAR_EVEN 'check for even day of the year
                            If EvenOddDay_Real(TrigDate) = enumDAY_EvenOdd.Even Then Return True
                        Case EvTrig_DATE_DAY.enumDAY_EVENODD_TYPE.YEAR_ODD 'check for odd day of the year
                            If EvenOddDay_Real(TrigDate) = enumDAY_EvenOdd.Odd Then Return True
                    End Select
                    Return False
                ' Compares today's day of year, day of month or week number with mvarNumValue; the
                ' period and comparison must be valid and the number at least 1.
                Case EvTrig_DATE_DAY.enumDATE_Subtrigger.DAY_WEEK_NUMBER
                    'check for day/week of the month/year
                    If Not [Enum].IsDefined(GetType(enumNUMBER_of_M_Y), mvarNumberOf) Then Return False
                    If Not [Enum].IsDefined(GetType(enumDATE_Compare), mvarCompare) Then Return False
                    If mvarNumValue < 1 Then Return False
                    Dim NumOf As Integer
                    Select Case mvarNumberOf
                        Case EvTrig_DATE_DAY.enumNUMBER_of_M_Y.DAY_OF_YEAR_IS
                            If mvarNumValue > 366 Then Return False 'range check
                            ' The measured number comes from the system clock (Now), not from
                            ' TrigDate, for all three periods.
                            NumOf = Now.DayOfYear
                        Case EvTrig_DATE_DAY.enumNUMBER_of_M_Y.DAY_OF_MONTH_IS
                            If mvarNumValue > 31 Then Return False 'range check
                            NumOf = Now.Day
                        Case EvTrig_DATE_DAY.enumNUMBER_of_M_Y.WEEK_OF_YEAR_IS
                            If mvarNumValue > 52 Then Return False 'range check
                            NumOf = WeekNumber_Real(Now, 0)
                    End Select
                    ' E.g. DAY_OF_MONTH_IS, BEFORE and 10 are true on days 1 to 9 and false from
                    ' the 10th on.
                    Select Case mvarCompare
                        Case EvTrig_DATE_DAY.enumDATE_Compare.AT
                            If NumOf = mvarNumValue Then Return True
                        Case EvTrig_DATE_DAY.enumDATE_Compare.AFTER
                            If NumOf > mvarNumValue Then Return True
                        Case EvTrig_DATE_DAY.enumDATE_Compare.BEFORE
                            If NumOf < mvarNumValue Then Return True
                    End Select
                    Return False
                ' Counts weekdays or weekend days in the stored range and compares that count with
                ' mvarNumValue; TrigDate plays no part, so the result depends only on the stored
                ' range and number.
                Case EvTrig_DATE_DAY.enumDATE_Subtrigger.DAYS_BETWEEN

                    ' Date.Parse throws on text it cannot read, and that exception leaves this
                    ' method; TriggerConfigured checks the same strings beforehand with a Try.
                    Dim dtStart As Date = Date.Parse(DateStringDisplayFormat(Me.mvarBetween_Start, True))
                    Dim dtEnd As Date = Date.Parse(DateStringDisplayFormat(Me.mvarBetween_End, True))
                    Dim iDaysNum As Integer
                    'weekdays or weekend days specific?
                    Select Case mvarBetweenType
                        ' A reversed range is swapped before counting, so start and end give the
                        ' same count in either order.
                        Case EvTrig_DATE_DAY.enumDAYS_BETWEEN.WEEKDAYS_BETWEEN
                            If dtStart > dtEnd Then iDaysNum = WeekDays_Real(dtEnd, dtStart) Else iDaysNum = WeekDays_Real(dtStart, dtEnd)
                        Case EvTrig_DATE_DAY.enumDAYS_BETWEEN.WEEKEND_DAYS_BETWEEN
                            If dtStart > dtEnd Then iDaysNum = WeekEndDays_Real(dtEnd, dtStart) Else iDaysNum = WeekEndDays_Real(dtStart, dtEnd)
                    End Select
                    'compare the number of weekdays or weekend days between the two dates to the number selected by the user.
                    Select Case mvarCompare
                        ' An unset between-type leaves iDaysNum at 0, which is then compared like
                        ' any other count.
                        Case EvTrig_DATE_DAY.enumDATE_Compare.AFTER
                            If iDaysNum > mvarNumValue Then Return True
                        Case EvTrig_DATE_DAY.enumDATE_Compare.AT
                            If iDaysNum = mvarNumValue Then Return True
                        Case EvTrig_DATE_DAY.enumDATE_Compare.BEFORE
                            If iDaysNum < mvarNumValue Then Return True
                    End Select
                    Return False
                ' Compares the days left in the year or month, or weeks left in the year, with
                ' mvarNumValue; period and comparison must be valid and the number at least 1.
                Case EvTrig_DATE_DAY.enumDATE_Subtrigger.AMOUNT_LEFT

                    'check for amount left in month or year
                    If Not [Enum].IsDefined(GetType(enumD_W_LEFT_M_Y), mvarNumberLeft) Then Return False
                    If Not [Enum].IsDefined(GetType(enumDATE_Compare), mvarCompare) Then Return False
                    If mvarNumValue < 1 Then Return False

                    Dim iAmt As Integer
                    ' The amounts are computed without TrigDate.
                    Select Case mvarNumberLeft
                        Case enumD_W_LEFT_M_Y.DAYS_LEFT_YEAR
                            iAmt = DaysLeftInYear_Real()
                        Case enumD_W_LEFT_M_Y.DAYS_LEFT_MONTH
                            iAmt = DaysLeftInMonth_Real()
                        Case enumD_W_LEFT_M_Y.WEEKS_LEFT
                            iAmt = WeeksLeftInYear_Real(0)
                    End Select

                    ' E.g. WEEKS_LEFT, AFTER and 10 are true while more than 10 weeks remain;
                    ' BEFORE and 10 are true once fewer than 10 remain.
                    Select Case Me.mvarCompare
                        Case enumDATE_Compare.AT
                            If iAmt = mvarNumValue Then Return True
                        Case enumDATE_Compare.AFTER
                            If iAmt > mvarNumValue Then Return True
                        Case enumDATE_Compare.BEFORE
                            If iAmt < mvarNumValue Then Return True
                    End Select
                    Return False
                Case Else
                    Return False
            End Select

        End Function
    End Class
End Namespace
