' Draws a progress indicator as a row of filled dots on a transparent picture box. Dot size and
' spacing come from the control's height, and the number of dots from its width. Draw runs on
' every Paint, filling whole dots for the completed part and a partly grown dot for the fraction
' in progress. Setting Value repaints at once.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class VeltaNoProgressBar
  Inherits PictureBox

  Public Sub New()
    MyBase.New()
    Me.BackColor = Color.Transparent
  End Sub

#Region "Drawing environment"
  Private ReadOnly Property DisplayedWidth() As Integer
    Get
      Return Me.Width - 1
    End Get
  End Property
  Private ReadOnly Property DisplayedHeight() As Integer
    Get
      Return Me.Height - 1
    End Get
  End Property
  Private ReadOnly Property MaxDotRay() As Integer
    Get
      ' The dot radius is half the drawable height, truncated; a 10-pixel drawable height gives
      ' radius 5.
      Return CInt(Math.Truncate(CDec(DisplayedHeight / 2)))
    End Get
  End Property
  Private ReadOnly Property FirstDotPosition() As Point
    Get
      Return New Point(Me.MaxDotRay, Me.MaxDotRay)
    End Get
  End Property
  Private _DotPositions As New List(Of Point)
  Private ReadOnly Property DotPositions() As List(Of Point)
    Get
      Return _DotPositions
    End Get
  End Property
  Private ReadOnly Property DistanceBetweenExtremityDots() As Integer
    Get
      Return DisplayedWidth - (2 * MaxDotRay)
    End Get
  End Property
  Private ReadOnly Property DistanceBetweenDots() As Double
    Get
      ' Dot centres are three drawable heights apart, e.g. 30 px for a control 11 px high.
      Return 3 * DisplayedHeight
    End Get
  End Property
  Private ReadOnly Property MaxNumberOfDots() As Integer
    Get
      ' Counts the slots after the first dot: width minus one dot diameter, divided by the
      ' spacing. For a 101 x 11 control that is (100 - 10) / 30 = 3, so four dot positions in all.
      Return WholePart((DisplayedWidth - DisplayedHeight) / DistanceBetweenDots)
    End Get
  End Property
#End Region

#Region "Public properties"
  Private _Max As Integer = 200
  Public Property Max() As Integer
    Get
      Return _Max
    End Get
    Set(ByVal value As Integer)
      _Max = value
    End Set
  End Property
  Private _Value As Integer
  Public Property Value() As Integer
    Get
      Return _Value
    End Get
    Set(ByVal NewValue As Integer)
      ' Value only moves forward and stays strictly below Max; lower, equal or too-large values
      ' are ignored without repainting.
      If NewValue > _Value And NewValue < Max Then
        _Value = NewValue
        Me.Refresh()
      End If
    End Set
  End Property
  Private _DotColor As Color = Color.FromArgb(255, 205, 5, 0)
  Public Property DotColor() As Color
    Get
      Return _DotColor
    End Get
    Set(ByVal value As Color)
      _DotColor = value
    End Set
  End Property
#End Region

#Region "Methods"
  Public Sub Draw(ByVal ProgressBarGraphcics As Graphics)
    ' Both operands are Integer, but / yields Double in Visual Basic, so the fraction is not
    ' truncated.
    Dim ValuePercentage As Double = Value / Max
    ' Example for the 101 x 11 control with Max 200 and Value 70: 70/200 * 4 = 1.4, so the loop
    ' runs for positions 0 and 1.
    Dim MaxDotExpandVariable As Double = ValuePercentage * (MaxNumberOfDots + 1)
    Dim ExpandPath As GraphicsPath = New GraphicsPath
    Dim ExpandBrush As SolidBrush = New SolidBrush(DotColor)

    ProgressBarGraphcics.SmoothingMode = SmoothingMode.AntiAlias
    Dim IndexDotExpandVariable As Double
    For IndexDotExpandVariable = 0 To MaxDotExpandVariable
      Dim DotPosition As Point
      DotPosition.Y = MaxDotRay
      DotPosition.X = MaxDotRay + CInt(IndexDotExpandVariable * DistanceBetweenDots)
      Dim DotRay As Integer
      ' Positions below the whole part are full dots, and so is the last slot. In the example,
      ' position 0 is full and position 1 grows.
      If WholePart(MaxDotExpandVariable) > IndexDotExpandVariable Or IndexDotExpandVariable = MaxNumberOfDots Then
        'DrawDotFull   
        DotRay = MaxDotRay
      Else
        'DrawDotExpand
        If MaxDotExpandVariable >= 1 Then
          ' The fractional part is scaled to the radius: 1.4 Mod 1 = 0.4, and 0.4 times 5 gives a
          ' radius of 2.
          DotRay = CInt((MaxDotExpandVariable Mod WholePart(MaxDotExpandVariable)) * MaxDotRay)
        Else
          DotRay = CInt(MaxDotExpandVariable * MaxDotRay)
        End If
      End If
      ' A zero radius adds nothing, e.g. when the progress value is exactly whole.
      If DotRay > 0 Then
        Dim ExpandRectangle As Rectangle
        ExpandRectangle.X = DotPosition.X - DotRay
        ExpandRectangle.Y = DotPosition.Y - DotRay
        ExpandRectangle.Width = DotRay * 2
        ExpandRectangle.Height = DotRay * 2
        ExpandPath.AddEllipse(ExpandRectangle)
      End If
    Next
    ' All dots are collected in one path and filled in a single call, then the brush and path are
    ' released.
    ProgressBarGraphcics.FillPath(ExpandBrush, ExpandPath)
    ExpandBrush.Dispose()
    ExpandPath.Dispose()
  End Sub
#End Region

#Region "Private tools"
  Private Function WholePart(ByVal value As Double) As Integer
    ' Truncates toward zero through Decimal and returns an Integer.
    Return CInt(Math.Truncate(CDec(value)))
  End Function
#End Region

#Region "Drawings"
  Private Sub VeltaNoProgressBar_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint
    ' Runs on each Paint event with the control's graphics.
    Draw(e.Graphics)
  End Sub
#End Region

End Class
