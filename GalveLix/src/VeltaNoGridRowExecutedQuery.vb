' Shows one executed explorer query under a parent grid row: it runs the query against that row's
' object, keeps the result, and lays out one child row per result object, either as an indented
' tree branch or as a grid with named columns. Positions are computed lazily from the parent row,
' from sibling queries and from the last child row, and are cached until ResetPositions clears
' them. Column layout and sort state are read from the query's saved settings when the query is
' built, and written back whenever columns or sorting change. A requeried result flows in through
' QueryResultRequeried, which reconciles the existing rows with the new result list rather than
' rebuilding them.
Imports RalraRia
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Implements the tree-view item, executed-query and result-carrier contracts, so the tree view can
''' position it, draw it and hit-test it, and the query result can push fresh results into it.
''' </summary>
Public Class VeltaNoGridRowExecutedQuery
    Implements IVeltaNoTreeViewItem, IVeltaNoGridRowExecutedQuery, IVeltaNoQueryResultCarrier

    ''' <summary>
    ''' How the child rows are presented: as an indented tree branch, or as a grid with column
    ''' headers drawn by DrawColumns.
    ''' </summary>
    Public Enum RowDisplayTypes
        TreeViewNode = 0
        GridRow = 1
    End Enum

#Region "Constructors"

    ''' <summary>
    ''' Order matters here. _ParentRow must be set before SourceVeltaNoObject is read for the
    ''' result owner, and the result must be set before CreateColumnsBasedOnQuerySettings, which
    ''' sorts QueryResult.
    ''' </summary>
    Public Sub New(ByVal ParentRow As VeltaNoGridRow, ByVal SourceQuery As VeltaNoExplorerQuery)
        ' The query is inserted at index 0, so the newest query executed on a row comes first in
        ' ExecutedQueries. Top depends on this order, because each query stacks below the one
        ' before it in that list.
        _ParentRow = ParentRow
        Me.ParentRow.ExecutedQueries.Insert(0, Me)
        _SourceQuery = SourceQuery

        ' A blank result is created and given its owner before execution, so ExecuteQuery receives
        ' a result that is already bound to the row's object. The result it returns becomes the
        ' single entry in QueryResults.
        Dim QueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()
        QueryResult.Owner = SourceVeltaNoObject
        QueryResult = Me.ParentRow.SourceVeltaNoObject.ExecuteQuery(Me.SourceQuery.Query, QueryResult)
        SetQueryResults(QueryResult)

        ' The label height plus 2 pixels is measured through the owning form when there is one,
        ' and through the shared tool otherwise, so that measurement works in containers that have
        ' no form.
        If ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing Then
            _Height = VeltaNoCommonControlTools.MeasureText(Me.SourceQuery.DisplayedLabel(False), Font).Height + 2
        Else
            _Height = ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText(Me.SourceQuery.DisplayedLabel(False), Font).Height + 2
        End If

        ' Saved column settings are applied here, after the result exists, because this step may
        ' sort QueryResult and assign SortColumn.
        CreateColumnsBasedOnQuerySettings()

        ' A grid display overrides tree expansion. For a tree, ExpandTree first sets
        ' HasBeenDisplayed, which builds the child rows, and only then expands them.
        If SourceQuery.ShowAsGrid = True Then
            Me.RowDisplayType = RowDisplayTypes.GridRow
        Else
            If Me.SourceQuery.ExpandTree = True Then Me.HasBeenDisplayed = True : ExpandTree()
        End If

    End Sub

    ''' <summary>
    ''' Root constructor. The tree view is stored directly, because a root query has no parent row
    ''' to walk up through. The first row is built with this query as its parent query and is not
    ''' kept in any field here.
    ''' </summary>
    Public Sub New(ByVal ParentGrid As VeltaNoTreeView, ByVal RootObject As ElviNo.VeltaNoObject, ByVal Optional InitialQuery As ElviNo.VeltaNoExplorerQuery = Nothing)

        _ParentTreeView = ParentGrid
        _IsRootQuery = True
        Dim FirstRow As New VeltaNoGridRow(Me, RootObject, InitialQuery, -1, True)

    End Sub

#End Region

    Public ReadOnly Property IsRootQuery() As Boolean Implements IVeltaNoGridRowExecutedQuery.IsRootQuery
        Get
            Return _IsRootQuery
        End Get
    End Property

    Private _IsRootQuery As Boolean
    Private _ParentTreeView As VeltaNoTreeView
    Private _Height As Integer

    ''' <summary>
    ''' A root query returns its stored tree view. Any other query climbs parent row, then parent
    ''' query, recursively until it reaches a query that holds the tree view, and returns Nothing if
    ''' any link is missing.
    ''' </summary>
    Public ReadOnly Property ParentTreeView() As VeltaNoTreeView
        Get
            If _ParentTreeView IsNot Nothing Then Return _ParentTreeView

            Select Case True
                Case ParentRow Is Nothing : Return Nothing
                Case ParentRow.ParentQuery Is Nothing : Return Nothing
                Case ParentRow.ParentQuery.ParentTreeView Is Nothing : Return Nothing
                Case Else : Return ParentRow.ParentQuery.ParentTreeView
            End Select
        End Get
    End Property

#Region "Source"

    Public ReadOnly Property ParentRow() As VeltaNoGridRow
        Get
            Return _ParentRow
        End Get
    End Property

    Private _ParentRow As VeltaNoGridRow

    ''' <summary>
    ''' Comes from the parent row, so a root query, or a query that has been removed, returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property SourceVeltaNoObject() As ElviNo.VeltaNoObject Implements IVeltaNoGridRowExecutedQuery.SourceVeltaNoObject, IVeltaNoUIItem.SourceVeltaNoObject
        Get
            If ParentRow Is Nothing Then Return Nothing
            Return ParentRow.SourceVeltaNoObject
        End Get
    End Property

    Public ReadOnly Property SourceQuery() As ElviNo.VeltaNoExplorerQuery Implements IVeltaNoGridRowExecutedQuery.SourceQuery
        Get
            Return _SourceQuery
        End Get
    End Property

    Private _SourceQuery As ElviNo.VeltaNoExplorerQuery

    ''' <summary>
    ''' Only the first entry of QueryResults is used. SetQueryResults keeps that list at a single
    ''' result in the single-argument form.
    ''' </summary>
    Public ReadOnly Property QueryResult() As VeltaNoQueryResult Implements IVeltaNoGridRowExecutedQuery.QueryResult
        Get
            If QueryResults.Count > 0 Then
                Return QueryResults(0)
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region "DisplayArea"

#Region "Left"

    ''' <summary>
    ''' Cached after the first computation. A query embedded under the parent query's child column
    ''' aligns with that column's Left; otherwise it aligns with its parent row. With no parent row
    ''' the result is 0, and the flag is left for FreezeCalculatedPositions to set.
    ''' </summary>
    ReadOnly Property Left() As Integer Implements IVeltaNoGridRowExecutedQuery.Left, IVeltaNoTreeViewItem.Left
        Get
            If _LeftCalculated Then Return _CalculatedLeft

            If ParentRow Is Nothing Then

                _CalculatedLeft = 0
                Return 0

            Else

                Dim CalculatedLeft As Integer

                Select Case True
                    ' An associated child column on the parent query means this query's rows sit
                    ' inside that column, so the column's left edge replaces the row indent.
                    Case ParentRow.ParentQuery.AssociatedChildColumn IsNot Nothing : CalculatedLeft = ParentRow.ParentQuery.AssociatedChildColumn.Left

                    Case Else : CalculatedLeft = ParentRow.Left
                End Select

                _CalculatedLeft = CalculatedLeft
                _LeftCalculated = True

                Return CalculatedLeft

            End If

        End Get

    End Property

    Private _LeftCalculated As Boolean = False
    Private _CalculatedLeft As Integer

#End Region

#Region "Top"

    ''' <summary>
    ''' Cached like Left. Returns the y coordinate where this query starts, worked out from fields,
    ''' sibling queries or the previous row of the enclosing grid.
    ''' </summary>
    ReadOnly Property Top() As Integer Implements IVeltaNoGridRowExecutedQuery.Top, IVeltaNoTreeViewItem.Top
        Get
            If _TopCalculated Then Return _CalculatedTop

            Dim CalculatedTop As Integer
            Select Case True
                ' With fields collapsed, the position comes from the previous sibling query, or
                ' from the parent row for the first query.
                Case Me.ParentRow.FieldsExpanded = False
                    Dim ParentRowExecutedQueryIndex As Integer = Me.ParentRow.ExecutedQueries.IndexOf(Me)

                    Select Case True
                        ' The first query of a row that is embedded in a grid column starts 2
                        ' pixels below the column top when the parent row is that grid's first
                        ' row; otherwise it starts at the bottom of the previous row in the parent
                        ' query. Example: a parent row at index 3 starts at the Bottom of row 2.
                        Case ParentRowExecutedQueryIndex = 0
                            Select Case True
                                Case AssociatedParentColumn IsNot Nothing
                                    If ParentRow.ParentQuery.Rows.IndexOf(ParentRow) = 0 Then
                                        CalculatedTop = AssociatedParentColumn.Top + 2
                                    Else
                                        CalculatedTop = ParentRow.ParentQuery.Rows(ParentRow.ParentQuery.Rows.IndexOf(ParentRow) - 1).Bottom
                                    End If
                                Case Else : CalculatedTop = ParentRow.Bottom
                            End Select

                        ' Later queries start below the deepest descendant of the previous query's
                        ' last row, with 15 more pixels in grid mode to leave room for the header.
                        ' If the previous query has no rows, the start is its own Bottom.
                        Case Else : Dim PreviousExecutedQuery As VeltaNoGridRowExecutedQuery = Me.ParentRow.ExecutedQueries(ParentRowExecutedQueryIndex - 1)
                            If PreviousExecutedQuery.Rows.Count = 0 Then
                                CalculatedTop = PreviousExecutedQuery.Bottom
                            Else
                                CalculatedTop = PreviousExecutedQuery.Rows(PreviousExecutedQuery.Rows.Count - 1).LowestDecendentBottomValue
                                If Me.RowDisplayType = RowDisplayTypes.GridRow Then CalculatedTop += 15
                            End If
                    End Select

                ' With fields expanded, the query starts under the last field cell, or under the
                ' row itself when there are no cells. That early Return does not cache the value.
                Case Me.ParentRow.FieldsExpanded = True
                    If Me.ParentRow.Cells.Count = 0 Then Return Me.ParentRow.Bottom

                    CalculatedTop = ParentRow.Cells(ParentRow.Cells.Count - 1).Bottom

            End Select

            _CalculatedTop = CalculatedTop
            _TopCalculated = True

            Return CalculatedTop

        End Get

    End Property

    Private _TopCalculated As Boolean = False
    Private _CalculatedTop As Integer

#End Region

#Region "Width"

    ''' <summary>
    ''' The width is always the tree view's row indent, which is the strip holding the vertical line
    ''' or the arrows. The setter ignores its value.
    ''' </summary>
    Property Width() As Integer Implements IVeltaNoGridRowExecutedQuery.Width, IVeltaNoTreeViewItem.Width
        Get
            If _WidthCalculated Then Return _CalculatedWidth

            Dim CalculatedWidth As Integer = ParentTreeView.RowIndentValue

            _CalculatedWidth = CalculatedWidth
            _WidthCalculated = True

            Return CalculatedWidth

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    ReadOnly Property Right() As Integer Implements IVeltaNoGridRowExecutedQuery.Right, IVeltaNoTreeViewItem.Right
        Get

            Return Left + Width
        End Get
    End Property

    Private _WidthCalculated As Boolean = False
    Private _CalculatedWidth As Integer

#End Region

