' Shows the rows of one VeltaNoGridRowExecutedQuery, built from a root object, as a self-painted
' tree and grid on a PictureBox. Mouse, keyboard and drag-and-drop input go to the row, cell and
' header items that HitTest finds. Layout runs through ResetDisplay, ResetPositions,
' ResizeAccordingToContent and SetRowHeightAndTopValues. Those steps cache row tops and the tree
' height, which Paint later uses through Draw and DrawSelection. Mouse coordinates get
' VerticalOffSet added to reach content space before any hit test. Many colours and pens come in
' standard and dark-mode pairs chosen from the session's DarkMode flag. A timer scrolls the parent
' container while a drag pointer sits near the top or bottom edge.
Imports System.ComponentModel
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

''' <summary>
''' Inheriting PictureBox lets Draw and FreezeControlDrawing install a rendered bitmap as
''' BackgroundImage, while the Paint handler draws straight onto the control's surface.
''' </summary>
Public Class VeltaNoTreeView
  Inherits PictureBox
  Implements IVeltaNoScrollableControl, IVeltaNoTreeView
#Region "Members"
  ''' <summary>
  ''' The single top-level executed query. Its first row is RootRow, where every layout, drawing and
  ''' hit-test pass starts.
  ''' </summary>
  Private _RootQuery As VeltaNoGridRowExecutedQuery
  Private _OddRowsBackColor As Color = Color.FromArgb(255, 208, 224, 180)
  Private _EvenRowsBackColor As Color = Color.FromArgb(255, 255, 255, 255)
  Private _OddRowsReadOnlyBackColor As Color = Color.FromArgb(255, 200, 200, 200)
  Private _EvenRowsReadOnlyBackColor As Color = Color.FromArgb(255, 240, 240, 240)
  ''' <summary>
  ''' Starting floor for row height. The MinimumRowHeight getter may raise it once, based on the
  ''' measured text height.
  ''' </summary>
  Private _MinimumRowHeight As Integer = 20
  ''' <summary>
  ''' Keeps the MinimumRowHeight calculation to a single run. Nothing in this class resets it, so
  ''' later font changes do not alter the value.
  ''' </summary>
  Private _MinimumRowHeightCalculated As Boolean = False
  ''' <summary>
  ''' A negative value means the reference text has not been measured yet. ReferenceTextHeight fills
  ''' it on first read.
  ''' </summary>
  Private _ReferenceTextHeight As Integer = -1
  Private _MinimumColumnWidth As Integer = 150
  Private _ColumnWidthOffSet As Integer
  Private _ShowVerticalGridLines As Boolean = True
  Private _ShowHorizontalGridLines As Boolean = False
  Private _GridLineColor As Color = Color.FromArgb(255, 78, 78, 78)
  Private _GridLineWidth As Integer = 1
  Private _CellTextAlign As ContentAlignment = ContentAlignment.MiddleLeft
  ''' <summary>
  ''' Exposed through DropDown and disposed with the control. Unlike _TextValueEditor, it is not
  ''' added to Controls here.
  ''' </summary>
  Private WithEvents _DropDown As New VeltaNoTextValueEditor(Me)
  Private _RowIndentValue As Integer = 25
  Private _DefaultExecutedQueryBackColor As Color = Color.FromArgb(255, 245, 238, 205)
  Private _ExecutedQueryFont As Font = New Font("Arial", 8)
  Private _ExpandIconSize As New Size(12, 12)
  Private _PreviousMousePosition As Point
  Private _CellHeaderBackColor As Color = Color.FromArgb(255, 187, 210, 147)
  Private _CellHeaderBorderColor As Color = Color.FromArgb(255, 78, 78, 78)
  Private _CellSelectionColor As Color = Color.LightBlue
  ''' <summary>
  ''' Added as a hidden child control in the constructor. ResizeAccordingToContent reads its
  ''' drop-down window to grow the tree when the list hangs below the bottom edge.
  ''' </summary>
  Private WithEvents _TextValueEditor As New VeltaNoTextValueEditor(Me)
  Private _DropDownIconWidth As Integer = 16
  Private _DropDownIcon As Image = My.Resources.DropDownIcon
  Private _StandardExecutedQueryBorderColor As Color = Color.FromArgb(255, 78, 78, 78)
  Private _DarkModeExecutedQueryBorderColor As Color = Color.FromArgb(255, 230, 230, 230)
  Private _StandardRowIndirectSelectionBorderColor As Color = Color.FromArgb(255, 78, 78, 78)
  Private _DarkModeRowIndirectSelectionBorderColor As Color = Color.FromArgb(255, 230, 230, 230)
  ''' <summary>
  ''' Field initialisers run in declaration order, so the two border colours above are already set
  ''' when these pens are built from them.
  ''' </summary>
  Private _StandardRowIndirectSelectionBorderPen As New Pen(_StandardRowIndirectSelectionBorderColor, 1)
  Private _DarkModeRowIndirectSelectionBorderPen As New Pen(_DarkModeRowIndirectSelectionBorderColor, 1)
  Private _GridToolTip As New ToolTip
  ''' <summary>
  ''' Set by ResetToolTip together with clearing every tooltip text, which ties the current tooltip
  ''' to a single item.
  ''' </summary>
  Private _GridToolTipOwnerGridItem As IVeltaNoUIItem
  Private _MouseOverItem As IVeltaNoTreeViewItem
  Private _DraggedOverGridItem As IVeltaNoTreeViewItem
  Private _MouseOverPosition As Point
  Private _ReadOnlyCellBackColor As Color = Color.FromArgb(255, 220, 220, 220)
  Private _SelectedReadOnlyCellBackColor As Color = Color.FromArgb(255, 150, 150, 150)
  Private _ColumnHeaderHeight As Integer = 15
  Private _DragOccuring As Boolean
  ''' <summary>
  ''' Holds the largest RowHeader.Right over all displayed rows. SetFarthestRowHeaderRight rebuilds
  ''' it from zero on each ResetPositions.
  ''' </summary>
  Private _FarthestRowHeaderRight As Integer
  Private _GridClosing As Boolean = False
  Private _StandardDragOverPen As New Pen(Color.FromArgb(64, 78, 78, 78), 2)
  Private _DarkModeDragOverPen As New Pen(Color.FromArgb(120, 220, 220, 220), 2)
  Private _RowMovingPosition As New VeltaNoRowMovingPosition(Me)
  ''' <summary>
  ''' Left as Nothing until the MovingRowPen getter first builds both moving-row pens together.
  ''' </summary>
  Private _StandardMovingRowPen As Pen
  Private _DarkModeMovingRowPen As Pen
  Private _MouseOverExpandeRowIcon As IVeltaNoTreeViewItem
  Private _MouseOverExpandeFieldsIcon As IVeltaNoTreeViewItem
  Private _ShowCellRawValues As Boolean = False
  ''' <summary>
  ''' While set, ResetDisplay returns at once and ResetPositions skips repositioning the rows, so an
  ''' item that is updating the tree does not trigger relayout midway.
  ''' </summary>
  Private _BeingUpdatedBy As IVeltaNoUIItem = Nothing
  Private _TreeExpandingQuery As VeltaNoGridRowExecutedQuery = Nothing

  ''' <summary>
  ''' When True, ShouldResetDisplay returns False, so ResetDisplay and RefreshTreeView stop before
  ''' touching layout.
  ''' </summary>
  Private _SuspendTreeViewRefresh As Boolean = False
  ''' <summary>
  ''' Copied from the constructor argument. IsOptionTreeView works out its answer independently from
  ''' the editor form and does not read this field.
  ''' </summary>
  Private _OptionTreeView As Boolean = False
  Private _IsOptionTreeView As Boolean
  ''' <summary>
  ''' Set only after IsOptionTreeView finishes its check without an early return. ResetPositions
  ''' clears it so the answer is worked out again after layout changes.
  ''' </summary>
  Private _IsOptionTreeViewCashed As Boolean = False
  Private _CloseButtonFillBrush As New SolidBrush(Color.FromArgb(255, 90, 90, 90))
  Private _MouseOverCloseXPen As New System.Drawing.Pen(Color.White)
  Private _CloseXPen As New System.Drawing.Pen(Color.Black)
  ''' <summary>
  ''' A value of -1 means the height is stale. TreeViewHeight then runs ResizeAccordingToContent,
  ''' which stores the farthest row bottom plus 2.
  ''' </summary>
  Private _CashedTreeViewHeight As Integer = -1
  ''' <summary>
  ''' Added to mouse Y values to turn client coordinates into content coordinates. HitTest and the
  ''' items' SubHitTest calls expect the shifted values.
  ''' </summary>
  Private _VerticalOffSet As Integer
  Private _RowPositionsBeingCalculated As Boolean = False

  ''' <summary>
  ''' These stay empty until the BackGroundColor getter fills both on first use.
  ''' </summary>
  Private _StandardBackGroundColor As Color
  Private _DarkModeBackGroundColor As Color
  ''' <summary>
  ''' Draw clears this list before the row pass and then draws bridge lines for each cell it holds.
  ''' The bridge lines therefore land on top of every row drawn in that pass.
  ''' </summary>
  Private _BridgeCellsToDraw As New List(Of VeltaNoGridCell)
#End Region

