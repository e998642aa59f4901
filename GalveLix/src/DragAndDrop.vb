' Tracks where a dragged library folder or thumbnail would be inserted by hit-testing just either
' side of the cursor. Reset(cursor) records the two neighbouring items; when they differ, it
' clears the parent's dragged-over target and repaints. DrawPositionLine then draws the marker
' computed by PositionLine. ExecuteMove turns the neighbours into the item to insert before and
' passes it to the parent's MoveChild. Reset() clears all state, and both classes read the
' mouse-over and dragged-over state of the parent control they are built with.
Imports ElviNo

Public Class VeltaNoLibraryFolderMovingPosition
  ''' <summary>
  ''' Shortens the marker at both ends; a folder spanning Left 10 to Right 110 gives a line from X
  ''' 14 to X 106.
  ''' </summary>
  Private Const cstPositionLineOffSet As Integer = 4

  Private _ParentLibraryEditor As VeltaNoLibraryEditor
  Public Sub New(ParentLibraryEditor As VeltaNoLibraryEditor)
    _ParentLibraryEditor = ParentLibraryEditor
  End Sub

  Private _FolderOver As VeltaNoLibraryFolder
  Public ReadOnly Property FolderOver() As VeltaNoLibraryFolder
    Get
      Return _FolderOver
    End Get
  End Property

  Private _FolderUnder As VeltaNoLibraryFolder
  Public ReadOnly Property FolderUnder() As VeltaNoLibraryFolder
    Get
      Return _FolderUnder
    End Get
  End Property

  Public ReadOnly Property ParentLibraryEditor As VeltaNoLibraryEditor
    Get
      Return _ParentLibraryEditor
    End Get
  End Property

  Private _PositionLine As List(Of Point)
  ''' <summary>
  ''' Rebuilt on every read from the current neighbours. FolderUnder wins, placing the line on that
  ''' folder's top edge; otherwise it sits one pixel below FolderOver's bottom edge. It is Nothing
  ''' when neither is set, and DrawPositionLine relies on exactly two points.
  ''' </summary>
  Public ReadOnly Property PositionLine() As List(Of Point)
    Get
      Select Case True
        Case Me.FolderUnder IsNot Nothing
          _PositionLine = New List(Of Point)
          _PositionLine.Add(New Point(Me.FolderUnder.Left + cstPositionLineOffSet, Me.FolderUnder.Top))
          _PositionLine.Add(New Point(Me.FolderUnder.Right - cstPositionLineOffSet, Me.FolderUnder.Top))

        Case Me.FolderUnder Is Nothing And Me.FolderOver IsNot Nothing
          _PositionLine = New List(Of Point)
          _PositionLine.Add(New Point(Me.FolderOver.Left + cstPositionLineOffSet, Me.FolderOver.Bottom + 1))
          _PositionLine.Add(New Point(Me.FolderOver.Right - cstPositionLineOffSet, Me.FolderOver.Bottom + 1))

        Case Else
          _PositionLine = Nothing
      End Select
      Return _PositionLine
    End Get
  End Property
  ''' <summary>
  ''' Probes 5 pixels above and below the cursor, so a cursor at Y 100 tests Y 95 and Y 105. Returns
  ''' True only when the probes land on different objects, one of them a folder. This is the case
  ''' where the cursor sits in a gap rather than over one folder.
  ''' </summary>
  Public Function Reset(ByVal CursorPosition As Point) As Boolean
    If Me.ParentLibraryEditor.MouseOverFolder Is Nothing Then
      _FolderOver = Nothing
      _FolderUnder = Nothing

      Return False
    End If

    Dim ptUp As New Point(CursorPosition.X, CursorPosition.Y - 5)
    _FolderOver = TryCast(Me.ParentLibraryEditor.HitTest(ptUp, False), VeltaNoLibraryFolder)

    Dim ptDown As New Point(CursorPosition.X, CursorPosition.Y + 5)
    _FolderUnder = TryCast(Me.ParentLibraryEditor.HitTest(ptDown, False), VeltaNoLibraryFolder)

    ' Compares references, so both probes hitting the same folder, or both hitting nothing, clears
    ' the state and reports no gap.
    If Me.FolderOver Is Me.FolderUnder Then
      _FolderOver = Nothing
      _FolderUnder = Nothing

      Return False
    ElseIf Me.FolderOver IsNot Nothing Or Me.FolderUnder IsNot Nothing Then
      ' Clearing the dragged-over folder is what lets DrawPositionLine draw, since it exits while
      ' one is set.
      Me.ParentLibraryEditor.DraggedOverFolder = Nothing
      Me.ParentLibraryEditor.InvalidateFolderTray()

      Return True
    Else
      Return False
    End If
  End Function


  Public Function Reset() As Boolean
    _FolderUnder = Nothing
    _FolderOver = Nothing
    _PositionLine = Nothing

    Return True
  End Function

  Public Sub DrawPositionLine(ByVal LibraryFolderTrayGraphics As Graphics)
    ' While a folder itself is the drop target, no insertion line is shown.
    If Me.ParentLibraryEditor.DraggedOverFolder IsNot Nothing Then Exit Sub

    Dim PositionLine As List(Of Point) = Me.PositionLine
    If PositionLine Is Nothing Then Exit Sub

    LibraryFolderTrayGraphics.DrawLine(Me.ParentLibraryEditor.MovingFolderPen, PositionLine(0), PositionLine(1))
  End Sub
  ''' <summary>
  ''' Returns FolderUnder's SourceVeltaNoObject, while ExecuteMoveFolder passes the folder itself.
  ''' </summary>
  Public Function GetPositionBefore() As VeltaNoObject
    Dim PositionBefore As VeltaNoObject = Nothing

    Select Case True
      Case Me.FolderUnder IsNot Nothing
        PositionBefore = Me.FolderUnder.SourceVeltaNoObject

      Case Me.FolderOver IsNot Nothing
        'the moved folder will always be inserted before the next folder(*)
        PositionBefore = Nothing

    End Select
    Return PositionBefore
  End Function
  'there is no cancel. The Moved Menu item is updated during the move,because the GetPositionBefore should return the updated list!!!!
  Public Function ExecuteMoveFolder() As Boolean
    ' A missing line means Reset found no gap, so there is nothing to move.
    If Me.PositionLine Is Nothing Then Return False
    If Me.ParentLibraryEditor.MouseOverFolder Is Nothing Then Return False

    Dim PositionBefore As VeltaNoLibraryFolder = Nothing
    If Me.FolderUnder IsNot Nothing Then
      PositionBefore = Me.FolderUnder
    ElseIf Me.FolderOver IsNot Nothing Then
      '(*) the moved folder will always be inserted before the next folder, so we have to jump to the next folder
      If Me.ParentLibraryEditor.CurrentLibrary.LibraryFolders.List.IndexOf(Me.FolderOver) < Me.ParentLibraryEditor.CurrentLibrary.LibraryFolders.Count - 1 Then
        PositionBefore = Me.ParentLibraryEditor.CurrentLibrary.LibraryFolders.List(Me.ParentLibraryEditor.CurrentLibrary.LibraryFolders.List.IndexOf(Me.FolderOver) + 1)
      End If
    End If

    ' MoveChild runs between an open and a close call carrying the same label, so the move is made
    ' inside that user function call.
    VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("Move library folder", True)
    Dim MoveOK As Boolean = Me.ParentLibraryEditor.MouseOverFolder.Parent.MoveChild(Me.ParentLibraryEditor.MouseOverFolder, PositionBefore, True)
    VeltaNoGlobalStuff.Session.CloseUserFunctionCall("Move library folder", False)

    ' Refreshes the editor whatever MoveChild returned.
    Me.ParentLibraryEditor.Refresh()

    Return MoveOK
  End Function
End Class


Public Class VeltaNoThumbnailMovingPosition
  Private Const cstPositionLineOffSet As Integer = 4

  Private _ThumbnailBefore As VeltaNoGraphicalObject
  Public ReadOnly Property ThumbnailBefore() As VeltaNoGraphicalObject
    Get
      Return _ThumbnailBefore
    End Get
  End Property

  Private _ThumbnailAfter As VeltaNoGraphicalObject
  Public ReadOnly Property ThumbnailAfter() As VeltaNoGraphicalObject
    Get
      Return _ThumbnailAfter
    End Get
  End Property

  Private _ParentThumbnailViewer As VeltaNoThumbnailViewer
  Public Sub New(ParentThumbnailViewer As VeltaNoThumbnailViewer)
    _ParentThumbnailViewer = ParentThumbnailViewer
  End Sub
  Public ReadOnly Property ParentThumbnailViewer As VeltaNoThumbnailViewer
    Get
      Return _ParentThumbnailViewer
    End Get
  End Property

  Private _PositionLine As List(Of Point)
  ''' <summary>
  ''' Builds a vertical marker. Between two thumbnails, it sits 2 pixels left of ThumbnailAfter's
  ''' area; an area at Left 50 from Top 0 to Bottom 80 gives (48,0)-(48,80). With only
  ''' ThumbnailAfter, it sits 4 pixels inside that area's left edge. With only ThumbnailBefore, it
  ''' sits 8 pixels inside that area's right edge.
  ''' </summary>
  Public ReadOnly Property PositionLine() As List(Of Point)
    Get
      Select Case True
        Case Me.ThumbnailBefore IsNot Nothing And Me.ThumbnailAfter IsNot Nothing
          Dim ThumbnailArea As Rectangle = Me.ParentThumbnailViewer.GetThumnailArea(Me.ThumbnailAfter)
          _PositionLine = New List(Of Point)
          _PositionLine.Add(New Point(ThumbnailArea.Left - 2, ThumbnailArea.Top))
          _PositionLine.Add(New Point(ThumbnailArea.Left - 2, ThumbnailArea.Bottom))

        Case Me.ThumbnailBefore Is Nothing And Me.ThumbnailAfter IsNot Nothing
          Dim ThumbnailArea As Rectangle = Me.ParentThumbnailViewer.GetThumnailArea(Me.ThumbnailAfter)
          _PositionLine = New List(Of Point)
          _PositionLine.Add(New Point(ThumbnailArea.Left + 4, ThumbnailArea.Top))
          _PositionLine.Add(New Point(ThumbnailArea.Left + 4, ThumbnailArea.Bottom))

        Case Me.ThumbnailAfter Is Nothing And Me.ThumbnailBefore IsNot Nothing
          Dim ThumbnailArea As Rectangle = Me.ParentThumbnailViewer.GetThumnailArea(Me.ThumbnailBefore)
          _PositionLine = New List(Of Point)
          _PositionLine.Add(New Point(ThumbnailArea.Right - 8, ThumbnailArea.Top))
          _PositionLine.Add(New Point(ThumbnailArea.Right - 8, ThumbnailArea.Bottom))


        Case Else
          _PositionLine = Nothing
      End Select
      Return _PositionLine
    End Get
  End Property
  ''' <summary>
  ''' Probes 10 pixels left and right of the cursor. Same-object or empty results clear the state
  ''' and return False, as in the folder version.
  ''' </summary>
  Public Function Reset(ByVal CursorPosition As Point) As Boolean
    Dim pt As New Point(CursorPosition.X - 10, CursorPosition.Y)
    _ThumbnailBefore = Me.ParentThumbnailViewer.HitTest(pt)

    Dim pt2 As New Point(CursorPosition.X + 10, CursorPosition.Y)
    _ThumbnailAfter = Me.ParentThumbnailViewer.HitTest(pt2)


    If Me.ThumbnailBefore Is Me.ThumbnailAfter Then
      _ThumbnailBefore = Nothing
      _ThumbnailAfter = Nothing

      Return False
    ElseIf Me.ThumbnailBefore IsNot Nothing Or Me.ThumbnailAfter IsNot Nothing Then
      ' Clearing the dragged-over thumbnail lets DrawPositionLine draw the marker on the repaint.
      Me.ParentThumbnailViewer.DraggedOverThumbnail = Nothing
      Me.ParentThumbnailViewer.Invalidate()

      Return True
    Else
      Return False
    End If
  End Function


  Public Function Reset() As Boolean
    _ThumbnailAfter = Nothing
    _ThumbnailBefore = Nothing
    _PositionLine = Nothing

    Return True
  End Function

  Public Sub DrawPositionLine(ByVal TreeViewGraphics As Graphics)
    If Me.ParentThumbnailViewer.DraggedOverThumbnail IsNot Nothing Then Exit Sub

    Dim PositionLine As List(Of Point) = Me.PositionLine
    If PositionLine Is Nothing Then Exit Sub

    TreeViewGraphics.DrawLine(Me.ParentThumbnailViewer.MovingThumbnailPen, PositionLine(0), PositionLine(1))
  End Sub
  ''' <summary>
  ''' Returns ThumbnailAfter when present; with only ThumbnailBefore, it returns Nothing.
  ''' </summary>
  Public Function GetPositionBefore() As VeltaNoObject
    Dim PositionBefore As VeltaNoObject = Nothing

    Select Case True
      Case Me.ThumbnailAfter IsNot Nothing
        PositionBefore = Me.ThumbnailAfter

      Case Me.ThumbnailBefore IsNot Nothing
        PositionBefore = Nothing

    End Select
    Return PositionBefore
  End Function
  ''' <summary>
  ''' Does nothing in list display or without a thumbnail under the mouse. Unlike the folder
  ''' version, it does not consult PositionLine; it exits only when neither neighbour is set.
  ''' </summary>
  Public Sub ExecuteMoveThumbnail()
    If Me.ParentThumbnailViewer.CurrentLibraryFolder.DisplayAsList Then Exit Sub
    If Me.ParentThumbnailViewer.MouseOverThumbnail Is Nothing Then Exit Sub

    Dim ThumbnailCopy As VeltaNoGraphicalObject = Nothing
    ' The neighbour whose size is copied is ThumbnailAfter when present, else ThumbnailBefore.
    ThumbnailCopy = Me.ThumbnailAfter
    If ThumbnailCopy Is Nothing Then ThumbnailCopy = Me.ThumbnailBefore
    If ThumbnailCopy Is Nothing Then Exit Sub

    Dim Size As VeltaNoLibraryFolder.ThumbnailSizes = Me.ParentThumbnailViewer.CurrentLibraryFolder.GetThumbnailSize(ThumbnailCopy)
    ' The object returned by SetThumbnailSize, not MouseOverThumbnail, is the one moved below, and
    ' its Parent supplies the sibling list.
    Dim Thumbnail As VeltaNoGraphicalObject = Me.ParentThumbnailViewer.CurrentLibraryFolder.SetThumbnailSize(Me.ParentThumbnailViewer.MouseOverThumbnail, Size)

    Dim PositionBefore As VeltaNoObject = Nothing
    Select Case True
      Case Me.ThumbnailAfter IsNot Nothing
        PositionBefore = Me.ThumbnailAfter

      Case Me.ThumbnailBefore IsNot Nothing
        ' With only a thumbnail before the gap, the next sibling becomes the insertion point. When
        ' ThumbnailBefore is the last child, PositionBefore stays Nothing.
        Dim CurrentIndex As Integer = Thumbnail.Parent.Children.List.IndexOf(Me.ThumbnailBefore)
        If CurrentIndex < Thumbnail.Parent.Children.Count - 1 Then
          PositionBefore = Thumbnail.Parent.Children.List(CurrentIndex + 1)
        End If

    End Select

    Thumbnail.Parent.MoveChild(Thumbnail, PositionBefore, True)
  End Sub
End Class