#Region "Height"

    ''' <summary>
    ''' Spans from Top to the last row's Bottom plus a 10-pixel margin. Example: Top 100 and last
    ''' row Bottom 180 give 90. With no rows the result is 0 and is not flagged as cached. The
    ''' setter ignores its value.
    ''' </summary>
    Property Height() As Integer Implements IVeltaNoGridRowExecutedQuery.Height, IVeltaNoTreeViewItem.Height
        Get
            If _HeightCalculated Then Return _CalculatedHeight

            If Me.Rows.Count = 0 Then

                _CalculatedHeight = 0
                Return 0

            Else

                ' Rows are assumed to be in display order, so the last row has the greatest
                ' Bottom.
                Dim CalculatedHeight As Integer = Me.Rows(Me.Rows.Count - 1).Bottom - Me.Top + 10

                _CalculatedHeight = CalculatedHeight
                _HeightCalculated = True

                Return CalculatedHeight

            End If

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Private _HeightCalculated As Boolean = False
    Private _CalculatedHeight As Integer

    ReadOnly Property Bottom() As Integer Implements IVeltaNoGridRowExecutedQuery.Bottom, IVeltaNoTreeViewItem.Bottom
        Get

            Return Me.Top + Me.Height
        End Get
    End Property

    Private ReadOnly Property HalfHeight() As Integer
        Get
            ' CInt rounds halves to even, so a height of 25 gives 12 and a height of 27 gives 14.
            Return CInt(Me.Height / 2)
        End Get
    End Property

#End Region

#End Region

    Private ReadOnly Property Font() As System.Drawing.Font
        Get
            Return ParentTreeView.ExecutedQueryFont
        End Get
    End Property

#Region "Regions"

    ''' <summary>
    ''' True when any other query of the same parent row is currently shown as a grid. The self
    ''' entry is matched by the empty first case and skipped.
    ''' </summary>
    Private ReadOnly Property SiblingQueryExpandedToGrid() As Boolean
        Get

            For Each Query As VeltaNoGridRowExecutedQuery In ParentRow.ExecutedQueries

                Select Case True

                    Case Query Is Me
                    Case Query.RowDisplayType = RowDisplayTypes.GridRow

                        Return True

                End Select

            Next

            Return False

        End Get
    End Property

    ''' <summary>
    ''' Switching to a grid is only allowed when nothing below is open: the parent row's fields must
    ''' be collapsed, and no own row may have sub-rows or fields expanded. A query with no rows can
    ''' always switch.
    ''' </summary>
    Private ReadOnly Property CanExpandToGrid() As Boolean
        Get

            If ParentRow.FieldsExpanded = True Then Return False

            For Each Row As VeltaNoGridRow In Me.Rows

                Select Case True

                    Case Row.SubRowsExpanded = True, Row.FieldsExpanded = True

                        Return False

                End Select

            Next

            Return True

        End Get
    End Property

    ''' <summary>
    ''' Builds two chevrons 3 pixels apart, centred vertically on the query. In tree mode the tip is
    ''' at Left+15 and the ends at Left+10; in grid mode the tip is at Left+10 and the ends at
    ''' Left+15, so the chevrons point the other way. Example: Left 40, Top 100, Height 40 gives a
    ''' centre of 120 and ends at 115 and 125.
    ''' </summary>
    Private ReadOnly Property ArrowsPath() As GraphicsPath
        Get

            Dim Arrows As New GraphicsPath
            Dim RightValue As Integer
            Dim LeftValue As Integer

            Dim Center As Integer = Me.Top + CInt(Me.Height / 2)
            Dim UpperTop As Integer = Center - 5
            Dim LowerTop As Integer = Center + 5

            Select Case True
                ' When a grid switch is not possible, an empty path is returned, so DrawPath draws
                ' nothing.
                Case Not CanExpandToGrid : Return New GraphicsPath
                Case Me.RowDisplayType = RowDisplayTypes.TreeViewNode : RightValue = Left + 10 : LeftValue = RightValue + 5
                Case Me.RowDisplayType = RowDisplayTypes.GridRow : RightValue = Left + 15 : LeftValue = RightValue - 5
            End Select

            Dim OuterRightValue As Integer = RightValue + 3
            Dim OuterLeftValue As Integer = LeftValue + 3

            Dim UpVector1 As New Point(RightValue, UpperTop)
            Dim Center1 As New Point(LeftValue, Center)
            Dim DownVector1 As New Point(RightValue, LowerTop)

            Arrows.AddLine(UpVector1, Center1)
            Arrows.AddLine(Center1, DownVector1)
            ' StartFigure keeps the second chevron from being joined to the first by a connecting
            ' line.
            Arrows.StartFigure()

            Dim UpVector2 As New Point(OuterRightValue, UpperTop)
            Dim Center2 As New Point(OuterLeftValue, Center)
            Dim DownVector2 As New Point(OuterRightValue, LowerTop)

            Arrows.AddLine(UpVector2, Center2)
            Arrows.AddLine(Center2, DownVector2)

            Return Arrows

        End Get

    End Property

    ''' <summary>
    ''' An 8×10 rectangle inset 13 pixels from the right edge and 3 pixels from the top.
    ''' </summary>
    Private ReadOnly Property GridExpandIconRectangle() As Rectangle
        Get

            Dim GridExpandIconArea As New Rectangle
            GridExpandIconArea.X = Me.Right - 13
            GridExpandIconArea.Y = Me.Top + 3
            GridExpandIconArea.Width = 8
            GridExpandIconArea.Height = 10

            Return GridExpandIconArea

        End Get
    End Property

#End Region

    Private _DisplayedArea As New Rectangle

    ''' <summary>
    ''' If any of the four cached values is missing, all of them are computed and frozen together.
    ''' After that the rectangle reflects the caches until ResetPositions runs.
    ''' </summary>
    Public ReadOnly Property DisplayedArea() As Rectangle Implements IVeltaNoGridRowExecutedQuery.DisplayedArea
        Get

            If Not _LeftCalculated OrElse Not _TopCalculated OrElse Not _WidthCalculated OrElse Not _HeightCalculated Then CalculateArea()

            _DisplayedArea.X = Left
            _DisplayedArea.Y = Top
            _DisplayedArea.Width = Width
            _DisplayedArea.Height = Height

            Return _DisplayedArea

        End Get

    End Property

    Private _RowDisplayType As RowDisplayTypes = RowDisplayTypes.TreeViewNode

    ''' <summary>
    ''' Any query embedded in a parent column reports GridRow whatever value was stored. The stored
    ''' value only matters for free-standing queries.
    ''' </summary>
    Public Property RowDisplayType() As VeltaNoGridRowExecutedQuery.RowDisplayTypes
        Get
            Select Case True
                Case AssociatedParentColumn IsNot Nothing : Return RowDisplayTypes.GridRow
                Case Else : Return _RowDisplayType
            End Select
        End Get
        Set(ByVal value As VeltaNoGridRowExecutedQuery.RowDisplayTypes)
            _RowDisplayType = value
        End Set
    End Property

    Private _RowHeaderWidth As Integer
    Public Property RowHeaderWidth() As Integer Implements IVeltaNoGridRowExecutedQuery.RowHeaderWidth
        Get
            Return _RowHeaderWidth
        End Get
        Set(ByVal value As Integer)
            _RowHeaderWidth = value
        End Set
    End Property

    ReadOnly Property LastCreatedColumn() As VeltaNoGridColumn
        Get
            Return _LastCreatedColumn
        End Get
    End Property

    Private _LastCreatedColumn As VeltaNoGridColumn

    Public ReadOnly Property Rows() As System.Collections.Generic.List(Of VeltaNoGridRow)
        Get
            Return _Rows
        End Get
    End Property

    Private _Rows As New List(Of VeltaNoGridRow)

    Public Property Columns() As System.Collections.Generic.Dictionary(Of String, VeltaNoGridColumn)
        Get
            Return _Columns
        End Get
        Set(ByVal value As System.Collections.Generic.Dictionary(Of String, VeltaNoGridColumn))
            _Columns = value
        End Set
    End Property

    ''' <summary>
    ''' Keyed by column name. GetOrCreateColumn can replace this dictionary with a sibling query's
    ''' instance, so several queries may then share one dictionary object.
    ''' </summary>
    Private _Columns As New Dictionary(Of String, VeltaNoGridColumn)

    Public Property Selected() As Boolean Implements IVeltaNoTreeViewItem.Selected
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' True when some other selected item shows the same source object, so this query is
    ''' highlighted indirectly. Returns False without a view.
    ''' </summary>
    Public Property SelectedIndirect() As Boolean Implements IVeltaNoTreeViewItem.SelectedIndirect
        Get
            If GetView Is Nothing Then Return False
            For Each Item As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                Select Case True
                    Case Item Is Me
                    Case Item.SourceVeltaNoObject Is Me.SourceVeltaNoObject : Return True
                End Select
            Next

            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ReadOnly Property GraphicsOwnerControl() As Control Implements IVeltaNoTreeViewItem.GraphicsOwnerControl
        Get
            Return ParentTreeView
        End Get
    End Property

    Public Property SelectedBackColor() As System.Drawing.Color Implements IVeltaNoTreeViewItem.SelectedBackColor
        Get
            Return Color.Empty
        End Get
        Set(ByVal value As System.Drawing.Color)

        End Set
    End Property

    Private _MouseOver As Boolean

    Public Property MouseOver() As Boolean Implements IVeltaNoTreeViewItem.MouseOver
        Get
            Return _MouseOver
        End Get
        Set(ByVal value As Boolean)
            _MouseOver = value
        End Set
    End Property

    Private _IndirectMouseOver As Boolean

    Public Property IndirectMouseOver() As Boolean Implements IVeltaNoTreeViewItem.IndirectMouseOver
        Get
            Return _IndirectMouseOver
        End Get
        Set(ByVal value As Boolean)
            ' The view is invalidated only when the value actually changes, which avoids repaints
            ' on repeated mouse moves.
            If value = _IndirectMouseOver Then Exit Property

            _IndirectMouseOver = value
            GetView.Invalidate()

        End Set
    End Property

    Private _MouseOverBackColor As System.Drawing.Color = Color.LightGray

    Public Property MouseOverBackColor() As System.Drawing.Color Implements IVeltaNoTreeViewItem.MouseOverBackColor
        Get
            Return _MouseOverBackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            _MouseOverBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Delegates to the shared display tool, which receives this query to work out its region.
    ''' </summary>
    ReadOnly Property ItemRegion() As System.Drawing.Region Implements IVeltaNoTreeViewItem.ItemRegion
        Get
            Return VeltaNoControlDisplayTools.GetGridItemRegion(Me)
        End Get
    End Property

    Public ReadOnly Property SelectableArea() As System.Drawing.Rectangle Implements IVeltaNoTreeViewItem.SelectableArea
        Get
            Return DisplayedArea
        End Get
    End Property

    Public ReadOnly Property HighlightedArea() As System.Drawing.Rectangle Implements IVeltaNoGridRowExecutedQuery.HighlightedArea, IVeltaNoTreeViewItem.HighlightedArea
        Get
            Return DisplayedArea
        End Get
    End Property

    Private _WidestTextColumn As Integer

    Public ReadOnly Property WidestTextColumn() As Integer Implements IVeltaNoGridRowExecutedQuery.WidestTextColumn
        Get
            Return _WidestTextColumn
        End Get
    End Property

    ''' <summary>
    ''' Child rows are built lazily, the first time the query is marked displayed.
    ''' </summary>
    Private _HasBeenDisplayed As Boolean = False

    Public Property HasBeenDisplayed() As Boolean Implements IVeltaNoGridRowExecutedQuery.HasBeenDisplayed
        Get
            Return _HasBeenDisplayed
        End Get
        Set(ByVal value As Boolean)
            ' Setting the same value is ignored. Any change of value rebuilds child rows from the
            ' current result list.
            If value = _HasBeenDisplayed Then Exit Property

            ' The first item to start an update claims BeingUpdatedBy. Nested updates then skip
            ' their own ResetDisplay, and only the claimant resets the display once at the end.
            If ParentTreeView.BeingUpdatedBy Is Nothing Then ParentTreeView.BeingUpdatedBy = Me

            _HasBeenDisplayed = value

            For Each SourceObject As ElviNo.VeltaNoObject In QueryResult.ResultList

                Dim SourceGraphicalObject As ElviNo.VeltaNoGraphicalObject = TryCast(SourceObject, ElviNo.VeltaNoGraphicalObject)

                Select Case True

                    ' A row is created for every result object that is Displayed, and for every
                    ' graphical object regardless of its Displayed flag. Each new row receives
                    ' SecondaryQuery as its initial query.
                    Case SourceObject.Displayed, SourceGraphicalObject IsNot Nothing

                        Dim SubRow As New VeltaNoGridRow(Me, SourceObject, SecondaryQuery, -1, False)

                End Select

            Next

            ' Columns created during row construction that ended up with no cells are dropped,
            ' unless they are inclusive.
            RemoveEmptyColumns()

            If ParentTreeView.BeingUpdatedBy Is Me Then
                ParentTreeView.BeingUpdatedBy = Nothing
                ParentTreeView.ResetDisplay(False)
            End If

        End Set
    End Property

#Region "FartherestStuff"

    Private _FarthestColumn As VeltaNoGridColumn

    ''' <summary>
    ''' Queries that share a parent column share one farthest column through the first query of that
    ''' column, so all of them draw the visibility icon at the same place. Otherwise the column is
    ''' recomputed when none is set or the stored one is hidden.
    ''' </summary>
    Public Property FarthestColumn() As VeltaNoGridColumn
        Get

            Select Case True
                Case AssociatedParentColumn IsNot Nothing AndAlso AssociatedParentColumn.IncludedQueries(0) IsNot Me : Return AssociatedParentColumn.IncludedQueries(0).FarthestColumn

                Case _FarthestColumn Is Nothing OrElse _FarthestColumn.Hidden
                    _FarthestColumn = GetFarthestShownColumn()

            End Select

            Return _FarthestColumn

        End Get
        Set(ByVal value As VeltaNoGridColumn)

            Select Case True
                ' The same delegation applies on write, so setting the value on any sibling query
                ' updates the first query's field.
                Case AssociatedParentColumn IsNot Nothing AndAlso AssociatedParentColumn.IncludedQueries(0) IsNot Me : AssociatedParentColumn.IncludedQueries(0).FarthestColumn = value

                Case Else : _FarthestColumn = value

            End Select

        End Set

    End Property