#Region "Construction"
  ''' <summary>
  ''' The control joins the container before anything reads ParentVeltaNoContainer or
  ''' GetParentVeltaNoForm, because both walk the parent chain from this control.
  ''' </summary>
  Public Sub New(ByVal RootObject As ElviNo.VeltaNoObject, _
                 ByVal Container As VeltaNoContainer, _
                 Optional ByVal InitialGridViewSetup As ElviNo.VeltaNoInterfaces.TreeViewSetups = TreeViewSetups.Undefined,
                 Optional ByVal InitialQuery As VeltaNoExplorerQuery = Nothing,
                 Optional ByVal OptionsTreeView As Boolean = False,
                 Optional ByVal NoThreadingOnQuery As Boolean = False)
    ' Size starts at zero. ResizeAccordingToContent sets the real width from the content once rows
    ' exist.
    Me.Width = 0
    Me.Height = 0
    Container.Controls.Add(Me)
    Me.BackgroundImageLayout = ImageLayout.None
    Me.Font = New Font("Arial", 9)
    Me.BackColor = Color.FromArgb(255, 245, 245, 245)
    ' The container takes the control's initial back colour so no seam shows around the tree.
    ' Paint later switches only the control's own BackColor for dark mode.
    Container.BackColor = Me.BackColor
    _OptionTreeView = OptionsTreeView
    ' The text editor stays hidden as a child control until an item shows it for in-place editing.
    Me.Controls.Add(TextValueEditor)
    TextValueEditor.Visible = False
    ' While the parent form is still initialising, query execution is forced onto the calling
    ' thread, so _RootQuery exists before construction returns.
    Dim FormObject As VeltaNoForm = GetParentVeltaNoForm(Me)
    If FormObject IsNot Nothing Then
      If FormObject.Initialising Then
        NoThreadingOnQuery = True
      End If
    End If
    ' On the synchronous path AddExecutedQuery builds _RootQuery right away. Otherwise the root
    ' object, query and setup go to a VeltaNoTreeViewQueryExecutionThreadingProcess instead.
    If NoThreadingOnQuery Then
      AddExecutedQuery(RootObject, InitialQuery, InitialGridViewSetup)
    Else
      Dim Thread As New ElviNo.VeltaNoTreeViewQueryExecutionThreadingProcess(Me, _
                                                                                  RootObject, _
                                                                                  InitialQuery, _
                                                                                  InitialGridViewSetup)
      Thread.Close()
    End If
    ' Needed for the DragOver and DragDrop handlers to receive events.
    Me.AllowDrop = True
    ' The timer is only configured here. SetAutoScrollDelta starts and stops it during drags, and
    ' each tick runs AutoScrollIfRequired.
    ScrollTimer.Interval = 100
  End Sub

  ''' <summary>
  ''' Builds the root query, then applies the requested initial expansion to its first row.
  ''' TreeViewSetups.Undefined and any unlisted value leave the row's defaults unchanged.
  ''' </summary>
  Public Sub AddExecutedQuery(ByVal RootObject As ElviNo.VeltaNoObject, _
                              ByVal InitialQuery As ElviNo.VeltaNoExplorerQuery,
                              ByVal InitialGridViewSetup As ElviNo.VeltaNoInterfaces.TreeViewSetups)
    _RootQuery = New VeltaNoGridRowExecutedQuery(Me, RootObject, InitialQuery)
    Select Case InitialGridViewSetup
      Case TreeViewSetups.FieldsExpanded
        RootRow.FieldsExpanded = True
      ' Both sub-row setups expand only when the root row has at least one executed query.
      ' FirstDirectSubRowsExpanded also shows that first query as grid rows instead of tree nodes.
      Case TreeViewSetups.SubRowsExpanded, TreeViewSetups.FirstDirectSubRowsExpanded
        If RootRow.ExecutedQueries.Count > 0 Then
          RootRow.SubRowsExpanded = True
          If InitialGridViewSetup = TreeViewSetups.FirstDirectSubRowsExpanded Then
            RootRow.ExecutedQueries(0).RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
          End If
        End If
    End Select
  End Sub
#End Region

