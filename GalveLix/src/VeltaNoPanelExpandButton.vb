' Draws and runs a 15 px edge strip that collapses or re-expands one panel of a SplitContainer.
' Clicking it toggles the collapse flag for its side of the split container. Expanding also
' restores LastSplitterDistance, which the hosting container updates whenever the splitter moves.
' Painting fills the background, draws two vertical strokes with a double chevron that points the
' way the next click will move the splitter, and then draws a contour. Mouse enter and leave
' switch MouseOver, which selects the hover colour and triggers a repaint.
Imports System.Drawing.Drawing2D
Imports ElviNo

Public Class VeltaNoPanelExpandButton
    Inherits PictureBox

    Public Sub New(ByVal Position As Positions, ByVal AssociatedPanel As SplitterPanel)
        Me.Width = 15
        _Position = Position
        _AssociatedPanel = AssociatedPanel
        ' AssociatedPanel must already be assigned here, because the parent split container is
        ' found through it; its current distance becomes the first restore distance.
        _LastSplitterDistance = AssociatedParentSplitContainer.SplitterDistance
        Select Case Me.Position
            Case Positions.Left
                Me.Dock = DockStyle.Left
            Case Else
                Me.Dock = DockStyle.Right
        End Select
        ' The line brush takes the current Alpha, which is 32 when the button is constructed.
        _LineBrush = New SolidBrush(Color.FromArgb(Alpha, 78, 78, 78))
        _LinePen = New Pen(LineBrush, 1)

        Me.BackColor = Color.LightGray
    End Sub

    Enum Positions
        Left
        Right
    End Enum

    Public ReadOnly Property Position() As Positions

    Public ReadOnly Property AssociatedPanel() As SplitterPanel
    ''' <summary>
    ''' GetContainerControl climbs to the nearest container control. For a SplitterPanel this is the
    ''' SplitContainer that owns it.
    ''' </summary>
    Public ReadOnly Property AssociatedParentSplitContainer() As SplitContainer
        Get
            If AssociatedPanel IsNot Nothing Then
                Return _AssociatedPanel.GetContainerControl
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' The MouseOver setter switches this value between 255 and 64.
    ''' </summary>
    Private _Alpha As Integer = 32
    Private Property Alpha() As Integer
        Get
            Return _Alpha
        End Get
        Set(value As Integer)
            _Alpha = value
        End Set
    End Property

    Private ReadOnly Property LineBrush() As SolidBrush
    Private ReadOnly Property LinePen() As Pen

    ''' <summary>
    ''' A new path is built on every read, so the caller must dispose it. The first chevron points
    ''' right when the left panel is collapsed or the right panel is open, and points left
    ''' otherwise. With a width of 15, ButtonMiddleX is CInt(7.5) = 8: pointing right gives x 4→9
    ''' and 7→12, and pointing left gives x 8→3 and 11→6. Each chevron reaches 5 px above and below
    ''' the vertical middle.
    ''' </summary>
    Private ReadOnly Property ArrowsPath() As GraphicsPath
        Get
            Dim ResultPath As New GraphicsPath
            Dim UpperLeft_X, UpperMiddle_X, UpperRight_X, UpperMiddle_X2 As Integer
            Dim ButtonMiddleY = CInt(Me.Height / 2)

            Dim UpperLeft_Y = ButtonMiddleY - 5
            Dim LowerLeft_Y = ButtonMiddleY + 5

            Select Case True
                Case (Position = Positions.Left And AssociatedPanel.Width = 0) _
                    Or (Position = Positions.Right And AssociatedPanel.Width > 0)
                    UpperLeft_X = ButtonMiddleX - 4
                    UpperMiddle_X = UpperLeft_X + 5
                Case (Position = Positions.Right And AssociatedPanel.Width = 0) _
                    Or (Position = Positions.Left And AssociatedPanel.Width > 0)
                    UpperLeft_X = ButtonMiddleX
                    UpperMiddle_X = UpperLeft_X - 5
            End Select
            UpperRight_X = UpperLeft_X + 3
            UpperMiddle_X2 = UpperMiddle_X + 3

            Dim UpperLeftPoint = New Point(UpperLeft_X, UpperLeft_Y)
            Dim UpperMiddlePoint = New Point(UpperMiddle_X, ButtonMiddleY)
            Dim LowerLeftPoint = New Point(UpperLeft_X, LowerLeft_Y)

            ResultPath.AddLine(UpperLeftPoint, UpperMiddlePoint)
            ResultPath.AddLine(UpperMiddlePoint, LowerLeftPoint)

            ResultPath.StartFigure()

            Dim UpperRightPoint = New Point(UpperRight_X, UpperLeft_Y)
            Dim UpperMiddlePoint2 = New Point(UpperMiddle_X2, ButtonMiddleY)
            Dim LowerRightPoint = New Point(UpperRight_X, LowerLeft_Y)

            ResultPath.AddLine(UpperRightPoint, UpperMiddlePoint2)
            ResultPath.AddLine(UpperMiddlePoint2, LowerRightPoint)

            Return ResultPath
        End Get
    End Property

    Private _MouseOver As Boolean = False
    Public Property MouseOver() As Boolean
        Get
            Return _MouseOver
        End Get
        Set(value As Boolean)
            ' The value is written and a repaint is requested only when it changes.
            Const MouseOverPropertySet = True
            If value <> _MouseOver Then
                _MouseOver = value
                Select Case MouseOver
                    Case MouseOverPropertySet
                        Alpha = 255
                    Case Else
                        Alpha = 64
                End Select
                Me.Invalidate()
            End If
        End Set
    End Property

    Private _ButtonMiddleX As Integer
    Private ReadOnly Property ButtonMiddleX() As Integer
        Get
            Return CInt(Me.Width / 2)
        End Get
    End Property


    ''' <summary>
    ''' This is the distance to restore when the panel is expanded. It is taken from the splitter in
    ''' the constructor and updated by the host's splitter-moved handlers.
    ''' </summary>
    Private _LastSplitterDistance As Integer
    Public Property LastSplitterDistance() As Integer
        Get
            Return _LastSplitterDistance
        End Get
        Set(value As Integer)
            _LastSplitterDistance = value
        End Set
    End Property

    ''' <summary>
    ''' Walks up the parent chain. Returns Nothing when the button is not hosted inside a
    ''' VeltaNoMainEditorContainer.
    ''' </summary>
    Public ReadOnly Property ParentMainEditorContainer() As VeltaNoMainEditorContainer
        Get
            Dim TestParent As Control = Me.Parent
            Do Until TestParent Is Nothing
                Dim TestContainer = TryCast(TestParent, VeltaNoMainEditorContainer)
                If TestContainer IsNot Nothing Then
                    Return TestContainer
                End If
                TestParent = TestParent.Parent
            Loop
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' These brushes are created with the button and chosen at paint time by the session's
    ''' DarkMode, with no lazy set-up.
    ''' </summary>
    Private _StandardArrowBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
    Private _DarkModeArrowBrush As New SolidBrush(Color.FromArgb(255, 230, 230, 230))

    Private ReadOnly Property ArrowBrush() As SolidBrush
        Get
            Const DarkMode As Boolean = True
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case DarkMode
                    Return _DarkModeArrowBrush
                Case Else
                    Return _StandardArrowBrush
            End Select
        End Get
    End Property

    Private _StandardBackGroundColor As Color
    Private _DarkModeBackGroundColor As Color

    Private ReadOnly Property BackGroundColor() As Color
        Get
            Const DarkMode As Boolean = True
            ' Here the normal colour is light and the dark-mode colour is dark. Both are filled in
            ' on first use.
            If _StandardBackGroundColor.IsEmpty OrElse _DarkModeBackGroundColor.IsEmpty Then
                _StandardBackGroundColor = Color.FromArgb(255, 220, 220, 220)
                _DarkModeBackGroundColor = Color.FromArgb(255, 78, 78, 78)
            End If
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case DarkMode
                    Return _DarkModeBackGroundColor
                Case Else
                    Return _StandardBackGroundColor
            End Select
        End Get
    End Property

    Private _StandardMouseOverColor As Color
    Private _DarkModeMouseOverColor As Color

    Private ReadOnly Property MouseOverColor() As Color
        Get
            Const DarkMode As Boolean = True
            If _StandardMouseOverColor.IsEmpty OrElse _DarkModeMouseOverColor.IsEmpty Then
                _StandardMouseOverColor = Color.FromArgb(255, 195, 195, 195)
                _DarkModeMouseOverColor = Color.FromArgb(255, 135, 135, 135)
            End If
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case DarkMode
                    Return _DarkModeMouseOverColor
                Case Else
                    Return _StandardMouseOverColor
            End Select
        End Get
    End Property


    Private _StandardContourPen As Pen
    Private _DarkModeContourPen As Pen

    Private ReadOnly Property ContourPen() As Pen
        Get
            Const DarkMode As Boolean = True
            ' Both pens are created once and then reused on every paint, so they are not disposed
            ' after each draw.
            If _StandardContourPen Is Nothing OrElse _DarkModeContourPen Is Nothing Then
                _StandardContourPen = New Pen(Color.FromArgb(255, 78, 78, 78), 1)
                _DarkModeContourPen = New Pen(Color.FromArgb(255, 220, 220, 220), 1)
            End If
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case DarkMode
                    Return _DarkModeContourPen
                Case Else
                    Return _StandardContourPen
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The border is drawn last so that it sits on top of the arrows.
    ''' </summary>
    Public Sub Draw(ByVal ExpandButtonGraphics As Graphics)
        DrawBackGround(ExpandButtonGraphics)
        DrawArrows(ExpandButtonGraphics)
        DrawBorderLine(ExpandButtonGraphics)
    End Sub

    ''' <summary>
    ''' The colour goes through BackColor, which the control paints before the Paint event, so a
    ''' change shows on the following repaint.
    ''' </summary>
    Private Sub DrawBackGround(ByVal ExpandButtonGraphics As Graphics)
        Const MouseOverPropertySet = True
        Select Case MouseOver
            Case MouseOverPropertySet
                Me.BackColor = MouseOverColor
            Case Else
                If Me.BackColor <> BackGroundColor Then Me.BackColor = BackGroundColor
        End Select
    End Sub

    ''' <summary>
    ''' With a height of 300, the strokes run from y 15 to 130 and from 170 to 285, and the chevrons
    ''' fill the 145–155 band between them. Below a height of 40 the first check fails and nothing
    ''' is drawn: for example, a height of 30 gives 15 − 20 = −5.
    ''' </summary>
    Private Sub DrawArrows(ByVal ExpandButtonGraphics As Graphics, Optional ByVal MouseOver As Boolean = False)
        Dim ArrowTopMiddleY = CInt(Me.Height / 2) - 20
        If ArrowTopMiddleY < 0 Then Exit Sub
        Dim ArrowBottomMiddleY = CInt(Me.Height / 2) + 20
        If ArrowBottomMiddleY > Me.Height Then Exit Sub
        Dim ArrowMiddleX = ButtonMiddleX
        Dim ArrowTopMiddlePoint = New Point(ArrowMiddleX, 15)
        Dim ArrowCenterMiddlePoint = New Point(ArrowMiddleX, ArrowTopMiddleY)

        Using ArrowPen As New Pen(ArrowBrush, 2)
            ArrowPen.StartCap = LineCap.Round
            ArrowPen.EndCap = LineCap.Round
            ExpandButtonGraphics.DrawLine(ArrowPen, ArrowTopMiddlePoint, ArrowCenterMiddlePoint)

            Dim ArrowBottomMiddlePoint = New Point(ArrowMiddleX, ArrowBottomMiddleY)
            Dim ArrowBottomLastPoint = New Point(ArrowMiddleX, Me.Height - 15)
            ExpandButtonGraphics.DrawLine(ArrowPen, ArrowBottomMiddlePoint, ArrowBottomLastPoint)

            ' Disposes the new path that each read of ArrowsPath creates.
            Using ChevronsPath As GraphicsPath = ArrowsPath
                ExpandButtonGraphics.DrawPath(ArrowPen, ChevronsPath)
            End Using
        End Using

    End Sub

    Private Sub DrawBorderLine(ByVal ExpandButtonGraphics As Graphics)
        ' The rectangle runs from y −1 to y Height, so its top and bottom edges fall outside the
        ' client area and only the two side lines appear.
        Dim pt1 = New Point(0, -1)
        Dim pt2 = New Point(Me.Width - 1, Me.Height + 1)
        Dim border = New Rectangle(pt1.X, pt1.Y, pt2.X, pt2.Y)
        ExpandButtonGraphics.DrawRectangle(ContourPen, border)
    End Sub

    Private Sub VeltaNoPanelExpandButton_Click(sender As Object, e As EventArgs) Handles MyBase.Click
        ' A zero-width panel is taken as collapsed. Expanding clears the collapse flag and then
        ' restores the stored distance. Collapsing only sets the flag, so the stored distance
        ' survives.
        Select Case True
            Case (AssociatedPanel.Width = 0 And Position = Positions.Left)
                AssociatedParentSplitContainer.Panel1Collapsed = False
                AssociatedParentSplitContainer.SplitterDistance = LastSplitterDistance
            Case (AssociatedPanel.Width <> 0 And Position = Positions.Left)
                AssociatedParentSplitContainer.Panel1Collapsed = True
            Case (AssociatedPanel.Width = 0 And Position = Positions.Right)
                AssociatedParentSplitContainer.Panel2Collapsed = False
                AssociatedParentSplitContainer.SplitterDistance = LastSplitterDistance
            Case (AssociatedPanel.Width <> 0 And Position = Positions.Right)
                AssociatedParentSplitContainer.Panel2Collapsed = True
        End Select
        ' After the toggle, the hosting editor container's tab tray is redrawn, the form may
        ' adjust, and the button repaints to flip its chevrons.
        If ParentMainEditorContainer IsNot Nothing Then ParentMainEditorContainer.ViewTray.ViewTabTray.Invalidate()
        Dim ThisForm = TryCast(VeltaNoControlDisplayTools.GetParentVeltaNoForm(Me), VeltaNoEditorForm)
        If ThisForm IsNot Nothing Then ThisForm.SetDarkScreenSizeAndTextIfNeeded()
        Me.Invalidate()
    End Sub

    Private Sub VeltaNoPanelExpandButton_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Releases the pen and brush created in the constructor.
        _LinePen.Dispose()
        _LineBrush.Dispose()
    End Sub

    Private Sub VeltaNoPanelExpandButton_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        MouseOver = True
        Me.Invalidate()
    End Sub

    Private Sub VeltaNoPanelExpandButton_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        MouseOver = False
        Me.Invalidate()
    End Sub


    Private Sub VeltaNoPanelExpandButton_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Draw(e.Graphics)
    End Sub

    ''' <summary>
    ''' The arrow geometry depends on Width and Height, so any resize needs a repaint.
    ''' </summary>
    Private Sub VeltaNoPanelExpandButton_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        Me.Invalidate()
    End Sub
End Class
