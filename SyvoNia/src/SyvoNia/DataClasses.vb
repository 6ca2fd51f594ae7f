Imports System.Drawing
Imports System.Runtime.Serialization
Imports System.Reflection

Namespace SyvoNia
''' <summary>
''' Log entry record. Priority runs 1 (high) to 3 (low).
''' </summary>
Public Class LogEntry

    Public LogTime As Date
    Public LogType As String ' event log type: event, status, error, trigger, detailed, action, debug
    Public LogText As String
    Public LogStyleColor As String ' color to display this text if in html format (see hs.ColorGreen, etc)
    Public LogPriority As Integer ' 1=high, 2=medium, 3=low
    Public LogFrom As String ' device ref or system ref (plug-in) that created this entry.
    Public LogErrorCode As Integer 'plugins can use their own error codes here or leave as 0 if not used.
    Public LogLength As Integer
    Public LogId As Integer
    Public LogDevID As Integer
    Public LogEventID As Integer

End Class

Public Module LogEntryExtensions
    ''' <summary>
    ''' LogDevID and LogEventID are not copied, because the legacy entry receives only the other
    ''' nine fields.
    ''' </summary>
    Public Function ToLegacyType(inE As LogEntry) As HomeSeerAPI.LogEntry
        Return New HomeSeerAPI.LogEntry With {
            .LogTime = inE.LogTime, .LogType = inE.LogType, .LogText = inE.LogText, .LogStyleColor = inE.LogStyleColor, .LogPriority = inE.LogPriority, .LogFrom = inE.LogFrom,
            .LogErrorCode = inE.LogErrorCode, .LogLength = inE.LogLength, .LogID = inE.LogId
        }
    End Function
    ''' <summary>
    ''' Same mapping as the single-entry overload, with order kept. An empty array gives an empty
    ''' array, and Nothing throws.
    ''' </summary>
    Public Function ToLegacyType(inEcol As LogEntry()) As HomeSeerAPI.LogEntry()
        Dim rcol As New List(Of HomeSeerAPI.LogEntry)
        For Each inE As LogEntry In inEcol
            Dim entry As HomeSeerAPI.LogEntry
            entry = New HomeSeerAPI.LogEntry
            entry.LogTime = inE.LogTime
            entry.LogType = inE.LogType
            entry.LogText = inE.LogText
            entry.LogStyleColor = inE.LogStyleColor
            entry.LogPriority = inE.LogPriority
            entry.LogFrom = inE.LogFrom
            entry.LogErrorCode = inE.LogErrorCode
            entry.LogLength = inE.LogLength
            entry.LogID = inE.LogId
            rcol.Add(entry)
        Next
        Return rcol.ToArray
    End Function
End Module

''' <summary>
''' A line from the top-left to the bottom-right of Location, with an optional filled arrowhead at
''' the bottom-right end.
''' </summary>
<Serializable()> Friend Class ArrowObj
    Inherits LineObj
    Implements ICloneable, ISerializable

#Region " Fields "
    Private _size As Single
    Private _isArrowHead As Boolean

#End Region

#Region " Schema "
    Public Const schema3 As Integer = 10
#End Region

#Region " Properties "

    Public Property Size As Single
        Get
            Return _size
        End Get
        Set(ByVal Value As Single)
            _size = Value
        End Set
    End Property

    Public Property IsArrowHead As Boolean
        Get
            Return _isArrowHead
        End Get
        Set(ByVal Value As Boolean)
            _isArrowHead = Value
        End Set
    End Property
#End Region

#Region " Constructors "
    Public Sub New(color As Color, size As Single, x1 As Double, y1 As Double, x2 As Double, y2 As Double)

        ' Add the size property
        MyBase.New(color, x1, y1, x2, y2)
        ' The arrowhead flag comes from Default (True). The size comes from the argument.
        _isArrowHead = [Default].IsArrowHead
        _size = size
    End Sub

    Public Sub New(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        Me.New(LineBase.Default.Color, [Default].Size, x1, y1, x2, y2)
    End Sub

    Public Sub New()
        Me.New(LineBase.Default.Color, [Default].Size, 0, 0, 1, 1)
    End Sub

    ''' <summary>
    ''' The Copy Constructor
    ''' </summary>
    ''' <param name="rhs">The ArrowObj object from which to copy</param>
    Public Sub New(rhs As ArrowObj)
        ' The base copy constructor copies the line and location. Only the two arrow fields are
        ' copied here.
        MyBase.New(rhs)
        _size = rhs.Size
        _isArrowHead = rhs.IsArrowHead
    End Sub

    ''' <summary>
    ''' Implement the <see cref="ICloneable" /> interface in a typesafe manner by just
    ''' calling the typed version of <see cref="Clone" />
    ''' </summary>
    ''' <returns>A deep copy of this object</returns>
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Me.Clone()
    End Function


    ''' <summary>
    ''' Typesafe, deep-copy clone method.
    ''' </summary>
    ''' <returns>A new, independent copy of this class</returns>
    Public Function Clone() As ArrowObj
        Return New ArrowObj(Me)
    End Function

    ''' <summary>
    ''' The ISerializable implementation constructor.
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="context"></param>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        ' This constructor should be protected for unsealed classes, private for sealed classes.
        ' (The Serializer invokes this constructor through reflection, so it can be private)
        MyBase.New(info, context)

        ' The schema value is read but nothing branches on it. "size" and "isArrowHead" must be
        ' present in every stream.
        Dim sch As Integer = info.GetInt32("schema3")
        _size = info.GetSingle("size")
        _isArrowHead = info.GetBoolean("isArrowHead")
    End Sub

    ''' <summary>
    ''' The ISerializable implementation serialization function.
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="context"></param>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        ' Key names written here must match those read in the deserializing constructor.
        MyBase.GetObjectData(info, context)

        info.AddValue("schema3", 11)
        info.AddValue("size", _size)
        info.AddValue("isArrowHead", _isArrowHead)
    End Sub