#End Region

    Private _LastRefreshTime As DateTime

    Public Property LastRefreshTime() As DateTime Implements IVeltaNoGridRowExecutedQuery.LastRefreshTime
        Get
            Return _LastRefreshTime
        End Get
        Set(ByVal value As DateTime)
            _LastRefreshTime = value
        End Set
    End Property

    Private _LastUpdateRowTime As DateTime
    Public Property LastUpdateRowTime() As DateTime Implements IVeltaNoGridRowExecutedQuery.LastUpdateRowTime
        Get
            Return _LastUpdateRowTime
        End Get
        Set(ByVal value As DateTime)
            _LastUpdateRowTime = value
        End Set
    End Property

    Private _SortColumn As VeltaNoGridColumn

    ''' <summary>
    ''' Choosing a new column sorts by its sorting query. Choosing the current column again re-sorts
    ''' while the result is ascending, and otherwise clears the sort, refreshes the result and
    ''' restores the unsorted order. Clearing to Nothing only resets the sort if a column had been
    ''' set. Every assignment then saves the grid layout.
    ''' </summary>
    Public Property SortColumn() As VeltaNoGridColumn
        Get
            Return _SortColumn
        End Get
        Set(ByVal value As VeltaNoGridColumn)

            Dim PreviousColumn As VeltaNoGridColumn = _SortColumn
            _SortColumn = value

            Select Case True

                Case _SortColumn Is Nothing
                    If PreviousColumn IsNot Nothing Then
                        QueryResult.SortingQuery = ""
                        QueryResult.SortResultList("", False)

                    End If

                Case _SortColumn IsNot PreviousColumn
                    QueryResult.SortResultList(_SortColumn.SortingQuery, False)

                Case _SortColumn Is PreviousColumn
                    If QueryResult.SortAscending = True Then
                        QueryResult.SortResultList(_SortColumn.SortingQuery, False)
                    Else
                        ' The field is cleared before the result is refreshed, so SortColumn
                        ' already reads Nothing while the result reverts.
                        _SortColumn = Nothing
                        QueryResult.SortingQuery = ""
                        QueryResult.Refresh()
                        QueryResult.SortResultList("", False)
                    End If

            End Select

            SaveCurrentGridDisplayInQuery()

        End Set

    End Property

    ''' <summary>
    ''' A 16-pixel-wide area placed 2 pixels right of the farthest column, inset 2 pixels vertically
    ''' within its header. Example: column Right 300, header Top 50, header Height 20 gives (302,
    ''' 52, 16, 16).
    ''' </summary>
    Private ReadOnly Property VisibilityIconArea() As Rectangle
        Get
            Dim Area As Rectangle
            Area.X = FarthestColumn.Right + 2
            Area.Y = FarthestColumn.HeaderArea.Top + 2
            Area.Width = 16
            Area.Height = FarthestColumn.HeaderArea.Height - 4

            Return Area
        End Get
    End Property

    Private _ShowHiddenColumns As Boolean = False

    Public Property ShowHiddenColumns() As Boolean Implements IVeltaNoGridRowExecutedQuery.ShowHiddenColumns
        Get
            Return _ShowHiddenColumns
        End Get
        Set(ByVal value As Boolean)
            _ShowHiddenColumns = value
        End Set
    End Property

    Public ReadOnly Property GetView() As IVeltaNoView Implements IVeltaNoUIItem.GetView
        Get
            Return ParentTreeView.GetView
        End Get
    End Property

    ''' <summary>
    ''' Manual reordering requires a result whose objects are all siblings and no active sort
    ''' column, because a sort would override any manual order.
    ''' </summary>
    Public ReadOnly Property AllowMoveChildren() As Boolean Implements IVeltaNoGridRowExecutedQuery.AllowMoveChildren
        Get

            Select Case True
                Case QueryResult Is Nothing : Return False
                Case QueryResult.AreAllObjectsSibblings = False : Return False
                Case SortColumn IsNot Nothing : Return False
                Case Else : Return True
            End Select

        End Get
    End Property

    Public ReadOnly Property IsDefaultQuery() As Boolean Implements IVeltaNoGridRowExecutedQuery.IsDefaultQuery
        Get
            Select Case True
                Case ParentRow.SourceVeltaNoObject.DefaultQuery Is SourceQuery : Return True
                Case Else : Return False

            End Select
        End Get
    End Property

    ''' <summary>
    ''' Checks the current selection rather than this query's rows: True only when every selected
    ''' item's source object has this row's object as its parent. An empty selection gives True, and
    ''' a missing parent row or object gives False.
    ''' </summary>
    Public ReadOnly Property AreSubRowsSibblings() As Boolean Implements IVeltaNoGridRowExecutedQuery.AreSubRowsSibblings
        Get

            Select Case True

                Case ParentRow Is Nothing : Return False
                Case ParentRow.SourceVeltaNoObject Is Nothing : Return False

            End Select

            Dim _ParentVeltaNoObject As ElviNo.VeltaNoObject = ParentRow.SourceVeltaNoObject

            Select Case True
                Case _ParentVeltaNoObject Is Nothing : Return False
                Case Else
                    For Each Row As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem In ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
                        Select Case True
                            Case Row.SourceVeltaNoObject.Parent(False) Is _ParentVeltaNoObject
                            Case Else : Return False
                        End Select
                    Next

                    Return True

            End Select

        End Get
    End Property

    Public ReadOnly Property ShowIndexAsRowValue() As Boolean Implements IVeltaNoGridRowExecutedQuery.ShowIndexAsRowValue
        Get
            Select Case True
                Case SourceQuery Is Nothing : Return False
                Case Else : Return SourceQuery.ShowIndexAsRowValue

            End Select
        End Get
    End Property

    Private _ListBlockFont As New Font("Arial", 10)

    Public ReadOnly Property ListBlockFont() As System.Drawing.Font
        Get
            Return _ListBlockFont
        End Get
    End Property

    Private _SecondaryQuery As ElviNo.VeltaNoExplorerQuery = Nothing
    ''' <summary>
    ''' Looks up the secondary query by name among the class queries of the first result object's
    ''' class. The found query is kept in a field, so when the result is empty or the lookup fails,
    ''' the last found query, or Nothing, is returned.
    ''' </summary>
    Public ReadOnly Property SecondaryQuery() As VeltaNoExplorerQuery
        Get

            Select Case True
                Case SourceQuery Is Nothing : Return Nothing
                Case SourceQuery.SecondaryQueryName = "" : Return Nothing
                Case QueryResult.ResultList.Count > 0
                    Dim WorkObject As VeltaNoWorkObject = TryCast(QueryResult.ResultList(0), VeltaNoWorkObject)
                    If WorkObject IsNot Nothing AndAlso WorkObject.Class.AllClassQueries(Nothing).ContainsKey(SourceQuery.SecondaryQueryName) Then
                        _SecondaryQuery = WorkObject.Class.AllClassQueries(Nothing)(SourceQuery.SecondaryQueryName)
                    End If
            End Select

            Return _SecondaryQuery

        End Get
    End Property

    Private _AssociatedParentColumn As VeltaNoGridColumn = Nothing

    Public Property AssociatedParentColumn() As GalveLix.VeltaNoGridColumn
        Get
            Return _AssociatedParentColumn
        End Get
        Set(ByVal value As GalveLix.VeltaNoGridColumn)
            _AssociatedParentColumn = value
        End Set
    End Property

    Private _AssociatedChildColumn As VeltaNoGridColumn = Nothing

    Public Property AssociatedChildColumn() As GalveLix.VeltaNoGridColumn
        Get
            Return _AssociatedChildColumn
        End Get
        Set(ByVal value As GalveLix.VeltaNoGridColumn)
            _AssociatedChildColumn = value
            ' Assigning a child column also marks it inclusive, which keeps RemoveEmptyColumns
            ' from dropping it while it is empty.
            value.IsInclusive = True
        End Set
    End Property

    Private _TerminalBridgColumn As VeltaNoTerminalBridgeColumn
    Public ReadOnly Property TerminalBridgeColumn() As GalveLix.VeltaNoTerminalBridgeColumn
        Get
            Return _TerminalBridgColumn
        End Get
    End Property

    ''' <summary>
    ''' A root query is active whenever it has a tree view. Other queries need a parent row whose
    ''' object exists and is valid, and a reachable tree view.
    ''' </summary>
    Public ReadOnly Property IsActive() As Boolean
        Get

            Select Case True
                Case IsRootQuery = True AndAlso Me.ParentTreeView IsNot Nothing : Return True
                Case IsRootQuery = False AndAlso ParentRow Is Nothing : Return False
                Case ParentRow.SourceVeltaNoObject Is Nothing : Return False
                Case ParentRow.SourceVeltaNoObject.IsValid(False, False) = False : Return False
                Case Me.ParentTreeView Is Nothing : Return False
                Case Else : Return True
            End Select

        End Get

    End Property

    ''' <summary>
    ''' Shared by all instances. UpdateRows sets it while reconciling rows, so any instance can tell
    ''' that an update is in progress.
    ''' </summary>
    Private Shared _UpdatingRows As Boolean = False

    Public Shared Property UpdatingRows() As Boolean
        Get
            Return _UpdatingRows
        End Get
        Set(ByVal value As Boolean)
            _UpdatingRows = value
        End Set
    End Property

    Public ReadOnly Property SourceVeltaNoWorkObject() As VeltaNoWorkObject Implements IVeltaNoGridRowExecutedQuery.SourceVeltaNoWorkObject
        Get
            Return TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        End Get
    End Property

    ''' <summary>
    ''' Always 1: this item counts as one level of parenthood.
    ''' </summary>
    Public ReadOnly Property InducedParenthoodLevel() As Integer Implements IVeltaNoUIItem.InducedParenthoodLevel
        Get
            Return 1
        End Get
    End Property

    Private _GloballySortedRows As SortedList(Of Integer, VeltaNoGridRow)

    ''' <summary>
    ''' Built on first use, keyed by each row's Top. Rows sharing a Top after the first are left
    ''' out. The list is cached until ResetPositions clears it.
    ''' </summary>
    Public ReadOnly Property GloballySortedRows() As System.Collections.Generic.SortedList(Of Integer, VeltaNoGridRow)
        Get
            If _GloballySortedRows Is Nothing Then
                _GloballySortedRows = New SortedList(Of Integer, VeltaNoGridRow)

                For Each Row As VeltaNoGridRow In Me.Rows
                    If Row IsNot Nothing AndAlso Not _GloballySortedRows.ContainsKey(Row.Top) Then
                        _GloballySortedRows.Add(Row.Top, Row)
                    End If
                Next

            End If

            Return _GloballySortedRows
        End Get
    End Property

    Private _CellsByRowIndex As Dictionary(Of VeltaNoGridCell, Integer)

    ''' <summary>
    ''' Maps each cell to its row's position in top-to-bottom order. Example: rows with Tops 40, 10
    ''' and 70 get indices 1, 0 and 2. Cells of rows missing from GloballySortedRows are not mapped.
    ''' </summary>
    Public ReadOnly Property CellsByRowIndex() As System.Collections.Generic.Dictionary(Of VeltaNoGridCell, Integer)
        Get
            If _CellsByRowIndex Is Nothing Then
                _CellsByRowIndex = New Dictionary(Of VeltaNoGridCell, Integer)

                For Each Row As VeltaNoGridRow In Me.Rows

                    For Each Cell As VeltaNoGridCell In Row.Cells

                        If GloballySortedRows.ContainsValue(Row) Then
                            _CellsByRowIndex.Add(Cell, GloballySortedRows.IndexOfValue(Row))
                        End If

                    Next

                Next

            End If

            Return _CellsByRowIndex
        End Get
    End Property

    Private _QueryResults As New List(Of VeltaNoQueryResult)
    Public ReadOnly Property QueryResults() As System.Collections.Generic.List(Of ElviNo.VeltaNoQueryResult) Implements IVeltaNoQueryResultCarrier.QueryResults
        Get
            Return _QueryResults
        End Get
    End Property

    ''' <summary>
    ''' Takes the header height from the column at index 0, and gives 0 when there is no such
    ''' column.
    ''' </summary>
    Public ReadOnly Property ColumnHeaderheight() As Integer
        Get
            If Me.Columns.Count > 0 Then
                Dim Col As VeltaNoGridColumn = Me.GetColumnByIndex(0)
                If Col IsNot Nothing Then Return Col.HeaderHeight
            End If
            Return 0

        End Get

    End Property

