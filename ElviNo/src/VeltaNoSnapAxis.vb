''' <summary>
''' Holds one snap axis of a graphical element: two end points plus an orientation and a type, all
''' set by the constructor and exposed read-only. VeltaNoSnapAxisCollector reads the orientation and
''' points to record axis lines and to match them while drawing and snapping. Orientation X marks a
''' segment of constant X (vertical) and Y one of constant Y (horizontal). The shared pens give each
''' axis type one drawing style for all instances.
''' </summary>
Public Class VeltaNoSnapAxis

    Public Enum AxisOrientations
        X
        Y
        Oblic
        Undefined
    End Enum

    Public Enum AxisTypes
        FromPosition
        FromDisplayedAreaBorder
    End Enum

    Sub New(ParentGraphicalElement As VeltaNoGraphicalElement, ByVal Point1 As Point, ByVal Point2 As Point,
            Optional ByVal Orientation As AxisOrientations = AxisOrientations.Undefined)

        _ParentGraphicalElement = ParentGraphicalElement
        ' When Undefined is passed, the orientation comes from the points. Equal X is tested
        ' first, so two identical points give X. If both coordinates differ, no case matches and
        ' the field keeps its default, the first member X.
        If Orientation = AxisOrientations.Undefined Then
            Select Case True
                Case Point1.X = Point2.X
                    _AxisOrientation = AxisOrientations.X
                Case Point1.Y = Point2.Y
                    _AxisOrientation = AxisOrientations.Y
            End Select
        Else
            _AxisOrientation = Orientation
        End If

        _AxisType = AxisTypes.FromDisplayedAreaBorder

        _Point1 = Point1
        _Point2 = Point2

    End Sub

    Private ReadOnly Property ParentGraphicalElement As VeltaNoGraphicalElement

    Private _AxisOrientation As AxisOrientations
    Public ReadOnly Property AxisOrientation As AxisOrientations
        Get
            Return _AxisOrientation
        End Get
    End Property

    Private _AxisType As AxisTypes
    Public ReadOnly Property AxisType As AxisTypes
        Get
            Return _AxisType
        End Get
    End Property


    Private _Point1 As Point
    Public ReadOnly Property Point1 As Point
        Get
            Return _Point1
        End Get
    End Property

    Private _Point2 As Point
    Public ReadOnly Property Point2 As Point
        Get
            Return _Point2
        End Get
    End Property

    Private Shared _LinePenForBorderType As New Pen(Color.Blue, 1)
    Public Shared ReadOnly Property LinePenForBorderType As Pen
        Get
            Return _LinePenForBorderType
        End Get
    End Property

    Private Shared _LinePenForPositionType As New Pen(Color.Green, 1)
    Public Shared ReadOnly Property LinePenForPositionType As Pen
        Get
            Return _LinePenForPositionType
        End Get
    End Property

End Class
