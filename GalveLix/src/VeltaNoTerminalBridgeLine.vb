' Describes one vertical bridge segment inside a grid cell, optionally with a round dot at the
' row's middle. Its horizontal place is the lane number times the column's BridgeLineOffSet, and
' its vertical extent depends on Style. Draw shifts both shapes by the tree view's scroll offset
' before filling them.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class VeltaNoTerminalBridgeLine

#Region "Constructor"
  Public Sub New(ByVal ParentCell As VeltaNoGridCell, ByVal Index As Integer)
    MyBase.New()
    _ParentCell = ParentCell
    ' The line registers itself with its cell on creation, which is how the cell finds it for
    ' drawing.
    Me.ParentCell.BridgeLines.Add(Me)
    _Index = Index
  End Sub
#End Region

#Region "Variables"
  Private _ParentCell As VeltaNoGridCell
  Private _Index As Integer
  Private _ShowDot As Boolean
  Private _Style As Styles = Styles.Full
  Private _LineDisplayedArea As Rectangle
  Private _DotDisplayedArea As Rectangle
#End Region

#Region "Enumerations"
  Public Enum Styles
    Full
    MidHigh
    MidLow
  End Enum
#End Region

#Region "Properties"
  Public ReadOnly Property ParentCell() As VeltaNoGridCell
    Get
      Return _ParentCell
    End Get
  End Property
  Public ReadOnly Property Index() As Integer
    Get
      Return _Index
    End Get
  End Property
  Public Property ShowDot() As Boolean
    Get
      Return _ShowDot
    End Get
    Set(ByVal value As Boolean)
      _ShowDot = value
    End Set
  End Property
  Public Property Style() As Styles
    Get
      Return _Style
    End Get
    Set(ByVal value As Styles)
      _Style = value
    End Set
  End Property
  Private ReadOnly Property LineDisplayedArea() As Rectangle
    Get
      Me._LineDisplayedArea = New Rectangle
      ' Lane 1 with the column's 15 px offset starts 15 px right of the cell's left edge; the bar
      ' is 4 px wide.
      Me._LineDisplayedArea.X = Me.ParentCell.Left + Me.Index * ParentCell.TerminalBridgeColumn.BridgeLineOffSet
      Me._LineDisplayedArea.Width = 4
      Select Case Me.Style
        Case Styles.Full
          ' Full runs from 10 px above the previous cell's bottom to the next cell's top, joining
          ' neighbouring rows.
          Me._LineDisplayedArea.Y = Me.ParentCell.GetPreviousCellBottom - 10
          Me._LineDisplayedArea.Height = Me.ParentCell.GetNextCellTop - Me._LineDisplayedArea.Y
        Case Styles.MidHigh
          ' MidHigh runs from the previous cell's bottom down to the middle of this row.
          Me._LineDisplayedArea.Y = Me.ParentCell.GetPreviousCellBottom
          Me._LineDisplayedArea.Height = Me.ParentCell.Top + CInt(Me.ParentCell.ParentRow.Height / 2) - Me._LineDisplayedArea.Y
        Case Styles.MidLow
          ' MidLow runs from the row's middle down half a row plus 10 px; e.g. Top 100 and Height
          ' 20 give Y 110 and height 20, reaching 130.
          Me._LineDisplayedArea.Height = CInt(Me.ParentCell.ParentRow.Height / 2) + 10
          Me._LineDisplayedArea.Y = Me.ParentCell.ParentRow.Top + CInt(Me.ParentCell.ParentRow.Height / 2)
      End Select
      Return Me._LineDisplayedArea
    End Get
  End Property
  Private ReadOnly Property DotDisplayedArea() As Rectangle
    Get
      Me._DotDisplayedArea = New Rectangle
      ' An 11 px square starting 4 px left of the bar, so the dot sits roughly centred on the 4 px
      ' bar and on the cell's middle.
      Me._DotDisplayedArea.X = Me.ParentCell.Left + Me.Index * ParentCell.TerminalBridgeColumn.BridgeLineOffSet - 4
      Me._DotDisplayedArea.Y = Me.ParentCell.Top + CInt(Me.ParentCell.Height / 2) - 5
      Me._DotDisplayedArea.Width = 11
      Me._DotDisplayedArea.Height = 11
      Return Me._DotDisplayedArea
    End Get
  End Property
#End Region

#Region "Methods"
  Public Sub Draw(ByVal GridGraphics As System.Drawing.Graphics, Optional ByVal NoDots As Boolean = False)
    Dim XIndex As Integer = Me.Index * ParentCell.TerminalBridgeColumn.BridgeLineOffSet
    GridGraphics.SmoothingMode = SmoothingMode.Default
    Dim BridgeColor As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
    Dim Rect As Rectangle = Nothing
    ' Rectangle is a structure, so this is a copy, and the scroll adjustment does not change the
    ' stored area.
    Rect = Me.LineDisplayedArea
    Rect.Y -= ParentCell.ParentTreeView.VerticalOffSet
    GridGraphics.FillRectangle(BridgeColor, Rect)
    ' Anti-aliasing is switched on for the round dot only; the bar is filled without it.
    GridGraphics.SmoothingMode = SmoothingMode.AntiAlias
    ' NoDots suppresses the dot even when ShowDot is set.
    If Me.ShowDot And Not NoDots Then
      Dim DotRect As Rectangle = Nothing
      DotRect = Me.DotDisplayedArea
      DotRect.Y -= ParentCell.ParentTreeView.VerticalOffSet
      GridGraphics.FillEllipse(BridgeColor, DotRect)
    End If
    BridgeColor.Dispose()
  End Sub
#End Region

End Class
