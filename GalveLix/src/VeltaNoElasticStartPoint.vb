''' <summary>
''' Holds one fixed point tied to one view and hands out a point that depends on which view asks for
''' it. The two-argument Position asks SourceViewPosition whether the asking view is this view, or
''' whether its tab sits left or right of this view's tab in the view tab tray. For this view it
''' returns the stored point unchanged. For any other view, GetAdjustedSourcePoint keeps the stored
''' Y and moves the caller's X 100000 pixels toward this view's side: rightwards for a view on the
''' left, leftwards for a view on the right.
''' </summary>
Public Class VeltaNoElasticStartPoint
  Public Sub New(View As VeltaNoView, Position As Point)
    _View = View
    _Position = Position
  End Sub

  Public ReadOnly Property View As VeltaNoView

  Private _Position As Point

  ''' <summary>
  ''' Example: the stored point is (40, 70), the asking view's tab is left of this one, and
  ''' SourcePoint is (5, 9); the result is (100005, 70).
  ''' </summary>
  Public ReadOnly Property Position(SourceView As VeltaNoView, SourcePoint As Point) As Point
    Get
      Dim Result As Point
      Dim SourceViewPosition = Me.SourceViewPosition(SourceView)
      Select Case SourceViewPosition
        Case SourceViewPositions.Current
          Result = _Position
        Case Else
          Result = GetAdjustedSourcePoint(SourceView, SourcePoint)
      End Select
      Return Result
    End Get
  End Property

  ''' <summary>
  ''' The SourceView argument is not consulted, so every caller gets the stored point.
  ''' </summary>
  Public ReadOnly Property Position(SourceView As VeltaNoView) As Point
    Get
      Return _Position
    End Get
  End Property

  Private Enum SourceViewPositions
    Left
    Current
    Right
  End Enum

  ''' <summary>
  ''' Views are compared by reference. Both tab indices are looked up in this view's tray's Tabs
  ''' list, but the source tab is fetched through the source view's own tray. Any index that is not
  ''' strictly smaller, including an equal one, falls to Right.
  ''' </summary>
  Private ReadOnly Property SourceViewPosition(SourceView As VeltaNoView) As SourceViewPositions
    Get
      If SourceView Is View Then
        Return SourceViewPositions.Current
      Else
        Dim SourceViewTabIndex = View.ParentViewTray.ViewTabTray.Tabs.IndexOf(SourceView.ParentViewTray.ViewTabTray.GetTabFromView(SourceView))
        Dim CurrentViewTabIndex = View.ParentViewTray.ViewTabTray.Tabs.IndexOf(View.ParentViewTray.ViewTabTray.GetTabFromView(View))
        Select Case True
          Case SourceViewTabIndex < CurrentViewTabIndex
            Return SourceViewPositions.Left
          Case Else
            Return SourceViewPositions.Right
        End Select
      End If
    End Get
  End Property

  ''' <summary>
  ''' Each of the three positions maps to one branch, so Current yields a copy of the stored point.
  ''' </summary>
  Private Function GetAdjustedSourcePoint(SourceView As VeltaNoView, SourcePoint As Point) As Point
    Dim Result As New Point

    Dim SourceViewPosition = Me.SourceViewPosition(SourceView)
    Select Case SourceViewPosition
      Case SourceViewPositions.Current
        Result.X = _Position.X
        Result.Y = _Position.Y
      Case SourceViewPositions.Left
        Result = GetAdjustedSourcePointForLeftView(SourceView, SourcePoint)
      Case SourceViewPositions.Right
        Result = GetAdjustedSourcePointForRightView(SourceView, SourcePoint)
    End Select

    Return Result
  End Function

  ''' <summary>
  ''' X moves 100000 to the left of the caller's X, so a SourcePoint.X of 250 gives -99750. Y always
  ''' comes from the stored point.
  ''' </summary>
  Private Function GetAdjustedSourcePointForRightView(SourceView As VeltaNoView, SourcePoint As Point) As Point
    Dim Result As Point
    Dim DefaultDistance = 100000
    Dim X As Integer = SourcePoint.X - DefaultDistance
    Dim Delta As Integer = SourcePoint.X - X
    Result = New Point(X, _Position.Y)
    Return Result
  End Function

  ''' <summary>
  ''' X moves 100000 to the right, so a SourcePoint.X of 250 gives 100250. Y always comes from the
  ''' stored point.
  ''' </summary>
  Private Function GetAdjustedSourcePointForLeftView(SourceView As VeltaNoView, SourcePoint As Point) As Point
    Dim Result As Point
    Dim DefaultDistance = 100000
    Dim X As Integer = SourcePoint.X + DefaultDistance
    Dim Delta As Integer = X - SourcePoint.X
    Result = New Point(X, _Position.Y)
    Return Result
  End Function

End Class