#Region "Created Methods"

    ''' <summary>
    ''' True only when the view sits in a tab that is not active. A view that is not a VeltaNoView,
    ''' or that has no tab, counts as not hidden.
    ''' </summary>
    Public ReadOnly Property BelongsToHiddenGridView() As Boolean Implements IVeltaNoGridRowExecutedQuery.BelongsToHiddenGridView
        Get
            Dim _View As VeltaNoView = TryCast(GetView, VeltaNoView)
            Select Case True
                Case _View Is Nothing : Return False
                Case _View.ParentViewTab Is Nothing : Return False
                Case Not _View.ParentViewTab.IsActiveTab : Return True
                Case Else : Return False
            End Select

        End Get
    End Property

    ''' <summary>
    ''' Returns the column with the given name, creating it if needed. When the query is embedded in
    ''' a parent column, its Columns dictionary is first replaced by that of the first sibling query
    ''' that has columns, so all queries in the column share one set of columns.
    ''' </summary>
    Public Function GetOrCreateColumn(ByVal ColumnName As String, Optional ByVal HeaderText As String = "", Optional ByVal CallerCell As VeltaNoGridCell = Nothing, Optional ByVal ColumnIndex As Integer = -1, Optional ByVal TerminalBridgeCell As Boolean = False) As VeltaNoGridColumn

        Select Case True
            Case AssociatedParentColumn IsNot Nothing AndAlso AssociatedParentColumn.IncludedQueries.Count > 0
                For Each Query As VeltaNoGridRowExecutedQuery In AssociatedParentColumn.IncludedQueries
                    If Query.Columns.Count > 0 Then
                        Columns = Query.Columns
                        Exit For
                    End If

                Next

        End Select

        ' An existing column gets the caller's cell and is re-parented to this query. Its header
        ' text is overwritten even when an empty string is passed.
        If Columns.ContainsKey(ColumnName) Then
            Dim ExistingColumn As VeltaNoGridColumn = Columns(ColumnName)

            ExistingColumn.AddCellIfNeeded(CallerCell)
            ExistingColumn.HeaderText = HeaderText
            ExistingColumn.ParentQuery = Me

            Return ExistingColumn

        End If

        ' An index of -1 appends the column after the current ones.
        If ColumnIndex = -1 Then ColumnIndex = Columns.Count

        Dim Column As VeltaNoGridColumn

        Select Case TerminalBridgeCell
            ' A bridge column is also kept in _TerminalBridgColumn, so the last bridge column
            ' created is the one TerminalBridgeColumn returns.
            Case True : _TerminalBridgColumn = New VeltaNoTerminalBridgeColumn(Me, ColumnName, ColumnIndex, "Bdg") : Column = _TerminalBridgColumn
            Case Else : Column = New VeltaNoGridColumn(Me, ColumnName, ColumnIndex, HeaderText)
        End Select

        Select Case True
            Case CallerCell IsNot Nothing : Column.AddCellIfNeeded(CallerCell)
            Case Else

        End Select

        _LastCreatedColumn = Column

        ' A new column's visibility follows the saved layout. A column missing from a non-empty
        ' saved layout starts hidden.
        Select Case True
            Case IsColumnDisplayed(Column.Name) : Column.Hidden = False
            Case Else : Column.Hidden = True
        End Select

        Return Column

    End Function

#Region "Updating and Drawing"

    ''' <summary>
    ''' Skipped while the session suspends refreshes, or when no function call has happened since
    ''' the last refresh, so repeated refresh requests cost nothing.
    ''' </summary>
    Public Sub Refresh(Optional ByVal ReDraw As Boolean = True) Implements IVeltaNoGridRowExecutedQuery.Refresh, IVeltaNoUIItem.Refresh

        If VeltaNoGlobalStuff.Session.SuspendRefresh Then Exit Sub
        If VeltaNoSession.LastFunctionCallTime < LastRefreshTime Then Exit Sub

        If QueryResult Is Nothing Then Exit Sub

        QueryResult.Refresh()

        ' Rows are visited from the end, so removals from Rows during the loop do not shift the
        ' rows still to be visited.
        For i As Integer = Me.Rows.Count - 1 To 0 Step -1
            Dim SubRow As VeltaNoGridRow = Me.Rows(i)
            SubRow.Refresh(False)
        Next

        For Each Col As KeyValuePair(Of String, VeltaNoGridColumn) In Me.Columns
            Dim ColumnValue As VeltaNoGridColumn = Col.Value
            ColumnValue.Refresh(ReDraw)
        Next

        ' Cached positions are dropped after rows and columns refresh, because their sizes may
        ' have changed.
        ResetPositions()

        If ReDraw Then ParentTreeView.Invalidate()

        LastRefreshTime = Now

    End Sub

    ''' <summary>
    ''' Reconciles child rows with the current result instead of rebuilding them. Rows are matched
    ''' by object ID, missing ones are created, misplaced ones are moved to the result's order, and
    ''' stale ones are removed. Nothing happens before the query has been displayed, or when no
    ''' function call has happened since the last update.
    ''' </summary>
    Private Sub UpdateRows()

        If ParentTreeView Is Nothing Then Exit Sub
        If VeltaNoSession.LastFunctionCallTime < LastUpdateRowTime Then Exit Sub
        If Me.HasBeenDisplayed = False Then Exit Sub

        UpdatingRows = True

        Try

            QueryResult.SetDisplayedObjects()

            ' Records rows already matched, so two result objects with the same ID map to two
            ' different rows instead of the same one.
            Dim _UpdatedRows As New HashSet(Of VeltaNoGridRow)

            For Each SourceObject As ElviNo.VeltaNoObject In QueryResult.DisplayedObjects(True)
                Dim SubRowIndex As Integer = -1

                For Each Row As VeltaNoGridRow In Rows
                    Row.RefreshSourceObject()
                    If Row.SourceVeltaNoObject IsNot Nothing AndAlso Row.SourceVeltaNoObject.ID = SourceObject.ID AndAlso Not _UpdatedRows.Contains(Row) Then
                        SubRowIndex = Rows.IndexOf(Row)
                        _UpdatedRows.Add(Row)
                        Exit For
                    End If

                Next

                If SubRowIndex = -1 Then

                    ' Graphical objects ignore the Displayed flag: they get a row unless they are
                    ' still being created.
                    Dim SourceObjectDisplayed As Boolean = SourceObject.Displayed

                    Dim SourceGraphicalObject As ElviNo.VeltaNoGraphicalObject = TryCast(SourceObject, ElviNo.VeltaNoGraphicalObject)

                    If SourceGraphicalObject IsNot Nothing Then
                        If SourceGraphicalObject.InCreation Then
                            SourceObjectDisplayed = False
                        Else
                            SourceObjectDisplayed = True
                        End If
                    End If

                    If SourceObjectDisplayed = True Then

                        Dim SubRow As New VeltaNoGridRow(Me, SourceObject, Nothing, QueryResult.DisplayedObjects(True).IndexOf(SourceObject), False)

                        ' A new row forces the parent row open, so the added object is visible at
                        ' once.
                        If Not ParentRow.SubRowsExpanded Then ParentRow.SubRowsExpanded = True

                        Select Case True
                            Case SourceQuery.ExpandTree
                                SubRow.SubRowsExpanded = True

                        End Select

                    End If

                Else
                    ' A matched row whose position differs from its object's place in
                    ' DisplayedObjects is moved there. Example: a row at index 4 whose object is
                    ' now third is removed and inserted at index 2.
                    If SubRowIndex <> QueryResult.DisplayedObjects(True).IndexOf(SourceObject) AndAlso QueryResult.DisplayedObjects(True).IndexOf(SourceObject) <> -1 Then
                        Dim MovedRow As VeltaNoGridRow = Rows(SubRowIndex)

                        Rows.Remove(MovedRow)

                        Dim _DisplayedObjectIndex As Integer = QueryResult.DisplayedObjects(True).IndexOf(SourceObject)

                        If _DisplayedObjectIndex <> -1 Then Rows.Insert(_DisplayedObjectIndex, MovedRow)

                    End If

                End If

            Next

            ' Removals are collected first and applied after the scan, so Rows is not changed
            ' while it is being iterated.
            Dim RowsToRemove As New List(Of VeltaNoGridRow)

            For i As Integer = Me.Rows.Count - 1 To 0 Step -1
                Dim SubRow As VeltaNoGridRow = Me.Rows(i)
                Select Case True

                    Case SubRow.SourceVeltaNoObject Is Nothing : RowsToRemove.Add(SubRow)

                    Case Else
                        Dim Keep As Boolean = False

                        ' A row is kept only when its refreshed object is, by reference, one of
                        ' the result objects, and for non-graphical objects only while that object
                        ' is Displayed. Rows whose object is gone are removed.
                        For Each Obj As ElviNo.VeltaNoObject In QueryResult.ResultList
                            SubRow.RefreshSourceObject()
                            If SubRow.SourceVeltaNoObject Is Obj Then
                                Dim _GraphicalObject As ElviNo.VeltaNoGraphicalObject = TryCast(SubRow.SourceVeltaNoObject, ElviNo.VeltaNoGraphicalObject)
                                If _GraphicalObject Is Nothing Then
                                    Keep = SubRow.SourceVeltaNoObject.Displayed
                                Else
                                    Keep = True
                                End If
                                Exit For
                            End If
                        Next

                        If Keep = False Then RowsToRemove.Add(SubRow)

                End Select
            Next

            For Each SubRow As VeltaNoGridRow In RowsToRemove

                SubRow.Remove()

            Next

        Catch ex As Exception
        End Try

        ' The timestamp and the shared flag are reset after the Try block, so they are updated
        ' even when reconciliation throws.
        LastUpdateRowTime = Now
        UpdatingRows = False

    End Sub

    ''' <summary>
    ''' Opens a new view tab for the new row's object only on an editor form and only when the
    ''' object's class asks for it. The row and the root item of the new view are selected.
    ''' </summary>
    Private Sub OpenInNewTabIfNecessary(ByVal NewRow As VeltaNoGridRow)

        Dim _EditorForm As VeltaNoEditorForm = TryCast(GetView.ParentVeltaNoUI, VeltaNoEditorForm)
        If _EditorForm Is Nothing Then Exit Sub

        Dim WorkObject As VeltaNoWorkObject = TryCast(NewRow.SourceVeltaNoObject, VeltaNoWorkObject)
        If WorkObject Is Nothing Then Exit Sub

        Select Case True
            Case WorkObject.Class.OpenNewTabOnCreation
                NewRow.Selected = True
                Dim _View As VeltaNoView = _EditorForm.MainEditorContainer.ViewTray.AddView(NewRow, True)
                _View.GraphicalDisplay.RootGraphicalEditorItem.Selected = True

            Case Else
        End Select

    End Sub

#Region "Drawing"

    Public Sub DrawSelected(ByVal GridGraphics As System.Drawing.Graphics, BackColor As Color, Optional ByVal Delta As Point = Nothing) Implements IVeltaNoUIItem.DrawSelected

    End Sub

    ''' <summary>
    ''' Draws this query and its rows, but only when the tree view allows a display reset. Without a
    ''' Graphics argument it draws onto the tree view's background image, invalidates its own
    ''' region, disposes the Graphics and returns Nothing; otherwise it returns the caller's
    ''' Graphics.
    ''' </summary>
    Public Function Draw(Optional ByVal GridGraphics As Graphics = Nothing, Optional ByVal MouseOver As Boolean = False, Optional ByVal RefreshObject As Boolean = False) As Graphics Implements IVeltaNoGridRowExecutedQuery.Draw

        If ParentTreeView.ShouldResetDisplay(True) = False Then Return GridGraphics

        Dim TempGraphic As Boolean = False
        Dim TempBitmap As Bitmap = Nothing

        If GridGraphics Is Nothing Then

            TempGraphic = True
            GridGraphics = Graphics.FromImage(ParentTreeView.BackgroundImage)
            GridGraphics.SmoothingMode = SmoothingMode.AntiAlias
        End If

        ' Embedded queries, and mouse-over passes, leave the background alone, so the parent
        ' cell's drawing and the normal rendering stay underneath.
        If MouseOver = False And AssociatedParentColumn Is Nothing Then EraseBackGround(GridGraphics)

        Select Case True
            ' Embedded queries get neither lines nor arrows, because they sit inside a grid cell.
            Case Me.CanExpandToGrid = False And AssociatedParentColumn Is Nothing : DrawLines(GridGraphics, MouseOver)
            Case Me.CanExpandToGrid = True And AssociatedParentColumn Is Nothing : DrawArrows(GridGraphics, MouseOver)

        End Select

        ' A mouse-over pass only repaints the lines or arrows, unless a visible child column holds
        ' nested content that must be redrawn on top.
        If MouseOver = False OrElse (AssociatedChildColumn IsNot Nothing AndAlso AssociatedChildColumn.Hidden = False) Then
            DrawVirtualCellBackground(GridGraphics, MouseOver)

            For Each SubRow As VeltaNoGridRow In Me.Rows
                SubRow.Draw(GridGraphics, False, False, RefreshObject)
            Next

            If Me.RowDisplayType = RowDisplayTypes.GridRow Then DrawColumns(GridGraphics)

        End If

        If TempGraphic = True Then

            ParentTreeView.Invalidate(VeltaNoControlDisplayTools.GetGridItemRegion(Me))
            ParentTreeView.Update()

            GridGraphics.Dispose()
            Return Nothing

        Else
            Return GridGraphics
        End If

    End Function

    ''' <summary>
    ''' Only for queries embedded in a parent column: fills that column's cell on the parent row
    ''' with a light grey, inset 1 pixel. Example: column Left 200, Width 80, row Top 300, Height
    ''' 20, offset 50 gives (201, 251, 78, 18).
    ''' </summary>
    Private Sub DrawVirtualCellBackground(ByVal GridGraphics As System.Drawing.Graphics, ByVal MouseOver As Boolean)
        Select Case True
            Case AssociatedParentColumn Is Nothing

            Case Else
                Dim VirtualCellArea As New Rectangle
                VirtualCellArea.X = AssociatedParentColumn.Left + 1
                VirtualCellArea.Y = ParentRow.Top + 1
                VirtualCellArea.Width = AssociatedParentColumn.Width - 2
                VirtualCellArea.Height = ParentRow.Height - 2

                Dim VirtualCellBackGroundColor As SolidBrush
                VirtualCellBackGroundColor = New SolidBrush(Color.FromArgb(255, 245, 245, 245))

                ' Layout coordinates are document-based. Subtracting the vertical scroll offset
                ' converts them to screen coordinates, as every drawing method here does.
                VirtualCellArea.Y -= ParentTreeView.VerticalOffSet

                GridGraphics.FillRectangle(VirtualCellBackGroundColor, VirtualCellArea)
                VirtualCellBackGroundColor.Dispose()

        End Select
    End Sub

