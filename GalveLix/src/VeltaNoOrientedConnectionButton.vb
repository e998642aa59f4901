' Draws one square choice button in an oriented-connection window and applies its choice. A button
' holds a decimal-coded set of available connection points and a decimal-coded orientation. Draw
' paints a stub for each available point, then a dot for orientation 0 or line segments inside an
' inner square, then a translucent fill when the parent window reports this button under the
' mouse, and a rounded border. IsMouseOver hit-tests the full square, and SetOrientedConnection
' passes both codes to the root item's source object.
Imports ElviNo
Public Class VeltaNoOrientedConnectionButton

    Private Property Position As Point
    ''' <summary>
    ''' Side length; Height reads the same value, so the button stays square, 40 by 40 by default.
    ''' </summary>
    Private Property Width As Integer = 40
    Private ReadOnly Property Height As Integer
        Get
            Height = Width
        End Get
    End Property
    Private ReadOnly Property LinePen As Pen
    Private ReadOnly Property OrientableConnectionPoints As VeltaNoOrientableConnectionPoints
    Private ReadOnly Property Orientation As Integer
    Private ReadOnly Property ParentOrientedConnectionWindow As VeltaNoOrientedConnectionWindow

    ''' <summary>
    ''' Position is set through its private setter; the read-only members are filled through their
    ''' backing fields, which only the constructor does.
    ''' </summary>
    Public Sub New(ByVal Position As Point,
                   ByVal LinePen As Pen,
                   ByVal OrientableConnectionPoints As VeltaNoOrientableConnectionPoints,
                   ByVal Orientation As Integer,
                   ByVal ParentOrientedConnectionwindow As VeltaNoOrientedConnectionWindow)
        Me.Position = Position
        Me._LinePen = LinePen
        Me._OrientableConnectionPoints = OrientableConnectionPoints
        Me._Orientation = Orientation
        Me._ParentOrientedConnectionWindow = ParentOrientedConnectionwindow
    End Sub

    ''' <summary>
    ''' Full button square used for hit testing; the border and the hover fill each build the same
    ''' rectangle themselves.
    ''' </summary>
    Private ReadOnly Property DisplayArea As Rectangle
        Get
            DisplayArea = New Rectangle() With {.X = Position.X, .Y = Position.Y, .Width = Width, .Height = Height}
        End Get
    End Property

    ''' <summary>
    ''' Inner square inset a quarter of the side on each edge and half as wide; with Width 40 it
    ''' starts 10 in from Position and is 20 by 20.
    ''' </summary>
    Private ReadOnly Property OrientedDisplayArea As Rectangle
        Get
            OrientedDisplayArea = New Rectangle() With {.X = Position.X + CInt(Width / 4), .Y = Position.Y + CInt(Height / 4), .Width = CInt(Width / 2), .Height = CInt(Height / 2)}
        End Get
    End Property

    ''' <summary>
    ''' 8 by 8 dot centred in the button: with Width 40 it starts (40 - 8) / 2 = 16 in on each axis.
    ''' </summary>
    Private ReadOnly Property DotDisplayArea As Rectangle
        Get
            DotDisplayArea = New Rectangle
            With DotDisplayArea
                .Width = 8
                .Height = .Width
                .X = Position.X + CInt((Width - .Width) / 2)
                .Y = Position.Y + CInt((Height - .Height) / 2)
            End With
        End Get
    End Property

    Public Sub Draw(ByVal GraphicalDisplayGraphics As Graphics)
        ' The first Case runs when DarkMode is on: light
        ' grey (230) lines in dark mode, dark grey (78) otherwise.
        ' Order matters: the stubs go first, then the oriented drawing paints the inner square
        ' over their centre, then the translucent hover fill, and the border last so it stays on
        ' top.
        DrawOrientablePossibility(GraphicalDisplayGraphics)
        DrawOrientedConnection(GraphicalDisplayGraphics)
        DrawMouseOver(GraphicalDisplayGraphics)
        Dim RoundedRectPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(New Rectangle() With {.Width = Width, .Height = Height, .X = Position.X, .Y = Position.Y}, 5)
        Dim pen_RoundedRect As Pen
        Select Case VeltaNoGlobalStuff.Session.DarkMode
            Case True
                pen_RoundedRect = New Pen(Color.FromArgb(255, 230, 230, 230), 2)
            Case Else
                pen_RoundedRect = New Pen(Color.FromArgb(255, 78, 78, 78), 2)
        End Select
        ' The pen and path are made on each call and disposed once drawn.
        GraphicalDisplayGraphics.DrawPath(pen_RoundedRect, RoundedRectPath)
        pen_RoundedRect.Dispose()
        RoundedRectPath.Dispose()
    End Sub

    Private Sub DrawMouseOver(ByVal GraphicalDisplayGraphics As Graphics)
        ' Compared by reference with the parent window's MouseOverButton, so only that exact
        ' instance is highlighted.
        If ParentOrientedConnectionWindow.MouseOverButton Is Me Then
            Dim RoundedRectPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(New Rectangle() With {.Width = Width, .Height = Height, .X = Position.X, .Y = Position.Y}, 5)
            Dim brush_RoundedRect As SolidBrush
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    ' Alpha 120 lets the stubs and orientation lines show through; in dark mode
                    ' the colour goes through GetDarkModeColor first.
                    brush_RoundedRect = New SolidBrush(VeltaNoCommonControlTools.GetDarkModeColor(Color.FromArgb(120, 78, 78, 78), False, False))
                Case Else
                    brush_RoundedRect = New SolidBrush(Color.FromArgb(120, 78, 78, 78))
            End Select
            GraphicalDisplayGraphics.FillPath(brush_RoundedRect, RoundedRectPath)
            brush_RoundedRect.Dispose()
            RoundedRectPath.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' No flip is done here: the caller passes a point already in the same coordinate space as
    ''' Position, and it is tested against the full square.
    ''' </summary>
    Public Function IsMouseOver(ByVal InvertedMousePosition As Point) As Boolean
        If DisplayArea.Contains(InvertedMousePosition) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub DrawOrientablePossibility(ByVal GraphicalDisplayGraphics As Graphics)
        Dim LinePenDarkMode As Pen
        Select Case VeltaNoGlobalStuff.Session.DarkMode
            Case True
                LinePenDarkMode = New Pen(Color.FromArgb(255, 230, 230, 230), 2)
            Case Else
                LinePenDarkMode = New Pen(Color.FromArgb(255, 78, 78, 78), 2)
        End Select

        ' Four on/off flags packed as decimal digits: thousands draws a stub from the centre to
        ' the Y + Height edge, hundreds to the X edge, tens to the Y edge, ones to the X + Width
        ' edge. Each matched digit is subtracted so lower tests see only what remains; e.g. 1011
        ' draws the Y + Height, Y and X + Width stubs. A digit above 1 is not read as one flag:
        ' 2000 draws the thousands stub and leaves 1000, which then passes every lower test.
        Dim OrientedConnectionPointsConfiguration As Integer = OrientableConnectionPoints.ConnectionPointsConfiguration
        If OrientedConnectionPointsConfiguration >= 1000 Then
            Dim P1 As New Point(Position.X + CInt(Width / 2), Position.Y + CInt(Height / 2))
            Dim P2 As New Point(Position.X + CInt(Width / 2), Position.Y + Height)
            GraphicalDisplayGraphics.DrawLine(LinePenDarkMode, P1, P2)
            OrientedConnectionPointsConfiguration -= 1000
        End If

        If OrientedConnectionPointsConfiguration >= 100 Then
            Dim P1 As New Point(Position.X, Position.Y + CInt(Height / 2))
            Dim P2 As New Point(Position.X + CInt(Width / 2), Position.Y + CInt(Height / 2))
            GraphicalDisplayGraphics.DrawLine(LinePenDarkMode, P1, P2)
            OrientedConnectionPointsConfiguration -= 100
        End If

        If OrientedConnectionPointsConfiguration >= 10 Then
            Dim P1 As New Point(Position.X + CInt(Width / 2), Position.Y)
            Dim P2 As New Point(Position.X + CInt(Width / 2), Position.Y + CInt(Height / 2))
            GraphicalDisplayGraphics.DrawLine(LinePenDarkMode, P1, P2)
            OrientedConnectionPointsConfiguration -= 10
        End If

        If OrientedConnectionPointsConfiguration >= 1 Then
            Dim P1 As New Point(Position.X + CInt(Width / 2), Position.Y + CInt(Height / 2))
            Dim P2 As New Point(Position.X + Width, Position.Y + CInt(Height / 2))
            GraphicalDisplayGraphics.DrawLine(LinePenDarkMode, P1, P2)
        End If
        LinePenDarkMode.Dispose()
    End Sub

    Private Sub DrawOrientedConnection(ByVal GraphicalDisplayGraphics As Graphics)
        Dim darkmodeBrush As SolidBrush
        Dim LinePenDarkMode As Pen
        ' An Orientation of 0 draws only the centred dot.
        If Orientation = 0 Then
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    darkmodeBrush = New SolidBrush(Color.FromArgb(255, 230, 230, 230))
                Case Else
                    darkmodeBrush = New SolidBrush(Color.FromArgb(255, 78, 78, 78))
            End Select
            GraphicalDisplayGraphics.FillEllipse(darkmodeBrush, DotDisplayArea)
            darkmodeBrush.Dispose()
        Else
            ' Filling the inner square with the environment's background colour blanks the centre
            ' of the stubs already drawn, so the orientation lines stand alone there.
            Using BackgroundBrush = New SolidBrush(VeltaNoGlobalStuff.Session.Environment(True).BackColor)
                GraphicalDisplayGraphics.FillRectangle(BackgroundBrush, OrientedDisplayArea)
            End Using
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    LinePenDarkMode = New Pen(Color.FromArgb(255, 230, 230, 230), 2)
                Case Else
                    LinePenDarkMode = New Pen(Color.FromArgb(255, 78, 78, 78), 2)
            End Select
            ' Round caps keep the segment ends from showing square corners where they meet.
            LinePenDarkMode.StartCap = Drawing2D.LineCap.Round
            LinePenDarkMode.EndCap = Drawing2D.LineCap.Round
            ' Six on/off digits, each a segment between midpoints of the inner square's sides:
            ' 100000 joins the Y + Height mid to the X + Width mid, 10000 the Y + Height mid to
            ' the X mid, 1000 the X mid to the Y mid, 100 the Y mid to the X + Width mid, 10 the X
            ' mid to the X + Width mid, 1 the Y mid to the Y + Height mid. Subtraction works as
            ' for the connection points; e.g. 101 draws the Y mid to X + Width mid segment and the
            ' vertical line.
            Dim OrientedConnectionPointsConfiguration = Orientation
            Dim DisplayedArea = OrientedDisplayArea
            If OrientedConnectionPointsConfiguration >= 100000 Then
                Dim P1 As New Point(DisplayedArea.X + CInt(DisplayedArea.Width / 2), DisplayedArea.Y + DisplayedArea.Height)
                Dim P2 As New Point(DisplayedArea.X + DisplayedArea.Width, DisplayedArea.Y + CInt(DisplayedArea.Height / 2))
                GraphicalDisplayGraphics.DrawLine(LinePenDarkMode, P1, P2)
                OrientedConnectionPointsConfiguration -= 100000
            End If

            If OrientedConnectionPointsConfiguration >= 10000 Then
                Dim P1 As New Point(DisplayedArea.X + CInt(DisplayedArea.Width / 2), DisplayedArea.Y + DisplayedArea.Height)
                Dim P2 As New Point(DisplayedArea.X, DisplayedArea.Y + CInt(DisplayedArea.Height / 2))
                GraphicalDisplayGraphics.DrawLine(LinePenDarkMode, P1, P2)
                OrientedConnectionPointsConfiguration -= 10000
            End If

            If OrientedConnectionPointsConfiguration >= 1000 Then
                Dim P1 As New Point(DisplayedArea.X, DisplayedArea.Y + CInt(DisplayedArea.Height / 2))
                Dim P2 As New Point(DisplayedArea.X + CInt(DisplayedArea.Width / 2), DisplayedArea.Y)
                GraphicalDisplayGraphics.DrawLine(LinePenDarkMode, P1, P2)
                OrientedConnectionPointsConfiguration -= 1000
            End If

            If OrientedConnectionPointsConfiguration >= 100 Then
                Dim P1 As New Point(DisplayedArea.X + CInt(DisplayedArea.Width / 2), DisplayedArea.Y)
                Dim P2 As New Point(DisplayedArea.X + DisplayedArea.Width, DisplayedArea.Y + CInt(DisplayedArea.Height / 2))
                GraphicalDisplayGraphics.DrawLine(LinePenDarkMode, P1, P2)
                OrientedConnectionPointsConfiguration -= 100
            End If

            If OrientedConnectionPointsConfiguration >= 10 Then
                Dim P1 As New Point(DisplayedArea.X, DisplayedArea.Y + CInt(DisplayedArea.Height / 2))
                Dim P2 As New Point(DisplayedArea.X + DisplayedArea.Width, DisplayedArea.Y + CInt(DisplayedArea.Height / 2))
                GraphicalDisplayGraphics.DrawLine(LinePenDarkMode, P1, P2)
                OrientedConnectionPointsConfiguration -= 10
            End If

            If OrientedConnectionPointsConfiguration >= 1 Then
                Dim P1 As New Point(DisplayedArea.X + CInt(DisplayedArea.Width / 2), DisplayedArea.Y)
                Dim P2 As New Point(DisplayedArea.X + CInt(DisplayedArea.Width / 2), DisplayedArea.Y + DisplayedArea.Height)
                GraphicalDisplayGraphics.DrawLine(LinePenDarkMode, P1, P2)
            End If
            LinePenDarkMode.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Hands this button's connection points and orientation code to the source object of the
    ''' display's root editor item.
    ''' </summary>
    Public Sub SetOrientedConnection()
        ParentOrientedConnectionWindow.ParentGraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalObject.SetOrientedConnection(OrientableConnectionPoints, Orientation)
    End Sub

End Class
