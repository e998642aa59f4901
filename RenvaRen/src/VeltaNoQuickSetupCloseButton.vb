''' <summary>
''' Draws a 30 by 30 round close button with an X near the top-right corner of a parent control and
''' tracks whether the mouse is over it. The owner passes in the parent, calls Draw while painting,
''' and sets MouseOver. A change of MouseOver invalidates the button's area, so the parent repaints
''' it with the hover look. The circle and X paths are built once, from the parent's width at first
''' use, and then kept.
''' </summary>
Public Class VeltaNoQuickSetupCloseButton
    Private _Parent As Control
    Public Sub New(Parent As Control)
        _Parent = Parent
    End Sub
    Private ReadOnly Property Parent As Control
        Get
            Return _Parent
        End Get
    End Property

    Private ReadOnly Property Width As Integer
        Get
            Return 30
        End Get
    End Property
    Private ReadOnly Property Height As Integer
        Get
            Return 30
        End Get
    End Property

    Private ReadOnly Property Top As Integer
        Get
            Return 10
        End Get
    End Property
    Private ReadOnly Property Left As Integer
        Get
            ' Leaves a right margin equal to Top; for example, a 400-wide parent gives 400 - 30 -
            ' 10 = 360.
            Return Parent.Width - Width - Top
        End Get
    End Property

    Public ReadOnly Property DisplayedArea As Rectangle
        Get
            Return New Rectangle With {
                .X = Left,
                .Y = Top,
                .Width = Width,
                .Height = Height}
        End Get
    End Property
    ''' <summary>
    ''' Two pixels larger than DisplayedArea on every side, for example (358, 8, 34, 34) for a
    ''' 400-wide parent; this is the area invalidated when the hover state changes.
    ''' </summary>
    Public ReadOnly Property EntendedDisplayedArea As Rectangle
        Get
            Return New Rectangle With {
                .X = Left - 2,
                .Y = Top - 2,
                .Width = Width + 4,
                .Height = Height + 4}
        End Get
    End Property

    Private _BackGroundCirclePath As Drawing2D.GraphicsPath
    Public ReadOnly Property BackGroundCirclePath As Drawing2D.GraphicsPath
        Get
            ' Built on first access and reused afterwards; a later change in the parent's width
            ' moves DisplayedArea but not this path.
            If _BackGroundCirclePath Is Nothing Then
                _BackGroundCirclePath = New Drawing2D.GraphicsPath
                _BackGroundCirclePath.AddArc(DisplayedArea, 0, 360)
            End If
            Return _BackGroundCirclePath
        End Get
    End Property

    Private _XPath As Drawing2D.GraphicsPath
    Private ReadOnly Property XPath As Drawing2D.GraphicsPath
        Get
            If _XPath Is Nothing Then
                ' Both strokes are inset by XDimendionOffSet from the circle's bounds; with offset
                ' 8 and area (360, 10, 30, 30) they run from (368, 18) to (382, 32) and from (382,
                ' 18) to (368, 32).
                Dim FirstStart As New Point With {
                    .X = DisplayedArea.Left + XDimendionOffSet,
                    .Y = DisplayedArea.Top + XDimendionOffSet}
                Dim FirstEnd As New Point With {
                    .X = DisplayedArea.Right - XDimendionOffSet,
                    .Y = DisplayedArea.Bottom - XDimendionOffSet}

                Dim SecondStart As New Point With {
                    .X = DisplayedArea.Right - XDimendionOffSet,
                    .Y = DisplayedArea.Top + XDimendionOffSet}
                Dim SecondEnd As New Point With {
                    .X = DisplayedArea.Left + XDimendionOffSet,
                    .Y = DisplayedArea.Bottom - XDimendionOffSet}

                _XPath = New Drawing2D.GraphicsPath
                _XPath.AddLine(FirstStart, FirstEnd)
                ' StartFigure stops the second stroke from being joined to the end of the first,
                ' so the path draws two separate crossing lines.
                _XPath.StartFigure()
                _XPath.AddLine(SecondStart, SecondEnd)
            End If
            Return _XPath
        End Get
    End Property
    ''' <summary>
    ''' Read only when XPath is first built, so the offset is fixed into the cached path.
    ''' </summary>
    Private XDimendionOffSet As Integer = 8

    Private _MouseOver As Boolean
    Public Property MouseOver As Boolean
        Get
            Return _MouseOver
        End Get
        Set(value As Boolean)
            ' Repaints only on a real change, so repeated mouse-move updates with the same value
            ' cause no redraw.
            If value <> _MouseOver Then
                _MouseOver = value
                Parent.Invalidate(EntendedDisplayedArea)
            End If
        End Set
    End Property


    Public Sub Draw(ParentGraphics As Drawing.Graphics)
        Dim CurrentColor As Color
        ' While hovered, a faint grey circle is filled behind the X and the X's alpha rises from
        ' 60 to 120.
        If MouseOver Then
            Using SolidBrush As New SolidBrush(Color.FromArgb(40, 120, 120, 120))
                ParentGraphics.FillPath(SolidBrush, BackGroundCirclePath)
            End Using
            CurrentColor = Color.FromArgb(120, 78, 78, 78)
        Else
            CurrentColor = Color.FromArgb(60, 78, 78, 78)
        End If

        ' A 3-pixel pen with round caps at both ends of each stroke.
        Using BlackPen As New Pen(CurrentColor, 3)
            BlackPen.StartCap = Drawing2D.LineCap.Round
            BlackPen.EndCap = BlackPen.StartCap
            ParentGraphics.DrawPath(BlackPen, XPath)
        End Using
    End Sub

End Class
