' Clickable tile, derived from PictureBox, that paints its own icon, a bold title and a regular
' sub text, with a translucent grey overlay while the pointer is over it. The ButtonStyle given at
' construction never changes afterwards. It drives the control size, the icon rectangle, both text
' positions and both font sizes. Mouse enter and leave flip MouseOver and invalidate the control,
' so Paint redraws the highlight. Both fonts are created on first use and then cached.
Imports ElviNo
Imports System.Drawing.Drawing2D

Public Class VeltaNoWelcomeFormButton
  Inherits PictureBox

#Region " .ctor "
  ''' <summary>
  ''' Giant tiles are 760x200, Large tiles are 375x100, and every other style is 240x100. The
  ''' transparent back colour lets the parent form show through. An empty SubText makes DrawString
  ''' draw nothing for the second line.
  ''' </summary>
  Public Sub New(ButtonStyle As ButtonStyles, Icon As Image, TitleText As String, Optional SubText As String = "")
    _ButtonStyle = ButtonStyle
    BackColor = Color.Transparent
    Select Case Me.ButtonStyle
      Case ButtonStyles.Giant
        Height = 200
        Width = 760
      Case ButtonStyles.Large
        Height = 100
        Width = 375
      Case Else
        Height = 100
        Width = 240
    End Select
    _Icon = Icon
    _TitleText = TitleText
    _SubText = SubText
  End Sub

#End Region

#Region " Fields "
  Private _ButtonStyle As ButtonStyles
#End Region

#Region " Enumerations "
  Public Enum ButtonStyles
    Giant
    Large
    Small
  End Enum
#End Region

#Region " Properties "
  Public ReadOnly Property ButtonStyle As ButtonStyles
    Get
      Return _ButtonStyle
    End Get
  End Property

  Dim _Icon As Image
  Private ReadOnly Property Icon As Image
    Get
      Return _Icon
    End Get
  End Property
  ''' <summary>
  ''' The icon area is always square. For example, Large gives an 80x80 area at (10, 10), whose
  ''' Right is 90, and the text positions build on that value.
  ''' </summary>
  Private ReadOnly Property IconArea As Rectangle
    Get
      Dim R As New Rectangle
      Select Case ButtonStyle
        Case ButtonStyles.Giant
          R.Width = 150
          R.Height = R.Width
          R.X = 100
          R.Y = 30
        Case ButtonStyles.Large
          R.Width = 80
          R.Height = R.Width
          R.X = 10
          R.Y = R.X
        Case Else
          R.Width = 36
          R.Height = R.Width
          R.X = 10
          R.Y = 20
      End Select
      Return R
    End Get
  End Property

  Dim _TitleText As String = ""
  Private ReadOnly Property TitleText As String
    Get
      Return _TitleText
    End Get
  End Property
  Dim _SubText As String = ""
  Private ReadOnly Property SubText As String
    Get
      Return _SubText
    End Get
  End Property

  ''' <summary>
  ''' The title sits to the right of the icon. Large gives (90 + 10, 10 + 20) = (100, 30), and Giant
  ''' gives (250 + 30, 30 + 0) = (280, 30).
  ''' </summary>
  Private ReadOnly Property TitleTextLocation As Point
    Get
      Dim Result As Point
      Dim Yoffset As Integer
      Dim XOffset As Integer
      Select Case ButtonStyle
        Case ButtonStyles.Giant
          Yoffset = 0
          XOffset = 30
        Case ButtonStyles.Large
          Yoffset = 20
          XOffset = 10
        Case Else
          Yoffset = 0
          XOffset = 10
      End Select
      Result = New Point(IconArea.Right + XOffset, IconArea.Top + Yoffset)
      Return Result
    End Get
  End Property

  ''' <summary>
  ''' The sub text sits below the title: Large gives (102, 48), 18 px under the title, and Giant
  ''' gives (280, 70), 40 px under it.
  ''' </summary>
  Private ReadOnly Property SubTextLocation As Point
    Get
      Dim Result As Point
      Dim Yoffset As Integer
      Dim XOffset As Integer
      Select Case ButtonStyle
        Case ButtonStyles.Giant
          Yoffset = 40
          XOffset = 30
        Case ButtonStyles.Large
          Yoffset = 38
          XOffset = 12
        Case Else
          Yoffset = 22
          XOffset = 10
      End Select
      Result = New Point(IconArea.Right + XOffset, IconArea.Top + Yoffset)
      Return Result
    End Get
  End Property

  ''' <summary>
  ''' The font is built once per tile, with its size passed through GetRescaledFontSize. Because
  ''' ButtonStyle never changes after construction, the cached font stays matched to the style.
  ''' </summary>
  Dim _TitleFont As Font
  Private ReadOnly Property TitleFont As Font
    Get
      If _TitleFont Is Nothing Then
        Select Case ButtonStyle
          Case ButtonStyles.Giant
            _TitleFont = New Font("Calibri", VeltaNoCommonControlTools.GetRescaledFontSize(24), FontStyle.Bold)
          Case ButtonStyles.Large
            _TitleFont = New Font("Calibri", VeltaNoCommonControlTools.GetRescaledFontSize(18), FontStyle.Bold)
          Case Else
            _TitleFont = New Font("Calibri", VeltaNoCommonControlTools.GetRescaledFontSize(14), FontStyle.Bold)
        End Select
      End If
      Return _TitleFont
    End Get
  End Property

  Dim _SubTextFont As Font
  Private ReadOnly Property SubTextFont As Font
    Get
      If _SubTextFont Is Nothing Then
        Select Case ButtonStyle
          Case ButtonStyles.Giant
            _SubTextFont = New Font("Calibri", VeltaNoCommonControlTools.GetRescaledFontSize(16), FontStyle.Regular)
          Case ButtonStyles.Large
            _SubTextFont = New Font("Calibri", VeltaNoCommonControlTools.GetRescaledFontSize(13), FontStyle.Regular)
          Case Else
            _SubTextFont = New Font("Calibri", VeltaNoCommonControlTools.GetRescaledFontSize(12), FontStyle.Regular)
        End Select
      End If
      Return _SubTextFont
    End Get
  End Property

  Dim _MouseOver As Boolean = False
  Public ReadOnly Property MouseOver As Boolean
    Get
      Return _MouseOver
    End Get
  End Property
#End Region

#Region " Event Handlers "
  ''' <summary>
  ''' Invalidate forces a repaint so the overlay appears or disappears as soon as the pointer
  ''' crosses the edge.
  ''' </summary>
  Private Sub VeltaNoWelcomeFormButton_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
    _MouseOver = True
    Invalidate()
  End Sub

  Private Sub VeltaNoWelcomeFormButton_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
    _MouseOver = False
    Invalidate()
  End Sub

  ''' <summary>
  ''' The overlay is drawn first so the icon and text stay on top of it, and its alpha of 90 keeps
  ''' the background visible underneath.
  ''' </summary>
  Private Sub VeltaNoWelcomeFormButton_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
    With e.Graphics
      .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
      .TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
      If MouseOver Then
        Using b As New SolidBrush(Color.FromArgb(90, 140, 140, 140))
          e.Graphics.FillRectangle(b, DisplayRectangle)
        End Using
      End If

      ' The icon is scaled into IconArea whatever its own pixel size is.
      .DrawImage(Icon, IconArea)
      Using b As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
        e.Graphics.DrawString(TitleText, TitleFont, b, TitleTextLocation)
        e.Graphics.DrawString(SubText, SubTextFont, b, SubTextLocation)
      End Using
    End With

  End Sub
#End Region
End Class
