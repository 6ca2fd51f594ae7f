Namespace SyvoNia
''' <summary>
''' Values are explicit, so integers cast to this type keep their meaning if members are reordered.
''' </summary>
Public Enum DeviceViewFormatValues
    Grid = 0
    List = 1
End Enum

''' <summary>
''' A structure, so assigning one copies it; changing X or Y on the copy leaves the original alone.
''' </summary>
Public Structure DataPoint
    Public X As Double
    Public Y As Double
End Structure

#Region "Used by Chart class"
''' <summary>
''' Unnumbered members here count from 0 in declared order, so inserting one shifts every later
''' value.
''' </summary>
Friend Enum AlignV
    Top
    Center
    Bottom
End Enum
Friend Enum BarBase
    X
    X2
    Y
    Y2
End Enum
Friend Enum BarType
    Cluster
    Overlay
    SortedOverlay
    Stack
    PercentStack
End Enum
Friend Enum CoordType
    ChartFraction
    PaneFraction
    AxisXYScale
    AxisXY2Scale
    XChartFractionYPaneFraction
    XPaneFractionYChartFraction
    XScaleYChartFraction
    XChartFractionYScale
    XChartFractionY2Scale
End Enum
Friend Enum DateUnit
    Year
    Month
    Day
    Hour
    Minute
    Second
    Millisecond
End Enum
''' <summary>
''' Declared back to front, so values rise toward the viewer: H_BehindAll is 0 and A_InFront is 7.
''' </summary>
Friend Enum ZOrder
    H_BehindAll
    G_BehindChartFill
    F_BehindGrid
    E_BehindCurves
    D_BehindAxis
    C_BehindChartBorder
    B_BehindLegend
    A_InFront
End Enum
Friend Enum LegendPos
    Top
    Left
    Right
    Bottom
    InsideTopLeft
    InsideTopRight
    InsideBotLeft
    InsideBotRight
    Float
    TopCenter
    BottomCenter
    TopFlushLeft
    BottomFlushLeft
End Enum
Friend Enum LineType
    Normal
    Stack
End Enum
Friend Enum AxisType
    Linear
    Log
    [Date]
    Text
    Ordinal
    DateAsOrdinal
    LinearAsOrdinal
    Exponent
End Enum
Friend Enum SortType
    YValues
    XValues
End Enum
Friend Enum PieLabelType
    Name_Value
    Name_Percent
    Name_Value_Percent
    Value
    Percent
    Name
    None
End Enum
Friend Enum PaneLayout
    ForceSquare
    SquareColPreferred
    SquareRowPreferred
    SingleRow
    SingleColumn
    ExplicitCol12
    ExplicitCol21
    ExplicitCol23
    ExplicitCol32
    ExplicitRow12
    ExplicitRow21
    ExplicitRow23
    ExplicitRow32
End Enum
Friend Enum StepType
    ForwardStep
    RearwardStep
    NonStep
    ForwardSegment
    RearwardSegment
End Enum
''' <summary>
''' An unset field of this type is Square (0), not Default or None.
''' </summary>
Friend Enum SymbolType
    Square
    Diamond
    Triangle
    Circle
    XCross
    Plus
    Star
    TriangleDown
    HDash
    VDash
    UserDefined
    [Default]
    None
End Enum
''' <summary>
''' An unset field of this type is None (0).
''' </summary>
Friend Enum FillType
    None
    Solid
    Brush
    GradientByX
    GradientByY
    GradientByZ
    GradientByColorValue
End Enum
Friend Enum RenderModeType
    ImageTag
    RawImage
End Enum
Friend Enum PerfDataType
    Time
    Distance
    Velocity
    Acceleration
End Enum
Friend Enum SampleType
    Time
    Position
    VelocityInst
    TimeDiff
    VelocityAvg
End Enum
''' <summary>
''' Count is not ReadOnly, so implementers must supply a setter; Clone is required through
''' ICloneable.
''' </summary>
Friend Interface IPointList
    Inherits ICloneable
    Property Count() As Integer
End Interface
Friend Interface IPointListEdit
    Inherits IPointList
    Sub Add(ByVal point As PointPair)
    Sub Add(ByVal x As Double, ByVal y As Double)
    Sub RemoveAt(ByVal index As Integer)
    Sub Clear()
End Interface

''' <summary>
''' Numbers are explicit and run 0 to 22 without gaps; ERROR is bracketed because it is a Visual
''' Basic keyword.
''' </summary>
Friend Enum eResponseType
    ''' <summary>
    ''' No result was returned
    ''' </summary>
    NO_RESULT = 0
    ''' <summary>
    ''' Device(s) not found
    ''' </summary>
    DEVICES_NOT_FOUND = 1
    ''' <summary>
    ''' Event(s) not found
    ''' </summary>
    EVENTS_NOT_FOUND = 2
    ''' <summary>
    ''' Device not found
    ''' </summary>
    DEVICE_NOT_FOUND = 3
    ''' <summary>
    ''' Cancelled device not found
    ''' </summary>
    CANCELLED_DEVICE_NOT_FOUND = 4
    ''' <summary>
    ''' Cancelled event not found
    ''' </summary>
    CANCELLED_EVENT_NOT_FOUND = 5
    ''' <summary>
    ''' Device does not have command
    ''' </summary>
    COMMAND_NOT_FOUND = 6
    ''' <summary>
    ''' Device return, but no action in phrase
    ''' </summary>
    NO_COMMAND_IN_PHRASE = 7
    ''' <summary>
    ''' Event not found
    ''' </summary>
    EVENT_NOT_FOUND = 8
    ''' <summary>
    ''' Multiple Devices return, not one specified
    ''' </summary>
    MULTIPLE_DEVICE_NAMES = 9
    ''' <summary>
    ''' Multiple cancelled Devices return, not one specified
    ''' </summary>
    MULTIPLE_CANCELLED_DEVICE_NAMES = 10
    ''' <summary>
    ''' Multiple Events returned, not one specified
    ''' </summary>
    MULTIPLE_EVENT_NAMES = 11
    ''' <summary>
    ''' Successfully edited a Device
    ''' </summary>
    DEVICE_EDIT_SUCCESS = 12
    ''' <summary>
    ''' Successfully triggered a Device
    ''' </summary>
    DEVICE_TRIGGER_SUCCESS = 13
    ''' <summary>
    ''' Successfully edited an Event
    ''' </summary>
    EVENT_EDIT_SUCCESS = 14
    ''' <summary>
    ''' Successfully triggered an Event
    ''' </summary>
    EVENT_TRIGGER_SUCCESS = 15
    ''' <summary>
    ''' Successfully triggered a Phrase
    ''' </summary>
    PHRASE_TRIGGER_SUCCESS = 16
    ''' <summary>
    ''' Successfully created an Event
    ''' </summary>
    EVENT_CREATE_SUCCESS = 17
    ''' <summary>
    ''' Successfully cancelled an Event
    ''' </summary>
    EVENT_CANCELLED_SUCCESS = 18
    ''' <summary>
    ''' No user for a reminder
    ''' </summary>
    NO_USER_FOR_REMINDER = 19
    ''' <summary>
    ''' No location found
    ''' </summary>
    NO_LOCATION_FOUND = 20
    ''' <summary>
    ''' Custom Message
    ''' </summary>
    CUSTOM = 21
    ''' <summary>
    ''' Error
    ''' </summary>
    [ERROR] = 22
    NONE = NO_RESULT
    HSEVENT_SUCCESS = 23
    HSEVENT_FAILED = 24
End Enum

#End Region

End Namespace