#Region "EraseBackGround"

    ''' <summary>
    ''' Paints the query's whole area in the tree view's back colour before redrawing.
    ''' </summary>
    Private Sub EraseBackGround(ByVal GridGraphics As Graphics)

        Dim BackgroundBrush As New SolidBrush(ParentTreeView.BackColor)
        Dim EmptyArea As New Rectangle
        EmptyArea = DisplayedArea

        EmptyArea.Y -= ParentTreeView.VerticalOffSet

        GridGraphics.FillRectangle(BackgroundBrush, EmptyArea)

        BackgroundBrush.Dispose()

    End Sub

#End Region

#Region "DrawLines"

    ''' <summary>
    ''' Draws one vertical 2-pixel line at Left+14, running from 2 pixels below the top to 2 pixels
    ''' above the bottom. It is fully opaque on hover or in grid mode and faint (alpha 32)
    ''' otherwise, and light in dark mode and dark otherwise.
    ''' </summary>
    Private Sub DrawLines(ByVal GridGraphics As Graphics, Optional ByVal MouseOver As Boolean = False)
        Dim BrushOpacity As Integer

        Select Case True
            Case MouseOver = True Or Me.RowDisplayType = RowDisplayTypes.GridRow : BrushOpacity = 255
            Case Else : BrushOpacity = 32
        End Select

        Dim LineAbscissa As Integer = Me.Left + 14

        Dim TopPoint As New Point
        TopPoint.X = LineAbscissa
        TopPoint.Y = Me.DisplayedArea.Top + 2

        Dim BottomPoint As New Point
        BottomPoint.X = LineAbscissa
        BottomPoint.Y = Me.DisplayedArea.Bottom - 2

        Dim LineBrush As SolidBrush

        Select Case True
            Case VeltaNoGlobalStuff.Session.DarkMode
                LineBrush = New SolidBrush(Color.FromArgb(BrushOpacity, 230, 230, 230))
            Case Else
                LineBrush = New SolidBrush(Color.FromArgb(BrushOpacity, 78, 78, 78))
        End Select

        Dim LinePen As New Pen(LineBrush, 2)
        LinePen.StartCap = LineCap.Round
        LinePen.EndCap = LineCap.Round

        TopPoint.Y -= ParentTreeView.VerticalOffSet
        BottomPoint.Y -= ParentTreeView.VerticalOffSet

        GridGraphics.DrawLine(LinePen, TopPoint, BottomPoint)

        LineBrush.Dispose()
        LinePen.Dispose()
    End Sub

#End Region

#Region "Draw Arrows"

    ''' <summary>
    ''' Same vertical line as DrawLines, but broken around the centre, with the chevrons drawn in
    ''' the gap. Example: Top 100 and Height 60 give line segments from 102 to 120 and from 140 to
    ''' 158, with the chevrons spanning 125 to 135.
    ''' </summary>
    Private Sub DrawArrows(ByVal GridGraphics As Graphics, Optional ByVal MouseOver As Boolean = False)

        ' In grid mode a hover pass draws nothing, so the grid keeps its fully opaque arrows.
        If MouseOver = True And Me.RowDisplayType = RowDisplayTypes.GridRow Then Exit Sub

        Dim DrawingOpacity As Integer

        Select Case True
            Case MouseOver = True Or Me.RowDisplayType = RowDisplayTypes.GridRow : DrawingOpacity = 255
            Case Else : DrawingOpacity = 32
        End Select

        Dim ExpandedMark As Integer = Me.DisplayedArea.Top + CInt(Me.DisplayedArea.Height / 2) - 10
        ' Too short to leave a gap for the chevrons: a height of 18 puts ExpandedMark 1 pixel
        ' above Top, and nothing is drawn.
        If ExpandedMark < Me.Top Then Exit Sub

        Dim CollapsedMark As Integer = Me.DisplayedArea.Bottom - CInt(Me.DisplayedArea.Height / 2) + 10
        If CollapsedMark > Me.Bottom Then Exit Sub

        Dim LineAbscissa As Integer = Me.Left + 14

        Dim TopPoint As New Point
        TopPoint.X = LineAbscissa
        TopPoint.Y = Me.DisplayedArea.Top + 2

        Dim UnderSubNodeLinePoint As New Point
        UnderSubNodeLinePoint.X = LineAbscissa
        UnderSubNodeLinePoint.Y = ExpandedMark

        Dim LineBrush As SolidBrush

        Select Case True
            Case VeltaNoGlobalStuff.Session.DarkMode
                LineBrush = New SolidBrush(Color.FromArgb(DrawingOpacity, 230, 230, 230))
            Case Else : LineBrush = New SolidBrush(Color.FromArgb(DrawingOpacity, 78, 78, 78))

        End Select

        Dim LinePen As New Pen(LineBrush, 2)
        LinePen.StartCap = LineCap.Round
        LinePen.EndCap = LineCap.Round

        TopPoint.Y -= ParentTreeView.VerticalOffSet
        UnderSubNodeLinePoint.Y -= ParentTreeView.VerticalOffSet

        GridGraphics.DrawLine(LinePen, TopPoint, UnderSubNodeLinePoint)

        Dim OverSubNodeLinePoint As New Point
        OverSubNodeLinePoint.X = LineAbscissa
        OverSubNodeLinePoint.Y = CollapsedMark

        Dim BottomPoint As New Point
        BottomPoint.X = LineAbscissa
        BottomPoint.Y = Me.DisplayedArea.Bottom - 2

        OverSubNodeLinePoint.Y -= ParentTreeView.VerticalOffSet
        BottomPoint.Y -= ParentTreeView.VerticalOffSet

        GridGraphics.DrawLine(LinePen, OverSubNodeLinePoint, BottomPoint)

        ' ArrowsPath builds a new path on each read, so it can be shifted by the scroll offset in
        ' place and disposed here.
        Using ArrowsPathClone As GraphicsPath = Me.ArrowsPath

            Using ArrowPathTranslationMatrix As New Matrix
                ArrowPathTranslationMatrix.Translate(0, 0 - ParentTreeView.VerticalOffSet)
                ArrowsPathClone.Transform(ArrowPathTranslationMatrix)
            End Using

            GridGraphics.DrawPath(LinePen, ArrowsPathClone)

        End Using

        LineBrush.Dispose()
        LinePen.Dispose()

    End Sub

#End Region

    ''' <summary>
    ''' Draws every column, in dictionary order. An exception stops the remaining columns without
    ''' reaching the caller.
    ''' </summary>
    Public Sub DrawColumns(ByVal GridGraphics As Graphics)

        Try
            For Each Col As KeyValuePair(Of String, VeltaNoGridColumn) In Me.Columns
                Dim Column As VeltaNoGridColumn = Col.Value
                Column.Draw(GridGraphics, False)
            Next
        Catch ex As Exception

        End Try

    End Sub

#End Region

#End Region

#Region "Movement And HitTest"

    Public Sub DrawDraggedOver(ByVal GridGraphics As System.Drawing.Graphics) Implements IVeltaNoGridRowExecutedQuery.DrawDraggedOver, IVeltaNoTreeViewItem.DrawDraggedOver

    End Sub

    ''' <summary>
    ''' Returns this query when the point is inside it and it is not embedded in a column. Otherwise
    ''' it tries the columns in grid mode, then each row, and returns the first hit, or Nothing.
    ''' </summary>
    Public Function HitTest(ByVal MousePosition As System.Drawing.Point, Optional ByVal SurfaceTest As Boolean = False) As VeltaNoInterfaces.IVeltaNoUIItem Implements IVeltaNoGridRowExecutedQuery.HitTest, IVeltaNoUIItem.HitTest

        Select Case True

            Case VeltaNoCommonControlTools.HitTest(MousePosition, Me) AndAlso AssociatedParentColumn Is Nothing : Return Me
            Case Else

                Dim Result As IVeltaNoUIItem = Nothing

                If RowDisplayType = RowDisplayTypes.GridRow Then
                    For Each Col As KeyValuePair(Of String, VeltaNoGridColumn) In Columns

                        Result = Col.Value.HitTest(MousePosition, False)

                        If Result IsNot Nothing Then Return Result

                    Next

                End If

                For Each Row As VeltaNoGridRow In Rows

                    Result = Row.HitTest(MousePosition, False)

                    If Result IsNot Nothing Then Return Result

                Next

                Return Result

        End Select

    End Function

    ''' <summary>
    ''' A mouse move updates the tooltip. A click inside the area, when a grid switch is possible,
    ''' toggles between tree and grid, then resets the display and the ribbon so both reflect the
    ''' new mode.
    ''' </summary>
    Sub SubHitTest(ByVal MousePosition As Point, ByVal MouseAction As MouseActions, ByVal MouseButton As MouseButtons) Implements IVeltaNoUIItem.SubHitTest

        Select Case MouseAction
            Case MouseActions.MouseMove : SetGridToolTip()
            Case MouseActions.Click

        End Select

        Select Case True
            Case Not MouseAction = MouseActions.Click

            Case Not CanExpandToGrid

            Case Not VeltaNoCommonControlTools.HitTest(MousePosition, DisplayedArea)

            Case Else
                Select Case RowDisplayType
                    Case RowDisplayTypes.GridRow : RowDisplayType = RowDisplayTypes.TreeViewNode
                    Case RowDisplayTypes.TreeViewNode : RowDisplayType = RowDisplayTypes.GridRow
                End Select

                ParentTreeView.ResetDisplay(False)
                GetView.ParentVeltaNoUI.SetRibbon()

        End Select

    End Sub

