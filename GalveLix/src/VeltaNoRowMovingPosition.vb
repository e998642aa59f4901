' Tracks where a dragged grid row header would be dropped in a tree view and draws the insertion
' line. Reset with a cursor position probes just above and below the cursor for row headers in the
' same query as the dragged header. It keeps them as RowOver and RowUnder and invalidates the view
' when a drop spot exists. DrawPositionLine then paints from those rows, and GetPositionBefore
' turns them into the object to insert before. Reset without arguments clears that state.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports ElviNo

Public Class VeltaNoRowMovingPosition

#Region "Contructor"
  Public Sub New(ByVal ParentTreeView As VeltaNoTreeView)
    MyBase.New()
    _ParentTreeView = ParentTreeView
  End Sub
#End Region

#Region "Variables"
  ''' <summary>
  ''' Pixels the insertion line extends past each side of the row.
  ''' </summary>
  Private Const cstPositionLineOffSet As Integer = 4
  Private _RowOver As VeltaNoGridRowHeader
  Private _RowUnder As VeltaNoGridRowHeader
  Private _ParentTreeView As VeltaNoTreeView
  Private _PositionLine As List(Of Point)
#End Region

#Region "Properties"
  Public ReadOnly Property RowOver() As VeltaNoGridRowHeader
    Get
      Return _RowOver
    End Get
  End Property
  Public ReadOnly Property RowUnder() As VeltaNoGridRowHeader
    Get
      Return _RowUnder
    End Get
  End Property
  Public ReadOnly Property ParentTreeView() As VeltaNoTreeView
    Get
      Return _ParentTreeView
    End Get
  End Property
  ''' <summary>
  ''' Rebuilt on every read. The line lies along the top of RowUnder, or, when there is none, one
  ''' pixel below RowOver. Subtracting VerticalOffSet moves row coordinates into scrolled view
  ''' coordinates.
  ''' </summary>
  Public ReadOnly Property PositionLine() As List(Of Point)
    Get
      Select Case True
        Case RowUnder IsNot Nothing
          _PositionLine = New List(Of Point)
          _PositionLine.Add(New Point(RowUnder.Left - cstPositionLineOffSet, RowUnder.Top - ParentTreeView.VerticalOffSet))
          _PositionLine.Add(New Point(RowUnder.Right + cstPositionLineOffSet, RowUnder.Top - ParentTreeView.VerticalOffSet))
        Case RowUnder Is Nothing And RowOver IsNot Nothing
          _PositionLine = New List(Of Point)
          _PositionLine.Add(New Point(RowOver.Left - cstPositionLineOffSet, RowOver.Bottom + 1 - ParentTreeView.VerticalOffSet))
          _PositionLine.Add(New Point(RowOver.Right + cstPositionLineOffSet, RowOver.Bottom + 1 - ParentTreeView.VerticalOffSet))
        Case Else
          _PositionLine = Nothing
      End Select
      Return _PositionLine
    End Get
  End Property
#End Region

