Namespace Classes
''' <summary>
''' A counter keeps a committed Value and a pending New_Value. Increment, Decrement and Reset share
''' one New_Value_Set flag, so the first of them to run in an evaluation wins. Later calls do
''' nothing until Clear_New_Value_Set commits the pending value.
''' </summary>
<Serializable()> Public Class clsCOUNTER
    Private mvarNew_Value As Double
    Private mvarNew_Value_Set As Boolean
    Public mvarValue As Double
    Private mvarRef As Integer
    Public mvarName As String = "Not Named " & Now.ToLongTimeString
    Private mvarNameSet As Boolean = False
    ''' <summary>
    ''' Creates a new instance of the COUNTER Class
    ''' </summary>
    ''' <param name="CName">Required - counter name must be provided to the initializer so that validation can verify the name does not 
    ''' already exist, is not NULL and is at least one character long
    ''' </param>
    ''' <remarks>A new COUNTER object shall be created and initialized with a unique, valid name (not previously used)</remarks>
    Public Sub New(ByVal CName As String)
        'Local variables 
        Dim bUnnamed As Boolean = False

        'First things first! The EventManager needs to be available 
        If EventManager Is Nothing Then Throw New Exception("A new COUNTER trigger cannot be created until the Event Manager is initialized.")

        'Then make sure a name has been provided and that the name (if any) is not already registered with the EM 
        If CName IsNot Nothing Then
            ' A whitespace-only name throws, while a CName of Nothing skips all naming and keeps
            ' the time-stamped default name.
            If String.IsNullOrEmpty(CName.Trim) Then Throw New Exception("A new COUNTER trigger requires a name to be provided to the initializer.")

            ' Any casing of "unnamed" gets the current counter count appended. For example, "
            ' unnamed " with CounterCount 3 becomes "unnamed 3".
            If CName.Trim.ToLower = "unnamed" Then
                bUnnamed = True
                CName = CName.Trim & " " & EventManager.CounterCount.ToString
            End If

            ' Triple underscores are collapsed before the uniqueness check, so the name checked is
            ' the name stored. For example, "a___b" is checked and saved as "a_b".
            If CName.Contains("___") Then CName = Replace(CName, "___", "_")

            If EventManager.CounterExists(CName) Then
                Throw New Exception("A new COUNTER trigger requires a unique name to be provided to the initializer - this counter name already exists.")
            End If

            ' An unnamed counter is written straight into mvarName and mvarNameSet stays False. A
            ' given name goes through CounterName, which marks it as set.
            If bUnnamed Then
                mvarName = CName
            Else
                CounterName = CName
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the version number of this class
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As Double
        Get
            Version = 1
        End Get
    End Property

    ''' <summary>
    ''' Returns the value of the counter.
    ''' Note: New_Value can be checked to see if the value has changed this event. If it has, it 
    ''' will be equal to New_Value until New_Value_Set is cleared, else NEW_VALUE_SET will be False. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>NEW_VALUE will not be read from the Value property until subsequent evaluations after NEW_VALUE 
    ''' has been cleared</remarks>
    Public ReadOnly Property Value As Double
        Get
            ' This lags New_Value. After Increment from 5 it still returns 5 until
            ' Clear_New_Value_Set.
            Return mvarValue
        End Get
    End Property

    ''' <summary>
    ''' The Value property will return the value of the counter from the previous evaluation of the event 
    ''' when NEW_Value_Set is True. If Value is requested in this event, it will return the same value 
    ''' as New_Value until New_VAlue_Set is cleared and becomes False. Use New_Value to test if the 
    ''' counter is a new value this event
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Value shall continue to return the value of the counter from the previous evaluation until 
    ''' NEW_VALUE_SET is cleared and becomes False</remarks>
    Public ReadOnly Property New_Value As Double
        Get
            Return mvarNew_Value
        End Get
    End Property

    ''' <summary>
    ''' This flag indicates to the class that a new value for the counter has been 
    ''' set during this event. When it is False, it indicates that the VALUE
    ''' property contains the value of the counter for the previous event evaluation. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property New_Value_Set As Boolean
        Get
            Return mvarNew_Value_Set
        End Get
    End Property

    ''' <summary>
    ''' Identifies a counter by its "name" - a string value
    ''' </summary>
    ''' <value></value>
    ''' <returns>COUNTER_NAME is mutually exclusive with DEVICE_REF property. Only one (or none) shall be set. 
    ''' When a COUNTER is created, both values shall be empty/undefined until one is set.</returns>
    ''' <remarks>If an Unnamed string is passed in, the routine shall assign an unnamed string to COUNTER_NAME</remarks>
    Public Property CounterName As String
        Set(value As String)
            'Set routine
            If value Is Nothing Then
                ' The generated name is not counted as set; only a non-blank value sets
                ' mvarNameSet.
                mvarNameSet = False
                mvarName = CStr("Unnamed " & IIf(EventManager IsNot Nothing, EventManager.CounterCount.ToString, "999"))
            Else
                If String.IsNullOrEmpty(value.Trim) Then
                    mvarNameSet = False
                    mvarName = CStr("Unnamed " & IIf(EventManager IsNot Nothing, EventManager.CounterCount.ToString, "999"))
                Else
                    If value.Contains("___") Then value = Replace(value, "___", "_")
                    mvarName = value
                    mvarNameSet = True
                End If
            End If
        End Set

        Get
            'Get routine
            ' Ensure that the COUNTERNAME always contains a unique value - mvarNameSet can be used to validate that a name has been set.
            Return mvarName
        End Get
    End Property

    ''' <summary>
    ''' Identifies the counter by its Device Ref value - an integer value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>COUNTER_NAME is mutually exclusive with DEVICE_REF property. Only one (or none) shall be set. 
    ''' When a COUNTER is created, both values shall be empty/undefined until one is set.</remarks>
    Public Property DeviceRef As Integer
        Get
            Return mvarRef
        End Get
        Set(value As Integer)
            mvarRef = value
        End Set
    End Property

    ''' <summary>
    ''' Increments the VALUE by a value of 1. If NEW_VALUE_SET is True, the INCREMENT method 
    ''' shall perform no operation. 
    ''' </summary>
    ''' <remarks>INCREMENT shall only be executed once per event evaluation. The first time INCREMENT is executed
    ''' in an event, NEW_VALUE_SET shall be True and will remain True after execution. Subsequent execution of INCREMENT in 
    ''' the same event will result in the function performing NO OPERATION</remarks>
    Public Sub Increment()
        If Not New_Value_Set Then
            mvarNew_Value = mvarValue + 1
            mvarNew_Value_Set = True
            ' The device receives the pending value at once, so it can show a number that Value
            ' only reports after Clear_New_Value_Set.
            SyvoNiaEvents.SetDevValue(DeviceRef, mvarNew_Value, True)
        End If
    End Sub

    ''' <summary>
    ''' Increments the VALUE by 1 for this event evaluation. This is used to allow for counters
    ''' that are incremented on each Reset-Processing-Set cycle. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub IncrementAlways()
        ' This is computed from the committed Value, not from New_Value, so repeated calls in one
        ' evaluation do not add up. Value 5, called twice, leaves New_Value at 6. It also
        ' overrides any pending value set earlier in the evaluation.
        mvarNew_Value = mvarValue + 1
        mvarNew_Value_Set = True
        SyvoNiaEvents.SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub

    ''' <summary>
    ''' Increments the VALUE by the amount AMOUNT. If NEW_VALUE_SET is True, the INCREMENT method 
    ''' shall perform no operation. 
    ''' </summary>
    ''' <param name="Amount"></param>
    ''' <remarks>AMOUNT shall be a signed integer. 
    ''' INCREMENT shall only be executed once per event evaluation. The first time INCREMENT is executed
    ''' in an event, NEW_VALUE_SET shall be True and will remain True after execution. Subsequent execution of 
    ''' INCREMENT in the same event will result in the function performing NO OPERATION</remarks>
    Public Sub Increment(ByVal Amount As Double)
        If Not New_Value_Set Then
            ' Amount may be negative: Value 5 with Amount -2 gives New_Value 3.
            mvarNew_Value = mvarValue + Amount
            mvarNew_Value_Set = True
            SyvoNiaEvents.SetDevValue(DeviceRef, mvarNew_Value, True)
        End If
    End Sub

    ''' <summary>
    ''' Decrements the VALUE by 1. If NEW_VALUE_SET is True, the DECREMENT method 
    ''' shall perform no operation. 
    ''' </summary>
    ''' <remarks>DECREMENT shall only be executed once per event evaluation. The first time DECREMENT is executed
    ''' in an event, NEW_VALUE_SET shall be True and will remain True aFter execution. Subsequent execution of DECREMENT in 
    ''' the same event will result in the function performing NO OPERATION</remarks>
    Public Sub Decrement()
        If Not New_Value_Set Then
            mvarNew_Value = mvarValue - 1
            mvarNew_Value_Set = True
            SyvoNiaEvents.SetDevValue(DeviceRef, mvarNew_Value, True)
        End If
    End Sub

    ''' <summary>
    ''' Decrements the VALUE by 1 every time this event is evaluated - this allows for up/down counters
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DecrementAlways()
        ' As with IncrementAlways, repeated calls in one evaluation still give Value minus 1.
        mvarNew_Value = mvarValue - 1
        mvarNew_Value_Set = True
        SyvoNiaEvents.SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub

    ''' <summary>
    ''' Decrements the VALUE by the amount AMOUNT. If NEW_VALUE_SET is True, the DECREMENT method 
    ''' shall perform no operation. 
    ''' </summary>
    ''' <param name="Amount"></param>
    ''' <remarks>AMOUNT shall be a signed integer. 
    ''' DECREMENT shall only be executed once per event evaluation. The first time DECREMENT is executed
    ''' in an event, NEW_VALUE_SET shall be True and will remain True after execution. Subsequent execution of 
    ''' DECREMENT in the same event will result in the function performing NO OPERATION</remarks>
    Public Sub Decrement(ByVal Amount As Double)
        If Not New_Value_Set Then
            ' A negative Amount raises the counter: Value 5 with Amount -2 gives New_Value 7.
            mvarNew_Value = mvarValue - Amount
            mvarNew_Value_Set = True
            SyvoNiaEvents.SetDevValue(DeviceRef, mvarNew_Value, True)
        End If
    End Sub

    ''' <summary>
    ''' This function allows the VALUE to be reset to the value of "0", upon the next execution of the Event. 
    ''' VALUE shall be set to NEW_VALUE = 0, and NEW_VALUE_SET shall be set to True.
    ''' </summary>
    ''' <remarks>NEW_VALUE_SET shall only be set to True once per evaluation of a single event. Once NEW_VALUE_SET is set 
    ''' to True during an event, subsequent execution of the RESET method during the same event 
    ''' shall result in the method simply performing NO OPERATION</remarks>
    Public Sub Reset()
        If Not New_Value_Set Then
            ' This is ignored when an Increment or Decrement already ran this evaluation, so a
            ' reset does not override an earlier change.
            mvarNew_Value = 0
            mvarNew_Value_Set = True
            SyvoNiaEvents.SetDevValue(DeviceRef, mvarNew_Value, True)
        End If
    End Sub

    ''' <summary>
    ''' This function forces the RESET to take place every time this event is evaluated
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetAlways()
        ' Unlike Reset, this replaces any pending value set earlier in the evaluation.
        mvarNew_Value = 0
        mvarNew_Value_Set = True
        SyvoNiaEvents.SetDevValue(DeviceRef, mvarNew_Value, True)
    End Sub

    ''' <summary>
    ''' This function allows the VALUE to be reset to the ToValue value, upon the next execution of the Event. 
    ''' VALUE shall be set to NEW_VALUE = ToValue, and NEW_VALUE_SET shall be set to True.
    ''' </summary>
    ''' <param name="ToValue"></param>
    ''' <remarks>NEW_VALUE_SET shall only be set to True once per evaluation of a single event. Once NEW_VALUE_SET is set 
    ''' to True during an event, subsequent execution of the RESET method during the same event 
    ''' shall result in the method simply performing NO OPERATION</remarks>
    Public Sub Reset(ByVal ToValue As Double)
        If Not New_Value_Set Then
            mvarNew_Value = ToValue
            mvarNew_Value_Set = True
            SyvoNiaEvents.SetDevValue(DeviceRef, mvarNew_Value, True)
        End If
    End Sub

    ''' <summary>
    ''' Resets the NEW_VALUE_SET to False
    ''' </summary>
    ''' <remarks>CLEAR_NEW_VALUE_SET shall clear the NEW_VALUE_SET property to False. This will allow 
    ''' the COUNTER object to be incremented or decremented in subsequent evaluation of the event to which
    ''' it belongs</remarks>
    Public Sub Clear_New_Value_Set()
        ' This is the commit step: Value takes the pending New_Value and the flag is dropped.
        ' Unless this runs after each evaluation, every guarded method stays a no-op. With nothing
        ' pending, Value is left as it was.
        If mvarNew_Value_Set Then
            mvarValue = New_Value
            mvarNew_Value_Set = False
        End If
    End Sub

End Class
End Namespace
