Imports System.Text
Imports HomeSeerAPI
Imports HSCF.Utils
Imports System.Web
Imports ZenmeTo.NotificationManager

Namespace Classes

#Region "Timer Triggers (BUILT IN)"

    ''' <summary>
    ''' A Built in Timer Trigger
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> Public Class EvTrig_TIMER
        Implements EvTrig_BASE


        ''' <summary>
        ''' A user message to send with the execution of the associated action
        ''' </summary>
        ''' <value>A string</value>
        ''' <returns>A string</returns>
        ''' <remarks></remarks>
        <Newtonsoft.Json.JsonIgnore()> _
        Public Property [UIMessage]() As String Implements EvTrig_BASE.UIMessage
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
        Private mvarMessage As String = ""

        'This should be overriden
        Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The Timer Sub Trigger type
        ''' </summary>
        ''' <value>Type as Integer</value>
        ''' <returns>Type as Integer</returns>
        ''' <remarks>The algorithm test which subtrigger is selected</remarks>
        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(ByVal Value As Integer)
                mvarTriggerSubType = Value
            End Set
        End Property
        Private mvarTriggerSubType As Integer

        Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Return 3
            End Get
        End Property

        ''' <summary>
        ''' Returns the sub trigger's name for the passed id
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property

        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Dim iType As Integer

                ' A negative id means the currently stored sub type; unknown ids give an empty
                ' name.
                If iSubTrig < 0 Then iType = mvarTriggerSubType Else iType = iSubTrig

                Select Case iType
                    Case 1
                        ' Sub type 1 reads "Is" when Condition is set and "Becomes" otherwise;
                        ' FormatUI uses the same split.
                        If Me.Condition Then Return "A Timer's Value Is..." Else Return "A Timer's Value Becomes..."
                    Case 2
                        Return "A Timer's Value is Less than..."
                    Case 3
                        Return "A Timer's Value is More than..."
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Had the user finished configuring this trigger
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>Boolean</returns>
        ''' <remarks>This sets the TRIGGER_CONFIGURED bit in Misc</remarks>
        Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                ' Reading this property also sets or clears the TRIGGER_CONFIGURED bit in the Misc
                ' flags. The trigger counts as configured only for sub types 1 to 3, and only
                ' while mvarTIMER returns a timer for the stored name. The result can therefore
                ' change between reads without any change to this object.
                Dim lTmp As Boolean = True

                Select Case mvarTriggerSubType
                    Case 1, 2, 3
                        If mvarTIMER Is Nothing Then lTmp = False
                    Case Else
                        lTmp = False
                End Select

                If lTmp Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If

                Return lTmp
            End Get
        End Property

        ''' <summary>
        ''' The user name for the trigger
        ''' </summary>
        ''' <value>String</value>
        ''' <returns>String</returns>
        ''' <remarks>This is the user friendly name of the trigger's type</remarks>
        Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
            Get
                Return "A Timer's Value is..."
            End Get
        End Property

        Public ReadOnly Property Version() As Double
            Get
                Return (2.0)
            End Get
        End Property



        ''' <summary>
        ''' The TriggerGroup ID used to associate this trigger and its conditions into 
        ''' groups that activate a corresponding action
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        <System.ComponentModel.DefaultValue(0), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> _
        Public Property TriggerGroupID() As Int16 Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal value As Int16)
                mvarTriggerGroupID = value
            End Set
        End Property
        Private mvarTriggerGroupID As Int16

        ''' <summary>
        ''' The reference number of the based event
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Public Property evRef() As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property
        Private mvarRef As Integer

        ''' <summary>
        ''' Returns the type of trigger this class is
        ''' </summary>
        ''' <value>TRIGGER_TYPE Enum</value>
        ''' <returns>TRIGGER_TYPE</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_TIMER
            End Get
        End Property

        ''' <summary>
        ''' Internally used variable to store and pass the trigger's Misc to other functions that
        ''' do not have coverage of this trigger by its EvTrig_BASE Interface
        ''' </summary>
        ''' <value>UInt32</value>
        ''' <returns>UInt32</returns>
        ''' <remarks></remarks>
        <Newtonsoft.Json.JsonIgnore()> _
        Public Property iTrigMisc() As UInt32 Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal value As UInt32)
                mvarTrigMISC = value
            End Set
        End Property
        Private mvarTrigMISC As UInt32

        ''' <summary>
        ''' Is the trigger misc of check misc selected
        ''' </summary>
        ''' <param name="CheckMisc">EVENT TRIGGER MISC</param>
        ''' <returns>TRUE or FALSE</returns>
        ''' <remarks></remarks>
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            ' Any set bit of CheckMisc makes this True, so a mask with several flags tests for at
            ' least one of them, not all.
            If (Me.mvarTrigMISC And CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Sets EVENT TRIGGER MISC
        ''' </summary>
        ''' <param name="Misc">EVENT TRIGGER MISC</param>
        ''' <remarks></remarks>
        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            Me.mvarTrigMISC = Me.mvarTrigMISC Or Misc
        End Sub

        ''' <summary>
        ''' Clears EVENT TRIGGER MISC
        ''' </summary>
        ''' <param name="Misc">EVENT TRIGGER MISC</param>
        ''' <remarks></remarks>
        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            ' Clears only the bits in Misc; all other flags keep their values.
            Me.mvarTrigMISC = Me.mvarTrigMISC And Not Misc
        End Sub



        ''' <summary>
        ''' Sub types outside 1 to 3 have no settings and render nothing.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI

            Dim bldr As New Text.StringBuilder

            Try
                Select Case mvarTriggerSubType
                    Case 1, 2, 3

                        bldr.Append(BuildTimerNameSelect(sUnique))

                        ' ProcessPostUI chooses its handling by the decoded Name_or_ID values
                        ' "TimerValue" and "TimerNameSelect". These base ids must stay in step
                        ' with those cases.
                        Dim jqTimeSpanPicker As New clsJQuery.jqTimeSpanPicker("TimerValue" & sUnique, "Time:", "Events", False)
                        jqTimeSpanPicker.showSeconds = True
                        jqTimeSpanPicker.showDays = True
                        jqTimeSpanPicker.defaultTimeSpan = mvarTrigger
                        jqTimeSpanPicker.width = 3
                        jqTimeSpanPicker.submitForm = True
                        bldr.Append(jqTimeSpanPicker.Build())
                    Case Else
                        Return ""
                End Select

            Catch ex As Exception
                bldr.Append("Error building Timer UI: " & ex.Message)
            End Try

            Return bldr.ToString

        End Function

        ''' <summary>
        ''' Builds the timer overlay and a drop list of all timers sorted by name, preselecting the
        ''' current one when it is still listed.
        ''' </summary>
        Friend Function BuildTimerNameSelect(ByVal sUnique As String) As String
            Dim dTimers() As clsTIMER = Nothing
            Dim sortedStrings As New SortedList
            Dim bSelected As Boolean = False
            Dim bldr As New Text.StringBuilder
            Dim sSelected As String = ""

            Try
                If Not Me.mvarTIMER Is Nothing Then
                    sSelected = Me.mvarTIMER.TimerName
                End If

                If sSelected Is Nothing Then sSelected = ""

                dTimers = EventManager.GetTimers()

                'fill sortedstrings with the timer names
                'this will make a list of timers sorted by timer name
                If Not (dTimers Is Nothing) AndAlso dTimers.Count > 0 Then
                    For Each dTimer As clsTIMER In dTimers
                        If Not dTimer Is Nothing Then
                            Try
                                ' SortedList throws on a duplicate key, and the empty catch drops
                                ' the repeat, so timers whose trimmed names are equal appear only
                                ' once.
                                sortedStrings.Add(dTimer.TimerName.Trim, dTimer.TimerName.Trim)
                                ' bSelected needs an exact, case-sensitive match after trimming.
                                ' Without one, the list starts with the placeholder and nothing
                                ' else is preselected.
                                If Not String.IsNullOrEmpty(sSelected.Trim) Then
                                    If dTimer.TimerName.Trim = sSelected.Trim Then
                                        bSelected = True
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                End If

                ' The overlay is added even when no timers exist; the drop list below is emitted
                ' only when at least one name was collected.
                bldr.Append(TimerOverlay(sUnique, sSelected, "events", False))

                'now sorted by timer name
                If sortedStrings.Count > 0 Then
                    bldr.Append("Timer:")
                    Dim jqDropList As New clsJQuery.jqDropList("TimerNameSelect" & sUnique, "Events", True)

                    ' The placeholder posts an empty value, which ProcessPostUI ignores, so
                    ' leaving it selected keeps the current timer.
                    If bSelected = False Then jqDropList.AddItem("(Select A Timer)", "", True)
                    Dim sName As String = ""
                    For iSort As Integer = 0 To (sortedStrings.Count - 1)
                        sName = sortedStrings.GetByIndex(iSort)
                        If Global_Utils.StringIsNullOrEmpty(sName) = False Then
                            If bSelected And sName.Trim = sSelected.Trim Then
                                jqDropList.AddItem(sName, sName, True)
                            Else
                                jqDropList.AddItem(sName, sName, False)
                            End If
                        End If
                    Next
                    bldr.Append(jqDropList.Build)
                End If
            Catch ex As Exception
                bldr.Append("Error building Timer UI: " & ex.Message)
            End Try

            Return bldr.ToString
        End Function

        ''' <summary>
        ''' Data is a URL-encoded form post. Only keys that decode to this trigger's group and
        ''' TriggerID are handled; the "id" key and all other keys are skipped. All fields are read
        ''' first, then the selection is applied, then a rename, so a rename in the same post
        ''' applies to the timer just selected. Returns the collected error text, which is empty on
        ''' success.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI

            If Global_Utils.StringIsNullOrEmpty(Data) Then
                Return ""
            End If

            Dim nvcNVC As Specialized.NameValueCollection
            Dim bldrError As New Text.StringBuilder
            Dim sKey As String
            Dim sValue As String
            Dim CtrlInfo As eventsPageBuilder.EventWebControlInfo
            Dim NewName As Boolean = True
            Dim newTimerName As String = ""
            Dim bAdded As Boolean = False
            Dim dTimer As clsTIMER = Nothing
            Dim sTmerName As String = ""
            Dim sNewTimerName As String = ""
            Dim bImmediate As Boolean = False

            Try

                nvcNVC = System.Web.HttpUtility.ParseQueryString(Data)

                If nvcNVC IsNot Nothing AndAlso nvcNVC.Count > 0 Then
                    For i As Integer = 0 To (nvcNVC.Count - 1)
                        sKey = nvcNVC.GetKey(i)
                        sValue = nvcNVC(sKey).Trim
                        If sValue Is Nothing Then sValue = ""

                        If Global_Utils.StringIsNullOrEmpty(sKey) = False AndAlso sKey.Trim <> "id" Then
                            CtrlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim())

                            If CtrlInfo.Decoded AndAlso CtrlInfo.EventTriggerGroupID = Me.mvarTriggerGroupID And CtrlInfo.TriggerORActionID = TriggerID Then
                                Select Case CtrlInfo.Name_or_ID
                                    Case "SaveTimers"
                                        bImmediate = True
                                    Case "TimerValue"
                                        'in trigger will always be absolute time based
                                        If Global_Utils.StringIsNullOrEmpty(sValue.Trim) = False Then
                                            ' TryParse writes into a local first, so an unreadable
                                            ' value reports an error and keeps the stored time.
                                            ' TimeSpan rules apply: "1.02:03:04"
                                            ' is 1 day 2 h 3 min 4 s, "01:30:00" is 90 minutes,
                                            ' and a bare "5" is read as 5 days.
                                            Dim tsValue As TimeSpan
                                            If TimeSpan.TryParse(sValue.Trim, tsValue) = False Then
                                                'ERROR
                                                bldrError.Append("The time value " & sValue & " was not understood.")
                                            Else
                                                mvarTrigger = tsValue
                                            End If
                                        End If
                                    Case "TimerNameSelect", "TimerNameSelectTOO"
                                        If Global_Utils.StringIsNullOrEmpty(sValue.Trim) = False Then
                                            ' Values containing "(" are ignored here and in
                                            ' TimerRename and NewTimer. A timer whose name
                                            ' contains "(" cannot be chosen, renamed to or created
                                            ' from this form.
                                            If sValue.Contains("(") = False Then
                                                ' Once a timer has been created in this post, select
                                                ' fields that come later in the posted order are
                                                ' ignored, so the new timer stays selected.
                                                If bAdded = False Then
                                                    dTimer = Nothing
                                                    Try
                                                        dTimer = EventManager.TimerGet(sValue.Trim)
                                                    Catch ex As Exception
                                                        dTimer = Nothing
                                                    End Try
                                                    If Not dTimer Is Nothing Then
                                                        ' TimerNameSelect is the trigger's own choice;
                                                        ' TimerNameSelectTOO is only a candidate that also
                                                        ' needs SaveTimers in the same post.
                                                        If CtrlInfo.Name_or_ID = "TimerNameSelect" Then
                                                            sTmerName = dTimer.TimerName
                                                        Else
                                                            sNewTimerName = dTimer.TimerName
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Case "TimerRename"
                                        'NEW NAME to rename
                                        If Global_Utils.StringIsNullOrEmpty(sValue.Trim) = False Then
                                            If sValue.Contains("(") = False Then
                                                newTimerName = sValue
                                            End If
                                        End If
                                    Case "NewTimer"
                                        'name and create
                                        If Global_Utils.StringIsNullOrEmpty(sValue.Trim) = False Then
                                            If sValue.Contains("(") = False Then
                                                ' This is set before the existence check, so any
                                                ' non-empty NewTimer value suppresses the rename
                                                ' step below, even when creation fails or the name
                                                ' is taken.
                                                NewName = False
                                                Try
                                                    If EventManager.TimerExists(sValue.Trim) = True Then
                                                        'ERROR
                                                        bldrError.Append("The new timer name provided (" & sValue.Trim & ") already exists as a timer.  Please choose another.")
                                                    Else
                                                        'add one
                                                        dTimer = New clsTIMER(sValue.Trim)
                                                        If EventManager.AddTimer(dTimer) = True Then
                                                            ' Only the name is kept; mvarTIMER resolves it again
                                                            ' on each use.
                                                            mvarTIMERName = dTimer.TimerName
                                                            bAdded = True
                                                        Else
                                                            'ERROR
                                                            bldrError.Append("Failed to add the new timer to the system.  Please try again.")
                                                        End If
                                                    End If

                                                Catch ex As Exception
                                                    bldrError.Append("Exception adding the new timer: " & ex.Message)
                                                End Try
                                            End If
                                        End If

                                End Select
                            End If

                        End If
                    Next

                    ' A timer picked in TimerNameSelectTOO is applied only when SaveTimers was
                    ' also posted; otherwise the TimerNameSelect choice is applied. Either way the
                    ' stored name is the one EventManager returns, and a name that does not
                    ' resolve leaves the current timer unchanged.
                    If bImmediate And Not String.IsNullOrEmpty(sNewTimerName) Then
                        'load new name 
                        dTimer = Nothing
                        Try
                            dTimer = EventManager.TimerGet(sNewTimerName.Trim)
                        Catch ex As Exception
                            dTimer = Nothing
                        End Try
                        If Not dTimer Is Nothing Then
                            Me.mvarTIMERName = dTimer.TimerName
                        End If
                    ElseIf Not String.IsNullOrEmpty(sTmerName) Then
                        'load in name
                        dTimer = Nothing
                        Try
                            dTimer = EventManager.TimerGet(sTmerName.Trim)
                        Catch ex As Exception
                            dTimer = Nothing
                        End Try
                        If Not dTimer Is Nothing Then
                            Me.mvarTIMERName = dTimer.TimerName
                        End If
                    End If


                    ' The rename is skipped whenever a NewTimer value was posted. A target name
                    ' already in use is reported as an error, and neither timer is touched.
                    If NewName = True AndAlso Not Global_Utils.StringIsNullOrEmpty(newTimerName) Then
                        'probably means timerselect was used so rename to set new name
                        Try
                            If EventManager.TimerExists(newTimerName.Trim) = True Then
                                'ERROR
                                bldrError.Append("The timer name " & newTimerName.Trim & " already exists.  Please choose another.")
                            Else
                                'find old and rename
                                Dim sTName As String = ""
                                If Not Me.mvarTIMER Is Nothing Then
                                    sTName = mvarTIMER.TimerName
                                    If Not Global_Utils.StringIsNullOrEmpty(sTName) Then


                                        ' The new name is looked up again afterwards and stored
                                        ' only if found; otherwise mvarTIMERName keeps the old
                                        ' name.
                                        EventManager.TimerRename(sTName.Trim, newTimerName.Trim)

                                        dTimer = Nothing

                                        Try
                                            dTimer = EventManager.TimerGet(newTimerName.Trim)
                                        Catch ex As Exception
                                            dTimer = Nothing
                                        End Try
                                        If Not dTimer Is Nothing Then
                                            Me.mvarTIMERName = dTimer.TimerName
                                        End If

                                    End If
                                End If
                            End If

                        Catch ex As Exception
                            bldrError.Append("Exception processing timer rename: " & ex.Message)
                        End Try
                    End If
                End If
            Catch ex As Exception
                bldrError.Append("Error processing timer UI post: " & ex.Message)
            End Try

            Return bldrError.ToString
        End Function

        ''' <summary>
        ''' When the timer cannot be resolved, the text uses "A timer" as its name. Sub types
        ''' outside 1 to 3 give an empty string.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI

            Dim bldr As New Text.StringBuilder
            Dim sTimerName As String = ""
            If Not Me.mvarTIMER Is Nothing Then
                sTimerName = mvarTIMER.TimerName
            Else
                sTimerName = "A timer"
            End If

            Dim sTmerValue As String = ""
            sTmerValue = Global_Utils.FormatTimeSpan(mvarTrigger, True, True, False)

            Try
                Select Case mvarTriggerSubType
                    Case 1
                        If Me.Condition Then
                            Return "Timer " & sTimerName & "'s value is " & sTmerValue
                        Else
                            Return "Timer " & sTimerName & "'s value becomes " & sTmerValue
                        End If
                    Case 2
                        Return "Timer " & sTimerName & "'s value is less than " & sTmerValue
                    Case 3
                        Return "Timer " & sTimerName & "'s value is more than " & sTmerValue
                    Case Else
                        Return ""
                End Select

            Catch ex As Exception
                bldr.Append("Error formatting Timer trigger UI: " & ex.Message)
            End Try

            Return bldr.ToString

        End Function

        ''' <summary>
        ''' Is the trigger based on the TRUE condition of the selection (or subtrigger) or the NOT true condition
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        <System.ComponentModel.DefaultValue(False), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> _
        Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal Value As Boolean)
                'NOT USED IN R3XX
                mvarCondition = Value
            End Set
        End Property
        Private mvarCondition As Boolean


        ''' <summary>
        ''' Returns the timer's trigger time span
        ''' </summary>
        ''' <value>TimeSpan</value>
        ''' <returns>TimeSpan</returns>
        ''' <remarks></remarks>
        Public Function GetTimerTimespan() As TimeSpan
            Return mvarTrigger
        End Function

        ''' <summary>
        ''' Sets the timer's trigger time span
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SetTimerTimespan(ByVal ts As TimeSpan)
            mvarTrigger = ts
        End Sub

        ''' <summary>
        ''' Stores the name without checking that a timer exists; TriggerConfigured reports False
        ''' until the name resolves.
        ''' </summary>
        Public Sub SetTimerName(ByVal name As String)
            Me.mvarTIMERName = name
        End Sub

        ''' <summary>
        ''' Limited Accessibility timer object
        ''' </summary>
        ''' <value>Returns an clsTIMER object for the respective timer</value>
        ''' <returns>clsTIMER</returns>
        ''' <remarks>Limited Access</remarks>
        Private ReadOnly Property mvarTIMER() As clsTIMER
            Get
                ' Nothing is cached: each read looks the timer up by mvarTIMERName, so a rename
                ' made elsewhere leaves this trigger pointing at the old name. Returns Nothing
                ' when EventManager is not set, when the name is empty or blank, or when the
                ' lookup throws.
                If EventManager Is Nothing Then
                    Return Nothing
                End If
                If mvarTIMERName Is Nothing Then Return Nothing
                If String.IsNullOrEmpty(mvarTIMERName.Trim) Then Return Nothing
                Dim dTimer As clsTIMER = Nothing

                Try
                    dTimer = EventManager.TimerGet(mvarTIMERName)
                Catch ex As Exception
                    dTimer = Nothing
                End Try

                Return dTimer
            End Get
        End Property

        ''' <summary>
        ''' The now to be used qualified Timer Name for the Timer
        ''' </summary>
        ''' <value>UI Set string</value>
        ''' <returns>String</returns>
        ''' <remarks>No Spaces and must not begin with punctuation (no checking free text in built in events tho)</remarks>
        Public ReadOnly Property TimerName() As String
            Get
                ' Returns the stored name even when no timer by that name exists.
                If mvarTIMERName Is Nothing Then Return ""
                Return mvarTIMERName
            End Get
        End Property

        ''' <summary>
        ''' [Depreciated R4.1.7.25] The actual name of the Timer
        ''' --- No longer needs to qualify the timer name in version 4 (due to unique timer names)
        ''' </summary>
        ''' <value>String</value>
        ''' <returns>String</returns>
        ''' <remarks>This can be any UTF8 string</remarks>
        Public mvarTIMERName As String = ""

        ''' <summary>
        ''' This is the same field that GetTimerTimespan and SetTimerTimespan use: the target that
        ''' TriggerTrue compares the timer against.
        ''' </summary>
        Public Property Trigger_Time() As TimeSpan
            Get
                Return mvarTrigger
            End Get
            Set(ByVal Value As TimeSpan)
                mvarTrigger = Value
            End Set
        End Property
        Private mvarTrigger As TimeSpan
        Private mvarTriggered As Boolean
        Private mvarLast_Trigger_Time As DateTime
        Private mvarlasttriggertimevalid As Boolean