#Region "RowMovement"

#Region "FarthermostColumnStuff"

    ''' <summary>
    ''' Keeps a running maximum of header text width plus 5 pixels. It never shrinks when a column
    ''' is removed or renamed.
    ''' </summary>
    Public Sub SetWidestTextColumn(ByVal CurrentColumn As VeltaNoGridColumn)

        Dim CurrentTextLength As Integer
        If ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing Then
            CurrentTextLength = VeltaNoCommonControlTools.MeasureText(CurrentColumn.HeaderText, CurrentColumn.HeaderFont).Width + 5
        Else
            CurrentTextLength = ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.MeasureText(CurrentColumn.HeaderText, CurrentColumn.HeaderFont).Width + 5
        End If

        If CurrentTextLength > _WidestTextColumn Then _WidestTextColumn = CurrentTextLength

    End Sub

#End Region

    ''' <summary>
    ''' Returns a point whose X is the greatest right edge and whose Y is the greatest bottom found
    ''' over this query and the results of all its rows.
    ''' </summary>
    Public Function GetFartherestDimensions() As System.Drawing.Point Implements IVeltaNoGridRowExecutedQuery.GetFartherestDimensions

        Dim TestY As Integer
        If TestY < Me.Right Then TestY = Me.Right

        Dim TestX As Integer
        If TestX < Me.Bottom Then TestX = Me.Bottom

        For Each SubRow As VeltaNoGridRow In Me.Rows

            Dim SubPoint As Point = SubRow.GetFartherestDimensions

            If TestY < SubPoint.X Then TestY = SubPoint.X
            If TestX < SubPoint.Y Then TestX = SubPoint.Y

        Next

        Return New Point(TestY, TestX)

    End Function

    ''' <summary>
    ''' The tooltip is set only when another item owned it before, so moving within the same query
    ''' does not reset it.
    ''' </summary>
    Public Sub SetGridToolTip() Implements IVeltaNoUIItem.SetGridToolTip
        Try
            If ParentTreeView.GridToolTipOwnerGridItem Is Me Then Exit Sub
            ParentTreeView.ResetToolTip(Me)
            ParentTreeView.GridToolTip.SetToolTip(ParentTreeView, SourceQuery.Name)

        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Drops every cached position and lookup list, here and in the columns and rows, so the next
    ''' read recomputes them from the current layout.
    ''' </summary>
    Public Sub ResetPositions() Implements IVeltaNoGridRowExecutedQuery.ResetPositions, IVeltaNoTreeViewItem.ResetPositions

        _LeftCalculated = False
        _TopCalculated = False
        _WidthCalculated = False
        _HeightCalculated = False

        _GloballySortedRows = Nothing

        _CellsByRowIndex = Nothing

        For Each Col As KeyValuePair(Of String, VeltaNoGridColumn) In Me.Columns

            Dim Column As VeltaNoGridColumn = Col.Value

            Column.ResetPositions()

        Next

        Dim BridgeColumns As New List(Of VeltaNoTerminalBridgeColumn)

        For Each Col As KeyValuePair(Of String, VeltaNoGridColumn) In Me.Columns

            Dim Column As VeltaNoGridColumn = Col.Value
            Column.ResetPositions()

            Dim BridgeColumn As VeltaNoTerminalBridgeColumn = TryCast(Column, VeltaNoTerminalBridgeColumn)
            If BridgeColumn IsNot Nothing Then

                BridgeColumns.Add(BridgeColumn)

            End If

        Next

        For Each Row As VeltaNoGridRow In Me.Rows
            Row.ResetPositions()
        Next

        ' Bridge lines are recomputed last, after every row has dropped its cached positions.
        For Each BridgeColumn As VeltaNoTerminalBridgeColumn In BridgeColumns
            BridgeColumn.SetBridgeLinesForCells()
        Next

    End Sub

    ''' <summary>
    ''' Marks all four positions as cached without computing them. Calling it alone freezes whatever
    ''' values the fields already hold.
    ''' </summary>
    Public Sub FreezeCalculatedPositions() Implements IVeltaNoTreeViewItem.FreezeCalculatedPositions

        _LeftCalculated = True
        _TopCalculated = True
        _WidthCalculated = True
        _HeightCalculated = True

    End Sub

    ''' <summary>
    ''' Each property is read so that its getter fills its cache. The freeze is still needed because
    ''' Left and Height do not set their own flags when they return 0.
    ''' </summary>
    Private Sub CalculateArea()
        Dim Dimension As Integer = Me.Left
        Dimension = Me.Top
        Dimension = Me.Width
        Dimension = Me.Height

        FreezeCalculatedPositions()

    End Sub

    ''' <summary>
    ''' Releases the result, removes rows from last to first, then detaches from the parent row. The
    ''' parent row is cleared last because the steps before it still read it.
    ''' </summary>
    Public Sub Remove() Implements IVeltaNoGridRowExecutedQuery.Remove, IVeltaNoTreeViewItem.Remove

        If QueryResult IsNot Nothing Then QueryResult.Remove()

        For i As Integer = Me.Rows.Count - 1 To 0 Step -1
            Me.Rows(i).Remove()
        Next

        If Me.ParentRow IsNot Nothing Then Me.ParentRow.ExecutedQueries.Remove(Me)
        RemoveQueryResults()

        _ParentRow = Nothing
    End Sub

#Region "References"