#Region "Methods"
  ''' <summary>
  ''' Returns True only when a drop spot exists; every False result leaves both rows Nothing.
  ''' </summary>
  Public Function Reset(ByVal CursorPosition As Point) As Boolean
    Dim DraggedHeader As VeltaNoGridRowHeader = TryCast(VeltaNoGlobalStuff.Session.DraggedGridItem, VeltaNoGridRowHeader)
    If DraggedHeader Is Nothing Then
      Me._RowOver = Nothing
      Me._RowUnder = Nothing
      Return False
    End If
    ' Queries without a source query, or whose RowMovingFunction is the literal "MoveDisallowed",
    ' never accept a drop.
    If DraggedHeader.ParentRow.ParentQuery.SourceQuery Is Nothing OrElse DraggedHeader.ParentRow.ParentQuery.SourceQuery.RowMovingFunction = "MoveDisallowed" Then
      Me._RowOver = Nothing
      Me._RowUnder = Nothing
      Return False
    End If
    ' Probing 5 px above and below finds the rows on either side of a boundary. Rows without a
    ' source object, or from another query, are dropped.
    Dim OverPosition As New Point(CursorPosition.X, CursorPosition.Y - 5)
    Me._RowOver = TryCast(Me.ParentTreeView.HitTest(OverPosition), VeltaNoGridRowHeader)
    If Me.RowOver IsNot Nothing AndAlso Me.RowOver.SourceVeltaNoObject Is Nothing Then Me._RowOver = Nothing
    Dim UnderPosition As New Point(CursorPosition.X, CursorPosition.Y + 5)
    Me._RowUnder = TryCast(Me.ParentTreeView.HitTest(UnderPosition), VeltaNoGridRowHeader)
    If Me.RowUnder IsNot Nothing AndAlso Me.RowUnder.SourceVeltaNoObject Is Nothing Then Me._RowUnder = Nothing
    If Me.RowOver IsNot Nothing Then
      If Not DraggedHeader.ParentRow.ParentQuery Is Me.RowOver.ParentRow.ParentQuery Then Me._RowOver = Nothing
    End If
    If Me.RowUnder IsNot Nothing Then
      If Not DraggedHeader.ParentRow.ParentQuery Is Me.RowUnder.ParentRow.ParentQuery Then Me._RowUnder = Nothing
    End If
    ' Equal rows mean the cursor is inside one row, or neither probe found a usable row; either
    ' way there is no insertion point.
    If Me.RowOver Is Me.RowUnder Then
      Me._RowOver = Nothing
      Me._RowUnder = Nothing
      Return False
    End If
    ' The query is checked through RowOver when present, else RowUnder. A query without a result
    ' refuses the drop, and so does one with no RowMovingFunction whose result objects are not all
    ' siblings.
    Dim LastHitItem As VeltaNoGridRowHeader = Nothing
    Select Case Me.RowOver IsNot Nothing
      Case True
        LastHitItem = Me.RowOver
      Case Else
        If Me.RowUnder IsNot Nothing Then LastHitItem = Me.RowUnder
    End Select
    If LastHitItem IsNot Nothing Then
      Select Case True
        Case LastHitItem.ParentRow.ParentQuery.QueryResult Is Nothing
          Me._RowOver = Nothing
          Me._RowUnder = Nothing
          Return False
        Case LastHitItem.ParentRow.ParentQuery.SourceQuery.RowMovingFunction Is Nothing
          If LastHitItem.ParentRow.ParentQuery.QueryResult.AreAllObjectsSibblings Then
          Else
            Me._RowOver = Nothing
            Me._RowUnder = Nothing
            Return False
          End If
      End Select
    End If
    If Me.RowOver IsNot Nothing Or Me.RowUnder IsNot Nothing Then
      ' Clearing DraggedOverGridItem lets DrawPositionLine draw, since it stops whenever that item
      ' is set.
      Me.ParentTreeView.DraggedOverGridItem = Nothing
      Me.ParentTreeView.Invalidate()
      Return True
    Else
      Return False
    End If
  End Function
  Public Function Reset() As Boolean
    Me._RowUnder = Nothing
    Me._RowOver = Nothing
    Me._PositionLine = Nothing
    Return True
  End Function
  Public Sub DrawPositionLine(ByVal TreeViewGraphics As Graphics)
    ' The line is drawn only while no grid item is marked as dragged over, a line exists, and the
    ' tree view allows moving the selection.
    If Me.ParentTreeView.DraggedOverGridItem IsNot Nothing Then Exit Sub
    Dim PositionLine As List(Of Point) = Me.PositionLine
    If PositionLine Is Nothing Then Exit Sub
    If Not Me.ParentTreeView.CanMoveSelecteditem Then Exit Sub
    TreeViewGraphics.DrawLine(Me.ParentTreeView.MovingRowPen, PositionLine(0), PositionLine(1))
  End Sub
  ''' <summary>
  ''' Returns RowUnder's object as the item to insert before. Whenever RowUnder is Nothing the
  ''' result is Nothing, whether or not RowOver was found.
  ''' </summary>
  Public Function GetPositionBefore() As VeltaNoObject
    Dim PositionBefore As VeltaNoObject = Nothing
    Select Case Me.RowUnder IsNot Nothing
      Case True
        PositionBefore = Me.RowUnder.SourceVeltaNoObject
      Case Me.RowOver IsNot Nothing
        PositionBefore = Nothing
    End Select
    Return PositionBefore
  End Function
#End Region

End Class