#Region "Trigger Logic"

        ''' <summary>
        ''' Returns the trigger state for this trigger's conditional state at a specified time  
        ''' </summary>
        ''' <param name="TimeVal">Datetime</param>
        ''' <returns>Boolean is trigger true at specified time for specified conditional state</returns>
        ''' <remarks>
        '''     Only one relevant condition's sub function (except for Multiple Times Triggers)
        '''     should implemented by any trigger type
        '''   
        '''     Test bit triggered before testing conditional state
        ''' </remarks>
        Public Function TriggerTrue(ByVal TimeVal As DateTime) As Boolean

            ' A trigger whose event cannot be found never fires, and a lookup exception is treated
            ' the same way.
            Dim oEvent As EventClass = Nothing

            Try
                oEvent = EventManager.GetEvent(evRef)
            Catch ex As Exception
                oEvent = Nothing
            End Try

            If oEvent Is Nothing Then
                Return False 'event gone?
            ElseIf gCatchingUp Then
                If oEvent.MiscCheck(evMISC.INCLUDE_PF) = False Then
                    'not included
                    Return False
                End If
            End If

            'now test
            If mvarTIMER Is Nothing Then Return False

            ' mvarTIMER does a fresh EventManager lookup on every use, so the timer is fetched
            ' again for each reference below. A timer value or trigger over 2147483647 seconds
            ' (about 24855 days) makes Convert.ToInt32 throw OverflowException, which this method
            ' does not catch.
            Select Case mvarTriggerSubType
                ' This fires only while the timer runs, and only when both sides round to the same
                ' whole second. Convert.ToInt32 rounds 89.6 s to 90, so a timer at 00:01:29.6
                ' matches a 00:01:30 trigger. Halves go to the even number, so 90.5 s also counts
                ' as 90. Evaluations before or after that second do not match.
                Case 1
                    'Has the timer stopped yet?
                    If Not mvarTIMER.Running Then Return False
                    'At Time
                    If Convert.ToInt32(mvarTIMER(TimeVal).TotalSeconds) = Convert.ToInt32(mvarTrigger.TotalSeconds) Then Return True
                ' The Running state is not checked here or in sub type 3, so a stopped timer is
                ' still compared by its value. With rounding, 29.4 s counts as 29 and is less than
                ' a 30 s trigger, while 29.6 s counts as 30 and is not.
                Case 2
                    'Less than time
                    If Convert.ToInt32(mvarTIMER(TimeVal).TotalSeconds) < Convert.ToInt32(mvarTrigger.TotalSeconds) Then Return True
                ' Strictly greater after rounding: a 30 s trigger needs a value that rounds to 31
                ' s or more, such as 30.6 s.
                Case 3
                    'more than time
                    If Convert.ToInt32(mvarTIMER(TimeVal).TotalSeconds) > Convert.ToInt32(mvarTrigger.TotalSeconds) Then Return True
            End Select

            Return False

        End Function

#End Region


    End Class
#End Region

#Region "Notification Triggers (BUILT IN)"

    ''' <summary>
    ''' A Built in Notification Trigger
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> Public Class EvTrig_NOTIFICATION
        Implements EvTrig_BASE

        ''' <summary>
        ''' A user message to send with the execution of the associated action
        ''' </summary>
        ''' <value>A string</value>
        ''' <returns>A string</returns>
        ''' <remarks></remarks>
        <Newtonsoft.Json.JsonIgnore()> _
        Public Property [UIMessage]() As String Implements EvTrig_BASE.UIMessage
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
        Private mvarMessage As String = ""

        'This should be overriden
        Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The Notification Sub Trigger type
        ''' </summary>
        ''' <value>Type as Integer</value>
        ''' <returns>Type as Integer</returns>
        ''' <remarks>The algorithm test which subtrigger is selected</remarks>
        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(ByVal Value As Integer)
                mvarTriggerSubType = Value
            End Set
        End Property
        Private mvarTriggerSubType As Integer

        Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                ' There is one sub type per NotificationCategory name plus a final Any
                ' Notification entry. With four category names, sub types 1 to 4 are categories
                ' and 5 is Any. Adding a category member moves the Any number that stored sub
                ' types refer to.
                Return [Enum].GetNames(GetType(ZenmeTo.NotificationManager.NotificationCategory)).Length + 1
            End Get

        End Property

        ''' <summary>
        ''' Returns the sub trigger's name for the passed id
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property

        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                If Me.Condition = True Then Return ""
                ' A negative id means the currently stored sub type.
                If iSubTrig < 0 Then iSubTrig = mvarTriggerSubType
                ' The highest sub type is checked first because it has no category behind it.
                If iSubTrig = SubTriggerCount Then
                    Return "Any Notification"
                Else
                    Dim iType As Integer

                    ' iSubTrig is 1-based, so it is shifted down by one to reach the category
                    ' value passed to Enum.GetName.
                    iType = iSubTrig - 1

                    If iType > SubTriggerCount - 2 Then
                        Return ""
                    Else
                        Return [Enum].GetName(GetType(ZenmeTo.NotificationManager.NotificationCategory), iType) & " Notification"
                    End If
                End If
            End Get
        End Property


        ''' <summary>
        ''' Had the user finished configuring this trigger
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>Boolean</returns>
        ''' <remarks>This sets the TRIGGER_CONFIGURED bit in Misc</remarks>
        ''' <remarks>Private Code for the Trigger Type</remarks>
        Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim lTmp As Boolean = True

                ' 0 means no sub type was chosen, and values above SubTriggerCount have neither a
                ' category nor the Any entry behind them. As with the timer trigger, reading this
                ' updates the TRIGGER_CONFIGURED bit.
                If mvarTriggerSubType = 0 Or mvarTriggerSubType > SubTriggerCount Then lTmp = False

                If lTmp Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If

                Return lTmp
            End Get
        End Property

        ''' <summary>
        ''' The user name for the trigger
        ''' </summary>
        ''' <value>String</value>
        ''' <returns>String</returns>
        ''' <remarks>This is the user friendly name of the trigger's type</remarks>
        Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
            Get
                Return "A New Notification is Available"
            End Get
        End Property



        ''' <summary>
        ''' The TriggerGroup ID used to associate this trigger and its conditions into 
        ''' groups that activate a corresponding action
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        <System.ComponentModel.DefaultValue(0), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> _
        Public Property TriggerGroupID() As Int16 Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal value As Int16)
                mvarTriggerGroupID = value
            End Set
        End Property
        Private mvarTriggerGroupID As Int16

        ''' <summary>
        ''' The reference number of the base event
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Public Property evRef() As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property
        Private mvarRef As Integer

        ''' <summary>
        ''' Returns the type of trigger this class is
        ''' </summary>
        ''' <value>TRIGGER_TYPE Enum</value>
        ''' <returns>TRIGGER_TYPE</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_NOTIFICATION
            End Get
        End Property

        ''' <summary>
        ''' Internally used variable to store and pass the trigger's Misc to other functions that
        ''' do not have coverage of this trigger by its EvTrig_BASE Interface
        ''' </summary>
        ''' <value>UInt32</value>
        ''' <returns>UInt32</returns>
        ''' <remarks></remarks>
        <Newtonsoft.Json.JsonIgnore()> _
        Public Property iTrigMisc() As UInt32 Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal value As UInt32)
                mvarTrigMISC = value
            End Set
        End Property
        Private mvarTrigMISC As UInt32

        ''' <summary>
        ''' Is the trigger misc of check misc selected
        ''' </summary>
        ''' <param name="CheckMisc">EVENT TRIGGER MISC</param>
        ''' <returns>TRUE or FALSE</returns>
        ''' <remarks></remarks>
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If (Me.mvarTrigMISC And CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Sets EVENT TRIGGER MISC
        ''' </summary>
        ''' <param name="Misc">EVENT TRIGGER MISC</param>
        ''' <remarks></remarks>
        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            Me.mvarTrigMISC = Me.mvarTrigMISC Or Misc
        End Sub

        ''' <summary>
        ''' Clears EVENT TRIGGER MISC
        ''' </summary>
        ''' <param name="Misc">EVENT TRIGGER MISC</param>
        ''' <remarks></remarks>
        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            Me.mvarTrigMISC = Me.mvarTrigMISC And Not Misc
        End Sub

        ''' <summary>
        ''' There are no settings controls; the sub type alone selects the category.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI

            Dim bldr As New Text.StringBuilder


            Return bldr.ToString

        End Function


        Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI

            If Global_Utils.StringIsNullOrEmpty(Data) Then
                Return ""
            End If

            Dim nvcNVC As Specialized.NameValueCollection
            Dim bldrError As New Text.StringBuilder
            Dim sKey As String
            Dim sValue As String
            Dim CtrlInfo As eventsPageBuilder.EventWebControlInfo
            Dim sTemp As String

            Try

                nvcNVC = System.Web.HttpUtility.ParseQueryString(Data)

                If nvcNVC IsNot Nothing AndAlso nvcNVC.Count > 0 Then
                    For i As Integer = 0 To (nvcNVC.Count - 1)
                        sKey = nvcNVC.GetKey(i)
                        sValue = nvcNVC(sKey).Trim

                        If Global_Utils.StringIsNullOrEmpty(sKey) = False AndAlso sKey.Trim <> "id" Then
                            CtrlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim())

                            If CtrlInfo.Decoded AndAlso CtrlInfo.EventTriggerGroupID = Me.mvarTriggerGroupID And CtrlInfo.TriggerORActionID = TriggerID Then
                                Select Case CtrlInfo.Name_or_ID
                                    Case ""

                                End Select
                            End If

                        End If
                    Next
                End If
            Catch ex As Exception
                ' The exception is passed to Global_Utils.WriteMon and also returned as error
                ' text.
                Global_Utils.WriteMon("Error", "Exception in Notification Trigger/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                bldrError.Append("Exception in Notification Trigger/Process Post UI: " & ex.Message)
            End Try

            sTemp = bldrError.ToString

            If sTemp Is Nothing Then sTemp = ""

            Return sTemp

        End Function

        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI

            ' The Any entry takes no article: "Any Notification is Available" versus "A <category>
            ' Notification is Available".
            If mvarTriggerSubType = SubTriggerCount Then
                Return SubTriggerName(mvarTriggerSubType) & " is Available"
            End If
            Return "A " & SubTriggerName(mvarTriggerSubType) & " is Available"
        End Function

        ''' <summary>
        ''' Is the trigger based on the TRUE condition of the selection (or subtrigger) or the NOT true condition
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        <System.ComponentModel.DefaultValue(False), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)> _
        Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal Value As Boolean)
                'NOT USED IN R3XX
                mvarCondition = Value
            End Set
        End Property
        Private mvarCondition As Boolean


#Region "Trigger Logic"

        ''' <summary>
        ''' Returns the trigger state for this trigger's conditional state
        ''' </summary>
        ''' <returns>Boolean is trigger true</returns>
        ''' <remarks>Public code for the trigger type </remarks>
        Public Function TriggerTrue(ByVal category As ZenmeTo.NotificationManager.NotificationCategory) As Boolean

            ' A sub type equal to SubTriggerCount is Any Notification and matches every category.
            ' Otherwise sub type n matches the category whose numeric value is n - 1; for example,
            ' sub type 1 matches category value 0.
            If mvarTriggerSubType - 1 = SubTriggerCount - 1 Then
                ' Any notification
                Return True

            ElseIf mvarTriggerSubType - 1 = category Then
                Return True

            End If
            Return False

        End Function

#End Region

    End Class
#End Region


End Namespace
