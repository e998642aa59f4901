' A PictureBox-based navigation button that draws an outline, a chevron pointing left or right,
' and a caption, and places itself at the left or right near the bottom of its parent. The
' constructor stores the type, adds the button to the parent, and then calls InitialiseButton,
' which reads both. Paint calls DrawButton. DrawButton picks its colors and pens through
' FinalState, and adds a translucent highlight while MouseOver is set. The mouse enter and leave
' handlers toggle MouseOver and force a repaint.
Imports GalveLix.VeltaNoControlDisplayTools
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class VeltaNoQuickSetupProgressButton
    Inherits PictureBox

#Region " Constructors "

    Sub New(ByVal Caption As String, ByVal ButtonType As ButtonTypes, ByVal Parent As Control)

        ' This is set before InitialiseButton because the horizontal placement depends on
        ' ButtonType.
        Me._ButtonType = ButtonType

        Me.Text = Caption

        ' The button must be added before InitialiseButton, which reads Me.Parent for its size.
        Parent.Controls.Add(Me)

        Me.InitialiseButton()

        Me.Invalidate()

        Me.Text = Caption

    End Sub

    Private Sub InitialiseButton()
        Me.BackColor = Color.Transparent
        Me.Height = 50
        ' The 50-pixel-tall button leaves a 25-pixel gap above the parent's bottom edge.
        Me.Top = Me.Parent.Height - 75

        Me.Font = New Font("Tahoma", 16)

        Me.ForeColor = Color.FromArgb(255, 78, 78, 78)

        Me.Width = 175
        Select Case Me.ButtonType
            Case ButtonTypes.Left
                Me.Left = 50

            Case ButtonTypes.Right
                ' The 50-pixel margin mirrors the left button. For example, a parent 800 wide
                ' gives Left = 800 - 175 - 50 = 575.
                Me.Left = Me.Parent.Width - Me.Width - 50

        End Select

        ' Painting is clipped to this region, so anything drawn outside the outline shape is not
        ' shown.
        Me.Region = New Region(GetRoundedRectangleGraphicsPath(Me.DisplayRectangle, 7))

    End Sub

#End Region

