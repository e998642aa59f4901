' Shows an image as a square, rounded, clickable tile that acts as one option in a group where a
' single one is selected. Pressing the mouse on it sets ClickedOn, which clears ClickedOn on each
' button in CounterButtons, raises WasClickedOn and repaints. The caller has to fill
' CounterButtons with the group's other tiles for this exclusion to happen. On each paint,
' DrawButton draws the image, a green outline when selected and a dark translucent overlay while
' the mouse is over the tile.
Imports System.Drawing.Drawing2D

Public Class VeltaNoQuickSetupSelectionButton
    Inherits System.Windows.Forms.PictureBox

    ''' <summary>
    ''' Width and height are both set to this value at creation, giving a 150 by 150 tile.
    ''' </summary>
    Private Const cstButtonSize As Integer = 150

    Private _BackGroundImage As Image

    Public Event WasClickedOn()

    Private _MouseOver As Boolean
    ''' <summary>
    ''' Holds the other buttons of the same group. Nothing is added here, so with an empty list,
    ''' selecting this button clears no other.
    ''' </summary>
    Private _CounterButtons As New List(Of VeltaNoQuickSetupSelectionButton)
    Private _ClickedOn As Boolean = False
    Private _ButtonContourPath As GraphicsPath

    Public Sub New(ByVal ParentControl As Control, ByVal BackGroundImage As Image)
        ParentControl.Controls.Add(Me)
        InitialiseButton(BackGroundImage)
    End Sub

    Private Sub InitialiseButton(ByVal BackGroundImage As Image)
        Me.BackColor = Color.Transparent
        Me.BorderStyle = BorderStyle.None
        Me.Width = cstButtonSize
        Me.Height = cstButtonSize
        _BackGroundImage = BackGroundImage
        Me.Region = New Region(VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(Me.DisplayRectangle, 7))
    End Sub

    Private ReadOnly Property BackGroundImage() As Image
        Get
            Return _BackGroundImage
        End Get
    End Property

    Property MouseOver() As Boolean
        Get
            Return _MouseOver
        End Get
        Set(ByVal value As Boolean)
            _MouseOver = value
        End Set
    End Property

    ReadOnly Property CounterButtons() As List(Of VeltaNoQuickSetupSelectionButton)
        Get
            Return _CounterButtons
        End Get
    End Property

    Property ClickedOn() As Boolean
        Get
            Return _ClickedOn
        End Get
        Set(ByVal value As Boolean)
            _ClickedOn = value
            ' Setting True clears the others by setting them to False, which skips this branch on
            ' their side, so the clearing does not cascade back. The event is raised on each True
            ' assignment, even when the button was already selected.
            If value Then
                For Each Btn As VeltaNoQuickSetupSelectionButton In CounterButtons
                    Btn.ClickedOn = False
                Next
                RaiseEvent WasClickedOn()
            End If
            ' The repaint runs for both True and False, so counter buttons being cleared also
            ' redraw without their outline.
            Me.Invalidate()
        End Set
    End Property

    Private ReadOnly Property ButtonContourPath() As GraphicsPath
        Get
            If _ButtonContourPath Is Nothing Then
                Dim CntrlBounds As New System.Drawing.Rectangle
                CntrlBounds.X = 0
                CntrlBounds.Y = 0
                CntrlBounds.Width = Me.DisplayRectangle.Width - 1
                CntrlBounds.Height = Me.DisplayRectangle.Height - 1

                _ButtonContourPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(CntrlBounds, 6)
            End If
            Return _ButtonContourPath
        End Get
    End Property

    Private Sub DrawButton(ByVal ButtonGraphics As Graphics)
        'Draw the Main port of the button
        ButtonGraphics.SmoothingMode = SmoothingMode.AntiAlias
        ' Stretches the image to the display rectangle; the rounded Region clips its corners.
        ButtonGraphics.DrawImage(BackGroundImage, Me.DisplayRectangle)

        If ClickedOn Then
            ' A half-transparent green outline, 5 pixels wide, on the rounded contour marks the
            ' selected button.
            Using MyPen As New Pen(Color.FromArgb(128, 0, 128, 0), 5)
                ButtonGraphics.DrawPath(MyPen, ButtonContourPath)
            End Using
        End If

        If MouseOver Then
            Using SolidBrush As New SolidBrush(Color.FromArgb(50, 0, 0, 0))
                Dim MouseOverArea As New RectangleF
                ' The hover overlay fills the region bounds inset by one pixel on each side,
                ' darkening the image with black at alpha 50.
                MouseOverArea = Region.GetBounds(ButtonGraphics)
                MouseOverArea.X = MouseOverArea.X + 1
                MouseOverArea.Y = MouseOverArea.Y + 1
                MouseOverArea.Width = MouseOverArea.Width - 2
                MouseOverArea.Height = MouseOverArea.Height - 2

                ButtonGraphics.FillRectangle(SolidBrush, MouseOverArea)
            End Using
        End If
    End Sub


    Private Sub SelectionButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Selection happens on mouse down rather than on click, so the group updates as soon as a
        ' button is pressed.
        ClickedOn = True
        Me.Invalidate()
    End Sub

    Private Sub SelectionButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        MouseOver = True
        Me.Invalidate()
    End Sub

    Private Sub SelectionButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        MouseOver = False
        Me.Invalidate()
    End Sub

    Private Sub SelectionButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        DrawButton(e.Graphics)
    End Sub


End Class
