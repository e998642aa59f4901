' A picture-box based check box that paints its own icon and bold prompt text, and toggles between
' two states on mouse clicks. The constructor fixes the control size once, from the icon and the
' measured prompt. The Paint handler redraws from Value and MouseOver, and both setters call
' Invalidate only when the value actually changes. Mouse enter and leave keep MouseOver current,
' and MouseDown flips Value only while the pointer is over the control.
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports ElviNo.VeltaNoCommonControlTools

Public Class VeltaNoCheckBoxControl
    Inherits PictureBox
    Dim _Prompt As String = "" 'Text to be displayed
    Dim _Value As Values = Values.Unchecked

    Public Enum Values
        Checked
        Unchecked
    End Enum

    Sub New(ByVal Prompt As String)
        Me.Prompt = Prompt
        Me.Height = Icon.Height + 5 'Size is set at creation...
        'Calculates the correct text width...
        Font = New Font("Calibri", GetRescaledFontSize(12), FontStyle.Bold)
        ' Value starts Unchecked, so Icon resolves to the unchecked image here and the size
        ' follows that image. The width is the icon width, a 5 pixel gap and the prompt width
        ' measured in the rescaled bold font, which must be assigned before measuring.
        Dim Textwidth As Integer = TextRenderer.MeasureText(Prompt, Font).Width
        Me.Width = Icon.Width + 5 + Textwidth
    End Sub

    Private Property Prompt As String
        Get
            Return _Prompt
        End Get
        Set(ByVal value As String)
            _Prompt = value
        End Set
    End Property

    Property Value As Values
        Get
            Return _Value
        End Get
        Set(ByVal value As Values)
            If value = Me.Value Then Exit Property
            _Value = value 'change the value
            Invalidate()
        End Set
    End Property

    Private _CheckedIcon As Image = My.Resources.Checked
    Private _UncheckedIcon As Image = My.Resources.CheckBox

    Private ReadOnly Property CheckedIcon As Image
        Get
            Return _CheckedIcon
        End Get
    End Property

    Private ReadOnly Property UncheckedIcon As Image
        Get
            Return _UncheckedIcon
        End Get
    End Property

    Private ReadOnly Property Icon As Image
        Get
            Select Case Me.Value
                Case Values.Checked
                    Return CheckedIcon
                Case Else
                    Return UncheckedIcon
            End Select
        End Get
    End Property

    Overrides Property Font As Font
        Get
            Return MyBase.Font
        End Get
        Set(value As Font)
            MyBase.Font = value
        End Set
    End Property

    Dim _MouseOver As Boolean = False

    Private Property MouseOver As Boolean
        Get
            Return _MouseOver
        End Get
        Set(ByVal value As Boolean)
            If value = Me.MouseOver Then Exit Property
            _MouseOver = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' A press toggles between the two states. MouseOver is set only by MouseEnter, so a press that
    ''' arrives without a preceding enter does nothing.
    ''' </summary>
    Private Sub VeltaNoCheckBoxControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If MouseOver Then
            Select Case Value
                Case Values.Checked
                    Value = Values.Unchecked
                Case Else
                    Value = Values.Checked
            End Select
        End If
    End Sub

    Private Sub VeltaNoCheckBoxControl_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        MouseOver = True
    End Sub

    Private Sub VeltaNoCheckBoxControl_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        MouseOver = False
    End Sub

    Private Sub VeltaNoCheckBoxControl_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        'Draw icon..
        Dim Location As Rectangle = New Rectangle
        ' The icon is scaled into a square as tall as the control, anchored at the top-left
        ' corner.
        Location.Size = New Size(Me.Height, Me.Height)
        e.Graphics.DrawImage(Icon, Location)
        Using txtBrush As SolidBrush = New SolidBrush(Color.FromArgb(255, 78, 78, 78))
            e.Graphics.TextRenderingHint = TextRenderingHint.AntiAlias
            ' The text starts one icon width plus 5 pixels to the right, matching the width
            ' computed in the constructor, and the -2 raises it slightly.
            e.Graphics.DrawString(Prompt, Font, txtBrush, New Point(Icon.Width + 5, -2))
        End Using
        If MouseOver Then
            Using MouseOverBrush As SolidBrush = New SolidBrush(Color.FromArgb(128, 78, 78, 78))
                ' Hover feedback is a half-transparent grey rectangle laid over the icon area
                ' only, leaving the text uncovered.
                e.Graphics.FillRectangle(MouseOverBrush, 0, 0, Icon.Width - 1, Icon.Height)
            End Using
        End If
    End Sub
End Class
