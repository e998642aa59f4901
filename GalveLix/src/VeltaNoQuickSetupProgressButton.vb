' Draws a navigation button in a bottom corner of its parent, left or right, as a rounded outline
' with a chevron arrow and a caption. Once FinalState is set, it switches to a filled colour
' scheme. The constructor attaches the control to the parent before layout, because layout reads
' the parent's size. Each Current… property picks the standard or final-state colour or pen from
' FinalState, and DrawButton uses them on every paint. The mouse enter and leave handlers toggle
' MouseOver and repaint, which lays a translucent highlight over the button.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class VeltaNoQuickSetupProgressButton
    Inherits System.Windows.Forms.PictureBox

    ''' <summary>
    ''' Left places the button at the parent's left edge with a left-pointing chevron. Any other
    ''' value, here Right, takes the right edge and a right-pointing chevron.
    ''' </summary>
    Enum ButtonTypes
        Left
        Right
    End Enum

    Private _Text As String

    Private _ButtonType As ButtonTypes

    Private _ButtonContourPath As GraphicsPath
    Private _MouseOver As Boolean

    Private _FinalState As Boolean = False

    Private _StandardBackColor As Color = Color.Transparent
    Private _FinalStateBackColor As Color = Color.Green

    Private _StandardForeColor As Color = Color.FromArgb(255, 78, 78, 78)
    Private _FinalStateForeColor As Color = Color.White

    Private _StandardHighlightColor As Color = Color.FromArgb(50, 0, 0, 0)
    Private _FinalStateHighlightColor As Color = Color.FromArgb(255, 19, 101, 0)

    ''' <summary>
    ''' Both pens are created by CurrentContourPen on first use and then reused for every paint.
    ''' </summary>
    Private _StandardContourPen As Pen
    Private _FinalStateContourPen As Pen


    Public Sub New(ByVal Caption As String, ByVal ButtonType As ButtonTypes, ByVal Parent As Control)
        _ButtonType = ButtonType
        Text = Caption

        ' Must come before InitialiseButton, which reads Me.Parent.Height and Me.Parent.Width to
        ' place the button.
        Parent.Controls.Add(Me)
        InitialiseButton()
        Me.Invalidate()
        Me.Text = Caption
    End Sub

    Private Sub InitialiseButton()
        Me.BackColor = Color.Transparent
        Me.Height = 50
        ' The button is 50 high and placed 60 above the parent's bottom, which leaves a 10 pixel
        ' gap below it.
        Me.Top = Me.Parent.Height - 60
        Me.Font = New Font("Calibri", ElviNo.VeltaNoCommonControlTools.GetRescaledFontSize(16), FontStyle.Bold)
        Me.ForeColor = Color.FromArgb(255, 78, 78, 78)
        Me.Width = 175

        Select Case ButtonType
            Case ButtonTypes.Left
                Me.Left = 10
            Case Else
                ' Mirrors the left case. A 600 wide parent gives Left = 600 - 175 - 10 = 415, so
                ' 10 pixels remain on the right.
                Me.Left = Me.Parent.Width - Me.Width - 10
        End Select

        ' Clips the control to a rounded rectangle of radius 7, so the corners outside it are
        ' neither painted nor reached by the mouse.
        Me.Region = New Region(VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(Me.DisplayRectangle, 7))
    End Sub

    Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            ' Only a changed caption triggers a repaint.
            If Not (value = _Text) Then
                _Text = value
                Me.Invalidate()
            End If
        End Set
    End Property

    Private ReadOnly Property ButtonType() As ButtonTypes
        Get
            Return _ButtonType
        End Get
    End Property

    Private ReadOnly Property ButtonContourPath() As GraphicsPath
        Get
            ' The path is built once from the size at first use and then cached, so later size
            ' changes do not rebuild it. One pixel comes off the width and height so the right and
            ' bottom edges lie on the last pixel column and row rather than just outside them.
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

    Private Property MouseOver() As Boolean
        Get
            Return _MouseOver
        End Get
        Set(ByVal value As Boolean)
            _MouseOver = value
        End Set
    End Property

    Property FinalState() As Boolean
        Get
            Return _FinalState
        End Get
        Set(ByVal value As Boolean)
            _FinalState = value
            ' Only the back colour is applied here. Fore colour, highlight and pen are read from
            ' FinalState at the next paint.
            Me.BackColor = CurrentBackColor
        End Set
    End Property

    Private ReadOnly Property CurrentBackColor() As Color
        Get
            Select Case FinalState
                Case True
                    Return _FinalStateBackColor
                Case Else
                    Return _StandardBackColor
            End Select
        End Get
    End Property

    Private ReadOnly Property CurrentForeColor() As Color
        Get
            Select Case FinalState
                Case True
                    Return _FinalStateForeColor
                Case Else
                    Return _StandardForeColor
            End Select
        End Get
    End Property

    Private ReadOnly Property CurrentHighlightColor() As Color
        Get
            Select Case FinalState
                Case True
                    Return _FinalStateHighlightColor
                Case Else
                    Return _StandardHighlightColor
            End Select
        End Get
    End Property

    Private ReadOnly Property CurrentContourPen() As Pen
        Get
            Select Case FinalState
                Case True
                    If _FinalStateContourPen Is Nothing Then
                        ' Takes the parent's back colour as it is when the pen is first needed. A
                        ' later change of that colour is not picked up, because the pen is cached.
                        _FinalStateContourPen = New Pen(Me.Parent.BackColor, 2)
                    End If
                    Return _FinalStateContourPen
                Case Else
                    If _StandardContourPen Is Nothing Then
                        _StandardContourPen = New Pen(_StandardForeColor, 3)
                    End If
                    Return _StandardContourPen
            End Select
        End Get
    End Property


    Private Sub DrawButton(ByVal ButtonGraphics As Graphics)
        ButtonGraphics.DrawPath(CurrentContourPen, ButtonContourPath)

        If Not FinalState Then
            ' For the height of 50 set at creation, these give 25, 10 and 40, so the chevron spans
            ' 30 pixels around the middle.
            Dim MiddleHeight As Integer = Me.Height / 2
            Dim QuarterHeight As Integer = MiddleHeight - 15
            Dim ThreeQuarterHeight As Integer = MiddleHeight + 15
            Dim BackX As Integer
            Dim ForeX As Integer
            ' With the 175 width, a Right button gets the points (155,10), (165,25), (155,40), a
            ' chevron pointing right. A Left button gets (20,10), (10,25), (20,40), pointing left.
            Select Case ButtonType
                Case ButtonTypes.Right
                    BackX = Me.Width - 20
                    ForeX = Me.Width - 10
                Case Else
                    BackX = 20
                    ForeX = 10
            End Select
            Dim HighPoint As Point = New Point(BackX, QuarterHeight)
            Dim MidPoint As Point = New Point(ForeX, MiddleHeight)
            Dim LowPoint As Point = New Point(BackX, ThreeQuarterHeight)
            Using ArrowPen As New Pen(CurrentForeColor, 3)
                ArrowPen.StartCap = LineCap.Round
                ArrowPen.EndCap = ArrowPen.StartCap

                ButtonGraphics.DrawLine(ArrowPen, HighPoint, MidPoint)
                ButtonGraphics.DrawLine(ArrowPen, MidPoint, LowPoint)
            End Using
        End If


        If MouseOver Then
            Using SolidBrush As New SolidBrush(CurrentHighlightColor)
                Dim MouseOverArea As New RectangleF
                ' The highlight fills the clip region's bounds inset by one pixel on each side.
                ' The rounded Region keeps it out of the corners.
                MouseOverArea = Region.GetBounds(ButtonGraphics)
                MouseOverArea.X = MouseOverArea.X + 1
                MouseOverArea.Y = MouseOverArea.Y + 1
                MouseOverArea.Width = MouseOverArea.Width - 2
                MouseOverArea.Height = MouseOverArea.Height - 2

                ButtonGraphics.FillRectangle(SolidBrush, MouseOverArea)
            End Using
        End If

        Dim TextSize As SizeF = ButtonGraphics.MeasureString(Text, Me.Font)
        Dim TextArea As New RectangleF
        ' Outside the final state, 20 pixels are reserved for the arrow before centring. With a 75
        ' wide caption, X = (155 - 75) / 2 = 40, and a Left button adds 20 to reach 60. In the
        ' final state the results are 50, and 70 for Left.
        Dim TextXShift As Integer = 0
        If Not FinalState Then
            TextXShift = 20
        End If
        TextArea.Y = (Me.Height - TextSize.Height) / 2
        TextArea.X = ((Me.Width - TextXShift) - TextSize.Width) / 2
        If Me.ButtonType = ButtonTypes.Left Then
            TextArea.X = TextArea.X + 20
        End If

        TextArea.Size = TextSize
        ' Nudges the area 1 right and 2 down for the grey shadow drawn only in the final state.
        ' The main caption below moves back, so outside the final state the offsets cancel out.
        TextArea.X = TextArea.X + 1
        TextArea.Y = TextArea.Y + 2

        If FinalState Then
            Using SolidBrush As New SolidBrush(Color.FromArgb(128, 78, 78, 78))
                ButtonGraphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                ButtonGraphics.DrawString(Text, Font, SolidBrush, TextArea)
            End Using
        End If

        Using SolidBrush As New SolidBrush(CurrentForeColor)
            TextArea.X = TextArea.X - 1
            TextArea.Y = TextArea.Y - 2
            ButtonGraphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            ButtonGraphics.DrawString(Text, Font, SolidBrush, TextArea)
        End Using
    End Sub


    ''' <summary>
    ''' Enter and leave only flip the flag and request a repaint; DrawButton decides what the
    ''' highlight looks like.
    ''' </summary>
    Private Sub ProgressButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        MouseOver = True
        Me.Invalidate()
    End Sub

    Private Sub ProgressButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        MouseOver = False
        Me.Invalidate()
    End Sub

    Private Sub ProgressButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Anti-aliasing smooths the contour and chevron lines drawn by DrawButton.
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        DrawButton(e.Graphics)
    End Sub


End Class