#Region "Properties"
  Public ReadOnly Property RootQuery As VeltaNoGridRowExecutedQuery
    Get
      Return _RootQuery
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing both when no root query exists yet and when the root query returned no rows.
  ''' Callers such as ResetPositions and RefreshTreeView test for this.
  ''' </summary>
  Public ReadOnly Property RootRow As VeltaNoGridRow
    Get
      If RootQuery Is Nothing Then
        Return Nothing
      Else
        If RootQuery.Rows.Count > 0 Then
          Return RootQuery.Rows(0)
        Else
          Return Nothing
        End If
      End If
    End Get
  End Property

  Public Property OddRowsBackColor As Color
    Get
      Return _OddRowsBackColor
    End Get
    Set(value As Color)
      _OddRowsBackColor = value
    End Set
  End Property

  Public Property EvenRowsBackColor As Color
    Get
      Return _EvenRowsBackColor
    End Get
    Set(value As Color)
      _EvenRowsBackColor = value
    End Set
  End Property

  Public Property OddRowsReadOnlyBackColor As Color
    Get
      Return _OddRowsReadOnlyBackColor
    End Get
    Set(value As Color)
      _OddRowsReadOnlyBackColor = value
    End Set
  End Property

  Public Property EvenRowsReadOnlyBackColor As Color
    Get
      Return _EvenRowsReadOnlyBackColor
    End Get
    Set(value As Color)
      _EvenRowsReadOnlyBackColor = value
    End Set
  End Property

  ''' <summary>
  ''' Raises the floor to text height plus 4 when the text is at least as tall as the floor. For
  ''' example, a measured height of 15 keeps 20, while 22 gives 26. The result is computed once per
  ''' control.
  ''' </summary>
  Public ReadOnly Property MinimumRowHeight As Integer
    Get
      If Not _MinimumRowHeightCalculated Then
        If ReferenceTextHeight < _MinimumRowHeight Then
          'OK
        Else
          _MinimumRowHeight = ReferenceTextHeight + 4
        End If
        _MinimumRowHeightCalculated = True
      End If
      Return _MinimumRowHeight
    End Get
  End Property

  ''' <summary>
  ''' Measures "TEST" in Arial 9 once and caches the pixel height. This needs the control to sit
  ''' inside a VeltaNoContainer, because the container is dereferenced without a check. The form's
  ''' own MeasureText is used when a form is present.
  ''' </summary>
  Public ReadOnly Property ReferenceTextHeight As Integer
    Get
      If _ReferenceTextHeight < 0 Then
        Dim TestFont As New Font("Arial", 9)
        Dim TestSize As Size
        If ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing Then
          TestSize = ElviNo.VeltaNoCommonControlTools.MeasureText("TEST", TestFont)
        Else
          TestSize = ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText("TEST", TestFont)
        End If
        _ReferenceTextHeight = TestSize.Height
      End If
      Return _ReferenceTextHeight
    End Get
  End Property

  Public Property MinimumColumnWidth As Integer
    Get
      Return _MinimumColumnWidth
    End Get
    Set(value As Integer)
      _MinimumColumnWidth = value
    End Set
  End Property

  Public Property ColumnWidthOffSet As Integer
    Get
      Return _ColumnWidthOffSet
    End Get
    Set(value As Integer)
      _ColumnWidthOffSet = value
    End Set
  End Property

  Public Property ShowVerticalGridLines As Boolean
    Get
      Return _ShowVerticalGridLines
    End Get
    Set(value As Boolean)
      _ShowVerticalGridLines = value
    End Set
  End Property

  Public Property ShowHorizontalGridLines As Boolean
    Get
      Return _ShowHorizontalGridLines
    End Get
    Set(value As Boolean)
      _ShowHorizontalGridLines = value
    End Set
  End Property

  Public Property GridLineColor As Color
    Get
      Return _GridLineColor
    End Get
    Set(value As Color)
      _GridLineColor = value
    End Set
  End Property

  Public Property GridLineWidth As Integer
    Get
      Return _GridLineWidth
    End Get
    Set(value As Integer)
      _GridLineWidth = value
    End Set
  End Property

  Public Property CellTextAlign As ContentAlignment
    Get
      Return _CellTextAlign
    End Get
    Set(value As ContentAlignment)
      _CellTextAlign = value
    End Set
  End Property

  Public ReadOnly Property DropDown As VeltaNoTextValueEditor
    Get
      Return _DropDown
    End Get
  End Property

  Public Property RowIndentValue As Integer
    Get
      Return _RowIndentValue
    End Get
    Set(value As Integer)
      _RowIndentValue = value
    End Set
  End Property

  Public Property DefaultExecutedQueryBackColor As Color
    Get
      Return _DefaultExecutedQueryBackColor
    End Get
    Set(value As Color)
      _DefaultExecutedQueryBackColor = value
    End Set
  End Property

  Public Property ExecutedQueryFont As Font
    Get
      Return _ExecutedQueryFont
    End Get
    Set(value As Font)
      _ExecutedQueryFont = value
    End Set
  End Property

  Public Property ExpandIconSize As Size
    Get
      Return _ExpandIconSize
    End Get
    Set(value As Size)
      _ExpandIconSize = value
    End Set
  End Property

  Private Property PreviousMousePosition As Point
    Get
      Return _PreviousMousePosition
    End Get
    Set(value As Point)
      _PreviousMousePosition = value
    End Set
  End Property

  Public Property CellHeaderBackColor As Color
    Get
      Return _CellHeaderBackColor
    End Get
    Set(value As Color)
      _CellHeaderBackColor = value
    End Set
  End Property

  Public Property CellHeaderBorderColor As Color
    Get
      Return _CellHeaderBorderColor
    End Get
    Set(value As Color)
      _CellHeaderBorderColor = value
    End Set
  End Property


  Public Property CellSelectionColor As Color
    Get
      Return _CellSelectionColor
    End Get
    Set(value As Color)
      _CellSelectionColor = value
    End Set
  End Property


  ''' <summary>
  ''' Walks up the parent chain and returns the first VeltaNoContainer found. Returns Nothing when
  ''' the chain ends without one.
  ''' </summary>
  Public ReadOnly Property ParentVeltaNoContainer As VeltaNoContainer
    Get
      If Me.Parent Is Nothing Then
        ' A control with no parent yet has no container.
        Return Nothing
      Else
        Dim ParentContainer As Control = Me.Parent
        Do
          Dim CheckedCOntainer As VeltaNoContainer = TryCast(ParentContainer, VeltaNoContainer)
          If CheckedCOntainer IsNot Nothing Then
            Return CheckedCOntainer
          Else
            If ParentContainer.Parent Is Nothing Then
              Return Nothing
            Else
              ParentContainer = ParentContainer.Parent
            End If
          End If
        Loop
      End If
    End Get
  End Property

  Public ReadOnly Property TextValueEditor As VeltaNoTextValueEditor
    Get
      Return _TextValueEditor
    End Get
  End Property

  Public Property DropDownIconWidth As Integer
    Get
      Return _DropDownIconWidth
    End Get
    Set(value As Integer)
      _DropDownIconWidth = value
    End Set
  End Property

  Public ReadOnly Property DropDownIcon As Image
    Get
      Return _DropDownIcon
    End Get
  End Property

  ''' <summary>
  ''' DarkMode is read on every access, so switching the session's mode affects the next paint
  ''' without rebuilding any colour. The other paired colour, pen and brush getters below work the
  ''' same way.
  ''' </summary>
  Public ReadOnly Property ExecutedQueryBorderColor As Color
    Get
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          Return _DarkModeExecutedQueryBorderColor
        Case Else
          Return _StandardExecutedQueryBorderColor
      End Select
    End Get
  End Property

  Public ReadOnly Property RowIndirectSelectionBorderColor As Color
    Get
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          Return _DarkModeRowIndirectSelectionBorderColor
        Case Else
          Return _StandardRowIndirectSelectionBorderColor
      End Select
    End Get
  End Property

  Public ReadOnly Property RowIndirectSelectionBorderPen As Pen
    Get
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          Return _DarkModeRowIndirectSelectionBorderPen
        Case Else
          Return _StandardRowIndirectSelectionBorderPen
      End Select
    End Get
  End Property

  Public Property GridToolTip As ToolTip
    Get
      Return _GridToolTip
    End Get
    Set(value As ToolTip)
      _GridToolTip = value
    End Set
  End Property

  Public Property GridToolTipOwnerGridItem As IVeltaNoUIItem Implements IVeltaNoTreeView.GridToolTipOwnerGridItem
    Get
      Return _GridToolTipOwnerGridItem
    End Get
    Set(value As IVeltaNoUIItem)
      _GridToolTipOwnerGridItem = value
    End Set
  End Property

  ''' <summary>
  ''' Invalidates only the old and new item regions, not the whole control. Items whose
  ''' SourceVeltaNoObject is Nothing are not invalidated.
  ''' </summary>
  Public Property MouseOverItem As IVeltaNoTreeViewItem
    Get
      Return _MouseOverItem
    End Get
    Set(value As IVeltaNoTreeViewItem)
      ' Only a change of reference does anything. Both old and new item regions are repainted, so
      ' the hover highlight moves without a full redraw.
      If value IsNot _MouseOverItem Then
        If _MouseOverItem IsNot Nothing Then
          If _MouseOverItem.SourceVeltaNoObject IsNot Nothing Then
            Me.Invalidate(_MouseOverItem.ItemRegion)
          End If
        End If
        _MouseOverItem = value
        If _MouseOverItem IsNot Nothing Then
          If _MouseOverItem.SourceVeltaNoObject IsNot Nothing Then
            Me.Invalidate(_MouseOverItem.ItemRegion)
          End If
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' The getter drops an item whose source object has gone, so callers never get a target without
  ''' an object. The setter repaints the whole control, unlike MouseOverItem.
  ''' </summary>
  Public Property DraggedOverGridItem As IVeltaNoTreeViewItem
    Get
      If _DraggedOverGridItem IsNot Nothing Then
        If _DraggedOverGridItem.SourceVeltaNoObject Is Nothing Then
          _DraggedOverGridItem = Nothing
        End If
      End If
      Return _DraggedOverGridItem
    End Get
    Set(value As IVeltaNoTreeViewItem)
      If value IsNot _DraggedOverGridItem Then
        _DraggedOverGridItem = value
        Me.Invalidate()
      End If
    End Set
  End Property

  Private Property MouseOverPosition As Point
    Get
      Return _MouseOverPosition
    End Get
    Set(value As Point)
      _MouseOverPosition = value
    End Set
  End Property

  ''' <summary>
  ''' The argument only affects reading: True returns the selected read-only colour. Assignment
  ''' writes the plain read-only colour whatever the argument.
  ''' </summary>
  Public Property ReadOnlyCellBackColor(Optional ByVal ForSelection As Boolean = False) As Color
    Get
      If ForSelection Then
        Return _SelectedReadOnlyCellBackColor
      Else
        Return _ReadOnlyCellBackColor
      End If
    End Get
    Set(value As Color)
      _ReadOnlyCellBackColor = value
    End Set
  End Property

  Public Property ColumnHeaderHeight As Integer
    Get
      Return _ColumnHeaderHeight
    End Get
    Set(value As Integer)
      _ColumnHeaderHeight = value
    End Set
  End Property

  Private Property DragOccuring As Boolean
    Get
      Return _DragOccuring
    End Get
    Set(value As Boolean)
      _DragOccuring = value
    End Set
  End Property

  Public ReadOnly Property FarthestRowHeaderRight As Integer
    Get
      Return _FarthestRowHeaderRight
    End Get
  End Property

  Private Property GridClosing As Boolean
    Get
      Return _GridClosing
    End Get
    Set(value As Boolean)
      _GridClosing = value
    End Set
  End Property

  Public ReadOnly Property GetView As VeltaNoView
    Get
      Return GetViewForVeltaNoControl(Me)
    End Get
  End Property

  Public ReadOnly Property DragOverPen As Pen
    Get
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          Return _DarkModeDragOverPen
        Case Else
          Return _StandardDragOverPen
      End Select
    End Get
  End Property

  Public ReadOnly Property RowMovingPosition As VeltaNoRowMovingPosition
    Get
      Return _RowMovingPosition
    End Get
  End Property

  ''' <summary>
  ''' Both pens are created together on first read, 3 pixels wide with round caps, and then reused.
  ''' The session's DarkMode flag decides which one is returned.
  ''' </summary>
  Public ReadOnly Property MovingRowPen As Pen
    Get
      If _StandardMovingRowPen Is Nothing OrElse _
         _DarkModeMovingRowPen Is Nothing Then
        _StandardMovingRowPen = New Pen(Color.FromArgb(255, 50, 50, 50), 3)
        _StandardMovingRowPen.EndCap = Drawing2D.LineCap.Round
        _StandardMovingRowPen.StartCap = Drawing2D.LineCap.Round
        _DarkModeMovingRowPen = New Pen(Color.FromArgb(255, 240, 240, 240), 3)
        _DarkModeMovingRowPen.EndCap = Drawing2D.LineCap.Round
        _DarkModeMovingRowPen.StartCap = Drawing2D.LineCap.Round
      End If
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          Return _DarkModeMovingRowPen
        Case Else
          Return _StandardMovingRowPen
      End Select
    End Get
  End Property

  Public Property MouseOverExpandeRowIcon As IVeltaNoTreeViewItem Implements IVeltaNoTreeView.MouseOverExpandeRowIcon
    Get
      Return _MouseOverExpandeRowIcon
    End Get
    Set(value As IVeltaNoTreeViewItem)
      If value IsNot _MouseOverExpandeRowIcon Then
        _MouseOverExpandeRowIcon = value
        Me.Invalidate()
      End If
    End Set
  End Property

  Public Property MouseOverExpandeFieldsIcon As IVeltaNoTreeViewItem Implements IVeltaNoTreeView.MouseOverExpandeFieldsIcon
    Get
      Return _MouseOverExpandeFieldsIcon
    End Get
    Set(value As IVeltaNoTreeViewItem)
      If value IsNot _MouseOverExpandeFieldsIcon Then
        _MouseOverExpandeFieldsIcon = value
        Me.Invalidate()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Looks only at the first selected item and assumes a container with a form. It returns False
  ''' for no selection, a non-row, a row whose query result has a non-blank SortingQuery, or the
  ''' root row. Otherwise a non-blank RowMovingFunction allows the move, and failing that the
  ''' query's AreSubRowsSibblings decides.
  ''' </summary>
  Public ReadOnly Property CanMoveSelecteditem As Boolean
    Get
      If ParentVeltaNoContainer.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count = 0 Then
        Return False
      Else
        Dim Row As VeltaNoGridRow = TryCast(ParentVeltaNoContainer.ParentVeltaNoForm.SelectedVeltaNoUIItems(0), VeltaNoGridRow)
        If Row Is Nothing Then
          Return False
        Else
          If Row.ParentQuery IsNot Nothing AndAlso Row.ParentQuery.QueryResult IsNot Nothing AndAlso Row.ParentQuery.QueryResult.SortingQuery.Trim <> "" Then
            Return False
          ElseIf Row Is RootRow Then
            Return False
          Else
            Select Case True
              Case Row.ParentQuery.SourceQuery.RowMovingFunction.Trim <> ""
                Return True

              Case Else
                Return Row.ParentQuery.AreSubRowsSibblings
            End Select
          End If
        End If
      End If
    End Get
  End Property

  Public Property ShowCellRawValues As Boolean
    Get
      Return _ShowCellRawValues
    End Get
    Set(value As Boolean)
      _ShowCellRawValues = value
    End Set
  End Property

  Public Property BeingUpdatedBy As IVeltaNoUIItem Implements IVeltaNoTreeView.BeingUpdatedBy
    Get
      Return _BeingUpdatedBy
    End Get
    Set(value As IVeltaNoUIItem)
      _BeingUpdatedBy = value
    End Set
  End Property

  ''' <summary>
  ''' Checks run in order. During a session-wide SuspendRefresh, and unless ForReDraw is True, the
  ''' answer is False unless a form exists and is initialising. Then a suspended tree view, an
  ''' inactive parent tab or a missing root query each give False.
  ''' </summary>
  Public ReadOnly Property ShouldResetDisplay(Optional ByVal ForReDraw As Boolean = False) As Boolean
    Get
      If ElviNo.VeltaNoGlobalStuff.Session.SuspendRefresh AndAlso Not ForReDraw Then
        If ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing OrElse Not ParentVeltaNoContainer.ParentVeltaNoForm.Initialising Then
          Return False
        End If
      End If
      If SuspendTreeViewRefresh Then
        Return False
      ElseIf GetView IsNot Nothing AndAlso GetView.ParentViewTab IsNot Nothing AndAlso Not GetView.ParentViewTab.IsActiveTab Then
        Return False
      ElseIf RootQuery Is Nothing Then
        Return False
      Else
        Return True
      End If
    End Get
  End Property

  ''' <summary>
  ''' Stores the query that is expanding the tree; nothing in this class reads it.
  ''' </summary>
  Public Property TreeExpandingQuery As VeltaNoGridRowExecutedQuery
    Get
      Return _TreeExpandingQuery
    End Get
    Set(value As VeltaNoGridRowExecutedQuery)
      _TreeExpandingQuery = value
    End Set
  End Property

  Public Property SuspendTreeViewRefresh As Boolean Implements IVeltaNoTreeView.SuspendTreeViewRefresh
    Get
      Return _SuspendTreeViewRefresh
    End Get
    Set(value As Boolean)
      _SuspendTreeViewRefresh = value
    End Set
  End Property

  Public Property OptionTreeView As Boolean
    Get
      Return _OptionTreeView
    End Get
    Set(value As Boolean)
      _OptionTreeView = value
    End Set
  End Property

  ''' <summary>
  ''' True when this control is the TreeView of its editor form's options view. When there is no
  ''' view, or the lookup throws, False is returned without caching, so the next read tries again.
  ''' </summary>
  Public ReadOnly Property IsOptionTreeView As Boolean
    Get
      If Not _IsOptionTreeViewCashed Then
        _IsOptionTreeView = False
        Try
          If GetView Is Nothing Then
            Return False
          Else
            Dim EditorForm As VeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
            If EditorForm IsNot Nothing Then
              If EditorForm.MainEditorContainer.OptionsView.TreeView Is Me Then
                _IsOptionTreeView = True
              End If
            End If
          End If
          _IsOptionTreeViewCashed = True
        Catch ex As Exception
          Return False
        End Try
      End If
      Return _IsOptionTreeView
    End Get
  End Property

  Public ReadOnly Property CloseButtonFillBrush As SolidBrush Implements VeltaNoInterfaces.IVeltaNoTreeView.CloseButtonFillBrush
    Get
      Return _CloseButtonFillBrush
    End Get
  End Property

  Public ReadOnly Property MouseOverCloseXPen As System.Drawing.Pen Implements VeltaNoInterfaces.IVeltaNoTreeView.MouseOverCloseXPen
    Get
      Return _MouseOverCloseXPen
    End Get
  End Property

  Public ReadOnly Property CloseXPen As System.Drawing.Pen Implements VeltaNoInterfaces.IVeltaNoTreeView.CloseXPen
    Get
      Return _CloseXPen
    End Get
  End Property

  ''' <summary>
  ''' Reading this after ResetPositions forces a full resize pass, because ResetPositions sets the
  ''' cache back to -1.
  ''' </summary>
  Public ReadOnly Property TreeViewHeight As Integer Implements VeltaNoInterfaces.IVeltaNoTreeView.TreeViewHeight
    Get
      If _CashedTreeViewHeight < 0 Then
        ResizeAccordingToContent()
      End If
      Return _CashedTreeViewHeight
    End Get
  End Property

  Public Property VerticalOffSet As Integer Implements IVeltaNoTreeView.VerticalOffSet
    Get
      Return _VerticalOffSet
    End Get
    Set(value As Integer)
      _VerticalOffSet = value
    End Set
  End Property

  Public Property RowPositionsBeingCalculated As Boolean
    Get
      Return _RowPositionsBeingCalculated
    End Get
    Set(value As Boolean)
      _RowPositionsBeingCalculated = value
    End Set
  End Property

  ''' <summary>
  ''' IsEmpty checks whether the colours were ever assigned. Paint compares BackColor with this
  ''' value on each paint and switches it when dark mode changes.
  ''' </summary>
  Private ReadOnly Property BackGroundColor As Color
    Get
      If _StandardBackGroundColor.IsEmpty OrElse _
         _DarkModeBackGroundColor.IsEmpty Then
        _StandardBackGroundColor = Color.FromArgb(255, 245, 245, 245)
        _DarkModeBackGroundColor = Color.FromArgb(255, 78, 78, 78)
      End If
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          Return _DarkModeBackGroundColor
        Case Else
          Return _StandardBackGroundColor
      End Select
    End Get
  End Property

  Public ReadOnly Property BridgeCellsToDraw As List(Of VeltaNoGridCell)
    Get
      Return _BridgeCellsToDraw
    End Get
  End Property
#End Region

#Region "VeltaNoControl Interface"
  ''' <summary>
  ''' Has two modes. Without a Graphics it renders into a bitmap sized to the control, installs it
  ''' as BackgroundImage and disposes only the Graphics it created itself. With the Paint Graphics
  ''' it draws directly. Exceptions are swallowed, so a zero-sized control, whose Bitmap constructor
  ''' throws, or a missing root row just draws nothing.
  ''' </summary>
  Public Sub Draw(Optional ByVal GridGraphics As Graphics = Nothing) Implements IVeltaNoTreeView.Draw
    Try
      Dim GraphicsWasProvided As Boolean = False
      Dim NewImage As Bitmap = Nothing
      If GridGraphics Is Nothing Then
        NewImage = New Bitmap(Me.Width, Me.Height)
        GridGraphics = Graphics.FromImage(NewImage)
        GridGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
      Else
        GraphicsWasProvided = True
      End If
      BridgeCellsToDraw.Clear()
      RootRow.Draw(GridGraphics, False, False, False)
      For Each Cell As VeltaNoGridCell In BridgeCellsToDraw
        Cell.DrawBridgeLines(GridGraphics, False)
      Next
      If Not GraphicsWasProvided Then
        Me.BackgroundImage = NewImage
        GridGraphics.Dispose()
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Asks each root-query row in order, and the first row claiming the point wins. The point must
  ''' already be in content coordinates, meaning client Y plus VerticalOffSet, as the mouse handlers
  ''' pass it. Nothing is returned when no row claims the point.
  ''' </summary>
  Public Function HitTest(ByVal HitPoint As Point) As IVeltaNoUIItem Implements IVeltaNoTreeView.HitTest
    Dim Output As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem = Nothing
    For Each Row As VeltaNoGridRow In RootQuery.Rows
      Output = Row.HitTest(HitPoint, False)
      If Output IsNot Nothing Then
        Return Output
      End If
    Next
    Return Output
  End Function

  ''' <summary>
  ''' Row tops are recomputed first because GetFartherestDimensions reads them. Only the width goes
  ''' to the control: farthest X plus 2. The height goes to _CashedTreeViewHeight for
  ''' TreeViewHeight. The container's CalculateRatios runs last so it sees the new sizes. Any
  ''' exception abandons the rest silently.
  ''' </summary>
  Public Sub ResizeAccordingToContent() Implements IVeltaNoTreeView.ResizeAccordingToContent
    Try
      SetRowHeightAndTopValues()
      If RootRow Is Nothing Then
        Exit Sub
      End If
      Dim Point As Point = RootRow.GetFartherestDimensions
      Me.Width = Point.X + 2
      _CashedTreeViewHeight = Point.Y + 2
      ' A visible drop-down list hanging below the bottom edge extends the tree. For example,
      ' Height 300 and list bottom 340 give Extra 40: the cached height and VerticalOffSet grow by
      ' 40 and the editor moves by -40.
      If TextValueEditor.Visible AndAlso TextValueEditor.DropDownWindow.Visible Then
        If TextValueEditor.DropDownWindow.Bottom > Me.Height Then
          Dim Extra As Integer = TextValueEditor.DropDownWindow.Bottom - Me.Height
          _CashedTreeViewHeight += Extra
          VerticalOffSet += Extra
          TextValueEditor.Move(-Extra)
        End If
      End If
      ' An options tree view takes its container's displayed width instead of its content width.
      If IsOptionTreeView Then
        Me.Width = ParentVeltaNoContainer.DisplayedWidth
      End If
      If ParentVeltaNoContainer IsNot Nothing Then
        ParentVeltaNoContainer.CalculateRatios()
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Walks every row from GetAllRows and positions only displayed rows, each just below the
  ''' previous one. The first displayed row has no predecessor, so its top is not set here. The
  ''' RowPositionsBeingCalculated flag is True for the duration of the walk.
  ''' </summary>
  Public Sub SetRowHeightAndTopValues() Implements IVeltaNoTreeView.SetRowHeightAndTopValues
    RowPositionsBeingCalculated = True
    Dim PreviousRow As VeltaNoGridRow = Nothing
    For Each Row As VeltaNoGridRow In GetAllRows()
      If Row.Displayed Then
        If PreviousRow IsNot Nothing Then
          Dim Top As Integer
          ' With fields expanded, the previous row ends at its last cell's bottom rather than at
          ' Top plus Height. The extra 1 leaves a gap: for example, a previous row at top 40 with
          ' height 20 puts this row at 61.
          Select Case PreviousRow.FieldsExpanded
            Case True
              Top = PreviousRow.Cells(PreviousRow.Cells.Count - 1).Bottom
            Case Else
              Top = PreviousRow.Top + PreviousRow.Height
          End Select
          Top += 1
          ' The first row of a grid-style query is placed from the query's own Top instead of from
          ' the previous row. It gets 5 pixels when no sub-column headers are shown there, or the
          ' query's header height otherwise.
          If Row.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow AndAlso Row.Index = 0 Then
            ' Headers are skipped when the query has no parent column, when its parent row is not
            ' the first row with sub-rows in the enclosing query, or when the source query hides
            ' sub-column headers.
            If Row.ParentQuery.AssociatedParentColumn Is Nothing OrElse _
               Row.ParentQuery.ParentRow IsNot Row.ParentQuery.ParentRow.ParentQuery.GetFirstRowWithSubRows OrElse _
               Not Row.ParentQuery.SourceQuery.ShowSubColumnHeaders Then
              Top = Row.ParentQuery.Top + 5
            Else
              Top = Row.ParentQuery.Top + Row.ParentQuery.ColumnHeaderheight
            End If
          End If
          Row.SetTopValue(Top)
          Dim Height As Integer = Row.Height
        End If
        ' After the last row of a query tied to a parent column, the parent row becomes the
        ' reference. The next row is then measured from that parent row rather than from the
        ' nested grid's last row.
        If Row.ParentQuery.AssociatedParentColumn IsNot Nothing AndAlso Row.Index = Row.ParentQuery.Rows.Count - 1 Then
          PreviousRow = Row.ParentQuery.ParentRow
        Else
          PreviousRow = Row
        End If
      End If
    Next
    RowPositionsBeingCalculated = False
  End Sub

  ''' <summary>
  ''' Even when ShouldResetDisplay passes, nothing happens during a session SuspendRefresh or while
  ''' rows are updating. Otherwise positions come first, then the size that depends on them, then
  ''' clearing of cached query cell values, then a repaint.
  ''' </summary>
  Public Sub ResetDisplay(Optional ByVal Initialising As Boolean = False) Implements IVeltaNoTreeView.ResetDisplay
    If Not ShouldResetDisplay() Then
      Exit Sub
    End If
    If BeingUpdatedBy IsNot Nothing Then
      Exit Sub
    End If
    If ElviNo.VeltaNoGlobalStuff.Session.SuspendRefresh OrElse VeltaNoGridRowExecutedQuery.UpdatingRows Then
    Else
      ResetPositions()
      ResizeAccordingToContent()
      ResetCashedQueryCellValues()
      Me.Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Clears the cached query results of every cell in every row, so the next paint computes them
  ''' again.
  ''' </summary>
  Private Sub ResetCashedQueryCellValues()
    Dim Rows As List(Of VeltaNoGridRow) = GetAllRows()
    For Each Row As VeltaNoGridRow In Rows
      For Each Cell As VeltaNoGridCell In Row.Cells
        Cell.RemoveQueryResults(Nothing)
      Next
    Next
  End Sub

  ''' <summary>
  ''' The root row's source object is refreshed before any gate, so this happens even when the
  ''' display is suppressed, hidden or collapsed. Rows are refreshed and laid out again only when
  ''' all gates pass.
  ''' </summary>
  Public Sub RefreshTreeView() Implements IVeltaNoTreeView.RefreshTreeView
    If RootRow IsNot Nothing Then RootRow.RefreshSourceObject()
    If Not ShouldResetDisplay() Then
      Exit Sub
    End If
    If Not Me.Visible Then
      Exit Sub
    End If
    If RootRow Is Nothing Then
      Exit Sub
    End If
    If GetView.Panel1Collapsed Then
      Exit Sub
    End If
    RootRow.Refresh(False)
    ResetDisplay()
  End Sub

  ''' <summary>
  ''' The caches are invalidated whether or not the rows were repositioned. The next TreeViewHeight
  ''' read therefore runs a fresh resize.
  ''' </summary>
  Public Sub ResetPositions() Implements IVeltaNoTreeView.ResetPositions
    If RootRow IsNot Nothing AndAlso BeingUpdatedBy Is Nothing Then
      RootRow.ResetPositions()
      SetFarthestRowHeaderRight()
    End If
    _IsOptionTreeViewCashed = False
    _CashedTreeViewHeight = -1
  End Sub

  ''' <summary>
  ''' Draws the selection marks of the form's selected items that belong to this control, then the
  ''' root row's indirect-selection marks. It returns early while the session exits or when nothing
  ''' is selected.
  ''' </summary>
  Private Sub DrawSelection(ByVal TreeViewGraphics As Graphics)
    If TreeViewGraphics Is Nothing OrElse VeltaNoGlobalStuff.Session.SessionExiting Then
      Exit Sub
    End If
    TreeViewGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
    Dim ItemsList As VeltaNoSelectedUIItemList = ParentVeltaNoContainer.ParentVeltaNoForm.SelectedVeltaNoUIItems
    If ItemsList.Count = 0 Then
      Exit Sub
    End If
    For Each Item As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem In ItemsList.InnerList
      If Item.GraphicsOwnerControl Is Me Then
        Item.DrawSelected(TreeViewGraphics, Nothing, Nothing)
      End If
    Next
    RootRow.DrawIndirectSelection(TreeViewGraphics, Nothing)
  End Sub

  Private Function GetTreeViewNodeBySourceObject(ByVal SourceObject As ElviNo.VeltaNoObject) As VeltaNoGridRow
    Return RootRow.GetRowBySourceObject(SourceObject)
  End Function

  ''' <summary>
  ''' Removes every tooltip text from the shared ToolTip before recording the new owner, so only one
  ''' item's tooltip can be active.
  ''' </summary>
  Public Sub ResetToolTip(ByVal GirdItem As IVeltaNoUIItem) Implements VeltaNoInterfaces.IVeltaNoTreeView.ResetToolTip
    GridToolTip.RemoveAll()
    GridToolTipOwnerGridItem = GirdItem
  End Sub
