' Draws the location flag under an indirectly selected element in a graphical display, hit-tests
' it, and zooms the display onto that element. The element's displayed area is run through its
' context angle, scale and position to get a bounding box. The flag sits centred 150 units past
' that box and is mapped to display coordinates. DrawIndirectSelection paints the base selection
' and then the flag, MouseOverLocationFlag tests the same spot, and ZoomOnClick zooms to a window
' twice the element's size.
Imports System.Drawing.Drawing2D
Imports ElviNo
Public Class VeltaNoIndirectlySelectedGraphicalEditorItem : Inherits VeltaNoGraphicalEditorItem

#Region "Private Zone"

    Public Sub New(ByVal SourceVeltaNoObject As VeltaNoGraphicalElement,
                   ByVal ParentGraphicalDisplay As VeltaNoGraphicalDisplay,
                   Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing)
        MyBase.New(SourceVeltaNoObject, ParentGraphicalDisplay, GraphicalContext)
    End Sub

#End Region

    ''' <summary>
    ''' Returns the element's rotated displayed area in display coordinates: both corners are
    ''' shifted by the context position, mapped through GetPositionRelativeToGraphicalDisplay, and
    ''' the rectangle is rebuilt from their difference.
    ''' </summary>
    Public ReadOnly Property ScaledDisplayedArea As Rectangle
        Get
            Dim DisplayArea = SourceVeltaNoGraphicalElement.DisplayedArea
            DisplayArea = SourceVeltaNoGraphicalElement.DisplayedAreaWithRotation

            Dim ContextPosition = SourceVeltaNoGraphicalElement.GetContextPosition(GraphicalContext, False, 0)
            Dim RelativeTopLeft = DisplayArea.Location
            Dim RelativeBottomRight = New Point(DisplayArea.Right, DisplayArea.Bottom)

            RelativeTopLeft.Offset(ContextPosition)
            RelativeBottomRight.Offset(ContextPosition)

            Dim Absolutetopleft = GetPositionRelativeToGraphicalDisplay(RelativeTopLeft, False)
            Dim Absolutebottomright = GetPositionRelativeToGraphicalDisplay(RelativeBottomRight, False)

            Dim ScaledRectangle As New Rectangle(Absolutetopleft, New Size(Absolutebottomright.X - Absolutetopleft.X, Absolutebottomright.Y - Absolutetopleft.Y))
            ' Only an exact zero is raised to 1; e.g. corners mapped to (40,10) and (40,30) give
            ' width 0, stored as 1, and height 20.
            If ScaledRectangle.Width = 0 Then ScaledRectangle.Width = 1
            If ScaledRectangle.Height = 0 Then ScaledRectangle.Height = 1

            Return ScaledRectangle
        End Get
    End Property

    ''' <summary>
    ''' Axis-aligned bounding box of the displayed area after rotation, scaling and moving into its
    ''' context. InducedAngle is added to the angle when the element is a stretchable layout
    ''' instance. If anything throws, the exception is caught and the property returns an all-zero
    ''' Rectangle, as it also does when the path has no points.
    ''' </summary>
    Private ReadOnly Property DisplayedAreaBound As Rectangle
        Get
            Try
                Using GraphicalPath = New GraphicsPath
                    GraphicalPath.AddRectangle(SourceVeltaNoGraphicalElement.DisplayedArea)
                    Dim Angle = SourceVeltaNoGraphicalElement.GetContextAngle(GraphicalContext, False, False)
                    Dim SourceVeltaNoStretchedElement As VeltaNoStretchableLayoutInstance = TryCast(SourceVeltaNoGraphicalElement, VeltaNoStretchableLayoutInstance)
                    If Not SourceVeltaNoStretchedElement Is Nothing Then
                        Angle += SourceVeltaNoStretchedElement.InducedAngle
                    End If
                    Dim ContextPosition = SourceVeltaNoGraphicalElement.GetContextPosition(GraphicalContext, False, 0)
                    Dim ContextScale As Single
                    SourceVeltaNoGraphicalElement.GetScaleFactors(GraphicalContext, 1, ContextScale, True)
                    Dim ScaledAreaPath = SourceVeltaNoGraphicalElement.GetScaledAndTranslatedPath(GraphicalPath, ContextScale, 1, Angle, ContextPosition, Nothing)
                    Dim MinX As Integer
                    Dim MinY As Integer
                    Dim MaxX As Integer
                    Dim MaxY As Integer
                    ' PointsFound lets the first point seed all four bounds, so the zero start
                    ' values never count; e.g. points (10,5), (30,5), (30,20), (10,20) give X=10,
                    ' Y=5, Width=20, Height=15. Single coordinates are rounded when stored in the
                    ' Integer bounds.
                    Dim PointsFound = False
                    For Each Point In ScaledAreaPath.PathPoints
                        If MinX > Point.X Or Not PointsFound Then MinX = Point.X
                        If MaxX < Point.X Or Not PointsFound Then MaxX = Point.X
                        If MinY > Point.Y Or Not PointsFound Then MinY = Point.Y
                        If MaxY < Point.Y Or Not PointsFound Then MaxY = Point.Y
                        PointsFound = True
                    Next
                    Return New Rectangle() With {.X = MinX, .Y = MinY, .Width = MaxX - MinX, .Height = MaxY - MinY}
                End Using
            Catch ex As Exception

            End Try
        End Get
    End Property

    Private ReadOnly Property IconLocation As Point
        Get
            ' The flag point is the bound's horizontal centre, 150 units past its Y + Height edge,
            ' before mapping; e.g. a bound at (100,0) of 60 by 40 gives (130,190).
            Dim DisplayedArea = DisplayedAreaBound
            Dim AbsoluteIconLocation As New Point(DisplayedArea.X + DisplayedArea.Width / 2, DisplayedArea.Y + DisplayedArea.Height + 150)
            Return GetPositionRelativeToGraphicalDisplay(AbsoluteIconLocation, False)
        End Get
    End Property

    Public Overrides Sub DrawIndirectSelection(ByVal ControlGraphics As System.Drawing.Graphics, ByVal MousePosition As System.Drawing.Point)
        ' Both tests must hold to return: a text object attached to a connection gets no selection
        ' drawing, nor does an element nested under another top-level element.
        If Not SourceTextObject Is Nothing Then If Not SourceTextObject.ParentConnection Is Nothing Then Return
        If Not SourceVeltaNoGraphicalElement.TopLevelParentGraphicalElement Is SourceVeltaNoGraphicalElement Then Return
        MyBase.DrawIndirectSelection(ControlGraphics, MousePosition)
        ' The root item gets the base selection drawing but no flag.
        If SourceVeltaNoObject Is ParentGraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoObject Then Return
        Dim RelativeIconLocation = IconLocation

        If Not SourceConnection Is Nothing Then Return
        ' Smoothing is switched to Default only for the bitmap draw and restored afterwards, so
        ' later drawing keeps the caller's setting.
        Dim CurrentSmothingMode = ControlGraphics.SmoothingMode
        ControlGraphics.SmoothingMode = Drawing2D.SmoothingMode.Default
        ' Shifting left by half the icon width centres the image on the flag point instead of
        ' starting it there.
        RelativeIconLocation.Offset(New Point(-ParentGraphicalDisplay.LocationFlagIcon.Width / 2, 0))
        ControlGraphics.DrawImage(ParentGraphicalDisplay.LocationFlagIcon, RelativeIconLocation)
        ControlGraphics.SmoothingMode = CurrentSmothingMode
    End Sub

    Private Sub ZoomIn()
        ' Without a parent container nothing is zoomed.
        If ParentGraphicalDisplay.ParentVeltaNoContainer Is Nothing Then Return
        Dim ZoomWindowRectangle = SourceVeltaNoGraphicalElement.DisplayedArea

        ' The area keeps its centre while doubling in both sides; e.g. (100,100) sized 40 by 20
        ' becomes (80,90) sized 80 by 40, and is then moved by the element's position relative to
        ' the main element.
        ZoomWindowRectangle.Location = New Point(ZoomWindowRectangle.Location.X - ZoomWindowRectangle.Width / 2, ZoomWindowRectangle.Location.Y - ZoomWindowRectangle.Height / 2)
        ZoomWindowRectangle.Width *= 2
        ZoomWindowRectangle.Height *= 2

        ZoomWindowRectangle.Location = New Point(ZoomWindowRectangle.Location.X + SourceVeltaNoGraphicalElement.DisplayedPosition(ParentGraphicalDisplay.MainVeltaNoGraphicalElement, False, True, 0).X,
                                 ZoomWindowRectangle.Location.Y + SourceVeltaNoGraphicalElement.DisplayedPosition(ParentGraphicalDisplay.MainVeltaNoGraphicalElement, False, True, 0).Y)

        Dim P1 = ZoomWindowRectangle.Location
        Dim P2 As New Point(P1.X + ZoomWindowRectangle.Width, P1.Y + ZoomWindowRectangle.Height)

        ParentGraphicalDisplay.ZoomWindow(P1, P2)
    End Sub

    Public Function MouseOverLocationFlag(ByVal MousePosition As Point) As Boolean
        Dim LocationFlagRectangle As New Rectangle(IconLocation, New Size(20, 20))
        ' Mouse Y is flipped against the display height to match the flag's coordinates; e.g.
        ' height 600 and mouse Y 100 test Y 500.
        Dim InvertedMousePositionY As Integer = ParentGraphicalDisplay.Height - MousePosition.Y
        If LocationFlagRectangle.Contains(New Point(MousePosition.X, InvertedMousePositionY)) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub ZoomOnClick()
        Dim graphicaleditoritem = New VeltaNoGraphicalEditorItem(SourceVeltaNoGraphicalElement, ParentGraphicalDisplay, Nothing)
        graphicaleditoritem.Selected = True
        ZoomIn()
    End Sub


End Class
