''' <summary>
''' Draws and places a round close button in the top-right corner of a parent control. Its rectangle
''' is worked out from the parent's current width, with the right margin equal to the top margin.
''' The circle and X shapes are built on first use and then kept. The owner sets MouseOver, which
''' repaints only the button's area when the value changes, and calls Draw from its paint code to
''' render either the hover look or the normal look.
''' </summary>
Public Class VeltaNoQuickSetupCloseButton
    Private _Parent As Control
    Private _Width As Integer = 30
    Private _Height As Integer = 30
    Private _Top As Integer = 10
    Private _Left As Integer
    Private ReadOnly Property Parent() As Control
        Get
            Return _Parent
        End Get
    End Property
    Private ReadOnly Property Width() As Integer
        Get
            Return _Width
        End Get
    End Property
    Private ReadOnly Property Height() As Integer
        Get
            Return _Height
        End Get
    End Property
    Private ReadOnly Property Top() As Integer
        Get
            Return _Top
        End Get
    End Property
    ''' <summary>
    ''' Uses Top as the right margin too. Example: parent width 400 gives 400 - 30 - 10 = 360, so
    ''' DisplayedArea is (360, 10, 30, 30).
    ''' </summary>
    Private ReadOnly Property Left() As Integer
        Get
            Return Me.Parent.Width - Me.Width - Me.Top
        End Get
    End Property
    Public ReadOnly Property DisplayedArea() As Rectangle
        Get
            Dim ReturnedValue As New Rectangle
            ReturnedValue.X = Me.Left
            ReturnedValue.Y = Me.Top
            ReturnedValue.Width = Me.Width
            ReturnedValue.Height = Me.Height
            Return ReturnedValue
        End Get
    End Property
    ''' <summary>
    ''' Two pixels larger on each side than DisplayedArea. With the example above this is (358, 8,
    ''' 34, 34), and it is the area that gets invalidated on hover changes.
    ''' </summary>
    Public ReadOnly Property EntendedDisplayedArea() As Rectangle
        Get
            Dim ReturnedValue As New Rectangle
            ReturnedValue.X = Me.Left - 2
            ReturnedValue.Y = Me.Top - 2
            ReturnedValue.Width = Me.Width + 4
            ReturnedValue.Height = Me.Height + 4
            Return ReturnedValue
        End Get
    End Property
    Private _BackGroundCirclePath As Drawing2D.GraphicsPath
    Public ReadOnly Property BackGroundCirclePath() As Drawing2D.GraphicsPath
        Get
            ' Built once from the DisplayedArea of that moment. If the parent is resized later,
            ' the cached circle keeps its old position while DisplayedArea moves.
            If _BackGroundCirclePath Is Nothing Then
                _BackGroundCirclePath = New Drawing2D.GraphicsPath
                _BackGroundCirclePath.AddArc(Me.DisplayedArea, 0, 360)
            End If
            Return _BackGroundCirclePath
        End Get
    End Property
    Private _XPath As Drawing2D.GraphicsPath
    Private ReadOnly Property XPath() As Drawing2D.GraphicsPath
        Get
            If _XPath Is Nothing Then
                ' Insets each corner by XDimendionOffSet. With the area at (360, 10) this gives
                ' one stroke from (368, 18) to (382, 32) and the other from (382, 18) to (368,
                ' 32).
                Dim Point1 As New Point(Me.DisplayedArea.Left + Me.XDimendionOffSet, Me.DisplayedArea.Top + Me.XDimendionOffSet)
                Dim Point2 As New Point(Me.DisplayedArea.Right - Me.XDimendionOffSet, Me.DisplayedArea.Bottom - Me.XDimendionOffSet)
                Dim Point3 As New Point(Me.DisplayedArea.Right - Me.XDimendionOffSet, Me.DisplayedArea.Top + Me.XDimendionOffSet)
                Dim Point4 As New Point(Me.DisplayedArea.Left + Me.XDimendionOffSet, Me.DisplayedArea.Bottom - Me.XDimendionOffSet)
                _XPath = New Drawing2D.GraphicsPath
                _XPath.AddLine(Point1, Point2)
                ' Starts a new figure so the second stroke is not joined to the end of the first
                ' one.
                _XPath.StartFigure()
                _XPath.AddLine(Point3, Point4)
            End If
            Return _XPath
        End Get
    End Property
    Private XDimendionOffSet As Integer = 8
    Private _MouseOver As Boolean
    Public Property MouseOver() As Boolean
        Get
            Return _MouseOver
        End Get
        Set(ByVal MouseOverValue As Boolean)
            ' Invalidates only when the value actually changes, so repeated mouse-move updates
            ' with the same value cause no repaint.
            If MouseOverValue <> Me._MouseOver Then
                Me._MouseOver = MouseOverValue
                Me.Parent.Invalidate(Me.EntendedDisplayedArea)
            End If
        End Set
    End Property
    Public Sub New(ByVal Parent As Control)
        _Parent = Parent
    End Sub
    Public Sub Draw(ByVal ParentGraphics As Graphics)
        Dim ForeColor As Color
        ' On hover, a translucent grey disc is filled and the X is drawn at alpha 120 instead of
        ' 60.
        If Me.MouseOver Then
            Using backgrondBrush As New SolidBrush(Color.FromArgb(40, 120, 120, 120))
                ParentGraphics.FillPath(backgrondBrush, Me.BackGroundCirclePath)
            End Using
            ForeColor = Color.FromArgb(120, 78, 78, 78)
        Else
            ForeColor = Color.FromArgb(60, 78, 78, 78)
        End If
        Using xPen As New Pen(ForeColor, 3)
            xPen.StartCap = Drawing2D.LineCap.Round
            xPen.EndCap = xPen.StartCap
            ParentGraphics.DrawPath(xPen, Me.XPath)
        End Using
    End Sub
End Class