#End Region

#Region "Options"
  ''' <summary>
  ''' The property setter already repaints. Clearing the item means Paint no longer draws the
  ''' dragged-over highlight.
  ''' </summary>
  Private Sub EraseDragedItemHighlight()
    If DraggedOverGridItem IsNot Nothing Then
      Dim OldHoverOverItem As IVeltaNoTreeViewItem = DraggedOverGridItem
      DraggedOverGridItem = Nothing
      Me.Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Called without a row, it resets the maximum to 0 and starts at the root row. It recurses only
  ''' into displayed sub-rows of expanded rows, so hidden rows never widen the header. For example,
  ''' headers ending at 120, 145 and 130 leave 145. A row without a RowHeader stops that branch.
  ''' </summary>
  Private Sub SetFarthestRowHeaderRight(Optional ByVal Row As VeltaNoGridRow = Nothing)
    If Row Is Nothing Then
      _FarthestRowHeaderRight = 0
      Row = RootRow
    End If
    If Row.RowHeader Is Nothing Then
      Exit Sub
    End If
    If Row.RowHeader.Right > _FarthestRowHeaderRight Then
      _FarthestRowHeaderRight = Row.RowHeader.Right
    End If
    If Row.SubRowsExpanded Then
      For Each Query As VeltaNoGridRowExecutedQuery In Row.ExecutedQueries
        For Each SubRow As VeltaNoGridRow In Query.Rows
          If SubRow.Displayed Then
            SetFarthestRowHeaderRight(SubRow)
          End If
        Next
      Next
    End If
  End Sub

  ''' <summary>
  ''' Adds the item to the form's selection without extra flags, marks it as the alternative
  ''' selection, and repaints only its highlighted area.
  ''' </summary>
  Private Sub AddToSelectedItem(ByVal Item As IVeltaNoTreeViewItem)
    Me.ParentVeltaNoContainer.ParentVeltaNoForm.AddToSelectedItems(Item, False, False, False)
    Item.SetAlternativeSelectedItem()
    Me.Invalidate(Item.HighlightedArea)
  End Sub

  ''' <summary>
  ''' Used for Shift-drops. Linking happens only when both the dragged item's source object and the
  ''' target's source object are VeltaNoWorkObject instances, and the dragged object links to the
  ''' target.
  ''' </summary>
  Private Sub TryAndLinkDragDropItemsItems()
    Dim Object1 As ElviNo.VeltaNoWorkObject = TryCast(VeltaNoGlobalStuff.Session.DraggedGridItem.SourceVeltaNoObject, ElviNo.VeltaNoWorkObject)
    If Object1 Is Nothing Then
      Exit Sub
    End If
    Dim Object2 As ElviNo.VeltaNoWorkObject = TryCast(DraggedOverGridItem.SourceVeltaNoObject, ElviNo.VeltaNoWorkObject)
    If Object2 Is Nothing Then
      Exit Sub
    End If
    Object1.TryLinkWith(Object2)
  End Sub

  ''' <summary>
  ''' Forwards the hover to the item's SubHitTest, then picks the cursor. A cell holding a web-link
  ''' value, with Ctrl not held, shows an IBeam when ShowRawWebLink is set, the default cursor when
  ''' RawValue is True, and a hand otherwise. Holding Ctrl over a link, or hovering anything else,
  ''' gives the default cursor.
  ''' </summary>
  Private Sub ProcessMouseOverItem(ByVal MouseLocation As Point)
    Dim Change2Hand As Boolean = False
    Dim MouseOverGridCell As VeltaNoGridCell = Nothing
    If MouseOverItem IsNot Nothing Then
      MouseOverItem.SubHitTest(MouseLocation, MouseActions.MouseOver, MouseButtons.None)
      MouseOverGridCell = TryCast(MouseOverItem, VeltaNoGridCell)
      If MouseOverGridCell IsNot Nothing Then
        If MouseOverGridCell.SourceVeltaNoValueHolder IsNot Nothing Then
          If MouseOverGridCell.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.WebLink And Not My.Computer.Keyboard.CtrlKeyDown Then
            Change2Hand = True
          End If
        End If
      End If
    End If
    Select Case Change2Hand
      Case True
        Select Case MouseOverGridCell.ShowRawWebLink
          Case True
            Me.Cursor = Cursors.IBeam
          Case Else
            Select Case MouseOverGridCell.RawValue
              Case True
                Me.Cursor = Cursors.Default
              Case Else
                Me.Cursor = Cursors.Hand
            End Select
        End Select
      Case Else
        Me.Cursor = Cursors.Default
    End Select
  End Sub

  ''' <summary>
  ''' Returns True only when a position line exists, the dragged item is a row header, and that
  ''' row's query runs its row-moving function successfully. DragDrop treats True as fully handled.
  ''' </summary>
  Private Function ExecuteMoveRowFunction() As Boolean
    If RowMovingPosition.PositionLine Is Nothing Then
      Return False
    End If
    Dim DraggedObject As VeltaNoGridRowHeader = TryCast(VeltaNoGlobalStuff.Session.DraggedGridItem, VeltaNoGridRowHeader)
    If DraggedObject Is Nothing Then
      Return False
    End If
    Return DraggedObject.ParentRow.ParentQuery.ExecuteRowMovingFunction(RowMovingPosition)
  End Function

  ''' <summary>
  ''' Holding Shift skips the whole step and leaves the session's last created object untouched.
  ''' With exactly one selected row, its direct sub-rows are searched, and a match is selected,
  ''' opened if needed and cleared from the session. Any other selection also clears it, while a row
  ''' with no matching sub-row keeps it.
  ''' </summary>
  Public Sub SelectLastCreatedObject()
    If My.Computer.Keyboard.ShiftKeyDown Then
      Exit Sub
    End If
    If VeltaNoGlobalStuff.Session.LastCreatedObject Is Nothing Then
      Exit Sub
    End If
    If ParentVeltaNoContainer.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count <> 1 Then
      VeltaNoGlobalStuff.Session.LastCreatedObject = Nothing
      Exit Sub
    End If
    Dim ParentRow As VeltaNoGridRow = TryCast(ParentVeltaNoContainer.ParentVeltaNoForm.SelectedVeltaNoUIItems(0), VeltaNoGridRow)
    If ParentRow Is Nothing Then
      VeltaNoGlobalStuff.Session.LastCreatedObject = Nothing
      Exit Sub
    End If
    For Each Query As VeltaNoGridRowExecutedQuery In ParentRow.ExecutedQueries
      For Each GridRow As VeltaNoGridRow In Query.Rows
        If GridRow.SourceVeltaNoObject Is VeltaNoGlobalStuff.Session.LastCreatedObject Then
          GridRow.Selected = True
          OpenViewIfRequired(GridRow)
          VeltaNoGlobalStuff.Session.LastCreatedObject = Nothing
          Exit Sub
        End If
      Next
    Next
  End Sub

  ''' <summary>
  ''' A view opens only when this tree sits in an editor form and the row's object is a
  ''' VeltaNoGraphicalObject.
  ''' </summary>
  Private Sub OpenViewIfRequired(ByVal GridRow As VeltaNoGridRow)
    If GetView Is Nothing Then
      Exit Sub
    End If
    If GetView.ParentVeltaNoEditorForm Is Nothing Then
      Exit Sub
    End If
    Dim GraphicalObject As VeltaNoGraphicalObject = TryCast(GridRow.SourceVeltaNoObject, VeltaNoGraphicalObject)
    If GraphicalObject IsNot Nothing Then
      GetView.ParentVeltaNoEditorForm.OpenView(GridRow)
    End If
  End Sub

  ''' <summary>
  ''' Scrolling belongs to the parent container. Wheel events and the synthetic events from
  ''' AutoScrollIfRequired are both passed up.
  ''' </summary>
  Public Sub ReactToMouseScroll(ByVal e As MouseEventArgs) Implements IVeltaNoScrollableControl.ReactToMouseScroll
    If ParentVeltaNoContainer IsNot Nothing Then
      ParentVeltaNoContainer.ReactToMouseScroll(e)
    End If
  End Sub

  Private Function GetAllCells() As List(Of VeltaNoGridCell)
    Dim Cells As New List(Of VeltaNoGridCell)
    Cells = RootRow.GetAllCells(Nothing)
    Return Cells
  End Function

  ''' <summary>
  ''' An empty list when there is no root query yet, so callers can loop without checking.
  ''' </summary>
  Private Function GetAllRows() As List(Of VeltaNoGridRow)
    If RootQuery Is Nothing Then
      Return New List(Of VeltaNoGridRow)
    Else
      Return RootQuery.GetAllRows(Nothing)
    End If
  End Function

  Public Sub ResetAllCellSizes()
    For Each Cell As VeltaNoGridCell In GetAllCells()
      Cell.ResizeCellIfNeeded()
    Next
  End Sub

  ''' <summary>
  ''' Objects without a row in this tree are skipped. The ribbon is refreshed once, after all
  ''' additions.
  ''' </summary>
  Public Sub MakeSureObjectsAreSelected(ByVal ObjectsToSelect As ElviNo.VeltaNoDictionary)
    For Each Obj As ElviNo.VeltaNoObject In ObjectsToSelect.List
      Dim Row As VeltaNoGridRow = RootRow.GetRowBySourceObject(Obj)
      If Row IsNot Nothing Then
        GetView.ParentVeltaNoForm.AddToSelectedItems(Row, True, True, False)
      End If
    Next
    GetView.ParentVeltaNoForm.SetRibbon()
  End Sub

  ''' <summary>
  ''' With rows selected, Up moves from the first selected row to its previous sibling and Down from
  ''' the last selected row to its next sibling, staying put at either end. With a cell selected,
  ''' movement depends on the layout. Any exception, such as an empty selection, is swallowed.
  ''' </summary>
  Public Sub TryApplyKeyPress(ByVal KeyCode As Keys)
    Try
      If IsSelectedObjectsTreeViewRow() Then
        Select Case KeyCode
          Case Keys.Up
            Dim MoveToRow As VeltaNoGridRow = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0), VeltaNoGridRow)
            If MoveToRow Is Nothing Then
              Exit Sub
            End If
            If MoveToRow.ParentQuery.Rows.IndexOf(MoveToRow) > 0 Then
              Dim TargetRow As VeltaNoGridRow = MoveToRow.ParentQuery.Rows(MoveToRow.ParentQuery.Rows.IndexOf(MoveToRow) - 1)
              TargetRow.Selected = True
            End If
          Case Keys.Down
            Dim MoveToRow As VeltaNoGridRow = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count - 1), VeltaNoGridRow)
            If MoveToRow Is Nothing Then
              Exit Sub
            End If
            If MoveToRow.ParentQuery.Rows.IndexOf(MoveToRow) < MoveToRow.ParentQuery.Rows.Count - 1 Then
              Dim TargetRow As VeltaNoGridRow = MoveToRow.ParentQuery.Rows(MoveToRow.ParentQuery.Rows.IndexOf(MoveToRow) + 1)
              TargetRow.Selected = True
            End If
        End Select
      End If
      If IsSelectedObjectsTreeViewCell() Then
        Dim MoveCell As VeltaNoGridCell = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0), VeltaNoGridCell)
        If MoveCell Is Nothing Then
          Exit Sub
        End If
        Select Case MoveCell.ParentRow.ParentQuery.RowDisplayType
          Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
            Select Case KeyCode
              Case Keys.Up
                ' In grid layout, Up and Down move within the same column's cells. Left and Right
                ' move to the previous or next displayed column, keeping the same cell index.
                If MoveCell.Column.Cells.IndexOf(MoveCell) > 0 Then
                  Dim TargetCell As VeltaNoGridCell = MoveCell.Column.Cells(MoveCell.Column.Cells.IndexOf(MoveCell) - 1)
                  TargetCell.Selected = True
                End If
              Case Keys.Down
                If MoveCell.Column.Cells.IndexOf(MoveCell) < MoveCell.Column.Cells.Count - 1 Then
                  Dim TargetCell As VeltaNoGridCell = MoveCell.Column.Cells(MoveCell.Column.Cells.IndexOf(MoveCell) + 1)
                  TargetCell.Selected = True
                End If
              Case Keys.Right
                Dim TargetColIndex As Integer = MoveCell.ParentRow.ParentQuery.GetNextDisplayedColumnIndex(MoveCell.Column.Index)
                If TargetColIndex = -1 Then
                  Exit Sub
                End If
                Dim TargetColumn As VeltaNoGridColumn = MoveCell.ParentRow.ParentQuery.GetColumnByIndex(TargetColIndex)
                Dim CellIndex As Integer = MoveCell.Column.Cells.IndexOf(MoveCell)
                ' A move happens only when the target column has a cell at the same index. For
                ' example, at index 2 a target column with 2 cells fails the test (1 >= 2), so the
                ' selection stays.
                If TargetColumn.Cells.Count - 1 >= CellIndex Then
                  Dim TargetCell As VeltaNoGridCell = TargetColumn.Cells(MoveCell.Column.Cells.IndexOf(MoveCell))
                  TargetCell.Selected = True
                End If
              Case Keys.Left
                Dim TargetColIndex As Integer = MoveCell.ParentRow.ParentQuery.GetPreviousDisplayedColumnIndex(MoveCell.Column.Index)
                If TargetColIndex = -1 Then
                  Exit Sub
                End If
                Dim TargetColumn As VeltaNoGridColumn = MoveCell.ParentRow.ParentQuery.GetColumnByIndex(TargetColIndex)
                Dim CellIndex As Integer = MoveCell.Column.Cells.IndexOf(MoveCell)
                If TargetColumn.Cells.Count - 1 >= CellIndex Then
                  Dim TargetCell As VeltaNoGridCell = TargetColumn.Cells(MoveCell.Column.Cells.IndexOf(MoveCell))
                  TargetCell.Selected = True
                End If
            End Select
          ' In tree-node layout the columns are stacked vertically, so Up and Down step to the
          ' previous or next displayed column. A result of -1 means there is no such column.
          Case VeltaNoGridRowExecutedQuery.RowDisplayTypes.TreeViewNode
            Select Case KeyCode
              Case Keys.Up
                Dim TargetColIndex As Integer = MoveCell.ParentRow.ParentQuery.GetPreviousDisplayedColumnIndex(MoveCell.Column.Index)
                If TargetColIndex = -1 Then
                  Exit Sub
                End If
                Dim TargetColumn As VeltaNoGridColumn = MoveCell.ParentRow.ParentQuery.GetColumnByIndex(TargetColIndex)
                Dim CellIndex As Integer = MoveCell.Column.Cells.IndexOf(MoveCell)
                If TargetColumn.Cells.Count - 1 >= CellIndex Then
                  Dim TargetCell As VeltaNoGridCell = TargetColumn.Cells(MoveCell.Column.Cells.IndexOf(MoveCell))
                  TargetCell.Selected = True
                End If
              Case Keys.Down
                Dim TargetColIndex As Integer = MoveCell.ParentRow.ParentQuery.GetNextDisplayedColumnIndex(MoveCell.Column.Index)
                If TargetColIndex = -1 Then
                  Exit Sub
                End If
                Dim TargetColumn As VeltaNoGridColumn = MoveCell.ParentRow.ParentQuery.GetColumnByIndex(TargetColIndex)
                Dim CellIndex As Integer = MoveCell.Column.Cells.IndexOf(MoveCell)
                If TargetColumn.Cells.Count - 1 >= CellIndex Then
                  Dim TargetCell As VeltaNoGridCell = TargetColumn.Cells(MoveCell.Column.Cells.IndexOf(MoveCell))
                  TargetCell.Selected = True
                End If
            End Select
        End Select
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Only the first selected item is checked. An empty selection makes the index lookup throw,
  ''' which is caught and turned into False. IsSelectedObjectsTreeViewCell below applies the same
  ''' rules to cells.
  ''' </summary>
  Private Function IsSelectedObjectsTreeViewRow() As Boolean
    Try
      If GetView Is Nothing OrElse GetView.ParentVeltaNoUI Is Nothing Then
        Return False
      ElseIf TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0), VeltaNoGridRow) Is Nothing Then
        Return False
      Else
        Return True
      End If
    Catch ex As Exception
    End Try
    Return False
  End Function

  Private Function IsSelectedObjectsTreeViewCell() As Boolean
    Try
      If GetView Is Nothing OrElse GetView.ParentVeltaNoUI Is Nothing Then
        Return False
      ElseIf TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0), VeltaNoGridCell) Is Nothing Then
        Return False
      Else
        Return True
      End If
    Catch ex As Exception
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Each row updates its cells for the changed class.
  ''' </summary>
  Public Sub UpdateAllWorkObjectPropertyDisplay(ByVal ModifiedClass As ElviNo.VeltaNoClass)
    For Each Row As VeltaNoGridRow In GetAllRows()
      Row.UpdateCellsAccordingToClass(ModifiedClass)
    Next
  End Sub