#Region "Methods"

    ''' <summary>
    ''' Linear search by the column's Index value, not by dictionary position. Returns Nothing when
    ''' no column has that index.
    ''' </summary>
    Public Function GetColumnByIndex(ByVal ColumnIndex As Integer) As VeltaNoGridColumn

        For Each Col As KeyValuePair(Of String, GalveLix.VeltaNoGridColumn) In Me.Columns
            Select Case True
                Case Col.Value.Index = ColumnIndex : Return Col.Value
            End Select
        Next

        Return Nothing

    End Function

    Public Function CanPasteOn(ByVal GridItemToPasteOn As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem) As Boolean Implements IVeltaNoTreeViewItem.CanPasteOn

        Return False

    End Function

    Private Function GetFirstColumn() As VeltaNoGridColumn
        For Each Col As KeyValuePair(Of String, VeltaNoGridColumn) In Me.Columns
            Select Case True
                Case Col.Value.Index = 0 : Return Col.Value
            End Select
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Starts with the first column in dictionary order, and replaces it only with a shown column
    ''' whose index is higher than the best so far. If no shown column has an index above 0, that
    ''' first column is returned, hidden or not. An empty dictionary gives Nothing.
    ''' </summary>
    Private Function GetFarthestShownColumn() As VeltaNoGridColumn
        Dim ReturnedColumn As VeltaNoGridColumn = Nothing

        Try
            Dim Index As Integer = 0

            For Each Col As KeyValuePair(Of String, VeltaNoGridColumn) In Me.Columns

                If ReturnedColumn Is Nothing Then ReturnedColumn = Col.Value

                Select Case True
                    Case Col.Value.Hidden = True
                    Case Col.Value.Index > Index
                        Index = Col.Value.Index
                        ReturnedColumn = Col.Value
                End Select
            Next

        Catch ex As Exception

        End Try

        Return ReturnedColumn

    End Function

    ''' <summary>
    ''' Writes one line per column, separated by new lines, such as
    ''' "Name:Price;Index:2;Hidden:False;Inclusive:…;BridgeColumn:False". The readers split each
    ''' line on ';', so the order of fields is fixed.
    ''' </summary>
    Public Sub SaveCurrentGridDisplayInQuery()

        Dim ColumnOrderAndDisplay As String = ""

        For Each ColPair As KeyValuePair(Of String, VeltaNoGridColumn) In Me.Columns

            Dim Column As VeltaNoGridColumn = ColPair.Value
            Dim ColumnLine, InclusionString As String

            InclusionString = VeltaNoObject.cstVeltaNoFALSE
            If Column.IsInclusive Then InclusionString = VeltaNoObject.cstVeltaNoTRUE

            ColumnLine = "Name:" & Column.Name & ";Index:" & Column.Index.ToString() & ";Hidden:" & Column.Hidden.ToString() & ";Inclusive:" & InclusionString & ";BridgeColumn:" & Column.IsBridgeColum.ToString()
            If ColumnOrderAndDisplay.Trim() = "" Then
                ColumnOrderAndDisplay = ColumnLine
            Else
                ColumnOrderAndDisplay &= vbNewLine & ColumnLine
            End If

        Next

        SourceQuery.SetColumnOrderAndDisplay(ParentRow.SourceVeltaNoObject, ColumnOrderAndDisplay)

    End Sub

    ''' <summary>
    ''' Rebuilds columns from the saved layout and applies the saved sort. Nothing happens when no
    ''' layout is saved.
    ''' </summary>
    Private Sub CreateColumnsBasedOnQuerySettings()

        Dim ColumnOrderAndDisplay As String = SourceQuery.GetColumnOrderAndDisplay(ParentRow.SourceVeltaNoObject)

        If ColumnOrderAndDisplay.Trim = "" Then Exit Sub

        Dim SortColumnName As String = ""
        If SourceQuery.SortingColumn.Trim <> "" Then

            ' The sorting setting is colon-separated: name, direction and an optional sorting
            ' query. Example: "Price:Ascending:Unit.Price" sorts by "Unit.Price", while
            ' "Price:Ascending" sorts by "Price". At least two parts are needed, because the
            ' direction is read unconditionally.
            Dim SortSettings() As String = SourceQuery.SortingColumn.Split(New Char() {":"c})
            SortColumnName = SortSettings(0)

            Dim SortingQuery As String = ""
            If SortSettings.GetUpperBound(0) > 1 Then
                SortingQuery = SortSettings(2)
            Else
                SortingQuery = SortColumnName
            End If

            QueryResult.SortingQuery = SortingQuery

            Dim Direction As String = SortSettings(1)
            Select Case Direction
                Case "Ascending"
                    QueryResult.SortAscending = False
                Case Else

                    QueryResult.SortAscending = True

            End Select

            QueryResult.SortResultList(SortingQuery, False)

        End If

        Dim ColumnDefinitions() As String = ColumnOrderAndDisplay.Split(New String() {vbNewLine}, StringSplitOptions.None)

        Dim FoundSortColumn As VeltaNoGridColumn = Nothing
        For Each ColumnDefinitionString As String In ColumnDefinitions
            If ColumnDefinitionString.Trim() <> "" Then

                Dim ColumnSettings() As String = ColumnDefinitionString.Split(New Char() {";"c})

                Dim ColumnName As String = ColumnSettings(0).Replace("Name:", "")
                Dim ColumnIndex As Integer = CInt(ColumnSettings(1).Replace("Index:", ""))
                Dim Hidden As Boolean = CBool(ColumnSettings(2).Replace("Hidden:", ""))
                Dim Inclusive As Boolean = False

                ' Lines with only three or four fields are still accepted: inclusion and bridge
                ' status default to False.
                If ColumnSettings.GetUpperBound(0) > 2 Then Inclusive = CBool(ColumnSettings(3).Replace("Inclusive:", ""))
                Dim IsBridgeCOlumn As Boolean = False
                If ColumnSettings.GetUpperBound(0) > 3 Then IsBridgeCOlumn = CBool(ColumnSettings(4).Replace("BridgeColumn:", ""))
                Dim _Column As VeltaNoGridColumn = GetOrCreateColumn(ColumnName, "", Nothing, ColumnIndex, IsBridgeCOlumn)

                _Column.Hidden = Hidden
                ' The inclusive column becomes the child column. If several lines are inclusive,
                ' the last one wins.
                If Inclusive = True Then AssociatedChildColumn = _Column
                If ColumnName = SortColumnName Then FoundSortColumn = _Column
            End If

        Next

        ' Indexes are normalised before sorting is applied, so saved duplicates or gaps do not
        ' survive.
        EnsureColumnIndexesCoherence()

        ' Goes through the SortColumn setter, which sorts the result and saves the layout again.
        SortColumn = FoundSortColumn

    End Sub

    ''' <summary>
    ''' Renumbers columns 0 to n-1 while keeping their relative order. Duplicated indexes go to the
    ''' end in enumeration order. Example: A0, B2, C2, D5 become A0, B1, D2, C3. On any exception,
    ''' columns are numbered by dictionary order instead.
    ''' </summary>
    Private Sub EnsureColumnIndexesCoherence()
        Try
            Dim OrderedColumnIndexes As New SortedList(Of Integer, VeltaNoGridColumn)
            Dim ObsoleteSameIndexColumns As New List(Of VeltaNoGridColumn)

            For Each C As VeltaNoGridColumn In Columns.Values
                If Not OrderedColumnIndexes.ContainsKey(C.Index) Then
                    OrderedColumnIndexes.Add(C.Index, C)

                Else
                    ObsoleteSameIndexColumns.Add(C)

                End If

            Next

            Dim OrderedList As New List(Of VeltaNoGridColumn)
            For Each Column As KeyValuePair(Of Integer, VeltaNoGridColumn) In OrderedColumnIndexes
                OrderedList.Add(Column.Value)

            Next

            For Each C As VeltaNoGridColumn In ObsoleteSameIndexColumns

                OrderedList.Add(C)

            Next

            For i As Integer = 0 To OrderedList.Count - 1
                OrderedList(i).Index = i

            Next

        Catch ex As Exception
            For i As Integer = 0 To Columns.Count - 1
                Columns.Values(i).Index = i
            Next

        End Try

    End Sub

    ''' <summary>
    ''' Drops non-inclusive columns that have no cells, then closes the gaps left in the indexes. A
    ''' query with no rows keeps all its columns, since every column would be empty.
    ''' </summary>
    Private Sub RemoveEmptyColumns()

        If Rows.Count = 0 Then Exit Sub

        Dim ColumnsToRemove As New List(Of VeltaNoGridColumn)
        Dim InitialColumCount As Integer = Columns.Count

        For Each KVP As KeyValuePair(Of String, GalveLix.VeltaNoGridColumn) In Columns
            Dim Col As VeltaNoGridColumn = KVP.Value

            Select Case True

                Case Col.UnorderedCells.Count = 0 AndAlso Col.IsInclusive = False

                    ColumnsToRemove.Add(Col)

            End Select

        Next

        Dim ChangeMade As Boolean = False

        For Each Col As VeltaNoGridColumn In ColumnsToRemove

            Col.Remove()
            ChangeMade = True

        Next

        If ColumnsToRemove.Count > 0 Then

            ' For each target index i, looks for the column at i, then at i+1, i+2 and so on, and
            ' moves the first one found down to i. Example: remaining indexes 0, 2, 4 become 0, 1,
            ' 2. The search is bounded by the initial column count.
            For i As Integer = 0 To Columns.Count - 1

                Dim ColumnFound As Boolean = False
                Dim HoleCount As Integer = 0

                Do While Not ColumnFound AndAlso (HoleCount <= InitialColumCount)
                    For Each T As KeyValuePair(Of String, GalveLix.VeltaNoGridColumn) In Columns
                        Dim Col As VeltaNoGridColumn = T.Value

                        Select Case True

                            Case Col.Index = i + HoleCount

                                ColumnFound = True

                                If HoleCount > 0 Then
                                    Col.Index = i
                                End If

                                GoTo ColumnIndexVerified

                        End Select

                    Next

                    HoleCount += 1

                    If HoleCount > InitialColumCount Then Exit Do

                Loop

ColumnIndexVerified:

            Next

        End If

        ' A removed farthest column is replaced by the column at the last index.
        If ColumnsToRemove.Contains(FarthestColumn) Then
            FarthestColumn = GetColumnByIndex(Columns.Count - 1)
        End If

        If ChangeMade = True Then SaveCurrentGridDisplayInQuery()

    End Sub

    ''' <summary>
    ''' True when there is no query or no saved layout. Otherwise the saved Hidden flag decides, and
    ''' a column absent from the layout counts as not displayed.
    ''' </summary>
    Private Function IsColumnDisplayed(ByVal SourceColumnName As String) As Boolean

        Dim CurrentQuery As VeltaNoExplorerQuery = SourceQuery
        Select Case True
            Case CurrentQuery Is Nothing : Return True
        End Select

        Dim ColumnOrderAndDisplay As String = SourceQuery.GetColumnOrderAndDisplay(ParentRow.SourceVeltaNoObject)

        If ColumnOrderAndDisplay.Trim = "" Then Return True

        Dim ColumnDefinitions() As String = ColumnOrderAndDisplay.Split(New String() {vbNewLine}, StringSplitOptions.None)

        For Each ColumnDefinitionString As String In ColumnDefinitions

            Dim ColumnSettings() As String = ColumnDefinitionString.Split(New Char() {";"c})
            Dim ColumnName As String = ColumnSettings(0).Replace("Name:", "")
            Dim Hidden As Boolean = CBool(ColumnSettings(2).Replace("Hidden:", ""))

            Select Case True
                Case ColumnName = SourceColumnName : Return Not Hidden
            End Select

        Next

        Return False

    End Function

#End Region

    Public Function SetAlternativeSelectedItem() As VeltaNoInterfaces.IVeltaNoUIItem Implements IVeltaNoTreeViewItem.SetAlternativeSelectedItem

        Return Nothing

    End Function

    ''' <summary>
    ''' Depth-first search. A row whose object matches but is not Displayed is not returned, and its
    ''' descendants are not searched.
    ''' </summary>
    Public Function GetRowBySourceObject(ByVal SourceObject As VeltaNoObject) As VeltaNoGridRow

        For Each SubRow As VeltaNoGridRow In Rows
            Select Case True
                Case SubRow.SourceVeltaNoObject Is SourceObject
                    Select Case True
                        Case SubRow.Displayed : Return SubRow
                    End Select
                Case Else
                    Dim _SubRow As VeltaNoGridRow = SubRow.GetRowBySourceObject(SourceObject)
                    If _SubRow IsNot Nothing Then Return _SubRow

            End Select
        Next

        Return Nothing

    End Function

#End Region

#Region "DrawIndirectSelection"

    Public Sub DrawIndirectSelection(ByVal ControlGraphics As System.Drawing.Graphics, ByVal MousePosition As System.Drawing.Point) Implements IVeltaNoUIItem.DrawIndirectSelection

        For Each Row As VeltaNoGridRow In Rows
            Row.DrawIndirectSelection(ControlGraphics, MousePosition)
        Next

    End Sub

#End Region

#Region "DrawMouseOver"

    ''' <summary>
    ''' Redraws in mouse-over mode, which only strengthens lines or arrows unless a visible child
    ''' column forces the rows to be redrawn.
    ''' </summary>
    Public Sub DrawMouseOver(ByVal ControlGraphics As System.Drawing.Graphics) Implements IVeltaNoUIItem.DrawMouseOver
        Me.Draw(ControlGraphics, True, False)

    End Sub

#End Region

    ''' <summary>
    ''' Moves every selected item to the drop position with the query's row-moving function, or
    ''' "MoveRow" when none is set. The move is placed after the object of the row under the
    ''' pointer; when the pointer is over the last row's header, no object is given. Any other
    ''' position cancels and returns False.
    ''' </summary>
    Public Function ExecuteRowMovingFunction(ByVal RowMovingPosition As VeltaNoRowMovingPosition) As Boolean

        Dim Result As Boolean = False

        Dim MovingAfter As ElviNo.VeltaNoObject = Nothing

        Select Case True
            Case RowMovingPosition.RowUnder IsNot Nothing

                MovingAfter = RowMovingPosition.RowUnder.SourceVeltaNoObject
            Case RowMovingPosition.RowOver Is Rows(Rows.Count - 1).RowHeader

            Case Else
                ParentTreeView.RowMovingPosition.Reset()
                Return False
        End Select

        Dim MovingFunction As String = SourceQuery.RowMovingFunction

        If MovingFunction.Trim = "" Then MovingFunction = "MoveRow"
        ' The moves run inside one user function call, which is opened before them and closed
        ' after the children-changed event.
        VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("ExecuteRowMovingFunction", True)
        For Each Row As IVeltaNoUIItem In ParentTreeView.GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            ParentRow.SourceVeltaNoObject.ExecuteRowMovingRequest(MovingFunction, Row.SourceVeltaNoObject, MovingAfter, False)
        Next

        ParentTreeView.RowMovingPosition.Reset()

        ParentRow.SourceVeltaNoObject.RaiseEvent_ObjectChildrenChanged()
        VeltaNoGlobalStuff.Session.CloseUserFunctionCall(MovingFunction, True)

        Result = True

        Return Result

    End Function

    ''' <summary>
    ''' Scans downward for the nearest shown column below the given index. Example: with column 0
    ''' shown, columns 1 and 2 hidden and an index of 3, the result is 0. Index 0, or no shown
    ''' column, gives -1.
    ''' </summary>
    Public Function GetPreviousDisplayedColumnIndex(ByVal SourceIndex As Integer) As Integer

        If SourceIndex = 0 Then Return -1

        For i As Integer = SourceIndex To 1 Step -1
            Select Case True
                Case Not GetColumnByIndex(i - 1).Hidden : Return i - 1

            End Select

        Next

        Return -1

    End Function

    ''' <summary>
    ''' Scans upward for the nearest shown column above the given index, skipping indexes that have
    ''' no column. The last index, or no shown column, gives -1.
    ''' </summary>
    Public Function GetNextDisplayedColumnIndex(ByVal SourceIndex As Integer) As Integer
        Try
            If SourceIndex = Me.Columns.Count - 1 Then Return -1

            For i As Integer = SourceIndex To Columns.Count - 1

                Dim NextColumn As VeltaNoGridColumn = Me.GetColumnByIndex(i + 1)

                Select Case True
                    Case NextColumn Is Nothing
                    Case Not NextColumn.Hidden : Return i + 1
                End Select

            Next

        Catch ex As Exception

        End Try

        Return (-1)
    End Function

    Public Sub ExpandTree()
        ' The outermost query to start expanding claims the tree view, so nested expansions can
        ' tell that a full expansion is in progress. Only the claimant releases it.
        If ParentTreeView.TreeExpandingQuery Is Nothing Then
            ParentTreeView.TreeExpandingQuery = Me
        End If

        For Each SubRow As VeltaNoGridRow In Rows
            SubRow.ExpandTree()
        Next

        If ParentTreeView.TreeExpandingQuery Is Me Then
            ParentTreeView.TreeExpandingQuery = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Builds a list block that mirrors this grid: query, sort settings, title and visible
    ''' non-bridge columns, in index order. It is made from a pasted copy of the library's default
    ''' list block, inside a new helper work object. Any missing piece returns Nothing.
    ''' </summary>
    Public Function GetCorrespondingListBlock() As VeltaNoListBlock Implements IVeltaNoGridRowExecutedQuery.GetCorrespondingListBlock

        Dim ParentObject As VeltaNoWorkObject = TryCast(ParentRow.SourceVeltaNoObject, VeltaNoWorkObject)
        If ParentObject Is Nothing Then Return Nothing

        Dim _View As VeltaNoView = TryCast(GetView, VeltaNoView)
        If _View Is Nothing Then Return Nothing
        If _View.ParentViewTab Is Nothing Then Return Nothing
        Select Case True
            ' A query with this name is exported through a temporary view opened with the "Stacked
            ' terminals" query. That view's tab is closed again once a block has been obtained
            ' from it.
            Case SourceQuery.Name = "Stacked terminal view"

                Dim QueryCopy As VeltaNoExplorerQuery = SourceVeltaNoObject.ExplorerQueries(Nothing)("Stacked terminals")
                If QueryCopy IsNot Nothing Then
                    If _View.ParentVeltaNoEditorForm IsNot Nothing Then
                        Dim ThisView As VeltaNoView = _View.ParentViewTray.AddView(SourceVeltaNoObject, QueryCopy, True, False, True)
                        Dim ResultListBlock As VeltaNoListBlock = ThisView.TreeView.RootRow.ExecutedQueries(0).GetCorrespondingListBlock
                        If ResultListBlock IsNot Nothing Then
                            ThisView.ParentViewTab.Remove(False)
                        End If
                        Return ResultListBlock
                    End If

                End If
        End Select

        Dim DefaultDistance As Integer = 20
        Dim DefaultListBlock As VeltaNoListBlock = ParentObject.CurrentLibrary.DefaultListBlock

        If DefaultListBlock Is Nothing Then Return Nothing

        Dim NewHelperWorkObj As VeltaNoWorkObject = VeltaNoWorkObject.CreateNewWorkObject(VeltaNoGlobalStuff.Session.SavingFolder, "Project", Nothing, False)

        If NewHelperWorkObj Is Nothing Then Return Nothing

        DefaultListBlock.InternalCopy()

        Dim NewObject As List(Of VeltaNoObject) = NewHelperWorkObj.Paste(True, True, True, Nothing)

        If NewObject Is Nothing OrElse NewObject.Count = 0 Then Return Nothing

        Dim NewBlock As VeltaNoListBlock = TryCast(NewObject(0), VeltaNoListBlock)

        If NewBlock Is Nothing Then Return Nothing

        NewBlock.Query = SourceQuery.Query

        NewBlock.SortAscending = QueryResult.SortAscending

        NewBlock.SortingQuery = QueryResult.SortingQuery

        For Each SourceGraphicalObject As VeltaNoGraphicalObject In NewBlock.ChildrenGraphicalObjects.List
            Dim ClonedTextObject As VeltaNoTextObject = TryCast(SourceGraphicalObject, VeltaNoTextObject)

            If ClonedTextObject IsNot Nothing Then
                Select Case ClonedTextObject.Name(True).ToUpper()
                    Case "Title".ToUpper()
                        ' Only the first text object named "Title", compared without case, is
                        ' retitled with the query name.
                        ClonedTextObject.Value(True) = "<r:Parent.WorkObject.DisplayedLabelV2> (" & SourceQuery.Name & ")"

                        Exit For
                End Select
            End If
        Next

        For i As Integer = 0 To Columns.Count - 1
            Dim Column As VeltaNoGridColumn = GetColumnByIndex(i)
            If Column IsNot Nothing AndAlso Column.Hidden = False AndAlso Column.IsBridgeColum = False Then

                Dim NewBlockColumn As New VeltaNoListBlockColumn(NewBlock, Column.HeaderText, False, False, False)
                NewBlockColumn.Query = GetListItemQueryForColumn(Column.Name)

                ' A column's grid width is multiplied by 20 for the block. Example: a width of 6
                ' gives 120.
                NewBlockColumn.Width = Column.Width * DefaultDistance

            End If
        Next

        Return NewBlock

    End Function

    ''' <summary>
    ''' Uses the query cell with the same name as the column. When there is none, the column name
    ''' passed through GetCleanName is used instead.
    ''' </summary>
    Private Function GetListItemQueryForColumn(ByVal ColumnName As String) As String
        For Each QueryCell As VeltaNoExplorerQueryCell In SourceQuery.QueryCells.List
            Select Case True
                Case QueryCell.Name = ColumnName
                    Return QueryCell.Query
                Case Else

            End Select
        Next

        Return VeltaNoSetting.GetCleanName(ColumnName)

    End Function

    Private Function GetListItemQueryForColumn_OLD(ByVal ColumnName As String) As String

        For Each QueryCell As VeltaNoExplorerQueryCell In SourceQuery.QueryCells.List
            Select Case True
                Case QueryCell.Name = ColumnName
                    Return "<r:Parent.ListedObject." & QueryCell.Query & ">"
                Case Else

            End Select
        Next

        Return "<r:Parent.ListedObject." & ColumnName.Replace(" ", "") & ">"

    End Function

    ''' <summary>
    ''' Returns the widest row among queries, one level down, that are embedded in this query's
    ''' child column. When there is no child column, queries with no parent column match instead.
    ''' </summary>
    Public Function GetLargestSubRowWidthForColumn() As Integer

        Dim LargestWidth As Integer = 0

        For Each Row As VeltaNoGridRow In Rows
            For Each ExecutedQuery As VeltaNoGridRowExecutedQuery In Row.ExecutedQueries

                Select Case True
                    Case ExecutedQuery.AssociatedParentColumn Is AssociatedChildColumn

                        For Each ExecutedQueryRow As VeltaNoGridRow In ExecutedQuery.Rows

                            If ExecutedQueryRow.Width > LargestWidth Then

                                LargestWidth = ExecutedQueryRow.Width

                            End If

                        Next

                End Select

            Next

        Next

        Return LargestWidth

    End Function

    Public Sub Cut() Implements IVeltaNoTreeViewItem.Cut

    End Sub

    Public Sub Copy() Implements IVeltaNoTreeViewItem.Copy

    End Sub

    Public Sub Paste() Implements IVeltaNoTreeViewItem.Paste

    End Sub

    ''' <summary>
    ''' Accumulates the cells of every row into one list, which is created when none is passed.
    ''' </summary>
    Public Function GetAllCells(Optional ByVal ExitingCells As List(Of VeltaNoGridCell) = Nothing) As List(Of VeltaNoGridCell)
        If ExitingCells Is Nothing Then ExitingCells = New List(Of VeltaNoGridCell)

        For Each Row As VeltaNoGridRow In Rows
            ExitingCells = Row.GetAllCells(ExitingCells)
        Next

        Return ExitingCells
    End Function

    ''' <summary>
    ''' Returns the first row whose included query has rows. When none has any, the last row is
    ''' returned, and Nothing when there are no rows.
    ''' </summary>
    Public Function GetFirstRowWithSubRows() As VeltaNoGridRow
        Dim FoundRow As VeltaNoGridRow = Nothing

        For Each Row As VeltaNoGridRow In Rows
            FoundRow = Row
            Select Case True
                Case Row.IncludedQuery Is Nothing
                Case Row.IncludedQuery.Rows.Count > 0
                    FoundRow = Row
                    Exit For
            End Select
        Next

        Return FoundRow
    End Function

    ''' <summary>
    ''' Pre-order walk: each row, then the rows of each of its executed queries, recursively.
    ''' </summary>
    Public Function GetAllRows(Optional ByVal RowsSoFar As List(Of VeltaNoGridRow) = Nothing) As List(Of VeltaNoGridRow)
        If RowsSoFar Is Nothing Then RowsSoFar = New List(Of VeltaNoGridRow)

        For Each Row As VeltaNoGridRow In Rows
            RowsSoFar.Add(Row)

            For Each ExecutedQuery As VeltaNoGridRowExecutedQuery In Row.ExecutedQueries
                RowsSoFar = ExecutedQuery.GetAllRows(RowsSoFar)
            Next
        Next

        Return RowsSoFar
    End Function

    ''' <summary>
    ''' Closes the tab holding this query's view, when the view has one.
    ''' </summary>
    Public Sub RemoveOwnerView() Implements IVeltaNoGridRowExecutedQuery.RemoveOwnerView
        Dim _ThisView As VeltaNoView = TryCast(GetView, VeltaNoView)
        If _ThisView Is Nothing Then Exit Sub
        If _ThisView.ParentViewTab Is Nothing Then Exit Sub

        _ThisView.ParentViewTab.Remove(False)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Receives a requeried result, replaces the stored one, reconciles rows and resets the
    ''' display, except while a threading process is running.
    ''' </summary>
    Public Sub QueryResultRequeried(ByVal NewQueryResult As VeltaNoQueryResult) Implements IVeltaNoQueryResultCarrier.QueryResultRequeried
        Select Case True
            Case NewQueryResult Is Nothing, SourceVeltaNoObject Is Nothing
                Exit Sub
        End Select

        Dim SortingQuery As String = ""
        If QueryResult Is Nothing = False Then SortingQuery = QueryResult.SortingQuery

        SetQueryResults(NewQueryResult)

        UpdateRows()

        If VeltaNoThreadingProcess.ThreadingInProcess = False Then ParentTreeView.ResetDisplay(False)

    End Sub

    ''' <summary>
    ''' Releases every stored result except the new one, so passing the current result again does
    ''' not release it, and then keeps only the new result.
    ''' </summary>
    Public Sub SetQueryResults(ByVal QueryResult As VeltaNoQueryResult) Implements IVeltaNoQueryResultCarrier.SetQueryResults

        RemoveQueryResults(QueryResult)

        QueryResults.Add(QueryResult)
        QueryResult.ParentQueryResultsCarrier = Me

    End Sub

    ''' <summary>
    ''' Releases all current results before adding the given ones and making this query their
    ''' carrier.
    ''' </summary>
    Public Sub SetQueryResults(ByVal QueryResults As List(Of VeltaNoQueryResult)) Implements IVeltaNoQueryResultCarrier.SetQueryResults

        RemoveQueryResults()
        For Each QueryResult As VeltaNoQueryResult In QueryResults
            Me.QueryResults.Add(QueryResult)
            QueryResult.ParentQueryResultsCarrier = Me
        Next

    End Sub

    ''' <summary>
    ''' Calls Remove on every stored result except the one given, then empties the list.
    ''' </summary>
    Public Sub RemoveQueryResults(Optional ByVal NewQueryResult As VeltaNoQueryResult = Nothing) Implements IVeltaNoQueryResultCarrier.RemoveQueryResults
        For Each QueryResult As VeltaNoQueryResult In QueryResults
            Select Case True
                Case QueryResult Is NewQueryResult
                Case Else : QueryResult.Remove()

            End Select
        Next

        QueryResults.Clear()

    End Sub

End Class