#Region " DrawButton Routine "

    Private _Text As String

    Property Text() As String

        Get
            Return Me._Text
        End Get

        Set(ByVal value As String)
            ' The button repaints only when the caption actually changes.
            If value <> Me._Text Then
                Me._Text = value
                Invalidate()
            End If
        End Set
    End Property

    Private _ButtonType As ButtonTypes
    Private ReadOnly Property ButtonType() As ButtonTypes
        Get
            Return Me._ButtonType
        End Get
    End Property

    Private _ButtonContourPath As GraphicsPath

    Private ReadOnly Property ButtonContourPath() As GraphicsPath

        Get
            ' The path is built on first access and cached, so it follows the size the control has
            ' at that moment.
            If Me._ButtonContourPath Is Nothing Then
                Dim ButtonRectangle As Rectangle
                ButtonRectangle = New Rectangle
                With ButtonRectangle
                    .X = 0
                    .Y = 0
                    ' One pixel is taken off each dimension so the right and bottom strokes fall
                    ' inside the control.
                    .Width = Me.DisplayRectangle.Width - 1
                    .Height = Me.DisplayRectangle.Height - 1
                End With

                Me._ButtonContourPath = GetRoundedRectangleGraphicsPath(ButtonRectangle, 6)
            End If

            Return Me._ButtonContourPath

        End Get

    End Property


    Private _MouseOver As Boolean
    Private Property MouseOver() As Boolean

        Get
            Return Me._MouseOver
        End Get

        Set(ByVal value As Boolean)
            Me._MouseOver = value
        End Set
    End Property


    Private _FinalState As Boolean = False
    Property FinalState() As Boolean

        Get
            Return Me._FinalState
        End Get

        Set(ByVal value As Boolean)
            Me._FinalState = value
            ' BackColor is updated immediately: transparent in the standard state, green in the
            ' final state.
            Me.BackColor = Me.CurrentBackColor
        End Set
    End Property

    Private _StandardBackColor As Color = Color.Transparent
    Private _FinalStateBackColor As Color = Color.Green
    Private ReadOnly Property CurrentBackColor() As Color
        Get
            Select Case Me.FinalState
                Case True
                    Return Me._FinalStateBackColor
                Case Else
                    Return Me._StandardBackColor
            End Select
        End Get
    End Property

    Private _StandardForeColor As Color = Color.FromArgb(&HFF, 78, 78, 78)
    Private _FinalStateForeColor As Color = Color.White
    Private ReadOnly Property CurrentForeColor() As Color
        Get
            Select Case Me.FinalState
                Case True
                    Return Me._FinalStateForeColor
                Case Else
                    Return Me._StandardForeColor
            End Select
        End Get
    End Property

    Private _StandardHighlightColor As Color = Color.FromArgb(50, 0, 0, 0)
    Private _FinalStateHighlightColor As Color = Color.FromArgb(50, 255, 255, 255)
    Private ReadOnly Property CurrentHighlightColor() As Color
        Get
            Select Case Me.FinalState
                Case True
                    Return Me._FinalStateHighlightColor
                Case Else
                    Return Me._StandardHighlightColor
            End Select
        End Get
    End Property

    Private _StandardContourPen As Pen
    Private _FinalStateContourPen As Pen
    Private ReadOnly Property CurrentContourPen() As Pen

        Get

            Select Case Me.FinalState
                Case True
                    If _FinalStateContourPen Is Nothing Then
                        ' The pen takes the parent's BackColor at the first final-state paint and
                        ' is then reused as is.
                        _FinalStateContourPen = New Pen(Me.Parent.BackColor, 2)
                    End If

                    Return Me._FinalStateContourPen

                Case Else
                    If _StandardContourPen Is Nothing Then
                        _StandardContourPen = New Pen(Me._StandardForeColor, 3)
                    End If

                    Return Me._StandardContourPen

            End Select


        End Get

    End Property

    Private Sub DrawButton(ByVal ButtonGraphics As Graphics)

        ButtonGraphics.DrawPath(Me.CurrentContourPen, Me.ButtonContourPath)

        ' The / operator yields a Double that is rounded into the Integer. A height of 50 gives
        ' CenterY 25, with chevron ends at 10 and 40.
        Dim CenterY As Integer = Me.Height / 2
        Dim UpperY As Integer = CenterY - 15
        Dim LowerY As Integer = CenterY + 15
        Dim ExternalX, InternalX As Integer
        Select Case Me.ButtonType
            Case ButtonTypes.Left
                ' The tip sits nearer the edge than the ends, so Left points left. For Right with
                ' width 175, the ends are at 155 and the tip at 165, pointing right.
                ExternalX = 20
                InternalX = 10
            Case ButtonTypes.Right
                ExternalX = Me.Width - 20
                InternalX = Me.Width - 10
        End Select

        Dim Upper, Center, Lower As Point
        Upper = New Point(ExternalX, UpperY)
        Center = New Point(InternalX, CenterY)
        Lower = New Point(ExternalX, LowerY)

        Using LinePen As New Pen(Me.CurrentForeColor, 3)
            LinePen.StartCap = LineCap.Round
            LinePen.EndCap = LinePen.StartCap

            ButtonGraphics.DrawLine(LinePen, Upper, Center)
            ButtonGraphics.DrawLine(LinePen, Center, Lower)

        End Using

        If Me.MouseOver Then
            Using HighlightBrush As New SolidBrush(Me.CurrentHighlightColor)
                Dim HighlightArea As RectangleF
                HighlightArea = New RectangleF
                ' The highlight covers the region's bounds inset by one pixel, and the region
                ' clips it to the button's shape.
                HighlightArea = Me.Region.GetBounds(ButtonGraphics)
                With HighlightArea
                    .X = .X + 1
                    .Y = .Y + 1
                    .Width = .Width - 2
                    .Height = .Height - 2
                End With

                ButtonGraphics.FillRectangle(HighlightBrush, HighlightArea)

            End Using
        End If

        Using TextBrush As New SolidBrush(Me.CurrentForeColor)

            Dim TextSize As SizeF = ButtonGraphics.MeasureString(Me.Text, Me.Font)

            Dim TextArea As New RectangleF
            TextArea = New RectangleF
            With TextArea
                ' Text is centered in the width minus 20 pixels reserved for the chevron, then
                ' shifted 20 for a Left button. With width 175 and text width 95, X = (175 - 20 -
                ' 95) / 2 = 30, or 50 for Left. The extra 1 nudges the text down one pixel.
                .Y = (Me.Height - TextSize.Height) / 2 + 1
                .X = (Me.Width - 20 - TextSize.Width) / 2
                If Me.ButtonType = ButtonTypes.Left Then
                    .X += 20
                End If
                .Size = TextSize
            End With

            ButtonGraphics.TextRenderingHint = TextRenderingHint.AntiAlias
            ButtonGraphics.DrawString(Me.Text, Me.Font, TextBrush, TextArea)

        End Using

    End Sub


    ''' <summary>
    ''' MouseOver alone does not repaint, so Invalidate is needed for the highlight to appear.
    ''' </summary>
    Private Sub ProgressButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter
        Me.MouseOver = True
        Me.Invalidate()

    End Sub

    Private Sub ProgressButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        Me.MouseOver = False
        Me.Invalidate()

    End Sub

    Private Sub ProgressButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Me.DrawButton(e.Graphics)
    End Sub

#End Region

    Enum ButtonTypes
        Left
        Right
    End Enum

End Class
