' Grid column that holds the terminal bridge lines. It orders its cells by row position, feeds
' them in that order through its own lane indexer to build lines, and draws them. Its width grows
' to fit the lanes the indexer opened, and its header has no sort icon.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class VeltaNoTerminalBridgeColumn
  Inherits VeltaNoGridColumn

  Public Sub New(ByVal ParentQuery As VeltaNoGridRowExecutedQuery, ByVal Name As String, ByVal ColumnIndex As Integer, Optional ByVal HeaderText As String = "")
    MyBase.New(ParentQuery, Name, ColumnIndex, HeaderText)
  End Sub

  Private _MinimumWidthCalculated As Boolean = False
  Private _MinimumWidth As Integer

  Public Overrides ReadOnly Property MinimumColumnWidth() As Integer
    Get
      If Not _MinimumWidthCalculated Then
        ' Measured once from the header text and cached; later header changes do not update it.
        _MinimumWidth = TextRenderer.MeasureText(Me.HeaderText, Me.HeaderFont).Width
        _MinimumWidthCalculated = True
      End If
      Return _MinimumWidth
    End Get
  End Property
  Public Overrides Property Width() As Integer
    Get
      ' Only grows the stored width, never shrinks it; e.g. with four lanes a 50 px width becomes
      ' 4*15+20 = 80.
      If Me.BridgeIndexer IsNot Nothing AndAlso _Width < Me.BridgeIndexer.RequiredCellWidth Then _Width = Me.BridgeIndexer.RequiredCellWidth
      Return MyBase.Width
    End Get
    Set(ByVal value As Integer)
      MyBase.Width = value
    End Set
  End Property

  ''' <summary>
  ''' Horizontal spacing in pixels between lanes; lane positions within a cell are multiples of it.
  ''' </summary>
  Public ReadOnly Property BridgeLineOffSet() As Integer
    Get
      Return 15
    End Get
  End Property

  ''' <summary>
  ''' Field initializers run after the base constructor returns, so during base construction this is
  ''' still Nothing. The Nothing checks in Width and SetBridgeLinesForCells cover that case.
  ''' </summary>
  Private _BridgeIndexer As New VeltaNoBridgeLineIndexer(Me)
  Private ReadOnly Property BridgeIndexer() As VeltaNoBridgeLineIndexer
    Get
      Return _BridgeIndexer
    End Get
  End Property

  Protected Overrides ReadOnly Property SortIconArea() As System.Drawing.Rectangle
    Get
      ' For the Rectangle structure, Nothing is the empty rectangle, so there is no sort icon
      ' area.
      Return Nothing
    End Get
  End Property
  Public Overrides ReadOnly Property Cells() As System.Collections.Generic.List(Of VeltaNoGridCell)
    Get
      ' Rebuilt only when the cell count changes; a reordered set of rows with the same count
      ' keeps the old order.
      If Me._OrderedCells Is Nothing OrElse Not Me._Cells.Count = Me._OrderedCells.Count Then
        Me._OrderedCells = New List(Of VeltaNoGridCell)
        Dim OrderCells As New SortedList(Of Integer, VeltaNoGridCell)
        For Each Cell As VeltaNoGridCell In Me._Cells
          ' Sorted by row Top so that lanes build families from top to bottom. Ties get the next
          ' free key, e.g. two cells at Top 40 get keys 40 and 41. Cells without a row sort first.
          Dim Index As Integer = If(Cell.ParentRow Is Nothing, Integer.MinValue, Cell.ParentRow.Top)
          While OrderCells.ContainsKey(Index)
            Index += 1
          End While
          OrderCells.Add(Index, Cell)
        Next
        For Each Node As KeyValuePair(Of Integer, VeltaNoGridCell) In OrderCells
          Me._OrderedCells.Add(Node.Value)
        Next
      End If
      Return Me._OrderedCells
    End Get
  End Property
  Public Sub DefineBridgeLines(ByVal TerminalLevelGridCell As VeltaNoGridCell, ByVal ThroughRefresh As Boolean)
    Me.BridgeIndexer.SetBridgeLinesForCell(TerminalLevelGridCell, ThroughRefresh)
  End Sub
  Public Sub SetBridgeLinesForCells()
    ' A full rebuild: the lanes and every cell's lines are discarded, then each cell with a row is
    ' passed through with ThroughRefresh False.
    If Me.BridgeIndexer IsNot Nothing Then BridgeIndexer.Clear()
    For Each GridCell As VeltaNoGridCell In Me.Cells
      If GridCell.ParentRow Is Nothing Then Continue For
      GridCell.BridgeLines.Clear()
      Me.DefineBridgeLines(GridCell, False)
    Next
  End Sub
  Public Sub DrawBridgeLinesForCells(ByVal GridGraphics As System.Drawing.Graphics)
    For Each GridCell As VeltaNoGridCell In Me.Cells
      ' Each cell draws its own lines, in row order.
      GridCell.DrawBridgeLines(GridGraphics, True)
    Next
  End Sub
  Protected Overrides Sub DrawSortIcon(ByVal GridGraphics As System.Drawing.Graphics, Optional ByVal MouseOver As Boolean = False)
    'No sort icon required
  End Sub
End Class