#End Region

#Region " Methods "
    Public Overrides Sub Draw(g As Graphics, pane As PaneBase, scaleFactor As Single)
        ' Endpoints are in pixels. Drawing is skipped when any coordinate is out of range: X must
        ' exceed -10000, and every other bound is ±100000.
        Dim pt1 As PointF = Location.TransformTopLeft(pane)
        Dim pt2 As PointF = Location.TransformBottomRight(pane)

        ' Make sure the arrow parameters are reasonable.
        If pt1.X > -10000 AndAlso pt1.X < 100000 AndAlso pt1.Y > -100000 AndAlso pt1.Y < 100000 AndAlso pt2.X > -10000 AndAlso pt2.X < 100000 AndAlso pt2.Y > -100000 AndAlso pt2.Y < 100000 Then

            ' Size is in points, scaled to pixels, e.g. 12 * 1.5 = 18.
            Dim sizePix As Single = CSng(_size * scaleFactor)

            Dim dy As Double = pt2.Y - pt1.Y
            Dim dx As Double = pt2.X - pt1.X
            Dim stateSave As System.Drawing.Drawing2D.Matrix
            ' Degrees for RotateTransform. Screen Y grows downward, so dx=3, dy=3 gives 45,
            ' pointing down-right.
            Dim angle As Single = CSng(Math.Atan2(dy, dx)) * 180.0F / CSng(Math.PI)
            ' Length of the line, e.g. dx=3, dy=4 gives 5.
            Dim fdist As Single = CSng(Math.Sqrt(dx * dx + dy * dy))

            ' Saved so the translate and rotate below are undone afterwards. Without that, later
            ' drawing on g would be shifted and turned.
            stateSave = g.Transform

            ' After these two calls the arrow lies along the positive X axis, from the origin to
            ' fdist.
            g.TranslateTransform(pt1.X, pt1.Y)
            g.RotateTransform(angle)

            Using myPen As Pen = _line.GetPen(pane, scaleFactor)
                If _isArrowHead Then
                    'Shorten the distance of the arrow line by 1 to prevent
                    'a rendering discrepancy
                    g.DrawLine(myPen, 0, 0, fdist - sizePix + 1, 0)

                    ' Four points, with the last repeating the tip to close the triangle.
                    Dim pts(3) As PointF

                    ' The head's half-width is a third of its length, so an 18-pixel head is 12
                    ' pixels wide.
                    Dim wid As Single = sizePix / 3.0F

                    pts(0).X = fdist
                    pts(0).Y = 0
                    pts(1).X = fdist - sizePix
                    pts(1).Y = wid
                    pts(2).X = fdist - sizePix
                    pts(2).Y = -wid
                    pts(3) = pts(0)

                    ' The head is filled with the line's color rather than drawn with the pen.
                    Using tBrush As New SolidBrush(_line.Color)
                        g.FillPolygon(tBrush, pts)
                    End Using

                Else
                    g.DrawLine(myPen, 0, 0, fdist, 0)
                End If
            End Using

            g.Transform = stateSave

        End If
    End Sub

#End Region

#Region " Defaults "

    ''' <summary>
    ''' A simple struct that specifies the default property values for the
    ''' <see cref="ArrowObj" /> class.
    ''' </summary>
    Structure [Default]
        ''' <summary>
        ''' The default size for the Arrowhead (points)
        ''' </summary>
        Public Shared Size As Single = 12.0F
        ''' <summary>
        ''' The default setting for <see cref="IsArrowHead" />, true.
        ''' </summary>
        Public Shared IsArrowHead As Boolean = True
    End Structure
#End Region

End Class
End Namespace