#End Region

  ''' <summary>
  ''' Captures the current look into a bitmap and shows it as the background. ThawControlDrawing
  ''' removes and disposes it again, so the two calls must be paired in that order.
  ''' </summary>
  Public Sub FreezeControlDrawing() Implements IVeltaNoScrollableControl.FreezeControlDrawing
    Dim NewImage As New Bitmap(Me.Width, Me.Height)
    Me.DrawToBitmap(NewImage, Me.DisplayRectangle)
    Me.BackgroundImageLayout = ImageLayout.None
    Me.BackgroundImage = NewImage
  End Sub

  ''' <summary>
  ''' Disposes whatever background image is set at that moment, including one installed by Draw.
  ''' </summary>
  Public Sub ThawControlDrawing() Implements IVeltaNoScrollableControl.ThawControlDrawing
    Dim OldImage As Image = Me.BackgroundImage
    Me.BackgroundImage = Nothing
    If OldImage IsNot Nothing Then
      OldImage.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' Set on MouseDown. SetAutoScrollDelta compares it with the drag position to ignore small
  ''' movements.
  ''' </summary>
  Private Property InitialCaptureMousePosition As Point

  ''' <summary>
  ''' Pointer position in client coordinates without VerticalOffSet, set in DragOver. This lets the
  ''' edge tests compare it directly with the control's Height.
  ''' </summary>
  Private Property CurrentAbsoluteMousePosition As Point

  ''' <summary>
  ''' Positive near the top and negative near the bottom. It is passed to the container as a wheel
  ''' delta.
  ''' </summary>
  Private Property AutoScrollDelta As Integer

  ''' <summary>
  ''' A Windows Forms timer, so Tick runs on the UI thread alongside the drag handlers.
  ''' </summary>
  Private WithEvents _ScrollTimer As New Timer

  Private ReadOnly Property ScrollTimer As Timer
    Get
      Return _ScrollTimer
    End Get
  End Property

  ''' <summary>
  ''' Stops auto-scroll when nothing is dragged, no drag is active, or the pointer has moved less
  ''' than 5 pixels vertically from MouseDown. For example, starting at y 200 and now at 197 gives
  ''' 3, so no scrolling. Within 30 pixels of the top the delta becomes +10, and within 30 pixels of
  ''' the bottom it becomes -10.
  ''' </summary>
  Private Sub SetAutoScrollDelta()
    If ElviNo.VeltaNoGlobalStuff.Session.DraggedGridItem Is Nothing Then
      AutoScrollDelta = 0
      ScrollTimer.Stop()
      Exit Sub
    End If
    If Not DragOccuring Then
      AutoScrollDelta = 0
      ScrollTimer.Stop()
      Exit Sub
    End If
    Dim DirectionValidationCheck As Integer = CurrentAbsoluteMousePosition.Y - InitialCaptureMousePosition.Y
    If Math.Abs(DirectionValidationCheck) < 5 Then
      AutoScrollDelta = 0
      ScrollTimer.Stop()
      Exit Sub
    End If
    Select Case True
      Case CurrentAbsoluteMousePosition.Y < 30
        AutoScrollDelta = 10
        If Not ScrollTimer.Enabled Then
          ScrollTimer.Start()
        End If
      ' For example, with Height 400 the bottom zone starts above 370, so y 380 scrolls with delta
      ' -10. In the middle zone the timer stops but the last delta is kept.
      Case CurrentAbsoluteMousePosition.Y > Me.Height - 30
        AutoScrollDelta = -10
        If Not ScrollTimer.Enabled Then
          ScrollTimer.Start()
        End If
      Case Else
        ScrollTimer.Stop()
    End Select
  End Sub


  ''' <summary>
  ''' Each tick builds a wheel event at the current screen mouse position, carrying AutoScrollDelta,
  ''' and sends it through ReactToMouseScroll. Once the drag has ended, the next tick stops the
  ''' timer and zeroes the delta.
  ''' </summary>
  Private Sub AutoScrollIfRequired()
    If Not DragOccuring OrElse AutoScrollDelta = 0 Then
      ScrollTimer.Stop()
      AutoScrollDelta = 0
    Else
      Dim ScrollEventArgs As New System.Windows.Forms.MouseEventArgs(MouseButtons.None, 0, Control.MousePosition.X, Control.MousePosition.Y, AutoScrollDelta)
      ReactToMouseScroll(ScrollEventArgs)
    End If
  End Sub

#Region "Events"
  ''' <summary>
  ''' GridClosing is set before the root query is removed. The editors, font, icon, tooltip, drag
  ''' pens and timer this control holds are then disposed.
  ''' </summary>
  Private Sub VeltaNoTreeView_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
    GridClosing = True
    RootQuery.Remove()
    _DropDown.Dispose()
    _ExecutedQueryFont.Dispose()
    _TextValueEditor.Dispose()
    _DropDownIcon.Dispose()
    _GridToolTip.Dispose()
    _StandardDragOverPen.Dispose()
    _DarkModeDragOverPen.Dispose()
    If _ScrollTimer IsNot Nothing Then
      _ScrollTimer.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' DoubleClick carries no location, so the last MouseOverPosition is reused; it already includes
  ''' VerticalOffSet. Like the other input handlers here, it does nothing while ThreadingInProcess
  ''' is set.
  ''' </summary>
  Private Sub VeltaNoTreeView_DoubleClick(sender As Object, e As System.EventArgs) Handles Me.DoubleClick
    If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess Then
      Exit Sub
    End If
    If MouseOverItem IsNot Nothing Then
      MouseOverItem.SubHitTest(MouseOverPosition, MouseActions.DoubleClick, MouseButtons.None)
    End If
  End Sub

  ''' <summary>
  ''' Clearing DragOccuring first stops the auto-scroll timer on its next tick. A successful row
  ''' move takes precedence and ends the drop. Otherwise the position line is reset, and a target
  ''' item is needed, with source objects on both the dragged item and the target.
  ''' </summary>
  Private Sub VeltaNoTreeView_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
    If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess Then
      Exit Sub
    End If
    DragOccuring = False
    If ExecuteMoveRowFunction() Then
      EraseDragedItemHighlight()
      RowMovingPosition.Reset()
      Exit Sub
    End If
    RowMovingPosition.Reset()
    If DraggedOverGridItem Is Nothing Then
      Exit Sub
    End If
    If VeltaNoGlobalStuff.Session.DraggedGridItem.SourceVeltaNoObject Is Nothing Or DraggedOverGridItem.SourceVeltaNoObject Is Nothing Then
      EraseDragedItemHighlight()
      Exit Sub
    End If
    ' Ctrl copies every selected item onto the clipboard and pastes onto the target: cells copy
    ' themselves and rows copy their source objects. Shift links work objects instead.
    VeltaNoGlobalStuff.Session.DraggedGridItem.SourceVeltaNoObject.InitialiseUserFunctionCall("VeltaNoTreeView_DragDrop", False)
    Select Case True
      Case My.Computer.Keyboard.CtrlKeyDown
        If VeltaNoGlobalStuff.Session.DraggedGridItem.CanPasteOn(DraggedOverGridItem) Then
          VeltaNoGlobalStuff.Session.ClipBoard.Clear()
          For Each Item As IVeltaNoUIItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim CellHolder As VeltaNoGridCell = TryCast(Item, VeltaNoGridCell)
            Dim RowHolder As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Select Case True
              Case CellHolder IsNot Nothing
                CellHolder.Copy()
              Case RowHolder IsNot Nothing
                RowHolder.SourceVeltaNoObject.Copy(False, True)
            End Select
          Next
          DraggedOverGridItem.Paste()
          VeltaNoGlobalStuff.Session.DraggedGridItem.SourceVeltaNoObject.CloseUserFunctionCall("DragDrop-Copy", False)
        End If
      Case My.Computer.Keyboard.ShiftKeyDown
        TryAndLinkDragDropItemsItems()
      ' A plain drop cuts and pastes. Each selected row's source object is cut until a selected
      ' cell is reached; that cell is cut and the loop ends. The clipboard is cleared both before
      ' and after the paste.
      Case Else
        If VeltaNoGlobalStuff.Session.DraggedGridItem.CanPasteOn(DraggedOverGridItem) Then
          VeltaNoGlobalStuff.Session.ClipBoard.Clear()
          For Each Item As IVeltaNoUIItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim SelectedRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Dim SelectedCell As VeltaNoGridCell = TryCast(Item, VeltaNoGridCell)
            If SelectedRow IsNot Nothing Then
              SelectedRow.SourceVeltaNoObject.Cut(False, True, True)
            End If
            If SelectedCell IsNot Nothing Then
              SelectedCell.Cut()
              Exit For
            End If
          Next
          DraggedOverGridItem.Paste()
          VeltaNoGlobalStuff.Session.CloseUserFunctionCall("DragDrop-Cut", True)
          VeltaNoGlobalStuff.Session.ClipBoard.Clear()
        End If
    End Select
    EraseDragedItemHighlight()
  End Sub

  ''' <summary>
  ''' DragEventArgs gives screen coordinates, so the control's screen origin is subtracted. For
  ''' example, origin (100,200), pointer (150,260) and offset 40 give MouseOverPosition (50,100) and
  ''' absolute position (50,60).
  ''' </summary>
  Private Sub VeltaNoTreeView_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
    If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess Then
      Exit Sub
    End If
    Dim ScreenLocation As Point = Me.PointToScreen(New Point(0, 0))
    MouseOverPosition = New Point(e.X - ScreenLocation.X, e.Y - ScreenLocation.Y + VerticalOffSet)
    DragOccuring = True
    CurrentAbsoluteMousePosition = New Point(e.X - ScreenLocation.X, e.Y - ScreenLocation.Y)
    SetAutoScrollDelta()
    If VeltaNoGlobalStuff.Session.DraggedGridItem Is Nothing Then
      e.Effect = DragDropEffects.None
      Exit Sub
    End If
    ' A row-moving position line, when one applies, overrides item targeting and allows the drop.
    If RowMovingPosition.Reset(MouseOverPosition) Then
      e.Effect = DragDropEffects.All
      Exit Sub
    End If
    DraggedOverGridItem = HitTest(MouseOverPosition)
    Dim DraggedObject As ElviNo.VeltaNoInterfaces.IVeltaNoValueHolder = TryCast(VeltaNoGlobalStuff.Session.DraggedGridItem.SourceVeltaNoObject, ElviNo.VeltaNoInterfaces.IVeltaNoValueHolder)
    Select Case True
      ' Dropping onto itself, or dragging a column, is refused and any highlight is cleared. A
      ' dragged value holder may drop only onto a value holder with the same ValueType. Any other
      ' dragged item may drop anywhere except onto a value holder, including empty space.
      Case DraggedOverGridItem Is VeltaNoGlobalStuff.Session.DraggedGridItem, VeltaNoGlobalStuff.Session.DraggedGridItem.GetType Is GetType(VeltaNoGridColumn)
        e.Effect = DragDropEffects.None
        Dim OldHoverOverItem As IVeltaNoTreeViewItem = DraggedOverGridItem
        DraggedOverGridItem = Nothing
        If OldHoverOverItem IsNot Nothing Then
          Me.Invalidate()
        End If
      Case DraggedObject IsNot Nothing
        If DraggedOverGridItem IsNot Nothing Then
          Dim DroppableOverObjectt As ElviNo.VeltaNoInterfaces.IVeltaNoValueHolder = TryCast(DraggedOverGridItem.SourceVeltaNoObject, ElviNo.VeltaNoInterfaces.IVeltaNoValueHolder)
          If DroppableOverObjectt IsNot Nothing Then
            If DroppableOverObjectt.ValueType = DraggedObject.ValueType Then
              e.Effect = DragDropEffects.All
            Else
              e.Effect = DragDropEffects.None
            End If
          Else
            e.Effect = DragDropEffects.None
          End If
        Else
          e.Effect = DragDropEffects.None
        End If
      Case DraggedObject Is Nothing
        If DraggedOverGridItem IsNot Nothing Then
          Dim DroppableObject As ElviNo.VeltaNoInterfaces.IVeltaNoValueHolder = TryCast(DraggedOverGridItem.SourceVeltaNoObject, ElviNo.VeltaNoInterfaces.IVeltaNoValueHolder)
          If DroppableObject IsNot Nothing Then
            e.Effect = DragDropEffects.None
          Else
            e.Effect = DragDropEffects.All
          End If
        Else
          e.Effect = DragDropEffects.All
        End If
      Case Else
        e.Effect = DragDropEffects.All
    End Select
  End Sub

  Private Sub VeltaNoTreeView_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
    If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess Then
      Exit Sub
    End If
    ' Records where the drag may start, for the 5-pixel check in SetAutoScrollDelta, and forwards
    ' the press in content coordinates.
    InitialCaptureMousePosition = e.Location
    If MouseOverItem IsNot Nothing Then
      Dim Location As Point = e.Location
      Location.Y += VerticalOffSet
      MouseOverItem.SubHitTest(Location, MouseActions.MouseDown, e.Button)
    End If
  End Sub

  ''' <summary>
  ''' Registers this control as the one under the mouse on the parent form.
  ''' </summary>
  Private Sub VeltaNoTreeView_MouseEnter(sender As Object, e As System.EventArgs) Handles Me.MouseEnter
    If ParentVeltaNoContainer IsNot Nothing AndAlso ParentVeltaNoContainer.ParentVeltaNoForm IsNot Nothing Then
      ParentVeltaNoContainer.ParentVeltaNoForm.ControlUnderMouse = Me
    End If
  End Sub

  ''' <summary>
  ''' MouseLeave clears the registration only if this control still holds it, so another control
  ''' that has already registered is not overwritten.
  ''' </summary>
  Private Sub VeltaNoTreeView_MouseLeave(sender As Object, e As System.EventArgs) Handles Me.MouseLeave
    MouseOverItem = Nothing
    If ParentVeltaNoContainer IsNot Nothing AndAlso ParentVeltaNoContainer.ParentVeltaNoForm IsNot Nothing AndAlso ParentVeltaNoContainer.ParentVeltaNoForm.ControlUnderMouse Is Me Then
      ParentVeltaNoContainer.ParentVeltaNoForm.ControlUnderMouse = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Hit-testing happens in content coordinates and the whole control repaints on every move. While
  ''' the mouse is captured with a button held, the hovered item becomes the session's dragged item
  ''' and DoDragDrop runs. A drop that ends with no effect clears the highlight.
  ''' </summary>
  Private Sub VeltaNoTreeView_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
    If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess Then
      Exit Sub
    End If
    MouseOverPosition = New Point(e.Location.X, e.Location.Y + VerticalOffSet)
    MouseOverItem = HitTest(MouseOverPosition)
    If MouseOverItem IsNot Nothing Then
      ProcessMouseOverItem(MouseOverPosition)
    End If
    Me.Invalidate()
    If Me.Capture Then
      VeltaNoGlobalStuff.Session.DraggedGridItem = MouseOverItem
      If VeltaNoGlobalStuff.Session.DraggedGridItem IsNot Nothing Then
        If Me.DoDragDrop(VeltaNoGlobalStuff.Session.DraggedGridItem, DragDropEffects.All) = DragDropEffects.None Then
          EraseDragedItemHighlight()
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Paints in layers: rows, selection, hover, then the drag-over highlight when the dragged item
  ''' can paste there or Shift is held (matching the Shift-link drop), and the row-moving line last
  ''' so it sits on top. Exceptions are swallowed.
  ''' </summary>
  Private Sub VeltaNoTreeView_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
    If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess Then
      Exit Sub
    End If
    Try
      If Me.BackColor <> BackGroundColor Then
        Me.BackColor = BackGroundColor
      End If
      Draw(e.Graphics)
      DrawSelection(e.Graphics)
      If MouseOverItem IsNot Nothing Then
        MouseOverItem.DrawMouseOver(e.Graphics)
      End If
      If DraggedOverGridItem IsNot Nothing AndAlso VeltaNoGlobalStuff.Session.DraggedGridItem IsNot Nothing Then
        If VeltaNoGlobalStuff.Session.DraggedGridItem.CanPasteOn(DraggedOverGridItem) Or My.Computer.Keyboard.ShiftKeyDown Then
          DraggedOverGridItem.DrawDraggedOver(e.Graphics)
        End If
      End If
      RowMovingPosition.DrawPositionLine(e.Graphics)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' A size change resizes the container around the content and lets the form fit its main view
  ''' width to this tree.
  ''' </summary>
  Private Sub VeltaNoTreeView_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged
    If ParentVeltaNoContainer IsNot Nothing Then
      SizeControlBasedOnContent(ParentVeltaNoContainer, False)
      Dim TestView As VeltaNoView = GetView
      If TestView IsNot Nothing Then
        If TestView.ParentVeltaNoForm IsNot Nothing Then
          TestView.ParentVeltaNoForm.SizeMainViewWidthAccordingToTreeView(Me)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Clears the close-button hover flag, so the button does not appear hovered when the tree is
  ''' shown again.
  ''' </summary>
  Private Sub VeltaNoTreeView_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged
    If RootRow IsNot Nothing Then
      RootRow.RowHeader.MouseOverCloseButton = False
    End If
  End Sub

  Private Sub VeltaNoTreeView_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
    If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess Then
      Exit Sub
    End If
    ' Ending the drag flag here makes the next timer tick stop auto-scrolling.
    DragOccuring = False
    If MouseOverItem IsNot Nothing Then
      Dim Location As Point = e.Location
      Location.Y += VerticalOffSet
      MouseOverItem.SubHitTest(Location, MouseActions.MouseUp, e.Button)
    End If
  End Sub
#End Region

  Public Enum ClearSelectionOptions
    RowsOnly
    CellsOnly
    RowsAndCells
  End Enum

  ''' <summary>
  ''' Fires every 100 milliseconds while started by SetAutoScrollDelta.
  ''' </summary>
  Private Sub _ScrollTimer_Tick(sender As Object, e As System.EventArgs) Handles _ScrollTimer.Tick
    AutoScrollIfRequired()
  End Sub
End Class
