' Builds and draws a floating window of buttons over a graphical display, where each button offers
' one orientation for an orientable connection point. The constructor must first size the window,
' then place it above the point using that height, and then create the buttons at absolute
' positions derived from the window position. Setting Position afterwards therefore leaves
' existing buttons where they were. The display drives the window through Draw, SetMouseOverButton
' on mouse moves and SetMouseClick on clicks, passing the InvertedMousePosition coordinates, and a
' button click applies its orientation inside a user function call labelled Orient Connections.
Imports System.Drawing

Public Class VeltaNoOrientedConnectionWindow
    Dim _Position As Point 'Position of the window within the graphical display...

    Private _ParentGraphicalDisplay As VeltaNoGraphicalDisplay

    ReadOnly Property ParentGraphicalDisplay As VeltaNoGraphicalDisplay
        Get
            Return _ParentGraphicalDisplay
        End Get
    End Property

    Dim _OrientableConnectionPoint As ElviNo.VeltaNoOrientableConnectionPoints

    ReadOnly Property OrientableConnectionPoint As ElviNo.VeltaNoOrientableConnectionPoints
        Get
            Return _OrientableConnectionPoint
        End Get
    End Property

    Dim _Height As Integer
    Dim _Width As Integer

    Sub New(ByVal OrientableConnectionPoint As ElviNo.VeltaNoOrientableConnectionPoints, ByVal ParentGraphicalDisplay As VeltaNoGraphicalDisplay)
        _OrientableConnectionPoint = OrientableConnectionPoint
        _ParentGraphicalDisplay = ParentGraphicalDisplay

        SetSize()
        SetPosition()
        SetButtonsTray()
    End Sub

    Property Position As Point 'Point of the upper left corner of the window
        Get
            Return _Position
        End Get
        Set(ByVal value As Point)
            _Position = value
        End Set
    End Property

    Private Property Height As Integer
        Get
            Return _Height
        End Get
        Set(ByVal value As Integer)
            _Height = value
        End Set
    End Property

    Private Property Width As Integer
        Get
            Return _Width
        End Get
        Set(ByVal value As Integer)
            _Width = value
        End Set
    End Property

    Private _ButtonsTray As List(Of VeltaNoOrientedConnectionButton) 'List of connection buttons...

    Private ReadOnly Property ButtonsTray As List(Of VeltaNoOrientedConnectionButton)
        Get
            Return _ButtonsTray
        End Get
    End Property

    Private _OffSet As Point = New Point(5, 5) 'Offset between the upper left corner of the window and the position of the first button in the window...

    Private ReadOnly Property OffSet As Point
        Get
            Return _OffSet
        End Get
    End Property

    Private ReadOnly Property DisplayArea As Rectangle
        Get
            Return New Rectangle With {.X = Position.X, .Y = Position.Y, .Width = Width, .Height = Height}
        End Get
    End Property

    Private _MouseOverButton As VeltaNoOrientedConnectionButton

    ReadOnly Property MouseOverButton As VeltaNoOrientedConnectionButton
        Get
            Return _MouseOverButton
        End Get
    End Property

    ''' <summary>
    ''' A cross point gets a 200 by 200 window, room for four rows of four 50 pixel cells. Every
    ''' other configuration gets a single 50 pixel row of the same width.
    ''' </summary>
    Private Sub SetSize()
        Select Case OrientableConnectionPoint.ConnectionPointsConfiguration
            Case ElviNo.VeltaNoOrientableConnectionPoints.ConnectionPointsConfigurations.CrossPoint
                Width = 200
                Height = 200
            Case Else
                'Tee point... 200 / 50
                Width = 200
                Height = 50
        End Select
    End Sub

    Sub SetPosition()
        ' The window's lower edge sits 20 pixels above the connection point and its left edge 20
        ' pixels to its left. For a point at (300, 400) and a window 50 high, Position becomes
        ' (280, 330). This relies on Height already being set by SetSize.
        Dim Ptemp As Point = ParentGraphicalDisplay.RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(OrientableConnectionPoint.RelativePosition, False)
        'Screen correction...
        Position = New Point(Ptemp.X - 20, Ptemp.Y - Height - 20)
    End Sub

    Private Sub SetButtonsTray()
        _ButtonsTray = New List(Of VeltaNoOrientedConnectionButton)
        Select Case OrientableConnectionPoint.ConnectionPointsConfiguration
            ' An intersection gets an empty tray, so the window shows no buttons and clicks inside
            ' it apply nothing.
            Case ElviNo.VeltaNoOrientableConnectionPoints.ConnectionPointsConfigurations.Intersection
                Exit Select
            Case ElviNo.VeltaNoOrientableConnectionPoints.ConnectionPointsConfigurations.CrossPoint 'Cross point... 4 * 4 buttons matrix max...
                ' Buttons fill the 4 by 4 grid from the bottom row upward: x runs from 0 to 3 and
                ' y starts at 3. The first orientation therefore lands at offset (5, 155) inside
                ' the window and the fifth at (5, 105). Beyond sixteen orientations y turns
                ' negative and the buttons are placed above the window.
                Dim x As Integer = 0
                Dim y As Integer = 3
                For Each Direction As Integer In OrientableConnectionPoint.PossibleOrientations()
                    Dim Position As Point = New Point(Me.Position.X + x * 50 + OffSet.X, Me.Position.Y + y * 50 + OffSet.Y)
                    ' Needs at least one overlapping point, and the first must be a
                    ' VeltaNoConstructionPoint or the cast throws; all buttons share its connection
                    ' pen.
                    Dim Pen As Pen = CType(OrientableConnectionPoint.OverlappingConnectionPoints(0), ElviNo.VeltaNoConstructionPoint).ParentConnectionObject.ConnectionPen(1)
                    _ButtonsTray.Add(New VeltaNoOrientedConnectionButton(Position, Pen, OrientableConnectionPoint, Direction, Me))
                    x += 1
                    If x = 4 Then
                        x = 0
                        y -= 1
                    End If
                Next
            Case Else 'Tee point... one row of buttons
                ' This is a single row: the nth orientation, counting from zero, sits at X offset
                ' 5 + 50 * n, so four buttons fit in the 200 pixel width. The pen comes from the
                ' same first-overlapping-point cast as in the cross case.
                Dim x As Integer = 0
                For Each Direction As Integer In OrientableConnectionPoint.PossibleOrientations()
                    Dim Position As Point = New Point(Me.Position.X + x * 50 + OffSet.X, Me.Position.Y + OffSet.Y)
                    Dim Pen As Pen = CType(OrientableConnectionPoint.OverlappingConnectionPoints(0), ElviNo.VeltaNoConstructionPoint).ParentConnectionObject.ConnectionPen(1)
                    _ButtonsTray.Add(New VeltaNoOrientedConnectionButton(Position, Pen, OrientableConnectionPoint, Direction, Me))
                    x += 1
                Next
        End Select
    End Sub

    ''' <summary>
    ''' The shadow is drawn first, then the window body, then the buttons, so each layer paints over
    ''' the one before it.
    ''' </summary>
    Sub Draw(ByVal GraphicaDisplayGraphics As Graphics)
        DrawShadow(GraphicaDisplayGraphics)
        DrawWindow(GraphicaDisplayGraphics)
        DrawButtons(GraphicaDisplayGraphics)
    End Sub

    Private Sub DrawShadow(ByVal GraphicaDisplayGraphics As Graphics)
        GraphicaDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' The shadow is the window shape shifted 5 pixels right and 5 pixels up. It is filled with
        ' a path gradient that runs from opaque grey at the centre to transparent at the edges.
        ' FocusScales keeps a solid core of 90 percent of the width and 60 percent of the height,
        ' so the fade happens near the border.
        Dim ShadowGraphicsPath As Drawing2D.GraphicsPath = GetRoundedRectangleGraphicsPath(New Rectangle With {.Width = Width, .Height = Height, .X = Position.X + 5, .Y = Position.Y - 5}, 5)
        Dim PathBrush As Drawing2D.PathGradientBrush = New Drawing2D.PathGradientBrush(ShadowGraphicsPath)
        PathBrush.CenterColor = Color.FromArgb(255, 78, 78, 78)
        PathBrush.SurroundColors = New Color() {Color.Transparent}
        PathBrush.FocusScales = New PointF(0.9F, 0.6F)
        GraphicaDisplayGraphics.FillPath(PathBrush, ShadowGraphicsPath)
        ShadowGraphicsPath.Dispose()
        PathBrush.Dispose()
    End Sub

    Private Sub DrawWindow(ByVal GraphicaDisplayGraphics As Graphics)
        GraphicaDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim ButtonsGraphicsPath As Drawing2D.GraphicsPath = GetRoundedRectangleGraphicsPath(New Rectangle With {.Width = Width, .Height = Height, .X = Position.X, .Y = Position.Y}, 5)
        ' The body is filled with the session environment back colour and outlined in light grey
        ' in dark mode, or dark grey otherwise.
        Using MyBrush As SolidBrush = New SolidBrush(ElviNo.VeltaNoGlobalStuff.Session.Environment(True).BackColor)
            GraphicaDisplayGraphics.FillPath(MyBrush, ButtonsGraphicsPath)
        End Using
        Select Case ElviNo.VeltaNoGlobalStuff.Session.DarkMode
            Case True
                Using ActiveContourPen As Pen = New Pen(Color.FromArgb(255, 230, 230, 230), 1)
                    GraphicaDisplayGraphics.DrawPath(ActiveContourPen, ButtonsGraphicsPath)
                End Using
            Case Else
                Using ActiveContourPen As Pen = New Pen(Color.FromArgb(255, 78, 78, 78), 1)
                    GraphicaDisplayGraphics.DrawPath(ActiveContourPen, ButtonsGraphicsPath)
                End Using
        End Select
        ButtonsGraphicsPath.Dispose()
    End Sub

    Sub DrawButtons(ByVal GraphicaDisplayGraphics As Graphics)
        For Each CurrentButton In ButtonsTray
            CurrentButton.Draw(GraphicaDisplayGraphics)
        Next
    End Sub

    Sub SetMouseOverButton(ByVal InvertedMousePosition As Point)
        'Could use quad tree... this will work in the mean time...
        For Each Button In ButtonsTray
            ' The first button that reports the pointer wins, and the display is invalidated only
            ' when the hovered button changes. When no button is hit, the hover is cleared and the
            ' display is invalidated on every call.
            If Button.IsMouseOver(InvertedMousePosition) Then
                If _MouseOverButton IsNot Button Then
                    _MouseOverButton = Button
                    ParentGraphicalDisplay.Invalidate()
                End If
                Exit Sub
            End If
        Next
        _MouseOverButton = Nothing
        ParentGraphicalDisplay.Invalidate()
    End Sub

    Function SetMouseClick(ByVal InvertedMousePosition As Point) As Boolean 'If returns false, this mean that the user clicked outside of the window and that this window should disappear.
        If Not DisplayArea.Contains(InvertedMousePosition) Then Return False
        'Check if mouse over a button
        For Each CurrentButton In ButtonsTray
            ' Only the first button under the pointer acts, and its SetOrientedConnection runs
            ' between opening and closing a user function call labelled Orient Connections.
            If CurrentButton.IsMouseOver(InvertedMousePosition) Then
                ParentGraphicalDisplay.GetView.ParentVeltaNoForm.InitialiseUserFunctionCall("Orient Connections", False)
                CurrentButton.SetOrientedConnection()
                ParentGraphicalDisplay.CloseGraphicalEditorUserFunctionCall("Orient Connections")
                Exit For
            End If
        Next
        ' A click inside the window that hits no button still returns True, so the window stays
        ' open.
        Return True
    End Function

End Class
